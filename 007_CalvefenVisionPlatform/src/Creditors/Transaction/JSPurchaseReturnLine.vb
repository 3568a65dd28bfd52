Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Transaction

    ''' <summary>
    ''' Job-charged supplier return line holding a stock product. Account holds the job id and
    ''' Account2 the product id, as loaded in Child_Fetch, and tracking always runs in the stock-in
    ''' direction.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class JSPurchaseReturnLine
        Inherits PurchaseReturnLine
        Implements IJobDetail, Inventory.Transaction.IProductDetail, ITrackingTransactionLine

#Region " Job Detail field references "

        Public ReadOnly Property JobDetails() As JobCosting.JobDetailInfo Implements IJobDetail.JobDetails
            Get
                ' The job is looked up by Account, so every job-derived value follows whatever job
                ' is currently on the line.
                Return DetailInfoCache.GetCache.GetObject(Of JobCosting.JobDetailInfo)(Account)
            End Get
        End Property

        Public ReadOnly Property CostCategoryDetails() As JobCosting.CostCategoryDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of JobCosting.CostCategoryDetailInfo)(CostCategory)
            End Get
        End Property

#End Region

#Region " Job Detail "

        ''' <summary>
        ''' Project always mirrors the job's project. The setter ignores the supplied value and
        ''' reloads it from JobDetails, and CanWriteProperty also locks it.
        ''' </summary>
        Public Overrides Property Project() As Integer
            Get
                Return JobDetails.ProjectId
            End Get
            Set(ByVal value As Integer)
                LoadProperty(_ProjectProperty, JobDetails.ProjectId)
            End Set
        End Property

#End Region

#Region " IProductDetail "

        Public ReadOnly Property ProductDetails() As Inventory.ProductDetailInfo Implements Inventory.Transaction.IProductDetail.ProductDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(Account2)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails() As Inventory.UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Inventory.UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

#End Region

#Region " IProduct Costing "

        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                ' Factor of the selected unit within the product's own unit list, so a unit the
                ' product does not carry has no factor here.
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Product volume is per base unit and is scaled by BaseQuantity. For example, 12 base
        ''' units at 0.5 per unit gives 6 in the product's measure. With no product volume the base
        ''' result is used.
        ''' </summary>
        Public Overrides ReadOnly Property TotalVolume() As Volume
            Get
                If ProductDetails.Volume Is Nothing Then Return MyBase.TotalVolume

                Return New Volume() With {.Value = BaseQuantity * ProductDetails.Volume.Value,
                    .Measure = ProductDetails.Volume.Measure}
            End Get
        End Property

        ''' <summary>
        ''' Same scaling as TotalVolume, using the product mass per base unit.
        ''' </summary>
        Public Overrides ReadOnly Property TotalWeight() As Mass
            Get
                If ProductDetails.Mass Is Nothing Then Return MyBase.TotalWeight

                Return New Mass() With {.Value = BaseQuantity * ProductDetails.Mass.Value,
                    .Measure = ProductDetails.Mass.Measure}
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription() As String
            Get
                Return ProductDetails.ExtendedDescription
            End Get
        End Property

#End Region

#Region " Credit "

        ''' <summary>
        ''' Negative lines are allowed only for plain products. Assemblies and serial- or
        ''' lot-tracked products must stay positive.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
            Get
                Return Not ProductDetails.IsAssembly AndAlso
                    Not ProductDetails.IsSerialTracked AndAlso
                    Not ProductDetails.IsLotTracked
            End Get
        End Property

#End Region

#Region " ITransactionLine "

        ''' <summary>
        ''' Base processing runs first. The credit steps below run only for a non-zero returned
        ''' quantity, but tracking is saved on every process.
        ''' </summary>
        Public Overrides Sub DoProcess()
            MyBase.DoProcess()

            'create credit via quantity return
            If QuantityReturn <> 0 Then
                ' Whatever value is left here after GetCost is what gets stored as
                ' HistoricalQuantityCredited and written to the line.
                Dim stockValue As Decimal = 0

                '* Retrieve original transaction to acquire the stock value effected
                TransactionHelper.GetCost(String.Format("SELECT * FROM {0}(@SourceOrderLineId)", "[cr].[getPurchaseCreditStockValue]"),
                                          SourceOrderLineId, MyBase.Quantity, 0, stockValue, Nothing)

                ' This must come before UpdateDatabaseAfterProcess, which reads
                ' HistoricalQuantityCredited. LoadProperty sets it without running rules or
                ' authorization checks.
                LoadProperty(_HistoricalQuantityCreditedProperty, stockValue)

                ' The line row is updated before the source quantities, so a failure here leaves
                ' the source quantities unchanged.
                UpdateDatabaseAfterProcess()

                '* Update quantities
                TransactionHelper.UpdateTransactionQuantities(TransactionType.PurchaseReturn, SourceOrderLineId, QuantityReturn, 0, 0, TransactionType.Journal)
            End If

            'save tracking. The changes have already been applied to tracking through the Display Tracking Form(add/modify/Delete)
            DataPortal.UpdateChild(Tracking, Me, True)
        End Sub

        ''' <summary>
        ''' Opens its own platform connection for a single stored procedure call. Both stock value
        ''' parameters are always written as zero, and the credited value travels in
        ''' QuantityCredited.
        ''' </summary>
        Private Sub UpdateDatabaseAfterProcess()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[updatePurchaseReturnLine]"

                    With cmd.Parameters
                        .AddWithValue("@PurchaseReturnLineId", Id)
                        .AddWithValue("@QuantityCredited", HistoricalQuantityCredited)
                        .AddWithValue("@StockValue", 0D)
                        .AddWithValue("@ForeignStockValue", 0D)
                        .AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                    End With

                    cmd.ExecuteNonQuery()

                End Using

            End Using
        End Sub

