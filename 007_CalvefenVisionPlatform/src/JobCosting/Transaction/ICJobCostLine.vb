' Represents an inventory product issued to, or returned from, a job on a job cost transaction. It
' chooses a product, location and unit of measure, prices the line from stock cost, checks stock
' on hand, and carries serial and lot tracking plus any assembly materials. Edits flow through the
' CSLA rules registered in AddBusinessRules and through PropertyHasChanged, which clears tracking
' when the quantity changes sign. On save, tracking details are rewritten and three postings are
' built: job ledger, inventory and materials. QuantityTrackingOldValue holds the last quantity
' seen and must be reloaded after every create and fetch.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Common.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace JobCosting.Transaction

    <Serializable()>
    Public NotInheritable Class ICJobCostLine : Inherits JobCostLine
        Implements IProductDetail, IICTransactionLine, ITrackingTransactionLine, IMaterialsLine, IMFTransactionLine

#Region " Tracking Needs Updating "

        ''' <summary>
        ''' Plain backing field for ITrackingTransactionLine.TrackingIsChanging. It is not a managed
        ''' property, so setting it never marks the line dirty or runs rules.
        ''' </summary>
        Dim _TrackingIsChanging As Boolean

#End Region

#Region " Properties "

        Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                ' Account is the key into the shared detail cache, so every read goes back to the
                ' cache and nothing is held on the line.
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Me.Account)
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

        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                ' Stock figures are in base units and this factor converts the line's unit into
                ' them. For example, with a factor of 12, 36 base units on hand is shown as 3.00
                ' available in ValidateStockOnHand.
                Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

        Private ReadOnly Property TransactionDate As Date
            Get
                ' DirectCast throws if Parent is not an IJobTransactionLineList, and a detached
                ' line with no Parent fails with a null reference.
                Dim Parent As IJobTransactionLineList = DirectCast(Me.Parent, IJobTransactionLineList)
                Return Parent.RootParent.TransactionDate
            End Get
        End Property

        Public Overrides ReadOnly Property AllowedBaseCostCategories As IEnumerable(Of BaseCostCategory)
            Get
                ' Only the Materials base category is offered for a product line, and a new list
                ' is built on each read.
                Return New List(Of BaseCostCategory) From {BaseCostCategory.Materials}
            End Get
        End Property

        Public ReadOnly Property AssemblyDetails As AssemblyDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AssemblyDetailInfo)(Me.Assembly)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' For a posted save, Tracking is marked dirty so it is written again even when unchanged.
        ''' BypassPropertyChecks keeps the CanWriteProperty check on Tracking from getting in the
        ''' way.
        ''' </summary>
        Protected Overrides Sub OnBeforeInsertUpdate(IsPosted As Boolean)
            MyBase.OnBeforeInsertUpdate(IsPosted)
            If IsPosted Then
                Using BypassPropertyChecks
                    If Tracking IsNot Nothing Then
                        Tracking.MarkAsDirty()
                    End If
                End Using
            End If
            ' Runs on every save, posted or not, and clears tracking details stored under the
            ' JobCost type and this line's Id before the tracking is written again.
            DeleteOldTrackingDetails(DirectCast(Me, ITrackingTransactionLine).TransactionType, DirectCast(Me, ITrackingTransactionLine).TransactionLineId)
        End Sub

        ''' <summary>
        ''' Adds one product cost posting after the base postings. Quantity, BaseCost and Charge
        ''' come from the line, and job, number, reference and date come from the root transaction.
        ''' </summary>
        Protected Friend Overrides Sub AddJobLedgerPostings(Postings As List(Of IPostJCTransactionLine))
            MyBase.AddJobLedgerPostings(Postings)
            Postings.Add(
                JCPosting.NewProductCost(
                    Me.RootParent.Job, Me.AccountType, Me.Account, Me.Id, Me.Quantity, Me.BaseCost, 0, Me.Charge,
                    Me.Description, Me.RootParent.TransactionNumber, Me.RootParent.Reference, Me.RootParent.TransactionDate,
                    TransactionType.JobCost, Me.CostCentre, Me.Stage, Me.CostCategory, Me.Project, Me.RootParent.TransactionId,
                    TransactionType.JobCost))
        End Sub

#Region " Tracking Needs Updating Handled Here "

        ''' <summary>
        ''' Loaded only through LoadProperty, so it never marks the line dirty or triggers rules.
        ''' PropertyHasChanged compares the new Quantity against it.
        ''' </summary>
        Private Shared ReadOnly _QuantityTrackingOldValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(ICJobCostLine), New PropertyInfo(Of Decimal)("QuantityTrackingOldValue"))

        Private Property QuantityTrackingOldValue As Decimal
            Get
                Return GetProperty(_QuantityTrackingOldValueProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_QuantityTrackingOldValueProperty, value)
            End Set
        End Property

#End Region

#Region " Tracking Property "

        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(GetType(ICJobCostLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))

        Public Property Tracking As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(_TrackingProperty)
            End Get
            Set(ByVal value As TransactionLineTracking)
                SetProperty(_TrackingProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' CSLA calls this after a property is set, and the base call runs that property's rules
        ''' before the extra handling here.
        ''' </summary>
        Protected Overrides Sub PropertyHasChanged(propertyName As String)
            MyBase.PropertyHasChanged(propertyName)
            If propertyName.Equals(_TrackingProperty.Name) AndAlso Me.Tracking IsNot Nothing Then
                ' A replaced or child-changed tracking object is pointed back at this line so its
                ' own rules can read the line's product, location and quantity.
                Me.Tracking.TrackingTransactionLine = Me
            ElseIf propertyName.Equals(_QuantityProperty.Name) Then
                Try
                    ' A sign change reverses the stock direction (see StockIn), so serials and
                    ' lots picked for the old direction are dropped. Old 5 to new -2 or 0 clears
                    ' them, old -1 to new 0 clears them, and old 0 to new 3 keeps them.
                    If Me.Tracking IsNot Nothing AndAlso ((Me.Quantity <= 0 AndAlso Me.QuantityTrackingOldValue > 0) OrElse (Me.Quantity >= 0 AndAlso Me.QuantityTrackingOldValue < 0)) Then
                        Me.Tracking.SerialNumbers.Clear()
                        Me.Tracking.LotNumbers.Clear()
                        CheckRules(ValidationRuleState.OnFetch, _TrackingProperty)
                    End If
                Finally
                    ' Finally makes sure the remembered quantity is updated even if clearing or
                    ' rechecking tracking throws.
                    LoadProperty(_QuantityTrackingOldValueProperty, Me.Quantity)
                End Try
            End If
        End Sub

#End Region

#Region " Initialisation "

        ''' <summary>
        ''' The constructor is protected, so lines come only from the data portal factories below.
        ''' </summary>
        Protected Sub New()
        End Sub

        Protected Friend Shared Function NewObject() As ICJobCostLine
            Return DataPortal.CreateChild(Of ICJobCostLine)()
        End Function

        ''' <summary>
        ''' A null source yields a blank line. Otherwise Child_Create(source) first builds a blank
        ''' line and then copies the source values onto it.
        ''' </summary>
        Protected Friend Shared Function GetObject(ByVal source As IJobTransactionLine) As ICJobCostLine
            If source Is Nothing Then
                Return NewObject()
            End If
            Return DataPortal.CreateChild(Of ICJobCostLine)(source)
        End Function

        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ICJobCostLine
            ' Passes JobLineType.IC through to Child_Fetch, which hands it to the base OnFetch.
            Return DataPortal.FetchChild(Of ICJobCostLine)(edr, JobLineType.IC)
        End Function

