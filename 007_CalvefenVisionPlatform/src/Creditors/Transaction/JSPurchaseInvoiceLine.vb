Imports System.Data.SqlClient
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Transaction

    ''' <summary>
    '''   Represents a Job Stock Purchase Invoice Line: a stocked product (Account2) bought for a job (Account)
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class JSPurchaseInvoiceLine
        Inherits PurchaseInvoiceLine
        Implements IJobDetail, Inventory.Transaction.IProductDetail

#Region " Constants "

        ''' <summary>
        ''' In this class only DoProcess loads these two values, so a fetched line that has not been
        ''' processed reads them as zero.
        ''' </summary>
        Protected Shared ReadOnly _AverageUnitCostProperty As PropertyInfo(Of Decimal) =
            RegisterProperty(Of Decimal)(GetType(JSPurchaseInvoiceLine), New PropertyInfo(Of Decimal)("AverageUnitCost"))
        Protected Shared ReadOnly _AverageUnitChargeProperty As PropertyInfo(Of Decimal) =
            RegisterProperty(Of Decimal)(GetType(JSPurchaseInvoiceLine), New PropertyInfo(Of Decimal)("AverageUnitCharge"))

#End Region

#Region " IJobDetail Interface "

        Public ReadOnly Property JobDetails As JobDetailInfo Implements IJobDetail.JobDetails
            Get
                ' Looked up from the cache on every access, keyed by the current Account, so it
                ' follows any change of job.
                Return DetailInfoCache.GetCache().GetObject(Of JobDetailInfo)(Me.Account)
            End Get
        End Property

        Public ReadOnly Property CostCategoryDetails() As CostCategoryDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of CostCategoryDetailInfo)(Me.CostCategory)
            End Get
        End Property

        Public Overrides Property Project As Integer
            Get
                Return JobDetails.ProjectId
            End Get
            Set(value As Integer)
                ' The assigned value is ignored, and the project is always reloaded from the
                ' current job.
                Me.LoadProperty(_ProjectProperty, JobDetails.ProjectId)
            End Set
        End Property

#End Region

#Region " IProductDetail Interface "

        Public ReadOnly Property ProductDetails As Inventory.ProductDetailInfo Implements Inventory.Transaction.IProductDetail.ProductDetails
            Get
                ' The stocked product is held in Account2; Account holds the job.
                Return DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(Account2)
            End Get
        End Property

        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

#End Region