#End Region

#Region " Tracking "

        ''' <summary>
        ''' A change inside the tracking child is reported as a change to Tracking. Rules on
        ''' Tracking, and QuantityReturn through its dependency, then run again.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            If TypeOf e.ChildObject Is TransactionLineTracking Then PropertyHasChanged(_TrackingProperty.Name)
        End Sub

        ''' <summary>
        ''' Whenever Tracking is replaced, the new tracking object is pointed back at this line.
        ''' </summary>
        Protected Overrides Sub PropertyHasChanged(propertyName As String)
            MyBase.PropertyHasChanged(propertyName)

            If propertyName.Equals(_TrackingProperty.Name) AndAlso Tracking IsNot Nothing Then
                Tracking.TrackingTransactionLine = Me
            End If
        End Sub

        ''' <summary>
        ''' On a posted save the tracking is marked dirty so it is written with the line.
        ''' BypassPropertyChecks lets this happen without property checks.
        ''' </summary>
        Protected Overrides Sub OnBeforeInsertUpdate(IsPosted As Boolean)
            MyBase.OnBeforeInsertUpdate(IsPosted)

            If IsPosted Then
                Using BypassPropertyChecks
                    If Tracking IsNot Nothing Then Tracking.MarkAsDirty()
                End Using
            End If

            ' Runs on every insert or update, posted or not, and clears earlier tracking details
            ' keyed by purchase return type and this line's id.
            DeleteOldTrackingDetails(TransactionType, DirectCast(Me, ITrackingTransactionLine).TransactionLineId)
        End Sub

#End Region

#Region " Property changed "

        ''' <summary>
        ''' Location is never editable on this line.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_LocationProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_ProjectProperty.Name) Then
                '* The project will be assigned to the selected job thus we lock it down
                Return False
            ElseIf propertyName.Equals(_CostCentreProperty.Name) OrElse
                propertyName.Equals(_StageProperty.Name) OrElse
                propertyName.Equals(_CostCategoryProperty.Name) OrElse
                propertyName.Equals(_ChargeProperty.Name) Then
                ' Job dimensions and the charge stay editable even where the base class would
                ' decide otherwise.
                Return True
            ElseIf propertyName.Equals(_Account2Property.Name) OrElse
                propertyName.Equals(_UnitOfMeasureProperty.Name) Then
                ' Product and unit stay editable here regardless of the base class decision.
                Return True
            ElseIf propertyName.Equals(_TrackingProperty.Name) Then
                ' StockIn is always True, so Tracking is writable only when the product needs
                ' tracking on receipt.
                Return ProductDetails.IsTrackingRequired(DirectCast(Me, ITrackingTransactionLine).StockIn)
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#End Region

