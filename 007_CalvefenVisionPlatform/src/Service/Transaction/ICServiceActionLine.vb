' Compiled only when SILVERLIGHT is False. Represents an inventory product consumed on, or
' returned from, a service action. Product, location, unit of measure and assembly details are
' read from a shared detail cache keyed by the line's ids, and stock figures are converted into
' the line's unit of measure. Rules registered in AddBusinessRules run in priority order. They
' fill in description, unit and assembly when the product changes, then cost, price, stock checks
' and assembly materials, with ValidateMaterials last. The parent action's Materials list holds
' the components generated for a line whose assembly is built on delivery. Tracking details are
' reset when the quantity changes sign, and IC and service ledger postings are built from the
' line's base quantity and base cost.
#If SILVERLIGHT = False Then
Imports Calvefen.Vision.Platform.Common.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Costing
Imports Calvefen.Vision.Platform.Core.Transaction.PricingEngine
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service.Transaction

    ''' <summary>
    ''' Sealed IC line type. The private constructor means instances come only from the DataPortal
    ''' factory methods below.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ICServiceActionLine
        Inherits ServiceActionLine
        Implements IProductDetail
        Implements ITrackingTransactionLine
        Implements IICTransactionLine
        Implements IMaterialsLine
        Implements IMFTransactionLine

#Region " Business Properties & Methods "

#Region " Product Details "

        ''' <summary>
        ''' Nothing is cached on the line itself. Each read asks the detail cache for the product
        ''' keyed by Account, so a changed Account is picked up at once.
        ''' </summary>
        Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Me.Account)
            End Get
        End Property

        Public ReadOnly Property LocationDetails As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Me.Location)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Converts between the line's unit and the product's base unit. For example, a box factor
        ''' of 12 turns 24 base units of stock into 2 boxes in the Qty properties, and turns a 2-box
        ''' quantity into 24 base units in the price lookup.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

        Public Overrides ReadOnly Property AllowEditCost As Boolean
            Get
                Return Me.ProductDetails.AllowUnitCostEdit
            End Get
        End Property

#End Region

#Region " Tracking Details "

        'For working out if the number of items that need to be tracked have changed
        Private Shared ReadOnly _QuantityTrackingOldValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(ICServiceActionLine), New PropertyInfo(Of Decimal)( _
            "QuantityTrackingOldValue"))
        ''' <summary>
        ''' Written only through LoadProperty, in Child_Create, OnFetch and PropertyHasChanged, so
        ''' it never marks the line dirty. It holds the quantity from before the latest Quantity
        ''' change.
        ''' </summary>
        Private Property QuantityTrackingOldValue As Decimal
            Get
                Return GetProperty(_QuantityTrackingOldValueProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_QuantityTrackingOldValueProperty, value)
            End Set
        End Property

#End Region

#Region " Assembly Details "
        ''' <summary>
        ''' Keyed by Assembly, which UpdateProductRelatedProperties sets to 0 for a product that is
        ''' not an assembly.
        ''' </summary>
        Public ReadOnly Property AssemblyDetails As AssemblyDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AssemblyDetailInfo)(Me.Assembly)
            End Get
        End Property

#End Region

