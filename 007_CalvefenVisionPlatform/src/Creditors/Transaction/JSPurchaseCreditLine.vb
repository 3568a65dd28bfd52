' Books a product credit against a job. The job id is held in Account and the product id in
' Account2, and job, cost category, product and unit details are read from the shared detail cache
' to work out project, unit factor, volume, weight and description. When the credit is processed,
' DoProcess fills the historical returned quantity and the average unit cost and charge, either
' from the line's own values or from a database function keyed on the source order line. It then
' writes them back through a stored procedure and updates quantities on related orders. The line
' is also its own tracking line: it exposes the ITrackingTransactionLine values and re-points its
' tracking child at itself whenever Tracking changes.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions

Namespace Creditors.Transaction

    ''' <summary>
    ''' Sealed and built only through the shared factory methods in the Data Access region, since
    ''' the constructor is protected.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class JSPurchaseCreditLine
        Inherits PurchaseCreditLine
        Implements JobCosting.Transaction.IJobDetail, Inventory.Transaction.IProductDetail, Core.Transaction.ITrackingTransactionLine

#Region "Local variables"

        ''' <summary>
        ''' Backing field for the TrackingIsChanging interface property; nothing else in this class
        ''' reads or writes it.
        ''' </summary>
        Private _TrackingIsChanging As Boolean

#End Region

#Region "Properties"

        Public ReadOnly Property JobDetails() As JobCosting.JobDetailInfo Implements JobCosting.Transaction.IJobDetail.JobDetails
            Get
                ' Account holds the job id on this line type, so job details are looked up by it;
                ' ITrackingTransactionLine_JobId returns the same Account value.
                Return DetailInfoCache.GetCache.GetObject(Of JobCosting.JobDetailInfo)(Account)
            End Get
        End Property

        Public ReadOnly Property CostCategoryDetails() As JobCosting.CostCategoryDetailInfo
            Get
                ' Keyed by CostCategory, which SetDefaultCostCategory fills on creation with the
                ' first active materials category, or 0.
                Return DetailInfoCache.GetCache.GetObject(Of JobCosting.CostCategoryDetailInfo)(CostCategory)
            End Get
        End Property

        Public ReadOnly Property ProductDetails() As Inventory.ProductDetailInfo Implements Inventory.Transaction.IProductDetail.ProductDetails
            Get
                ' Account2 holds the product id (loaded from the ProductId column in Child_Fetch);
                ' unit factor, volume, weight, description, negative-line and tracking rules all
                ' read through this result.
                Return DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(Account2)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails() As Inventory.UnitOfMeasureDetailInfo
            Get
                ' Looked up by the UnitOfMeasure id on the line.
                Return Core.DetailInfoCache.GetCache.GetObject(Of Inventory.UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Project always follows the job: the getter returns the job's project, and
        ''' CanWriteProperty keeps the property read-only.
        ''' </summary>
        Public Overrides Property Project() As Integer
            Get
                'Get default details
                Return JobDetails.ProjectId
            End Get
            Set(ByVal value As Integer)
                ' The incoming value is not used; the backing field is loaded with the job's
                ' project id instead, so it stays in step with the getter.
                LoadProperty(_ProjectProperty, JobDetails.ProjectId)
            End Set
        End Property

        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                ' Factor that converts a quantity in the line's unit into the product's base unit;
                ' TrackedUnitCost and the tracking Quantity both depend on it.
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        Public Overrides ReadOnly Property TotalVolume() As UnitManagement.Volume
            Get
                ' Without a product volume the base calculation is used; otherwise the per-unit
                ' product volume is scaled by BaseQuantity and keeps the product's measure, e.g.
                ' BaseQuantity 4 and volume 0.5 give 2.
                If ProductDetails.Volume Is Nothing Then
                    Return MyBase.TotalVolume
                Else
                    Return New UnitManagement.Volume With {.Value = BaseQuantity * ProductDetails.Volume.Value,
                                                           .Measure = ProductDetails.Volume.Measure}
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property TotalWeight() As UnitManagement.Mass
            Get
                ' Same pattern as TotalVolume: fall back to the base weight when the product has
                ' no mass, otherwise BaseQuantity times the per-unit mass, e.g. 10 units of 1.2
                ' give 12.
                If ProductDetails.Mass Is Nothing Then
                    Return MyBase.TotalWeight
                Else
                    Return New UnitManagement.Mass With {.Value = BaseQuantity * ProductDetails.Mass.Value,
                                                         .Measure = ProductDetails.Mass.Measure}
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gets the Average Unit Cost field for the current JSPurchaseCreditLine
        ''' </summary>
        Protected Shared ReadOnly _AverageUnitCostProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(JSPurchaseCreditLine), New Csla.PropertyInfo(Of Decimal)("AverageUnitCost"))

        ''' <summary>
        ''' Gets the Average Unit Cost field for the current JSPurchaseCreditLine
        ''' </summary>
        Public ReadOnly Property AverageUnitCost() As Decimal
            Get
                ' Only DoProcess loads this value, so it holds 0 until the line has been
                ' processed.
                Return ReadProperty(_AverageUnitCostProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Average Unit Charge field for the current JSPurchaseCreditLine
        ''' </summary>
        Protected Shared ReadOnly _AverageUnitChargeProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(JSPurchaseCreditLine), New Csla.PropertyInfo(Of Decimal)("AverageUnitCharge"))

        ''' <summary>
        ''' Gets the Average Unit Charge field for the current JSPurchaseCreditLine
        ''' </summary>
        Public ReadOnly Property AverageUnitCharge() As Decimal
            Get
                ' Also loaded only in DoProcess, either from Charge per credited unit or from the
                ' totals returned for the source order line.
                Return ReadProperty(_AverageUnitChargeProperty)
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription() As String
            Get
                ' The description comes from the product record, not from text stored on the line.
                Return ProductDetails.ExtendedDescription
            End Get
        End Property

        Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
            Get
                ' Negative lines are allowed only for plain products; an assembly, a
                ' serial-tracked product or a lot-tracked product each forbid them.
                Return Not ProductDetails.IsAssembly AndAlso _
                       Not ProductDetails.IsSerialTracked AndAlso _
                       Not ProductDetails.IsLotTracked
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' The base processing runs first, then the averages are computed, then
        ''' UpdateDatabaseAfterProcess saves the historical quantity, and related orders are updated
        ''' last; the database write relies on the values loaded just before it.
        ''' </summary>
        Public Overrides Sub DoProcess()
            'Call base DoProcess to do standard actions
            MyBase.DoProcess()

            'Update database for stock processing
            If QuantityCredit = 0 OrElse SourceOrderId = 0 Then
                ' Used when nothing is credited or there is no source order: the historical
                ' quantity is taken straight from this line's QuantityReturn.
                LoadProperty(_HistoricalQuantityReturnedProperty, QuantityReturn)
                LoadProperty(_AverageUnitCostProperty, BaseUnitCostExclusive)
                ' Charge per credited unit, rounded to 4 places with midpoint away from zero, e.g.
                ' Charge 10 and QuantityCredit 3 give 3.3333; SafeDivide is used because this
                ' branch also covers QuantityCredit = 0.
                LoadProperty(_AverageUnitChargeProperty, Decimal.Round(Charge.SafeDivide(QuantityCredit), 4, MidpointRounding.AwayFromZero))
            ElseIf QuantityCredit <> 0 Then
                'Get prev cost and update
                Dim prevCost As Decimal = 0
                ' The three variables start at zero and are handed to GetCost; the lines after it
                ' read them as the cost, quantity and charge totals for the source order line.
                Dim prevQuantity As Decimal = 0
                ' Nullable because the charge total is passed as a nullable value; it is read back
                ' with .Value below.
                Dim prevCharge As Decimal? = 0

                ' The query selects from a table-valued function that takes the source order line
                ' id as its parameter; the function name is placed into the SELECT text by
                ' String.Format.
                Core.Transaction.TransactionHelper.GetCost(String.Format("SELECT * FROM {0}(@SourceOrderLineId)", "[cr].[getPurchaseReturnCreditUnitCost]"),
                                                                       SourceOrderLineId, QuantityCredit, prevCost, prevQuantity, prevCharge)

                'Update UI properties 
                LoadProperty(_HistoricalQuantityReturnedProperty, prevQuantity)
                ' Average unit cost is total cost over total quantity, e.g. prevCost 120 and
                ' prevQuantity 4 give 30; SafeDivide handles a zero quantity.
                LoadProperty(_AverageUnitCostProperty, prevCost.SafeDivide(prevQuantity))
                ' Average charge is worked out the same way from the charge total, without the
                ' 4-place rounding used in the other branch.
                LoadProperty(_AverageUnitChargeProperty, prevCharge.Value.SafeDivide(prevQuantity))
            End If

            'Perform any database updates required
            UpdateDatabaseAfterProcess()

            'Update the related orders
            Core.Transaction.TransactionHelper.UpdateTransactionQuantities(Enumerations.TransactionType.PurchaseCredit, SourceOrderLineId, QuantityCredit,
                                                          0D, 0, Enumerations.TransactionType.Journal)
        End Sub

        ''' <summary>
        ''' Writes this line's historical returned quantity to the platform company database through
        ''' a stored procedure; both the connection manager and the command are disposed by their
        ''' Using blocks, even if execution throws.
        ''' </summary>
        Protected Sub UpdateDatabaseAfterProcess()
            Using managerPF = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = managerPF.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[updatePurchaseCreditLine]"

                    With cmd
                        'Procedure Parameters
                        .Parameters.AddWithValue("@PurchaseCreditLineId", Id)
                        ' Reads the value DoProcess loaded just before this call, so calling this
                        ' method before the averages are set would save a stale quantity.
                        .Parameters.AddWithValue("@QuantityReturned", HistoricalQuantityReturned)
                        ' Stock values are always sent as zero from this line type.
                        .Parameters.AddWithValue("@StockValue", 0D)
                        .Parameters.AddWithValue("@ForeignStockValue", 0D)
                        .Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")

                        'Procedure Execution
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub


        ''' <summary>
        ''' Edits inside the tracking child raise no change on this line by themselves, so a change
        ''' for Tracking is raised here; that runs the tracking rules and the back-reference step in
        ''' PropertyHasChanged.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            ' Only changes from a TransactionLineTracking child are forwarded; other child changes
            ' stop after the base handling.
            If TypeOf e.ChildObject Is Core.Transaction.Tracking.TransactionLineTracking Then
                PropertyHasChanged(_TrackingProperty.Name)
            End If
        End Sub

        Protected Overrides Sub PropertyHasChanged(propertyName As String)
            MyBase.PropertyHasChanged(propertyName)

            ' Each time Tracking changes, the new tracking object is pointed back at this line so
            ' it reads this line's ITrackingTransactionLine values.
            If propertyName.Equals(_TrackingProperty.Name) Then
                If Tracking IsNot Nothing Then
                    Tracking.TrackingTransactionLine = Me
                End If
            End If
        End Sub

        Protected Overrides Sub OnBeforeInsertUpdate(IsPosted As Boolean)
            MyBase.OnBeforeInsertUpdate(IsPosted)

            ' When the credit is being posted, the tracking child is marked dirty so it is saved
            ' with the line; BypassPropertyChecks keeps the property access free of authorisation
            ' checks.
            If IsPosted Then
                Using BypassPropertyChecks
                    If Tracking IsNot Nothing Then
                        Tracking.MarkAsDirty()
                    End If
                End Using
            End If

            'Delete any tracking
            DeleteOldTrackingDetails(TransactionType, CType(Me, Core.Transaction.ITrackingTransactionLine).TransactionLineId)
        End Sub

        ''' <summary>
        ''' Overrides write access per field: Location and Project are locked, and the job costing
        ''' and product fields are always writable whatever the base class decides.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_LocationProperty.Name) Then
                'Update read only status
                Return False


            ElseIf propertyName.Equals(_ProjectProperty.Name) Then
                'Update read only status
                Return False

            ElseIf propertyName.Equals(_CostCentreProperty.Name) OrElse
                   propertyName.Equals(_StageProperty.Name) OrElse
                   propertyName.Equals(_CostCategoryProperty.Name) OrElse
                   propertyName.Equals(_ChargeProperty.Name) Then
                'Update read only status
                Return True


            ElseIf propertyName.Equals(_Account2Property.Name) OrElse
                   propertyName.Equals(_UnitOfMeasureProperty.Name) Then
                'Update read only status
                Return True


            ElseIf propertyName.Equals(_TrackingProperty.Name) Then
                ' Tracking can be edited only when the product needs tracking for stock in;
                ' StockIn is always True on this line, so that is the case checked.
                Return ProductDetails.IsTrackingRequired(CType(Me, Core.Transaction.ITrackingTransactionLine).StockIn)

            Else
                ' Any field not named above keeps the base class rule.
                Return MyBase.CanWriteProperty(propertyName)

            End If
        End Function