#Region " Properties "

        ''' <summary>
        '''   A value object representing the average unit cost on the item at 
        '''   this time
        ''' </summary>
        ''' <remarks>
        '''   This will get used in the event the details of the cost total are
        '''   required. It is especially useful when determining and accounting 
        '''   for the inventory consumption.
        ''' </remarks>
        Public ReadOnly Property AverageUnitCost() As Decimal
            Get
                Return Me.ReadProperty(_AverageUnitCostProperty)
            End Get
        End Property

        ''' <summary>
        '''   A value object representing the total charge for the item based
        '''   on the average charge at this time. This is the sales value 
        '''   required for work in process accounting.
        ''' </summary>
        Public ReadOnly Property AverageUnitCharge() As Decimal
            Get
                Return Me.ReadProperty(_AverageUnitChargeProperty)
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                Return Me.JobDetails.ExtendedDescription
            End Get
        End Property

        ''' <summary>
        ''' Job lines may carry negative quantities or values, for example to reverse a charge to a
        ''' job.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
            Get
                Return True
            End Get
        End Property

#End Region

#Region " Methods "

        Public Overrides Sub DoProcess()
            ' The base processing runs before any costing is worked out for this line.
            MyBase.DoProcess()
            ' A zero invoice quantity skips all costing. The stored delivered quantity, the
            ' averages and the source order line totals are then left exactly as they were.
            ' Negative quantities still pass through here.
            If (QuantityInvoice <> 0) Then

                ' If we reach here, then we have something to deliver, thus need
                ' to determine the cost, whatever it may be, that we need to be
                ' using to process. Only exception to this would be where the
                ' item is fully processed and is now being fully reversed. In 
                ' this instance, there would be nothing to deliver, since we are
                ' charging the whole of the open cost of the order.
                Dim averageCost As Decimal = 0
                Dim averageDelivered As Decimal = 0
                ' Nullable so that GetCost can hand back the charge through the same output slot.
                ' It starts at 0 so that .Value is readable if GetCost leaves it untouched.
                Dim averageCharge As Decimal? = 0

                ' we have something that requires processing and posting so 
                ' let's find out how much it is worth.
                Core.Transaction.TransactionHelper.GetCost(
                    String.Format(
                        "SELECT * FROM {0}(@SourceOrderLineId)",
                        "[cr].[getPurchaseDeliveryInvoiceUnitCost]"
                    ),
                    Me.SourceOrderLineId,
                    Me.QuantityInvoice,
                    averageCost,
                    averageDelivered,
                    averageCharge
                )

                ' now you can update the line values
                Me.LoadProperty(_HistoricalQuantityDeliveredProperty, averageDelivered)
                ' Average unit cost is the delivered cost over the delivered quantity, e.g. a cost
                ' of 120 across 4 delivered units gives 30. The divisor can be zero, so the
                ' division goes through SafeDivide rather than the "/" operator.
                Me.LoadProperty(_AverageUnitCostProperty, averageCost.SafeDivide(averageDelivered))
                ' The charge is averaged over the same delivered quantity as the cost. This relies
                ' on GetCost leaving averageCharge with a value, since .Value on an empty nullable
                ' throws.
                Me.LoadProperty(_AverageUnitChargeProperty, averageCharge.Value.SafeDivide(averageDelivered))

                ' need to shove the detail back into the database since it's 
                ' actually going to end up on the original invoice lines and such
                ' in the journal posting.
                Me.UpdateDatabaseAfterProcess()

                ' need to update the transaction totals of the original line
                Core.Transaction.TransactionHelper.UpdateTransactionQuantities(
                    TransactionType.PurchaseInvoice,
                    Me.SourceOrderLineId,
                    Me.QuantityInvoice,
                    Me.BaseUnitCostExclusiveWithDiscount,
                    Me.BaseCurrencyDetails.Decimals,
                    TransactionType.Journal
                )
            End If
        End Sub

        ''' <summary>
        ''' Opens its own platform connection and writes the delivered quantity for this line by Id.
        ''' Stock values are always written as zero for job lines. It must run after DoProcess has
        ''' loaded HistoricalQuantityDelivered, or the previous figure is written back.
        ''' </summary>
        Protected Sub UpdateDatabaseAfterProcess()
            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[updatePurchaseInvoiceLine]"

                    With cmd.Parameters
                        .AddWithValue("@PurchaseInvoiceLineId", Me.Id)
                        .AddWithValue("@QuantityDelivered", Me.HistoricalQuantityDelivered)
                        .AddWithValue("@StockValue", 0D)
                        .AddWithValue("@ForeignStockValue", 0D)
                        .AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                    End With

                    cmd.ExecuteNonQuery()

                End Using
            End Using
        End Sub

        Public Overrides Function CanWriteProperty( _
            propertyName As String) As Boolean

            ' These checks are order dependent. Location and Project are never writable on a job
            ' line because Project always comes from the job.
            If propertyName.Equals(_LocationProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_ProjectProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_CostCategoryProperty.Name) Then
                Return True
            ElseIf propertyName.Equals(_CostCentreProperty.Name) AndAlso (Me.JobDetails.CostCentres.Any OrElse Me.CostCentre > 0) Then
                Return True
            ElseIf propertyName.Equals(_StageProperty.Name) AndAlso (Me.JobDetails.Stages.Any OrElse Me.Stage > 0) Then
                Return True
            ElseIf propertyName.Equals(_ChargeProperty.Name) Then
                Return True
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If

        End Function

#End Region

