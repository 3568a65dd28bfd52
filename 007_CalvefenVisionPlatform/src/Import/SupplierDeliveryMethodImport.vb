' Represents one supplier/delivery-method pairing row in a bulk import, with CSLA registered
' properties whose attributes tell the import framework the stored-procedure parameter, the lookup
' editor and the length and required rules for each column. GetSupplierDeliveryMethod goes through
' the data portal to DataPortal_Fetch, which reads the existing row for the supplier and delivery
' method ids, or falls back to DataPortal_Create to build a new object with a fresh id. In both
' cases the validation rules then run. The rules resolve both ids through DetailInfoCache: an
' unknown id is an error and an inactive one only a warning. Once the object is no longer new, the
' supplier cannot be changed.
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports Calvefen.Vision.Platform.Extensions
Imports System.Data.SqlClient
Imports System.Text
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Common
Namespace Import
<Serializable>
<TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of SupplierDeliveryMethodImport)))>
Public Class SupplierDeliveryMethodImport
    Inherits ImportBusinessBase(Of SupplierDeliveryMethodImport)

#Region " Business Properties & Methods "

#Region " Public Properties & Methods "

#Region "Properties"

    ''' <summary>
    ''' Read-only to callers; it is set either from the stored SupplierDeliveryMethodId or from
    ''' GetNextId when the object is created.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    ''' <summary>
    ''' Must be supplied for a new record, and the editor type named here is used to pick supplier
    ''' values during import.
    ''' </summary>
    <RequiredForNew>
    <IgnoreForUpdate>
    <ImportProperty("@SupplierId", "Calvefen.Vision.WinUI.Controls.RepositoryItemSupplierLookUpEdit")>
    Public Property Supplier As Integer
        Get
            Return GetProperty(_SupplierProperty)
        End Get
        Set(value As Integer)
            SetProperty(_SupplierProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Supplier)

    ''' <summary>
    ''' Required both for new records and for updates, and it is the second half of the pair used by
    ''' DataPortal_Fetch to find an existing row.
    ''' </summary>
    <RequiredForNew>
    <RequiredForUpdate>
    <ImportProperty("@DeliveryMethodId", "Calvefen.Vision.WinUI.Controls.RepositoryItemDeliveryMethodLookupEdit")>
    Public Property DeliveryMethod As Integer
        Get
            Return GetProperty(_DeliveryMethodProperty)
        End Get
        Set(value As Integer)
            SetProperty(_DeliveryMethodProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _DeliveryMethodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DeliveryMethod)

    <ImportProperty("@AccountNumber")>
    <StringLength(25)>
    Public Property AccountNumber As String
        Get
            Return GetProperty(_AccountNumberProperty)
        End Get
        Set(value As String)
            SetProperty(_AccountNumberProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountNumber)

    <ImportProperty("@Priority")>
    <RequiredForNew>
    Public Property Priority As Integer
        Get
            Return GetProperty(_PriorityProperty)
        End Get
        Set(value As Integer)
            SetProperty(_PriorityProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Priority)

    ''' <summary>
    ''' Looked up in DetailInfoCache on every read, keyed by the current DeliveryMethod id, so a
    ''' changed id is reflected immediately.
    ''' </summary>
    Public ReadOnly Property DeliveryMethodDetails() As DeliveryMethodDetailInfo
        Get

            Return DetailInfoCache.GetCache.GetObject(Of Common.DeliveryMethodDetailInfo)(DeliveryMethod)

        End Get
    End Property

    ''' <summary>
    ''' Looked up from the cache on every access, keyed by Supplier, and used by ValidSupplier.
    ''' </summary>
    Public ReadOnly Property SupplierDetails() As SupplierDetailInfo
        Get

            Return DetailInfoCache.GetCache.GetObject(Of Creditors.SupplierDetailInfo)(Supplier)

        End Get
    End Property

#End Region

#Region " Access Control "

    ''' <summary>
    ''' After the object has been loaded or saved, Supplier becomes read-only, because it is one of
    ''' the two ids DataPortal_Fetch uses to find the row. All other properties defer to the base
    ''' rules.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

        If Not IsNew AndAlso propertyName.Equals(_SupplierProperty.Name) Then
            Return False
        Else
            Return MyBase.CanWriteProperty(propertyName)
        End If

    End Function

#End Region

#End Region

