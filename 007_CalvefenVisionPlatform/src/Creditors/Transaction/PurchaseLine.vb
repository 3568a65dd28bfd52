Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.TaxEngine
Imports System.Collections.Generic
Imports Calvefen.Vision.Platform.Common
Imports System.Reflection
Imports System.Linq
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Licensing

Namespace Creditors.Transaction

  ''' <summary>
  ''' The self-referencing type parameter T lets the Shared rule methods take a strongly typed
  ''' target, so they can reach protected members such as RootParent, FieldManager and LoadProperty.
  ''' Subclasses must supply Quantity and may override the product-dependent members such as
  ''' UnitOfMeasureFactor, BaseStockValue, ExtendedDescription, LineUsed, Locations, TotalWeight and
  ''' CanWriteProperty.
  ''' </summary>
  <Serializable()> _
  Public MustInherit Class PurchaseLine(Of T As PurchaseLine(Of T))
    Inherits Core.CalvefenGeneralBusinessBase(Of T)
    Implements IPurchaseTransactionLine, IICTransactionLine, ITaxTransactionLine, Core.ExtendedProperties.IExtendedProperty, Core.ICloneAsNew


#Region " Variables "

    ''' <summary>
    ''' Holds the last tax breakdown computed by CalculateTax. CalculateTax assigns it twice, first
    ''' in document currency and then in base currency, so after a calculation it holds the
    ''' base-currency breakdown that TaxPostings turns into postings. It is a plain field rather
    ''' than a registered property and is assigned only in CalculateTax, so it is filled only once
    ''' that rule has run on this instance.
    ''' </summary>
    Private vTaxResult As New TaxResult

#End Region

#Region " Properties "

#Region " Id "

    ''' <summary>
    ''' The Id has no setter. Copy and CloneAsNew give it a fresh value from GetNextId through
    ''' LoadProperty, and DuplicateFixedAssetLines and GetStockUsedForLocation use it to exclude the
    ''' line itself when scanning its sibling lines.
    ''' </summary>
    Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Id)
    ''' <summary>
    ''' Gets the line's Id value
    ''' </summary>
    ''' <value>The numeric line Id value</value>
    ''' <returns>An Integer value.</returns>
    Public Overrides ReadOnly Property Id() As Integer Implements IPurchaseTransactionLine.Id
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Extended properties are parented to the line's own Id, so custom field values belong to the
    ''' line rather than to the header.
    ''' </summary>
    Private ReadOnly Property ParentId As Integer Implements Core.ExtendedProperties.IExtendedProperty.ParentID
      Get
        Return Id()
      End Get
    End Property

    ''' <summary>
    ''' Gets the line no
    ''' </summary>
    Public ReadOnly Property LineNo() As Integer Implements IPurchaseTransactionLine.LineNo
      Get
        ' A detached line reports Integer.MaxValue, so it sorts after every attached line.
        ' Otherwise the position is 1-based within the parent list: the third item has IndexOf 2
        ' and LineNo 3. TaxPostings and the zero-value warning message use this number.
        If Parent Is Nothing Then
          Return Integer.MaxValue
        Else
          Dim list As IList = TryCast(Parent, IList)
          Return list.IndexOf(Me) + 1
        End If
      End Get
    End Property

#End Region

#Region " Quantity "

    ''' <summary>
    ''' Gets or sets the quantity of the line; implemented by each line type.
    ''' </summary>
    Protected MustOverride Property Quantity() As Decimal Implements IPurchaseTransactionLine.Quantity

#End Region