#End Region

#Region "Validation Rules"

        ''' <summary>
        ''' Adds the business rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            'Call parent rules to ensure inherited rules are called
            MyBase.AddBusinessRules()

            'AccountRules
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf Validation.CommonRules.ValidJob, PurchaseCreditLine._AccountProperty, 0)

            'Product Required rules
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf Validation.CommonRules.ValidPurchaseProduct, PurchaseCreditLine._Account2Property, 0)

            'Product/Job combination rule
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf Validation.CommonRules.ValidJobProduct, PurchaseCreditLine._Account2Property, 1)

            ' Registered at priority 5 so the stop-order check on the back-order quantity runs
            ' after the lower-numbered rules for that property.
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf CheckStopPurchaseOrder, PurchaseCreditLine._QuantityBackOrderProperty,
                                                             5)

            'Cost Centre Required rule
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf CostCentreRequired, PurchaseCreditLine._CostCentreProperty, 0)

            'Stage Required rule
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf StageRequired, PurchaseCreditLine._StageProperty, 0)

            'Cost Category Required rule
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf CostCategoryRequired, PurchaseCreditLine._CostCategoryProperty, 0)

            'Cost Centre Valid rule
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf ValidateCostCentre, PurchaseCreditLine._CostCentreProperty, 1)

            'Stage Valid rule
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf ValidateStage, PurchaseCreditLine._StageProperty, 1)

            'Cost Category Valid rule
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf ValidateCostCategory, PurchaseCreditLine._CostCategoryProperty, 1)

            ' Priority 2 runs the job-related updates after the job validity rule at priority 0 on
            ' the same Account property.
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf UpdateJobStockRelatedProperties, PurchaseCreditLine._AccountProperty,
                                                             2)

            ' UpdateJobCharge is registered on every field that can change the charge (cost
            ' category, unit costs, costs, quantity, unit and the charge itself), so editing any
            ' one of them recalculates it.
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf UpdateJobCharge, PurchaseCreditLine._CostCategoryProperty,
                                                             2)
            'Charge rules
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf UpdateJobCharge, PurchaseCreditLine._UnitCostExclusiveProperty,
                                                             2)
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf UpdateJobCharge, PurchaseCreditLine._UnitCostInclusiveProperty,
                                                             2)
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf UpdateJobCharge, PurchaseCreditLine._CostExclusiveProperty,
                                                             2)
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf UpdateJobCharge, PurchaseCreditLine._CostInclusiveProperty,
                                                             2)
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf UpdateJobCharge, PurchaseCreditLine._QuantityCreditProperty,
                                                             2)
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf UpdateJobCharge, PurchaseCreditLine._UnitOfMeasureProperty,
                                                             2)
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf UpdateJobCharge, PurchaseCreditLine._ChargeProperty,
                                                             2)

            'Dependant Properties for Job are CostCentre and Stage
            ValidationRules.AddDependentProperty(PurchaseCreditLine._AccountProperty, PurchaseCreditLine._CostCentreProperty)
            ' Changing the job re-runs the rules on cost centre and stage, because both must match
            ' the chosen job.
            ValidationRules.AddDependentProperty(PurchaseCreditLine._AccountProperty, PurchaseCreditLine._StageProperty)

            ' Typed on IPurchaseTransactionLine and placed at priority -1, so the product-required
            ' check runs before the other Account2 rules at 0, 1 and 2.
            ValidationRules.AddRule(Of IPurchaseTransactionLine)(AddressOf Account2Required, PurchaseCreditLine._Account2Property,
                                                                 -1)

            ' Product-related values are refreshed at priority 1, after the product validity rule
            ' at 0 and before the product cost rule at 2.
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf UpdateProductRelatedProperties, PurchaseCreditLine._Account2Property,
                                                             1)

            ' Product costs are recalculated when the product, the credited quantity or the unit
            ' changes; on quantity it runs at priority 1 instead of 2.
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf UpdateProductCostProperties, PurchaseCreditLine._Account2Property,
                                                             2)
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf UpdateProductCostProperties, PurchaseCreditLine._QuantityCreditProperty,
                                                             1)
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf UpdateProductCostProperties, PurchaseCreditLine._UnitOfMeasureProperty,
                                                             2)


            ' No priority is given, so this unit check takes the default priority.
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf ValidateUOM, PurchaseCreditLine._UnitOfMeasureProperty)

            'Supplier Order Quantity and Back Order Quantity Validation
            ValidationRules.AddRule(Of JSPurchaseCreditLine)(AddressOf ValidateSupplierOrderQuantity, PurchaseCreditLine._QuantityBackOrderProperty,
                                                             1)

            'Dependant Properties for product are Return Quantity, Unit of Measure and Order Quantity
            ValidationRules.AddDependentProperty(PurchaseCreditLine._Account2Property, PurchaseCreditLine._QuantityReturnProperty)
            ' Changing the product re-runs the rules on return quantity, unit and order quantity,
            ' since all of them depend on the product.
            ValidationRules.AddDependentProperty(PurchaseCreditLine._Account2Property, PurchaseCreditLine._UnitOfMeasureProperty)
            ValidationRules.AddDependentProperty(PurchaseCreditLine._Account2Property, PurchaseCreditLine._QuantityOrderProperty)

            'Add tracking validation
            ValidationRules.AddTrackingRules(Of JSPurchaseCreditLine)(PurchaseCreditLine._Account2Property, PurchaseCreditLine._LocationProperty,
                                                                      PurchaseCreditLine._QuantityReturnProperty, _TrackingProperty)

            'Make sure tracking gets called before unload
            ValidationRules.AddDependentProperty(_TrackingProperty, PurchaseCreditLine._QuantityReturnProperty)

        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Protected so that callers go through GetObject or NewObject, which go through the CSLA
        ''' data portal.
        ''' </summary>
        Protected Sub New()
            'Prevent direct creation

        End Sub

        ''' <summary>
        ''' The data portal passes the reader, the JS line type and the currency details to the
        ''' matching Child_Fetch.
        ''' </summary>
        Protected Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal currencyDetails As Common.CurrencyDetailInfo) As JSPurchaseCreditLine
            Return Csla.DataPortal.FetchChild(Of JSPurchaseCreditLine)(edr, Enumerations.PurchaseLineType.JS, currencyDetails)
        End Function

        ''' <summary>
        ''' Routes to the parameterless Child_Create, which sets the line type and a default cost
        ''' category.
        ''' </summary>
        Protected Friend Shared Function NewObject() As JSPurchaseCreditLine
            Return Csla.DataPortal.CreateChild(Of JSPurchaseCreditLine)()
        End Function

        Protected Friend Shared Function NewObject(ByVal source As IPurchaseTransactionLine) As JSPurchaseCreditLine
            ' Routes to Child_Create(source), which copies the three quantities before the base
            ' class copies the rest.
            Return Csla.DataPortal.CreateChild(Of JSPurchaseCreditLine)(source)
        End Function