#Region " Business Rules "
    ''' <summary>
    ''' Base rules are added first; each check added here is tied to its own property, so changing
    ''' that id re-runs only that check.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ValidationRules.AddRule(Of SupplierDeliveryMethodImport)(AddressOf ValidDeliveryMethod, _DeliveryMethodProperty)
        ValidationRules.AddRule(Of SupplierDeliveryMethodImport)(AddressOf ValidSupplier, _SupplierProperty)

    End Sub
    ''' <summary>
    ''' An id the cache reports as invalid fails with the default (error) severity. A valid one
    ''' whose SupplierActive flag is false fails only as a warning, so the row stays importable.
    ''' </summary>
    Private Shared Function ValidDeliveryMethod(target As SupplierDeliveryMethodImport, e As Csla.Validation.RuleArgs) As Boolean

        If Not target.DeliveryMethodDetails.IsValid Then
            e.Description = "Delivery method is invalid."

            Return False
        ElseIf Not target.DeliveryMethodDetails.SupplierActive Then
            e.Severity = Csla.Validation.RuleSeverity.Warning
            e.Description = "Delivery method is inactive."

            Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' Follows the same pattern as ValidDeliveryMethod: an unknown supplier is an error and an
    ''' inactive one a warning.
    ''' </summary>
    Private Shared Function ValidSupplier(target As SupplierDeliveryMethodImport, e As Csla.Validation.RuleArgs) As Boolean

        If Not target.SupplierDetails.IsValid Then
            e.Description = "Supplier is invalid."

            Return False
        ElseIf Not target.SupplierDetails.Active Then
            e.Severity = Csla.Validation.RuleSeverity.Warning
            e.Description = "Supplier is inactive."

            Return False
        End If

        Return True
    End Function
#End Region

#End Region

#Region " Data Access "

    Friend Shared Function GetSupplierDeliveryMethod(SupplierId As Integer, DeliveryMethodId As Integer, AllowNew As Boolean) As SupplierDeliveryMethodImport
        Dim criteria As New SupplierDeliveryMethodImportCriteria(SupplierId, DeliveryMethodId, AllowNew)
        Return DataPortal.Fetch(Of SupplierDeliveryMethodImport)(criteria)
    End Function

    ''' <summary>
    ''' The table and column names are fixed strings put in with String.Format, while both ids go in
    ''' as SQL parameters.
    ''' </summary>
    Private Sub DataPortal_Fetch(criteria As SupplierDeliveryMethodImportCriteria)
        Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format(
                                        "SELECT * FROM {0} 
                                        WHERE {1} = @SupplierId
                                        AND {2} = @DeliveryMethodId",
                                        "[cr].[SupplierDeliveryMethodExport]", "SupplierId", "DeliveryMethodId")

                cmd.Parameters.AddWithValue("@SupplierId", criteria.Supplier)
                cmd.Parameters.AddWithValue("@DeliveryMethodId", criteria.DeliveryMethod)

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    ' Only the first matching row is read. When no row exists, the object is
                    ' initialised as new with the requested ids instead.
                    If dr.Read Then
                        With dr
                            LoadProperty(_IdProperty, .GetInteger("SupplierDeliveryMethodId"))
                            LoadProperty(_SupplierProperty, .GetInteger("SupplierId"))
                            LoadProperty(_DeliveryMethodProperty, .GetInteger("DeliveryMethodId"))
                            LoadProperty(_AccountNumberProperty, .GetString("AccountNumber"))
                            LoadProperty(_PriorityProperty, .GetInteger("Priority"))
                        End With
                    Else
                        DataPortal_Create(criteria)
                    End If
                End Using
            End Using

        End Using

        ' Runs after the connection is released, on both the loaded path and the new path, so
        ' every fetched item arrives with its rules already evaluated.
        CheckRules()
    End Sub

    ''' <summary>
    ''' Sets the id and both keys before calling the base create, then marks the object new so it is
    ''' treated as an insert.
    ''' </summary>
    Private Sub DataPortal_Create(criteria As SupplierDeliveryMethodImportCriteria)
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_SupplierProperty, criteria.Supplier)
        LoadProperty(_DeliveryMethodProperty, criteria.DeliveryMethod)

        MyBase.DataPortal_Create()

        MarkNew()
    End Sub

    ''' <summary>
    ''' Marked Serializable so the data portal can pass it as fetch criteria.
    ''' </summary>
    <Serializable>
    Private Class SupplierDeliveryMethodImportCriteria
        Public ReadOnly Property Supplier As Integer
        Public ReadOnly Property DeliveryMethod As Integer
        Public ReadOnly Property AllowNew As Boolean
        Public Sub New(ByVal Supplier As Integer, ByVal DeliveryMethod As Integer, AllowNew As Boolean)
            _Supplier = Supplier
            _DeliveryMethod = DeliveryMethod
            _AllowNew = AllowNew
        End Sub
    End Class

#End Region

End Class
End Namespace
