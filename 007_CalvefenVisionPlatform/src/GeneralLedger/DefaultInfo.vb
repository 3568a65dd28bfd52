Imports Csla
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace GeneralLedger

    ''' <summary>
    ''' Read-only, cached general ledger defaults from [gl].[DefaultsExpanded]; Defaults is the
    ''' editable copy. Text that does not parse loads as 0 / False.
    ''' </summary>
    <Serializable()> _
    Public Class DefaultInfo
        Inherits ReadOnlyBase(Of DefaultInfo)

        Private Shared ReadOnly _TaxableTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxableTaxCode)
        Private Shared ReadOnly _NonTaxableTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.NonTaxableTaxCode)
        Private Shared ReadOnly _ProjectLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.ProjectLevel)
        Private Shared ReadOnly _ForceProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceProject)
        Private Shared ReadOnly _AnalysisCodeLevelProperty As PropertyInfo(Of TransactionLevelMethod) = RegisterProperty(Of TransactionLevelMethod)(Function(c) c.AnalysisCodeLevel)
        Private Shared ReadOnly _ForceAnalysisCodeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ForceAnalysisCode)
        Private Shared ReadOnly _UseCashAccountingProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseCashAccounting)
        Private Shared ReadOnly _TaxOnDebitProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxOnDebit)
        Private Shared ReadOnly _TaxOnCreditProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxOnCredit)

        Public ReadOnly Property TaxableTaxCode As Integer
            Get
                Return GetProperty(_TaxableTaxCodeProperty)
            End Get
        End Property

        Public ReadOnly Property NonTaxableTaxCode As Integer
            Get
                Return GetProperty(_NonTaxableTaxCodeProperty)
            End Get
        End Property

        Public ReadOnly Property ProjectLevel As TransactionLevelMethod
            Get
                Return GetProperty(_ProjectLevelProperty)
            End Get
        End Property

        Public ReadOnly Property ForceProject As Boolean
            Get
                Return GetProperty(_ForceProjectProperty)
            End Get
        End Property

        Public ReadOnly Property AnalysisCodeLevel As TransactionLevelMethod
            Get
                Return GetProperty(_AnalysisCodeLevelProperty)
            End Get
        End Property

        Public ReadOnly Property ForceAnalysisCode As Boolean
            Get
                Return GetProperty(_ForceAnalysisCodeProperty)
            End Get
        End Property

        Public ReadOnly Property UseCashAccounting As Boolean
            Get
                Return GetProperty(_UseCashAccountingProperty)
            End Get
        End Property

        Public ReadOnly Property TaxOnDebit As Integer
            Get
                Return GetProperty(_TaxOnDebitProperty)
            End Get
        End Property

        Public ReadOnly Property TaxOnCredit As Integer
            Get
                Return GetProperty(_TaxOnCreditProperty)
            End Get
        End Property

        Private Shared cachedObject As DefaultInfo = Nothing
        Private _retrievedOn As Date = Date.Now

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The cached defaults, fetched again once they were changed after the cached copy was read.
        ''' </summary>
        Friend Shared Function GetObject() As DefaultInfo
            If cachedObject IsNot Nothing AndAlso CacheHelper.RefreshRequired("GeneralLedgerDefaults", cachedObject._retrievedOn) Then
                cachedObject = Nothing
            End If
            Return GetCachedObject()
        End Function

        ''' <summary>
        ''' The cached defaults as they are, fetched only when none are held.
        ''' </summary>
        Friend Shared Function GetCachedObject() As DefaultInfo
            If cachedObject Is Nothing Then cachedObject = DataPortal.Fetch(Of DefaultInfo)()
            Return cachedObject
        End Function

        Private Sub DataPortal_Fetch()
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0}", "[gl].[DefaultsExpanded]")
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not dr.Read Then Throw New Core.Exception.DoesNotExistException(Me.GetType())
                        Dim val As Integer
                        Dim boolVal As Boolean
                        Integer.TryParse(dr.GetString("TaxableTaxCodeId"), val)
                        LoadProperty(_TaxableTaxCodeProperty, val)
                        Integer.TryParse(dr.GetString("NonTaxableTaxCodeId"), val)
                        LoadProperty(_NonTaxableTaxCodeProperty, val)
                        Integer.TryParse(dr.GetString("ProjectLevel"), val)
                        LoadProperty(_ProjectLevelProperty, CType(val, TransactionLevelMethod))
                        Boolean.TryParse(dr.GetString("ForceProject"), boolVal)
                        LoadProperty(_ForceProjectProperty, boolVal)
                        Integer.TryParse(dr.GetString("AnalysisCodeLevel"), val)
                        LoadProperty(_AnalysisCodeLevelProperty, CType(val, TransactionLevelMethod))
                        Boolean.TryParse(dr.GetString("ForceAnalysisCode"), boolVal)
                        LoadProperty(_ForceAnalysisCodeProperty, boolVal)
                        Boolean.TryParse(dr.GetString("UseCashAccounting"), boolVal)
                        LoadProperty(_UseCashAccountingProperty, boolVal)
                        Integer.TryParse(dr.GetString("TaxOnDebitControl"), val)
                        LoadProperty(_TaxOnDebitProperty, val)
                        Integer.TryParse(dr.GetString("TaxOnCreditControl"), val)
                        LoadProperty(_TaxOnCreditProperty, val)
                        _retrievedOn = dr.GetDateTime("RetrieveDate")
                    End Using
                End Using
            End Using
        End Sub

    End Class
End Namespace