#Region "Data Portal"

        Private Overloads Sub Child_Create()
            ' The line type and default cost category are set before the base Child_Create runs.
            LoadProperty(_AccountTypeProperty, Enumerations.PurchaseLineType.JS)
            SetDefaultCostCategory()

            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(ByVal source As IPurchaseTransactionLine)
            LoadProperty(_AccountTypeProperty, Enumerations.PurchaseLineType.JS)

            ' Credit, return and back-order quantities are copied from the source line here;
            ' everything else is left to the base Child_Create.
            LoadProperty(_QuantityCreditProperty, source.QuantityCredit)
            LoadProperty(_QuantityReturnProperty, source.QuantityReturn)
            LoadProperty(_QuantityBackOrderProperty, source.QuantityBackOrder)

            ' The cost category is always defaulted and never copied from the source.
            SetDefaultCostCategory()
            MyBase.Child_Create(source)
        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal accountType As Enumerations.PurchaseLineType,
                                          ByVal currencyDetails As Common.CurrencyDetailInfo)

            ' Maps the job-specific columns onto the shared properties: JobId goes into Account
            ' and ProductId into Account2.
            With edr
                'Load properties from fetch string
                LoadProperty(_AccountProperty, .GetInteger("JobId"))
                LoadProperty(_Account2Property, .GetInteger("ProductId"))
                LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
                LoadProperty(_CostCategoryProperty, .GetInteger("CostCategoryId"))
                LoadProperty(_StageProperty, .GetInteger("StageId"))
                LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                LoadProperty(_PricingMethodProperty, .GetEnum(Of Enumerations.PricingMethod)("PricingMethodId"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
            End With

            ' The shared fetch logic runs after the job-specific columns have been loaded.
            OnFetch(edr, accountType, currencyDetails)
            ' Tracking is loaded last, because TransactionLineTracking.GetObject is handed this
            ' line itself after the rest of it has been filled.
            LoadProperty(_TrackingProperty, Core.Transaction.Tracking.TransactionLineTracking.GetObject(Me))
        End Sub

        Private Overloads Sub Child_Insert(ByVal parent As PurchaseCredit, ByVal IsPosted As Boolean)
            ' Insert and update both go through OnInsertUpdate with the same parent and posting
            ' flag.
            OnInsertUpdate(parent, IsPosted)

        End Sub

        Private Overloads Sub Child_Update(ByVal parent As PurchaseCredit, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)

        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As PurchaseCredit, ByVal IsPosted As Boolean)
            ' The posting flag is not passed on; only the parent goes to OnDeleteSelf.
            OnDeleteSelf(parent)

        End Sub

#End Region

#End Region

#Region "Helper Methods"

        ''' <summary>
        ''' Picks the default cost category: the first category whose base type is Materials and
        ''' which is active, taken in Code order.
        ''' </summary>
        Protected Sub SetDefaultCostCategory()
            'Get the cost category to be defaulted
            Dim cat = JobCosting.CostCategoryLookupInfoList.GetList.
                          OrderBy(Function(o) o.Code).
                          OrderBy(Function(o) o.Code).
                          FirstOrDefault(Function(o) o.BaseCategoryType = Enumerations.BaseCostCategory.Materials AndAlso o.Active)

            'Default the cost category
            If cat IsNot Nothing Then
                ' Stores the chosen category's id.
                LoadProperty(_CostCategoryProperty, cat.Id)
            Else
                ' With no active materials category the line is left with cost category 0.
                LoadProperty(_CostCategoryProperty, 0)
            End If
        End Sub

#End Region

#Region "ITrackingTransactionLine"

        ''' <summary>
        ''' This line has no destination location, so Nothing is reported.
        ''' </summary>
        Private ReadOnly Property ITrackingTransactionLine_DestinationLocationDetails() As Inventory.LocationDetailInfo Implements Core.Transaction.ITrackingTransactionLine.DestinationLocationDetails
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionParent() As Core.Transaction.ITransaction Implements Core.Transaction.ITrackingTransactionLine.TransactionParent
            Get
                ' The transaction reported to tracking is the root parent of this line.
                Return RootParent
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_StockIn() As Boolean Implements Core.Transaction.ITrackingTransactionLine.StockIn
            Get
                ' Always reports stock in; CanWriteProperty passes this value to
                ' IsTrackingRequired.
                Return True
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_SourceDocumentLineId() As Integer Implements Core.Transaction.ITrackingTransactionLine.SourceDocumentLineId
            Get
                ' No source document line is reported for tracking.
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_SourceDocumentType() As Enumerations.TransactionType Implements Core.Transaction.ITrackingTransactionLine.SourceDocumentType
            Get
                ' A missing source document type is reported as a journal.
                If String.IsNullOrEmpty(MyBase.SourceDocumentType) Then
                    Return Enumerations.TransactionType.Journal
                End If

                ' Otherwise the stored text is converted by ToFieldName and parsed by member name;
                ' Enum.Parse throws if no TransactionType member matches.
                Return CType([Enum].Parse(GetType(Enumerations.TransactionType), MyBase.SourceDocumentType.ToFieldName), Enumerations.TransactionType)
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_RuleState() As Validation.ValidationRuleState Implements Core.Transaction.ITrackingTransactionLine.RuleState
            Get
                ' Passes the base rule state on, which UpdateTrackingDetails also checks.
                Return MyBase.RuleState
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_CustomerId() As Integer Implements Core.Transaction.ITrackingTransactionLine.CustomerId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_SupplierId() As Integer Implements Core.Transaction.ITrackingTransactionLine.SupplierId
            Get
                ' The supplier id is 0 when no supplier details are available.
                If SupplierDetails IsNot Nothing Then
                    Return SupplierDetails.Id
                End If
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_JobId() As Integer Implements Core.Transaction.ITrackingTransactionLine.JobId
            Get
                ' The job id is the Account value, the same key JobDetails uses.
                Return Account
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_ServiceItemId() As Integer Implements Core.Transaction.ITrackingTransactionLine.ServiceItemId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_ServiceRequestId() As Integer Implements Core.Transaction.ITrackingTransactionLine.ServiceRequestId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionDate() As Date Implements Core.Transaction.ITrackingTransactionLine.TransactionDate
            Get
                Return TransactionDate
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TrackedUnitCost() As Decimal Implements Core.Transaction.ITrackingTransactionLine.TrackedUnitCost
            Get
                ' Cost per base unit, e.g. a unit cost of 24 per box with a factor of 12 gives 2.
                Return BaseUnitCostExclusive.SafeDivide(UnitOfMeasureFactor)
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionLineId() As Integer Implements Core.Transaction.ITrackingTransactionLine.TransactionLineId
            Get
                ' The line's own Id, which OnBeforeInsertUpdate also uses to delete old tracking
                ' details.
                Return Id
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_WriteTrackingOnProcess() As Boolean Implements Core.Transaction.ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                ' Reports False, so the tracking write is not asked for during processing.
                Return False
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionNumber() As String Implements Core.Transaction.ITrackingTransactionLine.TransactionNumber
            Get
                ' With no parent list there is no transaction number, so an empty string is
                ' returned.
                If Me.Parent Is Nothing Then Return String.Empty
                ' The parent must be an IPurchaseTransactionLineList; CType throws
                ' InvalidCastException for any other parent type.
                Return CType(Me.Parent, IPurchaseTransactionLineList).RootParent.TransactionNumber
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_UpdateTracking() As Boolean Implements Core.Transaction.ITrackingTransactionLine.UpdateTracking
            Get
                ' Whether tracking needs updating is decided by the product record.
                Return ProductDetails.DoesTrackingNeedUpdating
            End Get
        End Property


        ''' <summary>
        ''' The DefaultValue attribute is metadata only; the Boolean field already starts as False.
        ''' </summary>
        <ComponentModel.DefaultValue(False)>
        Private Property TrackingIsChanging() As Boolean Implements Core.Transaction.ITrackingTransactionLine.TrackingIsChanging
            Get
                Return _TrackingIsChanging
            End Get
            Set(ByVal value As Boolean)
                _TrackingIsChanging = value
            End Set
        End Property

        Private ReadOnly Property ITrackingTransactionLine_IncludedInStocktake() As Boolean Implements Core.Transaction.ITrackingTransactionLine.IncludedInStocktake
            Get
                Return False
            End Get
        End Property
        Private ReadOnly Property ITrackingTransactionLine_IncludedInStockTransfer() As Boolean Implements Core.Transaction.ITrackingTransactionLine.IncludedInStockTransfer
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_Quantity() As Decimal Implements Core.Transaction.ITrackingTransactionLine.Quantity
            Get
                ' Return quantity in base units, rounded to 4 places and made positive, e.g.
                ' QuantityReturn -3 with factor 12 gives 36.
                Return Math.Abs(Decimal.Round(QuantityReturn * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_ChildLineId() As Integer Implements Core.Transaction.ITrackingTransactionLine.ChildLineId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_LocationDetails() As Inventory.LocationDetailInfo Implements Core.Transaction.ITrackingTransactionLine.LocationDetails
            Get
                ' The location is always looked up with id -1, whatever Location the line holds;
                ' CanWriteProperty keeps Location read-only.
                Return DetailInfoCache.GetCache.GetObject(Of Inventory.LocationDetailInfo)(-1)
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the Transaction Tracking field for the current transaction line object.
        ''' </summary>
        Private Shared ReadOnly _TrackingProperty As Csla.PropertyInfo(Of Core.Transaction.Tracking.TransactionLineTracking) _
            = RegisterProperty(Of Core.Transaction.Tracking.TransactionLineTracking)(GetType(JSPurchaseCreditLine), New Csla.PropertyInfo(Of Core.Transaction.Tracking.TransactionLineTracking)("Tracking"))

        ''' <summary>
        ''' Gets or sets the Transaction Tracking field for the current transaction line object.
        ''' </summary>
        Public Property Tracking() As Core.Transaction.Tracking.TransactionLineTracking Implements Core.Transaction.ITrackingTransactionLine.Tracking
            Get
                ' GetProperty applies the same access checks as other properties, including the
                ' product tracking check in CanWriteProperty.
                Return GetProperty(_TrackingProperty)
            End Get
            Set(ByVal value As Core.Transaction.Tracking.TransactionLineTracking)
                ' SetProperty raises the property change, which points the new tracking object
                ' back at this line in PropertyHasChanged.
                SetProperty(_TrackingProperty, value)
            End Set
        End Property

        Public ReadOnly Property TransactionType() As Enumerations.TransactionType Implements Core.Transaction.ITrackingTransactionLine.TransactionType
            Get
                ' Constant type passed to DeleteOldTrackingDetails, so old tracking is looked up
                ' as purchase credit tracking.
                Return Enumerations.TransactionType.PurchaseCredit
            End Get
        End Property

        ''' <summary>
        ''' Rebuilds Tracking from the given line, but only while the rule state is OnFetch or
        ''' PropertyHasChanged; in any other state the current tracking stays as it is.
        ''' </summary>
        Public Sub UpdateTrackingDetails(target As Core.Transaction.ITrackingTransactionLine) Implements Core.Transaction.ITrackingTransactionLine.UpdateTrackingDetails

            'Only update tracking on load or update therafter
            If RuleState = Validation.ValidationRuleState.OnFetch OrElse
               RuleState = Validation.ValidationRuleState.PropertyHasChanged Then

                ' BypassPropertyChecks lets Tracking be replaced even when CanWriteProperty would
                ' refuse it for the product.
                Using BypassPropertyChecks
                    Tracking = Core.Transaction.Tracking.TransactionLineTracking.GetObject(target)
                End Using
            End If
        End Sub

#End Region

    End Class

End Namespace