#End Region

        ''' <summary>
        ''' Edits inside the tracking child are raised as a Tracking property change. That
        ''' reattaches the tracking and, through the dependency registered on Tracking, rechecks the
        ''' Quantity rules.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If TypeOf e.ChildObject Is TransactionLineTracking Then
                Me.PropertyHasChanged(_TrackingProperty.Name)
            End If
        End Sub

#Region " Property Permissions "

        ''' <summary>
        ''' Location and unit of measure stay writable whatever the base class decides. Tracking can
        ''' be edited only when the product needs tracking for the line's direction, and Materials
        ''' only for a valid location with an assembly that can be manufactured on delivery.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_LocationProperty.Name) OrElse propertyName.Equals(_UnitOfMeasureProperty.Name) Then
                Return True
            ElseIf propertyName.Equals(_TrackingProperty.Name) Then
                Return Me.ProductDetails.IsTrackingRequired(DirectCast(Me, ITrackingTransactionLine).StockIn)
            ElseIf propertyName.Equals("Materials") Then
                Return Me.LocationIsValid AndAlso Me.AssemblyDetails.CanManufacture AndAlso Me.AssemblyDetails.CanManufactureOnDelivery
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#End Region

        ''' <summary>
        ''' CSLA runs rules for a property in ascending priority. With its default settings, once a
        ''' rule breaks, rules of higher priority numbers for that property are skipped. So a
        ''' missing Account at 0 stops the product defaulting at 1 and the costing at 2.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf ValueRequired, _AccountProperty, 0)
            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf UpdateProductRelatedProperties, _AccountProperty, 1)
            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf UpdateProductLocation, _AccountProperty, 1)
            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf ValidJobProduct, _AccountProperty, 0)
            ' Priority 3 places the cost category reaction after the product defaults (1) and the
            ' cost (2) have been refreshed.
            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf CostCategoryChanged, _AccountProperty, 3)
            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf CostCategoryChanged, _UnitOfMeasureProperty, 3)
            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf CostCategoryChanged, _LocationProperty, 3)

            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf UpdateProductCost, _AccountProperty, 2)
            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf UpdateProductCost, _LocationProperty, 2)
            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf UpdateProductCost, _UnitOfMeasureProperty, 2)
            ' On a Quantity change, the cost is recalculated at 3, after ValidateStockOnHand at 2.
            ' A stock error at 2 therefore leaves the previous unit cost in place.
            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf UpdateProductCost, _QuantityProperty, 3)

            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf ValidateLocation, _LocationProperty, 1)
            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf ValidateUnitOfMeasure, _UnitOfMeasureProperty, 1)
            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf ValidateStockOnHand, _QuantityProperty, 2)
            ' Priority 10 runs after GenerateMaterials at 5, so validation sees the freshly
            ' generated material lines.
            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf ValidateMaterials, _QuantityProperty, 10)
            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf GenerateMaterials, _QuantityProperty, 5)
            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf GenerateMaterials, _AssemblyProperty, 5)
            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf GenerateMaterials, _LocationProperty, 5)
            ' ResetQuantityManufacture at 3 runs before GenerateMaterials at 5 whenever location
            ' or assembly changes.
            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf ResetQuantityManufacture, _LocationProperty, 3)
            ValidationRules.AddRule(Of ICJobCostLine)(AddressOf ResetQuantityManufacture, _AssemblyProperty, 3)

            ValidationRules.AddTrackingRules(Of ICJobCostLine)(_AccountProperty, _LocationProperty, _QuantityProperty, _TrackingProperty)

            ' Dependencies make a change to the first property recheck the second. A new product
            ' rechecks location, unit and quantity, and a location, unit or tracking change
            ' rechecks quantity for stock, cost and materials.
            ValidationRules.AddDependentProperty("Materials", "Quantity")
            ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _QuantityProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)
            ValidationRules.AddDependentProperty(_LocationProperty, _QuantityProperty)
            ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _QuantityProperty)
            ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityProperty)

        End Sub

        Private Shared Function UpdateProductRelatedProperties(target As ICJobCostLine, e As RuleArgs) As Boolean
            ' Defaults are applied only in the Standard rule state, so fetching or other rule
            ' states never overwrite stored values.
            If target.RuleState <> ValidationRuleState.Standard Then Return True
            If target.FieldManager.IsFieldDirty(_AccountProperty) Then
                ' A non-assembly product sets Assembly to 0, which the stock and materials code
                ' treats as "no assembly".
                target.Assembly = If(target.ProductDetails.IsAssembly, target.ProductDetails.AssemblyDetails.Id, 0)
                target.Description = target.ProductDetails.Description
                ' Prefers the first base unit the product can buy or sell, and otherwise falls
                ' back to the last buyable or sellable unit. For example, [each (base, buy), box
                ' (sell)] picks each, while [box (sell), carton (buy)] with no base picks carton.
                ' With neither, UnitOfMeasure is set to 0.
                Dim UnitOfMeasure As ProductUnitOfMeasureDetailInfo = target.ProductDetails.ProductUnitOfMeasures.
                    FirstOrDefault(Function(obj) (obj.CanSell OrElse obj.CanBuy) AndAlso obj.Base)
                UnitOfMeasure = If(UnitOfMeasure, target.ProductDetails.ProductUnitOfMeasures.LastOrDefault(Function(obj) obj.CanSell OrElse obj.CanBuy))
                target.UnitOfMeasure = If(UnitOfMeasure Is Nothing, 0, UnitOfMeasure.Id)
            End If
            ' Materials are regenerated whenever Assembly is writable, even when Account itself
            ' did not change.
            If target.CanWriteProperty(_AssemblyProperty.Name) Then
                GenerateMaterials(target, e)
            End If
            Return True
        End Function

        Private Shared Function ValidateLocation(target As ICJobCostLine, e As RuleArgs) As Boolean
            ' The common location check runs first. The product check below can only turn a pass
            ' into a failure and then replaces the message. If the common check fails and the
            ' product check passes, the common result and description are kept.
            Dim ValidLocation = Calvefen.Vision.Platform.Validation.CommonRules.ValidLocation(target, e)
            If Not target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.Location AndAlso obj.AllowJobs) Then
                e.Description = "A valid location that allows job transactions from the product must be selected"
                ValidLocation = False
            End If
            Return ValidLocation
        End Function

        Private Shared Function ValidateUnitOfMeasure(target As ICJobCostLine, e As RuleArgs) As Boolean
            ' Same pattern as ValidateLocation: the common unit check first, then the unit must
            ' belong to the product.
            Dim ValidUnitOfMeasure = Calvefen.Vision.Platform.Validation.CommonRules.ValidUnitOfMeasure(target, e)
            If Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure) Then
                e.Description = "A valid unit of measure used by the product must be selected"
                ValidUnitOfMeasure = False
            End If
            Return ValidUnitOfMeasure
        End Function

        Private Shared Function ValidateStockOnHand(target As ICJobCostLine, e As RuleArgs) As Boolean
            If target.RootParent Is Nothing Then Return True
            ' Negative quantities put stock back, so they cannot cause a shortfall.
            If target.Quantity < 0 Then Return True
            Dim StockOnHand As Decimal = target.ProductDetails.GetStockOnHand(target.Location)
            ' Stock is checked only for a diminishing, valid, active product at a valid location
            ' the product stocks. It is further limited to cases where negative stock is
            ' disallowed or warnings for it are turned on.
            If target.ProductDetails.IsDiminishingStock AndAlso target.ProductDetails.IsValid AndAlso target.ProductDetails.Active AndAlso target.LocationDetails.IsValid AndAlso target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.Location) Then
                If Not target.ProductDetails.AllowNegativeStock OrElse target.RootParent.Defaults.IC.WarnOnNegativeStockMovement Then
                    ' Base quantity is rounded to 4 places first, so a line such as 0.00004 base
                    ' units rounds to 0 and is not checked.
                    If Decimal.Round(target.Quantity * target.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero) > 0 Then
                        Dim Calculation As Decimal
                        Dim AssemblyDetails = DetailInfoCache.GetCache.
                            GetObject(Of AssemblyDetailInfo)(target.Assembly)
                        ' A non-current assembly version built on delivery is treated as needing
                        ' its whole quantity. The check below excuses it only if it can also be
                        ' manufactured.
                        If target.Assembly <> 0 AndAlso AssemblyDetails.IsValid AndAlso AssemblyDetails.CanManufactureOnDelivery AndAlso Not AssemblyDetails.IsCurrentVersion Then
                            Calculation = -target.Quantity
                        Else
                            ' Otherwise the available figure is on hand less what
                            ' GetStockUsedForLocation reports for the location and less this
                            ' line's base quantity. For example, 10 - 4 - 8 = -2 breaks the rule.
                            Calculation = StockOnHand - target.GetStockUsedForLocation(target.Location) - target.BaseQuantity
                        End If
                        If Calculation < 0 Then
                            ' Assemblies that can be manufactured on delivery pass even when
                            ' short. The shortfall is a warning when negative stock is allowed
                            ' with warnings, and an error otherwise.
                            If target.Assembly = 0 OrElse Not AssemblyDetails.CanManufacture OrElse Not AssemblyDetails.CanManufactureOnDelivery Then
                                If target.ProductDetails.AllowNegativeStock AndAlso target.RootParent.Defaults.IC.WarnOnNegativeStockMovement Then
                                    e.Severity = RuleSeverity.Warning
                                    e.Description = $"Stock will go into negative ({StockOnHand.SafeDivide(target.UnitOfMeasureFactor):0.00##} available)"
                                Else
                                    e.Severity = RuleSeverity.Error
                                    e.Description = $"Stock will go into negative and is not allowed ({StockOnHand.SafeDivide(target.UnitOfMeasureFactor):0.00##} available)."
                                End If
                                Return False
                            End If
                        End If
                    End If
                End If
            End If
            Return True
        End Function

        Private Sub Child_Create()
            ' AccountType is loaded before the base create runs, so the base initialisation
            ' already sees an IC line.
            LoadProperty(_AccountTypeProperty, JobLineType.IC)
            MyBase.Child_Create()
            ' Seeds the remembered quantity from the default value, so the first edit is compared
            ' against the real starting quantity.
            LoadProperty(_QuantityTrackingOldValueProperty, Me.Quantity)
        End Sub

        Private Sub Child_Create(source As IJobTransactionLine)
            Child_Create()
            MyBase.Child_Create(source)
            ' Reseeded after the source values are copied, so the copied quantity is not treated
            ' as a sign change.
            LoadProperty(_QuantityTrackingOldValueProperty, Me.Quantity)
        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, AccountType As JobLineType)
            OnFetch(edr, AccountType)
            ' Tracking is loaded after OnFetch because it is built from this line's fetched
            ' values.
            LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))
            LoadProperty(_QuantityTrackingOldValueProperty, Me.Quantity)
        End Sub

        Private Sub Child_Insert(parent As JobCost, IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_Update(parent As JobCost, IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_DeleteSelf(parent As JobCost, IsPosted As Boolean)
            ' Deletion ignores IsPosted and goes straight to the base OnDeleteSelf.
            OnDeleteSelf(parent)
        End Sub

#Region " Tracking Interface "

        Private ReadOnly Property ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' A job cost line has no customer, supplier, service or source document. Returning Nothing
        ''' from an Integer property yields 0.
        ''' </summary>
        Private ReadOnly Property CustomerId As Integer Implements ITrackingTransactionLine.CustomerId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property DestinationLocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IncludedInStocktake As Boolean Implements ITrackingTransactionLine.IncludedInStocktake
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property IncludedInStockTransfer As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property LocationDetails1 As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                Return Me.LocationDetails
            End Get
        End Property

        Private ReadOnly Property Quantity1 As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                ' Tracking always receives a positive base quantity, and the direction comes from
                ' StockIn. For example, -3 gives 3 with StockIn True.
                Return Math.Abs(Me.BaseQuantity)
            End Get
        End Property

        Private ReadOnly Property RuleState1 As ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                Return Me.RuleState
            End Get
        End Property

        Private ReadOnly Property SourceDocumentLineId As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property SourceDocumentType1 As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                Return TransactionType.JobCost
            End Get
        End Property

        Private ReadOnly Property StockIn As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                ' Only a negative quantity counts as stock coming in, and zero counts as stock
                ' going out.
                Return Me.Quantity < 0
            End Get
        End Property

        Private ReadOnly Property SupplierId As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property JobId As Integer Implements ITrackingTransactionLine.JobId
            Get
                ' The null-conditional with GetValueOrDefault gives 0 for a line with no root
                ' transaction instead of throwing.
                Return (Me.RootParent?.Job).GetValueOrDefault()
            End Get
        End Property

        Private ReadOnly Property ServiceItemId As Integer Implements ITrackingTransactionLine.ServiceItemId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property ServiceRequestId As Integer Implements ITrackingTransactionLine.ServiceRequestId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property TrackedUnitCost As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                ' Cost per base unit, matching the base-unit quantity handed to tracking.
                Return Me.BaseUnitCost
            End Get
        End Property

        Private Property TrackingIsChanging As Boolean Implements ITrackingTransactionLine.TrackingIsChanging
            Get
                Return Me._TrackingIsChanging
            End Get
            Set(value As Boolean)
                Me._TrackingIsChanging = value
            End Set
        End Property

        Private ReadOnly Property TransactionDate1 As Date Implements ITrackingTransactionLine.TransactionDate
            Get
                ' Needs a root transaction, and a detached line throws here and in
                ' TransactionNumber1.
                Return Me.RootParent.TransactionDate
            End Get
        End Property

        Private ReadOnly Property TransactionLineId As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property TransactionNumber1 As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                Return Me.RootParent.TransactionNumber
            End Get
        End Property

        Private ReadOnly Property TransactionParent As ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                Return Me.RootParent
            End Get
        End Property

        Private ReadOnly Property TransactionType1 As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                Return TransactionType.JobCost
            End Get
        End Property

        Private ReadOnly Property UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                Return Me.ProductDetails.DoesTrackingNeedUpdating()
            End Get
        End Property

        Private Sub UpdateTrackingDetails(target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
            ' The tracking is rebuilt only in the OnFetch or Standard rule states.
            ' BypassPropertyChecks lets it be replaced even when CanWriteProperty would refuse
            ' Tracking.
            If Me.RuleState = ValidationRuleState.OnFetch OrElse Me.RuleState = ValidationRuleState.Standard Then
                Using BypassPropertyChecks
                    Me.Tracking = TransactionLineTracking.GetObject(target)
                End Using
            End If
        End Sub

        Private ReadOnly Property WriteTrackingOnProcess As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                Return True
            End Get
        End Property

#End Region

#Region " Product Cost and Materials "

        ''' <summary>
        ''' The unit cost follows the product's stock cost at the location while the job cost is not
        ''' processed or when the product itself changed; lines outside a list are not priced.
        ''' </summary>
        Friend Shared Function UpdateProductCost(ByVal target As ICJobCostLine, ByVal e As RuleArgs) As Boolean
            ' Lines not yet in a list, or with an unknown product, keep whatever unit cost they
            ' have.
            If target.Parent Is Nothing OrElse Not target.ProductDetails.IsValid Then Return True
            ' Once the job cost is processed, only a product change reprices the line, so
            ' processed costs are not shifted by later stock cost changes.
            If DirectCast(target.RootParent, IProcessable).IsProcessed AndAlso Not target.FieldManager.IsFieldDirty(_AccountProperty) Then Return True
            ' A zero quantity leaves the previous unit cost untouched and avoids dividing by zero
            ' below.
            If target.Quantity = 0 Then Return True
            ' GetStockCost prices the whole base quantity, using the selected serial numbers, and
            ' the total is divided by the line quantity. For example, 60 for 3 boxes gives a unit
            ' cost of 20.
            target.UnitCost = target.ProductDetails.GetStockCost(target.Location, 0D, Math.Abs(target.BaseQuantity), Nothing, Core.Tracking.TrackingCommon.GetSerialNumberIds(target)).SafeDivide(Math.Abs(target.Quantity))
            Return True
        End Function

        ''' <summary>
        ''' An assembly line fails with the most severe broken rule among the materials generated
        ''' for it.
        ''' </summary>
        Private Shared Function ValidateMaterials(ByVal target As ICJobCostLine, ByVal e As RuleArgs) As Boolean
            Dim trans = TryCast(target.RootParent, IMaterials)
            ' Lines without an assembly, or under a root that has no materials, always pass.
            If trans Is Nothing OrElse target.Assembly = 0 Then Return True
            Dim brokenRule = trans.Materials.Where(Function(obj) obj.TransactionLineId = target.Id).
                SelectMany(Function(obj) obj.GetAllBrokenRules()).OrderBy(Function(rule) rule.Severity).FirstOrDefault()
            If brokenRule Is Nothing Then Return True
            e.Severity = brokenRule.Severity
            e.Description = "Assembly materials require your attention"
            Return False
        End Function

#End Region

#Region " Inventory Posting "

        ''' <summary>
        ''' An issue to the job takes the stock out of the line's location at its base cost; a
        ''' negative quantity puts it back.
        ''' </summary>
        Public ReadOnly Property InventoryPosting As IEnumerable(Of IPostICTransactionLine) Implements IICTransactionLine.InventoryPosting
            Get
                Dim result As New List(Of IPostICTransactionLine)
                Dim trans = Me.RootParent
                ' A detached line, or one with zero base quantity, produces no inventory posting.
                If trans Is Nothing OrElse BaseQuantity = 0 Then Return result
                ' Value and quantity are posted as magnitudes, and positive and negative
                ' quantities use swapped argument positions. For example, BaseQuantity -2 with
                ' BaseCost -30 posts 30 and 2 in the return positions.
                Dim value As Decimal = Math.Abs(BaseCost)
                Dim quantity As Decimal = Math.Abs(BaseQuantity)
                If BaseQuantity > 0 Then
                    result.Add(ICPosting.NewObject(Account, Location, 0, value, 0, value, 0, quantity,
                                                   Description, trans.TransactionNumber, trans.Reference, trans.TransactionDate, TransactionType.JobCost, Id))
                Else
                    result.Add(ICPosting.NewObject(Account, Location, value, 0, value, 0, quantity, 0,
                                                   Description, trans.TransactionNumber, trans.Reference, trans.TransactionDate, TransactionType.JobCost, Id))
                End If
                Return result
            End Get
        End Property

        ''' <summary>
        ''' The material lines generated for this line, posted before the line itself.
        ''' </summary>
        Private ReadOnly Property InventoryLines As IEnumerable(Of IICTransactionLine) Implements IMFTransactionLine.InventoryLines
            Get
                Dim trans = TryCast(Me.RootParent, IMaterials)
                ' Roots that do not carry materials yield an empty list rather than Nothing.
                If trans Is Nothing Then Return New List(Of IICTransactionLine)
                ' Materials are linked to this line through their TransactionLineId, and ToList
                ' returns a snapshot of the current matches.
                Return trans.Materials.Where(Function(m) m.TransactionLineId = Id).Cast(Of IICTransactionLine)().ToList
            End Get
        End Property

#End Region

#Region " Materials Interface "

        ''' <summary>
        ''' Explicit adapters expose the line's own values through IMaterialsLine for material
        ''' generation.
        ''' </summary>
        Private ReadOnly Property Id1 As Integer Implements IMaterialsLine.Id
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property LineNo1 As Integer Implements IMaterialsLine.LineNo
            Get
                Return Me.LineNo
            End Get
        End Property

        Private ReadOnly Property Assembly1 As Integer Implements IMaterialsLine.Assembly
            Get
                Return Me.Assembly
            End Get
        End Property

        Private ReadOnly Property Location1 As Integer Implements IMaterialsLine.Location
            Get
                Return Me.Location
            End Get
        End Property

        Private ReadOnly Property Account1 As Integer Implements IMaterialsLine.Account
            Get
                Return Me.Account
            End Get
        End Property

        Private ReadOnly Property Quantity2 As Decimal Implements IMaterialsLine.Quantity
            Get
                Return Me.Quantity
            End Get
        End Property

        Private ReadOnly Property Description1 As String Implements IMaterialsLine.Description
            Get
                Return Me.Description
            End Get
        End Property

        Private ReadOnly Property UnitOfMeasureFactor1 As Decimal Implements IMaterialsLine.UnitOfMeasureFactor
            Get
                Return Me.UnitOfMeasureFactor
            End Get
        End Property

        Private ReadOnly Property BaseQuantityManufacture1 As Decimal Implements IMaterialsLine.BaseQuantityManufacture
            Get
                Return Me.BaseQuantityManufacture
            End Get
        End Property

        Private ReadOnly Property ParentTransactionType As TransactionType Implements IMaterialsLine.ParentTransactionType
            Get
                ' Like the tracking adapters, this needs a root transaction and throws on a
                ' detached line.
                Return Me.RootParent.TransactionType
            End Get
        End Property

#End Region

    End Class

End Namespace
