' Loads one product's supplier special prices as a read-only header (code and description) plus an
' editable list of price lines, and saves edits back. A fetch runs one stored procedure that
' returns the header row and then the line rows, and it hands the same reader to the line list
' after moving to the second result set. On save, each special price header that owns a changed
' line is stamped first, and then the lines write themselves through the field manager, all in one
' transaction. View and edit rights come from the Creditors.SpecialPrice permissions, and adding
' and deleting are refused.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Configuration

Namespace Inventory
    <Serializable()>
    Public Class ProductSupplierSpecialPrice

        Inherits CalvefenGeneralBusinessBase(Of ProductSupplierSpecialPrice)
        Private Sub New()

        End Sub

#Region "Properties"

#Region "Static Properties"

#End Region

    Private _Id As Integer

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return _Id
        End Get
    End Property

    Private _Code As String

    Public ReadOnly Property Code() As String
        Get
            Return _Code
        End Get
    End Property

    Private _Description As String

    Public ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property

    ''' <summary>
    ''' Registering the list as a managed child lets the field manager track it and save it in
    ''' UpdateChildren.
    ''' </summary>
    Private Shared _LinesProperty As PropertyInfo(Of ProductSupplierSpecialPriceLineList) = RegisterProperty(Of ProductSupplierSpecialPriceLineList)(Function(c) c.Lines)
    Public ReadOnly Property Lines() As ProductSupplierSpecialPriceLineList
        Get
            Return GetProperty(_LinesProperty)
        End Get
    End Property
#End Region

    Public Shared Function GetObject(ByVal id As Integer) As ProductSupplierSpecialPrice
        If Not CanEdit() Then
            Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(ProductSupplierSpecialPrice).Name))
        End If
        Return DataPortal.Fetch(Of ProductSupplierSpecialPrice)(New SingleCriteria(Of ProductSupplierSpecialPrice, Integer)(id))
    End Function

#Region "Authorization Rules"
    ''' <summary>
    ''' Rights are borrowed from the base class closed over Creditors.SpecialPrice, so this object
    ''' follows whatever that type allows.
    ''' </summary>
    Public Shared Function CanEdit() As Boolean
        Return CalvefenGeneralBusinessBase(Of Creditors.SpecialPrice).CanEdit
    End Function

    Public Shared Function CanAccess() As Boolean
        Return CalvefenGeneralBusinessBase(Of Creditors.SpecialPrice).CanAccess
    End Function

    ''' <summary>
    ''' Always refused, because the header is only fetched and edited here, never created or
    ''' removed.
    ''' </summary>
    Public Shared Function CanAdd() As Boolean
        Return False
    End Function

    Public Shared Function CanDelete() As Boolean
        Return False
    End Function

#End Region

#Region "Data Access"

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ProductSupplierSpecialPrice, Integer))
        ' Id is set from the criteria before the query, so it holds the product id even if no
        ' header row comes back.
        _Id = criteria.Value
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[getProductSupplierSpecialPriceDetails]"
                cmd.Parameters.AddWithValue("@ProductId", criteria.Value)
                ' Prices are selected against the user's system date rather than the machine
                ' clock.
                cmd.Parameters.AddWithValue("@SystemDate", UserDefaultManager.GetManager.CM.SystemDate)
                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    ' If no header row is returned, Code and Description stay Nothing, but the
                    ' lines are still read.
                    If edr.Read Then
                        _Code = edr.GetString("Code")
                        _Description = edr.GetString("Description")
                    End If
                    ' Moves to the second result set, and the line list then reads every remaining
                    ' row.
                    edr.NextResult()

                    LoadProperty(_LinesProperty, ProductSupplierSpecialPriceLineList.GetList(edr))


                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The whole save runs in one TransactionScope with a 300-second timeout, so a failed line
    ''' write also rolls back the header stamps.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope, 300)>
    Protected Overrides Sub DataPortal_Update()
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ' Only one merge is made per distinct header among the dirty lines. For example, if
            ' lines with SpecialPriceIds 7, 7 and 9 exist and only the two 7s changed, a single
            ' call is made for 7.
            For Each specialPriceId As Integer In Lines.Where(Function(ln) ln.IsDirty).Select(Function(ln) ln.SpecialPriceId).Distinct.ToList
                ' Ids of zero or below are skipped, so lines without a header get no stamp.
                If specialPriceId > 0 Then
                    Using cmd = ctx.Connection.CreateCommand()
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandText = "[cr].[mergeSpecialPrice]"
                            cmd.Parameters.AddWithValue("@SpecialPriceId", specialPriceId)
                            cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                            cmd.Parameters.AddWithValue("@LastModifiedOn", DBNull.Value)
                            cmd.Parameters.AddWithValue("@ApplicationKey", ConfigurationManager.AppSettings("ApplicationKey"))
                            cmd.ExecuteNonQuery()
                        End Using
                End If
            Next
            ' Lines are written only after their headers are merged, and each dirty line inserts,
            ' updates or deletes itself.
            MyBase.FieldManager.UpdateChildren()
        End Using
    End Sub


#End Region

End Class
End Namespace