#Region " AccountType "

    ''' <summary>
    ''' The account type decides which detail interface AccountCode reads, which license
    ''' HasLicenseValidated demands, which postings InventoryPosting emits, and whether negative
    ''' quantities are allowed (AllowNegativeLines). Because of the dependent-property links in
    ''' AddBusinessRules, checking Account or Total also re-runs the rules registered on
    ''' AccountType.
    ''' </summary>
    Protected Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of PurchaseLineType) = _
    RegisterProperty(Of PurchaseLineType)(Function(c) c.AccountType, "AccountType")
    ''' <summary>
    ''' Gets or sets a value that determines the account type of the line.
    ''' </summary>
    <StateField()> _
    <LookupList("TransactionLineType")> _
    Public Property AccountType() As PurchaseLineType Implements IPurchaseTransactionLine.AccountType
      Get
        Return GetProperty(_AccountTypeProperty)
      End Get
      Set(ByVal value As PurchaseLineType)
        SetProperty(_AccountTypeProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the corresponding account Id of the purchase line.
    ''' Represents the general ledger acccount Id, inventory ledger product Id, job costing job Id
    ''' or fixed asset Id.
    ''' </summary>
    Protected Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Account, "Account")
    ''' <summary>
    ''' The meaning of the id depends on AccountType: a ledger account, product, job, service
    ''' request or fixed asset. The early exit means that assigning the current value never reaches
    ''' SetProperty, so no change notification or rule run starts here for an unchanged value.
    ''' </summary>
    <Required(), ValidationMethod(), TreeBound()> _
    Public Property Account() As Integer Implements IPurchaseTransactionLine.Account
      Get
        Return GetProperty(_AccountProperty)
      End Get
      Set(ByVal value As Integer)
        If value = Account Then Exit Property
        SetProperty(_AccountProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Retrieves the concatenated code and description pertaining to the account selected.
    ''' </summary>
    ''' <returns>A String value.</returns>
    Public ReadOnly Property AccountCode() As String
      Get
        ' Each case casts the line to the detail interface that matches its account type. If the
        ' line class does not implement that interface, or the detail object is Nothing, the
        ' result is an empty string. Otherwise the text is "Code (Description)"; service lines use
        ' the request number in place of a code.
        Select Case AccountType
          Case PurchaseLineType.GL
            Dim accountDetail = TryCast(Me, GeneralLedger.Transaction.IAccountDetail)
            Dim glAccount = If(accountDetail Is Nothing, Nothing, accountDetail.AccountDetails)
            Return If(glAccount Is Nothing, String.Empty, String.Format("{0} ({1})", glAccount.Code, glAccount.Description))
          Case PurchaseLineType.IC
            Dim productType = TryCast(Me, Inventory.Transaction.IProductDetail)
            Dim product = If(productType Is Nothing, Nothing, productType.ProductDetails)
            Return If(product Is Nothing, String.Empty, String.Format("{0} ({1})", product.Code, product.Description))
          Case PurchaseLineType.SP
            Dim productType = TryCast(Me, Inventory.Transaction.IStructuredProductDetail)
            Dim product = If(productType Is Nothing, Nothing, productType.StructuredProductDetails)
            Return If(product Is Nothing, String.Empty, String.Format("{0} ({1})", product.Code, product.Description))
          Case PurchaseLineType.JC, PurchaseLineType.JS
            Dim jobType = TryCast(Me, JobCosting.Transaction.IJobDetail)
            Dim jobDetail = If(jobType Is Nothing, Nothing, jobType.JobDetails)
            Return If(jobDetail Is Nothing, String.Empty, String.Format("{0} ({1})", jobDetail.Code, jobDetail.Description))
          Case PurchaseLineType.SV
            Dim requestType = TryCast(Me, Service.Transaction.IServiceRequestDetail)
            Dim request = If(requestType Is Nothing, Nothing, requestType.ServiceRequestDetails)
            Return If(request Is Nothing, String.Empty, String.Format("{0} ({1})", request.ServiceRequestNumber, request.Description))
          Case PurchaseLineType.FA
            Dim assetType = TryCast(Me, FixedAssets.Transaction.IFixedAssetDetail)
            Dim asset = If(assetType Is Nothing, Nothing, assetType.FixedAssetDetails)
            Return If(asset Is Nothing, String.Empty, String.Format("{0} ({1})", asset.Code, asset.Description))
          Case Else
            Return String.Empty
        End Select
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the corresponding account 2 Id of the purchase line.
    ''' Represents the inventory ledger product Id for structured products.
    ''' </summary>
    Protected Shared ReadOnly _Account2Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Account2, "Account2")
    ''' <summary>
    ''' Holds the product id that goes with job, service and structured-product lines (see
    ''' Account2Code and SetDeliveryDate). InventoryPosting posts SP lines against this id rather
    ''' than Account. As with Account, an unchanged value returns before SetProperty.
    ''' </summary>
    Public Property Account2() As Integer Implements IPurchaseTransactionLine.Account2
      Get
        Return GetProperty(_Account2Property)
      End Get
      Set(ByVal value As Integer)
        If value = Account2 Then Exit Property
        SetProperty(_Account2Property, value)
      End Set
    End Property

    ''' <summary>
    ''' Retrieves the concatenated code and description pertaining to the account2 selected.
    ''' </summary>
    ''' <returns>A String value.</returns>
    Public ReadOnly Property Account2Code() As String
      Get
        ' For JC, JS, SV and SP lines the second account is a product, so this property reads
        ' ProductDetails. Every other type returns an empty string, as does a line class that does
        ' not implement IProductDetail.
        Select Case AccountType
          Case PurchaseLineType.JC, PurchaseLineType.JS, PurchaseLineType.SV, PurchaseLineType.SP
            Dim productType = TryCast(Me, Inventory.Transaction.IProductDetail)
            Dim product = If(productType Is Nothing, Nothing, productType.ProductDetails)
            Return If(product Is Nothing, String.Empty, String.Format("{0} ({1})", product.Code, product.Description))
          Case Else
            Return String.Empty
        End Select
      End Get
    End Property

#End Region

#Region " Description "

    ''' <summary>
    ''' Gets or sets the purchase line description.
    ''' </summary>
    ''' <value>A string value.</value>
    Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
    RegisterProperty(Of String)(Function(c) c.Description, "Description")
    ''' <summary>
    ''' Limited to 250 characters and required. The account-change rules overwrite it with the
    ''' description of the selected product, ledger account, job or fixed asset.
    ''' </summary>
    <StringLength(250), Required(), ValidationMethod(), Account("Description")> _
    Public Property Description() As String Implements IPurchaseTransactionLine.Description
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_DescriptionProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Gets the extended description applicable to the transaction line.
    ''' </summary>
    ''' <returns>The extended description value.</returns>
    ''' <remarks>This only currently caters for inventory control lines.</remarks>
    Public Overridable ReadOnly Property ExtendedDescription() As String Implements IPurchaseTransactionLine.ExtendedDescription
      Get
        ' The base line has no extended description. Subclasses that know their product return
        ' one.
        Return String.Empty
      End Get
    End Property

#End Region

#Region " Project "

    ''' <summary>
    ''' Gets or sets the project Id into which  the purchase line is allocated.
    ''' </summary>
    Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.Project, "Project")
    ''' <summary>
    ''' PopulateLineData copies the project only when the header defaults track projects at some
    ''' level and the source line is not JC. For job lines, UpdateJobRelatedProperties loads the
    ''' project straight from the job.
    ''' </summary>
    <TreeBound(1)> _
    Public Overridable Property Project() As Integer Implements IPurchaseTransactionLine.Project
      Get
        Return GetProperty(_ProjectProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_ProjectProperty, value)
      End Set
    End Property

#End Region

#Region " AnalysisCode "

    ''' <summary>
    ''' Gets or sets the analysis code Id into which the purchase line is 
    ''' categorised.
    ''' </summary>
    Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.AnalysisCode, "AnalysisCode")
    ''' <summary>
    ''' AnalysisCodeRequired insists on a non-zero value when the creditor defaults force analysis
    ''' codes by line.
    ''' </summary>
    Public Property AnalysisCode() As Integer Implements IPurchaseTransactionLine.AnalysisCode
      Get
        Return GetProperty(_AnalysisCodeProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_AnalysisCodeProperty, value)
      End Set
    End Property

#End Region

#Region " UnitOfMeasure "

    ''' <summary>
    ''' Gets or sets the unit of measure Id under which the line will be
    ''' transacted.
    ''' </summary>
    Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure, "UnitOfMeasure")
    ''' <summary>
    ''' At this level CanWriteProperty always answers False for this property. It is therefore set
    ''' with LoadProperty or inside BypassPropertyChecks, for example by
    ''' UpdateProductRelatedProperties and PopulateLineData, unless a subclass overrides
    ''' CanWriteProperty.
    ''' </summary>
    Public Property UnitOfMeasure() As Integer Implements IPurchaseTransactionLine.UnitOfMeasure
      Get
        Return GetProperty(_UnitOfMeasureProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_UnitOfMeasureProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Gets the unit of measure factor (used to convert to base)
    ''' Must be overridden in child classes if they have access to the product detail.
    ''' </summary>
    Public Overridable ReadOnly Property UnitOfMeasureFactor() As Decimal Implements IPurchaseTransactionLine.UnitOfMeasureFactor
      Get
        ' A factor of 1 means the quantities are already in base units. Product lines override
        ' this with the conversion of the selected unit of measure, and every BaseQuantity* member
        ' multiplies by it.
        Return 1
      End Get
    End Property

    ''' <summary>
    ''' Converts the subclass quantity to base units, rounded to 4 decimals away from zero. For
    ''' example, 3 boxes at factor 12 give 36, and 2.5 at factor 0.3333 gives 0.83325, which rounds
    ''' to 0.8333.
    ''' </summary>
    Public ReadOnly Property BaseQuantity() As Decimal Implements IPurchaseTransactionLine.BaseQuantity
      Get
        Return Math.Round(Quantity * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

    ''' <summary>
    ''' This property and the five that follow apply the same conversion and rounding to the
    ''' matching quantity field. ValidateStockOnHand relies on them through BaseQuantityReturn minus
    ''' BaseQuantityDeliver.
    ''' </summary>
    Public ReadOnly Property BaseQuantityOrder() As Decimal Implements IPurchaseTransactionLine.BaseQuantityOrder
      Get
        Return Math.Round(QuantityOrder * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property BaseQuantityDeliver() As Decimal Implements IPurchaseTransactionLine.BaseQuantityDeliver
      Get
        Return Math.Round(QuantityDeliver * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property BaseQuantityInvoice() As Decimal Implements IPurchaseTransactionLine.BaseQuantityInvoice
      Get
        Return Math.Round(QuantityInvoice * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property BaseQuantityCredit() As Decimal Implements IPurchaseTransactionLine.BaseQuantityCredit
      Get
        Return Math.Round(QuantityCredit * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property BaseQuantityReturn() As Decimal Implements IPurchaseTransactionLine.BaseQuantityReturn
      Get
        Return Math.Round(QuantityReturn * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property BaseQuantityBackOrder() As Decimal Implements IPurchaseTransactionLine.BaseQuantityBackOrder
      Get
        Return Math.Round(QuantityBackOrder * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
      End Get
    End Property


#End Region

#Region " QuantityOrder "

    ''' <summary>
    ''' The quantity being ordered on this document, in the selected unit. The setter rounds to 4
    ''' decimals, so 1.23456 is stored as 1.2346. ValidateQuantityOrdered requires it to cover the
    ''' net invoiced and net delivered quantities.
    ''' </summary>
    Protected Shared ReadOnly _QuantityOrderProperty As PropertyInfo(Of Decimal) = _
    RegisterProperty(Of Decimal)(Function(c) c.QuantityOrder, "QuantityOrder")
    ''' <summary>
    ''' Gets or sets the quantity to be ordered in the current unit of measure factor.
    ''' </summary>
    Public Property QuantityOrder() As Decimal Implements IPurchaseTransactionLine.QuantityOrder
      Get
        Return GetProperty(_QuantityOrderProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_QuantityOrderProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))
      End Set
    End Property

#End Region

#Region " QuantityDeliver "

    ''' <summary>
    ''' The quantity being delivered on this document. ValidateQuantityDelivered caps it at the
    ''' order quantity less the net quantity already delivered.
    ''' </summary>
    Protected Shared ReadOnly _QuantityDeliverProperty As PropertyInfo(Of Decimal) = _
    RegisterProperty(Of Decimal)(Function(c) c.QuantityDeliver, "QuantityDeliver")
    ''' <summary>
    ''' Gets or sets the quantity to be delivered in the current unit of measure factor.
    ''' </summary>
    ''' <value>A Decimal value.</value>
    Public Property QuantityDeliver() As Decimal Implements IPurchaseTransactionLine.QuantityDeliver
      Get
        Return GetProperty(_QuantityDeliverProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_QuantityDeliverProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))
      End Set
    End Property

#End Region

#Region " QuantityInvoice "

    ''' <summary>
    ''' The quantity being invoiced on this document. ValidateQuantityInvoiced caps it at the order
    ''' quantity less the net quantity already invoiced.
    ''' </summary>
    Protected Shared ReadOnly _QuantityInvoiceProperty As PropertyInfo(Of Decimal) = _
    RegisterProperty(Of Decimal)(Function(c) c.QuantityInvoice, "QuantityInvoice")
    ''' <summary>
    ''' Gets or sets the quantity to be invoiced in the current unit of measure factor.
    ''' </summary>
    Public Property QuantityInvoice() As Decimal Implements IPurchaseTransactionLine.QuantityInvoice
      Get
        Return GetProperty(_QuantityInvoiceProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_QuantityInvoiceProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))
      End Set
    End Property

#End Region

#Region " QuantityBackOrder "

    ''' <summary>
    ''' The extra quantity placed on back order. ValidateQuantityBackOrdered adds it to the ordered
    ''' quantity before comparing against what has been invoiced.
    ''' </summary>
    Protected Shared ReadOnly _QuantityBackOrderProperty As PropertyInfo(Of Decimal) = _
    RegisterProperty(Of Decimal)(Function(c) c.QuantityBackOrder, "QuantityBackOrder")
    ''' <summary>
    ''' Gets or sets the quantity to be backordered in the current unit of measure factor.
    ''' </summary>
    Public Property QuantityBackOrder() As Decimal Implements IPurchaseTransactionLine.QuantityBackOrder
      Get
        Return GetProperty(_QuantityBackOrderProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_QuantityBackOrderProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))
      End Set
    End Property

#End Region

#Region " QuantityReturn "

    ''' <summary>
    ''' The quantity being returned. ValidateQuantityReturned caps it at the net delivered quantity
    ''' for linked lines, and ValidateStockOnHand treats it as stock leaving the location.
    ''' </summary>
    Protected Shared ReadOnly _QuantityReturnProperty As PropertyInfo(Of Decimal) = _
    RegisterProperty(Of Decimal)(Function(c) c.QuantityReturn, "QuantityReturn")
    ''' <summary>
    ''' Gets or sets the quantity to be returned in the current unit of measure factor.
    ''' </summary>
    Public Property QuantityReturn() As Decimal Implements IPurchaseTransactionLine.QuantityReturn
      Get
        Return GetProperty(_QuantityReturnProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_QuantityReturnProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))
      End Set
    End Property

#End Region

#Region " QuantityCredit "

    ''' <summary>
    ''' The quantity being credited. ValidateQuantityBackOrdered subtracts it from the net invoiced
    ''' quantity.
    ''' </summary>
    Protected Shared ReadOnly _QuantityCreditProperty As PropertyInfo(Of Decimal) = _
    RegisterProperty(Of Decimal)(Function(c) c.QuantityCredit, "QuantityCredit")
    ''' <summary>
    ''' Gets or sets the quantity to be credited in the current unit of measure factor.
    ''' </summary>
    Public Property QuantityCredit() As Decimal Implements IPurchaseTransactionLine.QuantityCredit
      Get
        Return GetProperty(_QuantityCreditProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_QuantityCreditProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))
      End Set
    End Property

#End Region

#Region " QuantityOrdered "

    ''' <summary>
    ''' This property and the four transacted-quantity properties that follow have no setters.
    ''' UpdateTransactedQuantities loads them from an order or invoice source line, and Copy and
    ''' CloneAsNew reset them to zero.
    ''' </summary>
    Protected Shared ReadOnly _QuantityOrderedProperty As PropertyInfo(Of Decimal) = _
    RegisterProperty(Of Decimal)(Function(c) c.QuantityOrdered, "QuantityOrdered")
    ''' <summary>
    ''' Gets the quantity that was ordered in the current unit of measure factor for the specific line on the original order.
    ''' </summary>
    Public ReadOnly Property QuantityOrdered() As Decimal Implements IPurchaseTransactionLine.QuantityOrdered
      Get
        Return GetProperty(_QuantityOrderedProperty)
      End Get
    End Property


#End Region

#Region " QuantityDelivered "

    ''' <summary>
    ''' The quantity already delivered against the order line. It feeds QuantityNetDelivered and
    ''' QuantityBackOrdered.
    ''' </summary>
    Protected Shared ReadOnly _QuantityDeliveredProperty As PropertyInfo(Of Decimal) = _
    RegisterProperty(Of Decimal)(Function(c) c.QuantityDelivered, "QuantityDelivered")
    ''' <summary>
    ''' Gets the quantity that was delivered in the current unit of measure factor for the specific line on the original order.
    ''' </summary>
    Public ReadOnly Property QuantityDelivered() As Decimal Implements IPurchaseTransactionLine.QuantityDelivered
      Get
        Return GetProperty(_QuantityDeliveredProperty)
      End Get
    End Property

#End Region

#Region " QuantityInvoiced "

    ''' <summary>
    ''' The quantity already invoiced against the order line. It feeds QuantityNetInvoiced.
    ''' </summary>
    Protected Shared ReadOnly _QuantityInvoicedProperty As PropertyInfo(Of Decimal) = _
    RegisterProperty(Of Decimal)(Function(c) c.QuantityInvoiced, "QuantityInvoiced")
    ''' <summary>
    ''' Gets the quantity that was invoiced in the current unit of measure factor for the specific line on the original order.
    ''' </summary>
    Public ReadOnly Property QuantityInvoiced() As Decimal Implements IPurchaseTransactionLine.QuantityInvoiced
      Get
        Return GetProperty(_QuantityInvoicedProperty)
      End Get
    End Property

#End Region

#Region " QuantityReturned "

    ''' <summary>
    ''' The quantity already returned, which reduces the net delivered quantity.
    ''' </summary>
    Protected Shared ReadOnly _QuantityReturnedProperty As PropertyInfo(Of Decimal) = _
    RegisterProperty(Of Decimal)(Function(c) c.QuantityReturned, "QuantityReturned")
    ''' <summary>
    ''' Gets the quantity that was returned in the current unit of measure factor for the specific line on the original order.
    ''' </summary>
    Public ReadOnly Property QuantityReturned() As Decimal Implements IPurchaseTransactionLine.QuantityReturned
      Get
        Return GetProperty(_QuantityReturnedProperty)
      End Get
    End Property

#End Region

#Region " QuantityCredited "

    ''' <summary>
    ''' The quantity already credited, which reduces the net invoiced quantity.
    ''' </summary>
    Protected Shared ReadOnly _QuantityCreditedProperty As PropertyInfo(Of Decimal) = _
RegisterProperty(Of Decimal)(Function(c) c.QuantityCredited, "QuantityCredited")
    ''' <summary>
    ''' Gets the quantity that was credited in the current unit of measure factor for the specific line on the original order.
    ''' </summary>
    Public ReadOnly Property QuantityCredited() As Decimal Implements IPurchaseTransactionLine.QuantityCredited
      Get
        Return GetProperty(_QuantityCreditedProperty)
      End Get
    End Property


#End Region

#Region " QuantityNetDelivered "

    ''' <summary>
    ''' Gets the remaining quantity delivered.
    ''' </summary>
    Public ReadOnly Property QuantityNetDelivered() As Decimal Implements IPurchaseTransactionLine.QuantityNetDelivered
      Get
        ' For example, 10 delivered with 3 returned gives 7. A non-zero result locks Location in
        ' CanWriteProperty.
        Return QuantityDelivered - QuantityReturned
      End Get
    End Property

#End Region

#Region " QuantityNetInvoiced "

    ''' <summary>
    ''' Gets the remaining quantity invoiced based on the created source document.
    ''' </summary>
    ''' <value>A Decimal value.</value>
    ''' <returns>A Decimal value.</returns>
    Public ReadOnly Property QuantityNetInvoiced() As Decimal Implements IPurchaseTransactionLine.QuantityNetInvoiced
      Get
        ' For example, 8 invoiced with 2 credited gives 6. A non-zero result also locks Location.
        Return QuantityInvoiced - QuantityCredited
      End Get
    End Property

#End Region

#Region " QuantityBackOrdered "

    ''' <summary>
    ''' Quantity backordered is equal to the amount outstanding on the order line less the amount delivered plus the amount returned.
    ''' </summary>
    Public ReadOnly Property QuantityBackOrdered() As Decimal Implements IPurchaseTransactionLine.QuantityBackOrdered
      Get
        ' For example, 10 ordered, 7 delivered and 2 returned gives 10 - 7 + 2 = 5 still to come.
        Return QuantityOrdered - QuantityDelivered + QuantityReturned
      End Get
    End Property

#End Region

#Region " QuantityForOrder "

    ''' <summary>
    ''' Gets the quantity for ordering.
    ''' Just returns the QuantityOrder property for new style transactions.
    ''' Overriden in old style transactions to reflect the alternative implementation of the quantity fields.
    ''' </summary>
    ''' <value>A Decimal value.</value>
    ''' <returns>A Decimal value.</returns>
    Protected Overridable ReadOnly Property QuantityForOrder() As Decimal Implements IPurchaseTransactionLine.QuantityForOrder
      Get
        ' CheckStopPurchaseOrder and ValidateSupplierOrderQuantity read the order quantity through
        ' this property, so an override changes what those rules test.
        Return QuantityOrder
      End Get
    End Property

#End Region

#Region " UnitCostExclusive "

    ''' <summary>
    ''' When this property changes, OnPropertyChanged forces PricingMethod to Custom.
    ''' CalculateUnitCost (priority -1) then rebuilds CostExclusive and recalculates tax, and
    ''' RefreshCost and the tax-code branch of CalculateTax write it back through LoadProperty.
    ''' </summary>
    Protected Shared ReadOnly _UnitCostExclusiveProperty As PropertyInfo(Of Decimal) = _
     RegisterProperty(Of Decimal)(Function(c) c.UnitCostExclusive, "UnitCostExclusive")
    ''' <summary>
    ''' Gets or sets the unit cost exclusive value of a single unit of the 
    ''' purchase line in the note currency.
    ''' </summary>
    <ValidationMethod()> _
    Public Property UnitCostExclusive() As Decimal Implements IPurchaseTransactionLine.UnitCostExclusive
      Get
        Return GetProperty(_UnitCostExclusiveProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_UnitCostExclusiveProperty, value)
      End Set
    End Property

#End Region

#Region " UnitCostInclusive "

    ''' <summary>
    ''' The unit price including tax. A change makes CalculateUnitCost rebuild CostInclusive and
    ''' recalculate tax, and makes UpdatePricingMethod mark the price as Custom.
    ''' </summary>
    Protected Shared ReadOnly _UnitCostInclusiveProperty As PropertyInfo(Of Decimal) = _
     RegisterProperty(Of Decimal)(Function(c) c.UnitCostInclusive, "UnitCostInclusive")
    ''' <summary>
    ''' Gets or sets the unit cost inclusive value of a single unit of the 
    ''' purchase line in the notes currency.
    ''' </summary>
    <ValidationMethod()> _
    Public Property UnitCostInclusive() As Decimal Implements IPurchaseTransactionLine.UnitCostInclusive
      Get
        Return GetProperty(_UnitCostInclusiveProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_UnitCostInclusiveProperty, value)
      End Set
    End Property

#End Region

#Region " CostInclusive "

    ''' <summary>
    ''' The line total including tax, in the document currency. A change runs CalculateUnitCost,
    ''' which derives the unit inclusive price and the exclusive pair, and then CalculateTax.
    ''' </summary>
    Protected Shared ReadOnly _CostInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CostInclusive, "CostInclusive")
    <ValidationMethod()> _
    Public Property CostInclusive() As Decimal Implements IPurchaseTransactionLine.CostInclusive
      Get
        Return GetProperty(_CostInclusiveProperty)
      End Get
      Set(ByVal value As Decimal)
        ' Rounded to the decimals of the supplier group's currency, so with 2 decimals 10.005 is
        ' stored as 10.01. SupplierDetails is read here, so the line must be attached to a parent
        ' before this setter is used.
        SetProperty(_CostInclusiveProperty, Math.Round(value, SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
      End Set
    End Property

    ''' <summary>
    ''' Removes the tax that belongs to the discount from the inclusive total. The discount's tax is
    ''' computed at 4 decimals with the line's tax code, the sign follows the discount, and the
    ''' result is rounded to the supplier currency decimals. With a zero discount the inclusive
    ''' total is returned unchanged.
    ''' </summary>
    Private ReadOnly Property CostInclusiveWithDiscountTax() As Decimal
      Get
        If Discount <> 0 Then
          Dim sign As Integer = If(Discount < 0, -1, 1)
          Return Math.Round(CostInclusive - (sign * CalculateExclusiveTax(Discount, TaxCode, 4).TotalTax), SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
        Else
          Return CostInclusive
        End If
      End Get
    End Property

#End Region

#Region " CostExclusive "

    ''' <summary>
    ''' The line total excluding tax. A change makes CalculateUnitCost derive the unit exclusive
    ''' price and rebuild the inclusive pair using the tax code.
    ''' </summary>
    Protected Shared ReadOnly _CostExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CostExclusive, "CostExclusive")
    <ValidationMethod()> _
    Public Property CostExclusive() As Decimal Implements IPurchaseTransactionLine.CostExclusive
      Get
        Return GetProperty(_CostExclusiveProperty)
      End Get
      Set(ByVal value As Decimal)
        ' Uses the same supplier-currency rounding as CostInclusive and also needs an attached
        ' line.
        SetProperty(_CostExclusiveProperty, Math.Round(value, SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
      End Set
    End Property

    ''' <summary>
    ''' An alias for CostExclusive. Writes go through its setter, so rounding and the cost rules
    ''' still apply.
    ''' </summary>
    Public Property Cost() As Decimal Implements IPurchaseTransactionLine.Cost
      Get
        Return CostExclusive
      End Get
      Set(ByVal value As Decimal)
        CostExclusive = value
      End Set
    End Property

#End Region

#Region " DiscountPercentage "

    ''' <summary>
    ''' A change re-runs CalculateTax and UpdatePricingMethod, and OnPropertyChanged sets
    ''' PricingMethod to Custom.
    ''' </summary>
    Protected Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = _
    RegisterProperty(Of Decimal)(Function(c) c.DiscountPercentage, "DiscountPercentage")
    <ValidationMethod()> _
    Public Property DiscountPercentage() As Decimal Implements IPurchaseTransactionLine.DiscountPercentage
      Get
        Return GetProperty(_DiscountPercentageProperty)
      End Get
      Set(ByVal value As Decimal)
        ' Stored to 2 decimals, so 12.345 becomes 12.35.
        SetProperty(_DiscountPercentageProperty, Math.Round(value, 2, MidpointRounding.AwayFromZero))
      End Set
    End Property

    ''' <summary>
    ''' A unit cost of 20 with 10% gives 20 - 2 = 18, rounded to 4 decimals. Because the reduction
    ''' is taken as an absolute value, it is always subtracted.
    ''' </summary>
    Public ReadOnly Property UnitCostExclusiveWithDiscount() As Decimal Implements IPurchaseTransactionLine.UnitCostExclusiveWithDiscount
      Get
        Return Math.Round(UnitCostExclusive - Math.Abs(UnitCostExclusive * (DiscountPercentage / 100)), 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

    ''' <summary>
    ''' The discount is taken from the exclusive or inclusive total according to the header price
    ''' entry mode and rounded to the supplier currency decimals. For example, an exclusive total of
    ''' 200 at 12.5% gives 25.00.
    ''' </summary>
    Public ReadOnly Property Discount() As Decimal Implements IPurchaseTransactionLine.Discount
      Get
        Return Math.Round((If(PriceEntryMode = TransactionPriceMode.Exclusive, CostExclusive, CostInclusive) * DiscountPercentage) / 100, SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

#End Region

#Region " TaxCode "

    ''' <summary>
    ''' A change runs TaxCodeRequired (priority -1) and then CalculateTax. CalculateTax treats a
    ''' tax-code change specially by rebuilding the opposite unit price before recomputing Tax and
    ''' BaseTax.
    ''' </summary>
    Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.TaxCode, "TaxCode")
    <ValidationMethod()> _
    Public Property TaxCode() As Integer Implements IPurchaseTransactionLine.TaxCode
      Get
        Return GetProperty(_TaxCodeProperty)
      End Get
      Set(ByVal value As Integer)
        Core.TaxCodeLookupInfoList.GetList().FirstOrDefault(Function(o) o.Code = "103")
        SetProperty(_TaxCodeProperty, value)
      End Set
    End Property

#End Region

#Region " Tax "

    ''' <summary>
    ''' The tax amount in document currency. It is written only through LoadProperty in
    ''' CalculateTax.
    ''' </summary>
    Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax, "Tax")
    Public ReadOnly Property Tax() As Decimal Implements IPurchaseTransactionLine.Tax
      Get
        Return GetProperty(_TaxProperty)
      End Get
    End Property

#End Region

#Region " DeliveryDate "

    ''' <summary>
    ''' SetDeliveryDate fills this date from lead times when the account or location changes.
    ''' AssignProperDeliveryDate forces the transaction date on credits and returns, and
    ''' DeliveryDateValid checks it against MinDateAttribute.
    ''' </summary>
    Protected Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of DateTime) = _
    RegisterProperty(Of DateTime)(Function(c) c.DeliveryDate, "DeliveryDate")
    ''' <summary>
    ''' Gets or sets the line's delivery date
    ''' </summary>
    <ValidationMethod()> _
    Public Property DeliveryDate() As DateTime Implements IPurchaseTransactionLine.DeliveryDate
      Get
        Return GetProperty(_DeliveryDateProperty)
      End Get
      Set(ByVal value As DateTime)
        SetProperty(_DeliveryDateProperty, value)
      End Set
    End Property

#End Region

#Region " Notes "

    Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = _
    RegisterProperty(Of String)(Function(c) c.Notes, "Notes")
    <Account("Notes")> _
    Public Property Notes() As String Implements Core.Transaction.ITransactionLine.Notes
      Get
        Return GetProperty(_NotesProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_NotesProperty, value)
      End Set
    End Property

#End Region

#Region " SourceDocumentId "

    ''' <summary>
    ''' This value and the other source fields identify the document and line the line was generated
    ''' from. PopulateLineData sets them, and Copy and CloneAsNew clear them. A non-zero
    ''' SourceDocumentId also stops UpdateProductCostProperties from refreshing the cost.
    ''' </summary>
    Protected Shared ReadOnly _SourceDocumentIdProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.SourceDocumentId, "SourceDocumentId")
    ''' <summary>
    ''' Gets or sets the Id of the source document from which this
    ''' line was generated.
    ''' </summary>
    Public Property SourceDocumentId() As Integer Implements IPurchaseTransactionLine.SourceDocumentId
      Get
        Return GetProperty(_SourceDocumentIdProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_SourceDocumentIdProperty, value)
      End Set
    End Property

#End Region

#Region " SourceDocumentType "

    ''' <summary>
    ''' Holds the runtime type name of the source transaction object, as taken from GetType().Name
    ''' in PopulateLineData.
    ''' </summary>
    Protected Shared ReadOnly _SourceDocumentTypeProperty As PropertyInfo(Of String) = _
RegisterProperty(Of String)(Function(c) c.SourceDocumentType, "SourceDocumentType")
    ''' <summary>
    ''' Gets or sets the type of the source document from which this
    ''' line was generated.
    ''' </summary>
    Public Property SourceDocumentType() As String Implements IPurchaseTransactionLine.SourceDocumentType
      Get
        Return GetProperty(_SourceDocumentTypeProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_SourceDocumentTypeProperty, value)
      End Set
    End Property

#End Region

#Region " SourceDocumentNumber "

    Protected Shared ReadOnly _SourceDocumentNumberProperty As PropertyInfo(Of String) = _
    RegisterProperty(Of String)(Function(c) c.SourceDocumentNumber, "SourceDocumentNumber")
    ''' <summary>
    ''' Gets or sets the number of the source document from which this
    ''' line was generated.
    ''' </summary>
    Public Property SourceDocumentNumber() As String Implements IPurchaseTransactionLine.SourceDocumentNumber
      Get
        Return GetProperty(_SourceDocumentNumberProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_SourceDocumentNumberProperty, value)
      End Set
    End Property

#End Region

#Region " SourceLineId "

    ''' <summary>
    ''' Holds the Id of the source line that PopulateLineData copied from.
    ''' </summary>
    Protected Shared ReadOnly _SourceLineIdProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.SourceLineId, "SourceLineId")
    ''' <summary>
    ''' Gets or sets the Id of the line in the source
    ''' document from which this line was generated.
    ''' </summary>
    Public Property SourceLineId() As Integer Implements IPurchaseTransactionLine.SourceLineId
      Get
        Return GetProperty(_SourceLineIdProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_SourceLineIdProperty, value)
      End Set
    End Property

#End Region

#Region " SourceSalesOrderLineId "

    ''' <summary>
    ''' This value is Friend and cleared by CloneAsNew. Nothing shown here sets it to a non-zero
    ''' value.
    ''' </summary>
    Protected Shared ReadOnly _SourceSalesOrderLineIdProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.SourceSalesOrderLineId, "SourceSalesOrderLineId")
    ''' <summary>
    ''' Gets or sets the Id of the sales order line from which this line was generated.
    ''' </summary>
    Friend Property SourceSalesOrderLineId() As Integer Implements IPurchaseTransactionLine.SourceSalesOrderLineId
      Get
        Return GetProperty(_SourceSalesOrderLineIdProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_SourceSalesOrderLineIdProperty, value)
      End Set
    End Property

#End Region

#Region " Total "

    ''' <summary>
    ''' Gets the total amount pertaining to the purchase line.
    ''' </summary>
    Public ReadOnly Property Total() As Decimal Implements IPurchaseTransactionLine.Total
      Get
        ' In inclusive mode the cost already contains the tax, so only the discount is removed. In
        ' exclusive mode the tax is added back. For example, an exclusive line of 100 with a
        ' discount of 10 and tax of 13.50 totals 103.50.
        Return If(PriceEntryMode = TransactionPriceMode.Inclusive,
                  CostInclusive - Discount,
                  CostExclusive - Discount + Tax)
      End Get
    End Property

#End Region

#Region " TotalExclusive "

    ''' <summary>
    ''' Gets the total exclusive amount pertaining to the purchase line.
    ''' </summary>
    Public ReadOnly Property TotalExclusive() As Decimal Implements IPurchaseTransactionLine.TotalExclusive
      Get
        ' Continuing that example, 103.50 - 13.50 = 90.00.
        Return Total - Tax
      End Get
    End Property

#End Region

#Region " Transaction Fields "

#Region " SupplierDetails "

    ''' <summary>
    ''' Gets the supplier detail associated with the transaction
    ''' </summary>
    Protected ReadOnly Property SupplierDetails() As SupplierDetailInfo
      Get
        ' Returns Nothing when the line is detached. Members that read .Group, .TaxStatus or
        ' .TaxCode from it therefore need an attached line, and the cost rules check it for
        ' Nothing first.
        Return If(Parent Is Nothing, Nothing,
                  CType(Parent, IPurchaseTransactionLineList).RootParent.SupplierDetails)
      End Get
    End Property

#End Region

#Region " OrderSupplierDetails "

    ''' <summary>
    ''' Gets the supplier detail associated with the transaction
    ''' to be used to determine the purchase pricing
    ''' </summary>
    Protected ReadOnly Property OrderSupplierDetails() As SupplierDetailInfo
      Get
        ' This is the supplier whose pricing RefreshCost passes to GetPurchasePrice. It can differ
        ' from SupplierDetails, which governs currency rounding and tax.
        Return If(Parent Is Nothing, Nothing,
                  CType(Parent, IPurchaseTransactionLineList).RootParent.OrderSupplierDetails)
      End Get
    End Property

#End Region

#Region " BaseCurrencyDetails "

    Protected ReadOnly Property BaseCurrencyDetails() As CurrencyDetailInfo
      Get
        ' A detached line falls back to the currency from the user default manager, so
        ' base-currency rounding still has a decimal count.
        Return If(Parent Is Nothing, UserDefaultManager.GetManager().CM.Currency,
                  CType(Parent, IPurchaseTransactionLineList).RootParent.BaseCurrencyDetails)
      End Get
    End Property

#End Region

#Region " PriceEntryMode "

    Protected ReadOnly Property PriceEntryMode() As TransactionPriceMode
      Get
        ' A detached line is treated as exclusive-priced.
        Return If(Parent Is Nothing, TransactionPriceMode.Exclusive,
                  CType(Parent, IPurchaseTransactionLineList).RootParent.PriceEntryMode)
      End Get
    End Property
#End Region

#Region " TransactionDate "

    Protected ReadOnly Property TransactionDate() As DateTime
      Get
        ' A detached line returns DateTime.MinValue. SetDeliveryDate adds lead time to this date.
        Return If(Parent Is Nothing, DateTime.MinValue,
                  CType(Parent, IPurchaseTransactionLineList).RootParent.TransactionDate)
      End Get
    End Property

#End Region

#Region " HeaderDeliveryDate "

    Protected ReadOnly Property HeaderDeliveryDate() As DateTime
      Get
        ' The header delivery date acts as the earliest date SetDeliveryDate assigns, and as its
        ' value when there is no lead time.
        Return If(Parent Is Nothing, DateTime.MinValue,
                  CType(Parent, IPurchaseTransactionLineList).RootParent.DeliveryDate)
      End Get
    End Property

#End Region

#End Region

#Region " SourceOrderId"
    ''' <summary>
    ''' Set to the order's own id when the line is populated from a PurchaseOrder, or carried over
    ''' from the source line otherwise, so later documents keep pointing at the original order.
    ''' </summary>
    Protected Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.SourceOrderId, "SourceOrderId")
    ''' <summary> 
    ''' Gets or set the object Id of the source order 
    ''' </summary>        
    Public Property SourceOrderId() As Integer Implements IPurchaseTransactionLine.SourceOrderId
      Get
        Return GetProperty(_SourceOrderIdProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_SourceOrderIdProperty, value)
      End Set
    End Property
#End Region

#Region " SourceOrderLineId"
    ''' <summary>
    ''' A non-zero value marks the line as linked to an order line. That locks Location on non-order
    ''' documents, satisfies QuantityOrderRequired, skips CheckStopPurchaseOrder and the stop-orders
    ''' check, and switches the charge rules to scaling the existing unit charge.
    ''' </summary>
    Protected Shared ReadOnly _SourceOrderLineIdProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.SourceOrderLineId, "SourceOrderLineId")
    ''' <summary> 
    ''' Gets or set the object Id of the line from the transaction of which the source order Id refers 
    ''' </summary>        
    Public Property SourceOrderLineId() As Integer Implements IPurchaseTransactionLine.SourceOrderLineId
      Get
        Return GetProperty(_SourceOrderLineIdProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_SourceOrderLineIdProperty, value)
      End Set
    End Property
#End Region

#Region " Location "

    ''' <summary>
    ''' The location is used by ValidateLocation, SetDeliveryDate, GetStockUsedForLocation,
    ''' ValidateStockOnHand, the inventory postings and DeleteOldTrackingDetails. CanWriteProperty
    ''' locks it once stock or invoicing has moved against the line.
    ''' </summary>
    Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.Location, "Location")
    ''' <summary>
    ''' Gets or sets the location Id for the purchase line.
    ''' </summary>
    <TreeBound()> _
    Public Property Location() As Integer Implements IPurchaseTransactionLine.Location
      Get
        Return GetProperty(_LocationProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_LocationProperty, value)
      End Set
    End Property

#End Region

#Region " Job "

    Protected Shared ReadOnly _JobProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.Job, "Job")
    <Required()> _
    Public Property Job() As Integer Implements IPurchaseTransactionLine.Job
      Get
        Return GetProperty(_JobProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_JobProperty, value)
      End Set
    End Property

#End Region

#Region " PricingMethod "

    ''' <summary>
    ''' RefreshCost sets this from the pricing engine, template population sets Template, and user
    ''' edits to unit cost or discount set Custom through OnPropertyChanged and UpdatePricingMethod.
    ''' </summary>
    Protected Shared ReadOnly _PricingMethodProperty As PropertyInfo(Of PricingMethod) = _
    RegisterProperty(Of PricingMethod)(Function(c) c.PricingMethod, "PricingMethod")
    Public Property PricingMethod() As PricingMethod Implements IPurchaseTransactionLine.PricingMethod
      Get
        Return GetProperty(_PricingMethodProperty)
      End Get
      Set(ByVal value As PricingMethod)
        SetProperty(_PricingMethodProperty, value)
      End Set
    End Property

#End Region

#Region " CostCentre "

    ''' <summary>
    ''' At this level CanWriteProperty answers False for CostCentre, Stage, CostCategory and Charge.
    ''' UpdateJobRelatedProperties loads the cost centre directly when the job has exactly one
    ''' unblocked centre.
    ''' </summary>
    Protected Shared ReadOnly _CostCentreProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.CostCentre, "CostCentre")
    ''' <summary>
    ''' Gets or sets a value that indicates the cost centre allocated.
    ''' </summary>
    <TreeBound()>
    Public Property CostCentre() As Integer Implements IPurchaseTransactionLine.CostCentre
      Get
        Return GetProperty(_CostCentreProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_CostCentreProperty, value)
      End Set
    End Property

#End Region

#Region " Stage "

    ''' <summary>
    ''' Auto-filled by UpdateJobRelatedProperties when the job has exactly one unblocked stage.
    ''' StageRequired demands a value when the job has any stages.
    ''' </summary>
    Protected Shared ReadOnly _StageProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.Stage, "Stage")
    ''' <summary>
    ''' Gets or sets a value that indicates the stage allocated.
    ''' </summary>
    <TreeBound()>
    Public Property Stage() As Integer Implements IPurchaseTransactionLine.Stage
      Get
        Return GetProperty(_StageProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_StageProperty, value)
      End Set
    End Property

