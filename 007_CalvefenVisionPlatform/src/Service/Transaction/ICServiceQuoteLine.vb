' Represents a service quote line for an inventory product, where the Account value holds the
' product key. Product, location and unit-of-measure details are read from a shared cache on
' demand. Changing the product fills in the assembly, the description, a default service location
' and a default unit of measure. Dependent-property links then re-run the location, quantity and
' unit rules, so cost and price are recomputed. Cost is worked out only for new lines with a
' parent, while price comes from the product's sales pricing using the root quote's customer,
' service item, priority and date. Creation stamps the line type as IC, and saves and deletes go
' through the base quote line.
Imports Calvefen.Vision.Platform.Core
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Extensions

Namespace Service.Transaction

    <Serializable()> _
    Partial Public NotInheritable Class ICServiceQuoteLine

#Region " Properties and Methods "

        Inherits ServiceQuoteLine
        Implements Inventory.Transaction.IProductDetail

        ''' <summary>
        ''' Keyed by Account, so the product is whatever the account field holds.
        ''' </summary>
        Public ReadOnly Property ProductDetails() As Inventory.ProductDetailInfo Implements Inventory.Transaction.IProductDetail.ProductDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(Me.Account)
            End Get
        End Property

        Public ReadOnly Property LocationDetails() As Inventory.LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Inventory.LocationDetailInfo)(Me.Location)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails() As Inventory.UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Inventory.UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
            End Get
        End Property

        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                ' The factor comes from the product's own unit list, so it depends on both product
                ' and unit. Cost, price and pricing quantity are multiplied by it to move from
                ' base units to the line's unit.
                Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

        Public Overrides ReadOnly Property AllowEditCost() As Boolean
            Get
                ' Cost editing follows the product's own flag.
                Return Me.ProductDetails.AllowUnitCostEdit
            End Get
        End Property

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            Select Case propertyName
                ' Location, unit of measure and assembly can only be written while the root quote
                ' allows writing.
                Case _LocationProperty.Name, _
                     _UnitOfMeasureProperty.Name, _
                     _AssemblyProperty.Name
                    Return Me.RootParent.AllowWrite

                Case Else
                    Return MyBase.CanWriteProperty(propertyName)

            End Select

        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                ' Lower priority numbers run first: product validity at 0; unit, location and the
                ' default-filling rule at 1; and the cost and price recalculations at 5, after
                ' those defaults are in place.
                .AddRule(AddressOf CommonRules.ValidServiceProduct, ServiceQuoteLine._AccountProperty, 0)
                .AddRule(AddressOf IsValidUoM, _UnitOfMeasureProperty, 1)
                .AddRule(AddressOf IsValidLocation, _LocationProperty, 1)
                ' Cost is recalculated on product, quantity, location and unit changes, while
                ' price is recalculated on product, quantity and unit but not location.
                .AddRule(AddressOf UpdateProductCost, _AccountProperty, 5)
                .AddRule(AddressOf UpdateProductCost, _QuantityProperty, 5)
                .AddRule(AddressOf UpdateProductCost, _LocationProperty, 5)
                .AddRule(AddressOf UpdateProductPrice, _AccountProperty, 5)
                .AddRule(AddressOf UpdateProductPrice, _QuantityProperty, 5)
                .AddRule(AddressOf UpdateProductCost, _UnitOfMeasureProperty, 5)
                .AddRule(AddressOf UpdateProductPrice, _UnitOfMeasureProperty, 5)
                .AddRule(AddressOf UpdateProductRelatedProperties, _AccountProperty, 1)

                ' Each link re-checks the second property's rules when the first changes. A
                ' product change therefore re-validates location and unit and, through quantity,
                ' recosts and reprices the line.
                .AddDependentProperty(_AccountProperty, _LocationProperty)
                .AddDependentProperty(_AccountProperty, _QuantityProperty)
                .AddDependentProperty(_LocationProperty, _QuantityProperty)
                .AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)
                .AddDependentProperty(_UnitOfMeasureProperty, _QuantityProperty)

            End With
        End Sub

        Private Shared Function IsValidLocation(ByVal target As ICServiceQuoteLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' The checks narrow step by step: the location must exist, must be one of the
            ' product's locations, and that product location must allow service.
            If Not target.LocationDetails.IsValid Then
                e.Description = "A valid location must be selected"
                Return False
            ElseIf Not target.ProductDetails.ProductLocations.Any(Function(obj As Inventory.ProductLocationDetailInfo) obj.Id = target.Location) Then
                e.Description = "A valid location used by the product must be selected"
                Return False
            ElseIf Not target.ProductDetails.ProductLocations.Any(Function(obj As Inventory.ProductLocationDetailInfo) obj.Id = target.Location AndAlso obj.AllowService) Then
                e.Description = "A valid location that allows service transactions from the product must be selected"
                Return False
            Else
                Return True
            End If

        End Function

        Private Shared Function IsValidUoM(ByVal target As ICServiceQuoteLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' The unit must exist and belong to the product; unlike location, no service flag is
            ' checked.
            If Not target.UnitOfMeasureDetails.IsValid Then
                e.Description = "A valid unit of measure must be selected"
                Return (False)
            ElseIf Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj As Inventory.ProductUnitOfMeasureDetailInfo) obj.Id = target.UnitOfMeasure) Then
                e.Description = "A valid unit of measure used by the product must be selected"
                Return (False)
            Else
                Return True
            End If

        End Function

        Private Shared Function UpdateProductRelatedProperties(ByVal target As ICServiceQuoteLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.Normal Then Return True

            ' Updates the assembly flag and description if the account has changed
            If target.FieldManager.IsFieldDirty(ServiceQuoteLine._AccountProperty) Then
                ' Non-assembly products reset the assembly to 0.
                target.Assembly = If(target.ProductDetails.IsAssembly, target.ProductDetails.AssemblyDetails.Id, 0)
                target.Description = target.ProductDetails.Description

                ' Defaults to the first location in the list
                Dim Location As Inventory.ProductLocationDetailInfo = target.ProductDetails.ProductLocations.OrderBy(Function(obj) obj.Code).FirstOrDefault(Function(obj) obj.AllowService)
                target.Location = If(Location Is Nothing, 0, Location.Id)

                ' Get the default from the list 
                Dim UnitOfMeasure As Inventory.ProductUnitOfMeasureDetailInfo = target.ProductDetails.ProductUnitOfMeasures.FirstOrDefault(Function(obj) (obj.CanSell OrElse obj.CanBuy) AndAlso obj.Base)
                UnitOfMeasure = If(UnitOfMeasure, target.ProductDetails.ProductUnitOfMeasures.LastOrDefault(Function(obj) obj.CanSell OrElse obj.CanBuy))
                target.UnitOfMeasure = If(UnitOfMeasure Is Nothing, 0, UnitOfMeasure.Id)
            End If

            Return True

        End Function

        Private Shared Function UpdateProductCost(ByVal target As ICServiceQuoteLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' Outside the Normal rule state the cost is left untouched.
            If target.RuleState <> ValidationRuleState.Normal Then Return True

            ' BypassPropertyChecks lets UnitCost and Cost be set without CSLA's property checks,
            ' so these writes don't run authorization or rules again.
            Using target.BypassPropertyChecks

                ' Only new lines attached to a parent are costed; fetched lines keep their stored
                ' cost.
                If target.Parent IsNot Nothing AndAlso target.IsNew Then
                    ' Last cost is used only when the product isn't standard-cost, its unit cost
                    ' can't be edited, and on-hand stock at the location minus what this quote
                    ' already uses there is negative. For example, 5 on hand with 7 used gives -2,
                    ' so unit cost becomes last cost times the unit factor.
                    If target.ProductDetails.CostingMethod <> Core.Enumerations.InventoryCostingMethod.Standard _
                                    AndAlso Not target.ProductDetails.AllowUnitCostEdit _
                                    AndAlso target.ProductDetails.GetStockOnHand(target.Location) - target.GetStockUsedForLocation(target.Location) < 0 Then
                        target.UnitCost = target.ProductDetails.GetLastCost(target.Location) * target.UnitOfMeasureFactor
                    Else
                        ' Otherwise the stock cost of the base quantity, passing the line's serial
                        ' number ids, is divided by the quantity's absolute value. For example, a
                        ' stock cost of 120 for quantity -4 gives a unit cost of 30.
                        target.UnitCost = Platform.Extensions.DecimalExtensions.SafeDivide(target.ProductDetails.GetStockCost(target.Location, 0, target.BaseQuantity, Nothing, Core.Tracking.TrackingCommon.GetSerialNumberIds(target)), Math.Abs(target.Quantity))
                    End If
                    ' Cost keeps the quantity's sign: quantity -4 at 30 gives -120.
                    target.Cost = target.Quantity * target.UnitCost
                End If

            End Using

            Return True

        End Function

        Private Shared Function UpdateProductPrice(ByVal target As ICServiceQuoteLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' Pricing reads the root quote's customer, service item, request and defaults, so a
            ' line without a root is left as it is.
            If target.RuleState <> ValidationRuleState.Normal OrElse target.RootParent Is Nothing Then Return True

            ' Set the default sales price if the account has changed
            Dim PriceDetails As Core.Transaction.PricingEngine.PriceInfo

            ' Nothing changes unless both the product and the unit are valid.
            If target.ProductDetails.IsValid AndAlso target.UnitOfMeasureDetails.IsValid Then
                ' The quantity passed is in base units: quantity -3 with a factor of 12 is priced
                ' as 36.
                PriceDetails = target.ProductDetails.GetSalesPrice(target.RootParent.ServiceItemDetails, _
                        target.RootParent.CustomerDetails, target.RootParent.ServiceRequestDetails.Priority, _
                        target.RootParent.TransactionDate, CDec(Math.Abs(target.Quantity) * target.UnitOfMeasureFactor), _
                        0, target.RootParent.Defaults.IC.SalesPricePrecision, target.RootParent.Defaults.DR.AlwaysUseSpecialPrices, _
                        target.ExchangeRate, target.TaxCode)
                ' A looked-up price is per base unit and is scaled by the factor: 2.00 with a
                ' factor of 6 gives 12.00. A zero price keeps the current charge, which is divided
                ' by the factor and multiplied back.
                target.UnitCharge = CDec(If(PriceDetails.ExclusiveUnitPrice = 0, Platform.Extensions.DecimalExtensions.SafeDivide(target.UnitCharge, target.UnitOfMeasureFactor), PriceDetails.ExclusiveUnitPrice) * target.UnitOfMeasureFactor)
                ' The discount is taken off after scaling. Example: 18.00 at 10% gives 16.20. A
                ' kept charge is not discounted again.
                If PriceDetails.ExclusiveUnitPrice <> 0 Then target.UnitCharge -= CDec(target.UnitCharge * (PriceDetails.DiscountPercentage / 100))
            End If

            Return True

        End Function

        Private Sub New()
        End Sub
#End Region

#Region " Factory Methods "

        Protected Friend Shared Function NewObject() As ICServiceQuoteLine
            Return Csla.DataPortal.CreateChild(Of ICServiceQuoteLine)()
        End Function

        Protected Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal IsPosted As Boolean) As ICServiceQuoteLine
            Return Csla.DataPortal.FetchChild(Of ICServiceQuoteLine)(edr, IsPosted)
        End Function

        Protected Friend Shared Function GetObject(ByVal source As IServiceQuoteLine) As ICServiceQuoteLine
            ' A missing source yields a blank new line.
            If source Is Nothing Then Return Csla.DataPortal.CreateChild(Of ICServiceQuoteLine)()
            Return Csla.DataPortal.CreateChild(Of ICServiceQuoteLine)(source)
        End Function

#End Region

#Region " Data Access "

        Protected Sub Child_Create()
            ' LoadProperty stamps the IC line type without running rules, before the base setup
            ' runs.
            LoadProperty(ServiceQuoteLine._LineTypeProperty, Core.Enumerations.ServiceLineType.IC)
            MyBase.Child_Create()
        End Sub

        Protected Sub Child_Create(ByVal source As ServiceQuoteLine)
            LoadProperty(ServiceQuoteLine._LineTypeProperty, Core.Enumerations.ServiceLineType.IC)
            MyBase.Child_Create(source)
        End Sub

        Public Shadows Sub Child_Insert(ByVal Parent As ServiceQuote, ByVal IsPosted As Boolean)
            ' Insert and update share the base save routine with the parent quote and posted flag.
            MyBase.OnInsertUpdate(Parent, IsPosted)
        End Sub

        Public Shadows Sub Child_Update(ByVal Parent As ServiceQuote, ByVal IsPosted As Boolean)
            MyBase.OnInsertUpdate(Parent, IsPosted)
        End Sub

        Public Shadows Sub Child_DeleteSelf(ByVal Parent As ServiceQuote, ByVal IsPosted As Boolean)
            MyBase.OnDeleteSelf(Parent)
        End Sub

#End Region

    End Class

End Namespace
