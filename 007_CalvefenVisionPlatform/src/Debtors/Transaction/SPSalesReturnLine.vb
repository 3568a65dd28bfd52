' Models one credit-note line for a product that sits within a structured product. Account holds
' the structured product and Account2 holds the product, and the product, location,
' unit-of-measure and assembly details are read from the shared DetailInfoCache. AddBusinessRules
' chains edits to Account2, Location, UnitOfMeasure, Assembly and QuantityReturn into price, cost,
' stock, material and tracking rules, ordered by priority. The explicit ITrackingTransactionLine
' members give the tracking subsystem fixed inbound values, and the Tracking child points back to
' this line through PropertyHasChanged. Instances come only from the factory methods, which route
' through the CSLA child data portal to the Child_Create and Child_Fetch overloads.
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Common

Namespace Debtors.Transaction

    ''' <summary>
    ''' Represents the Structured Product Sales Return Line (Credit Note) object
    ''' </summary>
    ''' <remarks>The Sales Credit Note Structured Product Line implements the properties and methods
    ''' of the SalesLine SubClass as well as properties and methods pertaining to the processing
    ''' of a structured product credit note object.</remarks>

    <Serializable()> _
    Public NotInheritable Class SPSalesReturnLine
        Inherits SalesReturnLine
        Implements ITrackingTransactionLine, IStructuredProductDetail, IMFTransactionLine

        ''' <summary>
        ''' Explicit private implementation, so callers reach the material inventory lines only
        ''' through an IMFTransactionLine reference.
        ''' </summary>
        Private ReadOnly Property InventoryLines As IEnumerable(Of IICTransactionLine) Implements IMFTransactionLine.InventoryLines
            Get
                Return MaterialInventoryLines
            End Get
        End Property

