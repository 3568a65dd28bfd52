' Provides the job-costed stock line of a purchase delivery: a line that carries a product
' together with a job, cost centre, stage and cost category, and that feeds stock tracking.
' Product, job, unit and cost category details are looked up in DetailInfoCache by the line's
' stored ids on every read, so the derived values always follow the current ids. CSLA rules added
' in AddBusinessRules recalculate charges and product-related fields as properties change. During
' processing the line reads a supplier cost for its source order line, writes invoice quantities
' through a stored procedure and then updates the order quantities. The private
' ITrackingTransactionLine members describe the line to the tracking child, which is loaded on
' fetch and marked dirty before a posted save.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Interfaces
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.JobCosting
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Extensions
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Inventory

Namespace Creditors.Transaction

    ''' <summary>
    ''' CSLA child line that adds job costing, product and stock-tracking behaviour to
    ''' PurchaseDeliveryLine, exposed through the three interfaces it implements.
    ''' </summary>
    <Serializable()> Public NotInheritable Class JSPurchaseDeliveryLine

        Inherits PurchaseDeliveryLine

        Implements JobCosting.Transaction.IJobDetail, Inventory.Transaction.IProductDetail, ITrackingTransactionLine

        ''' <summary>
        ''' Registering the tracking child with CSLA lets GetProperty, SetProperty, the rules and
        ''' the child-changed events all work with it by the name "Tracking".
        ''' </summary>
        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(GetType(JSPurchaseDeliveryLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))

#Region " Properties "

        ''' <summary>
        ''' Backing store for the interface's TrackingIsChanging flag; it is kept only on this
        ''' object and is not loaded from or written to the data reader.
        ''' </summary>
        Private _TrackingIsChanging As Boolean

#End Region

#Region " Program Management "

        Public ReadOnly Property JobDetails As Platform.JobCosting.JobDetailInfo Implements JobCosting.Transaction.IJobDetail.JobDetails
            Get
                ' Job details are resolved from the cache by Account, which holds the job id
                ' loaded from the JobId column.
                Return DetailInfoCache.GetCache.GetObject(Of Platform.JobCosting.JobDetailInfo)(Account)
            End Get
        End Property

        Public ReadOnly Property CostCategoryDetails As Platform.JobCosting.CostCategoryDetailInfo
            Get
                ' Resolved from the cache by the current cost category id, so a change of
                ' CostCategory is reflected on the next read.
                Return DetailInfoCache.GetCache.GetObject(Of Platform.JobCosting.CostCategoryDetailInfo)(Me.CostCategory)
            End Get
        End Property

#End Region

