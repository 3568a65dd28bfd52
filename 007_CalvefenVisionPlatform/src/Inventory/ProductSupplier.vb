' Represents one preferred supplier of a product as a CSLA child object that lives in a
' ProductSupplierList, whose root parent supplies the product's units of measure. Each value is
' kept in a registered PropertyInfo field. The validation rules read sibling items through the
' parent list, so supplier and priority checks only have effect once the object is in that list.
' PropertyHasChanged fills in or clears the quantity fields when the unit of measure changes. The
' data portal loads the object from a reader row, saves inserts and updates through one merge
' stored procedure that returns the stored id, and deletes through a delete procedure.
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Security.CalvefenPrincipal
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports System.Data.SqlClient

Namespace Inventory
    <Serializable()> Public Class ProductSupplier
        Inherits CalvefenGeneralBusinessBase(Of ProductSupplier)
        Implements ICloneAsNew

#Region " Control Members "

#Region " Properties "

        ''' <summary>
        ''' The Id has no public setter and is assigned only through LoadProperty: from GetNextId on
        ''' create and clone, from the reader on fetch, and from the procedure's output parameter
        ''' after each save. UniqueSupplier and UniquePriority use it to tell an item apart from its
        ''' siblings.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Gets or sets the system wide unique id associated with the product supplier.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' A Priority of 0 means no position has been given yet. RenumberPriority replaces it with
        ''' one more than the highest priority in the parent list.
        ''' </summary>
        Friend Shared ReadOnly _PriorityProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Priority)

        ''' <summary>
        ''' This alias reads and writes Priority, so it shares the same field, rules and
        ''' renumbering.
        ''' </summary>
        <Obsolete("Use Priority property instead")>
        Public Property SupplierPriority() As Integer
            Get
                Return Priority
            End Get
            Set(ByVal Value As Integer)
                Priority = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the supplier priority for this preferred supplier of the product.
        ''' </summary>
        <Required(), PositiveRange()> Public Property Priority() As Integer
            Get
                Return GetProperty(_PriorityProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_PriorityProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Supplier holds a supplier id. CanWriteProperty allows writes only while the object is
        ''' new, so the supplier cannot be changed once it has been saved.
        ''' </summary>
        Friend Shared ReadOnly _SupplierProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Supplier)

        ''' <summary>
        ''' This alias reads and writes Supplier, so it is also read-only after the first save.
        ''' </summary>
        <Obsolete("Use Supplier Property instead")>
        Public Property SupplierId() As Integer
            Get
                Return Supplier
            End Get
            Set(ByVal Value As Integer)
                Supplier = Value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets the supplier associated with the product.
        ''' </summary>
        <Required()> Public Property Supplier() As Integer
            Get
                Return GetProperty(_SupplierProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_SupplierProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' A code that is empty or only whitespace is written to the database as null by
        ''' DoInsertUpdate.
        ''' </summary>
        Private Shared ReadOnly _SupplierProductCodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierProductCode)

        ''' <summary>
        ''' Gets or sets the supplier product code used by the supplier to reference the product.
        ''' </summary>
        <StringLength(30)> Public Property SupplierProductCode() As String
            Get
                Return GetProperty(_SupplierProductCodeProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_SupplierProductCodeProperty, Value)
            End Set
        End Property


        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        ''' <summary>
        ''' Gets or sets notes relating to the this suppliers association with the product.
        ''' </summary>
        Public Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_NotesProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether the supplier is a back to back supplier.
        ''' </summary>
        Friend Shared ReadOnly _IsBackToBackSupplierProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsBackToBackSupplier)
        <Required()> Public Property IsBackToBackSupplier() As Boolean
            Get
                Return GetProperty(_IsBackToBackSupplierProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_IsBackToBackSupplierProperty, Value)
            End Set
        End Property
#End Region

#Region " Foreign Property - Unit of Measure "

        ''' <summary>
        ''' A UnitOfMeasure of 0 means no unit is chosen. IsValidUOM accepts it,
        ''' UnitOfMeasureChanged clears both quantities, and DoInsertUpdate stores the quantities as
        ''' null.
        ''' </summary>
        Friend Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)
        Public Property UnitOfMeasure() As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_UnitOfMeasureProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' The quantity break is the divisor that ValidMinimumQuantity applies to the minimum
        ''' quantity, and it is stored in the UnitOfMeasureQuantity column.
        ''' </summary>
        Friend Shared ReadOnly _UnitOfMeasureQuantityBreakProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.UnitOfMeasureQuantityBreak)
        <PositiveRange()>
        Public Property UnitOfMeasureQuantityBreak() As Decimal?
            Get
                Return GetProperty(_UnitOfMeasureQuantityBreakProperty)
            End Get
            Set(ByVal Value As Decimal?)
                ' With SuppressException, a write the user has no rights to is silently ignored
                ' instead of throwing, so the automatic defaults in UnitOfMeasureChanged cannot
                ' raise a security exception.
                SetProperty(_UnitOfMeasureQuantityBreakProperty, Value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property

        Friend Shared ReadOnly _UnitOfMeasureMinimumQuantityProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.UnitOfMeasureMinimumQuantity)
        <PositiveRange()>
        Public Property UnitOfMeasureMinimumQuantity() As Decimal?
            Get
                Return GetProperty(_UnitOfMeasureMinimumQuantityProperty)
            End Get
            Set(ByVal Value As Decimal?)
                SetProperty(_UnitOfMeasureMinimumQuantityProperty, Value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' A null value is stored as DBNull by DoInsertUpdate.
        ''' </summary>
        Private Shared ReadOnly _DaysToDeliverProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.DaysToDeliver)

        <PositiveRange()> Public Property DaysToDeliver() As Decimal?
            Get
                Return GetProperty(_DaysToDeliverProperty)
            End Get
            Set(ByVal Value As Decimal?)
                SetProperty(_DaysToDeliverProperty, Value)
            End Set
        End Property
#End Region

        ''' <summary>
        ''' MarkNew together with a fresh id makes the next save insert a copy instead of updating
        ''' the source row. Because the object is new again, Supplier becomes writable for the copy.
        ''' </summary>
        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            Me.MarkNew()
            LoadProperty(_IdProperty, GetNextId)
        End Sub

        ''' <summary>
        ''' Response to property change.
        ''' </summary>
        Protected Overrides Sub PropertyHasChanged(ByVal PropertyName As String)
            ' For example, setting UnitOfMeasure from 0 to 5 while both quantities are null sets
            ' both to 1, and setting it back to 0 clears both. A change to the quantity break runs
            ' the same routine.
            If PropertyName.Equals(_UnitOfMeasureProperty.Name) Then UnitOfMeasureChanged(Me)
            If PropertyName.Equals(_UnitOfMeasureQuantityBreakProperty.Name) Then UnitOfMeasureChanged(Me)

            MyBase.PropertyHasChanged(PropertyName)
        End Sub


#Region " State Management "
        ''' <summary>
        ''' Only Supplier gets special treatment, and it is writable only while IsNew. Every other
        ''' property is left to the base class's authorization.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_SupplierProperty.Name) Then
                Return IsNew
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#End Region

#Region " Validation Rules "
        ''' <summary>
        ''' In CSLA, the rules for a property run in ascending priority order. Here
        ''' IgnoreRulesWhenNotDirty runs first on Supplier at -5, then ValidLicense at 0,
        ''' ValidSupplier at 1 and UniqueSupplier at 2.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(AddressOf IgnoreRulesWhenNotDirty, _SupplierProperty, -5)
            ValidationRules.AddRule(AddressOf ValidLicense, _SupplierProperty)
            ValidationRules.AddRule(AddressOf ValidSupplier, _SupplierProperty, 1)
            ValidationRules.AddRule(AddressOf ValidUnitOfMeasure, _UnitOfMeasureProperty, 1)
            ValidationRules.AddRule(AddressOf IsValidUOM, _UnitOfMeasureProperty, 2)
            ValidationRules.AddRule(AddressOf UniqueSupplier, _SupplierProperty, 2)
            ValidationRules.AddRule(AddressOf UniquePriority, _PriorityProperty, 2)
            ' RenumberPriority keeps the default priority 0, so it runs before UniquePriority at
            ' 2. Duplicates are therefore shifted apart before the uniqueness check looks for
            ' them.
            ValidationRules.AddRule(AddressOf RenumberPriority, _PriorityProperty)


            ValidationRules.AddRule(AddressOf ValidMinimumQuantity, _UnitOfMeasureMinimumQuantityProperty, 1)
            ' A change to the quantity break reruns the minimum-quantity rules, so
            ' ValidMinimumQuantity is checked again whenever its divisor changes.
            ValidationRules.AddDependentProperty(_UnitOfMeasureQuantityBreakProperty, _UnitOfMeasureMinimumQuantityProperty)


        End Sub

        Private Shared Sub UnitOfMeasureChanged(target As ProductSupplier)
            If (target.UnitOfMeasure > 0) Then
                If target.UnitOfMeasureQuantityBreak Is Nothing Then
                    ' These assignments go through the property setters, so each one fires
                    ' PropertyHasChanged and re-enters this routine. The re-entered call finds the
                    ' values already set and assigns nothing further.
                    target.UnitOfMeasureQuantityBreak = 1
                End If

                If target.UnitOfMeasureMinimumQuantity Is Nothing Then
                    target.UnitOfMeasureMinimumQuantity = 1
                End If
            Else
                ' Clearing both values when there is no unit keeps stale quantities from being
                ' validated or saved against unit 0.
                target.UnitOfMeasureMinimumQuantity = Nothing
                target.UnitOfMeasureQuantityBreak = Nothing
            End If
        End Sub

        Private Shared Sub QuantityBreakChanged(target As ProductSupplier)
            Dim QuantityBreak = target.UnitOfMeasureQuantityBreak
            Dim MinimumQuantity = target.UnitOfMeasureMinimumQuantity

            If QuantityBreak > MinimumQuantity _
                OrElse (MinimumQuantity.GetValueOrDefault() Mod QuantityBreak.GetValueOrDefault(1)) <> 0 Then
                target.UnitOfMeasureMinimumQuantity = target.UnitOfMeasureQuantityBreak
            End If
        End Sub

        ''' <summary>
        ''' The minimum must be a whole multiple of the break. With a break of 6, a minimum of 12
        ''' passes (12 Mod 6 = 0) and a minimum of 10 fails. A null break counts as 1, so any
        ''' minimum passes, and a null minimum counts as 0, which also passes.
        ''' </summary>
        Private Shared Function ValidMinimumQuantity(target As ProductSupplier, e As RuleArgs) As Boolean
            e.Description = "Invalid minimum quantity"

            Dim QuantityBreak = target.UnitOfMeasureQuantityBreak.GetValueOrDefault(1)
            ' A break of 0 is accepted here because Decimal Mod 0 would throw a
            ' DivideByZeroException.
            If QuantityBreak = 0 Then
                Return True
            Else
                Return ((target.UnitOfMeasureMinimumQuantity.GetValueOrDefault(0) Mod QuantityBreak) = 0)
            End If
        End Function

        ''' <summary>
        ''' The result depends only on the current module license rights and not on the target's
        ''' values. Because it is registered on Supplier, a missing right marks every preferred
        ''' supplier invalid.
        ''' </summary>
        Private Shared Function ValidLicense(ByVal target As ProductSupplier, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If Not LicenseRights.ModuleRights.HasCreditorLedgerMaintenance Then
                e.Description = "A preferred supplier cannot be used as you do not have license rights to do so"
                Return False
            Else
                Return True
            End If

        End Function

        ''' <summary>
        ''' The parent list contains the target itself, so the check excludes the item with the same
        ''' Id. An object with no ProductSupplierList parent always passes.
        ''' </summary>
        Private Shared Function UniqueSupplier(ByVal target As ProductSupplier, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim parent As ProductSupplierList = TryCast(target.Parent, ProductSupplierList)
            If parent IsNot Nothing _
            AndAlso parent.Any(Function(p) p.Supplier = target.Supplier _
                                    AndAlso p.Id <> target.Id) Then
                e.Description = "Duplicate preferred suppliers are not allowed"
                Return False
            End If

            Return True
        End Function


        ''' <summary>
        ''' Always returns True, because this rule adjusts priorities instead of validating them.
        ''' For example, with siblings at 1, 2 and 3, a new item at 0 becomes 4, since the maximum
        ''' also counts the target's 0. An item alone in the list becomes 1.
        ''' </summary>
        Private Shared Function RenumberPriority(ByVal target As ProductSupplier, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim parent As ProductSupplierList = TryCast(target.Parent, ProductSupplierList)
            If parent IsNot Nothing Then
                If target.Priority = 0 Then
                    target.Priority = parent.Max(Function(obj) obj.Priority) + 1
                Else
                    ' The count includes the target itself, so a value above 1 means another item
                    ' already holds this priority. For example, setting an item to 2 when other
                    ' items hold 1, 2 and 3 moves the old 2 to 3 and the old 3 to 4.
                    If parent.Where(Function(obj) obj.Priority = target.Priority).Count > 1 Then
                        For Each Item In parent.Where(Function(obj) obj.Id <> target.Id _
                                                        And obj.Priority >= target.Priority)
                            ' BypassPropertyChecks updates the sibling without running its rules,
                            ' so the shift does not cascade through each sibling's
                            ' RenumberPriority. MarkDirty(True) flags the sibling so that it is
                            ' saved with the list.
                            Using Item.BypassPropertyChecks
                                Item.Priority += 1
                                Item.MarkDirty(True)
                            End Using
                        Next
                    End If

                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' This rule runs after RenumberPriority, so it fails only if a clash remains after
        ''' renumbering. Items that match by Id are ignored, as in UniqueSupplier.
        ''' </summary>
        Private Shared Function UniquePriority(ByVal target As ProductSupplier, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim parent As ProductSupplierList = TryCast(target.Parent, ProductSupplierList)
            If parent IsNot Nothing _
            AndAlso parent.Any(Function(p) p.Priority = target.Priority _
                                    AndAlso p.Id <> target.Id) Then
                e.Description = "Duplicate supplier priorities are not allowed"
                Return False
            End If

            Return True
        End Function
        ''' <summary>
        ''' Validates the UnitOfMeasure property
        ''' </summary>
        Private Shared Function IsValidUOM(target As ProductSupplier, e As RuleArgs) As Boolean
            ' Unit 0 means no unit, so there is nothing to check against the product.
            If target.UnitOfMeasure = 0 Then
                Return True
            End If

            Dim parent = TryCast(target.Parent, ProductSupplierList)
            ' The description is set before the test but is only shown when the product has no
            ' purchasable unit with this id. Without a parent list or root parent, the rule
            ' passes.
            If parent IsNot Nothing AndAlso parent.RootParent IsNot Nothing Then
                e.Description = "Unit of Measure must be assigned to the product"
                Return parent.RootParent.ProductUnitsOfMeasure.Any(Function(o) o.UnitOfMeasureId = target.UnitOfMeasure _
                                                                    AndAlso o.CanPurchase)
            End If

            Return True
        End Function

#End Region

#Region " Constructors "
        ''' <summary>
        ''' Besides forcing use of the factory methods, the constructor turns off the
        ''' IEditableObject support for this object.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
            Me.DisableIEditableObject = True
        End Sub
#End Region

#Region " Data Access "

        ''' <summary>
        ''' Builds the object from the reader's current row through Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductSupplier
            Return Csla.DataPortal.FetchChild(Of ProductSupplier)(dr)
        End Function

        ''' <summary>
        ''' Creates a new child through Child_Create, which gives it a fresh id and priority 0.
        ''' </summary>
        Friend Shared Function GetObject() As ProductSupplier
            Return Csla.DataPortal.CreateChild(Of ProductSupplier)()
        End Function

#Region " System Layer "
        Protected Overrides Sub Child_Create()
            ' Priority 0 lets RenumberPriority place the new item after the existing ones once it
            ' is validated inside the list.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_PriorityProperty, 0)
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("ProductSupplierId"))
                LoadProperty(_SupplierProperty, .GetInteger("SupplierId"))
                LoadProperty(_SupplierProductCodeProperty, .GetString("Code"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_IsBackToBackSupplierProperty, .GetBoolean("IsBackToBackSupplier"))
                LoadProperty(_PriorityProperty, .GetInteger("SupplierPriority"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                ' The quantity columns may be null, which matches the nullable decimal properties.
                ' The UnitOfMeasureQuantity column holds the quantity break.
                LoadProperty(_UnitOfMeasureQuantityBreakProperty, .GetNullableDecimal("UnitOfMeasureQuantity"))
                LoadProperty(_UnitOfMeasureMinimumQuantityProperty, .GetNullableDecimal("UnitOfMeasureMinimumQuantity"))
                LoadProperty(_DaysToDeliverProperty, .GetNullableDecimal("DaysToDeliver"))

            End With
        End Sub

        ''' <summary>
        ''' Inserts and updates share DoInsertUpdate because the merge procedure handles both cases.
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal parentId As Integer)
            DoInsertUpdate(parentId)
        End Sub

        Private Overloads Sub Child_Update(ByVal parentId As Integer)
            DoInsertUpdate(parentId)
        End Sub

        ''' <summary>
        ''' The row to remove is identified only by this object's own Id.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf(ByVal ParentId As Integer)
            Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using Cmd = CM.Connection.CreateCommand
                    With Cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[ic].[deleteProductSupplier]"
                        .Parameters.AddWithValue("@ProductSupplierId", Me.Id)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The current Id goes in as an input-output parameter. The merge procedure decides whether
        ''' to insert or update and hands back the id of the stored row.
        ''' </summary>
        Private Sub DoInsertUpdate(ByVal ParentId As Integer)

            Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using Cmd = CM.Connection.CreateCommand

                    With Cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[ic].[mergeProductSupplier]"

                        ' output the new identity value
                        Dim productIdParameter As New SqlParameter("@ProductSupplierId", SqlDbType.Int)
                        productIdParameter.Direction = ParameterDirection.InputOutput
                        productIdParameter.Value = Me.Id

                        ' BypassPropertyChecks lets the values be read for saving without property
                        ' authorization checks.
                        Using bpcs = Me.BypassPropertyChecks
                            .Parameters.Add(productIdParameter)
                            .Parameters.AddWithValue("@ProductId", ParentId)
                            .Parameters.AddWithValue("@SupplierId", Me.Supplier)
                            .Parameters.AddWithValue("@Code", IIf(String.IsNullOrWhiteSpace(SupplierProductCode), DBNull.Value, SupplierProductCode))
                            .Parameters.AddWithValue("@Notes", Me.Notes)
                            .Parameters.AddWithValue("@IsBackToBackSupplier", Me.IsBackToBackSupplier)
                            .Parameters.AddWithValue("@SupplierPriority", Me.Priority)
                            .Parameters.AddWithValue("@UnitOfMeasureId", Me.UnitOfMeasure)
                            ' The quantities are sent as null whenever there is no unit or the
                            ' value is missing. This matches the clearing done in
                            ' UnitOfMeasureChanged.
                            .Parameters.AddWithValue("@UnitOfMeasureMinimumQuantity", IIf(Me.UnitOfMeasure = 0 OrElse Me.UnitOfMeasureMinimumQuantity Is Nothing, DBNull.Value, Me.UnitOfMeasureMinimumQuantity.GetValueOrDefault))
                            .Parameters.AddWithValue("@UnitOfMeasureQuantity", IIf(Me.UnitOfMeasure = 0 OrElse Me.UnitOfMeasureQuantityBreak Is Nothing, DBNull.Value, Me.UnitOfMeasureQuantityBreak.GetValueOrDefault))
                            .Parameters.AddWithValue("@DaysToDeliver", IIf(Me.DaysToDeliver Is Nothing, DBNull.Value, Me.DaysToDeliver.GetValueOrDefault))

                            .ExecuteNonQuery()

                            ' Reloading the returned id means later updates and deletes target the
                            ' stored row instead of the id from GetNextId.
                            LoadProperty(_IdProperty, Convert.ToInt32(productIdParameter.Value))
                        End Using

                    End With
                End Using
            End Using
        End Sub


#End Region

#End Region
    End Class
End Namespace
