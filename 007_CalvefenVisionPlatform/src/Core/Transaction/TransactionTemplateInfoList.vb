' Loads the print templates that apply to a transaction as a read-only list of
' TransactionTemplateInfo children. GetList packs the transaction id, its type, the company and
' user switches, the current principal's user id and the optional alternate type and account into
' a criteria object, then asks the CSLA data portal to fetch. DataPortal_Fetch runs the
' template-list stored procedure and turns each returned row into a child through
' TransactionTemplateInfo.GetObject. Without the advanced-printing feature right, only the first
' row is kept.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security

Namespace Core.Transaction
    <Serializable()> _
    Friend Class TransactionTemplateInfoList
        Inherits CalvefenReadOnlyListBase(Of TransactionTemplateInfoList, TransactionTemplateInfo)

#Region " Business Methods "

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory method 
        End Sub

        Friend Shared Function GetList(ByVal TransactionId As Integer, tranType As Enumerations.TransactionType, companyTemplates As Boolean, userTemplates As Boolean, Optional AlternateTransactionTypeId As Enumerations.TransactionType? = Nothing, Optional AlternateAccountId As Integer? = Nothing) As TransactionTemplateInfoList
            Return DataPortal.Fetch(Of TransactionTemplateInfoList)(New Templatecriteria(TransactionId, tranType, companyTemplates, userTemplates, Principal.CurrentPrincipal.UserId, AlternateTransactionTypeId, AlternateAccountId))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Immutable carrier of the fetch arguments; the data portal routes it to the
        ''' DataPortal_Fetch overload whose parameter has this type.
        ''' </summary>
        Private Class Templatecriteria
            Inherits CriteriaBase
            Public ReadOnly Property TransactionId As Integer
            Public ReadOnly Property LedgerType As Enumerations.LedgerType
            Public ReadOnly Property CompanyTemplates As Boolean
            Public ReadOnly Property UserTemplates As Boolean
            Public ReadOnly Property UserId As Integer
            Public ReadOnly Property TransactionType As Enumerations.TransactionType
            Public ReadOnly Property AlternateTransactionType As Enumerations.TransactionType?
            Public ReadOnly Property AlternateAccountId As Integer?
            Public Sub New(ByVal TransactionId As Integer, transType As Enumerations.TransactionType, companyTemplates As Boolean, userTemplates As Boolean, UserId As Integer, Optional AlternateTransactionType As Enumerations.TransactionType? = Nothing, Optional AlternateAccountId As Integer? = Nothing)
                _TransactionType = transType
                _CompanyTemplates = companyTemplates
                _UserTemplates = userTemplates
                _UserId = UserId
                _TransactionId = TransactionId
                _AlternateTransactionType = AlternateTransactionType
                _AlternateAccountId = AlternateAccountId
            End Sub
        End Class

        ''' <summary>
        ''' The list is opened for writes and change notifications are muted while rows are added;
        ''' both are restored at the end, so callers receive a locked list and no per-row events.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Templatecriteria)
            IsReadOnly = False
            'Normal fetch routine
            RaiseListChangedEvents = False
            Using connmgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = connmgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[core].[getTransactionTemplateList]"
                    cmd.Parameters.AddWithValue("@TransactionId", criteria.TransactionId)
                    cmd.Parameters.AddWithValue("@TransactionTypeId", Convert.ToInt32(criteria.TransactionType))
                    cmd.Parameters.AddWithValue("@IncludeCompany", criteria.CompanyTemplates)
                    cmd.Parameters.AddWithValue("@IncludeUser", criteria.UserTemplates)
                    cmd.Parameters.AddWithValue("@UserId", criteria.UserId)
                    ' An alternate left as Nothing goes to the procedure as SQL NULL through
                    ' DBNull; a set value is passed as is.
                    cmd.Parameters.AddWithValue("@AlternateTransactionTypeId", IIf(criteria.AlternateTransactionType.HasValue, criteria.AlternateTransactionType.GetValueOrDefault, DBNull.Value))
                    cmd.Parameters.AddWithValue("@AlternateAccountId", IIf(criteria.AlternateAccountId.HasValue, criteria.AlternateAccountId.GetValueOrDefault, DBNull.Value))
                    ' True when the license lacks advanced printing, and then it caps the list at
                    ' one template.
                    Dim bill5Limit As Boolean = Not Licensing.LicenseRights.FeatureRights.HasAdvancedPrinting
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While edr.Read()
                            Me.Add(TransactionTemplateInfo.GetObject(edr))
                            ' Stops after the first Add: if the procedure returns three rows
                            ' without advanced printing, the list holds only the first, while with
                            ' the right all three are added.
                            If bill5Limit Then Exit While
                        End While
                    End Using
                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