#Region " Stock Management "

        Public ReadOnly Property ProductDetails As Platform.Inventory.ProductDetailInfo Implements Inventory.Transaction.IProductDetail.ProductDetails
            Get
                ' Product details are keyed by Account2, the ProductId column; most stock members
                ' below depend on this lookup.
                Return DetailInfoCache.GetCache.GetObject(Of Platform.Inventory.ProductDetailInfo)(Account2)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails As Platform.Inventory.UnitOfMeasureDetailInfo
            Get
                ' Unit details are keyed by the UnitOfMeasure id held on the line.
                Return DetailInfoCache.GetCache.GetObject(Of Platform.Inventory.UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                ' The factor comes from the product's own list of units, so the same unit id can
                ' yield a different factor for a different product.
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        Public Overrides ReadOnly Property TotalVolume() As Core.UnitManagement.Volume
            Get
                ' When the product has no volume the base calculation is used instead of the
                ' product-based one.
                If ProductDetails.Volume Is Nothing Then
                    Return MyBase.TotalVolume
                Else
                    ' Volume is the base quantity times the product's unit volume, kept in the
                    ' product's measure; for example 10 base units of a product at 0.5 give a
                    ' total of 5 in that measure.
                    Return New UnitManagement.Volume With {.Value = Me.BaseQuantity * ProductDetails.Volume.Value,
                                                           .Measure = ProductDetails.Volume.Measure}
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property TotalWeight() As Core.UnitManagement.Mass
            Get
                ' As with volume, a product without mass falls back to the base weight.
                If ProductDetails.Mass Is Nothing Then
                    Return MyBase.TotalWeight
                Else
                    ' Weight is the base quantity times the product's unit mass; 4 base units at
                    ' 2.5 give 10 in the product's measure.
                    Return New UnitManagement.Mass With {.Value = Me.BaseQuantity * ProductDetails.Mass.Value,
                                                         .Measure = ProductDetails.Mass.Measure}
                End If
            End Get
        End Property

        ''' <summary>
        ''' The extended description is taken from the product rather than stored on the line.
        ''' </summary>
        Public Overrides ReadOnly Property ExtendedDescription() As String
            Get
                Return ProductDetails.ExtendedDescription
            End Get
        End Property

#End Region

#Region " Project Management "

        ''' <summary>
        ''' Gets the project for the detail object
        ''' </summary>
        Public Overrides Property Project() As Integer
            Get
                ' The project is always read from the job, not from the line's stored value.
                Return JobDetails.ProjectId
            End Get
            Set(value As Integer)
                ' The setter ignores the value passed in and stores the job's project, so the
                ' stored project stays aligned with the job; CanWriteProperty also blocks user
                ' writes to it.
                LoadProperty(_ProjectProperty, JobDetails.ProjectId)
            End Set
        End Property

#End Region

#Region "Line editing"

        ''' <summary>
        ''' Negative lines are allowed only for plain products; an assembly, serial-tracked or
        ''' lot-tracked product makes this False.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
            Get
                Return Not (ProductDetails.IsAssembly OrElse ProductDetails.IsSerialTracked OrElse ProductDetails.IsLotTracked)
            End Get
        End Property

#End Region

#Region " Tracking "

        ''' <summary>
        ''' Respond to changes in child objects
        ''' </summary>
        ''' <param name="e">The event object</param>
        ''' <remarks>Override this to be notified when a child object is changed</remarks>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)

            ' Base handling runs first so the parent's own child-change processing is complete
            ' before the tracking check.
            MyBase.OnChildChanged(e)
            ' Edits inside the tracking child are raised as a change of the Tracking property,
            ' which re-runs its rules and the dependent QuantityDeliver rules.
            If TypeOf e.ChildObject Is TransactionLineTracking Then
                PropertyHasChanged(_TrackingProperty.Name)
            End If

        End Sub

        ''' <summary>
        ''' Allows inheritors to respond to changes of a property.
        ''' </summary>
        ''' <param name="propertyName">Property hasing changed</param>
        Protected Overrides Sub PropertyHasChanged(propertyName As String)

            ' Base processing runs first, so rules and notifications for the property are handled
            ' before the back-reference is set.
            MyBase.PropertyHasChanged(propertyName)
            ' After the tracking object is replaced or changed it is pointed back at this line, so
            ' tracking always reads its data from the current owner.
            If propertyName.Equals(_TrackingProperty.Name) AndAlso Tracking IsNot Nothing Then
                Tracking.TrackingTransactionLine = Me
            End If

        End Sub

#End Region