#Region "Members"

        ' Is currently changing flag
        Private _TrackingIsChanging As Boolean

        ' Declare the Tracking Property
        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(GetType(SPSalesReturnLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))
        ''' <summary>
        ''' Retrieves the Transaction Line Tracking Details object
        ''' </summary>
        Public Property Tracking() As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                ' Managed CSLA field; the loaded value comes from Child_Fetch or from
                ' ITrackingTransactionLine_UpdateTrackingDetails.
                Return GetProperty(_TrackingProperty)
            End Get
            Set(value As TransactionLineTracking)
                ' Goes through CanWriteProperty, so outside BypassPropertyChecks a write is
                ' accepted only when the product requires tracking for stock in.
                SetProperty(_TrackingProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Has no setter; it is only loaded in CalculateHistoricalCostDifference and stays 0 until
        ''' that method sets it.
        ''' </summary>
        Private Shared ReadOnly _BaseCostDifferenceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(SPSalesReturnLine), New PropertyInfo(Of Decimal)("BaseCostDifference"))

#End Region

#Region " Properties and Methods "
        ''' <summary>
        ''' Gets the Structured Product Details object associated with the Structured Product
        ''' </summary>
        Public ReadOnly Property StructuredProductDetails() As StructuredProductDetailInfo Implements IStructuredProductDetail.StructuredProductDetails
            Get
                ' Looked up by Account (the structured product) on every read; nothing is cached
                ' on the line itself.
                Return DetailInfoCache.GetCache().GetObject(Of StructuredProductDetailInfo)(Account)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Product Detail object associated with the Structured Product Detail joint account
        ''' </summary>
        Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                ' Keyed by Account2 (the product). Many members below dereference this result
                ' without a null check, so they expect Account2 to resolve in the cache.
                Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Account2)
            End Get
        End Property

        ''' <summary>
        ''' Keyed by the line's Location and used by the tracking subsystem through
        ''' ITrackingTransactionLine.
        ''' </summary>
        Public ReadOnly Property LocationDetails() As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of LocationDetailInfo)(Location)
            End Get
        End Property

        ''' <summary>
        ''' Resolved from the line's UnitOfMeasure key in the same cache.
        ''' </summary>
        Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' CanWriteProperty reads CanManufacture and CanManufactureOnDelivery from this for the
        ''' "Materials" property.
        ''' </summary>
        Public ReadOnly Property AssemblyDetails() As AssemblyDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of AssemblyDetailInfo)(Assembly)
            End Get
        End Property

        ''' <summary>
        ''' The multiplier from the line's unit of measure to the product's base unit. Quantity, the
        ''' historical cost calculation and the stored-procedure costs all multiply by it.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Base-currency cost adjustment worked out by CalculateHistoricalCostDifference.
        ''' </summary>
        Public ReadOnly Property BaseCostDifference As Decimal
            Get
                Return GetProperty(_BaseCostDifferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Fixed as SalesReturn; OnBeforeInsertUpdate also uses it to find the old tracking rows to
        ''' delete.
        ''' </summary>
        Private ReadOnly Property TransactionType() As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                Return TransactionType.SalesReturn
            End Get
        End Property


        Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
            Get
                ' Return false for assemblies and serial or lot tracked products
                Return Not ProductDetails.IsAssembly AndAlso Not ProductDetails.IsSerialTracked AndAlso Not ProductDetails.IsLotTracked
            End Get
        End Property

        ''' <summary>
        ''' Multiplies the per-unit product volume by BaseQuantity. For example, 4 base units at 0.5
        ''' gives 2.0 in the product's own measure; with no product volume the base calculation is
        ''' used.
        ''' </summary>
        Public Overrides ReadOnly Property TotalVolume As UnitManagement.Volume
            Get
                If Me.ProductDetails.Volume Is Nothing Then
                    Return MyBase.TotalVolume
                Else
                    Return New UnitManagement.Volume() With {.Value = Me.BaseQuantity * Me.ProductDetails.Volume.Value, .Measure = Me.ProductDetails.Volume.Measure}
                End If
            End Get
        End Property

        ''' <summary>
        ''' Works the same way as TotalVolume, using the product mass: 4 base units at 1.25 gives
        ''' 5.0 in the product's measure.
        ''' </summary>
        Public Overrides ReadOnly Property TotalWeight As UnitManagement.Mass
            Get
                If Me.ProductDetails.Mass Is Nothing Then
                    Return MyBase.TotalWeight
                Else
                    Return New UnitManagement.Mass() With {.Value = Me.BaseQuantity * Me.ProductDetails.Mass.Value, .Measure = Me.ProductDetails.Mass.Measure}
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                ' Taken from the product (Account2) and not from the structured product.
                Return ProductDetails.ExtendedDescription
            End Get
        End Property


        ''' <summary>
        ''' Runs the base preparation first. When posting, it marks Tracking dirty so the tracking
        ''' rows are written even if nothing in them changed. It then deletes this line's earlier
        ''' tracking rows whether or not the line is posted.
        ''' </summary>
        Protected Overrides Sub OnBeforeInsertUpdate(IsPosted As Boolean)
            MyBase.OnBeforeInsertUpdate(IsPosted)

            If IsPosted Then
                ' Bypass keeps the reads of Tracking here from triggering property checks while
                ' the line is being saved.
                Using BypassPropertyChecks
                    If Tracking IsNot Nothing Then
                        ' Mark as Dirty
                        Tracking.MarkAsDirty()
                    End If

                End Using

            End If

            ' Delete Old Tracking Details
            DeleteOldTrackingDetails(Me.TransactionType, Me.TransactionLineId)

        End Sub

        ''' <summary>
        ''' Applies only to lines that came from an order line and to diminishing-stock products.
        ''' The historical cost and quantity for that order line are fetched and compared with the
        ''' current base unit cost, and any gap is stored as BaseCostDifference.
        ''' </summary>
        Private Sub CalculateHistoricalCostDifference()

            If (Me.SourceOrderLineId <> 0 AndAlso Me.ProductDetails.IsDiminishingStock) Then

                ' Both zero-initialised locals are passed to GetOrderTransactionCost to receive
                ' the historical cost and the returned quantity.
                Dim ProductCost As Decimal = 0D
                Dim ProductQuantityReturn As Decimal = 0D

                Call ProductDetails.GetOrderTransactionCost(TransactionType.SalesReturn, SourceOrderLineId, QuantityReturn, ProductCost, ProductQuantityReturn, TransactionType.SalesCredit)

                ' The historical quantity is kept whatever the cost result is;
                ' UpdateDatabaseAfterProcess later sends it as QuantityCredited.
                LoadProperty(_HistoricalQuantityCreditedProperty, ProductQuantityReturn)

                ' Skips the division when no historical quantity came back, which leaves
                ' BaseCostDifference untouched.
                If (ProductQuantityReturn <> 0.0) Then
                    ' Historical cost per base unit, rounded to 4 places. For example, a cost of
                    ' 150 over 10 units with a factor of 1.5 gives 150 / 15 = 10.0000.
                    Dim NewProductUnitCost As Decimal = Math.Round(ProductCost / (ProductQuantityReturn * UnitOfMeasureFactor), 4, MidpointRounding.AwayFromZero)

                    ' When the costs match, no difference is loaded. Otherwise the gap times the
                    ' base quantity is rounded to the currency's decimals: a BaseUnitCost of 9.5
                    ' with the figures above gives (10 - 9.5) × 15 = 7.50.
                    If (NewProductUnitCost <> Me.BaseUnitCost) Then

                        ' Set the Cost Difference
                        LoadProperty(_BaseCostDifferenceProperty, Math.Round((NewProductUnitCost - Me.BaseUnitCost) * (ProductQuantityReturn * UnitOfMeasureFactor), Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
                    End If

                End If

            End If

        End Sub

#End Region

#Region " Object Events "
        ''' <summary>
        ''' Overrides the child changed event raised when a child object is inserted/updated
        ''' in a parent collection
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            ' When the Tracking child changes, the Tracking property is reported as changed. Its
            ' rules and its dependent QuantityReturn rules then run again, and the back-reference
            ' is set again.
            MyBase.OnChildChanged(e)

            ' Check that the child object is a serial/lot module
            If (TypeOf e.ChildObject Is TransactionLineTracking) Then
                PropertyHasChanged(_TrackingProperty.Name)
            End If

        End Sub

        ''' <summary>
        ''' Write permission per property. Account2 stays open only until the line is used, Tracking
        ''' depends on the product requiring tracking for an inbound movement, and "Materials" needs
        ''' a valid location and an assembly that can be manufactured on delivery.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' Once LineUsed is true, Account2 falls through to the base decision.
            If propertyName.Equals(_Account2Property.Name) AndAlso Not LineUsed Then
                Return True  ' Only writeable if the product has no previous quantity entered
            ElseIf propertyName.Equals(_TrackingProperty.Name) Then
                ' The cast is needed because StockIn is a private explicit interface member; it is
                ' always True here.
                Return Me.ProductDetails.IsTrackingRequired(TryCast(Me, ITrackingTransactionLine).StockIn)
            ElseIf propertyName.Equals("Materials") Then
                ' The "Materials" name must match the string used in AddDependentProperty in
                ' AddBusinessRules.
                Return Me.LocationIsValid AndAlso Me.AssemblyDetails.CanManufacture AndAlso Me.AssemblyDetails.CanManufactureOnDelivery
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function


        ''' <summary>
        ''' Before the base notification runs, a changed Tracking object is pointed back at this
        ''' line, so the tracking rules triggered by that notification see the current line.
        ''' </summary>
        Protected Overrides Sub PropertyHasChanged(propertyName As String)

            If propertyName.Equals(_TrackingProperty.Name) Then
                If Tracking IsNot Nothing Then
                    Tracking.TrackingTransactionLine = Me
                End If
            End If

            MyBase.PropertyHasChanged(propertyName)
        End Sub

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Lower priorities run first. An Account2 change runs Account2Required (-1),
        ''' ValidSaleProduct (0), UpdateProductRelatedProperties (1), UpdateProductPrice (2) and
        ''' then UpdateUnitCost (3).
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Add the Common Rules
            ValidationRules.AddRule(Of ISalesTransactionLine)(AddressOf Account2Required, _Account2Property, -1)
            ' Product-related properties are refreshed before the price and cost rules that rely
            ' on them.
            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf UpdateProductRelatedProperties, _Account2Property, 1)

            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf CommonRules.ValidSaleProduct, _Account2Property)

            ' The stop-sales-order check is attached to the back-order quantity and runs late, at
            ' priority 5.
            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf CheckStopSalesOrder, _QuantityBackOrderProperty, 5)  ' Check the Stop Sales Order

            ' Validates the structured product held in Account.
            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf CommonRules.ValidStructuredProduct, _AccountProperty)
            ' Price is recalculated after a product, quantity or unit-of-measure change.
            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf UpdateProductPrice, _Account2Property, 2)

            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf UpdateProductPrice, _QuantityReturnProperty, 1)
            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf UpdateProductPrice, _UnitOfMeasureProperty, 1)

            ' Location and unit-of-measure validity also rerun whenever Account2 changes, through
            ' the two dependencies below.
            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf ValidateLocation, _LocationProperty)
            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)

            ValidationRules.AddDependentProperty(_Account2Property, _LocationProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _UnitOfMeasureProperty)

            ' On a QuantityReturn change, price and cost (1) run first, then stock on hand (2),
            ' material generation (5) and material validation (10).
            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf ValidateStockOnHand, _QuantityReturnProperty, 2)

            ' Add Unit Cost Rule
            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf UpdateUnitCost, _QuantityReturnProperty, 1)
            ' Cost also follows location and assembly changes; the assembly rule runs at 3, after
            ' assembly-dependent resets.
            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf UpdateUnitCost, _LocationProperty, 1)
            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf UpdateUnitCost, _Account2Property, 3)
            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf UpdateUnitCost, _AssemblyProperty, 3)

            ' Materials are regenerated at priority 5, after cost and after
            ' ResetQuantityManufacture (3) on location and assembly changes.
            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf GenerateMaterials, _QuantityReturnProperty, 5)
            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf GenerateMaterials, _AssemblyProperty, 5)
            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf GenerateMaterials, _LocationProperty, 5)

            ' Runs last, at priority 10, so it checks the materials GenerateMaterials has just
            ' produced.
            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf ValidateMaterials, _QuantityReturnProperty, 10)
            ' Resets the manufacture quantity before GenerateMaterials runs at priority 5.
            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf ResetQuantityManufacture, _LocationProperty, 3)
            ValidationRules.AddRule(Of SPSalesReturnLine)(AddressOf ResetQuantityManufacture, _AssemblyProperty, 3)

            ' A change reported for "Materials" reruns the QuantityReturn rules, ValidateMaterials
            ' among them.
            ValidationRules.AddDependentProperty("Materials", "QuantityReturn")

            ' Add the Tracking Line Details
            ValidationRules.AddTrackingRules(Of SPSalesReturnLine)(_Account2Property, _LocationProperty, _QuantityReturnProperty, _TrackingProperty)

            ' A tracking change rechecks the quantity rules, so tracked quantities and the return
            ' quantity are validated together.
            ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityReturnProperty)

            ' Product, location and unit-of-measure changes also rerun the whole QuantityReturn
            ' chain: stock on hand, cost and materials.
            ValidationRules.AddDependentProperty(_Account2Property, _QuantityReturnProperty)
            ValidationRules.AddDependentProperty(_LocationProperty, _QuantityReturnProperty)
            ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _QuantityReturnProperty)
        End Sub