#End Region

#Region " CostCategory "

    ''' <summary>
    ''' CostCategoryRequired demands a non-zero value. ValidateCostCategory restricts its base
    ''' category by account type, and UpdateJobCharge reads it to price the charge.
    ''' </summary>
    Protected Shared ReadOnly _CostCategoryProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.CostCategory, "CostCategory")
    ''' <summary>
    ''' Gets or sets a value that indicates the cost category allocated.
    ''' </summary>
    Public Property CostCategory() As Integer Implements IPurchaseTransactionLine.CostCategory
      Get
        Return GetProperty(_CostCategoryProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_CostCategoryProperty, value)
      End Set
    End Property

#End Region

#Region " UnitCharge "

    ''' <summary>
    ''' Holds the charge per unit. It is read with ReadProperty and set only through LoadProperty by
    ''' UpdateJobCharge, UpdateCharge and PopulateLineData, always as Charge divided by Quantity or
    ''' as a recalculated per-unit amount.
    ''' </summary>
    Protected Shared ReadOnly _UnitChargeProperty As PropertyInfo(Of Decimal) = _
    RegisterProperty(Of Decimal)(Function(c) c.UnitCharge, "UnitCharge")
    Public ReadOnly Property UnitCharge() As Decimal Implements IPurchaseTransactionLine.UnitCharge
      Get
        Return ReadProperty(_UnitChargeProperty)
      End Get
    End Property

#End Region

#Region " Charge "

    ''' <summary>
    ''' The total amount charged on to the job or service. A linked line recomputes it as UnitCharge
    ''' times Quantity whenever a quantity changes.
    ''' </summary>
    Protected Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = _
    RegisterProperty(Of Decimal)(Function(c) c.Charge, "Charge")
    ''' <summary>
    ''' Gets or sets a value that indicates the charge value.
    ''' </summary>
    Public Property Charge() As Decimal Implements IPurchaseTransactionLine.Charge
      Get
        Return GetProperty(_ChargeProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_ChargeProperty, value)
      End Set
    End Property

#End Region

#Region " BaseStockValue "

    ''' <summary>
    ''' Gets the line's inventory stock value having taken into account
    ''' the individual unit of measures and the total quantity.
    ''' </summary>
    Public Overridable ReadOnly Property BaseStockValue() As Decimal Implements IPurchaseTransactionLine.BaseStockValue
      Get
        ' The base line carries no stock value. InventoryPosting and StockValue use whatever a
        ' product subclass returns.
        Return 0
      End Get
    End Property

#End Region

#Region " InventoryPosting "

    ''' <summary>
    ''' Returns the required inventory Posting logic based on the 
    ''' transaction type and account type of this line.
    ''' </summary>
    Protected Overridable ReadOnly Property InventoryPosting As IEnumerable(Of IPostICTransactionLine) Implements IICTransactionLine.InventoryPosting
      Get
        ' Builds at most one inventory posting. Delivery lines fill the first slot of each cost,
        ' value and quantity pair and return lines fill the second, with IC lines posting against
        ' Account and SP lines against Account2. Any other combination of transaction type and
        ' account type yields an empty list. The line must be attached, because the header is read
        ' without a Nothing check.
        Dim lines = New List(Of IPostICTransactionLine)
        Dim trans = CType(Parent, IPurchaseTransactionLineList).RootParent
        ' The stock value is passed with its sign flipped when BaseQuantity is zero or negative.
        ' For example, a value of 50 becomes -50 for a quantity of -5.
        If trans.TransactionType() = TransactionType.PurchaseDelivery AndAlso AccountType() = PurchaseLineType.IC Then
          lines.Add(Core.Transaction.ICPosting.NewObject(Account, Location, BaseCostExclusive, 0, If(BaseQuantity > 0, BaseStockValue, -BaseStockValue), 0, BaseQuantity, 0,
                                                    Description, trans.TransactionNumber, trans.Reference, trans.TransactionDate, trans.TransactionType, Id, 0))
        End If
        If trans.TransactionType() = TransactionType.PurchaseDelivery AndAlso AccountType() = PurchaseLineType.SP Then
          lines.Add(Core.Transaction.ICPosting.NewObject(Account2, Location, BaseCostExclusive, 0,
                           If(BaseQuantity > 0, BaseStockValue, -BaseStockValue), 0, BaseQuantity, 0, Description, trans.TransactionNumber, trans.Reference,
                           trans.TransactionDate, trans.TransactionType, Id, 0))
        End If

        ' Returns swap which slot of each pair receives the cost, stock value and quantity.
        If trans.TransactionType() = TransactionType.PurchaseReturn AndAlso AccountType() = PurchaseLineType.IC Then
          lines.Add(Core.Transaction.ICPosting.NewObject(Account, Location, 0, BaseCostExclusive, 0, If(BaseQuantity > 0, BaseStockValue, -BaseStockValue), 0, BaseQuantity,
                                                    Description, trans.TransactionNumber, trans.Reference, trans.TransactionDate, trans.TransactionType, Id, 0))
        End If

        If trans.TransactionType() = TransactionType.PurchaseReturn AndAlso AccountType() = PurchaseLineType.SP Then
          lines.Add(Core.Transaction.ICPosting.NewObject(Account2, Location, 0, BaseCostExclusive, 0, If(BaseQuantity > 0, BaseStockValue, -BaseStockValue), 0, BaseQuantity,
                           Description, trans.TransactionNumber, trans.Reference, trans.TransactionDate, trans.TransactionType, Id, 0))
        End If

        Return lines
      End Get
    End Property

#End Region

#Region " TaxPosting"

    ''' <summary>
    ''' Returns the required supplier tax postings
    ''' </summary>
    Protected ReadOnly Property TaxPostings As IEnumerable(Of IPostTaxTransactionLine) Implements ITaxTransactionLine.TaxPostings
      Get
        ' Only invoices (sign +1) and credits (sign -1) produce tax postings. There is one posting
        ' per entry in vTaxResult.TaxList, so CalculateTax must have run first. The net amount is
        ' the base exclusive cost less the base discount, and in inclusive mode the base tax is
        ' also removed. For example, a credit with a base exclusive cost of 100 and a base
        ' discount of 10 posts -90.
        Dim lines = New List(Of IPostTaxTransactionLine)
        Dim trans = CType(Parent, IPurchaseTransactionLineList).RootParent
        If trans.TransactionType() = TransactionType.PurchaseInvoice OrElse trans.TransactionType = TransactionType.PurchaseCredit Then
          Dim sign As Integer = If(trans.TransactionType() = TransactionType.PurchaseInvoice, 1, -1)
          For Each RuleTax In vTaxResult.TaxList
            If PriceEntryMode = TransactionPriceMode.Exclusive Then
              lines.Add(Core.Transaction.TaxPosting.NewSupplierObject(RuleTax.TaxCodeId, trans.Supplier, trans.TransactionId, Id, LineNo, sign * (BaseCostExclusive - BaseDiscount),
                                                            sign * RuleTax.TaxableAmount, sign * RuleTax.TaxAmount, Description, trans.TransactionNumber, trans.Reference, trans.TransactionDate, trans.TransactionType))

            ElseIf PriceEntryMode = TransactionPriceMode.Inclusive Then
              lines.Add(Core.Transaction.TaxPosting.NewSupplierObject(RuleTax.TaxCodeId, trans.Supplier, trans.TransactionId, Id, LineNo, sign * (BaseCostInclusive - BaseDiscount - BaseTax),
                                                            sign * RuleTax.TaxableAmount, sign * RuleTax.TaxAmount, Description, trans.TransactionNumber, trans.Reference, trans.TransactionDate, trans.TransactionType))

            End If
          Next
        End If
        Return lines
      End Get
    End Property

#End Region

#Region " LineUsed"

    ''' <summary>
    ''' Returns a boolean value that indicates whether the line has 
    ''' been used by subsequent transactions
    ''' </summary>
    Public Overridable ReadOnly Property LineUsed As Boolean Implements IPurchaseTransactionLine.LineUsed
      Get
        ' The base line is never reported as used by a later transaction.
        Return False
      End Get
    End Property

#End Region

#Region " ExtendedProperties "

    ''' <summary>
    ''' CopyLineCustomFieldData copies values into this list by name, and Child_Create loads it from
    ''' the source line.
    ''' </summary>
    Protected Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) =
    RegisterProperty(Of ExtendedPropertyList)(Function(c) c.ExtendedProperties, "ExtendedProperties")
    <ValidationMethod()>
    Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements Core.ExtendedProperties.IExtendedProperty.ExtendedProperties, IPurchaseTransactionLine.ExtendedProperties
      Get
        Return GetProperty(_ExtendedPropertiesProperty)
      End Get
    End Property

#End Region

#Region " Base Properties "

#Region " ExchangeRate "

    Friend ReadOnly Property ExchangeRate() As Decimal Implements IPurchaseTransactionLine.ExchangeRate
      Get
        ' Document amounts are divided by this rate to reach base currency, so a detached line's
        ' rate of 1 leaves them unchanged. For example, 100 at a rate of 0.8 gives a base value of
        ' 125.
        Return If(Parent Is Nothing, 1, CType(Parent, IPurchaseTransactionLineList).RootParent.ExchangeRate)
      End Get
    End Property

#End Region

#Region " BaseUnitCostExclusive "

    Friend ReadOnly Property BaseUnitCostExclusive() As Decimal Implements IPurchaseTransactionLine.BaseUnitCostExclusive
      Get
        ' This division is not rounded, unlike BaseCostExclusive.
        Return UnitCostExclusive / ExchangeRate
      End Get
    End Property

#End Region

#Region " BaseUnitCostInclusive "

    Friend ReadOnly Property BaseUnitCostInclusive() As Decimal Implements IPurchaseTransactionLine.BaseUnitCostInclusive
      Get
        Return UnitCostInclusive() / ExchangeRate()
      End Get
    End Property

#End Region