#Region "Process options"

        ''' <summary>
        ''' Runs the base processing, then, for any nonzero delivered quantity, records invoice-side
        ''' quantities and updates the source order; a zero quantity leaves the database untouched
        ''' here.
        ''' </summary>
        Public Overrides Sub DoProcess()

            MyBase.DoProcess()

            If QuantityDeliver <> 0 Then

                ' These are passed to GetCost to be filled; only supplierCost is used afterwards.
                Dim supplierCost As Decimal = 0
                Dim unitCost As Decimal = 0
                Dim foreignUnitCost As Decimal? = Nothing

                ' The unit cost is read from a table-valued SQL function for the source order line
                ' and the delivered quantity.
                TransactionHelper.GetCost(String.Format("SELECT * FROM {0}(@SourceOrderLineId)", "[cr].[getPurchaseInvoiceUnitCost]"), SourceOrderLineId, QuantityDeliver, unitCost, supplierCost, foreignUnitCost)
                ' The supplier cost is stored in HistoricalQuantityInvoiced, which must happen
                ' before UpdateDatabaseAfterProcess because that method sends this property as
                ' @QuantityInvoiced.
                LoadProperty(_HistoricalQuantityInvoicedProperty, supplierCost)

                ' The line row is updated before the order quantities so both are written in this
                ' order during processing.
                UpdateDatabaseAfterProcess()
                ' The source order line is adjusted by the delivered quantity, with journal given
                ' as the final transaction type argument.
                TransactionHelper.UpdateTransactionQuantities(TransactionType.PurchaseDelivery, SourceOrderLineId, QuantityDeliver, 0, 0, TransactionType.Journal)

            End If

        End Sub

        ''' <summary>
        ''' Prepares tracking before the line is inserted or updated.
        ''' </summary>
        Protected Overrides Sub OnBeforeInsertUpdate(IsPosted As Boolean)

            MyBase.OnBeforeInsertUpdate(IsPosted)

            ' For a posted save the tracking child is marked dirty so that it is saved along with
            ' the line, even when it has not itself been edited.
            If IsPosted Then
                ' BypassPropertyChecks suspends CSLA authorization and rule checks while the
                ' tracking object is read.
                Using BypassPropertyChecks
                    If Tracking IsNot Nothing Then
                        Tracking.MarkAsDirty()
                    End If
                End Using
            End If

            ' Previously saved tracking detail for this line is removed by transaction type and
            ' line id, on every save whether posted or not.
            DeleteOldTrackingDetails(TransactionType, DirectCast(Me, ITrackingTransactionLine).TransactionLineId)

        End Sub

        ''' <summary>
        ''' Writes the line's invoice quantities through a stored procedure on the platform company
        ''' connection.
        ''' </summary>
        Private Sub UpdateDatabaseAfterProcess()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[updatePurchaseDeliveryLine]"

                    With cmd.Parameters
                        ' The row is identified by the line's Id, so the line must already have
                        ' been saved.
                        .AddWithValue("@PurchaseDeliveryLineId", Id)
                        .AddWithValue("@QuantityInvoiced", HistoricalQuantityInvoiced)
                        ' The delivered quantity is passed as the invoice adjustment.
                        .AddWithValue("@QuantityInvoiceAdjustment", QuantityDeliver)
                        ' Both stock values are sent as zero.
                        .AddWithValue("@StockValue", 0D)
                        .AddWithValue("@ForeignStockValue", 0D)

                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    End With

                    ' The Using blocks dispose the command and the connection manager once the
                    ' call returns.
                    cmd.ExecuteNonQuery()
                End Using
            End Using

        End Sub

#End Region

#Region " Costing "

        ''' <summary>
        ''' Stores the rounded landed cost, then sets a landed charge only when the job charge no
        ''' longer matches the stored charge.
        ''' </summary>
        Friend Overloads Sub SetLandedCost(value As Decimal)

            ' The landed charge is cleared first, so it stays zero when no adjustment is needed.
            LoadProperty(_LandedChargeProperty, 0)
            ' Rounded to 4 places away from zero, so 1.23455 becomes 1.2346.
            LoadProperty(_LandedCostProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))

            ''Calculate landed charge adjustment
            If JobDetailInfo.CalculateChargeAmount(Me.CostCategoryDetails, Me.JobDetails, Nothing, Me.RootParent.BaseCurrencyDetails, Me.RootParent.TransactionDate, Me.BaseQuantity, Math.Round(DecimalExtensions.SafeDivide(Me.Charge, Me.Quantity), 4, MidpointRounding.AwayFromZero), Me.BaseCostExclusive, Me.ProductDetails, Me.BaseQuantity) - Me.Charge <> 0 Then
                ' The charge is recalculated with the landed cost added to the cost, and only the
                ' difference from the existing Charge is kept; for example, a recalculated 120
                ' against a stored charge of 100 gives a landed charge of 20.
                LoadProperty(_LandedChargeProperty, JobDetailInfo.CalculateChargeAmount(Me.CostCategoryDetails, Me.JobDetails, Nothing, Me.RootParent.BaseCurrencyDetails, Me.RootParent.TransactionDate, Me.BaseQuantity, Math.Round(DecimalExtensions.SafeDivide(Me.CostExclusive + Me.LandedCost, Me.Quantity), 4, MidpointRounding.AwayFromZero), Me.BaseCostExclusive + Me.LandedCost, Me.ProductDetails, Me.BaseQuantity) - Me.Charge)
            End If

        End Sub

        ''' <summary>
        ''' Import cost is a landed cost that is accepted only for diminishing stock on a line with
        ''' a non-negative ordered quantity.
        ''' </summary>
        Friend Overloads Sub SetImportCost(value As Decimal)

            If Not ProductDetails.IsDiminishingStock Then
                ' Non-diminishing products are refused before any cost is stored.
                Throw New InvalidOperationException(String.Format("Product code '{0}' is non diminishing and import cost cannot be set", ProductDetails.Code))
            ElseIf QuantityOrder < 0 Then
                ' A negative ordered quantity is refused; zero is allowed.
                Throw New InvalidOperationException(String.Format("Line {0} has a negative quantity and import cost cannot be set", LineNo))
            End If

            ' Once the checks pass, the import cost is handled exactly like a landed cost.
            Me.SetLandedCost(value)

        End Sub


