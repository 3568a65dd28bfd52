' Keeps an inventory-product line on a job estimate template in step with the chosen product. When
' the product account changes, validation rules fill in the description, a job-enabled stock
' location and a default unit of measure. They then price the line from the product's stock costs.
' The stock check counts this template's earlier lines for the same product and location.
' Creation, fetch and persistence are handled by the base line class, and this class only fixes
' the line type to IC.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction

Namespace JobCosting
    <Serializable()>
    Public NotInheritable Class ICJobEstimateTemplateLine
        Inherits JobEstimateTemplateLine
        Implements IProductDetail

#Region "Properties"
        ''' <summary>
        ''' Resolved from the shared detail cache on every read, keyed by the product account, so it
        ''' reflects the currently selected product.
        ''' </summary>
        Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Account)
            End Get
        End Property
        Public ReadOnly Property LocationDetails As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Location)
            End Get
        End Property
        Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Conversion factor from the selected unit of measure to the product's base unit, looked
        ''' up on the product's own unit list.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property
        ''' <summary>
        ''' Inventory lines may only post against the Materials cost category; a new single-item
        ''' list is built on each read.
        ''' </summary>
        Public Overrides ReadOnly Property AllowedBaseCostCategories As IEnumerable(Of Core.Enumerations.BaseCostCategory)
            Get
                Return New List(Of BaseCostCategory)({BaseCostCategory.Materials})
            End Get
        End Property

#End Region

#Region " Construction "

        Protected Sub New()
            ' require use of DataPortal
        End Sub

        ''' <summary>
        ''' Creates a blank child line through the data portal, which runs the parameterless
        ''' Child_Create below.
        ''' </summary>
        Protected Friend Shared Function NewObject() As ICJobEstimateTemplateLine
            Return DataPortal.CreateChild(Of ICJobEstimateTemplateLine)()
        End Function

        ''' <summary>
        ''' Builds a new IC line copied from another template line, routed to Child_Create(source).
        ''' </summary>
        Protected Friend Shared Function GetObject(source As JobEstimateTemplateLine) As ICJobEstimateTemplateLine
            Return DataPortal.CreateChild(Of ICJobEstimateTemplateLine)(source)
        End Function

        ''' <summary>
        ''' Fetches from the current reader row and passes JobLineType.IC so the shared fetch logic
        ''' knows the line type.
        ''' </summary>
        Protected Friend Shared Function GetObject(edr As Core.Data.ExtendedSafeDataReader) As ICJobEstimateTemplateLine
            Return DataPortal.FetchChild(Of ICJobEstimateTemplateLine)(edr, JobLineType.IC)
        End Function

