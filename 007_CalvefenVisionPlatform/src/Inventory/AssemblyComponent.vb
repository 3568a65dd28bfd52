' Models one line of a bill of materials as a CSLA child business object, normally held in an
' AssemblyComponentList under an Assembly. When the product, quantity or unit changes, validation
' rules fill in the description, a default unit, an estimated unit cost and the product's own
' component list. The same rules reject circular or licence-barred nesting and by-product lines
' the parent assembly cannot have. Costs come from AssemblyDetailInfo through DetailInfoCache,
' scaled by wastage and the unit factor. Lines are read from a data reader and saved through
' stored procedures; lines that are not directly under an Assembly-rooted list count as
' sub-assembly lines, are read-only and are never saved.
Imports Csla
Imports Csla.Data
Imports RuleArgs = Csla.Validation.RuleArgs
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Licensing

Namespace Inventory

    ''' <summary>
    ''' Serializable so the object can pass through the CSLA data portal and be cloned, which Copy
    ''' relies on.
    ''' </summary>
    <Serializable()> _
    Public Class AssemblyComponent
        Inherits CalvefenGeneralBusinessBase(Of AssemblyComponent)
        Implements ICloneAsNew

#Region " Business Properties and Methods "

#Region " Property Definitions "

        ''' <summary>
        ''' Id is only ever set through LoadProperty: from GetNextId for new or copied lines, from
        ''' the reader on fetch, and from the stored procedure's output after a save.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' The ProductId and Quantity registrations are Friend and not ReadOnly, so other types in
        ''' this assembly can reach these property infos.
        ''' </summary>
        Friend Shared _ProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductId)
        Private Shared ReadOnly _ItemTypeProperty As PropertyInfo(Of ComponentItemType) = RegisterProperty(Of ComponentItemType)(Function(c) c.ItemType)
        Friend Shared _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)
        Private Shared ReadOnly _WastagePercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WastagePercentage)
        Private Shared ReadOnly _IsReturnableProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsReturnable)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Not loaded on fetch; filled lazily by Components, or replaced when the product changes
        ''' or RefreshSubAssemblyComponents is called.
        ''' </summary>
        Private Shared ReadOnly _ComponentsProperty As PropertyInfo(Of AssemblyComponentList) = RegisterProperty(Of AssemblyComponentList)(Function(c) c.Components)
        ''' <summary>
        ''' UnitCost has no setter and is only loaded from the cost estimate during fetch and in the
        ''' product and quantity rules.
        ''' </summary>
        Private Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCost)
        Private Shared ReadOnly _SetupAndTeardownCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SetupAndTeardownCost)

#End Region

#Region " Property Overrides "

        ''' <summary>
        ''' False only when the line sits in a list whose RootParent is an Assembly; a line with no
        ''' parent, or one in a list rooted elsewhere, counts as a sub-assembly line, which makes
        ''' every property read-only in CanWriteProperty and skips the save in DoInsertUpdate.
        ''' </summary>
        Public ReadOnly Property IsSubAssembly() As Boolean
            Get
                Dim parentList = TryCast(Parent, AssemblyComponentList)
                If parentList IsNot Nothing AndAlso parentList.RootParent IsNot Nothing AndAlso TypeOf parentList.RootParent Is Assembly Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nothing when the line is not in an AssemblyComponentList; ValidChild, ValidQuantity and
        ''' DefaultCostingLocation read its members directly, so they expect the line to be in such
        ''' a list.
        ''' </summary>
        Public ReadOnly Property LineParent As Assembly
            Get
                If Parent IsNot Nothing AndAlso TypeOf Parent Is AssemblyComponentList Then
                    Return DirectCast(Parent, AssemblyComponentList).LineParent
                Else
                    Return Nothing
                End If
            End Get
        End Property

        <Required()> Public Property ProductId() As Integer
            Get
                Return GetProperty(_ProductIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProductIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Fetched from the shared DetailInfoCache by ProductId, with GetObjectByProduct passed as
        ''' the loader; product details, cost estimates and the manufacturing flags all come through
        ''' this object.
        ''' </summary>
        Public ReadOnly Property AssemblyDetails() As AssemblyDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AssemblyDetailInfo)(ProductId, AddressOf AssemblyDetailInfo.GetObjectByProduct)
            End Get
        End Property

        Public ReadOnly Property ProductDetails() As ProductDetailInfo
            Get
                Return AssemblyDetails.ProductDetails
            End Get
        End Property

        <Required()> _
        Public Property ItemType() As ComponentItemType
            Get
                Return GetProperty(_ItemTypeProperty)
            End Get
            Set(ByVal value As ComponentItemType)
                SetProperty(_ItemTypeProperty, value)
            End Set
        End Property

        Public Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_QuantityProperty, value)
            End Set
        End Property

        Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Factor of the selected unit taken from the product's own unit list; cost estimates
        ''' multiply the wastage-adjusted quantity by it, and it is saved with the line.
        ''' </summary>
        Public ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        Public Property UnitOfMeasure() As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_UnitOfMeasureProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The 0 to 99.99 range keeps the divisor 1 - WastagePercentage / 100 at or above 0.0001 in
        ''' Cost and in the cost estimates.
        ''' </summary>
        <Range(0, 99.99)> Public Property WastagePercentage() As Decimal
            Get
                Return GetProperty(_WastagePercentageProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_WastagePercentageProperty, value)
            End Set
        End Property

        Public Property IsReturnable() As Boolean
            Get
                Return GetProperty(_IsReturnableProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsReturnableProperty, value)
            End Set
        End Property

        <StringLength(100)> Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Lazy load: the first read queries the product's components by ProductId, and later reads
        ''' return the stored list until it is reloaded.
        ''' </summary>
        Public ReadOnly Property Components() As AssemblyComponentList
            Get
                If Not FieldManager.FieldExists(_ComponentsProperty) Then
                    LoadProperty(_ComponentsProperty, AssemblyComponentList.GetListByProduct(ProductId))
                End If
                Return GetProperty(_ComponentsProperty)
            End Get
        End Property

        ''' <summary>
        ''' One-based position in the parent list, or 0 outside a list; it is saved as the sort
        ''' order, so reordering the list changes what is stored.
        ''' </summary>
        Public ReadOnly Property LineNo() As Integer
            Get
                If TypeOf Parent Is AssemblyComponentList Then
                    Return DirectCast(Parent, AssemblyComponentList).IndexOf(Me) + 1
                Else
                    Return 0
                End If
            End Get
        End Property

        Public ReadOnly Property CanManufactureOnTheFly() As Boolean
            Get
                Return (AssemblyDetails.CanManufacture AndAlso AssemblyDetails.CanManufactureOnTheFly)
            End Get
        End Property

        Public ReadOnly Property IsAssembly() As Boolean
            Get
                Return AssemblyDetails.CanManufacture
            End Get
        End Property

        ''' <summary>
        ''' Rounded half away from zero to four places, so a stored 1.23455 reads as 1.2346.
        ''' </summary>
        <PositiveRange()> Public ReadOnly Property UnitCost() As Decimal
            Get
                Return Math.Round(ReadProperty(_UnitCostProperty), 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Quantity is grossed up for wastage before pricing: quantity 2, wastage 20 and unit cost
        ''' 4 give 2 / 0.8 = 2.5 and 2.5 * 4 = 10, rounded to Currency.Decimals reached through
        ''' UserDefaultManager.
        ''' </summary>
        Public ReadOnly Property Cost() As Decimal
            Get
                Return Math.Round(((Quantity.SafeDivide(1 - (WastagePercentage / 100))) * UnitCost), UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        <PositiveRange> Public Property SetupAndTeardownCost() As Decimal
            Get
                Return GetProperty(_SetupAndTeardownCostProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_SetupAndTeardownCostProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Costing location of the owning assembly when the line is in a list, otherwise the
        ''' default held by DefaultManager.
        ''' </summary>
        Private ReadOnly Property DefaultCostingLocation As Integer
            Get
                If TypeOf Parent Is AssemblyComponentList Then
                    Return CType(Parent, AssemblyComponentList).LineParent.DefaultCostingLocation
                Else
                    Return DefaultManager.GetManager.MF.DefaultCostingLocation
                End If
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Friend wrappers so other types in this assembly can set CSLA's protected dirty and old
        ''' states on a line.
        ''' </summary>
        Friend Sub MarkAsDirty()
            MarkDirty()
        End Sub

        Friend Sub MarkAsOld()
            MarkOld()
        End Sub

        ''' <summary>
        ''' The clone gets a fresh Id and is marked new so saving it inserts a row; rules run in the
        ''' OnFetch state, so UpdateAssemblyDetailInfo and QuantityChanged skip and the copied unit
        ''' cost and description are kept.
        ''' </summary>
        Public Function Copy() As AssemblyComponent
            Dim dto = Me.Clone

            dto.LoadProperty(_IdProperty, GetNextId)
            dto.MarkNew()
            dto.CheckRules(ValidationRuleState.OnFetch)

            Return dto
        End Function

        ''' <summary>
        ''' Replaces whatever list the lazy getter or the product rule loaded with a fresh query by
        ''' ProductId.
        ''' </summary>
        Friend Sub RefreshSubAssemblyComponents()
            LoadProperty(_ComponentsProperty, AssemblyComponentList.GetListByProduct(ProductId))
        End Sub

        ''' <summary>
        ''' Sub-assembly lines refuse every write. Wastage is writable only while Quantity is zero
        ''' or more, because by-product lines with a negative quantity have wastage forced to zero
        ''' by ValidQuantity; that check does not consult the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If IsSubAssembly Then Return False
            If propertyName.Equals(_WastagePercentageProperty.Name) Then
                Return (Quantity >= 0)
            ElseIf propertyName.Equals(_SetupAndTeardownCostProperty.Name) Then
                ' Setup and teardown cost is only writable on labour and overhead lines.
                Return (ItemType = ComponentItemType.LabourItem OrElse ItemType = ComponentItemType.OverheadCost) AndAlso MyBase.CanWriteProperty(propertyName)
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' CSLA runs lower priority numbers first, so UpdateAssemblyDetailInfo at 0 fills the
        ''' description, unit and cost before the product checks at 1, the unit check at 2 and the
        ''' cost refresh at 3.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of AssemblyComponent)(AddressOf ValidChild, _ProductIdProperty, 1)
            ValidationRules.AddRule(Of AssemblyComponent)(AddressOf UpdateAssemblyDetailInfo, _ProductIdProperty, 0)
            ValidationRules.AddRule(Of AssemblyComponent)(AddressOf ZeroSetupTearDownCost, _ItemTypeProperty)
            ValidationRules.AddRule(Of AssemblyComponent)(AddressOf ValidQuantity, _QuantityProperty)
            ValidationRules.AddRule(Of AssemblyComponent)(AddressOf IsValidUoM, _UnitOfMeasureProperty, 2)
            ValidationRules.AddRule(Of AssemblyComponent)(AddressOf QuantityChanged, _QuantityProperty, 3)
            ValidationRules.AddRule(Of AssemblyComponent)(AddressOf QuantityChanged, _UnitOfMeasureProperty, 3)
            ' Changing ProductId re-checks the unit against the new product, and changing ItemType
            ' re-runs the quantity rules, because ValidQuantity depends on the item type.
            ValidationRules.AddDependentProperty(_ProductIdProperty, _UnitOfMeasureProperty)
            ValidationRules.AddDependentProperty(_ItemTypeProperty, _QuantityProperty)
            ValidationRules.AddRule(Of AssemblyComponent)(AddressOf CommonRules.ValidInventoryProduct, _ProductIdProperty, 1)
        End Sub

        ''' <summary>
        ''' The unit must be one of the product's units marked CanSell before the shared
        ''' unit-of-measure rule is consulted.
        ''' </summary>
        Protected Shared Function IsValidUoM(target As AssemblyComponent, e As RuleArgs) As Boolean
            If Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure AndAlso obj.CanSell) Then
                e.Description = "A valid unit of measure that can be sold must be selected"
                Return False
            End If

            Return CommonRules.ValidUnitOfMeasure(target, e)
        End Function

        ''' <summary>
        ''' Three checks in order, where the first failure sets the message: the product may not be
        ''' the assembly itself, multi-level nesting needs the licence feature, and the product may
        ''' not already be an ancestor of this assembly.
        ''' </summary>
        Private Shared Function ValidChild(target As AssemblyComponent, e As RuleArgs) As Boolean
            Dim parent As Assembly
            If TypeOf target.Parent Is AssemblyComponentList Then
                parent = TryCast(DirectCast(target.Parent, AssemblyComponentList).RootParent, Assembly)
            Else
                parent = Nothing
            End If
            If parent IsNot Nothing AndAlso parent.ProductId = target.ProductId Then
                e.Description = "You cannot make the selected item a child of itself."
                Return False
            End If
            ' A valid AssemblyDetails for the chosen product means it is itself an assembly, which
            ' a single-level licence does not allow as a component.
            If Not LicenseRights.FeatureRights.HasMultiLevelManufacturing AndAlso (target.AssemblyDetails.IsValid) Then
                e.Description = "You cannot create multi-level Assemblies with your current licence (Single Level Only)."
                Return False
            End If
            ' Passes the owning assembly's product as @ProductId and this line's product as
            ' @ParentProductId; any count above zero rejects the line.
            If ScalarCommand.Execute(Of Integer)(String.Format("EXEC {0} {1}, {2}", "[ic].[getProductInParentAssembliesCount]", "@ProductId", "@ParentProductId"), New Dictionary(Of String, Object) From {{"@ProductId", target.LineParent.ProductId},
                                                                                                        {"@ParentProductId", target.ProductId}}) > 0 Then
                e.Description = "You cannot add the component as it is already a parent of this assembly."
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Registered on ItemType, so switching a line away from labour or overhead clears its
        ''' setup cost; it always returns True and never reports a broken rule.
        ''' </summary>
        Private Shared Function ZeroSetupTearDownCost(target As AssemblyComponent, e As RuleArgs) As Boolean
            If target.ItemType <> ComponentItemType.LabourItem AndAlso target.ItemType <> ComponentItemType.OverheadCost AndAlso target.SetupAndTeardownCost <> 0 Then
                ' The setup cost is only kept for labour and overhead lines. It is cleared with
                ' property checks bypassed because CanWriteProperty does not allow it on other lines.
                Using target.BypassPropertyChecks
                    target.LoadProperty(_SetupAndTeardownCostProperty, 0D)
                End Using
            End If
            Return True
        End Function

        ''' <summary>
        ''' Acts only on a full rule run with ProductId changed, which skips rule runs started in
        ''' the OnFetch state, such as Copy's.
        ''' </summary>
        Private Shared Function UpdateAssemblyDetailInfo(target As AssemblyComponent, e As RuleArgs) As Boolean
            If target.RuleState = ValidationRuleState.All AndAlso target.FieldManager.IsFieldDirty(_ProductIdProperty) Then
                ' A description the user has already edited is kept; otherwise it follows the new
                ' product.
                If Not target.FieldManager.IsFieldDirty(_DescriptionProperty) Then
                    target.Description = target.AssemblyDetails.Description
                End If
                ' With no unit chosen yet, the product's base unit that can be sold becomes the
                ' default.
                If target.UnitOfMeasure = 0 Then target.LoadProperty(_UnitOfMeasureProperty, target.ProductDetails.ProductUnitOfMeasures.FirstOrDefault(Function(obj) obj.CanSell AndAlso obj.Base).Id)
                ' Estimated for the gross quantity in base units: quantity 3, wastage 25 and
                ' factor 12 ask for 3 / 0.75 * 12 = 48.
                target.LoadProperty(_UnitCostProperty, target.AssemblyDetails.GetEstimatedCost(target.DefaultCostingLocation, (target.Quantity.SafeDivide(1 - (target.WastagePercentage / 100))) * target.UnitOfMeasureFactor, False))
                target.LoadProperty(_ComponentsProperty, AssemblyComponentList.GetListByProduct(target.ProductId))
            End If
            Return True
        End Function

        ''' <summary>
        ''' Shared by Quantity and UnitOfMeasure; it looks up the property info by the rule's
        ''' property name so one method serves both.
        ''' </summary>
        Private Shared Function QuantityChanged(target As AssemblyComponent, e As RuleArgs) As Boolean
            If target.RuleState = ValidationRuleState.All Then
                Dim prop As Csla.Core.IPropertyInfo = target.FieldManager.GetRegisteredProperties.First(Function(p) p.Name = e.PropertyName)
                If target.FieldManager.IsFieldDirty(prop) Then
                    target.LoadProperty(_UnitCostProperty, target.AssemblyDetails.GetEstimatedCost(target.DefaultCostingLocation, (target.Quantity.SafeDivide(1 - (target.WastagePercentage / 100))) * target.UnitOfMeasureFactor, False))
                    ' Marking the field clean stops later rule runs from repricing again until the
                    ' value changes once more.
                    target.FieldManager.GetFieldData(prop).MarkClean()
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' A negative quantity marks a by-product. Positive and zero quantities always pass, and
        ''' the by-product checks stop at the first failing case.
        ''' </summary>
        Private Shared Function ValidQuantity(target As AssemblyComponent, e As RuleArgs) As Boolean
            If target.Quantity < 0 Then
                If target.ItemType <> ComponentItemType.NormalItem Then
                    e.Description = "Only normal items can be used as a by-product"
                    Return False
                ElseIf target.IsAssembly AndAlso target.AssemblyDetails.IsExplodable Then
                    e.Description = "Sub-assemblies that allow explosion cannot be used as a by-product "
                    Return False
                ElseIf target.LineParent.CanManufactureOnDelivery Then
                    e.Description = "The assembly allows manufacture on delivery and therefore cannot have by-products "
                    Return False
                ElseIf target.LineParent.CanManufactureOnDemand Then
                    e.Description = "The assembly allows manufacture on demand and therefore cannot have by-products "
                    Return False
                ElseIf target.LineParent.Components.Any(Function(obj) obj.Id <> target.Id AndAlso obj.ProductId = target.ProductId AndAlso obj.Quantity > 0) Then
                    e.Description = "Items cannot exist on the same assembly as both a component and a by-product"
                    Return False
                End If
                ' A valid by-product has no wastage, and CanWriteProperty keeps it read-only while
                ' the quantity stays negative.
                target.LoadProperty(_WastagePercentageProperty, 0D)
            End If
            Return True
        End Function


#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so lines are made only through the factory methods and the data portal.
        ''' </summary>
        Private Sub New()
            DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' The reader must already be positioned on the row; Child_Fetch reads the current record
        ''' only.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As AssemblyComponent
            Return DataPortal.FetchChild(Of AssemblyComponent)(dr)
        End Function

        Friend Shared Function NewObject() As AssemblyComponent
            Return DataPortal.CreateChild(Of AssemblyComponent)()
        End Function

        ''' <summary>
        ''' New lines start as one returnable normal item with an Id from GetNextId, before the base
        ''' class create runs.
        ''' </summary>
        Protected Overrides Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ItemTypeProperty, ComponentItemType.NormalItem)
            LoadProperty(_QuantityProperty, 1D)
            LoadProperty(_IsReturnableProperty, True)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' The item type is stored as an integer and converted to the enumeration.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("AssemblyComponentId"))
                LoadProperty(_ProductIdProperty, .GetInteger("ProductId"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadPropertyConvert(Of ComponentItemType, Integer)(_ItemTypeProperty, .GetInteger("ComponentItemTypeId"))
                LoadProperty(_WastagePercentageProperty, .GetDecimal("WastagePercentage"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_IsReturnableProperty, .GetBoolean("IsReturnable"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                ' Unit cost is not read from the row but estimated from the loaded values, using
                ' the DefaultManager costing location rather than the owning assembly's.
                LoadProperty(_UnitCostProperty, AssemblyDetails.GetEstimatedCost(DefaultManager.GetManager.MF.DefaultCostingLocation, (Quantity.SafeDivide(1 - (WastagePercentage / 100))) * UnitOfMeasureFactor, False))
            End With
        End Sub

        ''' <summary>
        ''' Insert and update share one path because the merge procedure decides which to do from
        ''' the Id it receives.
        ''' </summary>
        Protected Overloads Sub Child_Insert(ByVal parent As Assembly)
            DoInsertUpdate(parent)
        End Sub

        Protected Overloads Sub Child_Update(ByVal parent As Assembly)
            DoInsertUpdate(parent)
        End Sub

        ''' <summary>
        ''' Removes the row by its Id through the delete procedure on the platform connection.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf(ByVal parent As Assembly)
            Using cn As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[deleteAssemblyComponent]"
                    cmd.Parameters.AddWithValue("@AssemblyComponentId", Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Sub-assembly lines are skipped entirely, so saving them writes nothing.
        ''' </summary>
        Private Sub DoInsertUpdate(ByVal parent As Assembly)
            If Not IsSubAssembly Then
                Using cn As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[ic].[mergeAssemblyComponent]"
                        ' The Id goes in and the stored Id comes back through this same parameter.
                        Dim outParam As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@AssemblyComponentId", Id)
                        outParam.Direction = ParameterDirection.InputOutput
                        With cmd
                            .Parameters.AddWithValue("@AssemblyId", parent.Id)
                            .Parameters.AddWithValue("@ProductId", ProductId)
                            .Parameters.AddWithValue("@WastagePercentage", WastagePercentage)
                            ' Stored per unit of the parent's batch, rounded to eight places:
                            ' quantity 1 with batch quantity 3 is stored as 0.33333333.
                            .Parameters.AddWithValue("@Quantity", Math.Round(Me.Quantity / parent.BatchQuantity, 8, MidpointRounding.AwayFromZero))
                            .Parameters.AddWithValue("@IsReturnable", IsReturnable)
                            .Parameters.AddWithValue("@ComponentItemTypeId", Me.ItemType)
                            .Parameters.AddWithValue("@SortOrder", LineNo)
                            .Parameters.AddWithValue("@Description", Me.Description)
                            .Parameters.AddWithValue("@SetupAndTeardownCost", Me.SetupAndTeardownCost)
                            .Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                            .Parameters.AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
                            .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                            .ExecuteNonQuery()
                        End With
                        ' A new line's temporary Id is replaced by the value the procedure
                        ' returned.
                        LoadProperty(_IdProperty, Convert.ToInt32(outParam.Value))
                    End Using
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Gives the line a fresh Id and marks it new so it is inserted on save; unlike Copy, it
        ''' runs no rules.
        ''' </summary>
        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            LoadProperty(_IdProperty, GetNextId)
            MarkNew()
        End Sub

#End Region

    End Class

End Namespace