#Region " Business Logic "

        ''' <summary>
        ''' Rules run in ascending priority order. Presence checks run first, then priority 1 field
        ''' validation, then priority 2 updates that depend on valid fields.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            With ValidationRules

                ' tier one validation rules
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf CommonRules.ValidJob,
                    _AccountProperty
                )
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf StopOrdersValidated,
                    _AccountProperty
                )
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf CostCentreRequired,
                    _CostCentreProperty
                )
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf StageRequired,
                    _StageProperty
                )
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf CostCategoryRequired,
                    _CostCategoryProperty
                )

                ' tier two rules - specific fields and dependencies
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf ValidateCostCentre,
                    _CostCentreProperty,
                    1
                )
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf ValidateStage,
                    _StageProperty,
                    1
                )
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf ValidateCostCategory,
                    _CostCategoryProperty,
                    1
                )


                ' tier three rules - main business requirements
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf CommonRules.ValidPurchaseProduct,
                    _Account2Property
                )
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf CommonRules.ValidJobProduct,
                    _Account2Property,
                    1
                )
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf UpdateJobStockRelatedProperties,
                    _AccountProperty,
                    2
                )
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf UpdateJobStockRelatedProperties,
                    _Account2Property,
                    2
                )
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf UpdateJobCharge,
                    _UnitOfMeasureProperty,
                    2
                )

                ' all the properties that would impact the job charge
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf UpdateJobCharge,
                    _CostCategoryProperty,
                    2
                )
                ' UpdateJobCharge is attached to every property that feeds the job charge,
                ' including Charge itself, so any edit recalculates it.
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf UpdateJobCharge,
                    _UnitCostExclusiveProperty,
                    2
                )
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf UpdateJobCharge,
                    _UnitCostInclusiveProperty,
                    2
                )
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf UpdateJobCharge,
                    _CostExclusiveProperty,
                    2
                )
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf UpdateJobCharge,
                    _CostInclusiveProperty,
                    2
                )
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf UpdateJobCharge,
                    _QuantityInvoiceProperty,
                    2
                )
                .AddRule(
                    Of JSPurchaseInvoiceLine)(
                    AddressOf UpdateJobCharge,
                    _ChargeProperty,
                    2
                )

                ' declare some property dependencies
                .AddDependentProperty(_AccountProperty, _CostCentreProperty)
                .AddDependentProperty(_AccountProperty, _StageProperty)

            End With
        End Sub

#End Region

#Region " Constructors "

        ''' <remarks>
        '''   Retained for purposes where transaction pipeline within VisionAPI
        '''   cannot distinguish between an assignment to an account field and 
        '''   the actual account as it resides in the current instance.
        ''' </remarks>
        Protected Sub New()
            ' require use of factory methods
            MyBase.New()
        End Sub

        ''' <summary>
        '''   Retrieves an instance of this class from the serialization context
        '''   provided.
        ''' </summary>
        ''' <returns>
        '''   A fully hydrated instance of PurchaseInvoiceLine
        ''' </returns>
        ''' <remarks>
        '''   Dynamically invoked by the base class to create the appropriate
        '''   line type in terms of customer account or job costing applicability
        '''   The currency is provided externally to allow the disassociated 
        '''   values to be summed correctly.
        ''' </remarks>
        Protected Friend Shared Function GetObject( _
            edr As Core.Data.ExtendedSafeDataReader, _
            currencyDetails As CurrencyDetailInfo) As JSPurchaseInvoiceLine

            ' PurchaseLineType.JS is passed through to OnFetch so that the base class loads this
            ' line as a job line.
            Return DataPortal.FetchChild(Of JSPurchaseInvoiceLine)(edr, PurchaseLineType.JS, currencyDetails)
        End Function

        ''' <summary>
        '''   Creates a new instance of this class
        ''' </summary>
        ''' <remarks>
        '''   Dynamically invoked by the base class
        ''' </remarks>
        Protected Friend Shared Function NewObject() As JSPurchaseInvoiceLine
            Return DataPortal.CreateChild(Of JSPurchaseInvoiceLine)()
        End Function

        Protected Friend Shared Function NewObject( _
            source As IPurchaseTransactionLine) As JSPurchaseInvoiceLine
            Return DataPortal.CreateChild(Of JSPurchaseInvoiceLine)(source)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Create()
            ' The account type must be JS before the default category is set and before the base
            ' create runs.
            MyBase.LoadProperty(_AccountTypeProperty, PurchaseLineType.JS)
            Me.SetDefaultCostCategory()
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create( _
            source As IPurchaseTransactionLine)

            ' all the items that need copying in order and the rest to be
            ' brought in via the base class
            MyBase.LoadProperty(_AccountTypeProperty, PurchaseLineType.JS)
            ' The quantities are copied before the base create, so that the base sees them when it
            ' copies the rest from the source.
            MyBase.LoadProperty(_QuantityInvoiceProperty, source.QuantityInvoice)
            MyBase.LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            MyBase.LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
            MyBase.LoadProperty(_Account2Property, source.Account2)
            MyBase.LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)

            ' set any defaults back
            Me.SetDefaultCostCategory()

            ' prepare the base class for action by itself
            MyBase.Child_Create(source)
        End Sub

        Private Sub Child_Fetch(
            edr As Core.Data.ExtendedSafeDataReader,
            accountType As PurchaseLineType,
            currencyDetails As CurrencyDetailInfo
            )

            ' fetch the items being asked to fetch
            With edr

                ' data fields for object
                MyBase.LoadProperty(_AccountProperty, .GetInteger("JobId"))
                ' Loaded without notification here. Notifications begin in OnFetch.
                MyBase.LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
                MyBase.LoadProperty(_CostCategoryProperty, .GetInteger("CostCategoryId"))
                MyBase.LoadProperty(_StageProperty, .GetInteger("StageId"))
                MyBase.LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                MyBase.LoadProperty(_Account2Property, .GetInteger("ProductId"))
                MyBase.LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                MyBase.LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))

            End With


            ' base class will have to be fired after all current class props
            ' are set since the notification will commence at the base class
            MyBase.OnFetch(edr, accountType, currencyDetails)
        End Sub

        Private Sub Child_Insert( _
            parent As PurchaseInvoice,
            IsPosted As Boolean
            )
            ' Insert and update share one persistence path in the base class.
            MyBase.OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_Update(
            parent As PurchaseInvoice,
            IsPosted As Boolean
            )
            MyBase.OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_DeleteSelf(
            parent As PurchaseInvoice,
            IsPosted As Boolean
            )
            MyBase.OnDeleteSelf(parent)
        End Sub

        Private Sub SetDefaultCostCategory()
            Dim costCategories = CostCategoryLookupInfoList.GetList()
            ' Picks the active Purchases category with the lowest Code. For example, with "B10"
            ' and "A20" both eligible, "A20" is chosen. If none qualifies, the category is loaded
            ' as 0.
            Dim defaultCategory = costCategories.OrderBy(Function(o) o.Code).FirstOrDefault(Function(o) o.BaseCategoryType = BaseCostCategory.Purchases AndAlso o.Active)
            Me.LoadProperty(_CostCategoryProperty, If(defaultCategory Is Nothing, 0, defaultCategory.Id))
        End Sub

#End Region

    End Class

End Namespace