#End Region
#Region "CanWrite"

        ''' <summary>
        ''' Location and unit of measure stay editable here whatever the base class decides, since
        ''' inventory lines need both chosen per product.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If propertyName.Equals(_LocationProperty.Name) OrElse
                propertyName.Equals(_UnitOfMeasureProperty.Name) Then Return True

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region "Validation Rules"
        ''' <summary>
        ''' CSLA runs rules for a property in ascending priority order. So the required and
        ''' product-validity checks (0) run before the product defaults and location/unit checks
        ''' (1), the cost update (2) and the cost-category rule (3).
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of ICJobEstimateTemplateLine)(AddressOf ValueRequired, JobEstimateTemplateLine._AccountProperty, 0)
            'Rule to update Product related properties
            ValidationRules.AddRule(Of ICJobEstimateTemplateLine)(AddressOf UpdateProductRelatedProperties, JobEstimateTemplateLine._AccountProperty, 1)
            'Rule to Validate Product
            ValidationRules.AddRule(Of ICJobEstimateTemplateLine)(AddressOf CommonRules.ValidProduct, JobEstimateTemplateLine._AccountProperty, 0)
            ValidationRules.AddRule(Of ICJobEstimateTemplateLine)(AddressOf CostCategoryChanged, JobEstimateTemplateLine._AccountProperty, 3)
            ValidationRules.AddRule(Of ICJobEstimateTemplateLine)(AddressOf CostCategoryChanged, JobEstimateTemplateLine._UnitOfMeasureProperty, 3)
            'Rule to Update UnitCost
            ValidationRules.AddRule(Of ICJobEstimateTemplateLine)(AddressOf UpdateProductCost, JobEstimateTemplateLine._AccountProperty, 2)
            ValidationRules.AddRule(Of ICJobEstimateTemplateLine)(AddressOf UpdateProductCost, JobEstimateTemplateLine._LocationProperty, 2)
            ValidationRules.AddRule(Of ICJobEstimateTemplateLine)(AddressOf UpdateProductCost, JobEstimateTemplateLine._UnitOfMeasureProperty, 2)
            ValidationRules.AddRule(Of ICJobEstimateTemplateLine)(AddressOf UpdateProductCost, JobEstimateTemplateLine._QuantityProperty, 2)
            'Rule to Validate Location
            ValidationRules.AddRule(Of ICJobEstimateTemplateLine)(AddressOf ValidateLocation, JobEstimateTemplateLine._LocationProperty, 1)
            'Rule to Validate Unit of Measure
            ValidationRules.AddRule(Of ICJobEstimateTemplateLine)(AddressOf ValidateUnitOfMeasure, JobEstimateTemplateLine._UnitOfMeasureProperty, 1)
        End Sub

        ''' <summary>
        ''' Fills in defaults only when the account field is dirty and rules are in the Normal
        ''' state; it always reports success. For the unit, it prefers a base unit that can be sold
        ''' or bought. If there is none, it falls back to the last sellable or buyable unit, and
        ''' otherwise clears the unit.
        ''' </summary>
        Private Shared Function UpdateProductRelatedProperties(target As ICJobEstimateTemplateLine, e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.Normal Then Return True
            If target.FieldManager.IsFieldDirty(_AccountProperty) Then
                target.Description = target.ProductDetails.Description
                Dim locationDetail As ProductLocationDetailInfo = target.ProductDetails.ProductLocations.FirstOrDefault(Function(obj) obj.AllowJobs)
                target.Location = If(locationDetail Is Nothing, Nothing, locationDetail.Id)
                Dim uOM As ProductUnitOfMeasureDetailInfo = target.ProductDetails.ProductUnitOfMeasures.FirstOrDefault(Function(obj) (obj.CanSell OrElse obj.CanBuy) AndAlso obj.Base)
                If uOM Is Nothing Then uOM = target.ProductDetails.ProductUnitOfMeasures.LastOrDefault(Function(obj) obj.CanSell OrElse obj.CanBuy)
                target.UnitOfMeasure = If(uOM Is Nothing, Nothing, uOM.Id)
            End If
            Return True
        End Function

        ''' <summary>
        ''' The common location check runs first. If the product has no location with this Id that
        ''' allows jobs, the result becomes invalid and the product-specific message replaces any
        ''' earlier description.
        ''' </summary>
        Private Shared Function ValidateLocation(target As ICJobEstimateTemplateLine, e As Csla.Validation.RuleArgs) As Boolean
            Dim isValid As Boolean = CommonRules.ValidLocation(target, e)
            If Not target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.Location AndAlso obj.AllowJobs) Then
                e.Description = "A valid location that can be stocked from by the product must be selected"
                isValid = False
            End If
            Return isValid
        End Function

        ''' <summary>
        ''' Like ValidateLocation, but requires the unit to be one of the product's own units; it
        ''' does not check whether that unit can be sold or bought.
        ''' </summary>
        Private Shared Function ValidateUnitOfMeasure(target As ICJobEstimateTemplateLine, e As Csla.Validation.RuleArgs) As Boolean
            Dim isValid As Boolean = CommonRules.ValidUnitOfMeasure(target, e)
            If Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure) Then
                e.Description = "A valid unit of measure used by the product must be selected"
                isValid = False
            End If
            Return isValid
        End Function

        ''' <summary>
        ''' Base quantity of the same product at the location on the template's earlier lines.
        ''' </summary>
        Private Function GetStockUsedForLocation(ByVal locationId As Integer) As Decimal
            ' Only lines with a lower LineNo count, so each line sees stock already used above it.
            ' For example, earlier lines with base quantities 4 and 6 give 10 for the third line.
            If Parent Is Nothing Then Return 0D
            Return DirectCast(Parent, JobEstimateTemplateLineList).Where(Function(obj) obj.LineNo < Me.LineNo AndAlso obj.AccountType = JobLineType.IC AndAlso obj.Location = locationId AndAlso obj.Account = Me.Account).Sum(Function(obj) obj.BaseQuantity)
        End Function

        ''' <summary>
        ''' Prices only new lines that belong to a list, and only when rules are in the Normal
        ''' state.
        ''' </summary>
        Private Shared Function UpdateProductCost(target As ICJobEstimateTemplateLine, e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.Normal Then Return True
            If target.Parent IsNot Nothing AndAlso
                target.IsNew Then
                ' Falls back to last cost when the product is not standard-costed, its unit cost
                ' cannot be edited, and earlier lines already use more than is on hand. For
                ' example, with 5 on hand and 8 used, 5 - 8 = -3, and last cost 2.50 times factor
                ' 12 gives 30.
                If target.ProductDetails.CostingMethod <> InventoryCostingMethod.Standard AndAlso
                    Not target.ProductDetails.AllowUnitCostEdit AndAlso
                    target.ProductDetails.GetStockOnHand(target.Location) - target.GetStockUsedForLocation(target.Location) < 0 Then
                    target.UnitCost = target.ProductDetails.GetLastCost(target.Location) * target.UnitOfMeasureFactor
                Else
                    ' Otherwise it costs the absolute base quantity from stock and spreads that
                    ' over the absolute line quantity. For example, 24 base units costing 60
                    ' across a quantity of 2 gives 30 per unit.
                    target.UnitCost = target.ProductDetails.GetStockCost(target.Location, 0D, Math.Abs(target.BaseQuantity), Nothing, Nothing).SafeDivide(Math.Abs(target.Quantity))
                End If
            End If
            Return True
        End Function

#End Region

#Region "Parent Load"


        Private Sub Child_Create()
            ' The line type is loaded before the base create runs, so base defaults already see an
            ' IC line.
            LoadProperty(_AccountTypeProperty, JobLineType.IC)
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create(source As JobEstimateTemplateLine)
            ' The IC type is set and base defaults are applied first, and then the source line's
            ' values are copied on top.
            Child_Create()
            MyBase.Child_Create(source)
        End Sub

#End Region

#Region "Data Access"

        Private Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader, AccountType As JobLineType)
            OnFetch(edr, AccountType)
        End Sub

        ''' <summary>
        ''' Insert and update share the same base persistence routine.
        ''' </summary>
        Private Sub Child_Insert(parent As JobEstimateTemplate)
            OnInsertUpdate(parent)
        End Sub
        Private Sub Child_Update(parent As JobEstimateTemplate)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_DeleteSelf(parent As JobEstimateTemplate)
            OnDeleteSelf(parent)
        End Sub

#End Region
    End Class
End Namespace