#Region "Position Stock Counts"
        ''' <summary>
        ''' Gate for every Qty property. It needs a root action, a unit of measure, a location
        ''' (skipped when isTotal asks for all locations), an unprocessed action, and a product that
        ''' diminishes stock.
        ''' </summary>
        Private Function CheckQtyInfoProvided(ByVal isTotal As Boolean) As Boolean
            Return Me.RootParent IsNot Nothing AndAlso _
                   Me.UnitOfMeasure > 0 AndAlso (Me.Location > 0 OrElse isTotal) AndAlso _
                   Not Me.RootParent.IsProcessed AndAlso _
                   CType(Me, IProductDetail).ProductDetails.IsDiminishingStock
        End Function

        ''' <summary>
        ''' When the gate fails the getter ends without a Return, so the nullable result is Nothing.
        ''' Otherwise base stock at the line's location is divided by the unit factor and rounded to
        ''' 4 places away from zero, for example 25 / 12 = 2.0833.
        ''' </summary>
        Public Overrides ReadOnly Property QtyAvailable As Decimal?
            Get
                If CheckQtyInfoProvided(False) Then Return Decimal.Round(Me.ProductDetails.GetStockAvailable(Me.Location) / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Same gate and conversion as QtyAvailable, applied to the stock on sales orders at the
        ''' location.
        ''' </summary>
        Public Overrides ReadOnly Property QtyBackOrder As Decimal?
            Get
                If CheckQtyInfoProvided(False) Then Return Decimal.Round(Me.ProductDetails.GetStockOnSalesOrder(Me.Location) / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public Overrides ReadOnly Property QtyFree As Decimal?
            Get
                If CheckQtyInfoProvided(False) Then Return Decimal.Round(Me.ProductDetails.GetStockFree(Me.Location) / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public Overrides ReadOnly Property QtyNet As Decimal?
            Get
                If CheckQtyInfoProvided(False) Then Return Decimal.Round(Me.ProductDetails.GetStockNet(Me.Location) / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' The Total variants call the stock methods with no location, and
        ''' CheckQtyInfoProvided(True) lets them work before a location is chosen.
        ''' </summary>
        Public Overrides ReadOnly Property TotalQtyAvailable As Decimal?
            Get
                If CheckQtyInfoProvided(True) Then Return Decimal.Round(Me.ProductDetails.GetStockAvailable / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public Overrides ReadOnly Property TotalQtyBackOrder As Decimal?
            Get
                If CheckQtyInfoProvided(True) Then Return Decimal.Round(Me.ProductDetails.GetStockOnSalesOrder / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public Overrides ReadOnly Property TotalQtyFree As Decimal?
            Get
                If CheckQtyInfoProvided(True) Then Return Decimal.Round(Me.ProductDetails.GetStockFree / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public Overrides ReadOnly Property TotalQtyNet As Decimal?
            Get
                If CheckQtyInfoProvided(True) Then Return Decimal.Round(Me.ProductDetails.GetStockNet / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' On a posted save, the Tracking child is marked dirty so that it is written along with
        ''' the line. BypassPropertyChecks keeps that call clear of property checks.
        ''' </summary>
        Protected Overrides Sub OnBeforeInsertUpdate(ByVal IsPosted As Boolean)
            MyBase.OnBeforeInsertUpdate(IsPosted)
            'This is used in case of a collection or additional detail line does not get saved before
            'a transaction is saved (weird glitch with parent row) 
            If IsPosted Then
                Using BypassPropertyChecks
                    If Tracking IsNot Nothing Then Tracking.MarkAsDirty()
                End Using
            End If

            ' Runs on every save, posted or not, with the root's transaction type and this line's
            ' Id.
            DeleteOldTrackingDetails(RootParent.TransactionType, Id)
        End Sub

        ''' <summary>
        ''' Adds transaction line postings to the supplied list
        ''' </summary>
        ''' <param name="postings"></param>
        ''' <remarks></remarks>
        Protected Friend Overrides Sub AddServiceLedgerPostings(ByVal postings As List(Of IPostSVTransactionLine))
            'This and SLActivityLine need to maintain their postings. The postings are automatically
            'created for the others.
            With RootParent()
                ' One product cost posting per line. It is tied to the service request, the
                ' product account and this line's Id, and carries quantity, base cost and charge,
                ' stamped with the action's number, reference and date.
                postings.Add(CType(SVPosting.NewProductCost(.ServiceRequest, Me.Account, Me.Id, Quantity, BaseCost, Decimal.Zero, Me.Charge, Description, .TransactionNumber, .Reference, .TransactionDate, TransactionType.ServiceAction, 0, .Id, TransactionType.ServiceAction), IPostSVTransactionLine))
            End With

        End Sub

#Region " Business Rules "

        Protected Overrides Sub OnPropertyChanging(ByVal propertyName As String)
            ' Raises TrackingIsChanging while the Tracking property is being replaced.
            ' OnPropertyChanged lowers it, so other code can tell that a swap is in progress.
            If TypeOf Me Is ITrackingTransactionLine AndAlso propertyName.Equals(_TrackingProperty.Name) Then
                CType(Me, ITrackingTransactionLine).TrackingIsChanging = True
            End If

            MyBase.OnPropertyChanging(propertyName)
        End Sub

        Protected Overrides Sub OnPropertyChanged(ByVal propertyName As String)
            If TypeOf Me Is ITrackingTransactionLine AndAlso propertyName.Equals(_TrackingProperty.Name) Then
                CType(Me, ITrackingTransactionLine).TrackingIsChanging = False
            End If

            MyBase.OnPropertyChanged(propertyName)
        End Sub

        ''' <summary>
        ''' After Tracking is replaced, the new tracking object is pointed back at this line so it
        ''' reads this line's quantity, location and product.
        ''' </summary>
        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
            MyBase.PropertyHasChanged(propertyName)
            If propertyName.Equals(_TrackingProperty.Name) AndAlso Tracking IsNot Nothing Then
                Tracking.TrackingTransactionLine = Me
            End If

            ' Clears serials and lots when the quantity crosses or reaches zero from the other
            ' side. For example, 3 to -2 or 3 to 0 clears them, but 0 to 5 keeps them because the
            ' old value is not negative.
            If propertyName.Equals(ServiceActionLine._QuantityProperty.Name) Then
                Try
                    'If the quantity changes sign then clear the tracking dictionary
                    If Tracking IsNot Nothing AndAlso ((Me.Quantity <= 0 AndAlso Me.QuantityTrackingOldValue > 0) OrElse (Me.Quantity >= 0 AndAlso Me.QuantityTrackingOldValue < 0)) Then
                        Me.Tracking.SerialNumbers.Clear()
                        Me.Tracking.LotNumbers.Clear()
                        'Reset the tracking object
                        Me.CheckRules(ValidationRuleState.OnFetch, _TrackingProperty)
                    End If
                Finally
                    ' In Finally so the stored old quantity always moves to the new value, even if
                    ' clearing or rechecking tracking throws.
                    LoadProperty(_QuantityTrackingOldValueProperty, Me.Quantity)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Location, unit and assembly are frozen once the action is processed. Tracking is
        ''' writable only when the product needs tracking in the line's direction, where StockIn
        ''' means a negative quantity. Materials need a valid location and an assembly built on
        ''' delivery.
        ''' </summary>
        Public Overrides Function _
            CanWriteProperty(ByVal propertyName As String) As Boolean

            Select Case propertyName
                Case ServiceActionLine._LocationProperty.Name, _
                     ServiceActionLine._UnitOfMeasureProperty.Name, _
                     ServiceActionLine._AssemblyProperty.Name
                    Return Not Me.RootParent.IsProcessed

                Case _TrackingProperty.Name
                    Return Me.ProductDetails.IsTrackingRequired(CType(Me, ITrackingTransactionLine).StockIn)

                Case "Materials"
                    Return Me.LocationDetails.IsValid AndAlso Me.AssemblyDetails.CanManufacture AndAlso _
                        Me.AssemblyDetails.CanManufactureOnDelivery
                Case Else
                    Return MyBase.CanWriteProperty(propertyName)
            End Select
        End Function

        ''' <summary>
        ''' An edit inside the Tracking child is reported as a Tracking change. That re-links the
        ''' child to this line and reruns the Tracking rules and, through the dependency, the
        ''' Quantity rules.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(ByVal e As ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            'If the tracking child changed, mark the parent line as changed (to fire validation rules and whatnot)
            If TypeOf e.ChildObject Is TransactionLineTracking Then
                PropertyHasChanged(_TrackingProperty.Name)
            End If
        End Sub

        ''' <summary>
        ''' The third argument is the rule priority, and lower numbers run first. Account is
        ''' validated at 0. Location and unit checks and product-driven defaults run at 1, the
        ''' manufacture reset at 3, and cost, price, stock and material generation at 5.
        ''' ValidateMaterials runs at 10, so it sees the materials generated at 5.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of ICServiceActionLine)(AddressOf IsValidAccount, _AccountProperty, 0)
            ValidationRules.AddRule(Of ICServiceActionLine)(AddressOf IsValidLocation, _LocationProperty, 1)
            ValidationRules.AddRule(Of ICServiceActionLine)(AddressOf IsValidUoM, _UnitOfMeasureProperty, 1)

            ValidationRules.AddRule(Of ICServiceActionLine)(AddressOf UpdateProductRelatedProperties, _AccountProperty, 1)

            ValidationRules.AddRule(Of ICServiceActionLine)(AddressOf UpdateProductCost, _AccountProperty, 5)
            ValidationRules.AddRule(Of ICServiceActionLine)(AddressOf UpdateProductCost, _QuantityProperty, 5)
            ValidationRules.AddRule(Of ICServiceActionLine)(AddressOf UpdateProductCost, _LocationProperty, 5)
            ValidationRules.AddRule(Of ICServiceActionLine)(AddressOf UpdateProductCost, _UnitOfMeasureProperty, 5)

            ValidationRules.AddRule(Of ICServiceActionLine)(AddressOf ValidateStockOnHand, _QuantityProperty, 5)

            ValidationRules.AddRule(Of ICServiceActionLine)(AddressOf UpdateProductPrice, _AccountProperty, 5)
            ValidationRules.AddRule(Of ICServiceActionLine)(AddressOf UpdateProductPrice, _QuantityProperty, 5)
            ValidationRules.AddRule(Of ICServiceActionLine)(AddressOf UpdateProductPrice, _UnitOfMeasureProperty, 5)

            ValidationRules.AddRule(Of ICServiceActionLine)(AddressOf ValidateMaterials, _QuantityProperty, 10)

            ValidationRules.AddRule(Of ICServiceActionLine)(AddressOf GenerateMaterials, _QuantityProperty, 5)
            ValidationRules.AddRule(Of ICServiceActionLine)(AddressOf GenerateMaterials, _AssemblyProperty, 5)
            ValidationRules.AddRule(Of ICServiceActionLine)(AddressOf GenerateMaterials, _LocationProperty, 5)

            ValidationRules.AddRule(Of ICServiceActionLine)(AddressOf ResetQuantityManufacture, _LocationProperty, 3)
            ValidationRules.AddRule(Of ICServiceActionLine)(AddressOf ResetQuantityManufacture, _AssemblyProperty, 3)

            ' Each pair makes a change to the first property also rerun the rules of the second.
            ' For example, a new Account reruns the Location, Quantity and unit rules, and a new
            ' Location or unit reruns the Quantity rules.
            ValidationRules.AddDependentProperty("Materials", "Quantity")
            ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _QuantityProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)
            ValidationRules.AddDependentProperty(_LocationProperty, _QuantityProperty)
            ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _QuantityProperty)

            'Tracking Rules
            ValidationRules.AddTrackingRules(Of ICServiceActionLine)(_AccountProperty, _LocationProperty, _QuantityProperty, _TrackingProperty)
            ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityProperty)
        End Sub

        ''' <summary>
        ''' Works out how many assemblies, in base units, must be built so the issue can be met, and
        ''' regenerates the parent's materials when that number changes. Lines whose assembly is not
        ''' built on delivery, products that allow negative stock, and zero quantities clear the
        ''' materials instead.
        ''' </summary>
        Protected Sub GenerateMaterials()

            Dim IsReturn As Boolean = Me.Quantity <= 0

            Dim asm As AssemblyDetailInfo = DetailInfoCache.GetCache.GetObject(Of AssemblyDetailInfo)(Me.Assembly)

            'Basic validation
            If asm.CanManufacture AndAlso asm.CanManufactureOnDelivery AndAlso Not asm.ProductDetails.AllowNegativeStock AndAlso Me.Quantity <> 0 Then

                'Get the full current requirement - this will be modified if we don't have enough stock
                Dim reqdQty As Decimal = Me.BaseQuantity
                ' Starts as the whole requirement. On an issue against the current assembly
                ' version it becomes the shortfall. Otherwise the whole quantity is built, or for
                ' a return the whole quantity comes back.
                Dim qty As Decimal = reqdQty

                'If this is an issue, check that there is sufficient stock to cover the issue quantity
                If Not IsReturn Then
                    ' The shortfall is the requirement minus what is left: on hand, less earlier
                    ' lines' use, plus earlier lines' builds. For example, 10 on hand, 4 used
                    ' earlier, 0 built earlier and 8 required gives -(10 - 4 + 0 - 8) = 2 to
                    ' build.
                    Dim avail As Decimal = asm.ProductDetails.GetStockOnHand(Me.Location)

                    'Only perform this check if we are using the latest version (if not and we reduce the stock requirement then we are forced
                    'to re-change the version use when temporarily using an older version)
                    If asm.IsCurrentVersion Then qty = -(avail - Me.GetStockUsedForLocation(Me.Location, Me.LineNo) + Me.GetStockOnManufactureForLocation(Me.Location, Me.LineNo) - reqdQty)
                End If

                'If the needed quantity exceeds the stock on hand then reduce the quantity to the max number that can be manufactured.
                If qty > reqdQty Then qty = reqdQty

                ' For a return, qty is negative and equals BaseQuantity. Materials are regenerated
                ' only when its size differs from the stored manufacture quantity, and the size is
                ' stored as a positive number.
                If IsReturn Then
                    If qty < 0 AndAlso Math.Abs(qty) <> Math.Abs(Me.BaseQuantityManufacture) Then
                        CType(Me.RootParent, IMaterials).Materials.GenerateMaterials(Me, -1, IsReturn, Math.Abs(qty))
                        LoadProperty(_BaseQuantityManufactureProperty, Math.Abs(qty))
                    End If
                Else
                    ' Materials are regenerated only when the build size changes. A shortfall of
                    ' zero or less means stock covers the issue, so the materials are cleared.
                    If qty > 0 AndAlso qty <> Me.BaseQuantityManufacture Then
                        CType(Me.RootParent, IMaterials).Materials.GenerateMaterials(Me, -1, IsReturn, Math.Abs(qty))
                        LoadProperty(_BaseQuantityManufactureProperty, qty)
                    ElseIf qty <= 0 Then
                        CType(Me.RootParent, IMaterials).Materials.ClearMaterials(Me.Id)
                        LoadProperty(_BaseQuantityManufactureProperty, 0D)
                    End If
                End If
            Else
                CType(Me.RootParent, IMaterials).Materials.ClearMaterials(Me.Id)
                LoadProperty(_BaseQuantityManufactureProperty, CDec(0))
            End If
        End Sub


        ''' <summary>
        ''' Resets the number of assemblies that are to be manufactured
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Shared Function ResetQuantityManufacture(ByVal target As ICServiceActionLine, ByVal e As RuleArgs) As Boolean
            ' In Normal state (user edits) it always zeroes the manufacture quantity, so the
            ' GenerateMaterials rule at priority 5 sees a change and rebuilds the materials. In
            ' other states it zeroes only when stock on hand covers an issue on the current
            ' version, the current version has no serial- or lot-tracked components, or an issue's
            ' assembly product allows negative stock. Otherwise the loaded quantity is kept.
            If target.RootParent Is Nothing Then Return True
            Dim IsReturn As Boolean = target.Quantity < 0

            If target.RuleState <> ValidationRuleState.Normal Then
                Dim asm As AssemblyDetailInfo = DetailInfoCache.GetCache.GetObject(Of AssemblyDetailInfo)(target.Assembly)

                If Not IsReturn AndAlso asm.IsCurrentVersion AndAlso asm.ProductDetails.GetStockOnHand(target.Location) >= target.BaseQuantity Then
                    target.LoadProperty(_BaseQuantityManufactureProperty, CDec(0))
                ElseIf asm.IsCurrentVersion AndAlso (Not asm.Components.Any(Function(comp) comp.ProductDetails.IsSerialTracked OrElse comp.ProductDetails.IsLotTracked)) Then
                    target.LoadProperty(_BaseQuantityManufactureProperty, CDec(0))
                ElseIf Not IsReturn AndAlso asm.ProductDetails.AllowNegativeStock Then
                    target.LoadProperty(_BaseQuantityManufactureProperty, CDec(0))
                End If

            ElseIf target.RuleState = ValidationRuleState.Normal Then
                target.LoadProperty(_BaseQuantityManufactureProperty, CDec(0))
            End If

            Return True
        End Function


        ''' <summary>
        ''' Auto generates the materials
        ''' </summary>
        Protected Shared Function GenerateMaterials(ByVal target As ICServiceActionLine, ByVal e As RuleArgs) As Boolean
            ' Does nothing until the line is in an action and has a valid location and a unit of
            ' measure.
            If target.RootParent Is Nothing OrElse Not target.LocationDetails.IsValid OrElse target.UnitOfMeasure = 0 Then Return True

            ' With no assembly, any materials left from an earlier product are removed and the
            ' manufacture quantity is reset.
            If target.Assembly = 0 Then
                CType(target.RootParent, IMaterials).Materials.ClearMaterials(target.Id)
                target.LoadProperty(_BaseQuantityManufactureProperty, 0D)
            Else
                ' Finds the registered property named by the rule so its dirty flag can be read.
                ' Outside Normal state, materials are regenerated only when no manufacture
                ' quantity was loaded, which keeps fetched materials as they are.
                Dim ruleProperty As IPropertyInfo = target.FieldManager.GetRegisteredProperties.First(Function(prop) prop.Name = e.PropertyName)
                If target.FieldManager.IsFieldDirty(ruleProperty) OrElse target.RuleState <> ValidationRuleState.Normal Then
                    If target.RuleState = ValidationRuleState.Normal OrElse target.BaseQuantityManufacture = 0 Then
                        target.GenerateMaterials()
                        UpdateProductCost(target, e)
                    End If
                End If

                If e.PropertyName.Equals(_QuantityProperty.Name) Then
                    ' True only when assemblies are to be built and the line's product does not
                    ' allow negative stock. The inner If turns Nothing into False.
                    Dim isNegative As Boolean = CBool(If(target.BaseQuantityManufacture = 0, False, If(CType(target, IProductDetail).ProductDetails.AllowNegativeStock, Nothing, True)))
                    If isNegative Then
                        ' Information severity, so the message is shown without blocking the line.
                        ' For example, 2.5 prints as "2.50 assemblies will be issued", and for a
                        ' negative quantity the text reads "returned".
                        e.Severity = RuleSeverity.Information
                        e.Description = String.Format("{0:0.00##} assemblies will be {1}", target.BaseQuantityManufacture, _
                                        If(target.RootParent.TransactionType = TransactionType.ServiceAction, If(target.Quantity >= 0, "issued", "returned"), _
                                            "requested"))
                        Return False
                    End If
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Skipped once the parent is processed, so posted lines are not re-judged against the
        ''' current product setup.
        ''' </summary>
        Private Shared Function IsValidAccount(ByVal target As ICServiceActionLine, ByVal e As RuleArgs) As Boolean

            If target.ParentProcessed Then Return True

            Return Platform.Validation.CommonRules.ValidServiceProduct(target, e)
        End Function

        ''' <summary>
        ''' Three checks in order, each with its own message: the location exists, the product is
        ''' stocked there, and that product location allows service transactions.
        ''' </summary>
        Private Shared Function IsValidLocation(ByVal target As ICServiceActionLine, ByVal e As RuleArgs) As Boolean
            If target.ParentProcessed Then Return True

            If Not target.LocationDetails.IsValid Then
                e.Description = "A valid location must be selected"
                Return False
            End If

            'If not allowed to sell this item from this location fail.
            If Not target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.Location) Then
                e.Description = "A valid location used by the product must be selected"
                Return False
            End If

            If Not target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.Location AndAlso obj.AllowService) Then
                e.Description = "A valid location that allows service transactions from the product must be selected"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' The unit must exist and also be one of the product's own units.
        ''' </summary>
        Private Shared Function IsValidUoM(ByVal target As ICServiceActionLine, ByVal e As RuleArgs) As Boolean
            If target.ParentProcessed Then Return True

            If Not target.UnitOfMeasureDetails.IsValid Then
                e.Description = "A valid unit of measure must be selected"
                Return False
            End If

            'If the product does not use this unit of measure fail.
            If Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure) Then
                e.Description = "A valid unit of measure used by the product must be selected"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Runs only on user edits, and copies product defaults only when Account itself is dirty.
        ''' The unit chosen is the first unit that is both base and sellable or buyable, otherwise
        ''' the last sellable or buyable unit, otherwise 0. For example, "each" (base, sell) plus
        ''' "box" (sell) picks "each".
        ''' </summary>
        Private Shared Function UpdateProductRelatedProperties(ByVal target As ICServiceActionLine, ByVal e As RuleArgs) As Boolean
            If target.RuleState = ValidationRuleState.Normal Then
                If target.FieldManager.IsFieldDirty(_AccountProperty) Then
                    'Update the item values accordingly
                    target.Assembly = If(target.ProductDetails.IsAssembly, target.ProductDetails.AssemblyDetails.Id, 0)
                    target.Description = target.ProductDetails.Description

                    Dim uom As ProductUnitOfMeasureDetailInfo = _
                        If(target.ProductDetails.ProductUnitOfMeasures.FirstOrDefault(Function(obj) (obj.CanSell OrElse obj.CanBuy) AndAlso obj.Base), _
                        target.ProductDetails.ProductUnitOfMeasures.LastOrDefault(Function(obj) obj.CanSell OrElse obj.CanBuy))

                    target.UnitOfMeasure = If(uom Is Nothing, 0, uom.Id)

                End If

                ' CanWriteProperty for Assembly is false once the action is processed, so
                ' materials are not regenerated on processed actions.
                If target.CanWriteProperty(_AssemblyProperty.Name) Then
                    GenerateMaterials(target, e)
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Prices only on user edits inside an action. The price lookup gets the quantity in base
        ''' units and without its sign, so returns are priced like issues.
        ''' </summary>
        Private Shared Function UpdateProductPrice(ByVal target As ICServiceActionLine, ByVal e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.Normal OrElse target.RootParent Is Nothing Then Return True

            If target.ProductDetails.IsValid AndAlso target.UnitOfMeasureDetails.IsValid Then
                Dim prcInfo As PriceInfo = target.ProductDetails.GetSalesPrice(target.RootParent.ServiceItemDetails, _
                                                                                target.RootParent.CustomerDetails, _
                                                                                target.RootParent.ServiceRequestDetails.Priority, _
                                                                                target.RootParent.TransactionDate, _
                                                                                Math.Abs(target.Quantity) * target.UnitOfMeasureFactor, _
                                                                                Decimal.Zero, _
                                                                                target.RootParent.Defaults.IC.SalesPricePrecision, _
                                                                                target.RootParent.Defaults.DR.AlwaysUseSpecialPrices, _
                                                                                target.ExchangeRate, _
                                                                                target.TaxCode)

                ' Multiply by unit of measure and apply the discount.
                target.UnitCharge = If(prcInfo.ExclusiveUnitPrice = 0, (target.UnitCharge.SafeDivide(target.UnitOfMeasureFactor)), prcInfo.ExclusiveUnitPrice) * target.UnitOfMeasureFactor
                ' The base price is scaled to the line's unit and then discounted. For example, 5
                ' per base unit at factor 12 gives 60, and 10% off gives 54. When no price is
                ' found, the existing unit charge is kept, divided by the factor and multiplied
                ' back, and no discount applies.
                If prcInfo.ExclusiveUnitPrice <> 0 Then target.UnitCharge = target.UnitCharge - target.UnitCharge * (prcInfo.DiscountPercentage / 100)
            End If
            Return True

        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' force use of factory methods.
        End Sub

        ''' <summary>
        ''' Blank line created through the child data portal, which runs Child_Create.
        ''' </summary>
        Protected Friend Shared Function NewObject() As ICServiceActionLine
            Return DataPortal.CreateChild(Of ICServiceActionLine)()
        End Function

        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal IsPosted As Boolean) As ICServiceActionLine
            Return DataPortal.FetchChild(Of ICServiceActionLine)(edr, IsPosted)
        End Function

        ''' <summary>
        ''' A null source gives a blank line; otherwise the source is passed on to
        ''' Child_Create(source).
        ''' </summary>
        Protected Friend Shared Function GetObject(ByVal source As IServiceActionLine) As ICServiceActionLine
            If source Is Nothing Then
                Return DataPortal.CreateChild(Of ICServiceActionLine)()
            Else
                Return DataPortal.CreateChild(Of ICServiceActionLine)(source)
            End If
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The IC line type is loaded before the base creation runs. The old quantity is seeded so
        ''' that the first Quantity change has a value to compare against.
        ''' </summary>
        Protected Sub Child_Create()
            LoadProperty(_LineTypeProperty, ServiceLineType.IC)
            MyBase.Child_Create()

            LoadProperty(_QuantityTrackingOldValueProperty, Quantity)
        End Sub

        Protected Sub Child_Create(ByVal source As ServiceActionLine)
            LoadProperty(_LineTypeProperty, ServiceLineType.IC)
            MyBase.Child_Create(source)

            LoadProperty(_QuantityTrackingOldValueProperty, Quantity)
        End Sub

        ''' <summary>
        ''' Tracking is loaded from the store for this line after the base fields, because
        ''' TransactionLineTracking.GetObject is given the line itself.
        ''' </summary>
        Protected Overrides Sub OnFetch(ByVal edr As ExtendedSafeDataReader, ByVal IsPosted As Boolean)
            MyBase.OnFetch(edr, IsPosted)

            LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))

            LoadProperty(_QuantityTrackingOldValueProperty, Quantity)
        End Sub

        ''' <summary>
        ''' Insert and update take the same path through OnInsertUpdate.
        ''' </summary>
        Public Sub Child_Insert(ByVal Parent As ServiceAction, ByVal IsPosted As Boolean)
            OnInsertUpdate(Parent, IsPosted)
        End Sub

        Public Sub Child_Update(ByVal Parent As ServiceAction, ByVal IsPosted As Boolean)
            OnInsertUpdate(Parent, IsPosted)
        End Sub

        ''' <summary>
        ''' IsPosted is accepted for the data portal's signature but only the parent is passed on.
        ''' </summary>
        Public Sub Child_DeleteSelf(ByVal Parent As ServiceAction, ByVal IsPosted As Boolean)
            OnDeleteSelf(Parent)
        End Sub

#End Region

#End Region

#Region " ITrackingTransactionLine Properties "


#Region " TrackingProperty "
        ''' <summary>
        ''' The tracking interface sees a service line with no customer, supplier, job, destination
        ''' location, child line or source line, which all return 0 or Nothing, and which is never
        ''' part of a stocktake or transfer.
        ''' </summary>
        Private ReadOnly Property ITrackingTransactionLine_CustomerId As Integer Implements ITrackingTransactionLine.CustomerId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_DestinationLocationDetails As Inventory.LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_IncludedInStocktake As Boolean Implements ITrackingTransactionLine.IncludedInStocktake
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_IncludedInStockTransfer As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_LocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                Return Me.LocationDetails
            End Get
        End Property

        ''' <summary>
        ''' Tracking gets the size of the base quantity, and the direction comes from StockIn. For
        ''' example, -3 gives quantity 3 with StockIn True.
        ''' </summary>
        Private ReadOnly Property ITrackingTransactionLine_Quantity As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                Return Math.Abs(Me.BaseQuantity)
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_RuleState As ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                Return Me.RuleState
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_SourceDocumentLineId As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_SourceDocumentType As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                Return TransactionType.JobCost
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_StockIn As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                Return Me.Quantity < 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_SupplierId As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_JobId As Integer Implements ITrackingTransactionLine.JobId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_ServiceItemId As Integer Implements ITrackingTransactionLine.ServiceItemId
            Get
                ' The null-conditional call gives 0 when the line is not yet in an action.
                Return (Me.RootParent?.ServiceItem).GetValueOrDefault()
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_ServiceRequestId As Integer Implements ITrackingTransactionLine.ServiceRequestId
            Get
                Return (Me.RootParent?.ServiceRequest).GetValueOrDefault()
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TrackedUnitCost As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                Return Me.BaseUnitCost
            End Get
        End Property

        ''' <summary>
        ''' Child object holding the line's serial and lot numbers. It is loaded in OnFetch and
        ''' replaced through UpdateTrackingDetails.
        ''' </summary>
        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(GetType(ICServiceActionLine), New PropertyInfo(Of TransactionLineTracking)( _
            "Tracking"))
        Public Property Tracking As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(_TrackingProperty)
            End Get
            Set(value As TransactionLineTracking)
                SetProperty(_TrackingProperty, value)
            End Set
        End Property


        'Need a variable to avoid stack  overflows (property changing and changed uses backing field)
        Private _ITrackingTransactionLine_TrackingIsChanging As Boolean
        ''' <summary>
        ''' Set and cleared only by OnPropertyChanging and OnPropertyChanged around a Tracking
        ''' replacement.
        ''' </summary>
        Private Property ITrackingTransactionLine_TrackingIsChanging As Boolean Implements ITrackingTransactionLine.TrackingIsChanging
            Get
                Return _ITrackingTransactionLine_TrackingIsChanging
            End Get
            Set(value As Boolean)
                _ITrackingTransactionLine_TrackingIsChanging = value
            End Set
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionDate As Date Implements ITrackingTransactionLine.TransactionDate
            Get
                Return Me.RootParent.TransactionDate
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionLineId As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionNumber As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                Return Me.RootParent.TransactionNumber
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionParent As ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                Return Me.RootParent
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionType As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                Return TransactionType.ServiceAction
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                Return Me.ProductDetails.DoesTrackingNeedUpdating
            End Get
        End Property

        ''' <summary>
        ''' Replaces Tracking only in fetch or normal rule states. BypassPropertyChecks stops
        ''' CanWriteProperty, which refuses Tracking when the product needs no tracking, from
        ''' blocking the assignment.
        ''' </summary>
        Private Sub ITrackingTransactionLine_UpdateTrackingDetails(ByVal target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
            If Me.RuleState = ValidationRuleState.OnFetch OrElse Me.RuleState = ValidationRuleState.Normal Then

                Using BypassPropertyChecks
                    Me.Tracking = TransactionLineTracking.GetObject(target)
                End Using
            End If
        End Sub

        Private ReadOnly Property ITrackingTransactionLine_WriteTrackingOnProcess As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                Return True
            End Get
        End Property

#End Region

        Private ReadOnly Property ITrackingTransactionLine_ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                Return 0
            End Get
        End Property

#End Region

#Region " Stock and Cost "

        ''' <summary>
        ''' Base quantity of the same product at the location on the action's earlier IC lines.
        ''' </summary>
        Protected Function GetStockUsedForLocation(ByVal locationId As Integer, Optional ByVal lineNo As Integer = Integer.MaxValue) As Decimal
            If Me.RootParent Is Nothing Then Return 0D
            Return Me.RootParent.Lines.OfType(Of ICServiceActionLine)().
                Where(Function(line) line IsNot Me AndAlso line.LineNo < lineNo AndAlso line.Location = locationId AndAlso line.Account = Me.Account).
                Sum(Function(line) line.BaseQuantity)
        End Function

        ''' <summary>
        ''' Base quantity of the same product that the action's earlier IC lines build at the
        ''' location (their assemblies manufactured on the action).
        ''' </summary>
        Protected Function GetStockOnManufactureForLocation(ByVal locationId As Integer, Optional ByVal lineNo As Integer = Integer.MaxValue) As Decimal
            If Me.RootParent Is Nothing Then Return 0D
            Return Me.RootParent.Lines.OfType(Of ICServiceActionLine)().
                Where(Function(line) line IsNot Me AndAlso line.LineNo < lineNo AndAlso line.Location = locationId AndAlso line.Account = Me.Account).
                Sum(Function(line) line.BaseQuantityManufacture)
        End Function

        ''' <summary>
        ''' The unit cost follows the product's stock cost at the location while the action is not
        ''' processed; lines outside a list are not costed.
        ''' </summary>
        Friend Shared Function UpdateProductCost(ByVal target As ICServiceActionLine, ByVal e As RuleArgs) As Boolean
            If target.RootParent Is Nothing OrElse target.RootParent.IsProcessed OrElse Not target.ProductDetails.IsValid Then Return True
            If target.Quantity = 0 Then Return True
            Using target.BypassPropertyChecks
                ' The stock cost is taken for the base quantity without its sign, using the
                ' tracked serial ids, then spread per line unit. For example, 120 for 24 base
                ' units over 2 boxes gives 60. Multiplying by the signed quantity then makes a
                ' return's cost negative.
                target.UnitCost = target.ProductDetails.GetStockCost(target.Location, 0D, Math.Abs(target.BaseQuantity), Nothing, Core.Tracking.TrackingCommon.GetSerialNumberIds(target)).SafeDivide(Math.Abs(target.Quantity))
                target.Cost = target.UnitCost * target.Quantity
            End Using
            Return True
        End Function

        ''' <summary>
        ''' An issue may not take the location below zero unless the product allows negative
        ''' stock (then it warns when the IC defaults ask for it). What the line's assembly builds
        ''' on the action counts as available.
        ''' </summary>
        Private Shared Function ValidateStockOnHand(ByVal target As ICServiceActionLine, ByVal e As RuleArgs) As Boolean
            If target.RootParent Is Nothing OrElse target.BaseQuantity <= 0 Then Return True
            Dim product As ProductDetailInfo = target.ProductDetails
            If Not product.IsValid OrElse Not product.IsDiminishingStock OrElse Not target.LocationDetails.IsValid Then Return True
            If product.AllowNegativeStock AndAlso Not target.RootParent.Defaults.IC.WarnOnNegativeStockMovement Then Return True

            ' Stock at the location after earlier lines, plus what earlier lines and this line
            ' build. For example, 10 on hand, 6 used earlier and nothing built leaves 4, so an
            ' 8-unit issue fails.
            Dim available As Decimal = product.GetStockOnHand(target.Location) - target.GetStockUsedForLocation(target.Location, target.LineNo) +
                                       target.GetStockOnManufactureForLocation(target.Location, target.LineNo) + target.BaseQuantityManufacture
            If available - target.BaseQuantity >= 0 Then Return True

            If product.AllowNegativeStock Then e.Severity = RuleSeverity.Warning
            ' The shortfall message shows available stock in the line's unit. For example, 4 base
            ' units at factor 12 shows 0.3333.
            e.Description = String.Format("There is insufficient stock at this location ({0:0.00##} available)", available.SafeDivide(target.UnitOfMeasureFactor))
            Return False
        End Function

        ''' <summary>
        ''' An assembly line fails with the most severe broken rule among its generated materials.
        ''' </summary>
        Private Shared Function ValidateMaterials(ByVal target As ICServiceActionLine, ByVal e As RuleArgs) As Boolean
            If target.RootParent Is Nothing OrElse target.Assembly = 0 Then Return True
            ' Materials belong to this line through TransactionLineId matching the line's Id.
            Dim brokenRule = target.RootParent.Materials.Where(Function(obj) obj.TransactionLineId = target.Id).
                SelectMany(Function(obj) obj.GetAllBrokenRules()).OrderBy(Function(rule) rule.Severity).FirstOrDefault()
            If brokenRule Is Nothing Then Return True
            e.Severity = brokenRule.Severity
            e.Description = "Assembly materials require your attention"
            Return False
        End Function

#End Region

#Region " Inventory Posting "

        ''' <summary>
        ''' The product leaves its location for a positive quantity and comes back for a negative
        ''' one, at the line's base cost.
        ''' </summary>
        Private ReadOnly Property InventoryPosting As IEnumerable(Of IPostICTransactionLine) Implements IICTransactionLine.InventoryPosting
            Get
                Dim result As New List(Of IPostICTransactionLine)
                Dim trans As ServiceAction = Me.RootParent
                If trans Is Nothing OrElse BaseQuantity = 0 Then Return result
                Dim value As Decimal = Math.Abs(BaseCost)
                If BaseQuantity > 0 Then
                    result.Add(ICPosting.NewObject(Account, Location, 0, value, 0, value, 0, BaseQuantity,
                                                   Description, trans.TransactionNumber, trans.Reference, trans.TransactionDate, TransactionType.ServiceAction, Id))
                Else
                    result.Add(ICPosting.NewObject(Account, Location, value, 0, value, 0, -BaseQuantity, 0,
                                                   Description, trans.TransactionNumber, trans.Reference, trans.TransactionDate, TransactionType.ServiceAction, Id))
                End If
                Return result
            End Get
        End Property

        ''' <summary>
        ''' The materials generated for this line post before the line's own stock moves.
        ''' </summary>
        Private ReadOnly Property InventoryLines As IEnumerable(Of IICTransactionLine) Implements IMFTransactionLine.InventoryLines
            Get
                ' Materialised with ToList so callers get a fixed snapshot of the line's
                ' materials.
                If Me.RootParent Is Nothing Then Return New List(Of IICTransactionLine)
                Return Me.RootParent.Materials.Where(Function(m) m.TransactionLineId = Id).OfType(Of IICTransactionLine)().ToList()
            End Get
        End Property

#End Region

#Region " IMaterialsLine - Materials interface"

        ''' <summary>
        ''' The materials interface passes the line's own values straight through.
        ''' </summary>
        Private ReadOnly Property IMaterialsLine_Id As Integer Implements IMaterialsLine.Id
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property IMaterialsLine_LineNo As Integer Implements IMaterialsLine.LineNo
            Get
                Return Me.LineNo
            End Get
        End Property

        Private ReadOnly Property IMaterialsLine_Assembly As Integer Implements IMaterialsLine.Assembly
            Get
                Return Me.Assembly
            End Get
        End Property

        Private ReadOnly Property IMaterialsLine_Location As Integer Implements IMaterialsLine.Location
            Get
                Return Me.Location
            End Get
        End Property

        Private ReadOnly Property IMaterialsLine_Account As Integer Implements IMaterialsLine.Account
            Get
                Return Me.Account
            End Get
        End Property

        Private ReadOnly Property IMaterialsLine_Quantity As Decimal Implements IMaterialsLine.Quantity
            Get
                Return Me.Quantity
            End Get
        End Property

        Private ReadOnly Property IMaterialsLine_Description As String Implements Common.Transaction.IMaterialsLine.Description
            Get
                Return Me.Description
            End Get
        End Property

        Private ReadOnly Property IMaterialsLine_UnitOfMeasureFactor As Decimal Implements IMaterialsLine.UnitOfMeasureFactor
            Get
                Return Me.UnitOfMeasureFactor
            End Get
        End Property

        Private ReadOnly Property IMaterialsLine_BaseQuantityManufacture As Decimal Implements IMaterialsLine.BaseQuantityManufacture
            Get
                Return Me.BaseQuantityManufacture
            End Get
        End Property

        ''' <summary>
        ''' Reads RootParent without a null check, so it needs the line to be inside an action.
        ''' </summary>
        Private ReadOnly Property IMaterialsLine_ParentTransactionType As TransactionType Implements IMaterialsLine.ParentTransactionType
            Get
                Return Me.RootParent.TransactionType
            End Get
        End Property


#End Region

    End Class

End Namespace
#End If