#Region "Validation Rules"

        ''' <summary>
        ''' Lower priority numbers run first. Required checks sit at 0 or -1, validity checks at 1,
        ''' and rules that update dependent values at 2.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            '* Add JS specific rules
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf CommonRules.ValidJob, _AccountProperty, 0)
            ' Checks the stop-purchase state against the back-order quantity at priority 5, after
            ' the other back-order rules.
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf CheckStopPurchaseOrder, _QuantityBackOrderProperty, 5)

            '* Add JS specific rules
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf CostCentreRequired, _CostCentreProperty, 0)
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf StageRequired, _StageProperty, 0)
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf CostCategoryRequired, _CostCategoryProperty, 0)

            '* Add JS specific rules
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf ValidateCostCentre, _CostCentreProperty, 1)
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf ValidateStage, _StageProperty, 1)
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf ValidateCostCategory, _CostCategoryProperty, 1)
            ' A job change refreshes job-linked values after the job itself has been validated.
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf UpdateJobStockRelatedProperties, _AccountProperty, 2)
            ' The job charge is recalculated after any change to cost, quantity, unit, category or
            ' the charge itself.
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf UpdateJobCharge, _CostCategoryProperty, 2)
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf UpdateJobCharge, _UnitCostExclusiveProperty, 2)
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf UpdateJobCharge, _UnitCostInclusiveProperty, 2)
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf UpdateJobCharge, _CostExclusiveProperty, 2)
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf UpdateJobCharge, _CostInclusiveProperty, 2)
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf UpdateJobCharge, _QuantityReturnProperty, 2)
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf UpdateJobCharge, _UnitOfMeasureProperty, 2)
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf UpdateJobCharge, _ChargeProperty, 2)
            ' A job change revalidates cost centre and stage against the new job.
            ValidationRules.AddDependentProperty(_AccountProperty, _CostCentreProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _StageProperty)

            '* Add JS specific rules
            ValidationRules.AddRule(Of IPurchaseTransactionLine)(AddressOf Account2Required, _Account2Property, -1)
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf CommonRules.ValidPurchaseProduct, _Account2Property, 0)
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf CommonRules.ValidJobProduct, _Account2Property, 1)
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf UpdateProductRelatedProperties, _Account2Property, 1)
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf UpdateProductCostProperties, _Account2Property, 2)
            ' Quantity changes recost at priority 1, but product and unit changes recost at 2,
            ' after the product has been validated.
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf UpdateProductCostProperties, _QuantityReturnProperty, 1)
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf UpdateProductCostProperties, _UnitOfMeasureProperty, 2)
            ' No priority is given here, so the CSLA default applies.
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)
            ValidationRules.AddRule(Of JSPurchaseReturnLine)(AddressOf ValidateSupplierOrderQuantity, _QuantityBackOrderProperty, 1)

            ' A product change revalidates quantity, unit and back-order quantity against the new
            ' product.
            ValidationRules.AddDependentProperty(_Account2Property, _QuantityReturnProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _UnitOfMeasureProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _QuantityBackOrderProperty)

            '* Add tracking rules
            ValidationRules.AddTrackingRules(Of JSPurchaseReturnLine)(_Account2Property, _LocationProperty, _QuantityReturnProperty, _TrackingProperty)
            ' A tracking change rechecks the returned quantity.
            ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityReturnProperty)
        End Sub

#End Region

#Region "Factory Methods"

        Protected Sub New()
            ' 'require use of factory methods
        End Sub

        Protected Friend Overloads Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As Common.CurrencyDetailInfo) As JSPurchaseReturnLine
            Return DataPortal.FetchChild(Of JSPurchaseReturnLine)(edr, PurchaseLineType.JS, currencyDetails)
        End Function

        Protected Friend Overloads Shared Function NewObject() As JSPurchaseReturnLine
            Return DataPortal.CreateChild(Of JSPurchaseReturnLine)()
        End Function

        Protected Friend Overloads Shared Function NewObject(source As IPurchaseTransactionLine) As JSPurchaseReturnLine
            Return DataPortal.CreateChild(Of JSPurchaseReturnLine)(source)
        End Function

#End Region

#Region "Data Access"

        Private Sub Child_Create()
            ' Account type and default cost category are loaded before the base create runs.
            LoadProperty(_AccountTypeProperty, PurchaseLineType.JS)

            '* Set a valid cost category
            SetDefaultCostCategory()

            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create(source As IPurchaseTransactionLine)
            LoadProperty(_AccountTypeProperty, PurchaseLineType.JS)
            ' Quantities are copied from the source line before the base create runs.
            LoadProperty(_QuantityReturnProperty, source.QuantityReturn)
            LoadProperty(_QuantityBackOrderProperty, source.QuantityBackOrder)

            '* Set a valid cost category
            SetDefaultCostCategory()

            MyBase.Child_Create(source)
        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, accountType As PurchaseLineType,
                                currencyDetails As Common.CurrencyDetailInfo)
            With edr
                ' Job-specific columns are read here, and the shared columns are read in OnFetch.
                LoadProperty(_AccountProperty, .GetInteger("JobId"))
                LoadProperty(_Account2Property, .GetInteger("ProductId"))
                LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
                LoadProperty(_CostCategoryProperty, .GetInteger("CostCategoryId"))
                LoadProperty(_StageProperty, .GetInteger("StageId"))
                LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
            End With

            OnFetch(edr, accountType, currencyDetails)

            ' Tracking is fetched last, after OnFetch has loaded the shared fields.
            LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))
        End Sub

        Private Sub Child_Insert(parent As PurchaseReturn, IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_Update(parent As PurchaseReturn, IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_DeleteSelf(parent As PurchaseReturn, IsPosted As Boolean)
            OnDeleteSelf(parent)
        End Sub

        Private Sub SetDefaultCostCategory()
            ' Picks the first active Materials category in list order.
            Dim category = JobCosting.CostCategoryLookupInfoList.GetList().FirstOrDefault(Function(o) o.BaseCategoryType = BaseCostCategory.Materials AndAlso o.Active)

            If category IsNot Nothing Then
                LoadProperty(_CostCategoryProperty, category.Id)
            Else
                ' With no active Materials category, the category is left at 0.
                LoadProperty(_CostCategoryProperty, 0)
            End If
        End Sub

#End Region

#Region " Implement Tracking Transaction Line "

        ''' <summary>
        ''' The purchase document that owns this collection
        ''' </summary>
        Private ReadOnly Property TransactionParent As ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                Return RootParent
            End Get
        End Property

        ''' <summary>
        ''' Indicates the stock action associated with the line. True represents 'in' action while False represents 'out' action
        ''' </summary>
        Private ReadOnly Property StockIn As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Property representing the id of the transaction line from which the current ITrackingTransactionLine is created
        ''' </summary>
        Private ReadOnly Property SourceDocumentLineId As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                ' Nothing as an Integer is 0, so this line never reports a source line to
                ' tracking.
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Property representing the type of the transaction line from which the current ITrackingTransactionLine is created
        ''' </summary>
        Private ReadOnly Property SourceDocumentType As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                ' An empty source type is treated as Journal. Otherwise the stored text is
                ' converted with ToFieldName and parsed, and Enum.Parse throws for a name that is
                ' not a TransactionType.
                If String.IsNullOrEmpty(MyBase.SourceDocumentType) Then
                    Return TransactionType.Journal
                Else
                    Return CType([Enum].Parse(GetType(TransactionType), MyBase.SourceDocumentType.ToFieldName), TransactionType)
                End If
            End Get
        End Property

        Private ReadOnly Property RuleState As ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                Return MyBase.RuleState
            End Get
        End Property

        ''' <summary>
        ''' Customer id of the parent order
        ''' </summary>
        Private ReadOnly Property CustomerId As Integer Implements ITrackingTransactionLine.CustomerId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Supplier id of the parent document
        ''' </summary>
        Private ReadOnly Property SupplierId As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                ' Returns 0 when no supplier details are available.
                If SupplierDetails IsNot Nothing Then
                    Return SupplierDetails.Id
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' When a transaction line is created from another transaction line, the line may have account info for JB,JS,GL,JC. 
        ''' If the account is for JB,JS or JC, jobId is returned so that the same is used for third dimensional tracking.
        ''' A GL line does not have any jobId
        ''' </summary>
        Private ReadOnly Property JobId As Integer Implements ITrackingTransactionLine.JobId
            Get
                ' The job on this line is passed to tracking as the third dimension.
                Return Account
            End Get
        End Property

        ''' <summary>
        ''' Property representing the Id of the Serivce Item. This is used when a transaction is created from a 
        ''' service item of the Product Warranty dashboard. 
        ''' </summary>
        Private ReadOnly Property ServiceItemId As Integer Implements ITrackingTransactionLine.ServiceItemId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Property representing the Id of the Serivce Request. This is used when a transaction is created from a 
        ''' service item of the Product Warranty dashboard. 
        ''' </summary>
        Private ReadOnly Property ServiceRequestId As Integer Implements ITrackingTransactionLine.ServiceRequestId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Transaction date of the transaction line from which the implementing object is created
        ''' </summary>
        Private ReadOnly Property TransactionDate As Date Implements ITrackingTransactionLine.TransactionDate
            Get
                Return MyBase.TransactionDate
            End Get
        End Property

        ''' <summary>
        ''' UnitCost of the transaction to track. When the tracking is written during post purchase invoice, the baseTotal and baseTax is available. 
        ''' </summary>
        Private ReadOnly Property TrackedUnitCost As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                ' Net unit cost per base returned unit, tax excluded. For example, a total of 115
                ' with tax of 15 over 4 units gives 25.
                Return Decimal.Subtract(BaseTotal, BaseTax).SafeDivide(BaseQuantityReturn)
            End Get
        End Property

        ''' <summary>
        ''' Id of the line from which the class implementing this interface is created
        ''' </summary>
        Private ReadOnly Property TransactionLineId As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                Return MyBase.Id
            End Get
        End Property

        ''' <summary>
        ''' Property indicates when the tracking should be updated as part of Post/UnPost Transaction operation.
        ''' If the tracking needs to update the quantities once the document is posted, this property
        ''' is set to true by default.
        ''' </summary>
        Private ReadOnly Property WriteTrackingOnProcess As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Property which returns the document number of the parent transaction.
        ''' </summary>
        Private ReadOnly Property TransactionNumber As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                ' Returns an empty number while the line is not in a list.
                If Parent Is Nothing Then Return String.Empty
                Return CType(Parent, IPurchaseTransactionLineList).RootParent.TransactionNumber
            End Get
        End Property

        ''' <summary>
        ''' Indicates whether tracking needs to be updated when the transaction gets posted
        ''' </summary>
        Private ReadOnly Property UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                Return ProductDetails.DoesTrackingNeedUpdating()
            End Get
        End Property

        ''' <summary>
        ''' Does not serve any functional purpose. The tracking screen displayed against a transaction line sets this property to prevent
        ''' changes from being applied to UI immediately after the related property of transaction line is changed.
        ''' </summary>
        <ComponentModel.DefaultValue(False)>
        Private Property TrackingIsChanging As Boolean Implements ITrackingTransactionLine.TrackingIsChanging

        ''' <summary>
        ''' Does not serve any functional purpose. Tracking property 'IsAvailable' is relevant only when stocktake is performed.
        ''' </summary>
        Private ReadOnly Property IncludedInStocktake As Boolean Implements ITrackingTransactionLine.IncludedInStocktake
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Does not serve any functional purpose. Tracking property 'IsAvailable' is relevant only when stock transfer is performed.
        ''' </summary>
        Private ReadOnly Property IncludedInStockTransfer As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Quantity on the transaction line to track. When the quantity is negative , this property returns 
        ''' absolute value.This is because credit/Receipt can also be tracked and hence quantitiy is positive when a 
        ''' transaction is posted. 
        ''' </summary>
        Private ReadOnly Property Quantity As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                ' Tracking always receives a positive quantity. For example, a base quantity of -3
                ' is tracked as 3.
                Return Math.Abs(MyBase.BaseQuantity)
            End Get
        End Property

        ''' <summary>
        ''' Does not serve any functional purpose.  Tracking is allocated to a parent line and does not have any parent child relationship.
        ''' If tracking is created against a transaction line which has a child line(service lines created from job service/job information are read only)
        ''' then the implementing object for ITrackingTransactionLine contains the child line. The tracking is visible only on the parent line,
        ''' it is not visible on the child. 
        ''' </summary>
        Private ReadOnly Property ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property LocationDetails As Inventory.LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Inventory.LocationDetailInfo)(-1)
            End Get
        End Property

        Private ReadOnly Property DestinationLocationDetails As Inventory.LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                Return Nothing
            End Get
        End Property

#End Region

#Region " Tracking "

        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(GetType(JSPurchaseReturnLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))
        Public Property Tracking() As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(_TrackingProperty)
            End Get
            Set(ByVal value As TransactionLineTracking)
                SetProperty(_TrackingProperty, value)
            End Set
        End Property

#End Region

#Region " IsaTransactionBase Implementation "

        ''' <summary>
        ''' Property to get the transaction type of the detail implementing the inteface
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property TransactionType As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                Return Enumerations.TransactionType.PurchaseReturn
            End Get
        End Property

#End Region

#Region " ITrackingTransactionLine Implementation "

        ''' <summary>
        ''' Method to update a tracking line and alter it for a target detail line to track.
        ''' The method is called when the target details gets updated on UI but haven't been saved.
        ''' </summary>
        ''' <param name="target">Details to track</param>
        ''' <remarks></remarks>
        Public Sub UpdateTrackingDetails(target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
            '* Only update when dumb UI objects are being manipulated
            If RuleState = Validation.ValidationRuleState.OnFetch OrElse
                RuleState = Validation.ValidationRuleState.PropertyHasChanged Then
                ' Replaces Tracking without property checks. The new object is built from the
                ' target line.
                Using BypassPropertyChecks
                    Tracking = TransactionLineTracking.GetObject(target)
                End Using
            End If
        End Sub

#End Region

    End Class

End Namespace