#Region " StockValue "

    Friend ReadOnly Property StockValue() As Decimal Implements IPurchaseTransactionLine.StockValue
      Get
        ' Multiplies by the rate, which turns a base stock value back into document currency; 125
        ' at 0.8 gives 100.0000.
        Return Math.Round(BaseStockValue * ExchangeRate(), 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

#End Region

#Region " BaseCost "

    Friend ReadOnly Property BaseCost() As Decimal Implements IPurchaseTransactionLine.BaseCost
      Get
        Return BaseCostExclusive
      End Get
    End Property

#End Region

#Region " BaseCostExclusive "

    Friend ReadOnly Property BaseCostExclusive() As Decimal Implements IPurchaseTransactionLine.BaseCostExclusive
      Get
        ' For example, 100 / 0.8 = 125, rounded to the base currency decimals.
        Return Math.Round(CostExclusive / ExchangeRate(), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

#End Region

#Region " BaseDiscount "

    Friend ReadOnly Property BaseDiscount() As Decimal Implements IPurchaseTransactionLine.BaseDiscount
      Get
        ' Converts the discount the same way, so a discount of 10 at a rate of 0.8 becomes 12.50.
        Return Math.Round(Discount / ExchangeRate(), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

#End Region

#Region " BaseTax "

    ''' <summary>
    ''' Loaded only by the second, base-currency calculation in CalculateTax.
    ''' </summary>
    Protected Shared ReadOnly _BaseTaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.BaseTax, "BaseTax")
    ''' <summary>
    ''' The total base tax of the transaction line in base currency.
    ''' </summary>
    Friend ReadOnly Property BaseTax() As Decimal Implements IPurchaseTransactionLine.BaseTax
      Get
        Return GetProperty(_BaseTaxProperty)
      End Get
    End Property

#End Region

#Region " BaseTotal "

    ''' <summary>
    ''' The total base amount pertaining to the transaction line in base currency.
    ''' </summary>
    Public ReadOnly Property BaseTotal() As Decimal Implements IPurchaseTransactionLine.BaseTotal
      Get
        ' Follows the same shape as Total, using the base-currency parts.
        Return If(PriceEntryMode = TransactionPriceMode.Inclusive,
                  BaseCostInclusive - BaseDiscount,
                  BaseCostExclusive - BaseDiscount + BaseTax)
      End Get
    End Property

#End Region

#Region " BaseTotalExclusive "

    ''' <summary>
    ''' Gets the total exclusive amount pertaining to the purchase line in base currency.
    ''' </summary>
    Public ReadOnly Property BaseTotalExclusive() As Decimal Implements IPurchaseTransactionLine.BaseTotalExclusive
      Get
        Return BaseTotal() - BaseTax
      End Get
    End Property

#End Region

#Region " BaseCostInclusive "

    Public ReadOnly Property BaseCostInclusive() As Decimal Implements IPurchaseTransactionLine.BaseCostInclusive
      Get
        ' For example, 115 / 0.8 = 143.75 in base currency.
        Return Math.Round(CostInclusive / ExchangeRate(), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

#End Region

#Region " BaseUnitCostExclusiveWithDiscount "
    Public ReadOnly Property BaseUnitCostExclusiveWithDiscount() As Decimal
      Get
        ' This value is not rounded. A base unit cost of 125 with 10% gives 112.5.
        Return BaseUnitCostExclusive - (BaseUnitCostExclusive * (DiscountPercentage / 100))
      End Get
    End Property

#End Region

#End Region

#Region " RootParent "
    ''' <summary>
    ''' Gets the purchase transaction.
    ''' </summary>
    Protected ReadOnly Property RootParent() As IPurchaseTransaction Implements IPurchaseTransactionLine.RootParent
      Get
        ' Returns Nothing for a detached line. Nearly every rule below checks this before it reads
        ' header defaults.
        If Not Parent Is Nothing Then
          Return CType(Parent, IPurchaseTransactionLineList).RootParent
        End If
        Return Nothing
      End Get
    End Property

#End Region

    Protected Overridable ReadOnly Property AllowNegativeLines() As Boolean
      Get
        ' Only general ledger lines accept negative quantities by default.
        ' ValidateNegativeQuantity rejects any negative quantity on other lines.
        Return AccountType = PurchaseLineType.GL
      End Get
    End Property

    Public Overridable ReadOnly Property TotalWeight As Mass Implements IPurchaseTransactionLine.TotalWeight
      Get
        ' Returns a zero weight in the header's default inventory mass unit, or in kilograms when
        ' there is no parent or header. Subclasses may override it with a real weight.
        Return If(Parent IsNot Nothing AndAlso CType(Parent, IPurchaseTransactionLineList).RootParent IsNot Nothing,
                  New Mass() With {.Value = 0, .Measure = CType(Parent, IPurchaseTransactionLineList).RootParent.Defaults.IC.MassUnit},
                  New Mass() With {.Value = 0, .Measure = Core.UnitManagement.Enumerations.MassUnit.Kilogram})
      End Get
    End Property

    ''' <summary>
    ''' Works like TotalWeight but for volume, falling back to litres.
    ''' </summary>
    Public Overridable ReadOnly Property TotalVolume As Volume Implements IPurchaseTransactionLine.TotalVolume
      Get
        Return If(Parent IsNot Nothing AndAlso CType(Parent, IPurchaseTransactionLineList).RootParent IsNot Nothing,
                  New Volume() With {.Value = 0, .Measure = CType(Parent, IPurchaseTransactionLineList).RootParent.Defaults.IC.VolumeUnit},
                  New Volume() With {.Value = 0, .Measure = Core.UnitManagement.Enumerations.VolumeUnit.Litre})
      End Get
    End Property

    Public Overridable ReadOnly Property SupplierPartCode As String Implements IPurchaseTransactionLine.SupplierPartCode
      Get
        ' Returns an empty string unless the line is attached and implements IProductDetail.
        ' Otherwise it returns the product's part number for the header supplier.
        Return If(RootParent Is Nothing OrElse Not TypeOf Me Is Inventory.Transaction.IProductDetail, String.Empty,
                  CType(Me, Inventory.Transaction.IProductDetail).ProductDetails.ProductSuppliers.GetSupplierPartNumber(RootParent.Supplier))
      End Get
    End Property

#Region " New or Existing"

    ''' <summary>
    ''' Only product lines with valid product details are repriced. The price is looked up for the
    ''' larger of |QuantityOrder| and |Quantity|, converted to base units and made absolute, and
    ''' credits and returns are flagged. For example, an order quantity of 10 and a quantity of 4 at
    ''' factor 12 look up a price for 120 base units.
    ''' </summary>
    Protected Overridable Sub RefreshCost()
      If TypeOf Me Is Inventory.Transaction.IProductDetail Then
        With CType(Me, Inventory.Transaction.IProductDetail)
          If .ProductDetails.IsValid Then
            Dim prices = .ProductDetails.GetPurchasePrice(OrderSupplierDetails, RootParent.TransactionDate,
                                                         Math.Abs(If(Math.Abs(QuantityOrder) >= Math.Abs(Quantity), QuantityOrder, Quantity) * UnitOfMeasureFactor), UnitOfMeasure,
                                                         UnitOfMeasureFactor, RootParent.Defaults.IC.PurchasePricePrecision,
                                                         ExchangeRate, TaxCode,
                                                         RootParent.TransactionType = TransactionType.PurchaseCredit OrElse
                                                         RootParent.TransactionType = TransactionType.PurchaseReturn, Location)


            ' Engine prices are per base unit, so they are multiplied by the factor. A price of
            ' 2.50 at factor 12 gives 30 per box. When the engine returns 0, the current unit cost
            ' is divided and then multiplied by the factor, which keeps it unchanged. The total is
            ' then Quantity times the unit cost.
            If RootParent.PriceEntryMode = TransactionPriceMode.Exclusive Then
              UnitCostExclusive = If(prices.ExclusiveUnitPrice = 0, UnitCostExclusive / UnitOfMeasureFactor, prices.ExclusiveUnitPrice) * UnitOfMeasureFactor
              CostExclusive = Quantity * UnitCostExclusive
            Else
              UnitCostInclusive = If(prices.InclusiveUnitPrice = 0, UnitCostInclusive / UnitOfMeasureFactor, prices.InclusiveUnitPrice) * UnitOfMeasureFactor
              CostInclusive = Quantity * UnitCostInclusive
            End If
            ' Assigned after the costs because writing UnitCostExclusive triggers
            ' OnPropertyChanged, which sets the pricing method to Custom. Assigning it last lets
            ' the engine's method stand.
            PricingMethod = prices.PricingMethod
          End If
        End With
      End If
    End Sub
    ''' <summary>
    ''' This interface forwarder lets subclasses override the protected RefreshCost.
    ''' </summary>
    Private Sub IPurchaseTransactionLine_RefreshCost() Implements IPurchaseTransactionLine.RefreshCost
      RefreshCost()
    End Sub

    ''' <summary>
    ''' Runs the business rules for a newly created line.
    ''' </summary>
    Public Sub ValidateNewLine() Implements IPurchaseTransactionLine.ValidateNewLine
      ' The rules run in the OnFetch state, so CalculateUnitCost and SetDeliveryDate skip their
      ' recalculations. CalculateTax still runs, because it stops only in the OnUpdate state.
      CheckRules(ValidationRuleState.OnFetch)
    End Sub

    ''' <summary>
    ''' Reached through the interface forwarder below when the header exchange rate changes.
    ''' Subclasses may add further refreshes here.
    ''' </summary>
    Protected Overridable Sub UpdatesForExchangeRateChanged()
      ' Every line's base tax is recalculated at the new rate.
      RecalculateTax()
    End Sub
    Private Sub IPurchaseTransactionLine_UpdatesForExchangeRateChanged() Implements IPurchaseTransactionLine.UpdatesForExchangeRateChanged
      UpdatesForExchangeRateChanged()
    End Sub

    ''' <summary>
    ''' Calls CalculateTax as though TaxCode had changed. That is the one property which bypasses
    ''' the rule's dirty-field exit, so the opposite unit price and cost pair are rebuilt along with
    ''' Tax and BaseTax.
    ''' </summary>
    Private Sub RecalculateTax() Implements IPurchaseTransactionLine.RecalculateTax
      CalculateTax(Me, New Csla.Validation.RuleArgs(_TaxCodeProperty))
    End Sub

    ''' <summary>
    ''' Only tracking lines whose Account, Account2 or Location are dirty call the stored procedure.
    ''' The product passed is Account for IC lines and Account2 otherwise, together with the line's
    ''' current Location.
    ''' </summary>
    Protected Sub DeleteOldTrackingDetails(ByVal transactionType As TransactionType, ByVal transactionLineId As Integer)
      If TypeOf (Me) Is ITrackingTransactionLine Then

        If FieldManager.IsFieldDirty(_AccountProperty) OrElse
            FieldManager.IsFieldDirty(_Account2Property) OrElse
        FieldManager.IsFieldDirty(_LocationProperty) Then

          Dim parameters = New Dictionary(Of String, Object)
          parameters.Add("@TransactionTypeId", transactionType)
          parameters.Add("@TransactionLineId", transactionLineId)
          parameters.Add("@ProductId", If(AccountType() = PurchaseLineType.IC, Account(), Account2))
          parameters.Add("@LocationId", Location)
          Core.Data.ScalarCommand.ExecuteNonQuery("[ic].[deleteTransactionLineTrackingDetails]", parameters, False)

        End If

      End If

    End Sub
    Private Sub IPurchaseTransactionLine_DeleteOldTrackingDetails(ByVal transactionType As TransactionType, ByVal transactionLineId As Integer) Implements IPurchaseTransactionLine.DeleteOldTrackingDetails
      DeleteOldTrackingDetails(transactionType, transactionLineId)
    End Sub

#Region " PopulateLineData "

    ''' <summary>
    ''' All writes happen inside BypassPropertyChecks. This lets properties that CanWriteProperty
    ''' would refuse be set, and it also stops the property rules from running, which is why the
    ''' costs, tax and charge are recomputed explicitly near the end.
    ''' </summary>
    Private Sub PopulateLineData(ByVal source As IPurchaseTransaction, ByVal parentType As Type, ByVal line As IPurchaseTransactionLine) Implements IPurchaseTransactionLine.PopulateLineData

      Using BypassPropertyChecks
        'Account #1 
        Account = line.Account

        'Account #2
        Account2 = line.Account2


        ' The analysis code is copied only when the creditor defaults track analysis codes at some
        ' level.
        If source.Defaults.CR.AnalysisCodeLevel <> TransactionLevelMethod.None Then
          AnalysisCode = line.AnalysisCode
        End If

        ' Job lines take their project from the job, so it is not copied for them.
        If line.AccountType <> PurchaseLineType.JC Then
          If source.Defaults.CR.ProjectLevel <> TransactionLevelMethod.None Then
            Project = line.Project
          End If
        End If

        DeliveryDate = line.DeliveryDate
        Description = line.Description
        Notes = line.Notes

        ' get line details from source
        SourceDocumentId = source.TransactionId
        SourceDocumentNumber = source.TransactionNumber
        SourceDocumentType = source.GetType().Name
        SourceLineId = line.Id
        Location = line.Location

        UnitOfMeasure = line.UnitOfMeasure

        CostCategory = line.CostCategory
        CostCentre = line.CostCentre
        Stage = line.Stage

        'Update all property values from Custom fields
        CopyLineCustomFieldData(line)

        ' Lines created from an order link to that order. Lines created from any other document
        ' inherit the source line's order link, so a delivery and its invoice both point back to
        ' the original order.
        If TypeOf source Is PurchaseOrder Then
          ' update line details for order-linked transactions
          SourceOrderId = source.TransactionId
          SourceOrderLineId = line.Id

          ' Both branches call UpdateTransactedQuantities, which loads only for new lines sourced
          ' from order or invoice lines.
          UpdateTransactedQuantities(line)
        Else
          ' update line 
          SourceOrderId = line.SourceOrderId
          SourceOrderLineId = line.SourceOrderLineId

          UpdateTransactedQuantities(line)

        End If

        ' An invoice raised from a delivery takes the delivery line's QuantityOrdered as its order
        ' quantity. Returns and credits keep their own order quantity, and every other case takes
        ' the source line's Quantity.
        If parentType Is GetType(PurchaseInvoice) AndAlso TypeOf source Is PurchaseDelivery Then

          QuantityOrder = line.QuantityOrdered

        ElseIf Not parentType Is GetType(PurchaseReturn) AndAlso Not parentType Is GetType(PurchaseCredit) Then

          QuantityOrder = line.Quantity

        End If

        ' When copying from a delivery or invoice, the quantity being transacted comes from the
        ' source line. An invoice from a delivery also zeroes the deliver quantity so the goods
        ' are not received twice. A credit from an invoice takes the invoiced and delivered
        ' quantities as its credit and return quantities.
        If TypeOf source Is PurchaseDelivery OrElse TypeOf source Is PurchaseInvoice Then
          Select Case parentType
            Case GetType(PurchaseDelivery)
              QuantityDeliver = line.Quantity
            Case GetType(PurchaseInvoice)
              QuantityInvoice = line.Quantity
              If TypeOf source Is PurchaseDelivery Then
                QuantityDeliver = 0
              End If
            Case GetType(PurchaseCredit)
              If TypeOf source Is PurchaseInvoice Then
                QuantityCredit = line.QuantityInvoiced
                QuantityReturn = line.QuantityDelivered
                'This command triggers recalc of Total
                PropertyHasChanged(_QuantityReturnProperty.Name)
              End If
          End Select
        Else
          Select Case parentType
            Case GetType(PurchaseDelivery)
              QuantityDeliver = 0
            Case GetType(PurchaseInvoice)
              QuantityDeliver = 0
              QuantityInvoice = 0
            Case GetType(PurchaseReturn)
              QuantityReturn = 0
              QuantityBackOrder = 0
            Case GetType(PurchaseCredit)
              QuantityReturn = 0
              QuantityCredit = 0
              QuantityBackOrder = 0
          End Select
        End If
        ' A line raised from a requisition orders exactly the requisitioned quantity, except on
        ' returns and credits.
        If Not parentType Is GetType(PurchaseReturn) AndAlso Not parentType Is GetType(PurchaseCredit) AndAlso TypeOf source Is PurchaseRequisition Then
          QuantityOrder = line.Quantity
        End If

        TaxCode = line.TaxCode
        Charge = line.Charge

        ' update the unit costs
        UnitCostExclusive = line.UnitCostExclusive

        UnitCostInclusive = line.UnitCostInclusive

        If TypeOf source Is PurchaseRequisition Then

          If PricingMethod() = PricingMethod.SpecialPrice AndAlso line.UnitCostExclusive < UnitCostExclusive Then
            UnitCostExclusive = line.UnitCostExclusive
          ElseIf PricingMethod() <> PricingMethod.SpecialPrice AndAlso line.UnitCostExclusive <> 0 Then
            UnitCostExclusive = line.UnitCostExclusive
          End If
        End If
        ' The totals are rebuilt from the copied unit costs and this line's quantity, because the
        ' cost rules do not run while property checks are bypassed.
        CostExclusive = UnitCostExclusive * Quantity
        CostInclusive = UnitCostInclusive * Quantity

        DiscountPercentage = line.DiscountPercentage

        ' update the pricing method
        PricingMethod = line.PricingMethod


        ' recalculate the taxes
        RecalculateTax()

        ' For example, a source charge of 50 over a quantity of 5 gives a unit charge of 10. The
        ' charge for this line is then 10 times its own quantity, so 3 gives 30.
        LoadProperty(_UnitChargeProperty, line.Charge.SafeDivide(line.Quantity, 0))
        Charge = UnitCharge * Quantity

      End Using
    End Sub

    ''' <summary>
    ''' This should be implemented at source line level only
    ''' </summary>
    ''' <param name="template"></param>
    ''' <param name="line"></param>
    ''' <remarks></remarks>
    Private Sub TemplatePopulateLineData(ByVal template As PurchaseTemplate, ByVal line As PurchaseTemplateLine, ByVal currency As CurrencyDetailInfo, ByVal dfAnalysisCode As TransactionLevelMethod, ByVal dfProject As TransactionLevelMethod) _
        Implements IPurchaseTransactionLine.TemplatePopulateLineData

      ' Property checks are bypassed so all template values can be written. The quantity copies
      ' below are still guarded by CanWriteProperty, so each line type receives the template
      ' quantity only in the quantity fields it exposes.
      Using BypassPropertyChecks
        'All Lines

        ' The accountType is set when updating the products
        ' We can only set the account after all properties have been disabled/enabled
        Account = line.Account

        Description = line.Description
        Notes = line.Notes


        'Extended properties are copied from the template
        Dim copyExtendedProperty = TryCast(Me, Core.ExtendedProperties.IExtendedProperty)
        ' Template extended properties are copied whenever the line implements IExtendedProperty.
        If copyExtendedProperty IsNot Nothing Then

          copyExtendedProperty.ExtendedProperties().CopyExtendedProperties(line)

        End If

        ' Analysis code and project are taken from the template only when the defaults work by
        ' line and the template line has a non-zero value.
        If dfAnalysisCode = TransactionLevelMethod.ByLine AndAlso line.AnalysisCode() <> 0 Then
          AnalysisCode = line.AnalysisCode
        End If

        If dfProject = TransactionLevelMethod.ByLine AndAlso line.Project() <> 0 Then
          Project = line.Project
        End If

        'Special to Template
        If DiscountPercentage = 0 Then
          ' The header discount of the template applies only when the line has no discount yet. A
          ' non-zero line discount further down overrides both.
          DiscountPercentage = template.DiscountPercentage
        End If

        ' Account #2
        If CanWriteProperty("Account2") Then
          Account2 = line.Account2
        End If

        'Location
        If CanWriteProperty("Location") Then
          Location = line.Location
        End If

        'Unit Of Measure

        If CanWriteProperty("UnitOfMeasure") Then
          UnitOfMeasure = line.UnitOfMeasure()
        End If

        'Quantities
        If CanWriteProperty("QuantityCredit") Then
          QuantityCredit = line.Quantity
        End If

        If CanWriteProperty("QuantityReturn") Then
          QuantityReturn = line.Quantity
        End If

        If CanWriteProperty("QuantityInvoice") Then
          QuantityInvoice = line.Quantity
        End If

        If CanWriteProperty("QuantityDeliver") Then
          QuantityDeliver = line.Quantity
        End If

        If CanWriteProperty("QuantityOrder") Then
          QuantityOrder = line.Quantity
        End If

        'Tax Code

        If SupplierDetails.TaxStatus() = SupplierTaxStatus.Taxable Then

          ' The template tax code is taken only for taxable suppliers. Otherwise the tax code set
          ' by the account rules is kept.
          TaxCode = line.TaxCode

        End If

        ' update costs
        If template.IsFixedPrice OrElse line.AccountType() = PurchaseLineType.GL Then

          If PriceEntryMode() = TransactionPriceMode.Inclusive Then

            ' A template in the same currency is copied directly. A template in base currency is
            ' multiplied by the target's sell rate, so 100 at 0.8 gives 80. A template in another
            ' foreign currency is first divided by that currency's sell rate: 90 / 1.2 = 75 in
            ' base, and then 75 × 0.8 = 60. The unit cost is rounded to 4 decimals and the total
            ' to the template currency decimals between the two steps.
            If template.CurrencyDetails.Id = currency.Id Then
              UnitCostInclusive = line.UnitCostInclusive
              CostInclusive = line.CostInclusive
            ElseIf template.CurrencyDetails.Id = BaseCurrencyDetails.Id Then
              UnitCostInclusive = (line.UnitCostInclusive * currency.SellRate)
              CostInclusive = (line.CostInclusive * currency.SellRate)
            Else
              ' Line currency is in foreign currency
              ' convert other line cost in to base currency
              ' then convert the line cost in to template currency
              Dim templateCurrencyInfo = DetailInfoCache.GetCache().GetObject(Of CurrencyDetailInfo)(template.CurrencyDetails.Id)
              UnitCostInclusive = Math.Round(line.UnitCostInclusive / templateCurrencyInfo.SellRate, 4, MidpointRounding.AwayFromZero) * currency.SellRate
              CostInclusive = Math.Round(line.CostInclusive / templateCurrencyInfo.SellRate, templateCurrencyInfo.Decimals, MidpointRounding.AwayFromZero) * currency.SellRate
            End If

          Else

            ' Uses the same three-way currency conversion, applied to the exclusive prices.
            If template.CurrencyDetails.Id = currency.Id Then
              UnitCostExclusive = line.UnitCostExclusive
              CostExclusive = line.CostExclusive
            ElseIf template.CurrencyDetails.Id = BaseCurrencyDetails.Id Then
              UnitCostExclusive = (line.UnitCostExclusive * currency.SellRate)
              CostExclusive = (line.CostExclusive * currency.SellRate)
            Else
              ' Line currency is in foreign currency
              ' convert other line cost in to base currency
              ' then convert the line cost in to template currency
              Dim templateCurrencyInfo = DetailInfoCache.GetCache().GetObject(Of CurrencyDetailInfo)(template.CurrencyDetails.Id)
              UnitCostExclusive = Math.Round(line.UnitCostExclusive / templateCurrencyInfo.SellRate, 4, MidpointRounding.AwayFromZero) * currency.SellRate
              CostExclusive = Math.Round(line.CostExclusive / templateCurrencyInfo.SellRate, templateCurrencyInfo.Decimals, MidpointRounding.AwayFromZero) * currency.SellRate
            End If

          End If
          ' Fixed-price and ledger lines keep the template's price, so they are marked as
          ' template-priced. Every other line is repriced from the product through RefreshCost.
          PricingMethod = PricingMethod.Template

        Else
          RefreshCost()
        End If

        'Discount
        If line.DiscountPercentage <> 0 Then
          ' A line-level discount overrides any header discount and marks the price as
          ' template-driven.
          DiscountPercentage = line.DiscountPercentage
          PricingMethod = PricingMethod.Template
        End If

      End Using
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Values are matched on Name. Properties the source does not have keep their current values,
    ''' and where the source has duplicate names, the first match wins.
    ''' </summary>
    Private Sub CopyLineCustomFieldData(ByVal source As IPurchaseTransactionLine)

      For Each extendedProp In ExtendedProperties()

        Dim sourceProperty = source.ExtendedProperties().FirstOrDefault(Function(c) c.Name() = extendedProp.Name())

        If sourceProperty IsNot Nothing Then

          extendedProp.ObjectValue = sourceProperty.ObjectValue

        End If

      Next

    End Sub

    ''' <summary>
    ''' Editing the unit exclusive cost or the discount marks the price as Custom through
    ''' LoadProperty, which raises no further notification or rules. The tracking flag set in
    ''' OnPropertyChanging is cleared once the Tracking change has finished.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal propertyName As String)
      If propertyName = _UnitCostExclusiveProperty.Name OrElse propertyName = _DiscountPercentageProperty.Name Then
        LoadProperty(_PricingMethodProperty, PricingMethod.Custom)
      End If
      If TypeOf Me Is ITrackingTransactionLine AndAlso propertyName.Equals("Tracking") Then
        CType(Me, ITrackingTransactionLine).TrackingIsChanging = False
      End If
      MyBase.OnPropertyChanged(propertyName)
    End Sub

    ''' <summary>
    ''' Location is refused once anything has been delivered or invoiced net, or when the line is
    ''' linked to an order line on a document that is not an order. That branch needs an attached
    ''' line whenever SourceOrderLineId is non-zero. Tracking, CostCentre, Stage, CostCategory,
    ''' Charge, UnitOfMeasure and Account2 are always refused at this level, so subclasses must
    ''' override this method to make them editable.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      If propertyName.Equals(_LocationProperty.Name) Then
        If Not QuantityNetDelivered = 0 OrElse Not QuantityNetInvoiced = 0 OrElse (Not SourceOrderLineId = 0 AndAlso CType(Parent, IPurchaseTransactionLineList).RootParent.TransactionType <> TransactionType.PurchaseOrder) Then
          Return False
        End If
      End If
      If propertyName.Equals("Tracking") Then
        Return False
      ElseIf propertyName.Equals(_CostCentreProperty.Name) OrElse
       propertyName.Equals(_StageProperty.Name) OrElse
       propertyName.Equals(_CostCategoryProperty.Name) OrElse
       propertyName.Equals(_ChargeProperty.Name) Then
        Return False
      ElseIf propertyName.Equals(_UnitOfMeasureProperty.Name) Then
        Return False
      ElseIf propertyName.Equals(_Account2Property.Name) Then
        Return False
      Else
        Return MyBase.CanWriteProperty(propertyName)
      End If
    End Function

    ''' <summary>
    ''' Raises the tracking flag before a Tracking change. OnPropertyChanged lowers it again
    ''' afterwards.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanging(ByVal propertyName As String)
      If TypeOf Me Is ITrackingTransactionLine AndAlso propertyName.Equals("Tracking") Then
        CType(Me, ITrackingTransactionLine).TrackingIsChanging = True
      End If
      MyBase.OnPropertyChanging(propertyName)
    End Sub

#Region " Rule Definitions "
    ''' <summary>
    ''' Rules run in ascending priority order. The -5 and -4 gate rules can set StopProcessing to
    ''' halt the later rules for a property. Cost, tax-code and negative-quantity rules run at -1,
    ''' most rules at the default of 0, delivery-date rules at 1, and the gift-card payment check
    ''' last at 15.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

      MyBase.AddBusinessRules()

      'If one of our properties has been changed since the line is presumed processed
      'then no rules should be run, unless the property is in a business exception or
      'is a mandatory property
      For Each prop In FieldManager.GetRegisteredProperties
        ' Every registered property gets both gates. A processed header that does not allow
        ' writing stops all later rules, and a detached line or a new line without an account
        ' stops them too.
        ValidationRules.AddRule(AddressOf PreventValidationRulesWhenProcessed, prop, -5)
        ValidationRules.AddRule(AddressOf IgnoreRulesWithoutParentOrAccount, prop, -4)

      Next

      'Dont validate anything other than the account when it is changed and nothing else.
      ValidationRules.AddRule(AddressOf IgnoreRulesWhenNotDirty, _AccountProperty, -4)
      'Dont validate anything other than the account2 when it is changed and nothing else.
      ValidationRules.AddRule(AddressOf IgnoreRulesWhenNotDirty, _Account2Property, -4)
      'Dont validate anything other than the unit of measure when it is changed and nothing else.
      ValidationRules.AddRule(AddressOf IgnoreRulesWhenNotDirty, _UnitOfMeasureProperty, -4)
      'Dont validate anything other than location when it is changed and nothing else.
      ValidationRules.AddRule(AddressOf IgnoreRulesWhenNotDirty, _LocationProperty, -4)
      'Dont validate anything other than analysis code when it is changed and nothing else.
      ValidationRules.AddRule(AddressOf IgnoreRulesWhenNotDirty, _AnalysisCodeProperty, -4)
      'Dont validate anything other than project when it is changed and nothing else.
      ValidationRules.AddRule(AddressOf IgnoreRulesWhenNotDirty, _ProjectProperty, -4)
      'Dont validate anything other than tax code when it is changed and nothing else.
      ValidationRules.AddRule(AddressOf IgnoreRulesWhenNotDirty, _TaxCodeProperty, -4)

      ' The gift-card payment check runs last for Account, after the account-change rules have
      ' settled the product.
      ValidationRules.AddRule(AddressOf CheckPaymentTypeExists, _AccountProperty, 15)

      ' Tax follows any change to either cost total. It runs at the default priority, after
      ' CalculateUnitCost at -1 has rebuilt the matching pair.
      ValidationRules.AddRule(AddressOf CalculateTax, _CostExclusiveProperty)
      ValidationRules.AddRule(AddressOf CalculateTax, _CostInclusiveProperty)

      ' All four cost properties share CalculateUnitCost, which branches on the property name to
      ' decide which values to derive.
      ValidationRules.AddRule(AddressOf CalculateUnitCost, _UnitCostExclusiveProperty, -1)
      ValidationRules.AddRule(AddressOf CalculateUnitCost, _UnitCostInclusiveProperty, -1)
      ValidationRules.AddRule(AddressOf CalculateUnitCost, _CostExclusiveProperty, -1)
      ValidationRules.AddRule(AddressOf CalculateUnitCost, _CostInclusiveProperty, -1)

      ValidationRules.AddRule(AddressOf TaxCodeRequired, _TaxCodeProperty, -1)
      'Recalculate the tax whenever the tax code or discount changes.
      ValidationRules.AddRule(AddressOf CalculateTax, _TaxCodeProperty)
      ValidationRules.AddRule(AddressOf CalculateTax, _DiscountPercentageProperty)

      ValidationRules.AddRule(AddressOf ProjectRequired, _ProjectProperty)
      ValidationRules.AddRule(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)

      ' Any user change to a unit price or the discount marks the pricing method as Custom.
      ValidationRules.AddRule(AddressOf UpdatePricingMethod, _UnitCostExclusiveProperty)
      ValidationRules.AddRule(AddressOf UpdatePricingMethod, _UnitCostInclusiveProperty)
      ValidationRules.AddRule(AddressOf UpdatePricingMethod, _DiscountPercentageProperty)

      ValidationRules.AddRule(AddressOf HasLicenseValidated, _AccountTypeProperty)

      ' Setup a rule denies the possibility of negative values in the order quantity 
      ValidationRules.AddRule(AddressOf ValidateNegativeQuantity, _QuantityOrderProperty, -1)

      ' Setup a rule denies the possibility of negative values in the deliver quantity 
      ValidationRules.AddRule(AddressOf ValidateNegativeQuantity, _QuantityDeliverProperty, -1)

      ' Setup a rule denies the possibility of negative values in the invoice quantity 
      ValidationRules.AddRule(AddressOf ValidateNegativeQuantity, _QuantityInvoiceProperty, -1)

      ' Setup a rule denies the possibility of negative values in the return quantity 
      ValidationRules.AddRule(AddressOf ValidateNegativeQuantity, _QuantityReturnProperty, -1)

      ' Setup a rule denies the possibility of negative values in the credit quantity 
      ValidationRules.AddRule(AddressOf ValidateNegativeQuantity, _QuantityCreditProperty, -1)

      ' Setup a rule denies the possibility of negative values in the backorder quantity 
      ValidationRules.AddRule(AddressOf ValidateNegativeQuantity, _QuantityBackOrderProperty, -1)

      ' Delivery dates are recomputed after account or location changes, at priority 1, so the
      ' account-change rules at the default priority run first.
      ValidationRules.AddRule(AddressOf SetDeliveryDate, _LocationProperty, 1)
      ValidationRules.AddRule(AddressOf SetDeliveryDate, _AccountProperty, 1)
      ValidationRules.AddRule(AddressOf SetDeliveryDate, _Account2Property, 1)

      ValidationRules.AddRule(AddressOf DeliveryDateValid, _DeliveryDateProperty)

      ValidationRules.AddRule(AddressOf AssignProperDeliveryDate, _AccountTypeProperty, 0)

      ValidationRules.AddRule(AddressOf WarnOnOutstandingOrderLines, _AccountProperty, 1)
      ' Registered on AccountType, which is rechecked whenever Total or Account is checked through
      ' the dependencies declared below.
      ValidationRules.AddRule(AddressOf ZeroValueLineWarning, "AccountType", 0)

      ' Checking Total or Account also re-runs the AccountType rules, which include the license
      ' and zero-value checks. Checking Account2 re-runs them as well. This is how
      ' RefreshLineRules' CheckRules("Total") refreshes the zero-value warning.
      ValidationRules.AddDependentProperty("Total", _AccountTypeProperty.Name)
      ValidationRules.AddDependentProperty(_AccountProperty.Name, _AccountTypeProperty.Name)
      ValidationRules.AddDependentProperty(_Account2Property.Name, _AccountTypeProperty.Name)

    End Sub

    ''' <summary>
    ''' Applies only to saved lines on a processed header that allows writing after processing.
    ''' While the base order quantity has not grown beyond the ordered quantity, later rules for the
    ''' property are skipped unless that property itself is dirty. For example, with
    ''' BaseQuantityOrder 10 and QuantityOrdered 10, an untouched Location is not revalidated. The
    ''' rule always returns True and acts only through StopProcessing.
    ''' </summary>
    Private Shared Function IgnoreRulesWhenNotDirty(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If Not target.IsNew AndAlso target.RootParent?.IsProcessed AndAlso target.RootParent?.AllowWriteAfterProcess Then
        If Math.Abs(target.BaseQuantityOrder()) <= Math.Abs(target.QuantityOrdered()) Then
          If Not (target.FieldManager.IsFieldDirty(target.FieldManager.GetRegisteredProperties().First(Function(prop) prop.Name.Equals(e.PropertyName, StringComparison.CurrentCultureIgnoreCase)))) Then
            e.StopProcessing = True
          End If
        End If
      End If
      Return True
    End Function

    ''' <summary>
    ''' Stops all later rules on a detached line, and on a new line whose account is still 0.
    ''' </summary>
    Private Shared Function IgnoreRulesWithoutParentOrAccount(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      e.StopProcessing = (target.RootParent Is Nothing OrElse (target.Account = 0 AndAlso target.IsNew))
      Return True
    End Function

    ''' <summary>
    ''' Asks the header to recheck its line rules and then rechecks Total, which through the
    ''' dependency also re-runs the AccountType rules. The line must be attached.
    ''' </summary>
    Private Shared Sub RefreshLineRules(ByVal target As T)
      CType(target, PurchaseLine(Of T)).RootParent.CheckLineRules()
      CType(target, CalvefenGeneralBusinessBase(Of T)).CheckRules("Total")
    End Sub

    ''' <summary>
    ''' Requisitions that do not auto-create orders only warn. Once the common location check
    ''' passes, the location must be one of the product's locations that allows purchases.
    ''' </summary>
    Protected Shared Function ValidateLocation(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.RootParent Is Nothing Then Return True
      Dim product As Inventory.ProductDetailInfo = TryCast(target, Inventory.Transaction.IProductDetail)?.ProductDetails()
      If product Is Nothing Then Return True
      ' check the base class function for validity
      Dim valid As Boolean = CommonRules.ValidLocation(target, e)

      If target.RootParent.TransactionType = TransactionType.PurchaseRequisition AndAlso Not target.RootParent.Defaults.CR.AutoCreateOrderFromRequisition Then
        e.Severity = Csla.Validation.RuleSeverity.Warning
      End If

      If valid Then
        ' the location must be a valid location that is not ledger controlled
        If Not product.ProductLocations.Any(Function(obj) obj.Id = target.Location AndAlso obj.AllowPurchases) Then
          e.Description = "A valid location that can be purchased to by the product must be selected"
          valid = False
        End If
      End If

      Return valid

    End Function

    ''' <summary>
    ''' After the common check, the unit must be a buyable unit of the product. If the order
    ''' supplier's product entry names a valid unit, only that unit is accepted. That lookup reads
    ''' RootParent, so the line must be attached.
    ''' </summary>
    Protected Shared Function ValidateUOM(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      Dim product As Inventory.ProductDetailInfo = TryCast(target, Inventory.Transaction.IProductDetail)?.ProductDetails()
      If product Is Nothing Then Return True
      ' check the base class function for validity
      Dim valid As Boolean = CommonRules.ValidUnitOfMeasure(target, e)
      If valid Then
        ' the unit of measure must resolve or it is not valid
        If Not product.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure AndAlso obj.CanBuy) Then
          e.Description = "A valid unit of measure that can be bought must be selected"
          valid = False
        End If
      End If
      'An unknown unit of measure MAY have been selected if the supplier requires a specific unit of measure
      'If a supplier is selected check that it is the selected unit of measure 

      Dim objProductSupplierDetail = product.ProductSuppliers.FirstOrDefault(Function(ps) ps.Id = target.RootParent.OrderSupplier)
      Dim uom = objProductSupplierDetail?.UnitOfMeasure()

      If uom?.IsValid AndAlso uom?.Id <> target.UnitOfMeasure Then
        e.Description = String.Format("This supplier only allows the {0} unit of measure", uom.Code())
        valid = False
      End If

      Return valid

    End Function

    ''' <summary>
    ''' Update the product default any properties that may be effected by a change of product
    ''' </summary>
    Protected Shared Function UpdateProductRelatedProperties(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      ' Runs only on a real property change. The product id in question is Account for IC lines
      ' and Account2 for the others, and nothing is updated unless that id is dirty. A new product
      ' resets the description and both unit costs, so that pricing rules can fill them again.
      If target.RootParent Is Nothing OrElse target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True
      Dim product As Inventory.ProductDetailInfo = TryCast(target, Inventory.Transaction.IProductDetail)?.ProductDetails()
      If product Is Nothing Then Return True
      Dim accountProperty As PropertyInfo(Of Integer) = _AccountProperty
      If target.AccountType <> PurchaseLineType.IC Then accountProperty = _Account2Property

      If target.FieldManager.IsFieldDirty(accountProperty) Then
        target.Description = product.Description()
        target.UnitCostExclusive = 0
        target.UnitCostInclusive = 0

        ' Set location to null value if there is no value in the transaction
        ' It is now only a default
        If target.AccountType <> PurchaseLineType.JS AndAlso target.AccountType <> PurchaseLineType.SV Then

          ' This branch applies when the header has no location. If the product has exactly one
          ' purchasable location, that location is chosen. Otherwise the header location is used
          ' if the product can purchase there, else 0. For example, a header location of 0 with
          ' two purchasable locations leaves the line at 0.
          If Not target.RootParent().Location <> 0 AndAlso product.ProductLocations.Where(Function(obj) obj.AllowPurchases()).Count() = 1 Then
            target.Location = product.ProductLocations().Where(Function(obj) obj.AllowPurchases()).First().Id
          Else
            Dim detail = product.ProductLocations.FirstOrDefault(Function(obj) obj.AllowPurchases() AndAlso obj.Id = target.RootParent.Location())
            target.Location = If(detail Is Nothing, 0, detail.Id)
          End If
        End If


        Dim supProd = product.ProductSuppliers.FirstOrDefault(Function(ps) ps.Id = target.RootParent.OrderSupplier)
        Dim uom = supProd?.UnitOfMeasure()

        ' The unit is chosen in this order: the order supplier's unit when valid, then the
        ' product's base buyable unit, then its last buyable unit, and otherwise 0.
        If uom Is Nothing OrElse Not uom.IsValid Then
          uom = product.ProductUnitOfMeasures.FirstOrDefault(Function(puom) puom.CanBuy AndAlso puom.Base)?.UnitOfMeasureDetails

          If uom Is Nothing Then
            uom = product.ProductUnitOfMeasures.LastOrDefault(Function(obj) obj.CanBuy)?.UnitOfMeasureDetails
          End If

        End If

        target.LoadProperty(_UnitOfMeasureProperty, If(uom Is Nothing, 0, uom.Id()))

        Dim minQty = supProd?.UnitOfMeasureMinimumQuantity()
        ' A supplier unit with a non-zero id always wins. The rules are then checked explicitly,
        ' because LoadProperty does not run them.
        If Not supProd Is Nothing AndAlso supProd.UnitOfMeasure.Id() <> 0 Then target.LoadProperty(_UnitOfMeasureProperty, supProd.UnitOfMeasure.Id())
        target.CheckRules(_UnitOfMeasureProperty)

        ' When there is no supplier entry, the minimum falls back to Decimal.MinValue, so the
        ' quantity is left alone. With a supplier minimum of 6 and a quantity of 1, the quantity
        ' becomes 6.
        If target.Quantity < minQty.GetValueOrDefault(Decimal.MinValue) Then target.Quantity = If(supProd?.UnitOfMeasureMinimumQuantity, 1)

        ' A taxable supplier's own tax code comes first, then the product's purchases tax code,
        ' then the default taxable code. Non-taxable and import suppliers always get their default
        ' codes, and status 0 leaves the tax code untouched.
        Select Case target.SupplierDetails.TaxStatus
          Case CType(0, SupplierTaxStatus)
            'Nothing particular when tax is not associated, yet.
          Case SupplierTaxStatus.Taxable
            If target.SupplierDetails.TaxCode.Id <> 0 Then
              ' Check the source supplier first since it is mostly likely that they
              ' will always charge what they charge and recommend.
              target.TaxCode = target.SupplierDetails.TaxCode.Id
            ElseIf product.PurchasesTaxCodeId = 0 Then
              ' if the tax code is not set, use the default
              target.TaxCode = target.RootParent.Defaults.CR.TaxableTaxCode
            Else
              ' Use the tax code setting of the product
              target.TaxCode = product.PurchasesTaxCodeId
            End If
          Case SupplierTaxStatus.NonTaxable
            'The product does not charge tax so use the default.
            target.TaxCode = target.RootParent.Defaults.CR.NonTaxableTaxCode
          Case SupplierTaxStatus.Import
            'The only tax code that the supplier will charge is the import tax, so set it.
            target.TaxCode = target.RootParent.Defaults.CR.ImportTaxCode
        End Select

      End If

      Return True

    End Function

    ''' <summary>
    ''' Bank and credit card accounts fail with the rule's default severity. On orders, inactive
    ''' accounts and accounts not flagged for purchases produce only a warning once the header is
    ''' processed and the line is saved, and an error otherwise.
    ''' </summary>
    Protected Shared Function ValidateGLAccount(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.RootParent Is Nothing Then Return True
      Dim glAccount As GeneralLedger.AccountDetailInfo = TryCast(target, GeneralLedger.Transaction.IAccountDetail)?.AccountDetails()
      ' return true if property has not been loaded yet
      If glAccount Is Nothing Then Return True
      ' check the base class function for validity
      If Not glAccount.IsValid Then
        e.Description = "This account does not exist"
        Return False
      End If
      'Dont allow the user to select bank or credit card
      If glAccount.AccountType.IsBank Then
        e.Description = "This account is a bank and cannot be used for general ledger line transactions"
        Return False
      ElseIf glAccount.AccountType.IsCreditCard Then
        e.Description = "This account is a credit card and cannot be used for general ledger line transactions"
        Return False
      End If
      'Provide a warning on the use of an inactive account if the transaction is processed and we are saving it.
      If target.RootParent.TransactionType = TransactionType.PurchaseOrder Then
        e.Severity = If(target.RootParent.IsProcessed AndAlso Not target.IsNew, Csla.Validation.RuleSeverity.Warning, Csla.Validation.RuleSeverity.Error)
      End If

      If Not glAccount.IsActive() Then
        e.Description = "This account is inactive"
        Return False
      ElseIf Not glAccount.AllowPurchases() Then
        e.Description = "This account is not flagged for purchase transactions"
        Return False
      End If

      Return True
    End Function
    ''' <summary>
    ''' On a ledger account change, the description comes from the account. The tax code is chosen
    ''' in this order: supplier code, then the account's code, then the default taxable code. Other
    ''' supplier statuses get their defaults.
    ''' </summary>
    Protected Shared Function UpdateGLRelatedProperties(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.RootParent Is Nothing OrElse target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True
      Dim glAccount As GeneralLedger.AccountDetailInfo = TryCast(target, GeneralLedger.Transaction.IAccountDetail)?.AccountDetails()
      If glAccount Is Nothing Then Return True


      If target.FieldManager.IsFieldDirty(_AccountProperty) Then
        target.Description = glAccount.Description()

        Select Case target.SupplierDetails.TaxStatus
          Case CType(0, SupplierTaxStatus)
            'NOTHING NEEDED
          Case SupplierTaxStatus.Taxable
            If target.SupplierDetails.TaxCode.Id <> 0 Then
              'First, take the tax code associated with the supplier record since they will use this
              'vehicle to confirm and charge tax on document.
              target.TaxCode = target.SupplierDetails.TaxCode.Id
            ElseIf glAccount.TaxCodeId() = 0 Then
              ' if the tax code is not set, use the default
              target.TaxCode = target.RootParent.Defaults.CR.TaxableTaxCode
            Else
              ' Use the taxCode setting of the account
              target.TaxCode = glAccount.TaxCodeId()
            End If
          Case SupplierTaxStatus.NonTaxable
            'This supplier's product pricing are explicitly non-taxable.
            target.TaxCode = target.RootParent.Defaults.CR.NonTaxableTaxCode
          Case SupplierTaxStatus.Import
            'There are no codes for the supplier besides the import tax code.
            target.TaxCode = target.RootParent.Defaults.CR.ImportTaxCode
        End Select

      End If

      Return True

    End Function

    ''' <summary>
    ''' Saved lines whose cost centre is unchanged on a processed, non-writable header are left
    ''' alone. A cost centre is required only when the job has any cost centres, and the message
    ''' notes when all of them are blocked. The line is expected to expose job details.
    ''' </summary>
    Protected Shared Function CostCentreRequired(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.RootParent Is Nothing Then Return True
      Dim valid = True
      e.Description = "A cost centre is required"
      'Block warning for changes.
      If Not target.IsNew AndAlso Not target.FieldManager.IsFieldDirty(_CostCentreProperty) AndAlso
         CType(target.RootParent, IProcessable).IsProcessed AndAlso Not target.RootParent.AllowWriteAfterProcess Then Return True
      Dim jobDetail = TryCast(target, JobCosting.Transaction.IJobDetail)?.JobDetails()
      If jobDetail.CostCentres.Any Then
        If jobDetail.CostCentres.All(Function(centre)
                                       Return centre.Blocked()
                                     End Function) Then
          e.Description += ". All cost centres are blocked"
        End If
        valid = target.CostCentre <> 0
      End If
      Return valid
    End Function

    ''' <summary>
    ''' Works like CostCentreRequired, but a stage is required only when the job has stages.
    ''' </summary>
    Protected Shared Function StageRequired(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.RootParent Is Nothing Then Return True
      Dim valid = True
      e.Description = "A stage is required"
      'Block warning for changes.
      If Not target.IsNew AndAlso Not target.FieldManager.IsFieldDirty(_StageProperty) AndAlso
         CType(target.RootParent, IProcessable).IsProcessed AndAlso Not target.RootParent.AllowWriteAfterProcess Then Return True
      Dim jobDetail = TryCast(target, JobCosting.Transaction.IJobDetail)?.JobDetails()
      If jobDetail.Stages.Any Then
        valid = target.Stage <> 0
      End If
      Return valid
    End Function

    ''' <summary>
    ''' Apart from the processed-header exit, a non-zero cost category is always required.
    ''' </summary>
    Protected Shared Function CostCategoryRequired(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.RootParent Is Nothing Then Return True
      Dim valid = True
      e.Description = "A cost category is required"
      'Block warning for changes.
      If Not target.IsNew AndAlso target.FieldManager.IsFieldDirty(_CostCategoryProperty) AndAlso
         CType(target.RootParent, IProcessable).IsProcessed AndAlso Not target.RootParent.AllowWriteAfterProcess Then Return True
      valid = target.CostCategory <> 0
      Return valid
    End Function

    ''' <summary>
    ''' Only a changed cost centre is checked. It must be one of the job's cost centres and must not
    ''' be blocked.
    ''' </summary>
    Protected Shared Function ValidateCostCentre(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If Not target.FieldManager.IsFieldDirty(_CostCentreProperty) Then Return True

      Dim jobDetail = TryCast(target, JobCosting.Transaction.IJobDetail)?.JobDetails()
      If jobDetail Is Nothing Then
        Return True
      End If

      Dim valid As Boolean = CommonRules.ValidCostCentre(target, e)
      Dim objCostCentre = jobDetail.CostCentres.FirstOrDefault(Function(i) i.Id = target.CostCentre)
      If valid AndAlso objCostCentre Is Nothing Then
        e.Description = "This cost centre is not available to this job"
        valid = False
      End If
      If valid AndAlso Not objCostCentre Is Nothing AndAlso objCostCentre.Blocked Then
        e.Description = "This cost centre is blocked"
        valid = False
      End If

      Return valid

    End Function

    ''' <summary>
    ''' Only a changed stage is checked. It must belong to the job and must not be blocked.
    ''' </summary>
    Protected Shared Function ValidateStage(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If Not target.FieldManager.IsFieldDirty(_StageProperty) Then Return True

      Dim jobDetail = TryCast(target, JobCosting.Transaction.IJobDetail)?.JobDetails()
      If jobDetail Is Nothing Then
        Return True
      End If

      Dim valid As Boolean = CommonRules.ValidStage(target, e)
      Dim objStage = jobDetail.Stages.FirstOrDefault(Function(i) i.Id = target.Stage)
      If valid AndAlso objStage Is Nothing Then
        e.Description = "This stage is not available to this job"
        valid = False
      End If
      If valid AndAlso Not objStage Is Nothing AndAlso objStage.Blocked Then
        e.Description = "This stage is blocked"
        valid = False
      End If

      Return valid

    End Function

    ''' <summary>
    ''' The category comes from the detail cache by id. On JC lines, Materials and Labour base
    ''' categories are rejected. On every other line, only the Materials base category is allowed.
    ''' </summary>
    Protected Shared Function ValidateCostCategory(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If Not target.FieldManager.IsFieldDirty(_CostCategoryProperty) Then Return True

      Dim category As JobCosting.CostCategoryDetailInfo = DetailInfoCache.GetCache().GetObject(Of JobCosting.CostCategoryDetailInfo)(target.CostCategory())
      Dim valid As Boolean = CommonRules.ValidCostCategory(target, e)
      If target.AccountType = PurchaseLineType.JC Then
        If valid AndAlso category.BaseCategory = BaseCostCategory.Materials OrElse
                         category.BaseCategory = BaseCostCategory.Labour Then
          e.Description = "A cost category of this type is not allowed on this transaction"
          valid = False
        End If
      Else
        If valid AndAlso category.BaseCategory <> BaseCostCategory.Materials Then
          e.Description = "A cost category of this type is not allowed on this transaction"
          valid = False
        End If
      End If


      Return valid

    End Function

    ''' <summary>
    ''' Update the prices listed based on changes made on tax and job code fields,
    ''' plus update any tax code prices
    ''' </summary>
    Protected Shared Function UpdateJobCharge(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.RootParent Is Nothing OrElse target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True
      Dim jobDetail = TryCast(target, JobCosting.Transaction.IJobDetail)?.JobDetails()
      If jobDetail Is Nothing Then Return True
      Dim itemType = TryCast(target, Inventory.Transaction.IProductDetail)?.ProductDetails()
      Dim category As JobCosting.CostCategoryDetailInfo = DetailInfoCache.GetCache().GetObject(Of JobCosting.CostCategoryDetailInfo)(target.CostCategory)

      If e.PropertyName.Equals(_ChargeProperty.Name) Then
        target.LoadProperty(_UnitChargeProperty, target.Charge.SafeDivide(target.Quantity))
      ElseIf target.SourceOrderLineId = 0 OrElse e.PropertyName.Equals(_CostCategoryProperty.Name) OrElse e.PropertyName.Contains("Cost") Then
        target.LoadProperty(_ChargeProperty, JobCosting.JobDetailInfo.CalculateChargeAmount(category, jobDetail,
                                                                                 Nothing, target.BaseCurrencyDetails,
                                                                                 target.TransactionDate, target.Quantity,
                                                                                 target.Charge().SafeDivide(target.Quantity),
                                                                                 target.BaseCostExclusive, itemType, target.BaseQuantity))

        If target.Quantity = 0 Then
          target.LoadProperty(_UnitChargeProperty, JobCosting.JobDetailInfo.CalculateChargeAmount(category, jobDetail,
                                                                                 Nothing, target.BaseCurrencyDetails,
                                                                                 target.TransactionDate, target.QuantityOrdered,
                                                                                 target.UnitCharge,
                                                                                 target.BaseUnitCostExclusive, itemType, target.QuantityOrdered * target.UnitOfMeasureFactor).SafeDivide(target.QuantityOrdered))
        Else
          target.LoadProperty(_UnitChargeProperty, target.Charge.SafeDivide(target.Quantity))
        End If

      ElseIf target.SourceOrderLineId() <> 0 AndAlso e.PropertyName.StartsWith("Quantity") Then

        target.LoadProperty(_ChargeProperty, Math.Round(target.UnitCharge * target.Quantity, target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

      End If

      Return True
    End Function

    Protected Shared Function StopOrdersValidated(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If target.RootParent Is Nothing OrElse target.RootParent?.AutoGeneratedTransaction Then Return True

      Dim jobDetail = TryCast(target, JobCosting.Transaction.IJobDetail)?.JobDetails()

      If jobDetail Is Nothing Then Return True

      If jobDetail.StopOrders AndAlso target.SourceOrderLineId = 0 Then
        If Not jobDetail.HoldReason.Trim() = String.Empty Then
          e.Description = String.Format("Job is flagged to stop orders! {0} Reason: {1}", Environment.NewLine, jobDetail.HoldReason)
        Else
          e.Description = "Job is flagged to stop orders!"
        End If
        Return False

      ElseIf jobDetail.StopCosts AndAlso target.RootParent.TransactionType <> TransactionType.PurchaseOrder AndAlso target.RootParent.TransactionType <> TransactionType.PurchaseRequisition Then
        If Not jobDetail.HoldReason.Trim() = String.Empty Then
          e.Description = String.Format("Job is flagged to stop costs! {0} Reason: {1}", Environment.NewLine, jobDetail.HoldReason)
        Else
          e.Description = "Job is flagged to stop costs!"
        End If
        Return False
      End If

      Return True

    End Function

    ''' <summary>
    ''' Uses the job update without copying the job description, leaving the description to the
    ''' product rules.
    ''' </summary>
    Protected Shared Function UpdateJobStockRelatedProperties(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      Return UpdateJobRelatedProperties(target, e, False)
    End Function

    Protected Shared Function UpdateJobCostRelatedProperties(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      Return UpdateJobRelatedProperties(target, e, True)
    End Function

    ''' <summary>
    ''' Acts only when the job account changes. It loads the project from the job and picks the tax
    ''' code from the supplier first, then from the taxable default, since job lines have no tax
    ''' code of their own. A single unblocked stage or cost centre is selected automatically; for
    ''' example, stages A (blocked) and B give B.
    ''' </summary>
    Private Shared Function UpdateJobRelatedProperties(ByVal target As T, ByVal e As Csla.Validation.RuleArgs, ByVal UseDescription As Boolean) As Boolean
      If target.RootParent Is Nothing OrElse target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True
      Dim jobDetail = TryCast(target, JobCosting.Transaction.IJobDetail)?.JobDetails()
      'Job might be null before this rule is fully processed
      If jobDetail Is Nothing Then Return True

      If target.FieldManager.IsFieldDirty(_AccountProperty) Then

        If UseDescription Then target.Description = jobDetail.Description()
        target.LoadProperty(_ProjectProperty, jobDetail.ProjectId())

        Select Case target.SupplierDetails.TaxStatus
          Case CType(0, SupplierTaxStatus)
            'NOTHING NEEDED
          Case SupplierTaxStatus.Taxable
            If target.SupplierDetails.TaxCode.Id <> 0 Then
              'First, take the tax code associated with the supplier record since they will use this
              'vehicle to confirm and charge tax on document.
              target.TaxCode = target.SupplierDetails.TaxCode.Id
            Else
              target.TaxCode = target.RootParent.Defaults.CR.TaxableTaxCode
            End If
          Case SupplierTaxStatus.NonTaxable
            'This supplier's product pricing are explicitly non-taxable.
            target.TaxCode = target.RootParent.Defaults.CR.NonTaxableTaxCode
          Case SupplierTaxStatus.Import
            'There are no codes for the supplier besides the import tax code.
            target.TaxCode = target.RootParent.Defaults.CR.ImportTaxCode
        End Select

        If jobDetail.Stages.Where(Function(obj) obj.Blocked = False).Count = 1 Then _
         target.LoadProperty(_StageProperty, jobDetail.Stages.First(Function(obj) obj.Blocked = False).Id)

        If jobDetail.CostCentres.Where(Function(obj) obj.Blocked = False).Count = 1 Then _
         target.LoadProperty(_CostCentreProperty, jobDetail.CostCentres.First(Function(obj) obj.Blocked = False).Id)

      End If

      Return True

    End Function

    ''' <summary>
    ''' Reads the property named in the rule arguments by late binding, so it can be registered on
    ''' any numeric property. Only 0 and 1 pass.
    ''' </summary>
    Protected Shared Function MaximumQuantity(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      Dim propValue As Decimal = Convert.ToDecimal(CallByName(target, e.PropertyName, CallType.Get))

      e.Description = "Quantity must be 0 or 1"
      Return propValue = 1 OrElse propValue = 0

    End Function

    ''' <summary>
    ''' On a fixed asset change, the asset's description is copied. The tax code comes from the
    ''' supplier first, then the taxable default, and other supplier statuses get their defaults.
    ''' </summary>
    Protected Shared Function UpdateFixedAssetRelatedProperties(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.RootParent Is Nothing OrElse target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True

      Dim asset = TryCast(target, FixedAssets.Transaction.IFixedAssetDetail)?.FixedAssetDetails()

      If asset Is Nothing Then Return True

      If target.FieldManager.IsFieldDirty(_AccountProperty) Then
        target.Description = asset.Description()

        Select Case target.SupplierDetails.TaxStatus
          Case CType(0, SupplierTaxStatus)
            'NOTHING NEEDED
          Case SupplierTaxStatus.Taxable
            If target.SupplierDetails.TaxCode.Id <> 0 Then
              'First, take the tax code associated with the supplier record since they will use this
              'vehicle to confirm and charge tax on document.
              target.TaxCode = target.SupplierDetails.TaxCode.Id
            Else
              target.TaxCode = target.RootParent.Defaults.CR.TaxableTaxCode
            End If
          Case SupplierTaxStatus.NonTaxable
            'This supplier's product pricing are explicitly non-taxable.
            target.TaxCode = target.RootParent.Defaults.CR.NonTaxableTaxCode
          Case SupplierTaxStatus.Import
            'There are no codes for the supplier besides the import tax code.
            target.TaxCode = target.RootParent.Defaults.CR.ImportTaxCode
        End Select

      End If

      Return True

    End Function

    ''' <summary>
    ''' Fails when another line on the same header, with a different Id, is a fixed asset line for
    ''' the same asset. Every header line is cast to T, so the lines must all share this line class.
    ''' </summary>
    Protected Shared Function DuplicateFixedAssetLines(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If target.RootParent Is Nothing Then Return True

      e.Description = "Cannot have duplicate fixed asset lines"
      Return Not target.RootParent.Lines.Cast(Of T).ToList().Any(Function(obj)
                                                                   If obj.AccountType = PurchaseLineType.FA AndAlso
                                                                      obj.Account = target.Account Then
                                                                     Return obj.Id <> target.Id
                                                                   End If
                                                                   Return False
                                                                 End Function)
    End Function

    ''' <summary>
    ''' Lines linked to an order line are exempt. For non-product lines the lookup yields Nothing,
    ''' which If treats as False. A positive order quantity for a product that stops purchase orders
    ''' is an error, but only a warning on requisitions.
    ''' </summary>
    Protected Shared Function CheckStopPurchaseOrder(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

      Dim currentTransactionType? As TransactionType = target.RootParent?.TransactionType
      If target.SourceOrderLineId() <> 0 Then Return True
      Dim stopOrderQty? As Boolean = ((target.QuantityForOrder > 0) AndAlso (TryCast(target, Inventory.Transaction.IProductDetail)?.ProductDetails.StopPurchaseOrders))
      If stopOrderQty Then
        e.Severity = If(currentTransactionType = TransactionType.PurchaseRequisition, Csla.Validation.RuleSeverity.Warning, Csla.Validation.RuleSeverity.Error)
        e.Description = "This product does not allow new purchase orders"
        Return False
      End If
      Return True
    End Function

    ''' <summary>
    ''' Reprices only attached lines that were not created from a source document. It does so when
    ''' the line is new, or when an account, the unit of measure or the location changed.
    ''' </summary>
    Protected Shared Function UpdateProductCostProperties(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True
      If target.Parent IsNot Nothing AndAlso target.SourceDocumentId = 0 AndAlso
      (target.IsNew OrElse e.PropertyName.StartsWith("Account") OrElse
       e.PropertyName.Equals(_UnitOfMeasureProperty.Name) OrElse e.PropertyName.Equals(_LocationProperty.Name)) Then
        target.RefreshCost()
      End If
      Return True

    End Function

    ''' <summary>
    ''' Sums the stock moved by the other lines of the same product (Account for IC, Account2 for
    ''' SP) at the given location, counting only lines whose LineNo is at least lineNo. The default
    ''' of -1 includes every line. Each line contributes (deliver + return) × factor, negated on
    ''' deliveries and invoices. For example, on a delivery, a line delivering 5 at factor 2 gives
    ''' -10. A detached line returns 0.
    ''' </summary>
    Protected Function GetStockUsedForLocation(ByVal locationId As Integer,
                                               Optional ByVal lineNo As Integer = -1) As Decimal

      If RootParent Is Nothing Then Return Nothing

      Dim sign As Integer = If(RootParent.TransactionType = TransactionType.PurchaseDelivery OrElse
               RootParent.TransactionType = TransactionType.PurchaseInvoice, -1, 1)

      Return CType(RootParent.TransactionLines, IEnumerable(Of T)).Where(
                   Function(obj)
                     Return (obj.Id <> Id AndAlso obj.LineNo >= lineNo AndAlso obj.Location = locationId AndAlso
                             ((obj.AccountType = PurchaseLineType.IC AndAlso obj.Account = Account OrElse
                              (obj.AccountType = PurchaseLineType.SP AndAlso obj.Account2 = Account2))))
                   End Function).ToList.Sum(Function(obj As T)
                                              Return Math.Round((obj.QuantityDeliver + obj.QuantityReturn) *
                                                       obj.UnitOfMeasureFactor * sign, 4, MidpointRounding.AwayFromZero)
                                            End Function)

    End Function

    ''' <summary>
    ''' Checks only positive order quantities on product lines, and only when the line is new or the
    ''' property is dirty. When the order supplier has a valid unit, the quantity must be a multiple
    ''' of the break (10 with a break of 4 leaves 2 and fails, while 12 passes) and must reach the
    ''' supplier minimum.
    ''' </summary>
    Protected Shared Function ValidateSupplierOrderQuantity(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      Dim product As Inventory.ProductDetailInfo = TryCast(target, Inventory.Transaction.IProductDetail)?.ProductDetails()
      If product Is Nothing OrElse target.RootParent Is Nothing OrElse target.QuantityForOrder <= 0 Then Return True
      If target.IsNew OrElse target.FieldManager.IsFieldDirty(target.FieldManager.GetRegisteredProperties().First(Function(p) p.Name = e.PropertyName)) Then
        '  Check that the quantity order reaches any product supplier break values
        Dim objProductSupplierDetail = product.ProductSuppliers.FirstOrDefault(Function(ps) ps.Id = target.RootParent.OrderSupplier)
        If objProductSupplierDetail?.UnitOfMeasure().IsValid() Then

          If target.QuantityForOrder() Mod objProductSupplierDetail.UnitOfMeasureQuantityBreak.Value <> 0 Then

            e.Description = "Quantity ordered does not meet quantity break value"
            Return False
          End If

          If target.QuantityForOrder() < objProductSupplierDetail.UnitOfMeasureMinimumQuantity.Value Then
            e.Description = "Quantity ordered does not meet minimum quantity required to be purchased"
            Return False
          End If

        End If
      End If

      Return True
    End Function

    ''' <summary>
    ''' Runs last for Account. Buying a gift-card product requires the debtors defaults to have an
    ''' active gift-card payment type.
    ''' </summary>
    Private Shared Function CheckPaymentTypeExists(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      ' Validation method to check that a payment type has been set-up to 
      '  stock gift cards if purchasing in DebtorsDefaults

      Dim product As Inventory.ProductDetailInfo = TryCast(target, Inventory.Transaction.IProductDetail)?.ProductDetails
      If product?.IsGiftCard AndAlso target.RootParent?.Defaults.DR.GiftCardPaymentExists = False Then
        e.Description = "Debtors defaults does not contain an active payment type for gift cards"
        Return False
      End If

      Return True
    End Function

    ''' <summary>
    ''' Missing requests fail. Inactive requests are only a warning once the header is processed and
    ''' the line is saved, and an error otherwise.
    ''' </summary>
    Protected Shared Function ValidateServiceRequest(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      ' just return true if property has not been loaded yet
      If target.RootParent Is Nothing AndAlso Not target.IsNew AndAlso Not target.FieldManager.IsFieldDirty(_AccountProperty) Then Return True

      Dim request As Service.ServiceRequestDetailInfo = TryCast(target, Service.Transaction.IServiceRequestDetail)?.ServiceRequestDetails

      If request Is Nothing Then Return True

      ' check the base class function for validity

      If Not request.IsValid Then
        e.Description = "This service request does not exist"
        Return False
      End If

      If Not request.Active() Then
        Dim root = target.RootParent
        e.Severity = If(root.IsProcessed AndAlso Not target.IsNew, Csla.Validation.RuleSeverity.Warning, Csla.Validation.RuleSeverity.Error)
        e.Description = "This service request is inactive"
        Return False
      End If
      Return True
    End Function

    ''' <summary>
    ''' On a service request change, the tax code is set from the supplier code or the taxable
    ''' default. Non-taxable and import suppliers get their defaults.
    ''' </summary>
    Protected Shared Function UpdateServiceRequestRelatedProperties(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.RootParent Is Nothing OrElse target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True
      If target.FieldManager.IsFieldDirty(_AccountProperty) Then

        Select Case target.SupplierDetails.TaxStatus
          Case CType(0, SupplierTaxStatus)
            'NOTHING NEEDED
          Case SupplierTaxStatus.Taxable
            If target.SupplierDetails.TaxCode.Id <> 0 Then
              'First, take the tax code associated with the supplier record since they will use this
              'vehicle to confirm and charge tax on document.
              target.TaxCode = target.SupplierDetails.TaxCode.Id
            Else
              target.TaxCode = target.RootParent.Defaults.CR.TaxableTaxCode
            End If
          Case SupplierTaxStatus.NonTaxable
            'This supplier's product pricing are explicitly non-taxable.
            target.TaxCode = target.RootParent.Defaults.CR.NonTaxableTaxCode
          Case SupplierTaxStatus.Import
            'There are no codes for the supplier besides the import tax code.
            target.TaxCode = target.RootParent.Defaults.CR.ImportTaxCode
        End Select

      End If

      Return True

    End Function

    ''' <summary>
    ''' Editing Charge resets UnitCharge. Unlinked lines are priced from the product's sales price
    ''' for the request's service item, customer and priority. When that price is 0, the existing
    ''' unit charge per base unit is used instead, and then the price's discount is applied; for
    ''' example, 10 × 3 = 30, and a discount value of 0.1 gives 27. On linked lines, a quantity
    ''' change scales UnitCharge, and a zero quantity zeroes the charge.
    ''' </summary>
    Protected Shared Function UpdateCharge(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.RootParent Is Nothing OrElse target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True
      If e.PropertyName.Equals(_ChargeProperty.Name) Then
        target.LoadProperty(_UnitChargeProperty, target.Charge.SafeDivide(target.Quantity))
      ElseIf target.SourceOrderLineId = 0 Then
        Dim itemType = TryCast(target, Inventory.Transaction.IProductDetail)?.ProductDetails()

        Dim request = TryCast(target, Service.Transaction.IServiceRequestDetail)?.ServiceRequestDetails()
        Dim priceInfo As PricingEngine.PriceInfo = itemType.GetSalesPrice(request.ServiceItem(), request.Customer(), request.Priority(), target.RootParent.TransactionDate,
                Math.Abs(target.Quantity()) * target.UnitOfMeasureFactor(), 0, target.RootParent.Defaults.IC.SalesPricePrecision,
                target.RootParent.Defaults.DR.AlwaysUseSpecialPrices(), target.ExchangeRate(), target.TaxCode())
        Dim amt As Decimal = If(priceInfo.ExclusiveUnitPrice <> 0, priceInfo.ExclusiveUnitPrice, (target.UnitCharge.SafeDivide(target.UnitOfMeasureFactor)))

        target.Charge = Math.Round(amt * target.UnitOfMeasureFactor * target.Quantity(), target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
        target.Charge = target.Charge - (target.Charge * priceInfo.DiscountPercentage())

      ElseIf e.PropertyName.StartsWith("Quantity") Then
        If target.Quantity() <> 0 Then
          target.LoadProperty(_ChargeProperty, Math.Round(target.UnitCharge * target.Quantity(), target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
        Else
          target.LoadProperty(_ChargeProperty, 0)
        End If
      End If

      Return True

    End Function

    ''' <summary>
    ''' Runs first (priority -5) on every property. A processed header that does not allow writing
    ''' stops every later rule, while a detached line passes through, because the null-conditional
    ''' result counts as False.
    ''' </summary>
    Private Shared Function PreventValidationRulesWhenProcessed(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If CType(target.RootParent, IProcessable)?.IsProcessed AndAlso Not target.RootParent?.AllowWriteAfterProcess Then e.StopProcessing = True
      Return True

    End Function

    ''' <summary>
    ''' Applies only to fixed asset lines. A lookup query searches the order lines for an
    ''' outstanding line with the same asset, and a match gives a warning rather than an error.
    ''' </summary>
    Protected Shared Function WarnOnOutstandingOrderLines(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      ' Check that line is Fixed Asset transaction line and that it is not already
      ' used for the same Fixed Asset on another transaction
      If target.AccountType() = PurchaseLineType.FA Then
        e.Severity = Csla.Validation.RuleSeverity.Warning
        e.Description = "There is already an outstanding order for this fixed asset"
        Return Not Core.Data.ScalarCommand.RecordExists(
          String.Format("SELECT NULL FROM [cr].[PurchaseOrderLine] WHERE IsLineOutstanding = 1 AND FixedAssetId = {0} AND PurchaseOrderId <> {1}",
            target.Account, target.Id))
      End If
      Return True
    End Function

    ''' <summary>
    ''' Credits and returns always carry the header's transaction date as the delivery date. Other
    ''' document types keep whatever the delivery date rules set.
    ''' </summary>
    Private Shared Function AssignProperDeliveryDate(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.Parent Is Nothing Then Return True
      If target.RootParent.TransactionType <> TransactionType.PurchaseCredit AndAlso
         target.RootParent.TransactionType <> TransactionType.PurchaseReturn Then
        Return True
      End If
      target.LoadProperty(_DeliveryDateProperty, CType(target.Parent, IPurchaseTransactionLineList).RootParent.TransactionDate)
      Return True
    End Function

    ''' <summary>
    ''' Processed headers skip the tax code check, so historic lines with retired codes still load.
    ''' </summary>
    Private Shared Function TaxCodeRequired(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.Parent IsNot Nothing AndAlso CType(target.RootParent, IProcessable).IsProcessed Then
        Return True
      End If
      Return CommonRules.ValidTaxCode(target, e)
    End Function

    ''' <summary>
    ''' Lines that are detached, have a zero quantity or no account, or sit on a processed header
    ''' are not checked. Otherwise a zero Total raises a warning naming the line number.
    ''' </summary>
    Private Shared Function ZeroValueLineWarning(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.Parent Is Nothing OrElse target.Quantity = 0 OrElse target.Account = 0 Then
        Return True
      End If

      If target.Parent IsNot Nothing AndAlso CType(target.RootParent, IProcessable).IsProcessed Then Return True

      If target.Total = 0 Then
        e.Description = String.Format("The value of line {0} is zero", target.LineNo)
        e.Severity = Csla.Validation.RuleSeverity.Warning
        Return False
      End If

      Return True
    End Function

    ''' <summary>
    ''' Processed headers skip the check. Each account type needs the matching module right, JS
    ''' lines need both job and inventory rights, and any other type always fails.
    ''' </summary>
    Private Shared Function HasLicenseValidated(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.Parent IsNot Nothing AndAlso CType(target.RootParent, IProcessable).IsProcessed Then
        Return True
      End If
      If e.PropertyName = _AccountTypeProperty.Name Then
        Select Case target.AccountType
          Case PurchaseLineType.GL
            If Not LicenseRights.ModuleRights.HasGeneralLedgerMaintenance Then
              e.Description = "A general ledger line cannot be used as you do not have license rights to do so"
              Return False
            End If
          Case PurchaseLineType.IC
            If Not LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
              e.Description = "An inventory ledger line cannot be used as you do not have license rights to do so"
              Return False
            End If
          Case PurchaseLineType.JC
            If Not LicenseRights.ModuleRights.HasJobLedgerMaintenance Then
              e.Description = "An job costing ledger line cannot be used as you do not have license rights to do so"
              Return False
            End If
          Case PurchaseLineType.JS
            If Not LicenseRights.ModuleRights.HasJobLedgerMaintenance Then
              e.Description = "An job costing ledger line cannot be used as you do not have license rights to do so"
              Return False
            End If
            If Not LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
              e.Description = "An inventory ledger line cannot be used as you do not have license rights to do so"
              Return False
            End If
          Case PurchaseLineType.FA
            If Not LicenseRights.ModuleRights.HasFixedAssetLedgerMaintenance Then
              e.Description = "A fixed asset line cannot be used as you do not have license rights to do so"
              Return False
            End If
          Case PurchaseLineType.SV
            If Not LicenseRights.ModuleRights.HasServiceModule Then
              e.Description = "A service line cannot be used as you do not have license rights to do so"
              Return False
            End If
          Case PurchaseLineType.SP
            If Not LicenseRights.ModuleRights.HasStructuredStock Then
              e.Description = "A stuctured product line cannot be used as you do not have license rights to do so"
              Return False
            End If
          Case Else
            e.Description = "An unknown ledger line cannot be used as you do not have license rights to do so"
            Return False
        End Select
      End If
      Return True
    End Function

#Region " Update Cost Fields "

    ''' <summary>
    ''' Rebuilds both totals from the unit prices at the supplier decimals. For example, 3 × 19.999
    ''' = 59.997, which becomes 60.00. Detached lines are untouched.
    ''' </summary>
    Protected Shared Function QuantityChanged(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True

      If target.SupplierDetails IsNot Nothing Then
        target.LoadProperty(_CostExclusiveProperty, Math.Round(target.Quantity * target.UnitCostExclusive, target.SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
        target.LoadProperty(_CostInclusiveProperty, Math.Round(target.Quantity * target.UnitCostInclusive, target.SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
      End If
      Return True

    End Function

    ''' <summary>
    ''' Skipped while saving and on detached lines. OrigTax starts at Decimal.MinValue when the Tax
    ''' field has never been loaded, so the first calculation always counts as a change and
    ''' refreshes the line rules.
    ''' </summary>
    Protected Friend Shared Function CalculateTax(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If target.RuleState = ValidationRuleState.OnUpdate OrElse target.RootParent Is Nothing Then Return True

      ' Recalculate the tax
      If target.SupplierDetails IsNot Nothing Then
        Dim OrigTax As Decimal = If(Not target.FieldManager.FieldExists(_TaxProperty), Decimal.MinValue, target.Tax)

        ' For any trigger other than TaxCode, tax is recomputed only when the triggering property
        ' is dirty. RecalculateTax uses this to force a full recalculation.
        If e.PropertyName <> _TaxCodeProperty.Name AndAlso Not target.FieldManager.IsFieldDirty(
          target.FieldManager.GetRegisteredProperties().First(Function(prop) prop.Name.Equals(e.PropertyName))) Then
          Return True
        End If

        ' A tax-code change rebuilds the opposite price. In exclusive mode, the unit inclusive
        ' price is the unit exclusive price plus tax at 28 decimals, rounded to the purchase price
        ' precision; with a code whose tax on 100 is 15, that gives 115. In inclusive mode, the
        ' unit exclusive price is the inclusive price less its tax, and the cost total follows.
        If e.PropertyName = _TaxCodeProperty.Name Then  'If TaxCode Changes
          If target.PriceEntryMode = TransactionPriceMode.Exclusive Then
            target.LoadProperty(_UnitCostInclusiveProperty,
              Math.Round(target.UnitCostExclusive + CalculateExclusiveTax(target.UnitCostExclusive, target.TaxCode,
                                                28).TotalTax, target.RootParent.Defaults.IC.PurchasePricePrecision, MidpointRounding.AwayFromZero))
            target.LoadProperty(_CostInclusiveProperty, Math.Round(target.UnitCostInclusive * target.Quantity, target.SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
          Else
            target.LoadProperty(_UnitCostExclusiveProperty,
              (target.UnitCostInclusive - CalculateInclusiveTax(target.UnitCostInclusive, target.TaxCode,
                                                28).TotalTax))
            target.LoadProperty(_CostExclusiveProperty, Math.Round(target.UnitCostExclusive * target.Quantity, target.SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
          End If
        End If

        ' Document tax is taken on quantity × unit price less the discount, rounded to the
        ' supplier decimals; for example, 4 × 25 - 10 = 90 is taxed. The tax is taken as exclusive
        ' or inclusive according to the price mode.
        If target.PriceEntryMode = TransactionPriceMode.Exclusive Then
          target.vTaxResult = CalculateExclusiveTax(((target.Quantity * target.UnitCostExclusive) - target.Discount), target.TaxCode, target.SupplierDetails.Group.Currency.Decimals)
        Else
          target.vTaxResult = CalculateInclusiveTax(((target.Quantity * target.UnitCostInclusive) - target.Discount), target.TaxCode, target.SupplierDetails.Group.Currency.Decimals)
        End If
        target.LoadProperty(_TaxProperty, target.vTaxResult.TotalTax)


        ' Base tax repeats the calculation with the unit price divided by the rate and the base
        ' discount. At a rate of 0.8, 4 × 31.25 - 12.50 = 112.50 is taxed. This leaves vTaxResult
        ' holding the base breakdown that TaxPostings uses.
        If target.PriceEntryMode = TransactionPriceMode.Exclusive Then
          target.vTaxResult = CalculateExclusiveTax(((target.Quantity * target.UnitCostExclusive.SafeDivide(target.ExchangeRate)) - target.BaseDiscount), target.TaxCode, target.BaseCurrencyDetails.Decimals)
        Else

          target.vTaxResult = CalculateInclusiveTax(((target.Quantity * target.UnitCostInclusive.SafeDivide(target.ExchangeRate)) - target.BaseDiscount), target.TaxCode, target.BaseCurrencyDetails.Decimals)
        End If

        target.LoadProperty(_BaseTaxProperty, target.vTaxResult.TotalTax)

        ' The line and header rules are refreshed when the tax moved, and also when it is zero, so
        ' the zero-value warning stays current.
        If OrigTax <> target.Tax OrElse target.Tax = 0 Then
          RefreshLineRules(target)
        End If
      End If

      Return True

    End Function

    ''' <summary>
    ''' Both the update and fetch states are skipped, so loading a line never rewrites its stored
    ''' costs.
    ''' </summary>
    Private Shared Function CalculateUnitCost(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

      ' don't bother changing anything if we're updating
      ' as the fields may have been altered directly
      ' through the database
      If target.RuleState = ValidationRuleState.OnUpdate OrElse target.RuleState = ValidationRuleState.OnFetch Then Return True

      If target.SupplierDetails IsNot Nothing Then
        ' A change to the unit inclusive price rebuilds the inclusive total and then runs the tax
        ' recalculation, which as a TaxCode-style pass also rebuilds the exclusive pair.
        If e.PropertyName = _UnitCostInclusiveProperty.Name Then

          target.LoadProperty(_CostInclusiveProperty, Math.Round(target.Quantity * target.UnitCostInclusive, target.SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))

          ' recalculate tax since we're using inclusive prices
          target.RecalculateTax()

        ElseIf e.PropertyName = _UnitCostExclusiveProperty.Name Then

          target.LoadProperty(_CostExclusiveProperty, Math.Round(target.Quantity * target.UnitCostExclusive, target.SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))

          ' recalculate tax since we're using exclusive prices
          target.RecalculateTax()


        ElseIf e.PropertyName = _CostExclusiveProperty.Name Then
          ' With a zero quantity, the amount entered as the total is taken as the unit price and
          ' the total goes back to 0; entering 50 gives a unit price of 50 and a total of 0.
          ' Otherwise the unit price is the total divided by the quantity, so 100 / 4 = 25.
          If target.Quantity = 0 Then
            target.LoadProperty(_UnitCostExclusiveProperty, target.CostExclusive)
            target.LoadProperty(_CostExclusiveProperty, 0)
          Else
            target.LoadProperty(_UnitCostExclusiveProperty, target.CostExclusive.SafeDivide(target.Quantity))
          End If
          ' The inclusive total is rebuilt from the exclusive total plus its tax at the supplier
          ' currency's decimals. The unit inclusive cost follows from that total, or with a zero
          ' quantity from the unit exclusive cost plus its tax.
          target.LoadProperty(_CostInclusiveProperty, target.CostExclusive + CalculateExclusiveTax(target.CostExclusive, target.TaxCode, target.SupplierDetails.Group.Currency.Decimals).TotalTax)
          target.LoadProperty(_UnitCostInclusiveProperty, If(target.Quantity = 0, target.UnitCostExclusive + CalculateExclusiveTax(target.UnitCostExclusive, target.TaxCode, 28).TotalTax, target.CostInclusive.SafeDivide(target.Quantity)))
          ' The totals and tax inputs changed outside the normal setters, so the line and header
          ' rules are rechecked.
          RefreshLineRules(target)

        ElseIf e.PropertyName = _CostInclusiveProperty.Name Then

          ' Mirrors the exclusive case, so 115 with a quantity of 5 gives a unit inclusive price
          ' of 23. The exclusive unit price and total are derived by removing inclusive tax.
          If target.Quantity = 0 Then
            target.LoadProperty(_UnitCostInclusiveProperty, target.CostInclusive)
            target.LoadProperty(_CostInclusiveProperty, 0)
          Else
            target.LoadProperty(_UnitCostInclusiveProperty, target.CostInclusive.SafeDivide(target.Quantity))
          End If
          target.LoadProperty(_CostExclusiveProperty, target.CostInclusive - CalculateInclusiveTax(target.CostInclusive, target.TaxCode, target.SupplierDetails.Group.Currency.Decimals).TotalTax)
          target.LoadProperty(_UnitCostExclusiveProperty, target.UnitCostInclusive - CalculateInclusiveTax(target.UnitCostInclusive, target.TaxCode, 28).TotalTax)
          RefreshLineRules(target)

        End If
      End If
      Return True

    End Function

#End Region

    ''' <summary>
    ''' Unlinked SP lines pass outside updates. Otherwise the rule passes when the line is linked to
    ''' an order line or has a non-zero order quantity.
    ''' </summary>
    Protected Shared Function QuantityOrderRequired(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      e.Description = "An order quantity is required"
      'Break From Rules so standing data unprocessed cost lines can still be updated
      Return If(target.AccountType = PurchaseLineType.SP AndAlso target.RuleState <> ValidationRuleState.OnUpdate AndAlso
            target.SourceOrderLineId = 0, True, target.SourceOrderLineId <> 0 OrElse target.QuantityOrder() <> 0)
    End Function

    ''' <summary>
    ''' The invoice quantity is limited to |order| - |invoiced| + |credited|. For example, an order
    ''' of 10 with 6 invoiced and 1 credited allows at most 5.
    ''' </summary>
    Protected Shared Function ValidateQuantityInvoiced(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.Parent IsNot Nothing AndAlso CType(target.RootParent, IProcessable).IsProcessed Then
        Return True
      End If
      If Math.Abs(target.QuantityInvoice) > Math.Abs(target.QuantityOrder) - Math.Abs(target.QuantityInvoiced) + Math.Abs(target.QuantityCredited) Then
        e.Description = "Quantity invoiced cannot be greater than the quantity ordered less what has been invoiced"
        Return False
      End If

      Return True

    End Function

    ''' <summary>
    ''' The deliver quantity is limited to |order| - |delivered| + |returned|. For example, 10
    ''' ordered, 8 delivered and 2 returned allows 4.
    ''' </summary>
    Protected Shared Function ValidateQuantityDelivered(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.Parent IsNot Nothing AndAlso CType(target.RootParent, IProcessable).IsProcessed Then
        Return True
      End If
      If Math.Abs(target.QuantityDeliver) > Math.Abs(target.QuantityOrder) - Math.Abs(target.QuantityDelivered) + Math.Abs(target.QuantityReturned) Then
        e.Description = "Quantity delivered cannot be greater than the quantity ordered less what has been delivered."
        Return False
      End If

      Return True

    End Function

    ''' <summary>
    ''' Stock taken out by the line (returned, or delivered as a negative quantity) may not exceed
    ''' what is on hand at its location, unless the product allows negative stock, when it only
    ''' warns if the defaults ask for it.
    ''' </summary>
    Protected Shared Function ValidateStockOnHand(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      ' For example, returning 5 base units when 3 are on hand gives 3 - 5 < 0, so the rule fails.
      ' The available amount in the message is shown in the line's unit: 36 on hand at factor 12
      ' reads as 3.00.
      If target.RootParent Is Nothing OrElse CType(target.RootParent, IProcessable).IsProcessed Then Return True
      Dim product = TryCast(target, Inventory.Transaction.IProductDetail)?.ProductDetails
      If product Is Nothing OrElse Not product.IsValid OrElse Not product.IsDiminishingStock Then Return True
      If product.AllowNegativeStock AndAlso Not target.RootParent.Defaults.IC.WarnOnNegativeStockMovement Then Return True

      Dim baseOut As Decimal = target.BaseQuantityReturn - target.BaseQuantityDeliver
      If baseOut <= 0D Then Return True

      Dim stockOnHand As Decimal = product.GetStockOnHand(target.Location)
      If stockOnHand - baseOut >= 0D Then Return True

      If product.AllowNegativeStock Then
        e.Severity = Csla.Validation.RuleSeverity.Warning
        e.Description = String.Format("Stock will go into negative ({0:0.00##} available)", stockOnHand.SafeDivide(target.UnitOfMeasureFactor))
      Else
        e.Description = String.Format("Stock will go into negative and is not allowed ({0:0.00##} available).", stockOnHand.SafeDivide(target.UnitOfMeasureFactor))
      End If
      Return False
    End Function

    ''' <summary>
    ''' Skipped on processed headers that do not allow writing, and when the header's validation is
    ''' overridden. The order quantity must cover both net invoiced and net delivered; for example,
    ''' 8 invoiced and 1 credited needs an order of at least 7.
    ''' </summary>
    Protected Shared Function ValidateQuantityOrdered(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.Parent IsNot Nothing AndAlso
         (CType(target.RootParent, IProcessable).IsProcessed AndAlso Not CType(target.Parent, IPurchaseTransactionLineList).RootParent.AllowWriteAfterProcess OrElse CType(target.Parent, IPurchaseTransactionLineList).RootParent.ValidationOverridden()) Then Return True

      If Math.Abs(target.QuantityOrder) < (Math.Abs(target.QuantityInvoiced) - Math.Abs(target.QuantityCredited)) OrElse
         Math.Abs(target.QuantityOrder) < (Math.Abs(target.QuantityDelivered) - Math.Abs(target.QuantityReturned)) Then
        e.Description = "Quantity ordered cannot be less than the total invoiced or total delivered quantity"
        Return False
      End If
      Return True
    End Function

    Protected Shared Function ValidateQuantityReturned(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.Parent IsNot Nothing AndAlso
       (CType(target.RootParent, IProcessable).IsProcessed OrElse
        CType(target.Parent, IPurchaseTransactionLineList).RootParent.AutoGeneratedTransaction) Then Return True
      If target.SourceOrderLineId > 0 AndAlso Math.Abs(target.QuantityReturn) > (Math.Abs(target.QuantityDelivered) - Math.Abs(target.QuantityReturned)) Then
        e.Description = "Quantity return cannot be greater than the quantity delivered less what has been returned."
        Return False
      End If

      Return True

    End Function

    ''' <summary>
    ''' Linked lines need ordered + backorder - return to cover net invoiced less this credit. For
    ''' example, 10 + 0 - 2 = 8 against (9 - 1) - 0 = 8 passes.
    ''' </summary>
    Protected Shared Function ValidateQuantityBackOrdered(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.Parent IsNot Nothing AndAlso CType(target.RootParent, IProcessable).IsProcessed Then
        Return True
      End If
      If target.SourceOrderLineId > 0 AndAlso
         (Math.Abs(target.QuantityOrdered) + Math.Abs(target.QuantityBackOrder)) - Math.Abs(target.QuantityReturn) < (Math.Abs(target.QuantityInvoiced) - Math.Abs(target.QuantityCredited)) - Math.Abs(target.QuantityCredit) Then
        e.Description = "Quantity backordered cannot be less than the total invoiced less what has been credited"
        Return False
      End If

      Return True

    End Function

    ''' <summary>
    ''' Account changes matter only on IC lines, and Account2 changes only on JS, SV and SP lines.
    ''' Lead time comes from the supplier's days to deliver, or else from the product location's
    ''' lead time. A non-zero lead time gives the transaction date plus that many days, but never
    ''' earlier than the header date: day 1 + 10 gives day 11, which beats a header on day 5. A zero
    ''' lead time uses the header date.
    ''' </summary>
    Protected Shared Function SetDeliveryDate(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If e.PropertyName = _AccountProperty.Name AndAlso target.AccountType() <> PurchaseLineType.IC Then Return True
      If e.PropertyName = _Account2Property.Name AndAlso target.AccountType() <> PurchaseLineType.JS AndAlso
       target.AccountType() <> PurchaseLineType.SV AndAlso target.AccountType() <> PurchaseLineType.SP Then Return True

      If target.RootParent Is Nothing OrElse
              target.RuleState() = ValidationRuleState.OnUpdate OrElse target.RuleState() = ValidationRuleState.OnFetch Then
        Return True
      End If
      If target.RootParent.TransactionType = TransactionType.PurchaseInvoice OrElse
              target.RootParent.TransactionType = TransactionType.PurchaseOrder OrElse
              target.RootParent.TransactionType = TransactionType.PurchaseDelivery OrElse
              target.RootParent.TransactionType = TransactionType.PurchaseRequisition Then

        Dim product As Inventory.ProductDetailInfo = TryCast(target, Inventory.Transaction.IProductDetail)?.ProductDetails()
        If product IsNot Nothing Then

          Dim objSuppProduct = product.ProductSuppliers.FirstOrDefault(Function(ps) ps.Supplier.Id = target.RootParent.Supplier)
          Dim nullableLeadTime As Decimal? = objSuppProduct?.DaysToDeliver
          If Not nullableLeadTime.HasValue Then nullableLeadTime = (CType(target, Inventory.Transaction.IProductDetail).ProductDetails.ProductLocations.FirstOrDefault(Function(pl) pl.Id = target.Location)?.LeadTime).GetValueOrDefault()

          If nullableLeadTime <> 0 Then
            Dim leadTime As Decimal = nullableLeadTime.GetValueOrDefault()
            Dim dateDelivery As DateTime = target.TransactionDate.AddDays(Convert.ToDouble(leadTime))
            target.LoadProperty(_DeliveryDateProperty, If(dateDelivery.CompareTo(target.HeaderDeliveryDate) <= 0, target.HeaderDeliveryDate, dateDelivery))
            Return True
          Else
            target.LoadProperty(_DeliveryDateProperty, target.HeaderDeliveryDate)
          End If
        End If

      End If
      Return True

    End Function

    ''' <summary>
    ''' On unprocessed, non-requisition headers that force projects by line, every line except JC
    ''' and JS lines needs a project. The common project check then runs on the value.
    ''' </summary>
    Private Shared Function ProjectRequired(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If target.Parent IsNot Nothing AndAlso
         Not CType(target.RootParent, IProcessable).IsProcessed AndAlso
         CType(target.Parent, IPurchaseTransactionLineList).RootParent.TransactionType <> TransactionType.PurchaseRequisition AndAlso
         CType(target.Parent, IPurchaseTransactionLineList).RootParent.Defaults.CR.ForceProject AndAlso
        CType(target.Parent, IPurchaseTransactionLineList).RootParent.Defaults.CR.ProjectLevel = TransactionLevelMethod.ByLine Then

        If target.AccountType <> PurchaseLineType.JC AndAlso
           target.AccountType <> PurchaseLineType.JS AndAlso
           target.Project = 0 Then
          e.Description = "A project is required"
          Return False

        End If

      End If

      Return CommonRules.ValidProject(target, e)
    End Function

    ''' <summary>
    ''' On unprocessed, non-requisition headers that force analysis codes by line, every line except
    ''' JC lines needs a code. The common supplier analysis code check then runs.
    ''' </summary>
    Private Shared Function AnalysisCodeRequired(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If target.Parent IsNot Nothing AndAlso
         Not CType(target.RootParent, IProcessable).IsProcessed AndAlso
         CType(target.Parent, IPurchaseTransactionLineList).RootParent.TransactionType <> TransactionType.PurchaseRequisition AndAlso
         CType(target.Parent, IPurchaseTransactionLineList).RootParent.Defaults.CR.ForceAnalysisCode AndAlso
         CType(target.Parent, IPurchaseTransactionLineList).RootParent.Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByLine AndAlso
         target.AccountType <> PurchaseLineType.JC AndAlso
         target.AnalysisCode = 0 Then
        e.Description = "An analysis code is required"
        Return False
      End If

      Return CommonRules.ValidSupplierAnalysisCode(target, e)
    End Function

    ''' <summary>
    ''' Runs only on real property changes on unprocessed headers, and marks the pricing method as
    ''' Custom.
    ''' </summary>
    Private Shared Function UpdatePricingMethod(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If target.Parent IsNot Nothing AndAlso
         CType(target.RootParent, IProcessable).IsProcessed Then Return True

      If target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True

      target.PricingMethod = PricingMethod.Custom

      Return True
    End Function

    ''' <summary>
    ''' Passes when all quantities are zero or positive. Otherwise only lines that allow negatives
    ''' go on, and an all-non-positive set passes. For a mixed set, the credit, return and
    ''' back-order quantities must share the sign of the ordered quantity. For example, a ledger
    ''' line ordered at 5 with a credit of -2 fails.
    ''' </summary>
    Protected Shared Function ValidateNegativeQuantity(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If Not target.Parent Is Nothing AndAlso
         CType(target.RootParent, IProcessable).IsProcessed AndAlso
         Not CType(target.Parent, IPurchaseTransactionLineList).RootParent.AllowWriteAfterProcess Then Return True


      If target.QuantityOrder >= 0 AndAlso
             target.QuantityDeliver >= 0 AndAlso
             target.QuantityInvoice >= 0 AndAlso
             target.QuantityReturn >= 0 AndAlso
             target.QuantityCredit >= 0 AndAlso
             target.QuantityOrdered >= 0 AndAlso
             target.QuantityBackOrder >= 0 AndAlso
             target.QuantityInvoiced >= 0 AndAlso
             target.QuantityDelivered >= 0 AndAlso
             target.QuantityReturned >= 0 AndAlso
             target.QuantityCredited >= 0 AndAlso
             target.QuantityBackOrdered >= 0 Then

        ' All quantities are zero or positive, nothing further to check

      Else

        If Not target.AllowNegativeLines() Then
          e.Description = "This line does not allow negative quantities"
          Return False
        End If

        If target.QuantityOrder <= 0 AndAlso
             target.QuantityDeliver <= 0 AndAlso
             target.QuantityInvoice <= 0 AndAlso
             target.QuantityReturn <= 0 AndAlso
             target.QuantityCredit <= 0 AndAlso
             target.QuantityBackOrder <= 0 AndAlso
             target.QuantityOrdered <= 0 Then
          ' All zero or negative.
          Return True

        End If


        If target.QuantityOrdered > 0 Then
          If target.QuantityCredit < 0 OrElse
                 target.QuantityReturn < 0 OrElse
                 target.QuantityBackOrder < 0 Then

            e.Description = "All quantites must be positve"
            Return False
          End If

        End If

        If target.QuantityOrdered < 0 Then
          If target.QuantityCredit > 0 OrElse
                target.QuantityReturn > 0 OrElse
                target.QuantityBackOrder > 0 Then

            e.Description = "All quantities must be negative"
            Return False
          End If
        End If

      End If


      Return True

    End Function

    ''' <summary>
    ''' Takes the interface rather than T, so any purchase line type can register it.
    ''' </summary>
    Protected Shared Function Account2Required(ByVal target As IPurchaseTransactionLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      e.Description = "A value is required"
      Return target.Account2 <> 0

    End Function

    ''' <summary>
    ''' Skipped on processed, non-writable headers and on credits, requisitions and returns.
    ''' Otherwise the date must pass MinDateAttribute, whose message becomes the rule text. A
    ''' detached line fails.
    ''' </summary>
    Private Shared Function DeliveryDateValid(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.Parent IsNot Nothing Then
        Dim Header = CType(target.Parent, IPurchaseTransactionLineList).RootParent()

        If (CType(Header, IProcessable).IsProcessed AndAlso Not Header.AllowWriteAfterProcess) OrElse
           Header.TransactionType = TransactionType.PurchaseCredit OrElse
          Header.TransactionType = TransactionType.PurchaseRequisition OrElse
          Header.TransactionType = TransactionType.PurchaseReturn Then Return True

        Dim ValidDateAttribute As New MinDateAttribute
        Dim testObject As Object = target.DeliveryDate()

        If Not ValidDateAttribute.IsValid(testObject) Then
          e.Description = ValidDateAttribute.ErrorMessage
          Return False
        End If
        Return True
      End If
      Return False
    End Function

#End Region

#Region " Constructors "
    ''' <summary>
    ''' Setting DisableIEditableObject makes the CSLA IEditableObject methods do nothing, so data
    ''' binding's BeginEdit and CancelEdit do not snapshot or roll back this line.
    ''' </summary>
    Protected Sub New()

      ' prevent direct creation
      ' use DataPortal or a specialization
      DisableIEditableObject = True

    End Sub

    ''' <summary>
    ''' Seeds the project, analysis code, order link, delivery date and extended properties from the
    ''' source line before the base creation runs.
    ''' </summary>
    Protected Overloads Sub Child_Create(ByVal source As IPurchaseTransactionLine)
      LoadProperty(_ProjectProperty, source.Project)
      LoadProperty(_AnalysisCodeProperty, source.AnalysisCode)
      LoadProperty(_SourceOrderIdProperty, source.SourceOrderId)
      LoadProperty(_DeliveryDateProperty, source.DeliveryDate)
      LoadProperty(_ExtendedPropertiesProperty, source.ExtendedProperties.Clone())

      MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' Passing True suppresses the PropertyChanged event that marking dirty would otherwise raise.
    ''' </summary>
    Friend Sub MarkAsDirty() Implements Core.Transaction.ITransactionLine.MarkAsDirty
      MarkDirty(True)
    End Sub

    ''' <summary>
    ''' The base line does no processing of its own.
    ''' </summary>
    Public Overridable Sub DoProcess() Implements Core.Transaction.ITransactionLine.DoProcess

    End Sub

    ''' <summary>
    ''' Clones the line, gives it a new Id, clears the transacted quantities and source links, marks
    ''' it new and runs the new-line rules. The clone is therefore an unlinked line ready to be
    ''' added to another document.
    ''' </summary>
    Public Overridable Function Copy() As Core.Transaction.ITransactionLine Implements Core.Transaction.ITransactionLine.Copy
      Dim line As T = Clone()

      line.LoadProperty(_IdProperty, GetNextId())
      line.LoadProperty(_QuantityDeliveredProperty, 0)
      line.LoadProperty(_QuantityOrderedProperty, 0)
      line.LoadProperty(_QuantityCreditedProperty, 0)
      line.LoadProperty(_QuantityReturnedProperty, 0)
      line.LoadProperty(_QuantityInvoicedProperty, 0)
      line.LoadProperty(_SourceDocumentIdProperty, 0)
      line.LoadProperty(_SourceDocumentNumberProperty, String.Empty)
      line.LoadProperty(_SourceDocumentTypeProperty, String.Empty)
      line.LoadProperty(_SourceLineIdProperty, 0)
      line.LoadProperty(_SourceOrderIdProperty, 0)
      line.LoadProperty(_SourceOrderLineIdProperty, 0)
      line.MarkNew()
      line.ValidateNewLine()

      Return line
    End Function

    ''' <summary>
    ''' Only new lines sourced from an order line or an invoice line inherit the transacted totals.
    ''' Any other source leaves them at zero.
    ''' </summary>
    Protected Overridable Sub UpdateTransactedQuantities(ByVal source As IPurchaseTransactionLine)
      If IsNew AndAlso TypeOf source Is PurchaseOrderLine Then

        LoadProperty(_QuantityOrderedProperty, source.QuantityOrdered)
        LoadProperty(_QuantityDeliveredProperty, source.QuantityDelivered)
        LoadProperty(_QuantityInvoicedProperty, source.QuantityInvoiced)
        LoadProperty(_QuantityReturnedProperty, source.QuantityReturned)
        LoadProperty(_QuantityCreditedProperty, source.QuantityCredited)

      ElseIf IsNew AndAlso TypeOf source Is PurchaseInvoiceLine Then

        LoadProperty(_QuantityOrderedProperty, source.QuantityOrdered)
        LoadProperty(_QuantityDeliveredProperty, source.QuantityDelivered)
        LoadProperty(_QuantityInvoicedProperty, source.QuantityInvoiced)
        LoadProperty(_QuantityReturnedProperty, source.QuantityReturned)
        LoadProperty(_QuantityCreditedProperty, source.QuantityCredited)

      End If
    End Sub

    Private Sub IPurchaseTransactionLine_UpdateTransactedQuantities(ByVal source As IPurchaseTransactionLine) Implements IPurchaseTransactionLine.UpdateTransactedQuantities
      UpdateTransactedQuantities(source)
    End Sub

#End Region

#Region " IPurchaseTransaction "
    ''' <summary>
    ''' The base line exposes no location list; product subclasses override this.
    ''' </summary>
    Protected Overridable ReadOnly Property Locations() As Inventory.ProductLocationDetailInfoList Implements IPurchaseTransactionLine.Locations
      Get
        ' return null by default
        Return Nothing
      End Get
    End Property

#End Region

#Region "IC and SP Common"

#Region " BaseLandedCost "
    ''' <summary>
    ''' The landed cost is divided by the rate only when the header uses foreign-currency landed
    ''' cost, so 80 at 0.8 gives 100. Otherwise it is taken as already in base currency, and it is
    ''' rounded to 4 decimals either way.
    ''' </summary>
    Public ReadOnly Property BaseLandedCost() As Decimal Implements IPurchaseTransactionLine.BaseLandedCost
      Get
        Return Math.Round(LandedCost / If(Parent IsNot Nothing AndAlso CType(Parent, IPurchaseTransactionLineList).RootParent.UseForeignCurrencyLandedCost, ExchangeRate, 1), 4, MidpointRounding.AwayFromZero)
      End Get
    End Property
#End Region


#Region " LandedCost "
    ''' <summary>
    ''' Has no setter; the value is only read through GetProperty here.
    ''' </summary>
    Protected Shared ReadOnly _LandedCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LandedCost, "LandedCost")
    ''' <summary>
    ''' Gets a value that indicates the Landed Cost
    ''' </summary>
    Public ReadOnly Property LandedCost() As Decimal Implements IPurchaseTransactionLine.LandedCost
      Get
        Return GetProperty(_LandedCostProperty)
      End Get
    End Property
#End Region

#Region " LandedCharge "
    ''' <summary>
    ''' Has no setter; the value is only read through GetProperty here.
    ''' </summary>
    Protected Shared ReadOnly _LandedChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LandedCharge, "LandedCharge")
    ''' <summary>
    ''' Gets a value that indicates the Landed Charge
    ''' </summary>
    Public ReadOnly Property LandedCharge() As Decimal Implements IPurchaseTransactionLine.LandedCharge
      Get
        Return GetProperty(_LandedChargeProperty)
      End Get
    End Property

#End Region

#End Region

#Region " CloneAsNew "

    ''' <summary>
    ''' Marks the line new first and then gives it a new Id. It clears every source link, including
    ''' the sales order line, and resets the transacted quantities.
    ''' </summary>
    Protected Overridable Sub CloneAsNew()

      ' mark this as a new object to indicate that it
      ' hasn't yet been inserted into the database
      MarkNew()

      LoadProperty(_IdProperty, GetNextId())

      ' remove any source info
      LoadProperty(_SourceDocumentIdProperty, 0)
      LoadProperty(_SourceDocumentNumberProperty, String.Empty)
      LoadProperty(_SourceDocumentTypeProperty, String.Empty)
      LoadProperty(_SourceLineIdProperty, 0)
      LoadProperty(_SourceOrderIdProperty, 0)
      LoadProperty(_SourceOrderLineIdProperty, 0)
      LoadProperty(_SourceSalesOrderLineIdProperty, 0)

      LoadProperty(_QuantityOrderedProperty, 0)
      LoadProperty(_QuantityDeliveredProperty, 0)
      LoadProperty(_QuantityInvoicedProperty, 0)
      LoadProperty(_QuantityReturnedProperty, 0)
      LoadProperty(_QuantityCreditedProperty, 0)

      'clear the tracking line's collections when cloning as a new object
      If TypeOf Me Is ITrackingTransactionLine Then


        ' For tracking lines, the first public property of type TransactionLineTracking is found
        ' by reflection, and its serial and lot number collections are emptied so the clone
        ' carries no tracking.
        Dim trackingProperty As PropertyInfo = Me.GetType().GetProperties().First(Function(obj) obj.PropertyType Is GetType(TransactionLineTracking))

        If Not (trackingProperty Is Nothing) Then


          If (CType(trackingProperty.GetValue(Me, Nothing), TrackingBase(Of TransactionLineTracking))) IsNot Nothing Then

            CType(trackingProperty.GetValue(Me, Nothing), TrackingBase(Of TransactionLineTracking)).SerialNumbers.Clear()
            CType(trackingProperty.GetValue(Me, Nothing), TrackingBase(Of TransactionLineTracking)).LotNumbers.Clear()

          End If

        End If

      End If

    End Sub

    ''' <summary>
    ''' This interface forwarder lets subclasses override the protected CloneAsNew.
    ''' </summary>
    Private Sub ICloneAsNew_CloneAsNew() Implements Core.ICloneAsNew.CloneAsNew
      CloneAsNew()
    End Sub

#End Region


#End Region

  End Class


End Namespace