#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Can write property
        ''' </summary>
        ''' <param name="propertyName">Property name</param>
        ''' <returns>True if property can be written</returns>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' Location is never writable on this line type.
            If propertyName.Equals(_LocationProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_ProjectProperty.Name) Then
                ' Project is read-only because it is always taken from the job.
                Return False
            ElseIf propertyName.Equals(_CostCentreProperty.Name) Or
                    propertyName.Equals(_StageProperty.Name) Or
                    propertyName.Equals(_CostCategoryProperty.Name) Or
                    propertyName.Equals(_ChargeProperty.Name) Then
                ' Job costing fields are always writable here, whatever the base class would
                ' decide.
                Return True
            ElseIf propertyName.Equals(_Account2Property.Name) OrElse
                        propertyName.Equals(_UnitOfMeasureProperty.Name) Then
                ' Product and unit are always writable here, whatever the base class would decide.
                Return True
            ElseIf propertyName.Equals(_TrackingProperty.Name) Then
                ' Tracking is writable only when the product requires tracking for this direction;
                ' StockIn is always False for this line.
                Return ProductDetails.IsTrackingRequired(DirectCast(Me, ITrackingTransactionLine).StockIn)
            Else
                ' All other properties fall back to the base rules.
                Return MyBase.CanWriteProperty(propertyName)
            End If

        End Function

        ''' <summary>
        ''' Add rules to validation object
        ''' </summary>
        Protected Overloads Overrides Sub AddBusinessRules()

            ' Base rules are added first; the numbers passed below are CSLA rule priorities, and
            ' lower priorities run before higher ones for the same property.
            MyBase.AddBusinessRules()

            'Account
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf CommonRules.ValidJob, PurchaseLine(Of PurchaseDeliveryLine)._AccountProperty, 0)

            'Account2
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf CommonRules.ValidPurchaseProduct, PurchaseLine(Of PurchaseDeliveryLine)._Account2Property, 0)
            ' The job product check runs after the plain purchase product check on Account2.
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf CommonRules.ValidJobProduct, PurchaseLine(Of PurchaseDeliveryLine)._Account2Property, 1)

            'QuantityOrder
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf CheckStopPurchaseOrder, PurchaseLine(Of PurchaseDeliveryLine)._QuantityOrderProperty, 5)

            'CostCentre
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf CostCentreRequired, PurchaseLine(Of PurchaseDeliveryLine)._CostCentreProperty, 0)

            'Stage
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf StageRequired, PurchaseLine(Of PurchaseDeliveryLine)._StageProperty, 0)

            'CostCategory
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf CostCategoryRequired, PurchaseLine(Of PurchaseDeliveryLine)._CostCategoryProperty, 0)

            'CostCentre
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf ValidateCostCentre, PurchaseLine(Of PurchaseDeliveryLine)._CostCentreProperty, 1)

            'Stage
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf ValidateStage, PurchaseLine(Of PurchaseDeliveryLine)._StageProperty, 1)

            'CostCategory
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf ValidateCostCategory, PurchaseLine(Of PurchaseDeliveryLine)._CostCategoryProperty, 1)

            'Account
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf UpdateJobStockRelatedProperties, PurchaseLine(Of PurchaseDeliveryLine)._AccountProperty, 2)

            'Charge properties
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf UpdateJobCharge, PurchaseLine(Of PurchaseDeliveryLine)._CostCategoryProperty, 2)
            ' UpdateJobCharge is attached to every cost, quantity, unit, category and charge
            ' property, so a change to any of them recalculates the job charge.
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf UpdateJobCharge, PurchaseLine(Of PurchaseDeliveryLine)._UnitCostExclusiveProperty, 2)
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf UpdateJobCharge, PurchaseLine(Of PurchaseDeliveryLine)._UnitCostInclusiveProperty, 2)
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf UpdateJobCharge, PurchaseLine(Of PurchaseDeliveryLine)._CostExclusiveProperty, 2)
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf UpdateJobCharge, PurchaseLine(Of PurchaseDeliveryLine)._CostInclusiveProperty, 2)
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf UpdateJobCharge, PurchaseLine(Of PurchaseDeliveryLine)._QuantityDeliverProperty, 2)
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf UpdateJobCharge, PurchaseLine(Of PurchaseDeliveryLine)._UnitOfMeasureProperty, 2)
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf UpdateJobCharge, PurchaseLine(Of PurchaseDeliveryLine)._ChargeProperty, 2)

            ' A change of job re-runs the cost centre and stage rules, because their validity
            ' depends on the job.
            ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseDeliveryLine)._AccountProperty, PurchaseLine(Of PurchaseDeliveryLine)._CostCentreProperty)
            ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseDeliveryLine)._AccountProperty, PurchaseLine(Of PurchaseDeliveryLine)._StageProperty)

            'Account2
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf Account2Required, PurchaseLine(Of PurchaseDeliveryLine)._Account2Property, -1)
            ' Account2Required runs at priority -1, ahead of these product update rules, so they
            ' run after the product has been checked as required.
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf UpdateProductRelatedProperties, PurchaseLine(Of PurchaseDeliveryLine)._Account2Property, 1)
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseDeliveryLine)._Account2Property, 2)
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseDeliveryLine)._QuantityOrderProperty, 1)
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseDeliveryLine)._UnitOfMeasureProperty, 2)
            ' No priority is given here, so the default priority is used for the unit check.
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf ValidateUOM, PurchaseLine(Of PurchaseDeliveryLine)._UnitOfMeasureProperty)

            'QuantityOrder
            ValidationRules.AddRule(Of JSPurchaseDeliveryLine)(AddressOf ValidateSupplierOrderQuantity, PurchaseLine(Of PurchaseDeliveryLine)._QuantityOrderProperty, 1)

            'DependentProperties
            ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseDeliveryLine)._Account2Property, PurchaseLine(Of PurchaseDeliveryLine)._QuantityDeliverProperty)
            ' A change of product re-runs the rules for delivered quantity, unit and ordered
            ' quantity.
            ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseDeliveryLine)._Account2Property, PurchaseLine(Of PurchaseDeliveryLine)._UnitOfMeasureProperty)
            ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseDeliveryLine)._Account2Property, PurchaseLine(Of PurchaseDeliveryLine)._QuantityOrderProperty)

            ' Tracking rules link product, location, delivered quantity and the tracking child.
            ValidationRules.AddTrackingRules(Of JSPurchaseDeliveryLine)(PurchaseLine(Of PurchaseDeliveryLine)._Account2Property, PurchaseLine(Of PurchaseDeliveryLine)._LocationProperty, PurchaseLine(Of PurchaseDeliveryLine)._QuantityDeliverProperty, _TrackingProperty)

            ' A tracking change re-runs the delivered quantity rules, so tracked and delivered
            ' quantities are checked together.
            ValidationRules.AddDependentProperty(_TrackingProperty, PurchaseLine(Of PurchaseDeliveryLine)._QuantityDeliverProperty)

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Instances are created only through the factory methods and the CSLA data portal.
        ''' </summary>
        Protected Sub New()
            'Prevent direct creation
        End Sub

        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As JSPurchaseDeliveryLine
            ' The fetch passes the JS line type, which Child_Fetch hands on to OnFetch.
            Return DataPortal.FetchChild(Of JSPurchaseDeliveryLine)(edr, PurchaseLineType.JS, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As JSPurchaseDeliveryLine
            ' Creates an empty line through the data portal, which runs Child_Create.
            Return DataPortal.CreateChild(Of JSPurchaseDeliveryLine)()
        End Function

        Protected Friend Shared Function NewObject(source As IPurchaseTransactionLine) As JSPurchaseDeliveryLine
            ' Creates a line copied from another purchase line; the data portal routes this to
            ' Child_Create(source).
            Return DataPortal.CreateChild(Of JSPurchaseDeliveryLine)(source)
        End Function

#End Region

#Region " CSLA Life Cycle "

        ''' <summary>
        ''' The line type and default cost category are set before the base create runs.
        ''' </summary>
        Private Sub Child_Create()

            LoadProperty(_AccountTypeProperty, PurchaseLineType.JS)

            SetDefaultCostCategory()

            MyBase.Child_Create()

        End Sub

        Private Sub Child_Create(source As IPurchaseTransactionLine)

            LoadProperty(_AccountTypeProperty, PurchaseLineType.JS)
            ' Only the delivered and ordered quantities are copied here; the remaining copying is
            ' left to the base create.
            LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)

            ' The default cost category is applied to copied lines as well.
            SetDefaultCostCategory()

            MyBase.Child_Create(source)

        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, accountType As PurchaseLineType, currencyDetails As CurrencyDetailInfo)

            ' The job costing and product columns are loaded with LoadProperty, which skips rules
            ' and change tracking.
            With edr
                LoadProperty(_AccountProperty, .GetInteger("JobId"))
                LoadProperty(_Account2Property, .GetInteger("ProductId"))
                LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
                LoadProperty(_CostCategoryProperty, .GetInteger("CostCategoryId"))
                LoadProperty(_StageProperty, .GetInteger("StageId"))
                LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                LoadProperty(_PricingMethodProperty, .GetEnum(Of Platform.Core.Enumerations.PricingMethod)("PricingMethodId"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
            End With

            ' Shared fields are loaded by OnFetch after the job and product columns.
            OnFetch(edr, accountType, currencyDetails)

            ' Tracking is loaded last, so it sees this line with all its fetched values, including
            ' its Id.
            LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))

        End Sub

        Private Sub Child_Insert(parent As PurchaseDelivery, IsPosted As Boolean)

            ' Insert and update share OnInsertUpdate, which receives the posted flag.
            OnInsertUpdate(parent, IsPosted)

        End Sub

        Private Sub Child_Update(parent As PurchaseDelivery, IsPosted As Boolean)

            OnInsertUpdate(parent, IsPosted)

        End Sub

        Private Sub Child_DeleteSelf(parent As PurchaseDelivery, IsPosted As Boolean)

            ' The posted flag is not passed on to the delete.
            OnDeleteSelf(parent)

        End Sub

        ''' <summary>
        ''' Chooses the default cost category for new lines.
        ''' </summary>
        Private Sub SetDefaultCostCategory()

            ' Picks the active Materials category with the lowest code.
            Dim category = (From op In JobCosting.CostCategoryLookupInfoList.GetList
                            Order By op.Code
                            Where op.BaseCategoryType = BaseCostCategory.Materials AndAlso
                             op.Active).FirstOrDefault

            ' When there is no such category the cost category is set to 0.
            LoadProperty(_CostCategoryProperty, If(category Is Nothing, 0, category.Id))

        End Sub

#End Region

#Region " ITrackingTransactionLine Support "

        Private ReadOnly Property StockLocation As Inventory.LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                ' No destination location is given for this line.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property TransactionParent As ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                ' The tracking parent is the root transaction.
                Return RootParent
            End Get
        End Property

        Private ReadOnly Property StockIn As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                ' Always False, which also drives the tracking check in CanWriteProperty.
                Return False
            End Get
        End Property

        Private ReadOnly Property SourceDocumentLineId As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                ' No source document line id is given to tracking.
                Return 0
            End Get
        End Property

        Private ReadOnly Property TrackingSourceDocumentType As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                ' An empty source document type maps to Journal; otherwise ToFieldName's result is
                ' parsed into a TransactionType, and Enum.Parse throws when it matches no member
                ' name.
                Return If(String.IsNullOrEmpty(SourceDocumentType),
                    TransactionType.Journal, CType([Enum].Parse(GetType(TransactionType), SourceDocumentType.ToFieldName), TransactionType))
            End Get
        End Property

        Private ReadOnly Property RuleState As ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                ' Exposes the base rule state so UpdateTrackingDetails and tracking can see the
                ' current validation phase.
                Return MyBase.RuleState
            End Get
        End Property

        Private ReadOnly Property CustomerId As Integer Implements ITrackingTransactionLine.CustomerId
            Get
                ' No customer is linked to a supplier delivery.
                Return 0
            End Get
        End Property

        Private ReadOnly Property SupplierId As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                ' Falls back to 0 when there are no supplier details.
                Return If(SupplierDetails?.Id, 0)
            End Get
        End Property

        Private ReadOnly Property JobId As Integer Implements ITrackingTransactionLine.JobId
            Get
                ' The job id is the line's Account.
                Return Account
            End Get
        End Property

        Private ReadOnly Property ServiceItemId As Integer Implements ITrackingTransactionLine.ServiceItemId
            Get
                ' Service fields are not used on this line and report 0.
                Return 0
            End Get
        End Property

        Private ReadOnly Property ServiceRequestId As Integer Implements ITrackingTransactionLine.ServiceRequestId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property TransactionDate As DateTime Implements ITrackingTransactionLine.TransactionDate
            Get
                ' Exposes the base transaction date to tracking.
                Return MyBase.TransactionDate
            End Get
        End Property

        Private ReadOnly Property TrackedUnitCost As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                ' Unit cost is the tax-exclusive base total over the base delivered quantity; a
                ' base total of 115 with 15 tax over 4 units gives 25.
                Return DecimalExtensions.SafeDivide(BaseTotal - BaseTax, BaseQuantityDeliver)
            End Get
        End Property

        Private ReadOnly Property TransactionLineId As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                ' The tracking line id is the line's own Id, which is also used by
                ' DeleteOldTrackingDetails.
                Return Id
            End Get
        End Property

        Private ReadOnly Property WriteTrackingOnProcess As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                ' Tracking is always written when the line is processed.
                Return True
            End Get
        End Property

        Private ReadOnly Property TransactionNumber As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                ' Returns an empty number when the line is not in a parent list, and otherwise the
                ' root transaction's number.
                Return If(Parent Is Nothing, String.Empty, CType(Parent, IPurchaseTransactionLineList).RootParent.TransactionNumber)
            End Get
        End Property

        Private ReadOnly Property UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                ' The product decides whether tracking needs updating.
                Return ProductDetails.DoesTrackingNeedUpdating
            End Get
        End Property

        <DefaultValue(False)>
        Private Property TrackingIsChanging As Boolean Implements ITrackingTransactionLine.TrackingIsChanging
            Get
                Return _TrackingIsChanging
            End Get
            Set(value As Boolean)
                _TrackingIsChanging = value
            End Set
        End Property

        Private ReadOnly Property IncludedInStocktake As Boolean Implements ITrackingTransactionLine.IncludedInStocktake
            Get
                ' This line is never part of a stocktake or a stock transfer.
                Return False
            End Get
        End Property

        Private ReadOnly Property IncludedInStockTransfer As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property TrackingQuantity As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                ' Tracking always gets a positive quantity; a base quantity of -5 is reported as
                ' 5.
                Return Math.Abs(BaseQuantity)
            End Get
        End Property

        Private ReadOnly Property ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                ' This line has no child lines.
                Return 0
            End Get
        End Property

        Private ReadOnly Property LocationDetails As Inventory.LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Platform.Inventory.LocationDetailInfo)(-1)
            End Get
        End Property

        Public Property Tracking As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                ' Get and set go through CSLA, so setting raises PropertyHasChanged and links the
                ' tracking back to this line.
                Return GetProperty(_TrackingProperty)
            End Get
            Set(value As TransactionLineTracking)
                SetProperty(_TrackingProperty, value)
            End Set
        End Property

        Public ReadOnly Property TransactionType As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                ' This line always reports itself as a purchase delivery.
                Return Platform.Core.Enumerations.TransactionType.PurchaseDelivery
            End Get
        End Property

        ''' <summary>
        ''' Reloads tracking for the target line.
        ''' </summary>
        Public Sub UpdateTrackingDetails(target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
            ' The reload happens only while the line is being fetched or reacting to a property
            ' change, not during other rule states.
            If RuleState = ValidationRuleState.OnFetch OrElse RuleState = ValidationRuleState.PropertyHasChanged Then
                ' The checks are bypassed so the replacement does not trigger authorization or
                ' rule checks.
                Using BypassPropertyChecks
                    Tracking = TransactionLineTracking.GetObject(target)
                End Using
            End If
        End Sub

#End Region

    End Class

End Namespace
