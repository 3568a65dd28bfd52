' Models one supplier linked to a structured product as a CSLA editable child that lives inside a
' StructuredProductSupplierList. Its validation rules check the supplier, the creditor licence and
' that supplier and priority are unique within the parent list, and they shift other items'
' priorities when two clash. The list's fetch loop reads rows through GetObject and Child_Fetch,
' and new items come from NewObject and Child_Create. When the parent saves, it calls
' Child_Insert, Child_Update or Child_DeleteSelf, which run stored procedures; the merge procedure
' hands the stored id back into Id.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Licensing

Namespace Inventory

#Region " Business Object "

    <Serializable()> _
    Public NotInheritable Class StructuredProductSupplier
        Inherits Core.CalvefenGeneralBusinessBase(Of StructuredProductSupplier)

#Region " Business Handlers "

#Region " Business Methods "

        ''' <summary>
        ''' Id has no public setter and changes only through LoadProperty: a temporary value in
        ''' Child_Create, the row value in Child_Fetch and the merged value after DoInsertUpdate.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As _
          PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Friend Shared _SupplierIdProperty As _
          PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SupplierId)
        <Validation.Required()>
        Public Property SupplierId() As Integer
            Get
                Return GetProperty(_SupplierIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SupplierIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SupplierProductCodeProperty As _
          PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierProductCode)
        <Validation.StringLength(30)>
        Public Property SupplierProductCode() As String
            Get
                Return GetProperty(_SupplierProductCodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SupplierProductCodeProperty, value)
            End Set
        End Property

        Friend Shared _IsBackToBackSupplierProperty As _
          PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsBackToBackSupplier)
        <Validation.Required()>
        Public Property IsBackToBackSupplier() As Boolean
            Get
                Return GetProperty(_IsBackToBackSupplierProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsBackToBackSupplierProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Zero means no priority has been assigned yet. Child_Create starts every new item at 0,
        ''' and RenumberSupplierPriority replaces 0 with the next free number.
        ''' </summary>
        Friend Shared _SupplierPriorityProperty As _
          PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SupplierPriority)
        <Validation.PositiveRange()>
        Public Property SupplierPriority() As Integer
            Get
                Return GetProperty(_SupplierPriorityProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SupplierPriorityProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _NotesProperty As _
          PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        <Validation.StringLength(30)>
        Public Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' If the item sits in a list whose parent is a StructuredProduct, every property is
        ''' writable only when that product allows writing for an empty property name. Otherwise the
        ''' base class decides per property.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If Parent IsNot Nothing AndAlso DirectCast(Parent, StructuredProductSupplierList).RootParent IsNot Nothing Then
                Return DirectCast(Parent, StructuredProductSupplierList).RootParent.CanWriteProperty("")
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' The three SupplierId rules run in ascending priority: first the supplier itself,
            ' then the licence, then uniqueness.
            ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidSupplier, _SupplierIdProperty, 1)
            ValidationRules.AddRule(Of StructuredProductSupplier)(AddressOf ValidCreditorLicense, _SupplierIdProperty, 2)
            ValidationRules.AddRule(Of StructuredProductSupplier)(AddressOf UniqueSupplier, _SupplierIdProperty, 3)
            ' Renumbering uses the default priority 0, so it runs before this priority-1
            ' uniqueness check. The check therefore sees priorities after any clash has been
            ' pushed apart.
            ValidationRules.AddRule(Of StructuredProductSupplier)(AddressOf UniqueSupplierPriority, _SupplierPriorityProperty, 1)
            ValidationRules.AddRule(Of StructuredProductSupplier)(AddressOf RenumberSupplierPriority, _SupplierPriorityProperty)

        End Sub

        ''' <summary>
        ''' Any SupplierId value fails when the licence lacks creditor ledger maintenance. The
        ''' property-name test keeps the rule from failing for other properties.
        ''' </summary>
        Private Shared Function ValidCreditorLicense(ByVal target As StructuredProductSupplier, e As Csla.Validation.RuleArgs) As Boolean

            If e.PropertyName = _SupplierIdProperty.Name AndAlso
               Not LicenseRights.ModuleRights.HasCreditorLedgerMaintenance Then

                e.Description = "A preferred supplier cannot be used as you do not have license rights to do so"
                Return False

            End If

            Return True

        End Function

        Private Shared Function UniqueSupplier(
          ByVal target As StructuredProductSupplier,
          e As Csla.Validation.RuleArgs) As Boolean

            ' An item that is not in a list passes. Comparing Id keeps the item from matching
            ' itself; for example, items with Id 10 and Id 11 that both have SupplierId 5 make
            ' each of them fail.
            Dim supplierList = TryCast(target.Parent, StructuredProductSupplierList)

            If supplierList IsNot Nothing AndAlso supplierList.FirstOrDefault(Function(p) p.SupplierId = target.SupplierId AndAlso p.Id <> target.Id) IsNot Nothing Then

                e.Description = "Duplicate preferred suppliers are not allowed"
                Return False

            End If

            Return True

        End Function

        ''' <summary>
        ''' This rule always passes and exists for its side effect on priorities. It does nothing
        ''' when the item is outside a list.
        ''' </summary>
        Private Shared Function RenumberSupplierPriority(
          ByVal target As StructuredProductSupplier,
          e As Csla.Validation.RuleArgs) As Boolean

            Dim supplierList = TryCast(target.Parent, StructuredProductSupplierList)

            If supplierList IsNot Nothing Then

                ' For an Integer, Nothing is 0. With existing priorities 1, 2 and 3 and a new item
                ' at 0, Max also sees the new item's 0 and returns 3, so the item gets 4. Setting
                ' the value through the property reruns this property's rules, and they then find
                ' 4 unique.
                If target.SupplierPriority = Nothing Then

                    target.SupplierPriority = supplierList.Max(Function(obj) obj.SupplierPriority) + 1

                ElseIf supplierList.Where(Function(obj) obj.SupplierPriority = target.SupplierPriority).Count > 1 Then

                    ' This is hacky, Need to address things a different way !!
                    For Each supplier In supplierList.Where(Function(obj) obj.Id <> target.Id And obj.SupplierPriority >= target.SupplierPriority)

                        ' When another item shares the target's priority, every other item at or
                        ' above it moves up one so the edited item keeps the slot it was given.
                        ' For example, A=1, B=2, C=3 with C changed to 1 becomes A=2, B=3, C=1.
                        ' BypassPropertyChecks changes the siblings without running their own
                        ' rules or authorization.
                        Using supplier.BypassPropertyChecks

                            supplier.SupplierPriority = supplier.SupplierPriority + 1

                        End Using

                    Next

                End If

            End If

            Return True

        End Function

        Private Shared Function UniqueSupplierPriority(
           ByVal target As StructuredProductSupplier,
           e As Csla.Validation.RuleArgs) As Boolean

            Dim supplierList = TryCast(target.Parent, StructuredProductSupplierList)

            ' The check fails only if a clash is still there after renumbering; Id again excludes
            ' the item itself.
            If supplierList IsNot Nothing AndAlso supplierList.FirstOrDefault(Function(p) p.SupplierPriority = target.SupplierPriority AndAlso p.Id <> target.Id) IsNot Nothing Then

                e.Description = "Duplicate supplier priorities are not allowed"
                Return False

            End If

            Return True

        End Function

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The constructor is private so items are built only through the factory methods, and data
        ''' binding's IEditableObject calls are switched off.
        ''' </summary>
        Private Sub New()
            DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' The reader is already on the current row, moved there by the list's fetch loop.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As StructuredProductSupplier
            Return DataPortal.FetchChild(Of StructuredProductSupplier)(dr)
        End Function

        Friend Shared Function NewObject() As StructuredProductSupplier
            Return DataPortal.CreateChild(Of StructuredProductSupplier)()
        End Function

#End Region

#Region " Data Access Portal "

#Region " Data Access Calls "

        ''' <summary>
        ''' The temporary id from GetNextId lets the uniqueness rules tell unsaved items apart
        ''' before the database assigns a real id.
        ''' </summary>
        Protected Overrides Sub Child_Create()

            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_SupplierPriorityProperty, 0)

            MyBase.Child_Create()

        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr

                ' The Code column fills SupplierProductCode.
                LoadProperty(_IdProperty, .GetInteger("StructuredProductSupplierId"))
                LoadProperty(_SupplierIdProperty, .GetInteger("SupplierId"))
                LoadProperty(_SupplierProductCodeProperty, .GetString("Code"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_IsBackToBackSupplierProperty, .GetBoolean("IsBackToBackSupplier"))
                LoadProperty(_SupplierPriorityProperty, .GetInteger("SupplierPriority"))

            End With

        End Sub

        ''' <summary>
        ''' Insert and update share one merge procedure, which both creates and updates rows.
        ''' </summary>
        Private Sub Child_Insert(parent As StructuredProduct)

            DoInsertUpdate(parent)

        End Sub

        Private Sub Child_Update(parent As StructuredProduct)

            DoInsertUpdate(parent)

        End Sub

        Private Sub Child_DeleteSelf(parent As StructuredProduct)

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[deleteStructuredProductSupplier]"

                    ' The row is deleted by this item's Id.
                    cmd.Parameters.AddWithValue("@StructuredProductSupplierId", ReadProperty(_IdProperty))

                    cmd.ExecuteNonQuery()

                End Using

            End Using

        End Sub

        Private Sub DoInsertUpdate(parent As StructuredProduct)

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[mergeStructuredProductSupplier]"

                    ' This parameter is sent in and read back: it carries the current Id, which is
                    ' temporary for new items, and returns the id the procedure settles on.
                    Dim productId As New SqlClient.SqlParameter("@StructuredProductSupplierId", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput, .Value = Id}

                    ' Reading through the property getters is done inside BypassPropertyChecks so
                    ' that read-authorization checks do not block the save.
                    Using BypassPropertyChecks

                        With cmd

                            .Parameters.Add(productId)
                            .Parameters.AddWithValue("@StructuredProductId", parent.Id)
                            .Parameters.AddWithValue("@SupplierId", SupplierId)
                            .Parameters.AddWithValue("@Code", SupplierProductCode)
                            .Parameters.AddWithValue("@Notes", Notes)
                            .Parameters.AddWithValue("@IsBackToBackSupplier", IsBackToBackSupplier)
                            .Parameters.AddWithValue("@SupplierPriority", SupplierPriority)

                            .ExecuteNonQuery()

                        End With

                        ' The returned id replaces the temporary one, so later updates and deletes
                        ' target the stored row.
                        LoadProperty(_IdProperty, Convert.ToInt32(productId.Value))

                    End Using

                End Using

            End Using

        End Sub

#End Region

#End Region

    End Class

#End Region

End Namespace
