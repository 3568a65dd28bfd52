' Implements a job credit transaction as a CSLA business object whose header values live in
' registered properties and whose amounts are summed from its JobCreditLine list.
' Transaction-currency amounts become base-currency amounts by dividing by ExchangeRate, and base
' figures from the job are multiplied by it. Validation rules load job and customer details,
' refresh the exchange rate and push header defaults onto the lines. A credit is usually seeded
' from a JobCostedInvoice or JobPreInvoice through AddSourceDocument. DoProcess saves it as posted
' and loads the invoice offset, which the debtor, job and general ledger posting members then
' read.
Imports Csla
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Primitive
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Debtors.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation

Namespace JobCosting.Transaction

  ''' <summary>
  ''' Represents a <see cref="TransactionType.JobCredit">Job Credit</see> within Vision.
  ''' </summary>
  <Serializable> _
  Partial Public NotInheritable Class JobCredit
    Inherits CalvefenTransactionBase(Of JobCredit, JobCreditLineList, JobCreditLine)
    Implements IForeignExchange, ITransactionDocument, IExtendedProperty
#Region "Class Data"

    ''' <summary>
    ''' Last TaxEngine result from CalculateRetentionTax. That rule computes the foreign result
    ''' first and then overwrites it with the base-currency result, so RetentionTaxPosting reads
    ''' base figures. The rule also checks its TotalTax to detect that a retention which used to
    ''' carry tax has dropped to zero.
    ''' </summary>
    Private vRetentionTaxResult As New TaxEngine.TaxResult
    ''' <summary>
    ''' Registered property descriptors that back every header value in the CSLA field manager.
    ''' Values set through SetProperty pass CanWriteProperty and fire the rules attached in
    ''' AddBusinessRules. Values set through LoadProperty bypass both, which is why fetch and the
    ''' source-document copy use LoadProperty for most fields.
    ''' </summary>
    Private Shared ReadOnly _AgingDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.AgingDate)
    Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
    Private Shared ReadOnly _BaseRetentionTaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.BaseRetentionTax)
    Private Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Country)
    Private Shared ReadOnly _CustomerDetailsProperty As PropertyInfo(Of CustomerDetailInfo) = RegisterProperty(Of CustomerDetailInfo)(Function(c) c.CustomerDetails)
    Private Shared ReadOnly _CustomerNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerName)
    Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Customer)
    Private Shared ReadOnly _DeliveryAddressIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DeliveryAddressId)
    Private Shared ReadOnly _DeliveryAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DeliveryAddress)
    Private Shared ReadOnly _ExchangeRateIsFixedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ExchangeRateIsFixed)
    Private Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExchangeRate)
    Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(c) c.ExtendedProperties)
    Private Shared ReadOnly _HeadOfficeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HeadOffice)
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _InstructionsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Instructions)
    Private Shared ReadOnly _InvoiceOffsetProperty As PropertyInfo(Of SalesOffset) = RegisterProperty(Of SalesOffset)(Function(c) c.InvoiceOffset)
    Private Shared ReadOnly _JobDetailsProperty As PropertyInfo(Of JobDetailInfo) = RegisterProperty(Of JobDetailInfo)(Function(c) c.JobDetails)
    Private Shared ReadOnly _JobProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Job)
    Private Shared ReadOnly _LinesExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyTemplateItemInfoList) = RegisterProperty(Of ExtendedPropertyTemplateItemInfoList)(Function(c) c.LinesExtendedProperties)
    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
    Private Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostCode)
    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
    Private Shared ReadOnly _RetentionAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RetentionAmount)
    Private Shared ReadOnly _RetentionCommittedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.RetentionCommitted)
    ''' <summary>
    ''' Nullable because a credit whose retention is not committed has no due date. The
    ''' RetentionDueDate getter hides any stored value in that case.
    ''' </summary>
    Private Shared ReadOnly _RetentionDueDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.RetentionDueDate)
    Private Shared ReadOnly _RetentionTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RetentionTaxCode)
    Private Shared ReadOnly _RetentionTaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RetentionTax)
    Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
    Private Shared ReadOnly _SourceTransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceTransactionId)
    Private Shared ReadOnly _SourceTransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.SourceTransactionType)
    Private Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.State)
    Private Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Street)
    Private Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suburb)
    Private Shared ReadOnly _TaxNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxNumber)
    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)

#End Region
#Region " Business Properties "

    ''' <summary>
    ''' The <see cref="JobCreditLine">Job Credit</see>'s Identifier
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements IExtendedProperty.ParentID
      Get
        ' Also serves as the parent key for the extended property list loaded in DataPortal_Create
        ' and DataPortal_Fetch.
        Return GetProperty(_IdProperty)
      End Get
    End Property

    ''' <summary>
    ''' The type of the transaction which was used to generate this transaction
    ''' </summary>
    Public ReadOnly Property SourceTransactionType() As TransactionType
      Get
        Return GetProperty(_SourceTransactionTypeProperty)
      End Get
    End Property

    ''' <summary>
    ''' The ID of the transaction which was used to generate this transaction
    ''' </summary>
    Public ReadOnly Property SourceTransactionId() As Integer
      Get
        Return GetProperty(_SourceTransactionIdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Gets the Job Credit's Job ID
    ''' </summary>
    Public ReadOnly Property Job() As Integer
      Get
        Return GetProperty(_JobProperty)
      End Get
    End Property

    ''' <summary>
    ''' Gets the Job Credit's job details
    ''' </summary>
    Public ReadOnly Property JobDetails() As JobDetailInfo
      Get
        ' Cached details are loaded on first use, when the cache is Nothing (for example after
        ' ClearJobDetails), or when the cached Id no longer matches Job. For example, if Job
        ' changes from 12 to 15, the cached details with Id 12 are replaced. Many computed
        ' properties (Project, retention figures, InvoicedToDate) go through this getter.
        If Not FieldManager.FieldExists(_JobDetailsProperty) OrElse ReadProperty(_JobDetailsProperty) Is Nothing OrElse ReadProperty(_JobDetailsProperty).Id <> Job Then LoadProperty(_JobDetailsProperty, JobDetailInfo.GetObject(Job))
        Return GetProperty(_JobDetailsProperty)
      End Get
    End Property

    ''' <summary>
    ''' The ID of the Customer to which the Job Credit was addressed.
    ''' </summary>
    Public ReadOnly Property Customer() As Integer
      Get
        Return GetProperty(_CustomerProperty)
      End Get
    End Property

    ''' <summary>
    ''' Not writable through CanWriteProperty. DataPortal_Fetch loads it by comparing Customer with
    ''' the HeadOffice value of the job's customer details.
    ''' </summary>
    Public Property HeadOffice As Boolean
      Get
        Return GetProperty(_HeadOfficeProperty)
      End Get
      Set(ByVal Value As Boolean)
        SetProperty(_HeadOfficeProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' Gets the Job Credit's customer details
    ''' </summary>
    Public ReadOnly Property CustomerDetails() As CustomerDetailInfo
      Get
        ' Reloaded whenever the cached details belong to a different customer id than Customer.
        ' CurrencyDetails, and therefore every currency-rounded figure, is reached through this
        ' property.
        If Not FieldManager.FieldExists(_CustomerDetailsProperty) OrElse
                ReadProperty(_CustomerDetailsProperty).Id <> Customer Then _
          LoadProperty(_CustomerDetailsProperty, CustomerDetailInfo.GetObject(Customer))
        Return GetProperty(_CustomerDetailsProperty)
      End Get
    End Property

    ''' <summary>
    ''' Read from the job details, so it reflects the job as last loaded, not a value stored on the
    ''' credit.
    ''' </summary>
    Public ReadOnly Property JobInvoicingMethod() As JobInvoicingMethod
      Get
        Return JobDetails.JobInvoicingMethod
      End Get
    End Property

    ''' <summary>
    ''' The date of the transaction
    ''' </summary>
    Public Property TransactionDate() As Date
      Get
        Return GetProperty(_TransactionDateProperty)
      End Get
      Set(ByVal Value As Date)
        SetProperty(_TransactionDateProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' The type of Transaction ie Job Credit
    ''' </summary>
    Public Overrides ReadOnly Property TransactionType() As TransactionType
      Get
        ' Fixed value used for posting type codes, extended property template names and the
        ' interface members below.
        Return TransactionType.JobCredit
      End Get
    End Property

    ''' <summary>
    ''' In header-level analysis mode, AnalysisCodeValueUpdated copies this value to every line. In
    ''' any other mode, that rule resets a non-zero value here to 0.
    ''' </summary>
    Public Property AnalysisCode() As Integer
      Get
        Return GetProperty(_AnalysisCodeProperty)
      End Get
      Set(ByVal Value As Integer)
        SetProperty(_AnalysisCodeProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' Follows the same header-versus-line cascade as AnalysisCode, through
    ''' SalesRepresentativeValueUpdated.
    ''' </summary>
    Public Property SalesRepresentative() As Integer
      Get
        Return GetProperty(_SalesRepresentativeProperty)
      End Get
      Set(ByVal Value As Integer)
        SetProperty(_SalesRepresentativeProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' The ID of the project to which the transaction relates.
    ''' </summary>
    Public ReadOnly Property Project() As Integer
      Get
        ' Taken from the job and passed to every general ledger posting built in
        ' AddGeneralLedgerPostings.
        Return JobDetails.ProjectId
      End Get
    End Property

    ''' <summary>
    ''' Return project details info object.
    ''' </summary>
    Public ReadOnly Property ProjectDetails() As ProjectDetailInfo
      Get
        Return JobDetails.ProjectDetails
      End Get
    End Property

    ''' <summary>
    ''' The user's external identifier
    ''' </summary>
    <StringLength(25)>
    Public Property Reference() As String
      Get
        ' Checked by ReferenceRequired against the customer's setting. WarnOnDuplicateReference
        ' checks it for duplicates per customer in the JobCredit table.
        Return GetProperty(_ReferenceProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_ReferenceProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' Any notation the user has made to identify this transaction
    ''' </summary>
    Public Property Notes() As String
      Get
        Return GetProperty(_NotesProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_NotesProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' Any instructions relating to this transaction's delivery
    ''' </summary>
    <StringLength(255)>
    Public Property Instructions() As String
      Get
        Return GetProperty(_InstructionsProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_InstructionsProperty, Value)
      End Set
    End Property

    Public ReadOnly Property PostalAddress As String
      Get
        ' Formats the customer's postal address object from the customer master, not the
        ' Street/Suburb snapshot fields stored on this credit.
        Return CustomerDetails.PostalAddress.ToString
      End Get
    End Property

    Public ReadOnly Property PhysicalAddress As String
      Get
        ' Same source as PostalAddress, using the customer's physical address.
        Return CustomerDetails.PhysicalAddress.ToString
      End Get
    End Property

    Public ReadOnly Property Remarks As String
      Get
        ' Passes through the job's remarks; it is not stored on the credit.
        Return JobDetails.Remarks
      End Get
    End Property

    ''' <summary>
    ''' Gets the Delivery address for this transaction.
    ''' </summary>
    Public ReadOnly Property DeliveryAddress() As String
      Get
        ' Builds display text from the stored delivery address; the stored value is set by
        ' ChangeDeliveryAddress or matched during fetch.
        Dim sb As New System.Text.StringBuilder
        ' Null, empty and whitespace-only text all fall to the placeholder. For example, "   "
        ' trims to an empty string and takes the first branch.
        If String.IsNullOrEmpty(ReadProperty(_DeliveryAddressProperty)) OrElse
            String.IsNullOrWhiteSpace(ReadProperty(_DeliveryAddressProperty).Trim) Then
          ' AppendLine adds a line break after the placeholder, while a real address is returned
          ' trimmed with no trailing break.
          sb.AppendLine("No delivery address details provided")
        Else
          sb.Append(ReadProperty(_DeliveryAddressProperty).Trim)
        End If
        Return sb.ToString()
      End Get
    End Property

    Public ReadOnly Property DeliveryAddressId() As Integer
      Get
        Return GetProperty(_DeliveryAddressIdProperty)
      End Get
    End Property

    Public ReadOnly Property DeliveryAddressList() As DeliveryAddressDetailInfoList
      Get
        ' Queries a fresh list on every access, using the current Customer and DeliveryAddressId.
        ' DataPortal_Fetch walks this list to recover the address text for the stored id.
        Return DeliveryAddressDetailInfoList.GetList(Me.Customer, Me.DeliveryAddressId)
      End Get
    End Property

    ''' <summary>
    ''' TransactionDateUpdated overwrites this with TransactionDate during update-state rule checks.
    ''' DataPortal_Create starts both dates at the system date.
    ''' </summary>
    Public Property AgingDate As Date
      Get
        Return GetProperty(_AgingDateProperty)
      End Get
      Set(ByVal Value As Date)
        SetProperty(_AgingDateProperty, Value)
      End Set
    End Property

    Protected Overrides ReadOnly Property TransactionDatesToCheck As IEnumerable(Of Date)
      Get
        ' Only the transaction date is handed to the base class's date checks; AgingDate is not
        ' included.
        Return New List(Of Date) From {TransactionDate}
      End Get
    End Property

    ''' <summary>
    ''' CanWriteProperty returns False for this property in every case, so it changes only through
    ''' LoadProperty in create, fetch and the rules.
    ''' </summary>
    Public Property ExchangeRateIsFixed As Boolean Implements IForeignExchange.ExchangeRateIsFixed
      Get
        Return GetProperty(_ExchangeRateIsFixedProperty)
      End Get
      Set(value As Boolean)
        SetProperty(_ExchangeRateIsFixedProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Also read-only to callers through CanWriteProperty. CustomerUpdated reloads it from the
    ''' currency's BuyRate, and AddSourceDocument copies it from the source document.
    ''' </summary>
    Public Property ExchangeRate As Decimal Implements IForeignExchange.ExchangeRate
      Get
        Return GetProperty(_ExchangeRateProperty)
      End Get
      Set(value As Decimal)
        SetProperty(_ExchangeRateProperty, value)
      End Set
    End Property

    Public ReadOnly Property UseForeignExchange As Boolean Implements IForeignExchange.UseForeignExchange
      Get
        ' True only when the customer's currency is not the base currency and both the customer
        ' and currency details are valid.
        Return (CurrencyDetails.IsBaseCurrency = False AndAlso CustomerDetails.IsValid AndAlso CurrencyDetails.IsValid)
      End Get
    End Property

    Private ReadOnly Property CurrencyDetailsInverted As Boolean Implements IForeignExchange.CurrencyDetailsInverted
      Get
        ' Returns False for this transaction; the base-currency properties here divide foreign
        ' amounts by ExchangeRate.
        Return False
      End Get
    End Property

    Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
      Get
        Return GetProperty(_ExtendedPropertiesProperty)
      End Get
    End Property

    Public ReadOnly Property LinesExtendedProperties() As ExtendedPropertyTemplateItemInfoList
      Get
        If Not FieldManager.FieldExists(_LinesExtendedPropertiesProperty) Then
          ' Loaded once per instance. The template name is the enum name of TransactionType with
          ' "Line" appended, for example "JobCreditLine", and the id argument is 0.
          LoadProperty(_LinesExtendedPropertiesProperty, ExtendedPropertyTemplateItemInfoList.GetList(String.Format("{0}Line", System.Enum.GetName(GetType(TransactionType), Me.TransactionType)), 0))
        End If
        Return GetProperty(_LinesExtendedPropertiesProperty)
      End Get
    End Property

    Public Property RetentionAmount As Decimal
      Get
        Return GetProperty(_RetentionAmountProperty)
      End Get
      Set(value As Decimal)
        ' Rounded to the customer currency's decimals with midpoint away from zero. For example,
        ' with 2 decimals, 10.125 is stored as 10.13 and -10.125 as -10.13.
        SetProperty(_RetentionAmountProperty, Math.Round(value, Me.CurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
      End Set
    End Property

    Public ReadOnly Property BaseRetentionAmount As Decimal
      Get
        ' Converts to base by dividing by the document rate, then rounds to base decimals. For
        ' example, 165.00 at rate 1.1 gives 150.00. This value, not RetentionAmount, is what is
        ' saved as @RetentionAmount.
        Return Math.Round(RetentionAmount.SafeDivide(ExchangeRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public Property RetentionTaxCode As Integer
      Get
        Return GetProperty(_RetentionTaxCodeProperty)
      End Get
      Set(value As Integer)
        SetProperty(_RetentionTaxCodeProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Loaded only by CalculateRetentionTax, DataPortal_Fetch and the source-document copy; there
    ''' is no setter.
    ''' </summary>
    Public ReadOnly Property RetentionTax As Decimal
      Get
        Return GetProperty(_RetentionTaxProperty)
      End Get
    End Property

    Public ReadOnly Property BaseRetentionTax As Decimal
      Get
        ' CalculateRetentionTax computes this from BaseRetentionAmount, and fetch recomputes it
        ' rather than reading a stored column.
        Return GetProperty(_BaseRetentionTaxProperty)
      End Get
    End Property

    Public ReadOnly Property RetentionTotal As Decimal
      Get
        ' Retention amount plus its tax in transaction currency. For example, 150 + 15 = 165,
        ' which InvoiceTotal subtracts from Total.
        Return RetentionAmount + RetentionTax
      End Get
    End Property

    Public ReadOnly Property BaseRetentionTotal As Decimal
      Get
        ' Adds two separately rounded base figures, so it can differ by a cent from RetentionTotal
        ' divided by the rate.
        Return BaseRetentionAmount + BaseRetentionTax
      End Get
    End Property

    Public Property RetentionDueDate As Date?
      Get
        ' When retention is not committed this returns Nothing whatever is stored, and
        ' OnInsertUpdate then omits the @RetentionDueDate parameter.
        If Not RetentionCommitted Then Return Nothing
        Return GetProperty(_RetentionDueDateProperty)
      End Get
      Set(value As Date?)
        SetProperty(_RetentionDueDateProperty, value)
      End Set
    End Property

    Public Property RetentionCommitted As Boolean
      Get
        Return GetProperty(_RetentionCommittedProperty)
      End Get
      Set(value As Boolean)
        ' CanWriteProperty refuses writes, so the value arrives from the source document or from
        ' the database.
        SetProperty(_RetentionCommittedProperty, value)
      End Set
    End Property

    Public ReadOnly Property RetentionPolicyDetails As RetentionPolicyDetailInfo
      Get
        ' Reached through JobDetails, so it reflects the policy of the current job.
        Return JobDetails.RetentionPolicy
      End Get
    End Property

    Public ReadOnly Property RetentionPolicy As Integer
      Get
        ' Id of the job's retention policy; it is not stored on the credit.
        Return RetentionPolicyDetails.Id
      End Get
    End Property

    Public ReadOnly Property RetentionCeiling As Decimal?
      Get
        ' The job's ceiling is a base amount. It is converted to transaction currency by
        ' multiplying by the rate and rounding to the customer currency's decimals. For example,
        ' 5000 at rate 0.65 gives 3250.00. The result is Nothing when the job reports no ceiling.
        If JobDetails.GetActualRetentionCeiling Is Nothing Then Return Nothing
        Return Math.Round(JobDetails.GetActualRetentionCeiling.Value * ExchangeRate, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property RetentionToDate As Decimal
      Get
        ' Converts the job's base retention-to-date into transaction currency at this document's
        ' rate, rounded like RetentionCeiling.
        Return Math.Round(JobDetails.RetentionToDate * ExchangeRate, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property RetentionCommittedToDate As Decimal
      Get
        ' Converts the job's base committed retention in the same way as RetentionToDate.
        Return Math.Round(JobDetails.RetentionCommittedToDate * ExchangeRate, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property


    Public ReadOnly Property RetentionToBeCommitted As Decimal
      Get
        ' Decimal cannot hold Nothing, so for an uncommitted retention this returns 0.
        If Not RetentionCommitted Then Return Nothing
        ' Remaining committable retention including this credit. For example, amount 200 plus 1000
        ' to date, less 700 already committed, gives 500.
        Return (RetentionAmount + RetentionToDate) - RetentionCommittedToDate
      End Get
    End Property

    Public ReadOnly Property BaseRetentionToBeCommitted As Decimal
      Get
        ' Returns 0 when not committed, as in RetentionToBeCommitted.
        If Not RetentionCommitted Then Return Nothing
        ' Uses the job's base figures directly with the base retention amount. The result is sent
        ' as @RetentionCommittedAmount only when the credit is saved as posted.
        Return (BaseRetentionAmount + JobDetails.RetentionToDate) - JobDetails.RetentionCommittedToDate
      End Get
    End Property

    ''' <summary>
    ''' The total tax to paid
    ''' </summary>
    Public ReadOnly Property Tax() As Decimal
      Get
        ' Sums transaction-currency tax across all lines; an empty line list gives 0.
        Return (From ln In Lines Select lineTax = ln.Tax).Sum
      End Get
    End Property

    ''' <summary>
    ''' The total tax to be paid reported in home currency
    ''' </summary>
    Public ReadOnly Property BaseTax() As Decimal
      Get
        ' Rounds the converted total once at header level instead of summing per-line base tax.
        ' For example, Tax 110 at rate 1.1 gives 100.00.
        Return Math.Round(Tax.SafeDivide(ExchangeRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

    ''' <summary>
    ''' The total amount of tax inclusive
    ''' </summary>
    Public ReadOnly Property Total() As Decimal
      Get
        ' Tax-inclusive sum of the line totals in transaction currency. ZeroValueTotalWarning
        ' computes the same sum independently.
        Return (From ln In Lines Select lineTotal = ln.Total).Sum
      End Get
    End Property

    ''' <summary>
    ''' The total amount of tax inclusive report in home currency
    ''' </summary>
    Public ReadOnly Property BaseTotal() As Decimal
      Get
        ' Converted and rounded the same way as BaseTax. BaseTotal - BaseTax is the base ex-tax
        ' figure used for job income and the tax-invoice threshold.
        Return Math.Round(Total.SafeDivide(ExchangeRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

    ''' <summary>
    ''' The total cost of goods sold
    ''' </summary>
    Public ReadOnly Property Cost() As Decimal
      Get
        ' Works in the opposite direction from the other totals: line costs are summed in base
        ' currency and multiplied by the rate. For example, BaseCost 400 at rate 1.1 gives 440.00.
        Return Math.Round(BaseCost * ExchangeRate, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

    ''' <summary>
    ''' The total cost of goods sold in home currency
    ''' </summary>
    Public ReadOnly Property BaseCost() As Decimal
      Get
        ' Line Cost values are summed without conversion, which is why this base total feeds Cost
        ' and the per-line work-in-progress postings directly.
        Return (From ln In Lines Select ln.Cost).Sum
      End Get
    End Property

    ''' <summary>
    ''' The total amount for charge
    ''' </summary>
    Public ReadOnly Property Charge() As Decimal
      Get
        ' Sum of the line charges in transaction currency, with no rounding applied at header
        ' level.
        Return (From ln In Lines Select lineCharge = ln.Charge).Sum
      End Get
    End Property

    ''' <summary>
    ''' The total amount for charges in home currency
    ''' </summary>
    Public ReadOnly Property BaseCharge() As Decimal
      Get
        ' Converted and rounded once at header level, like BaseTax.
        Return Math.Round(Charge.SafeDivide(ExchangeRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

    ''' <summary>
    ''' The Invoice Tax
    ''' </summary>
    Public ReadOnly Property InvoiceTax() As Decimal
      Get
        ' Tax that remains on the invoice after removing the retention's tax. For example, Tax 150
        ' less RetentionTax 15 gives 135.
        Return (Tax - RetentionTax)
      End Get
    End Property

    ''' <summary>
    ''' The Invoice Tax reported in home currency
    ''' </summary>
    Public ReadOnly Property BaseInvoiceTax() As Decimal
      Get
        ' Posted to the tax-on-invoice control in AddGeneralLedgerPostings.
        Return (BaseTax - BaseRetentionTax)
      End Get
    End Property
    ''' <summary>
    ''' The total due for payment
    ''' </summary>
    Public ReadOnly Property InvoiceTotal() As Decimal
      Get
        ' Amount credited to the customer. For example, Total 1650 less RetentionTotal 165 gives
        ' 1485.
        Return (Total - RetentionTotal)
      End Get
    End Property

    ''' <summary>
    ''' The total due for payment reported in home currency
    ''' </summary>
    Public ReadOnly Property BaseInvoiceTotal() As Decimal
      Get
        ' Built from separately rounded base totals. This is the amount passed to the debtor and
        ' debtors-control postings.
        Return (BaseTotal - BaseRetentionTotal)
      End Get
    End Property

    Public ReadOnly Property InvoicedToDate() As Decimal
      Get
        ' The job's base invoiced-to-date converted to transaction currency at this document's
        ' rate.
        Return Math.Round(JobDetails.InvoicedToDate * ExchangeRate, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)

      End Get
    End Property

    Public ReadOnly Property TotalEstimate() As Decimal
      Get
        ' The job's base estimate charge converted to transaction currency in the same way.
        Return Math.Round(JobDetails.TotalEstimateCharge * ExchangeRate, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

#Region " Foreign Currency Objects & Properties "

    Public ReadOnly Property CurrencyCode() As String
      Get
        ' Depends on CurrencyDetails, so it changes when Customer changes.
        Return CurrencyDetails.Code
      End Get
    End Property

    Public ReadOnly Property CurrencySymbol() As String
      Get
        Return CurrencyDetails.Symbol
      End Get
    End Property

    ''' <summary>
    ''' Shadows the base member so the currency always comes from the customer's group rather than
    ''' from a value stored on the credit.
    ''' </summary>
    Public Shadows ReadOnly Property CurrencyDetails() As CurrencyDetailInfo Implements IForeignExchange.CurrencyDetails
      Get
        Return Me.CustomerDetails.Group.Currency
      End Get
    End Property

#End Region

#Region " Pseudo Transaction Properties "

    <StringLength(50)>
    Public Property CustomerName() As String
      Get
        ' Snapshot of the customer's name kept on the document. CanWriteProperty allows editing
        ' only while it is blank or the customer master lacks the required tax details.
        Return GetProperty(_CustomerNameProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_CustomerNameProperty, Value)
      End Set
    End Property

    <StringLength(255)>
    Public Property Street() As String
      Get
        ' Snapshot address field; it is one of the fields TaxInvoiceInformationRequired checks.
        Return GetProperty(_StreetProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_StreetProperty, Value)
      End Set
    End Property

    <StringLength(100)>
    Public Property Suburb() As String
      Get
        ' Snapshot address field, editable under the same conditions as Street.
        Return GetProperty(_SuburbProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_SuburbProperty, Value)
      End Set
    End Property

    <StringLength(50)>
    Public Property State() As String
      Get
        ' Snapshot address field, editable under the same conditions as Street.
        Return GetProperty(_StateProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_StateProperty, Value)
      End Set
    End Property

    <StringLength(25)>
    Public Property PostCode() As String
      Get
        ' Snapshot address field, editable under the same conditions as Street.
        Return GetProperty(_PostCodeProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_PostCodeProperty, Value)
      End Set
    End Property

    <StringLength(50)>
    Public Property Country() As String
      Get
        ' Snapshot address field, editable under the same conditions as Street.
        Return GetProperty(_CountryProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_CountryProperty, Value)
      End Set
    End Property

    <StringLength(25)>
    Public Property TaxNumber() As String
      Get
        ' TaxInvoiceInformationRequired and ValidTaxFileNumber are attached to this property. The
        ' dependencies on Lines, Street and CustomerName re-run both rules when those change.
        Return GetProperty(_TaxNumberProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_TaxNumberProperty, Value)
      End Set
    End Property

    Private ReadOnly Property TaxInformationRequired() As Boolean
      Get
        ' Checks the customer master, not the snapshot fields. For AUS it is true only when the
        ' tax number and both address streets are empty. For NZL it is true when the name is empty
        ' or both streets are empty. Any other database country gives False.
        Select Case UserDefaultManager.GetManager.CM.DatabaseCountry
          Case CountryInfo.AUS.Code
            Return String.IsNullOrEmpty(CustomerDetails.TaxNumber) AndAlso _
                   String.IsNullOrEmpty(CustomerDetails.PhysicalAddress.Street) AndAlso _
                   String.IsNullOrEmpty(CustomerDetails.PostalAddress.Street)
          Case CountryInfo.NZL.Code
            Return String.IsNullOrEmpty(CustomerDetails.Name) OrElse (String.IsNullOrEmpty(CustomerDetails.PhysicalAddress.Street) AndAlso
                                                                      String.IsNullOrEmpty(CustomerDetails.PostalAddress.Street))
          Case Else
            Return False
        End Select
      End Get
    End Property

#End Region

#End Region

#Region " Offset Details "

    Private ReadOnly Property InvoiceOffset As SalesOffset
      Get
        ' Loaded only at the end of DoProcess from the source transaction, so the posting members
        ' that read it depend on DoProcess having run.
        Return GetProperty(_InvoiceOffsetProperty)
      End Get
    End Property

    Private ReadOnly Property RealisedVariation As Decimal
      Get
        If Not CurrencyDetails.IsBaseCurrency Then
          ' Foreign currency only: negates the difference between InvoiceTotal converted at the
          ' currency's current BuyRate and BaseInvoiceTotal at the document rate. For example,
          ' 1485 / 1.5 = 990 and 1485 / 1.35 = 1100, giving -(990 - 1100) = 110.
          Return -(Math.Round(InvoiceTotal / CurrencyDetails.BuyRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero) - BaseInvoiceTotal)
        End If
        ' A base-currency credit has no realised variation.
        Return 0
      End Get
    End Property


#End Region

#Region " Methods "

    Protected Overrides ReadOnly Property DebtorLedgerPostings As IEnumerable(Of IPostDRTransactionLine)
      Get
        ' The invoice offset is attached only when its Process flag is set; otherwise the debtor
        ' posting carries an empty offset list.
        Dim offsets As New List(Of ITransactionOffset)
        If InvoiceOffset.Process Then offsets.Add(InvoiceOffset)
        ' One debtor posting for the whole credit, carrying the base and transaction-currency
        ' invoice totals, the currency, the rate and the aging date, so retention is excluded from
        ' the customer balance.
        Return New List(Of IPostDRTransactionLine) From {DRPosting.NewObject(Me.Customer, Me.Id, 0, BaseInvoiceTotal, 0, 0, InvoiceTotal, 0, _
                                    Me.CurrencyDetails.Id, ExchangeRateIsFixed, ExchangeRate, _
                                    Me.GetType.Name.ToFriendlyName, Me.TransactionNumber, _
                                    Me.Reference, Me.TransactionDate, Me.AgingDate, Me.TransactionType, offsets, 0, 0)}
      End Get
    End Property

    Protected Overrides ReadOnly Property JobLedgerPostings As IEnumerable(Of IPostJCTransactionLine)
      Get
        ' Gathers each line's cost posting and offset posting, skipping lines that return Nothing
        ' for either.
        Dim ljcp As New List(Of IPostJCTransactionLine)
        Dim jobOffsetPostings As New List(Of IJobOffset)
        For Each line As JobCreditLine In Lines
          Dim lineCostPosting = line.CostPosting
          Dim lineOffsetPosting = line.OffsetPosting
          If lineCostPosting IsNot Nothing Then ljcp.Add(lineCostPosting)
          If lineOffsetPosting IsNot Nothing Then jobOffsetPostings.Add(lineOffsetPosting)
        Next
        ' Adds one income posting at the base ex-tax amount with the negated base retention. For
        ' example, BaseTotal 1100 less BaseTax 100 gives 1000. The offset amounts are summed after
        ' casting each collected offset to JobOffset.
        ljcp.Add(JCPosting.NewIncome(Job, Customer, Id, BaseTotal - BaseTax, CDec(0), jobOffsetPostings.Cast(Of JobOffset).Sum(Function(obj) obj.Amount), _
                                     "", TransactionNumber, Reference, TransactionDate, TransactionType, -BaseRetentionAmount, RetentionTaxCode, jobOffsetPostings))
        Return ljcp
      End Get
    End Property

    Protected Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As List(Of IPostGLTransactionLine))
      ' Header control postings use the customer group's accounts. With BaseTotal 1100, BaseTax
      ' 100, base retention 150 and its tax 15: debtors gets 935, tax 85 and retention 150.
      ' Together with sales of 1000 in the same slot as tax, both amount slots total 1085.
      With CustomerDetails.Group
        AutoPostings.Add(GLPosting.NewObject(.DebtorsControl.Id, 0, BaseInvoiceTotal, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType.JobCredit, Project))
        AutoPostings.Add(GLPosting.NewObject(.TaxOnInvoiceControl.Id, BaseInvoiceTax, 0, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, Me.TransactionType, Project))
        AutoPostings.Add(GLPosting.NewObject(.RetentionControl.Id, 0, BaseRetentionAmount, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, Me.TransactionType, Project))

        ' For foreign currency, posts the gap between the header's base ex-tax figure and the sum
        ' of the line base charges. For example, 1100 - 100 - 999.99 = 0.01. The next block routes
        ' the negated gap to realised gain or loss.
        If Not CurrencyDetails.IsBaseCurrency Then
          'redo the control posting so we don't do exchance rate calculations on it
          AutoPostings.Add(GLPosting.NewObject(.DebtorsControl.Id, BaseTotal - BaseTax - (From obj In Lines Select obj.BaseCharge).Sum, CDec(0), "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, Me.TransactionType, Project))
        End If
        If Not CurrencyDetails.IsBaseCurrency Then
          'redo the control posting so we don't do exchance rate calculations on it
          AutoPostings.AddControlGainLossAutomaticPostings(.DebtorsControl.Id, _
                                                           .Currency.RealisedGainAccount.Id, _
                                                           .Currency.RealisedLossAccount.Id, _
                                                           TransactionType, _
                                                           -(BaseTotal - BaseTax - (From obj In Lines Select obj.BaseCharge).Sum), _
                                                           TransactionDate, "AUTOPOSTING", _
                                                           TransactionNumber, "", _
                                                           Project)
        End If
      End With

      ' Unrealised gain and loss come from the invoice offset, so InvoiceOffset must already be
      ' loaded by DoProcess. The realised posting combines the offset's unrealised gain less its
      ' loss with RealisedVariation.
      With CurrencyDetails
        If Not .IsBaseCurrency Then
          'Add Unrealised gain/loss posting 
          AutoPostings.AddControlGainLossAutomaticPostings(.UnrealisedGainAccount.Id, _
                                                           CustomerDetails.Group.DebtorsControl.Id, _
                                                           CustomerDetails.Group.DebtorsControl.Id, _
                                                           TransactionType, _
                                                           InvoiceOffset.UnRealisedGainToPost, _
                                                           TransactionDate, "", _
                                                           TransactionNumber, "", _
                                                           Project)
          AutoPostings.AddControlGainLossAutomaticPostings(.UnrealisedLossAccount.Id, _
                                                           CustomerDetails.Group.DebtorsControl.Id, _
                                                           CustomerDetails.Group.DebtorsControl.Id, _
                                                           TransactionType, _
                                                           -InvoiceOffset.UnRealisedLossToPost, _
                                                           TransactionDate, "", _
                                                           TransactionNumber, "", _
                                                           Project)
          AutoPostings.AddControlGainLossAutomaticPostings(CustomerDetails.Group.DebtorsControl.Id, _
                                                           .RealisedGainAccount.Id, _
                                                           .RealisedLossAccount.Id, _
                                                           TransactionType, _
                                                           InvoiceOffset.UnRealisedGainToPost - InvoiceOffset.UnRealisedLossToPost + RealisedVariation, _
                                                           TransactionDate, "AUTOPOSTING", _
                                                           TransactionNumber, "", _
                                                           Project)
        End If
      End With

      'Add job costing automatic postings
      For Each Line As JobCreditLine In Me.Lines
        ' Each line moves its base cost between the closing and the ordinary work-in-progress
        ' controls, using opposite amount slots.
        AutoPostings.Add(GLPosting.NewObject(Line.ClosingWorkInProgressControl.Id, CDec(0), Line.BaseCost, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, Project))
        AutoPostings.Add(GLPosting.NewObject(Line.WorkInProgressControl.Id, Line.BaseCost, CDec(0), "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, Project))
        ' Each line's base charge goes to its sales control in the same slot as the tax posting,
        ' so the header and line postings balance.
        AutoPostings.Add(GLPosting.NewObject(Line.SalesControl.Id, Line.BaseCharge, CDec(0), "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, Project))
        ' Accrual postings are added only for lines with a valid accrual control.
        If Line.AccrualControl.IsValid Then
          ' The sign follows quantity. For example, quantity -2 with AccrualAmount 40 posts -40 to
          ' the accrual control and -40 in the other slot of closing inventory. A zero quantity
          ' counts as positive.
          Dim sign As Integer = If(Line.Quantity >= 0, 1, -1)
          AutoPostings.Add(GLPosting.NewObject(Line.AccrualControl.Id, sign * Line.AccrualAmount, CDec(0), "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, Project))
          AutoPostings.Add(GLPosting.NewObject(Line.ClosingInventoryControl.Id, CDec(0), sign * Line.AccrualAmount, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, Project))
        End If
      Next
    End Sub

    ''' <summary>
    ''' Builds one negated retention tax posting per entry in the last tax result. Because the rule
    ''' stores the base calculation last, these are base amounts. An empty TaxList gives an empty
    ''' sequence.
    ''' </summary>
    Friend ReadOnly Property RetentionTaxPosting As IEnumerable(Of IPostTaxTransactionLine)
      Get
        Dim linePostings As New List(Of IPostTaxTransactionLine)
        For Each item In vRetentionTaxResult.TaxList
          linePostings.Add(TaxPosting.NewCustomerObject(item.TaxCodeId, Customer, Id, Id, 0,
                                                       -BaseRetentionAmount, _
                                                       -item.TaxableAmount, -item.TaxAmount, _
                                                       "Retention", TransactionNumber, Reference, TransactionDate, TransactionType))
        Next
        Return linePostings
      End Get
    End Property

    Protected Overrides Sub DoProcess()
      ' Reloads job details first so update rules and postings see the job's current state, not a
      ' cached copy.
      LoadProperty(_JobDetailsProperty, JobDetailInfo.GetObject(Job))
      ' Runs every rule in update state, which refreshes rates, cascades header codes and
      ' recalculates retention tax before saving.
      CheckRules(ValidationRuleState.OnUpdate)
      ' Marks every line dirty so FieldManager.UpdateChildren saves each line with the posted
      ' flag, not only lines that were edited.
      Lines.ToList.ForEach(Sub(obj) If obj.IsDirty = False Then obj.MarkAsDirty())
      ' Saves the header with IsPosted True, which also sends batch, sequence and committed
      ' retention values.
      OnInsertUpdate(True)
      ' The offset is built after saving, from the final InvoiceTotal and currency. The debtor and
      ' general ledger postings read it afterwards.
      LoadProperty(_InvoiceOffsetProperty, SalesOffset.GetObject(SourceTransactionType, SourceTransactionId, InvoiceTotal, CurrencyDetails))
    End Sub

    Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
      MyBase.OnChildChanged(e)

      ' Line rules re-run only while the list is raising events; bulk updates elsewhere switch
      ' events off to avoid a rule check per line.
      If Lines.RaiseListChangedEvents Then
        If TypeOf e.ChildObject Is JobCreditLineList OrElse TypeOf e.ChildObject Is JobCreditLine Then
          CheckRules(_LinesProperty)
        End If
      End If
    End Sub

    Friend Sub RaiseListHasChanged()
      ' Lets other types in the assembly signal a change to the Lines property so the rules
      ' attached to it run again.
      PropertyHasChanged(_LinesProperty.Name)
    End Sub

#Region " Locking "

    Protected Overrides Sub DoCheckRulesWithLocking()
      ' The currency id is sent as a one-row table parameter, and the currency lock is taken only
      ' when the rate floats and the currency is not base.
      Using Currencies As New DataTable
        Currencies.Columns.Add("CurrencyId", GetType(Integer))
        Currencies.Rows.Add(CurrencyDetails.Id)
        If Not ExchangeRateIsFixed And Not CurrencyDetails.IsBaseCurrency Then
          ScalarCommand.ExecuteNonQuery("[gl].[lockCurrencyProcessing]", New Dictionary(Of String, Object) From {{"@Currencies", Currencies}}, False)
        End If
      End Using
      ' The job is locked on every call, before the base class checks its rules.
      Dim Jobs As New DataTable
      Jobs.Columns.Add("JobId", GetType(Integer))
      Jobs.Rows.Add(Job)
      ScalarCommand.ExecuteNonQuery("[jc].[lockJobProcessing]", New Dictionary(Of String, Object) From {{"@Jobs", Jobs}}, False)
      ' The base class runs after both locks are requested.
      MyBase.DoCheckRulesWithLocking()
    End Sub

#End Region

    Public Sub ChangeDeliveryAddress(ByVal newAddress As DeliveryAddressDetailInfo)
      ' Nothing clears the address, leaving id 0 and empty text, which DeliveryAddress then shows
      ' as the placeholder.
      If newAddress Is Nothing Then
        SetProperty(_DeliveryAddressIdProperty, 0)
        SetProperty(_DeliveryAddressProperty, String.Empty)
      Else
        SetProperty(_DeliveryAddressIdProperty, newAddress.Id)
        ' Stores the address's ToString text, so later changes to the address record do not alter
        ' this credit.
        SetProperty(_DeliveryAddressProperty, newAddress.ToString())
      End If
    End Sub

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' A broken rule on Job makes the credit invalid regardless of the base class result.
        If BrokenRulesCollection.GetFirstBrokenRule(_JobProperty.Name) IsNot Nothing Then
          Return False
        Else
          Return MyBase.IsValid
        End If
      End Get
    End Property

    Public Function GetClonedForeignExchangeObject() As ForeignExchange
      ' Returns a ForeignExchange object built from this credit, which implements
      ' IForeignExchange.
      Return ForeignExchange.GetObject(Me)
    End Function

    Public Sub ClearJobDetails()
      ' Setting the cache to Nothing forces the JobDetails getter to reload on its next access.
      LoadProperty(_JobDetailsProperty, Nothing)
    End Sub

#End Region

#Region "Interface Properties"

    ''' <summary>
    ''' Explicit interface members map the document contract onto this credit: the account is the
    ''' customer, and the reference is the transaction number.
    ''' </summary>
    Private ReadOnly Property AccountId As Integer Implements ITransactionDocument.AccountId
      Get
        Return Customer
      End Get
    End Property

    ''' <summary>
    ''' For the interface this returns the credit's own type, not the SourceTransactionType property
    ''' that records where it was copied from.
    ''' </summary>
    Private ReadOnly Property SourceTransactionType1 As TransactionType Implements ITransactionDocument.SourceTransactionType
      Get
        Return TransactionType
      End Get
    End Property

    ''' <summary>
    ''' Same value as Id.
    ''' </summary>
    Private ReadOnly Property TransactionId As Integer Implements ITransactionDocument.TransactionId
      Get
        Return Id
      End Get
    End Property

    ''' <summary>
    ''' Uses TransactionNumber rather than the Reference property.
    ''' </summary>
    Private ReadOnly Property TransactionReference As String Implements ITransactionDocument.TransactionReference
      Get
        Return TransactionNumber
      End Get
    End Property

    ''' <summary>
    ''' Same value as TransactionType.
    ''' </summary>
    Private ReadOnly Property TransactionType1 As TransactionType Implements ITransactionDocument.TransactionType
      Get
        Return TransactionType
      End Get
    End Property

#End Region

#Region "Permissions"

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      ' Checks run in order and the first match wins. A saved, processed credit refuses every
      ' property unless AllowWriteAfterProcess is set.
      If Not IsNew AndAlso IsProcessed AndAlso Not AllowWriteAfterProcess Then Return False
      ' HeadOffice and both exchange-rate properties are refused in every case, and
      ' TransactionDate is refused once processed.
      If propertyName.Equals(_HeadOfficeProperty.Name) Then Return False
      If propertyName.Equals(_TransactionDateProperty.Name) AndAlso IsProcessed Then Return False
      If propertyName.Equals(_ExchangeRateIsFixedProperty.Name) OrElse
         propertyName.Equals(_ExchangeRateProperty.Name) Then Return False
      ' Snapshot fields stay editable while blank or while the customer master lacks tax details.
      ' For example, Street "1 Main St" for an AUS customer with a tax number on file is locked.
      ' If the customer details are invalid, these checks fall through to the base class.
      If propertyName.Equals(_CustomerNameProperty.Name) AndAlso CustomerDetails.IsValid Then Return (String.IsNullOrWhiteSpace(CustomerName) OrElse TaxInformationRequired)
      If propertyName.Equals(_TaxNumberProperty.Name) AndAlso CustomerDetails.IsValid Then Return (String.IsNullOrWhiteSpace(TaxNumber) OrElse TaxInformationRequired)
      If propertyName.Equals(_StreetProperty.Name) AndAlso CustomerDetails.IsValid Then Return (String.IsNullOrWhiteSpace(Street) OrElse TaxInformationRequired)
      If propertyName.Equals(_StateProperty.Name) AndAlso CustomerDetails.IsValid Then Return (String.IsNullOrWhiteSpace(State) OrElse TaxInformationRequired)
      If propertyName.Equals(_SuburbProperty.Name) AndAlso CustomerDetails.IsValid Then Return (String.IsNullOrWhiteSpace(Suburb) OrElse TaxInformationRequired)
      If propertyName.Equals(_PostCodeProperty.Name) AndAlso CustomerDetails.IsValid Then Return (String.IsNullOrWhiteSpace(PostCode) OrElse TaxInformationRequired)
      If propertyName.Equals(_CountryProperty.Name) AndAlso CustomerDetails.IsValid Then Return (String.IsNullOrWhiteSpace(Country) OrElse TaxInformationRequired)
      If propertyName.Equals(_RetentionDueDateProperty.Name) AndAlso Not RetentionCommitted Then Return False
      ' Retention amount, committed flag, due date and tax code are always refused, so they come
      ' only from the source document or the database.
      If propertyName.Equals(_RetentionAmountProperty.Name) OrElse
        propertyName.Equals(_RetentionCommittedProperty.Name) OrElse
        propertyName.Equals(_RetentionDueDateProperty.Name) OrElse
            propertyName.Equals(_RetentionTaxCodeProperty.Name) Then Return False


      ' Everything not decided above falls back to the base class permissions.
      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Validation & Business Rules "

    ''' <summary>
    ''' Add business rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      ' Within a property, rules run in ascending priority. For example, JobValidated (0) reloads
      ' job details before JobUpdated (1), and ValidTransactionDate runs before ValidTurnoverYear.
      MyBase.AddBusinessRules()

      ValidationRules.AddRule(Of JobCredit)(AddressOf JobValidated, _JobProperty)
      ValidationRules.AddRule(Of JobCredit)(AddressOf JobUpdated, _JobProperty, 1)

      ValidationRules.AddRule(Of JobCredit)(AddressOf CustomerValidated, _CustomerProperty)
      ValidationRules.AddRule(Of JobCredit)(AddressOf CustomerUpdated, _CustomerProperty, 1)

      ValidationRules.AddRule(Of JobCredit)(AddressOf TransactionDateUpdated, _TransactionDateProperty)
      ValidationRules.AddRule(AddressOf CommonRules.ValidTransactionDate, _TransactionDateProperty, 1)
      ValidationRules.AddRule(AddressOf CommonRules.ValidTurnoverYear, _TransactionDateProperty, 2)

      ' Duplicate automatic numbers are checked against the JobCredit table's number and id
      ' columns.
      ValidationRules.AddRule(Of JobCredit, CommonRules.NoAutoNumberDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicateAutoTransactionNumberAllowed,
                             New CommonRules.NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name, _IsAutomaticProperty.Name, "[jc].[JobCredit]", "JobCreditNumber", "JobCreditId"))
      ValidationRules.AddRule(Of JobCredit)(AddressOf LinesValidated, _LinesProperty)
      ValidationRules.AddRule(Of JobCredit)(AddressOf ZeroValueTotalWarning, _LinesProperty, 1)
      ' Reference duplicates are checked per customer and reported as warnings. The dependency
      ' from Customer re-runs the Reference rules when the customer changes.
      ValidationRules.AddRule(Of JobCredit, CommonRules.NoDuplicateReferenceAllowedArgs)(AddressOf CommonRules.WarnOnDuplicateReference, New CommonRules.NoDuplicateReferenceAllowedArgs(_ReferenceProperty, _CustomerProperty, "[jc].[JobCredit]", "JobCreditId", "CustomerId", "Reference", GetType(JobCredit).Name.ToFriendlyName))
      ValidationRules.AddRule(Of JobCredit)(AddressOf ReferenceRequired, _ReferenceProperty)
      ValidationRules.AddDependentProperty(_CustomerProperty, _ReferenceProperty)

      ValidationRules.AddRule(Of JobCredit)(AddressOf AnalysisCodeValueUpdated, _AnalysisCodeProperty)
      ValidationRules.AddRule(Of JobCredit)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)
      ValidationRules.AddRule(Of JobCredit)(AddressOf SalesRepresentativeValueUpdated, _SalesRepresentativeProperty)
      ValidationRules.AddRule(Of JobCredit)(AddressOf SalesRepresentativeRequired, _SalesRepresentativeProperty)

      ValidationRules.AddRule(Of JobCredit)(AddressOf ExchangeRateChanged, _ExchangeRateProperty)
      ValidationRules.AddRule(Of JobCredit)(AddressOf TaxInvoiceInformationRequired, _TaxNumberProperty)
      ValidationRules.AddRule(Of JobCredit)(AddressOf CountryRules.ValidTaxFileNumber, _TaxNumberProperty, 1)
      ' Retention tax is recalculated when either the amount or the tax code changes.
      ValidationRules.AddRule(Of JobCredit)(AddressOf CalculateRetentionTax, _RetentionAmountProperty)
      ValidationRules.AddRule(Of JobCredit)(AddressOf CalculateRetentionTax, _RetentionTaxCodeProperty)
      ' TaxNumber's rules re-run when Lines change, because the totals decide whether tax invoice
      ' details are needed.
      ValidationRules.AddDependentProperty(_LinesProperty, _TaxNumberProperty)
      ValidationRules.AddDependentProperty(_StreetProperty, _TaxNumberProperty, True)
      ValidationRules.AddDependentProperty(_CustomerNameProperty, _TaxNumberProperty, True)
    End Sub

    Private Shared Function TaxInvoiceInformationRequired(target As JobCredit, e As Csla.Validation.RuleArgs) As Boolean
      ' Processed credits, zero totals and credits whose base ex-tax value is below the configured
      ' minimum pass without checks. For example, with a minimum of 1000, BaseTotal 1100 and
      ' BaseTax 100 gives exactly 1000, which is not below it and is checked.
      If target.IsProcessed Then Return True
      If (target.Total = 0 OrElse target.BaseTotal - target.BaseTax < UserDefaultManager.GetManager.CM.TaxInvoiceDetailsReqdMinValue) Then Return True
      Select Case UserDefaultManager.GetManager.CM.DatabaseCountry
        Case CountryInfo.AUS.Code
          ' For AUS, either a tax number or any address field is enough. VB string equality treats
          ' Nothing as equal to String.Empty, so unset fields count as empty.
          If target.Street = String.Empty AndAlso target.Suburb = String.Empty AndAlso target.State = String.Empty AndAlso _
              target.PostCode = String.Empty AndAlso target.Country = String.Empty AndAlso target.TaxNumber = String.Empty Then
            e.Description = "You must provide either an A.B.N or address for this customer."
            Return False
          End If
        Case CountryInfo.NZL.Code
          ' For NZL, a name is required together with at least one address field. Other countries
          ' pass.
          If target.CustomerName = String.Empty OrElse (target.Street = String.Empty AndAlso target.Suburb = String.Empty AndAlso target.State = String.Empty AndAlso _
            target.PostCode = String.Empty AndAlso target.Country = String.Empty) Then
            e.Description = "You must provide a name and address for this customer."
            Return False
          End If
      End Select
      Return True
    End Function

    Private Shared Function ZeroValueTotalWarning(ByVal target As JobCredit, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True
      ' Sums the line totals directly, which gives the same figure as Total.
      Dim total = (From obj In target.Lines Select lineTotal = obj.Total).Sum
      If total <= 0 Then
        ' The warning fires only when at least one line has a non-zero quantity, so a credit whose
        ' lines all have zero quantity raises nothing. It is raised at Warning severity and does
        ' not block saving.
        If (From o As JobCreditLine In target.Lines Where o.Quantity <> 0).Any() Then
          e.Description = String.Format("The total value of this transaction is {0}.", If(total < 0, "negative", "zero"))
          e.Severity = Csla.Validation.RuleSeverity.Warning
          Return False
        End If
      End If
      Return True
    End Function

    Private Shared Function ExchangeRateChanged(ByVal target As JobCredit, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True
      ' Lines are refreshed for a new rate only in update state. Rate changes made during fetch
      ' rules leave the lines as loaded.
      If target.Lines Is Nothing OrElse target.RuleState <> ValidationRuleState.OnUpdate Then Return True
      target.Lines.ToList.ForEach(Sub(obj As JobCreditLine) obj.UpdatesForExchangeRateChanged())
      Return True
    End Function

    Private Shared Function CalculateRetentionTax(ByVal target As JobCredit, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True
      If target.CustomerDetails IsNot Nothing Then
        ' Recalculates while there is a base retention. It also recalculates once when the
        ' retention has dropped to zero but the last result still held tax, so the stored tax
        ' returns to zero. A zero retention with a zero previous result leaves both tax fields
        ' untouched.
        If target.BaseRetentionAmount <> 0 OrElse _
          (target.vRetentionTaxResult.TotalTax <> 0 AndAlso target.BaseRetentionAmount = 0) Then
          ' Computes the foreign tax at the customer currency's decimals, then the base tax at
          ' base decimals. For example, 150 at a 10% code gives 15 in each when the rate is 1. The
          ' field keeps the base result.
          target.vRetentionTaxResult = TaxEngine.CalculateExclusiveTax(target.RetentionAmount, target.RetentionTaxCode, target.CustomerDetails.Group.Currency.Decimals)
          target.LoadProperty(_RetentionTaxProperty, target.vRetentionTaxResult.TotalTax)
          target.vRetentionTaxResult = TaxEngine.CalculateExclusiveTax(target.BaseRetentionAmount, target.RetentionTaxCode, target.BaseCurrencyDetails.Decimals)
          target.LoadProperty(_BaseRetentionTaxProperty, target.vRetentionTaxResult.TotalTax)
        End If
      End If
      Return True
    End Function

    Private Shared Function ReferenceRequired(ByVal target As JobCredit, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True
      ' Required only when the customer is valid and its master record demands a reference.
      If target.CustomerDetails.IsValid AndAlso target.CustomerDetails.ReferenceRequired AndAlso _
                    String.IsNullOrWhiteSpace(target.Reference) Then
        e.Description = "Reference requires a value"
        Return False
      End If
      Return True
    End Function

    Private Shared Function AnalysisCodeRequired(ByVal target As JobCredit, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True
      ' The description is set before the check, but it is shown only when the return value is
      ' False, that is when the code is still 0.
      If target.Defaults.JC.ForceAnalysisCode AndAlso target.Defaults.JC.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
        e.Description = "An analysis code is required"
        Return target.AnalysisCode <> 0
      End If
      Return True
    End Function

    Private Shared Function AnalysisCodeValueUpdated(ByVal target As JobCredit, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True
      If Not target.RuleState = ValidationRuleState.OnUpdate Then Return True
      ' List events are suspended while codes are written to lines, so OnChildChanged does not
      ' re-run the line rules for each one. The previous flag is restored in Finally.
      Dim raise = target.Lines.RaiseListChangedEvents
      Try
        target.Lines.RaiseListChangedEvents = False
        ' Outside header-level mode a non-zero header code is reset to 0. That assignment
        ' re-enters this rule, which then finds 0 and stops.
        If target.Defaults.JC.AnalysisCodeLevel <> TransactionLevelMethod.ByHeader AndAlso target.AnalysisCode <> 0 Then
          target.AnalysisCode = 0
        ElseIf target.Defaults.JC.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
          ' In header-level mode the header code overwrites every line's code, including a 0
          ' header value.
          For Each line In target.Lines
            line.AnalysisCode = target.AnalysisCode
          Next
        End If
      Finally
        target.Lines.RaiseListChangedEvents = raise
      End Try
      Return True
    End Function

    Private Shared Function SalesRepresentativeRequired(ByVal target As JobCredit, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True
      If target.Defaults.JC.ForceSalesRep AndAlso target.Defaults.JC.SalesRepLevel = TransactionLevelMethod.ByHeader Then
        e.Description = "A sales representative is required"
        Return target.SalesRepresentative <> 0
      End If
      Return True
    End Function

    ''' <summary>
    ''' Mirrors AnalysisCodeValueUpdated for sales representatives, with the same event suppression
    ''' and header-versus-line handling.
    ''' </summary>
    Private Shared Function SalesRepresentativeValueUpdated(ByVal target As JobCredit, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True
      If target.RuleState <> ValidationRuleState.OnUpdate OrElse target.IsProcessed Then Return True
      Dim raise = target.Lines.RaiseListChangedEvents
      Try
        target.Lines.RaiseListChangedEvents = False
        If target.Defaults.JC.SalesRepLevel <> TransactionLevelMethod.ByHeader AndAlso target.SalesRepresentative <> 0 Then
          target.SalesRepresentative = 0
        ElseIf target.Defaults.JC.SalesRepLevel = TransactionLevelMethod.ByHeader Then
          For Each line In target.Lines
            line.SalesRepresentative = target.SalesRepresentative
          Next
        End If
      Finally
        target.Lines.RaiseListChangedEvents = raise
      End Try
      Return True
    End Function

    Private Shared Function JobValidated(ByVal target As JobCredit, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True
      ' Reloads job details on each check rather than trusting the cache, so a changed Job is
      ' validated against fresh data.
      target.LoadProperty(_JobDetailsProperty, JobDetailInfo.GetObject(target.Job))
      Dim valid As Boolean = True
      ' An invalid job on a credit with no lines passes, so an empty new credit is not flagged.
      If Not target.JobDetails.IsValid AndAlso Not target.Lines.Any Then Return True
      ' Failures are reported in order of precedence: invalid, then inactive, then not an advanced
      ' job. Only the first one found is described.
      If Not target.JobDetails.IsValid Then
        e.Description = "The job is invalid"
        valid = False
      ElseIf Not target.JobDetails.Active Then
        e.Description = "The job is inactive"
        valid = False
      ElseIf Not target.JobDetails.AdvancedJob Then
        e.Description = "The job is not allowed on a job credit"
        valid = False
      End If
      ' In update state a failed job check replaces the lines with a new empty list, discarding
      ' lines tied to the rejected job.
      If Not valid AndAlso target.RuleState = ValidationRuleState.OnUpdate Then target.LoadProperty(_LinesProperty, JobCreditLineList.NewList(target))
      Return valid
    End Function

    Private Shared Function JobUpdated(ByVal target As JobCredit, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True
      If target.RuleState = ValidationRuleState.OnUpdate Then

      End If
      Return True
    End Function

    Private Shared Function CustomerValidated(ByVal target As JobCredit, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True
      ' Reloads customer details on each check, and passes an invalid customer while there are no
      ' lines, just as JobValidated does for the job.
      target.LoadProperty(_CustomerDetailsProperty, CustomerDetailInfo.GetObject(target.Customer))
      If Not target.CustomerDetails.IsValid AndAlso Not target.Lines.Any Then Return True
      If Not target.CustomerDetails.IsValid Then
        e.Description = "Customer is not valid"
        Return False
      ElseIf Not target.CustomerDetails.Active Then
        e.Description = "Customer is not active"
        Return False
      End If
      Return True
    End Function

    Private Shared Function CustomerUpdated(ByVal target As JobCredit, ByVal e As Csla.Validation.RuleArgs) As Boolean
      ' When an unprocessed foreign credit with a floating rate is fetched, the rate is refreshed
      ' from the currency's BuyRate, but only if it differs. Its rules re-run in fetch state, so
      ' the lines are not recalculated here.
      If target.RuleState = ValidationRuleState.OnFetch AndAlso Not target.IsProcessed Then
        If Not target.CurrencyDetails.IsBaseCurrency Then
          'Only recalculate the exchange rate if it is relavent to do so:
          If Not target.ExchangeRateIsFixed Then
            If target.CurrencyDetails.BuyRate <> target.ExchangeRate Then
              'only recalculate the rate if it has changed,
              'this is to avoid any unnecessary updates to the database in case the rate has not changed.
              target.LoadProperty(_ExchangeRateProperty, target.CurrencyDetails.BuyRate)
              target.CheckRules(_ExchangeRateProperty)
            End If
          End If
        End If
      End If

      ' The remaining defaulting happens only in update state.
      If target.RuleState <> ValidationRuleState.OnUpdate Then Return True

      ' A valid currency supplies BuyRate; otherwise the rate falls back to 1. The rate rules then
      ' run again and refresh the lines.
      If target.CurrencyDetails.IsValid Then
        target.LoadProperty(_ExchangeRateProperty, target.CurrencyDetails.BuyRate)
        If target.CurrencyDetails.IsBaseCurrency Then
        End If
      Else
        target.LoadProperty(_ExchangeRateProperty, 1)
      End If

      target.CheckRules(_ExchangeRateProperty)

      ' When forced at header level, the analysis code comes from the job, or from the customer if
      ' the job has none. For example, job 0 and customer 7 gives 7. Sales representatives follow
      ' the same rule.
      If target.Defaults.JC.ForceAnalysisCode AndAlso target.Defaults.JC.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
        target.SetProperty(_AnalysisCodeProperty, If(target.JobDetails.AnalysisCode <> 0, target.JobDetails.AnalysisCode, target.CustomerDetails.AnalysisCode))
      End If
      If target.Defaults.JC.ForceSalesRep AndAlso target.Defaults.JC.SalesRepLevel = TransactionLevelMethod.ByHeader Then
        target.SetProperty(_SalesRepresentativeProperty, If(target.JobDetails.SalesRepresentative <> 0, target.JobDetails.SalesRepresentative, target.CustomerDetails.SalesRepresentative))
      End If
      Return True
    End Function

    Private Shared Function LinesValidated(ByVal target As JobCredit, ByVal e As Csla.Validation.RuleArgs) As Boolean
      ' Once processed, deleting lines is rejected; otherwise a processed credit passes.
      If target.IsProcessed AndAlso target.Lines.ContainsDeleted Then
        e.Description = "Cannot delete lines after invoice has been processed"
        Return False
      ElseIf target.IsProcessed Then
        Return True
      End If
      ' An unprocessed credit needs at least one line.
      If Not target.Lines.Any Then
        e.Description = "Must have at least one line to process a credit"
        Return False
      End If
      Return True
    End Function

    Private Shared Function TransactionDateUpdated(ByVal target As JobCredit, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed OrElse Not target.RuleState = ValidationRuleState.OnUpdate Then Return True
      ' In update state, an unprocessed credit's aging date follows its transaction date.
      target.LoadProperty(_AgingDateProperty, target.TransactionDate)
      Return True
    End Function

#End Region

#Region " Factory Methods "

    Private Sub New()
      ' require use of factory methods
    End Sub

    ''' <summary>
    ''' Looks up the id by transaction number and delegates to the id-based GetObject overload. It
    ''' throws DoesNotExistException when no row matches.
    ''' </summary>
    Public Shared Function GetObject(ByVal sourceObject As ITransaction, ByVal transactionNumber As String) As JobCredit
      Dim id = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @TransactionNumber", _
                                                              "JobCreditId", _
                                                              "[jc].[JobCredit]", _
                                                              "JobCreditNumber"), _
                                                "@TransactionNumber", transactionNumber)
      If id.HasValue Then
        Return GetObject(sourceObject, id.Value)
      Else
        Throw New DoesNotExistException(GetType(JobCredit))
      End If
    End Function

#Region " Data Access "

    Protected Overrides Sub DataPortal_Create()
      ' New credits start with a fresh id, today's system date for both dates, an empty line list,
      ' a fixed exchange rate and the header extended property template with id 0.
      LoadProperty(_IdProperty, GetNextId)
      LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
      LoadProperty(_AgingDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
      LoadProperty(_LinesProperty, JobCreditLineList.NewList(Me))
      LoadProperty(_ExchangeRateIsFixedProperty, True)
      LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(System.Enum.GetName(GetType(TransactionType), Me.TransactionType), 0))

      MyBase.DataPortal_Create()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of JobCredit, Integer))
      ' Reads the header row and then the line result set from one stored procedure call. It
      ' throws DoesNotExistException when no header row is returned.
      Using Database As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using Command As SqlClient.SqlCommand = Database.Connection.CreateCommand
          Command.CommandType = CommandType.StoredProcedure
          Command.CommandText = "[jc].[getJobCredit]"
          Command.Parameters.AddWithValue("@JobCreditId", criteria.Value)
          Using Reader As New ExtendedSafeDataReader(Command.ExecuteReader)
            If Not Reader.Read() Then Throw New DoesNotExistException(GetType(JobCredit))
            LoadProperty(_IdProperty, Reader.GetInteger("JobCreditId"))
            LoadProperty(_TransactionNumberProperty, Reader.GetString("JobCreditNumber"))
            ' The automatic flag is set from the current numbering setting rather than from the
            ' stored row.
            If UseAutomaticNumbering Then LoadProperty(_IsAutomaticProperty, True)
            LoadProperty(_JobProperty, Reader.GetInteger("JobId"))
            LoadProperty(_SourceTransactionIdProperty, Reader.GetInteger("SourceTransactionId"))
            LoadPropertyConvert(Of TransactionType, Integer)(_SourceTransactionTypeProperty, Reader.GetInteger("SourceTransactionTypeId"))
            LoadProperty(_CustomerProperty, Reader.GetInteger("CustomerId"))
            LoadProperty(_ReferenceProperty, Reader.GetString("Reference"))
            LoadProperty(_TransactionDateProperty, Reader.GetDateTime("TransactionDate"))
            LoadProperty(_AgingDateProperty, Reader.GetDateTime("AgingDate"))
            LoadProperty(_AnalysisCodeProperty, Reader.GetInteger("AnalysisCodeId"))
            LoadProperty(_SalesRepresentativeProperty, Reader.GetInteger("SalesRepresentativeId"))
            LoadProperty(_NotesProperty, Reader.GetString("Notes"))
            LoadProperty(_ExchangeRateProperty, Reader.GetDecimal("ExchangeRate"))
            LoadProperty(_ExchangeRateIsFixedProperty, Reader.GetBoolean("ExchangeRateIsFixed"))

            LoadProperty(_DeliveryAddressIdProperty, Reader.GetInteger("DeliveryAddressId"))

            LoadProperty(_InstructionsProperty, Reader.GetString("DeliveryInstructions"))
            LoadProperty(_CustomerNameProperty, Reader.GetString("CustomerName"))
            LoadProperty(_StreetProperty, Reader.GetString("Street"))
            LoadProperty(_SuburbProperty, Reader.GetString("Suburb"))
            LoadProperty(_StateProperty, Reader.GetString("State"))
            LoadProperty(_PostCodeProperty, Reader.GetString("PostCode"))
            LoadProperty(_CountryProperty, Reader.GetString("Country"))
            LoadProperty(_TaxNumberProperty, Reader.GetString("TaxNumber"))
            LoadProperty(_RetentionAmountProperty, Reader.GetDecimal("ForeignRetentionAmount"))
            LoadProperty(_RetentionTaxProperty, Reader.GetDecimal("ForeignRetentionTax"))
            LoadProperty(_RetentionDueDateProperty, Reader.GetNullableDateTime("RetentionDueDate"))
            LoadProperty(_RetentionCommittedProperty, Reader.GetBoolean("RetentionCommitted"))
            LoadProperty(_RetentionTaxCodeProperty, Reader.GetInteger("RetentionTaxCodeId"))
            LoadProperty(_BaseRetentionTaxProperty, TaxEngine.CalculateExclusiveTax(BaseRetentionAmount, RetentionTaxCode, BaseCurrencyDetails.Decimals).TotalTax)
            ' HeadOffice compares the customer id with the job's customer HeadOffice value, which
            ' triggers the lazy JobDetails load for the Job read above.
            LoadProperty(_HeadOfficeProperty, Customer = JobDetails.CustomerDetails.HeadOffice)

            ' A posted row marks the credit processed before the address match and the fetch rules
            ' run, so rules that skip processed credits do nothing.
            If Reader.GetBoolean("IsPosted") Then MarkProcessed()
            ' The address text is not stored; it is recovered by matching DeliveryAddressId in the
            ' customer's address list.
            For Each da In DeliveryAddressList
              If da.Id = DeliveryAddressId Then LoadProperty(_DeliveryAddressProperty, da.ToString())
            Next
            _CreatedBy = Reader.GetString("CreatedBy")
            _CreationDateTime = Reader.GetDateTime("CreatedOn")
            _LastModifiedBy = Reader.GetString("LastModifiedBy")
            _LastModifiedDateTime = Reader.GetDateTime("LastModifiedOn")
            ' The second result set holds the lines, read by JobCreditLineList.GetList from the
            ' same reader.
            Reader.NextResult()
            LoadProperty(_LinesProperty, JobCreditLineList.GetList(Reader))
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(System.Enum.GetName(GetType(TransactionType), Me.TransactionType), criteria.Value))

            ' Fetch-state rules run first on the header and then on the lines property. This
            ' refreshes the floating exchange rate for unprocessed credits.
            CheckRules(ValidationRuleState.OnFetch)
            CheckRules(ValidationRuleState.OnFetch, _LinesProperty)
          End Using
        End Using
      End Using
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Insert()
      ' Saves unposted inside a transaction scope; only DoProcess saves with IsPosted True.
      OnInsertUpdate(False)
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()
      OnInsertUpdate(False)
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of JobCredit, Integer))
      Using Database As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        ' The log entry is written before the stored procedure deletes the row.
        Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
        Using Command As SqlClient.SqlCommand = Database.Connection.CreateCommand
          Command.CommandType = CommandType.StoredProcedure
          Command.CommandText = "[jc].[deleteJobCredit]"
          With Command
            .Parameters.AddWithValue("@JobCreditId", criteria.Value)
            .ExecuteNonQuery()
          End With
        End Using
      End Using
    End Sub

    Private Sub OnInsertUpdate(ByVal IsPosted As Boolean)
      Using database As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        'Cache info required after execution.
        If IsAutomatic AndAlso IsNew Then
          LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))
        End If

        Using command As SqlClient.SqlCommand = database.Connection.CreateCommand
          command.CommandType = CommandType.StoredProcedure
          command.CommandText = "[jc].[mergeJobCredit]"
          With command
            ' Id and LastModifiedOn are in/out parameters, so the procedure returns the stored id
            ' and timestamp.
            Dim id = .Parameters.AddWithValue("@JobCreditId", Me.Id)
            id.Direction = ParameterDirection.InputOutput
            Dim lastModifiedOn = .Parameters.AddWithValue("@LastModifiedOn", Date.Now)
            lastModifiedOn.Direction = ParameterDirection.InputOutput
            .Parameters.AddWithValue("@JobCreditNumber", TransactionNumber)
            .Parameters.AddWithValue("@JobId", Job)
            .Parameters.AddWithValue("@SourceTransactionId", SourceTransactionId)
            .Parameters.AddWithValue("@SourceTransactionTypeId", SourceTransactionType)
            .Parameters.AddWithValue("@CustomerId", Customer)
            .Parameters.AddWithValue("@Reference", Reference)
            .Parameters.AddWithValue("@TransactionDate", TransactionDate)
            .Parameters.AddWithValue("@AgingDate", AgingDate)
            .Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
            .Parameters.AddWithValue("@IsPosted", IsPosted)
            .Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
            .Parameters.AddWithValue("@SalesRepresentativeId", SalesRepresentative)
            .Parameters.AddWithValue("@RetentionCommitted", RetentionCommitted)
            ' The due date is sent only when RetentionDueDate has a value, which requires the
            ' retention to be committed.
            If RetentionDueDate.HasValue Then .Parameters.AddWithValue("@RetentionDueDate", RetentionDueDate)
            ' Base and transaction-currency amounts are both saved. Retention is sent as its base
            ' and foreign pairs, and Total and InvoiceTotal likewise.
            .Parameters.AddWithValue("@RetentionAmount", BaseRetentionAmount)
            .Parameters.AddWithValue("@RetentionTaxCodeId", RetentionTaxCode)
            .Parameters.AddWithValue("@RetentionTax", BaseRetentionTax)
            .Parameters.AddWithValue("@Total", BaseTotal)
            .Parameters.AddWithValue("@InvoiceTotal", BaseInvoiceTotal)
            .Parameters.AddWithValue("@ForeignRetentionAmount", RetentionAmount)
            .Parameters.AddWithValue("@ForeignRetentionTax", RetentionTax)
            .Parameters.AddWithValue("@ForeignTotal", Total)
            .Parameters.AddWithValue("@ForeignInvoiceTotal", InvoiceTotal)
            .Parameters.AddWithValue("@CurrencyId", CurrencyDetails.Id)
            .Parameters.AddWithValue("@ExchangeRateIsFixed", ExchangeRateIsFixed)
            .Parameters.AddWithValue("@ExchangeRate", ExchangeRate)
            .Parameters.AddWithValue("@DeliveryInstructions", Instructions)
            .Parameters.AddWithValue("@DeliveryAddressId", DeliveryAddressId)
            .Parameters.AddWithValue("@Notes", Notes)
            .Parameters.AddWithValue("@CustomerName", CustomerName)
            .Parameters.AddWithValue("@Street", Street)
            .Parameters.AddWithValue("@Suburb", Suburb)
            .Parameters.AddWithValue("@State", State)
            .Parameters.AddWithValue("@PostCode", PostCode)
            .Parameters.AddWithValue("@Country", Country)
            .Parameters.AddWithValue("@TaxNumber", TaxNumber)
            .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
            .Parameters.AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
            ' Batch, sequence and committed retention values are sent only when saving as posted.
            If IsPosted Then
              .Parameters.AddWithValue("@BatchNo", BatchNo)
              .Parameters.AddWithValue("@SequenceNo", SequenceNo)
              .Parameters.AddWithValue("@RetentionCommittedAmount", BaseRetentionToBeCommitted)
            End If
            .ExecuteNonQuery()
            _LastModifiedBy = Principal.CurrentPrincipal.UserName
            ' Audit values are taken from the parameters after execution so they match what the
            ' database stored.
            _LastModifiedDateTime = Convert.ToDateTime(lastModifiedOn.Value)
            ' The object is still new at this point, so its id and creation audit fields are taken
            ' from the output parameter.
            If IsNew Then
              LoadProperty(_IdProperty, Convert.ToInt32(id.Value))
              _CreatedBy = _LastModifiedBy
              _CreationDateTime = _LastModifiedDateTime
            End If

            ' The log action is Process for a posted save, otherwise Create or Modify depending on
            ' whether the object is new.
            If IsPosted Then
              Admin.ApplicationLog.WriteEntry(Convert.ToInt32(id.Value), Me.GetType, ApplicationLogAction.Process)
            Else
              Admin.ApplicationLog.WriteEntry(Convert.ToInt32(id.Value), Me.GetType, If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Modify))
            End If
          End With

          ' update child objects
          FieldManager.UpdateChildren(Me, IsPosted)
        End Using
      End Using
    End Sub

#End Region

#End Region

#Region "Document Type Specific"

    Private ReadOnly Property HasSourceDocument() As Boolean
      Get
        ' Any existing line counts as having a source document, which blocks further copying.
        Return Lines.Count > 0
      End Get
    End Property

    Public ReadOnly Property AllowedSourceDocuments() As List(Of TransactionType)
      Get
        ' Only job costed invoices and job pre-invoices can seed a credit.
        Return New List(Of TransactionType) From {TransactionType.JobCostedInvoice, TransactionType.JobPreInvoice}
      End Get
    End Property

    Public Sub AddSourceDocument(ByVal documents As List(Of TransactionFinderInfo))
      For Each sourceDocument In documents
        ' Only acts while the credit has no lines, so after the first document adds lines, later
        ' documents in the list are skipped without checks. The type check and its
        ' ArgumentException apply only while the list is empty.
        If Lines.Distinct.Count = 0 Then
          If Not AllowedSourceDocuments.Contains(sourceDocument.TransactionType) Then Throw New ArgumentException(String.Format("Invalid transaction type passed, cannot accept {0} in a {1}", System.Enum.GetName(GetType(TransactionType), sourceDocument.TransactionType).ToFriendlyName, Me.GetType.Name.ToFriendlyName))
          Select Case sourceDocument.TransactionType
            Case TransactionType.JobCostedInvoice
              AddSourceDocument(JobCostedInvoice.ReadObject(sourceDocument.Id))
            Case TransactionType.JobPreInvoice
              AddSourceDocument(JobPreInvoice.ReadObject(sourceDocument.Id))
          End Select
        End If
      Next
      ' Fetch-state rules run after copying, which refreshes a floating rate but does not
      ' recalculate lines.
      CheckRules(ValidationRuleState.OnFetch)
    End Sub

    Private Sub AddSourceDocument(ByVal source As JobCostedInvoice)
      ' Does nothing if lines already exist.
      If HasSourceDocument Then Exit Sub

      ' copy header details
      SetProperty(_JobProperty, source.Job)
      SetProperty(_CustomerProperty, source.Customer)

      LoadProperty(_SourceTransactionIdProperty, source.Id)
      LoadProperty(_SourceTransactionTypeProperty, TransactionType.JobCostedInvoice)
      LoadProperty(_CustomerNameProperty, source.CustomerName)
      LoadProperty(_TaxNumberProperty, source.TaxNumber)
      LoadProperty(_StreetProperty, source.Street)
      LoadProperty(_SuburbProperty, source.Suburb)
      LoadProperty(_StateProperty, source.State)
      LoadProperty(_CountryProperty, source.Country)
      LoadProperty(_PostCodeProperty, source.PostCode)

      LoadProperty(_RetentionCommittedProperty, source.RetentionCommitted)
      LoadProperty(_RetentionDueDateProperty, source.RetentionDueDate)
      LoadProperty(_RetentionAmountProperty, source.RetentionAmount)
      LoadProperty(_RetentionTaxCodeProperty, source.RetentionTaxCode)

      ' Loaded after the customer rules have run, so the source's rate replaces any rate those
      ' rules set.
      LoadProperty(_ExchangeRateProperty, source.ExchangeRate)

      LoadProperty(_InstructionsProperty, source.Instructions)
      LoadProperty(_ReferenceProperty, source.Reference)
      ' At header level the source's analysis code is copied unless the code is forced and the
      ' source's value is 0. Sales representatives are handled the same way.
      If Defaults.JC.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
        If Not Defaults.JC.ForceAnalysisCode OrElse (Defaults.JC.ForceAnalysisCode AndAlso source.AnalysisCode <> 0) Then SetProperty(_AnalysisCodeProperty, source.AnalysisCode)
      End If
      If Defaults.JC.SalesRepLevel = TransactionLevelMethod.ByHeader Then
        If Not Defaults.JC.ForceSalesRep OrElse (Defaults.JC.ForceSalesRep AndAlso source.SalesRepresentative <> 0) Then SetProperty(_SalesRepresentativeProperty, source.SalesRepresentative)
      End If
      ' Uses the source address whose id matches; if none matches, ChangeDeliveryAddress receives
      ' Nothing and clears the address.
      ChangeDeliveryAddress(source.DeliveryAddressList.FirstOrDefault(Function(o) o.Id = source.DeliveryAddressId))

      CopyHeaderCustomFieldData(source)

      ' Lines are copied with list events suspended and keep their source line numbers; the
      ' previous event flag is restored in Finally.
      Dim raise = Lines.RaiseListChangedEvents
      Try
        Lines.RaiseListChangedEvents = False
        For Each line In source.Lines
          Lines.Add(JobCreditLine.NewObject(line, Me, line.LineNo))
        Next
      Finally
        Lines.RaiseListChangedEvents = raise
      End Try
    End Sub


    ''' <summary>
    ''' Same copy sequence as the JobCostedInvoice overload, recording JobPreInvoice as the source
    ''' type.
    ''' </summary>
    Private Sub AddSourceDocument(ByVal source As JobPreInvoice)
      If HasSourceDocument Then Exit Sub

      ' copy header details
      SetProperty(_JobProperty, source.Job)
      SetProperty(_CustomerProperty, source.Customer)

      LoadProperty(_SourceTransactionIdProperty, source.Id)
      LoadProperty(_SourceTransactionTypeProperty, TransactionType.JobPreInvoice)
      LoadProperty(_CustomerNameProperty, source.CustomerName)
      LoadProperty(_TaxNumberProperty, source.TaxNumber)
      LoadProperty(_StreetProperty, source.Street)
      LoadProperty(_SuburbProperty, source.Suburb)
      LoadProperty(_StateProperty, source.State)
      LoadProperty(_CountryProperty, source.Country)
      LoadProperty(_PostCodeProperty, source.PostCode)

      LoadProperty(_RetentionCommittedProperty, source.RetentionCommitted)
      LoadProperty(_RetentionDueDateProperty, source.RetentionDueDate)
      LoadProperty(_RetentionAmountProperty, source.RetentionAmount)
      LoadProperty(_RetentionTaxCodeProperty, source.RetentionTaxCode)

      LoadProperty(_ExchangeRateProperty, source.ExchangeRate)

      LoadProperty(_InstructionsProperty, source.Instructions)
      LoadProperty(_ReferenceProperty, source.Reference)
      If Defaults.JC.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
        If Not Defaults.JC.ForceAnalysisCode OrElse (Defaults.JC.ForceAnalysisCode AndAlso source.AnalysisCode <> 0) Then SetProperty(_AnalysisCodeProperty, source.AnalysisCode)
      End If
      If Defaults.JC.SalesRepLevel = TransactionLevelMethod.ByHeader Then
        If Not Defaults.JC.ForceSalesRep OrElse (Defaults.JC.ForceSalesRep AndAlso source.SalesRepresentative <> 0) Then SetProperty(_SalesRepresentativeProperty, source.SalesRepresentative)
      End If
      ChangeDeliveryAddress(source.DeliveryAddressList.FirstOrDefault(Function(o) o.Id = source.DeliveryAddressId))

      CopyHeaderCustomFieldData(source)

      Dim raise = Lines.RaiseListChangedEvents
      Try
        Lines.RaiseListChangedEvents = False
        For Each line In source.Lines
          Lines.Add(JobCreditLine.NewObject(line, Me, line.LineNo))
        Next
      Finally
        Lines.RaiseListChangedEvents = raise
      End Try
    End Sub

    ''' <summary>
    ''' Copies values into this credit's extended properties by matching names; properties with no
    ''' match in the source keep their current values.
    ''' </summary>
    Private Sub CopyHeaderCustomFieldData(ByVal source As JobCostedInvoice)
      For Each extendedProperty In ExtendedProperties
        Dim match = source.ExtendedProperties.FirstOrDefault(Function(c) c.Name = extendedProperty.Name)
        If match IsNot Nothing Then extendedProperty.ObjectValue = match.ObjectValue
      Next
    End Sub

    ''' <summary>
    ''' Same name-matching copy for a job pre-invoice source.
    ''' </summary>
    Private Sub CopyHeaderCustomFieldData(ByVal source As JobPreInvoice)
      For Each extendedProperty In ExtendedProperties
        Dim match = source.ExtendedProperties.FirstOrDefault(Function(c) c.Name = extendedProperty.Name)
        If match IsNot Nothing Then extendedProperty.ObjectValue = match.ObjectValue
      Next
    End Sub

#End Region


  End Class

End Namespace