#End Region


#Region " Constructors "

        ''' <summary>
        ''' Constructor called by the Child-Level Data Portal
        ''' </summary>
        Protected Sub New()
            ' Protected so that instances are only built by the factory methods through the data
            ' portal.
            MyBase.New()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Factory Method to retrieve an existing Sales Return Line object given a safe
        ''' data reader
        ''' </summary>
        ''' <param name="edr"></param>
        ''' <returns></returns>
        Protected Friend Overloads Shared Function GetObject(ByVal edr As Data.ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As SPSalesReturnLine
            ' The array order (reader, SalesLineType.SP, currency) must match the parameter order
            ' of Child_Fetch.
            Return DataPortal.FetchChild(Of SPSalesReturnLine)(New Object() {edr, SalesLineType.SP, currencyDetails})
        End Function

        Protected Friend Overloads Shared Function NewObject() As SPSalesReturnLine
            ' Routes to the parameterless Child_Create overload.
            Return DataPortal.CreateChild(Of SPSalesReturnLine)()
        End Function

        Protected Friend Overloads Shared Function NewObject(source As ISalesTransactionLine) As SPSalesReturnLine
            ' Routes to Child_Create(source) and copies the line from the given sales line.
            Return DataPortal.CreateChild(Of SPSalesReturnLine)(New Object() {source})
        End Function
#End Region

#Region " Data Access "

        ''' <summary>
        '''  Data Access - Child Create Method
        ''' </summary>
        Private Overloads Sub Child_Create()

            ' Load the Account Type as SP
            LoadProperty(_AccountTypeProperty, SalesLineType.SP)

            ' AccountType is already SP when the base create runs.
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Call the base method at the end of the Copy
        ''' </summary>
        ''' <param name="source"></param>
        Private Overloads Sub Child_Create(source As ISalesTransactionLine)

            ' Load the Account Type as SP
            LoadProperty(_AccountTypeProperty, SalesLineType.SP)
            ' LoadProperty sets values without running the business rules, so copying does not
            ' trigger the price or cost recalculations.
            LoadProperty(_QuantityReturnProperty, source.QuantityReturn)
            LoadProperty(_QuantityBackOrderProperty, source.QuantityBackOrder)

            ' Only sources that expose product details carry product, location, unit-of-measure
            ' and tax values; any other source supplies just the quantities.
            If TypeOf source Is IProductDetail Then
                ' Structured Product
                Dim StructuredProduct As Integer = DirectCast(source, IProductDetail).ProductDetails.StructuredProduct

                ' When the source product belongs to a structured product, that structured product
                ' becomes Account and the source product becomes Account2. Otherwise only the source
                ' product is loaded, into Account2.
                ' Set the Structured Product as the Account
                ' Set the template as the account 2
                If StructuredProduct > 0 Then LoadProperty(_AccountProperty, StructuredProduct)
                ' For example, a source line for product 42 whose structured product is 7 gives
                ' Account = 7 and Account2 = 42. With a structured product of 0, Account is left
                ' as it was.
                LoadProperty(_Account2Property, source.Account)

                LoadProperty(_DescriptionProperty, source.Description)
                LoadProperty(_LocationProperty, source.Location)
                LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
                LoadProperty(_TaxCodeProperty, source.TaxCode)
            End If

            ' The base copy runs last, so it sees the values loaded above.
            MyBase.Child_Create(source)

        End Sub

        ''' <summary>
        '''  Data Access - Child Fetch Method
        ''' </summary>
        ''' <param name="edr"></param>
        Private Overloads Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader, AccountType As SalesLineType, currencyDetails As CurrencyDetailInfo)
            ' Pass the Data to the base class for processing
            OnFetch(edr, AccountType, currencyDetails)

            ' Fetch the Transaction Line Tracking Details
            LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))

        End Sub

        ''' <summary>
        '''  Data Access - Child Insert Method
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal parent As SalesReturn, ByVal IsPosted As Boolean)
            ' Insert and update share a single save path, and the posting flag is passed on.
            OnInsertUpdate(parent, IsPosted)
        End Sub

        ''' <summary>
        '''  Data Access - Child Update Method
        ''' </summary>
        Private Overloads Sub Child_Update(ByVal parent As SalesReturn, ByVal IsPosted As Boolean)
            ' Uses the same path as Child_Insert.
            OnInsertUpdate(parent, IsPosted)
        End Sub

        ''' <summary>
        ''' Data Access - Child Delete Self Method
        ''' </summary>
        ''' <param name="parent"></param>
        ''' <param name="IsPosted"></param>
        Private Overloads Sub Child_DeleteSelf(parent As SalesReturn, ByVal IsPosted As Boolean)
            ' The posting flag is not used when deleting.
            OnDeleteSelf(parent)
        End Sub


        ''' <summary>
        ''' Calls the stored procedure with this line's historical credited quantity and its unit
        ''' costs. The costs are converted from per-base-unit to per-line-unit by multiplying by the
        ''' factor.
        ''' </summary>
        Private Overloads Sub UpdateDatabaseAfterProcess()

            ' Both Using blocks dispose the connection manager and the command when the call ends
            ' or fails.
            Using ccm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cm As SqlClient.SqlCommand = ccm.Connection.CreateCommand()

                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[dr].[updateSalesReturnLine]"
                    With cm.Parameters

                        ' Add the Required Parameters
                        .AddWithValue("@SalesReturnLineId", Me.Id)
                        .AddWithValue("@QuantityCredited", Me.HistoricalQuantityCredited)
                        ' For example, a BaseUnitCost of 10 with a factor of 1.5 is sent as 15.
                        .AddWithValue("@UnitCost", Me.BaseUnitCost * UnitOfMeasureFactor)
                        .AddWithValue("@ForeignUnitCost", Me.UnitCost * UnitOfMeasureFactor)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                    End With

                    ' The affected-row count is not checked.
                    cm.ExecuteNonQuery()
                End Using

            End Using
        End Sub

#End Region

#Region " ITrackingTransactionLine  "

        ''' <summary>
        ''' Replaces Tracking only while no rule pass is active (RuleState is OnFetch or None).
        ''' BypassPropertyChecks lets the assignment skip the write check and the rule run it would
        ''' otherwise trigger.
        ''' </summary>
        Private Overloads Sub ITrackingTransactionLine_UpdateTrackingDetails(target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails

            If RuleState = ValidationRuleState.OnFetch OrElse RuleState = ValidationRuleState.None Then
                Using BypassPropertyChecks
                    Tracking = TransactionLineTracking.GetObject(target)
                End Using
            End If

        End Sub

        Private ReadOnly Property DestinationLocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                ' A return has no destination location, so tracking gets Nothing.
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Exposes the base RootParent as the tracking transaction parent.
        ''' </summary>
        Private ReadOnly Property RootParent As ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                Return MyBase.RootParent
            End Get
        End Property

        Private ReadOnly Property StockIn As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                ' A return always brings stock in; CanWriteProperty passes this to
                ' IsTrackingRequired.
                Return True
            End Get
        End Property

        Private ReadOnly Property SourceDocumentLineId As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                ' Reports the base SourceLineId as the source document line.
                Return MyBase.SourceLineId
            End Get
        End Property

        Private ReadOnly Property SourceDocumentType As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                ' An empty source type maps to Journal. Otherwise the name is converted with
                ' ToFieldName and parsed into the enum, and Enum.Parse throws if no member
                ' matches.
                If String.IsNullOrEmpty(MyBase.SourceDocumentType) Then Return TransactionType.Journal
                Return DirectCast([Enum].Parse(GetType(TransactionType), MyBase.SourceDocumentType.ToFieldName()), TransactionType)
            End Get
        End Property

        Private ReadOnly Property RuleState As ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                Return MyBase.RuleState
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_CustomerId As Integer Implements ITrackingTransactionLine.CustomerId
            Get
                ' Gives 0 when the line has no customer details.
                Return If(CustomerDetails IsNot Nothing, CustomerDetails.Id, 0)
            End Get
        End Property

        Private ReadOnly Property SupplierId As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                ' Sales returns carry no supplier, job or service links, so each of these ids is
                ' fixed at 0.
                Return 0
            End Get
        End Property

        Private ReadOnly Property JobId As Integer Implements ITrackingTransactionLine.JobId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ServiceItemId As Integer Implements ITrackingTransactionLine.ServiceItemId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ServiceRequestId As Integer Implements ITrackingTransactionLine.ServiceRequestId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property TransactionDate As Date Implements ITrackingTransactionLine.TransactionDate
            Get
                ' Passes the base transaction date to the tracking subsystem.
                Return MyBase.TransactionDate
            End Get
        End Property

        Private ReadOnly Property TrackedUnitCost As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                ' Tracking receives the cost per base unit, the same unit that Quantity uses.
                Return MyBase.BaseUnitCost
            End Get
        End Property

        Private ReadOnly Property TransactionLineId As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                ' The line Id; OnBeforeInsertUpdate deletes old tracking rows under it.
                Return Me.Id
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
                ' A line not yet in a list has no parent and reports an empty number. Otherwise
                ' the parent must be an ISalesTransactionLineList, or DirectCast throws.
                If Me.Parent Is Nothing Then Return String.Empty
                Return DirectCast(Me.Parent, ISalesTransactionLineList).RootParent.TransactionNumber
            End Get
        End Property

        Private ReadOnly Property UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                ' The product decides whether tracking needs updating.
                Return Me.ProductDetails.DoesTrackingNeedUpdating()
            End Get
        End Property


        ''' <summary>
        ''' Backed by _TrackingIsChanging and reached only through the interface.
        ''' </summary>
        <System.ComponentModel.DefaultValue(False)> _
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
                ' Sales returns are never counted as part of a stocktake or a stock transfer.
                Return False
            End Get
        End Property

        Private ReadOnly Property IncludedInStockTransfer As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property Quantity As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                ' Base-unit quantity as a positive number rounded to 4 places: a QuantityReturn of
                ' -3 with a factor of 2.5 gives -7.5, which becomes 7.5.
                Return Math.Abs(Math.Round(Me.QuantityReturn * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
            End Get
        End Property

        Private ReadOnly Property ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                ' This line reports no child line, so the id is 0.
                Return 0
            End Get
        End Property


#End Region

    End Class

End Namespace
