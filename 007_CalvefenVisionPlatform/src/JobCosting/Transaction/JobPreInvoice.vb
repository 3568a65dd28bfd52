' Represents a job pre-invoice as a CSLA business object: a header tied to one job, plus a list of
' lines. The header's customer, currency, exchange rate, retention tax code and tax-invoice
' snapshot are derived from cached job and customer details. Editing the job or head-office flag
' fires a chain of validation rules that refills the customer, rate, delivery and tax details.
' Line changes rerun the lines rules, which recalculate retention and then retention tax. Amounts
' are held in the customer's currency and converted to base currency by dividing by the exchange
' rate. Saving goes through one merge procedure; processing marks every line dirty, saves with the
' posted flag, supplies debtor, job and general ledger postings to the base class, and can then
' process an attached receipt.
Option Explicit On

Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Primitive
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.TaxEngine
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Debtors.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Validation

Namespace JobCosting.Transaction

    <Serializable()> _
    Public NotInheritable Class JobPreInvoice
        Inherits CalvefenTransactionBase(Of JobPreInvoice, JobPreInvoiceLineList, JobPreInvoiceLine)
        Implements IForeignExchange
        Implements ITransactionDocument
        Implements Core.ExtendedProperties.IExtendedProperty
        Implements Core.ICloneAsNew

#Region " Transaction "

        ''' <summary>
        ''' The friendly name of a column, written with or without SQL brackets: "[TransactionDate]"
        ''' gives "Transaction Date".
        ''' </summary>
        Private Shared Function GetSqlBracketFriendlyName(ByVal columnName As String) As String
            Return columnName.Trim("["c, "]"c).ToFriendlyName()
        End Function


        ''' <summary>
        ''' Also serves as the parent key for extended properties through
        ''' IExtendedProperty.ParentID. New and cloned objects take a value from GetNextId. After an
        ''' insert, the merge procedure's returned id replaces it.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer Implements Core.ExtendedProperties.IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

#End Region

#Region " Job "

        ''' <summary>
        ''' Changing the job runs, by priority, JobValidated and SetDeliveryAddress, then
        ''' JobUpdated, then UpdateTaxInfo. Between them they refill the customer, exchange rate,
        ''' retention tax code, delivery address and tax snapshot, so every header field that
        ''' depends on the job follows a new job.
        ''' </summary>
        Public Shared ReadOnly _JobProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)( _
            Function(c) c.Job, _
            GetSqlBracketFriendlyName("Job"))
        <Required()> _
        Public Property Job As Integer
            Get
                Return GetProperty(_JobProperty)
            End Get
            Set(value As Integer)
                ' The equality guard keeps an unchanged assignment from reaching SetProperty, so
                ' assigning the same job again does not restart the job rule chain.
                If Job <> value Then
                    SetProperty(_JobProperty, value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Looked up by job id through the shared detail cache on each access. Project, remarks,
        ''' retention policy, invoicing method and the job's to-date figures all read through it.
        ''' </summary>
        Public ReadOnly Property JobDetails() As JobDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of JobDetailInfo)(Job)
            End Get
        End Property

#End Region

#Region " Customer "

        ''' <summary>
        ''' CanWriteProperty never allows a direct write. Within this class it is loaded by
        ''' JobUpdated (the job's customer or its head office), by fetch and by FetchAndClone.
        ''' Changing it reruns the customer rules and, as a dependent, the reference rules.
        ''' </summary>
        Public Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)( _
            Function(c) c.Customer, _
            GetSqlBracketFriendlyName("Customer"))
        Public ReadOnly Property Customer As Integer ' Updated by Job Info
            Get
                Return GetProperty(_CustomerProperty)
            End Get
        End Property

        ''' <summary>
        ''' When true and the job's customer has a head office, JobUpdated bills the head-office
        ''' account instead of the job's own customer. Editing it reruns JobUpdated and
        ''' UpdateTaxInfo. On fetch it is derived by comparing the stored customer with the job
        ''' customer's head office.
        ''' </summary>
        Public Shared ReadOnly _HeadOfficeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)( _
            Function(c) c.HeadOffice, _
            GetSqlBracketFriendlyName("HeadOffice"))
        Public Property HeadOffice As Boolean
            Get
                Return GetProperty(_HeadOfficeProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_HeadOfficeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The customer's group supplies the currency. CurrencyDetails, ExchangeRate and every
        ''' rounding by currency decimals therefore depend on Customer being loaded before they are
        ''' read.
        ''' </summary>
        Public ReadOnly Property CustomerDetails() As CustomerDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(Me.Customer)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Read from the job; JobValidated rejects any job whose invoicing method is Fixed.
        ''' </summary>
        Public ReadOnly Property JobInvoicingMethod As Enumerations.JobInvoicingMethod
            Get
                Return JobDetails.JobInvoicingMethod
            End Get
        End Property

#Region " Transaction Date "

        ''' <summary>
        ''' During ordinary edits a change copies the value into AgingDate through
        ''' TransactionDateUpdated, then checks it against valid transaction dates and turnover
        ''' years. CanWriteProperty locks it once processed, even when writes after processing are
        ''' otherwise allowed.
        ''' </summary>
        Public Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)( _
            Function(c) c.TransactionDate, _
            GetSqlBracketFriendlyName("TransactionDate"))
        Public Property TransactionDate As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Also used to name the extended property lists and returned through both
        ''' ITransactionDocument type members.
        ''' </summary>
        Public Overrides ReadOnly Property TransactionType() As Enumerations.TransactionType
            Get
                Return Enumerations.TransactionType.JobPreInvoice
            End Get
        End Property

#End Region

#Region " Analysis Code "

        ''' <summary>
        ''' Kept at header level only when the job-costing defaults set analysis codes by header.
        ''' Otherwise AnalysisCodeValueUpdated resets it to zero. At header level a change is pushed
        ''' to every line.
        ''' </summary>
        Public Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)( _
            Function(c) c.AnalysisCode, _
            GetSqlBracketFriendlyName("AnalysisCode"))
        Public Property AnalysisCode As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

#End Region

#Region " Sales Rep "

        ''' <summary>
        ''' Follows the same header-or-line pattern as the analysis code, driven by the sales
        ''' representative level in the job-costing defaults.
        ''' </summary>
        Public Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)( _
            Function(c) c.SalesRepresentative, _
            GetSqlBracketFriendlyName("SalesRepresentative"))
        Public Property SalesRepresentative As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SalesRepresentativeProperty, value)
            End Set
        End Property

#End Region

#Region " Project "

        ''' <summary>
        ''' Neither value is stored on the pre-invoice; both come from the job. Project is attached
        ''' to every general ledger auto posting.
        ''' </summary>
        Public ReadOnly Property Project As Integer
            Get
                Return JobDetails.ProjectId
            End Get
        End Property

        Public ReadOnly Property ProjectDetails() As ProjectDetailInfo
            Get
                Return JobDetails.ProjectDetails
            End Get
        End Property

#End Region

#Region " Reference "

        ''' <summary>
        ''' Required when the customer demands a reference. Duplicates against other pre-invoices
        ''' for the same customer raise a warning, not an error.
        ''' </summary>
        Public Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)( _
            Function(c) c.Reference, _
            GetSqlBracketFriendlyName("Reference"))
        <StringLength(25)> _
        Public Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

#End Region

#Region " Notes"

        Public Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)( _
            Function(c) c.Notes, _
            GetSqlBracketFriendlyName("Notes"))
        Public Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

#End Region

#Region " Instructions "

        ''' <summary>
        ''' Registered under the friendly name of the DeliveryInstructions column, which is the
        ''' column it is fetched from and saved to. During ordinary edits, SetDeliveryAddress
        ''' overwrites it with the customer's delivery instructions whenever the job changes.
        ''' </summary>
        Public Shared ReadOnly _InstructionsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)( _
            Function(c) c.Instructions, _
            GetSqlBracketFriendlyName("DeliveryInstructions"))
        <StringLength(255)> _
        Public Property Instructions As String
            Get
                Return GetProperty(_InstructionsProperty)
            End Get
            Set(value As String)
                SetProperty(_InstructionsProperty, value)
            End Set
        End Property

#End Region

#Region " Postal/Physical Address "

        Public ReadOnly Property PostalAddress() As String
            Get
                ' Both addresses are formatted from the billed customer's details on every read;
                ' they are not stored on the pre-invoice.
                Return CustomerDetails.PostalAddress.ToString
            End Get
        End Property

        Public ReadOnly Property PhysicalAddress() As String
            Get
                Return CustomerDetails.PhysicalAddress.ToString
            End Get
        End Property

#End Region

#Region " Remarks "

        Public ReadOnly Property Remarks As String
            Get
                ' Taken live from the job, so it shows the job's current remarks, not those at the
                ' time of invoicing.
                Return JobDetails.Remarks
            End Get
        End Property

#End Region

#Region " Delivery Address "

        ''' <summary>
        ''' Holds the display text of the chosen delivery address. The id and text are set together
        ''' by ChangeDeliveryAddress, SetDeliveryAddress and fetch; only the id is saved.
        ''' </summary>
        Public Shared ReadOnly _DeliveryAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)( _
           Function(c) c.DeliveryAddress, _
           GetSqlBracketFriendlyName("DeliveryAddress"))
        Public ReadOnly Property DeliveryAddress() As String
            Get
                Dim addressDisplay As New System.Text.StringBuilder
                ' Blank or whitespace-only text yields the placeholder message followed by a line
                ' break from AppendLine. Otherwise the trimmed stored text is returned with no
                ' trailing break.
                If String.IsNullOrEmpty(Me.ReadProperty(_DeliveryAddressProperty)) _
                        OrElse String.IsNullOrWhiteSpace(Me.ReadProperty(_DeliveryAddressProperty).Trim) Then
                    addressDisplay.AppendLine("No delivery address details provided")
                Else
                    addressDisplay.Append(Me.ReadProperty(_DeliveryAddressProperty).Trim)
                End If
                Return addressDisplay.ToString
            End Get
        End Property

        ''' <summary>
        ''' Zero means no address selected. Within this class it changes only through
        ''' ChangeDeliveryAddress, SetDeliveryAddress and fetch, since the property itself has no
        ''' setter.
        ''' </summary>
        Public Shared _DeliveryAddressIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)( _
           Function(c) c.DeliveryAddressId, _
           GetSqlBracketFriendlyName("DeliveryAddressId"))
        Public ReadOnly Property DeliveryAddressId As Integer
            Get
                Return GetProperty(_DeliveryAddressIdProperty)
            End Get
        End Property

        Public ReadOnly Property DeliveryAddressList() As DeliveryAddressDetailInfoList
            Get
                ' Built from the job's customer rather than Customer, so when a head office is
                ' billed the addresses still belong to the job's own customer. The current address
                ' id is passed along with the customer id.
                Return DeliveryAddressDetailInfoList.GetList(JobDetails.CustomerDetails.Id, Me.DeliveryAddressId)
            End Get
        End Property

#End Region

#Region " Aging Date "

        ''' <summary>
        ''' Follows TransactionDate during ordinary edits. New and cloned invoices take the system
        ''' date.
        ''' </summary>
        Public Shared ReadOnly _AgingDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)( _
           Function(c) c.AgingDate, _
           GetSqlBracketFriendlyName("AgingDate"))
        Public Property AgingDate As Date
            Get
                Return GetProperty(_AgingDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_AgingDateProperty, value)
            End Set
        End Property

#End Region

#Region " UnRealised Gains "

        ''' <summary>
        ''' The difference, in base currency, between the invoice total converted at the currency's
        ''' current buy rate and the stored base invoice total. It applies only to a floating rate
        ''' in a foreign currency whose rate differs from the buy rate; otherwise Nothing is
        ''' returned, which a Decimal reads as zero. Example: InvoiceTotal 110 at a rate of 1.0 with
        ''' a buy rate of 1.1 gives 100.00 − 110.00 = −10.00.
        ''' </summary>
        Public ReadOnly Property UnRealisedGain As Decimal
            Get
                If Not Me.ExchangeRateIsFixed AndAlso Not Me.CurrencyDetails.IsBaseCurrency Then
                    If Not ExchangeRate.Equals(CurrencyDetails.BuyRate) Then
                        Return Decimal.Subtract(Decimal.Round(Decimal.Divide(InvoiceTotal, CurrencyDetails.BuyRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero), BaseInvoiceTotal)
                    End If
                End If
                Return Nothing
            End Get
        End Property

#End Region

#Region " Exchange Rate Fixed "

        ''' <summary>
        ''' The description and sort-order attributes label and order the rate fields.
        ''' CanWriteProperty allows a write only for a valid currency that is not the base currency.
        ''' </summary>
        <resources.Resource.Description("Rates-Fixed"), Resources.Resource.SortOrder(9)>
        Public Shared ReadOnly _ExchangeRateIsFixedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)( _
            Function(c) c.ExchangeRateIsFixed)
        Public Property ExchangeRateIsFixed() As Boolean _
            Implements IForeignExchange.ExchangeRateIsFixed
            Get
                Return GetProperty(_ExchangeRateIsFixedProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_ExchangeRateIsFixedProperty, Value)
            End Set
        End Property

#End Region

#Region " Exchange Rate "

        <resources.Resource.Description("Rates-Rate"), Resources.Resource.SortOrder(10)>
        Public Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)( _
            Function(c) c.ExchangeRate)
        Public Property ExchangeRate() As Decimal Implements IForeignExchange.ExchangeRate
            Get
                ' A base-currency customer always reads a rate of 1 whatever value is stored, so
                ' every base conversion leaves amounts unchanged.
                If CurrencyDetails.Id = BaseCurrencyDetails.Id Then
                    Return 1
                End If
                Return GetProperty(_ExchangeRateProperty)
            End Get
            Set(ByVal Value As Decimal)
                ' Setting the rate reruns ExchangeRateChanged, which lets each line update itself
                ' for the new rate during ordinary edits.
                SetProperty(_ExchangeRateProperty, Value)
            End Set
        End Property

#End Region

#Region " Use Foreign Exchange "

        ''' <summary>
        ''' True only for a valid customer whose currency is valid and is not the base currency.
        ''' </summary>
        Public ReadOnly Property UseForeignExchange() As Boolean Implements IForeignExchange.UseForeignExchange
            Get
                Return (Not CurrencyDetails.IsBaseCurrency AndAlso CustomerDetails.IsValid AndAlso CurrencyDetails.IsValid)
            End Get
        End Property

        ''' <summary>
        ''' Only the transaction date is submitted to the base class's date checks; the aging date
        ''' is not.
        ''' </summary>
        Protected Overrides ReadOnly Property TransactionDatesToCheck() As IEnumerable(Of Date)
            Get
                Return New List(Of Date) From {Me.TransactionDate}
            End Get
        End Property

        ''' <summary>
        ''' Returns False. Throughout this class, foreign amounts are divided by ExchangeRate to
        ''' reach base, and base amounts are multiplied by it to reach foreign.
        ''' </summary>
        Private ReadOnly Property CurrencyDetailsInverted As Boolean Implements IForeignExchange.CurrencyDetailsInverted
            Get
                Return False
            End Get
        End Property

#End Region

#Region " Extended Properties "

        ''' <summary>
        ''' Loaded at create and fetch with the list for this transaction type, keyed by zero on
        ''' create and by the pre-invoice id on fetch.
        ''' </summary>
        Public Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) _
            = RegisterProperty(Of ExtendedPropertyList)(Function(c) c.ExtendedProperties)

        Public ReadOnly Property ExtendedProperties() _
            As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                Return Me.GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        Public Shared ReadOnly _LinesExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyTemplateItemInfoList) _
        = RegisterProperty(Of ExtendedPropertyTemplateItemInfoList)(Function(c) c.LinesExtendedProperties,
                                                                    RelationshipTypes.LazyLoad)
        Public ReadOnly Property LinesExtendedProperties As ExtendedPropertyTemplateItemInfoList
            Get
                ' Lazy: the first read loads the template list named from the transaction type
                ' with Line appended, giving JobPreInvoiceLine, with zero as the key. Later reads
                ' return the loaded field.
                If Not FieldManager.FieldExists(_LinesExtendedPropertiesProperty) Then
                    LoadProperty(_LinesExtendedPropertiesProperty, ExtendedPropertyTemplateItemInfoList.GetList(
                        $"{System.Enum.GetName(GetType(Enumerations.TransactionType), Me.TransactionType)}Line", 0))
                End If
                Return GetProperty(_LinesExtendedPropertiesProperty)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Set only by PayAndProcess and cleared again if processing fails with a data portal
        ''' exception. DoAfterProcess processes it and stores the processed result in its place.
        ''' </summary>
        Public Shared ReadOnly _ReceiptProperty As PropertyInfo(Of Receipt) = _
            RegisterProperty(Of Receipt)( _
            Function(c) c.Receipt, RelationshipTypes.LazyLoad)
        Public ReadOnly Property Receipt() As Receipt
            Get
                Return GetProperty(_ReceiptProperty)
            End Get
        End Property

#Region " Retention "

#Region " Policy "

        ''' <summary>
        ''' Comes from the job. An invalid policy makes CanWriteProperty lock the retention amount,
        ''' committed flag, due date and tax code.
        ''' </summary>
        Public ReadOnly Property RetentionPolicyDetails() As RetentionPolicyDetailInfo
            Get
                Return Me.JobDetails.RetentionPolicy
            End Get
        End Property

        Public ReadOnly Property RetentionPolicy() As Integer
            Get
                Return Me.RetentionPolicyDetails.Id
            End Get
        End Property

#End Region

#Region " Retention "

        ''' <summary>
        ''' Holds the last tax engine result for retention. CalculateRetentionTax runs the engine
        ''' twice, foreign then base, so afterwards this holds the base-currency result that
        ''' RetentionTaxPosting turns into tax postings. The constructor creates it so TotalTax can
        ''' be read before the first calculation.
        ''' </summary>
        Private vRetentionTaxResult As TaxEngine.TaxResult

#Region " Retention Amount "

        ''' <summary>
        ''' Held in the customer's currency and saved as ForeignRetentionAmount; the base amount is
        ''' derived on demand by BaseRetentionAmount. CalculateRetention refills it from the job's
        ''' retention rule, and users may edit it while unprocessed under a valid policy.
        ''' </summary>
        Public Shared ReadOnly _RetentionAmountProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)( _
             Function(c) c.RetentionAmount, _
             GetSqlBracketFriendlyName("ForeignRetentionAmount"))
        Public Property RetentionAmount As Decimal
            Get
                Return GetProperty(_RetentionAmountProperty)
            End Get
            Set(value As Decimal)
                ' Rounds half away from zero to the currency's decimals before storing: 12.345
                ' with two decimals becomes 12.35. LoadProperty bypasses this setter, which is why
                ' CalculateRetention and fetch paths round for themselves or load stored values.
                value = Decimal.Round(value, Me.CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                SetProperty(_RetentionAmountProperty, value)
            End Set
        End Property

#End Region

#Region " Due Date "

        Public Shared ReadOnly _RetentionDueDateProperty As PropertyInfo(Of Date?) = _
            RegisterProperty(Of Date?)( _
            Function(c) c.RetentionDueDate, _
            GetSqlBracketFriendlyName("RetentionDueDate"))
        Public Property RetentionDueDate As Date?
            Get
                ' An uncommitted retention reads as having no due date even when a value is
                ' stored. As a result, the merge leaves out the due-date parameter in that case.
                If Not Me.RetentionCommitted Then Return Nothing

                Return GetProperty(_RetentionDueDateProperty)
            End Get
            Set(value As Date?)
                SetProperty(_RetentionDueDateProperty, value)
            End Set
        End Property

#End Region

#Region " Commited "

        ''' <summary>
        ''' During ordinary edits, turning this on sets a due date one month after the transaction
        ''' date, and turning it off clears it. The due-date rules rerun as a dependent.
        ''' </summary>
        Public Shared ReadOnly _RetentionCommittedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)( _
          Function(c) c.RetentionCommitted, _
          GetSqlBracketFriendlyName("RetentionCommitted"))
        Public Property RetentionCommitted As Boolean
            Get
                Return GetProperty(_RetentionCommittedProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_RetentionCommittedProperty, value)
            End Set
        End Property

#End Region

#Region " Tax Amount "

        ''' <summary>
        ''' The foreign-currency tax on the retention. It has no setter: only CalculateRetentionTax
        ''' and fetch load it.
        ''' </summary>
        Public Shared ReadOnly _RetentionTaxProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)( _
            Function(c) c.RetentionTax, _
            GetSqlBracketFriendlyName("ForeignRetentionTax"))
        Public ReadOnly Property RetentionTax As Decimal
            Get
                Return GetProperty(_RetentionTaxProperty)
            End Get
        End Property

#End Region

#Region " Retention Total "

        ''' <summary>
        ''' Subtracted from Total to give InvoiceTotal, so the customer is billed net of both the
        ''' retention and its tax.
        ''' </summary>
        Public ReadOnly Property RetentionTotal As Decimal
            Get
                Return Decimal.Add(Me.RetentionAmount, Me.RetentionTax)
            End Get
        End Property

#End Region

#Region " Base Retention Amount "

        ''' <summary>
        ''' Converts the foreign retention to base by dividing by the rate and rounding to base
        ''' decimals: 35.00 at 0.7 gives 50.00. The merge saves this as RetentionAmount, and the job
        ''' and general ledger postings use it.
        ''' </summary>
        Public ReadOnly Property BaseRetentionAmount As Decimal
            Get
                Return Decimal.Round(DecimalExtensions.SafeDivide(Me.RetentionAmount, ExchangeRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

#End Region

#Region " Base Retention Total "

        Public ReadOnly Property BaseRetentionTotal As Decimal
            Get
                ' Adds the stored base retention tax, which the tax engine calculated from the
                ' base amount, rather than converting the foreign retention tax.
                Return Decimal.Add(BaseRetentionAmount, BaseRetentionTax)
            End Get
        End Property

#End Region

#Region " Base Retention Tax Amount "

        ''' <summary>
        ''' Registered under the RetentionTax column name, which is where the merge saves it. Fetch
        ''' does not read it back but recalculates it from BaseRetentionAmount and the retention tax
        ''' code.
        ''' </summary>
        Public Shared ReadOnly _BaseRetentionTaxProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)( _
            Function(c) c.BaseRetentionTax, _
            GetSqlBracketFriendlyName("RetentionTax"))
        Public ReadOnly Property BaseRetentionTax As Decimal
            Get
                Return GetProperty(_BaseRetentionTaxProperty)
            End Get
        End Property

#End Region

#Region " Tax Code "

        ''' <summary>
        ''' Defaulted by JobUpdated from the customer's tax status. Changing it reruns
        ''' CalculateRetentionTax.
        ''' </summary>
        Public Shared ReadOnly _RetentionTaxCodeProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)( _
            Function(c) c.RetentionTaxCode, _
            GetSqlBracketFriendlyName("RetentionTaxCodeId"))
        Public Property RetentionTaxCode As Integer
            Get
                Return GetProperty(_RetentionTaxCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_RetentionTaxCodeProperty, value)
            End Set
        End Property

#End Region

#End Region

#Region " Retention Ceiling "

        ''' <summary>
        ''' The job's actual ceiling is a base figure. Multiplying by the rate and rounding to the
        ''' customer currency's decimals expresses it in invoice currency. No ceiling gives Nothing.
        ''' </summary>
        Public ReadOnly Property RetentionCeiling As Decimal?
            Get
                If JobDetails.GetActualRetentionCeiling.HasValue Then
                    Return Decimal.Round(JobDetails.GetActualRetentionCeiling.Value * Me.ExchangeRate, Me.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
                Else
                    Return Nothing
                End If
            End Get
        End Property

#End Region

#Region " Retention To Date "

        Public ReadOnly Property RetentionToDate() As Decimal
            Get
                ' The job's retention to date is a base figure, converted to invoice currency like
                ' the ceiling: 200.00 at a rate of 0.7 reads as 140.00.
                Return Decimal.Round(JobDetails.RetentionToDate * Me.ExchangeRate, Me.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

#End Region

#Region " Retention Committed To Date "

        Public ReadOnly Property RetentionCommittedToDate As Decimal
            Get
                Return Decimal.Round(JobDetails.RetentionCommittedToDate * Me.ExchangeRate, Me.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

#End Region

#Region " Retention To Be Commited "

        ''' <summary>
        ''' Zero unless this invoice commits retention. Otherwise it is this invoice's retention
        ''' plus the job's retention to date, less what is already committed: 50 + 200 − 120 = 130.
        ''' </summary>
        Public ReadOnly Property RetentionToBeCommitted As Decimal
            Get
                ' Will be committing what we have invoiced 
                If Not Me.RetentionCommitted Then
                    Return 0
                Else
                    Return Decimal.Subtract(Decimal.Add(Me.RetentionAmount, Me.RetentionToDate), Me.RetentionCommittedToDate)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The base-currency counterpart uses the job's to-date figures unconverted. The merge
        ''' sends it as RetentionCommittedAmount only when posting.
        ''' </summary>
        Public ReadOnly Property BaseRetentionToBeCommitted As Decimal
            Get
                If Not Me.RetentionCommitted Then
                    Return 0
                Else
                    Return Decimal.Subtract(Decimal.Add(Me.BaseRetentionAmount, Me.JobDetails.RetentionToDate), Me.JobDetails.RetentionCommittedToDate)
                End If
            End Get
        End Property

#End Region

#End Region

#Region " Tax Amount "

        ''' <summary>
        ''' Tax and Total are plain sums of the lines' foreign amounts. The base forms divide each
        ''' header sum once by the rate and round, rather than adding up per-line base values.
        ''' </summary>
        Public ReadOnly Property Tax As Decimal
            Get
                Return (From ln In Me.Lines
                        Select lineTax = ln.Tax).Sum
            End Get
        End Property

        Public ReadOnly Property BaseTax As Decimal
            Get
                ' SafeDivide from the shared decimal extensions performs the division. Rounding is
                ' half away from zero to base decimals.
                Return Decimal.Round(DecimalExtensions.SafeDivide(Me.Tax, ExchangeRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

#End Region

#Region " Line Total "

        Public ReadOnly Property Total As Decimal
            Get
                Return (From ln In Me.Lines
                        Select lineTotal = ln.Total).Sum
            End Get
        End Property

        ''' <summary>
        ''' Because the header rounds once, BaseTotal − BaseTax can differ slightly from the summed
        ''' line BaseCharge. AddGeneralLedgerPostings posts that difference for foreign currencies.
        ''' </summary>
        Public ReadOnly Property BaseTotal As Decimal
            Get
                Return Decimal.Round(DecimalExtensions.SafeDivide(Me.Total, ExchangeRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

#End Region

#Region " Cost "

        Public ReadOnly Property Cost As Decimal
            Get
                ' Cost runs the other way from the other amounts: lines hold cost in base
                ' currency, and the foreign figure is the base sum multiplied by the rate, rounded
                ' to customer currency decimals.
                Return Decimal.Round(Me.BaseCost * ExchangeRate, Me.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property BaseCost As Decimal
            Get
                Return (From ln In Me.Lines
                        Select ln.Cost).Sum
            End Get
        End Property

#End Region

#Region " Charge "

        ''' <summary>
        ''' The base form of this total is what CalculateRetention hands to the job's retention
        ''' calculation.
        ''' </summary>
        Public ReadOnly Property Charge As Decimal
            Get
                Return (From ln In Me.Lines
                        Select lineCharge = ln.Charge).Sum
            End Get
        End Property

        Public ReadOnly Property BaseCharge As Decimal
            Get
                Return Decimal.Round(DecimalExtensions.SafeDivide(Me.Charge, ExchangeRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

#End Region

#Region " Invoice Total "

        ''' <summary>
        ''' Invoice tax excludes the retention tax: line tax of 100 with retention tax of 5 leaves
        ''' 95 on the invoice.
        ''' </summary>
        Public ReadOnly Property InvoiceTax As Decimal
            Get
                Return Decimal.Subtract(Me.Tax, Me.RetentionTax)
            End Get
        End Property

        Public ReadOnly Property BaseInvoiceTax As Decimal
            Get
                Return Decimal.Subtract(Me.BaseTax, Me.BaseRetentionTax)
            End Get
        End Property

        ''' <summary>
        ''' Invoice total excludes the whole retention: Total 1100 with retention 50 and retention
        ''' tax 5 gives 1045. The debtor posting and the control account use the base form.
        ''' </summary>
        Public ReadOnly Property InvoiceTotal As Decimal
            Get
                Return Decimal.Subtract(Me.Total, Me.RetentionTotal)
            End Get
        End Property

        Public ReadOnly Property BaseInvoiceTotal As Decimal
            Get
                Return Decimal.Subtract(Me.BaseTotal, Me.BaseRetentionTotal)
            End Get
        End Property

#End Region

#Region " Invoice To Date "

        Public ReadOnly Property InvoicedToDate As Decimal
            Get
                ' The job's invoiced-to-date and total-estimate figures are base amounts,
                ' converted to invoice currency by the rate and rounded to the customer currency's
                ' decimals.
                Return Decimal.Round(JobDetails.InvoicedToDate * Me.ExchangeRate, Me.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

#End Region

#Region " Estimated Total "

        Public ReadOnly Property TotalEstimate As Decimal
            Get
                Return Decimal.Round(JobDetails.TotalEstimateCharge * Me.ExchangeRate, Me.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

#End Region

#Region " Currency "

        Public ReadOnly Property CurrencyCode() As String
            Get
                Return CurrencyDetails.Code
            End Get
        End Property

        Public ReadOnly Property CurrencySymbol() As String
            Get
                Return CurrencyDetails.Symbol
            End Get
        End Property

        Public ReadOnly Property CurrencyDetails() As Common.CurrencyDetailInfo Implements IForeignExchange.CurrencyDetails
            Get
                ' The currency belongs to the billed customer's group, not to the invoice itself.
                ' If Customer changes, the currency, rate handling and roundings all follow.
                Return Me.CustomerDetails.Group.Currency
            End Get
        End Property

#End Region

#Region " Name "

        ''' <summary>
        ''' The name and address fields below are a snapshot of the customer as it should appear on
        ''' a tax invoice. UpdateTaxInfo copies them from the customer, and CanWriteProperty makes
        ''' them editable only while TaxInformationRequired is true.
        ''' </summary>
        Public Shared ReadOnly _CustomerNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)( _
             Function(c) c.CustomerName, _
             GetSqlBracketFriendlyName("CustomerName"))
        <StringLength(50)> _
        Public Property CustomerName As String
            Get
                Return GetProperty(_CustomerNameProperty)
            End Get
            Set(value As String)
                SetProperty(_CustomerNameProperty, value)
            End Set
        End Property

#End Region

#Region " Address "

        Public Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)( _
           Function(c) c.Street, _
           GetSqlBracketFriendlyName("Street"))
        <StringLength(255)> _
        Public Property Street As String
            Get
                Return GetProperty(_StreetProperty)
            End Get
            Set(value As String)
                SetProperty(_StreetProperty, value)
            End Set
        End Property

        Public Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)( _
         Function(c) c.Suburb, _
         GetSqlBracketFriendlyName("Suburb"))
        <StringLength(100)> _
        Public Property Suburb As String
            Get
                Return GetProperty(_SuburbProperty)
            End Get
            Set(value As String)
                SetProperty(_SuburbProperty, value)
            End Set
        End Property

        Public Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)( _
      Function(c) c.State, _
      GetSqlBracketFriendlyName("State"))
        <StringLength(50)> _
        Public Property State As String
            Get
                Return GetProperty(_StateProperty)
            End Get
            Set(value As String)
                SetProperty(_StateProperty, value)
            End Set
        End Property

        Public Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)( _
         Function(c) c.PostCode, _
         GetSqlBracketFriendlyName("PostCode"))
        <StringLength(25)> _
        Public Property PostCode As String
            Get
                Return GetProperty(_PostCodeProperty)
            End Get
            Set(value As String)
                SetProperty(_PostCodeProperty, value)
            End Set
        End Property

        Public Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)( _
          Function(c) c.Country, _
          GetSqlBracketFriendlyName("Country"))
        <StringLength(50)> _
        Public Property Country As String
            Get
                Return GetProperty(_CountryProperty)
            End Get
            Set(value As String)
                SetProperty(_CountryProperty, value)
            End Set
        End Property

#End Region

#Region " Tax Number "

        ''' <summary>
        ''' Copied blank for export customers. It is checked by TaxInvoiceInformationRequired and by
        ''' the country tax-file-number rule. Line, street and customer-name changes rerun its
        ''' rules.
        ''' </summary>
        Public Shared ReadOnly _TaxNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)( _
           Function(c) c.TaxNumber, _
           GetSqlBracketFriendlyName("TaxNumber"))
        <StringLength(25)> _
        Public Property TaxNumber As String
            Get
                Return GetProperty(_TaxNumberProperty)
            End Get
            Set(value As String)
                SetProperty(_TaxNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Decides whether the user must fill the snapshot by hand. For an Australian database it
        ''' is true when the customer is export or lacks a tax number, and also has no street on
        ''' either address. For New Zealand it is true when the customer has no name, or has no
        ''' street on either address. For other countries it is False.
        ''' </summary>
        Friend ReadOnly Property TaxInformationRequired As Boolean
            Get
                ' Is customer tax information required to be fed to this country 
                If UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.AUS.Code Then
                    Return (Me.CustomerDetails.TaxStatus = Enumerations.CustomerTaxStatus.Export OrElse _
                            String.IsNullOrEmpty(Me.CustomerDetails.TaxNumber)) AndAlso _
                            (String.IsNullOrEmpty(Me.CustomerDetails.PhysicalAddress.Street) AndAlso String.IsNullOrEmpty(Me.CustomerDetails.PostalAddress.Street))
                ElseIf UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.NZL.Code Then
                    Return (String.IsNullOrEmpty(Me.CustomerDetails.Name) OrElse _
                       (String.IsNullOrEmpty(Me.CustomerDetails.PhysicalAddress.Street) AndAlso _
                        String.IsNullOrEmpty(Me.CustomerDetails.PostalAddress.Street)))
                Else
                    Return False
                End If
            End Get
        End Property

#End Region

#Region " Posting "

        Protected Overrides ReadOnly Property DebtorLedgerPostings() As IEnumerable(Of IPostDRTransactionLine)
            Get
                Dim retVal As New List(Of IPostDRTransactionLine)

                ' One debtor posting for the invoice total net of retention, in base and foreign
                ' form. A positive unrealised gain goes in the first gain/loss argument; otherwise
                ' its negation goes in the second. For example, −10 becomes 0 and 10.
                retVal.Add(DRPosting.NewObject(Customer, Id, BaseInvoiceTotal, 0, BaseInvoiceTotal, InvoiceTotal, 0, _
                                               InvoiceTotal, CurrencyDetails.Id, ExchangeRateIsFixed, ExchangeRate, Me.GetType.Name.ToFriendlyName, TransactionNumber, Reference, TransactionDate, AgingDate, TransactionType,
                                               Nothing, If(UnRealisedGain > 0, UnRealisedGain, 0), If(UnRealisedGain > 0, 0, -UnRealisedGain)))
                Return retVal
            End Get
        End Property

        Protected Overrides ReadOnly Property JobLedgerPostings() As IEnumerable(Of IPostJCTransactionLine)
            Get
                Dim retVal As New List(Of IPostJCTransactionLine)
                For Each ln As JobPreInvoiceLine In Me.Lines
                    ' Each line posts its base cost and charge. The sign argument is −1 for a zero
                    ' or positive cost and 1 for a negative cost.
                    retVal.Add(JCPosting.NewAccountCost(Job, 0, ln.Id, If(ln.BaseCost >= 0, -1, 1), 0, ln.BaseCost, ln.BaseCharge, ln.Description, TransactionNumber, Reference, TransactionDate, TransactionType, ln.CostCentre, ln.Stage, 0, Id, Enumerations.TransactionType.JobPreInvoice))
                Next

                ' A single income posting carries the base total net of tax, along with the base
                ' retention amount and retention tax code, and passes an empty offset list.
                retVal.Add(JCPosting.NewIncome(Job, Customer, Id, 0, BaseTotal - BaseTax, 0, "", TransactionNumber, Reference, TransactionDate, TransactionType, BaseRetentionAmount, RetentionTaxCode, New List(Of IJobOffset)))
                Return retVal
            End Get
        End Property

        ''' <summary>
        ''' Builds base-currency auto postings, each tagged with the job's project, for the debtors
        ''' control, tax, retention, rounding difference, work in progress and sales.
        ''' </summary>
        Protected Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As List(Of IPostGLTransactionLine))
            Dim customerGroup As CustomerGroupDetailInfo = CustomerDetails.Group
            ' The debtors control takes BaseInvoiceTotal in the first amount argument. The
            ' unrealised gain or loss is then matched against the customer currency's unrealised
            ' gain and loss accounts.
            AutoPostings.Add(GLPosting.NewObject(customerGroup.DebtorsControl.Id, BaseInvoiceTotal, 0, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, Project)) ' Control
            ' Match currency journals posting
            AutoPostings.AddControlGainLossAutomaticPostings(customerGroup.DebtorsControl.Id, customerGroup.Currency.UnrealisedGainAccount.Id, customerGroup.Currency.UnrealisedLossAccount.Id, TransactionType, UnRealisedGain, TransactionDate, "AUTOPOSTING", TransactionNumber, "", Project)

            ' UnDrawn GL Postings
            AutoPostings.Add(GLPosting.NewObject(customerGroup.TaxOnInvoiceControl.Id, 0, BaseInvoiceTax, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, Project))
            ' Invoice tax net of retention tax goes in the second amount argument on the tax
            ' control, and the base retention in the first on the retention control.
            AutoPostings.Add(GLPosting.NewObject(customerGroup.RetentionControl.Id, BaseRetentionAmount, 0, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, Project))

            ' For a foreign currency, the header's single rounding can leave BaseTotal − BaseTax
            ' different from the lines' summed BaseCharge. The negated difference is posted to the
            ' debtors control, after which BaseInvoiceTotal + BaseRetentionAmount + adjustment
            ' equals BaseInvoiceTax + line charges. Example: 1000.00 against line charges of
            ' 999.99 posts −0.01.
            If Not Me.CurrencyDetails.IsBaseCurrency Then
                AutoPostings.Add(GLPosting.NewObject(customerGroup.DebtorsControl.Id, -(Me.BaseTotal - Me.BaseTax - (From obj In Me.Lines
                                                                                                                     Select obj.BaseCharge).Sum), 0, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, Project)) ' Control
            End If

            ' Match currency journals posting
            If Not Me.CurrencyDetails.IsBaseCurrency Then
                ' The same rounding difference is matched to the currency's realised gain and loss
                ' accounts, computed from the same expression.
                AutoPostings.AddControlGainLossAutomaticPostings(customerGroup.DebtorsControl.Id, customerGroup.Currency.RealisedGainAccount.Id, customerGroup.Currency.RealisedLossAccount.Id, TransactionType, Me.BaseTotal - Me.BaseTax - (From obj In Me.Lines
                                                                                                                                                                                                                                              Select obj.BaseCharge).Sum, TransactionDate, "AUTOPOSTING", TransactionNumber, "", Project)
            End If

            ' Build Inventory/Estimates AutoPosting List
            For Each ln As JobPreInvoiceLine In Me.Lines
                ' Each line moves its base cost between the work-in-progress and closing
                ' work-in-progress controls, in opposite amount arguments so the pair nets to
                ' zero. Its base charge goes in the second argument against the line's sales
                ' control.
                AutoPostings.Add(GLPosting.NewObject(ln.ClosingWorkInProgressControl.Id, ln.BaseCost, 0, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, Project))
                AutoPostings.Add(GLPosting.NewObject(ln.WorkInProgressControl.Id, 0, ln.BaseCost, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, Project))

                AutoPostings.Add(GLPosting.NewObject(ln.SalesControl.Id, 0, ln.BaseCharge, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, Project))
            Next
        End Sub

        ''' <summary>
        ''' Iterates the tax details of the last retention tax result, which after
        ''' CalculateRetentionTax is the base-currency calculation. A result with no details yields
        ''' an empty list.
        ''' </summary>
        Friend ReadOnly Property RetentionTaxPosting As IEnumerable(Of IPostTaxTransactionLine)
            Get
                Dim retVal As New List(Of IPostTaxTransactionLine)
                For Each tax As Core.Transaction.TaxEngine.TaxDetail In Me.vRetentionTaxResult.TaxList
                    retVal.Add(TaxPosting.NewCustomerObject(tax.TaxCodeId, Customer, Id, Id, 0, BaseRetentionAmount, tax.TaxableAmount, tax.TaxAmount, "Retention", TransactionNumber, Reference, TransactionDate, TransactionType))
                Next
                Return retVal
            End Get
        End Property

#End Region

#Region " Process "

        Protected Overrides Sub DoProcess()
            ' Every line is marked dirty so FieldManager.UpdateChildren saves each line again with
            ' the posted flag, not only the lines edited since the last save.
            Lines.ToList.ForEach(Sub(obj)
                                     If Not obj.IsDirty Then
                                         obj.MarkAsDirty()
                                     End If
                                 End Sub)

            ' Saves the header through the merge with IsPosted true, which also sends batch,
            ' sequence and committed retention and logs a Process entry.
            OnInsertUpdate(True)
        End Sub

#End Region

#Region " List Change Events "

        ''' <summary>
        ''' Reruns the lines rules when the line list itself reports a change while list events are
        ''' on. Raises a lines change when a line's Charge or TaxCode changes.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If Lines.RaiseListChangedEvents AndAlso TypeOf e.ChildObject Is JobPreInvoiceLineList Then
                CheckRules(_LinesProperty)
            End If

            ' Nullable because ?. gives Nothing when there are no property-change arguments. The
            ' comparison with True below treats Nothing as no recalculation.
            Dim recalculateTotals As Boolean? = TypeOf e.ChildObject Is JobPreInvoiceLine AndAlso
                (e.PropertyChangedArgs?.PropertyName.Equals("Charge") OrElse e.PropertyChangedArgs?.PropertyName.Equals("TaxCode"))
            If recalculateTotals = True Then
                Me.RaiseListHasChanged()
            End If
        End Sub

        ''' <summary>
        ''' Reruns the lines rules (deleted-lines check, zero-total warning, retention calculation)
        ''' and the dependent tax-number and customer rules, so totals, retention and credit checks
        ''' follow line edits.
        ''' </summary>
        Friend Sub RaiseListHasChanged()
            PropertyHasChanged(_LinesProperty.Name)
        End Sub

#End Region

#Region " Check Rules "

        ''' <summary>
        ''' Takes database processing locks before the base rule check. The currency is locked only
        ''' when its rate floats and it is not the base currency; the job is always locked. Each
        ''' lock receives its ids as a one-column table-valued parameter.
        ''' </summary>
        Protected Overrides Sub DoCheckRulesWithLocking()
            Using currencyDataTable As New DataTable
                currencyDataTable.Columns.Add("CurrencyId", GetType(Integer))
                currencyDataTable.Rows.Add(Me.CurrencyDetails.Id)
                If Not Me.ExchangeRateIsFixed And Not Me.CurrencyDetails.IsBaseCurrency Then
                    ScalarCommand.ExecuteNonQuery("[gl].[lockCurrencyProcessing]", New Dictionary(Of String, Object) From {{"@Currencies", currencyDataTable}}, False)
                End If
            End Using

            Dim jobDataTable As New DataTable
            jobDataTable.Columns.Add("JobId", GetType(Integer))
            jobDataTable.Rows.Add(Me.Job)

            ScalarCommand.ExecuteNonQuery("[jc].[lockJobProcessing]", New Dictionary(Of String, Object) From {{"@Jobs", jobDataTable}}, False)

            MyBase.DoCheckRulesWithLocking()
        End Sub

#End Region

        Public Sub ChangeDeliveryAddress(newAddress As DeliveryAddressDetailInfo)
            ' Accepts only an address found in the current delivery address list. Nothing, or an
            ' address that is not listed, clears the id to zero and the text to empty.
            If newAddress Is Nothing OrElse Not Me.DeliveryAddressList.Any(Function(o) o.Id = newAddress.Id) Then
                Me.SetProperty(_DeliveryAddressIdProperty, 0)
                Me.SetProperty(_DeliveryAddressProperty, String.Empty)
            Else
                Me.SetProperty(_DeliveryAddressIdProperty, newAddress.Id)
                Me.SetProperty(_DeliveryAddressProperty, newAddress.ToString)
            End If
        End Sub

        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                ' Invalid if the job rule is broken, or if any line with a description has a tax
                ' code of zero or less. Blank-description lines are ignored here, matching
                ' ClearNewLines, which treats them as new.
                Return (Me.BrokenRulesCollection.GetFirstBrokenRule(_JobProperty.Name) Is Nothing AndAlso Not Me.Lines.Any(Function(obj) Not String.IsNullOrWhiteSpace(obj.Description) AndAlso obj.TaxCode <= 0)) AndAlso MyBase.IsValid
            End Get
        End Property

#Region " Foreign Exchange "

        Public Function GetClonedForeignExchangeObject() As ForeignExchange
            ' Builds a ForeignExchange object from this invoice through its IForeignExchange
            ' members.
            Return ForeignExchange.GetObject(Me)
        End Function

#End Region

#Region " Pay and Process "

        ''' <summary>
        ''' Processes this invoice and then a receipt paid against it. A null receipt and a receipt
        ''' in a foreign currency are both rejected with ArgumentOutOfRangeException before anything
        ''' changes.
        ''' </summary>
        Public Function PayAndProcess(receipt As Receipt) As JobPreInvoice

            If receipt Is Nothing Then Throw New ArgumentOutOfRangeException("Unable to process a null receipt")

            If Not receipt.CurrencyDetails.IsBaseCurrency Then _
                    Throw New ArgumentOutOfRangeException(String.Format("Unable to process a pay and process transaction against the {0} currency", receipt.CurrencyDetails.Code))

            ' Attached before Process so that DoAfterProcess finds it once the invoice has been
            ' committed.
            Me.LoadProperty(_ReceiptProperty, receipt)

            Try

                Return Process()

            Catch ex As DataPortalException
                ' On a data portal failure the receipt is detached, so a later plain Process does
                ' not also process it, and the original exception is rethrown unchanged.
                Me.LoadProperty(_ReceiptProperty, Nothing)
                Throw
            End Try

        End Function

        Protected Overrides Sub DoAfterProcess()
            ' The base processing runs first. When a receipt is attached, it is processed and the
            ' returned receipt replaces the stored one.
            MyBase.DoAfterProcess()
            If Me.Receipt IsNot Nothing Then
                ' Process Payment transaction (after the commit of the invoice)
                Me.LoadProperty(_ReceiptProperty, Me.Receipt.Process)
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Removes lines with a blank description. List events are suspended so each removal does
        ''' not raise its own event, and a single lines change is raised afterwards. The flag is
        ''' still off during that notification, so CalculateRetention returns early on it. The
        ''' previous flag value is restored even if the notification throws.
        ''' </summary>
        Public Overrides Sub ClearNewLines()
            Dim BeforeChangeEvents As Boolean = Me.Lines.RaiseListChangedEvents
            Try
                Me.Lines.RaiseListChangedEvents = False
                ' Lines with no description are considered new, therefore are to be removed
                Call (From obj In Me.Lines
                      Where String.IsNullOrWhiteSpace(obj.Description)).ToList.ForEach(AddressOf Me.Lines.Remove)
            Finally
                ' Invoke a single new event for the removal
                Try
                    PropertyHasChanged(_LinesProperty.Name)
                Finally
                    Me.Lines.RaiseListChangedEvents = BeforeChangeEvents
                End Try
            End Try
        End Sub

#Region " ITransactionDocument "

        ''' <summary>
        ''' ITransactionDocument is implemented privately: the account is the billed customer, the
        ''' transaction id is Id, the reference is the transaction number, and both type members
        ''' return JobPreInvoice.
        ''' </summary>
        Private ReadOnly Property AccountId As Integer Implements ITransactionDocument.AccountId
            Get
                Return Me.Customer
            End Get
        End Property

        Private ReadOnly Property SourceTransactionType As Enumerations.TransactionType Implements ITransactionDocument.SourceTransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

        Private ReadOnly Property TransactionId As Integer Implements ITransactionDocument.TransactionId
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property TransactionReference As String Implements ITransactionDocument.TransactionReference
            Get
                Return Me.TransactionNumber
            End Get
        End Property

        Private ReadOnly Property DocumentTransactionType() As Enumerations.TransactionType Implements ITransactionDocument.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

#End Region

#Region " Data Access "
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Branches are tested in order and the first match decides. A saved, processed invoice
            ' is read-only unless AllowWriteAfterProcess is set, and even then the transaction
            ' date stays locked. Fields with no matching branch fall through to the base class.
            If Not Me.IsNew AndAlso Me.IsProcessed AndAlso Not Me.AllowWriteAfterProcess Then
                ' Set once processed 
                Return False
            ElseIf propertyName.Equals(_TransactionDateProperty.Name) AndAlso Me.IsProcessed Then
                ' Set once posted
                Return False
            ElseIf propertyName.Equals(_CustomerProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_HeadOfficeProperty.Name) Then
                ' Head office is editable only when the job's customer has a head-office account.
                Return Me.JobDetails.CustomerDetails.HeadOffice <> 0
            ElseIf propertyName.Equals(_ExchangeRateIsFixedProperty.Name) OrElse _
                     propertyName.Equals(_ExchangeRateProperty.Name) Then
                ' Rate fields are editable only for a valid currency that is not the base
                ' currency, since the base currency always reads a rate of 1.
                Return Me.CurrencyDetails.IsValid AndAlso Not Me.CurrencyDetails.IsBaseCurrency
            ElseIf propertyName.Equals(_JobProperty.Name) AndAlso Me.Lines.Any Then
                ' The job is locked once there are lines, so existing lines cannot end up under a
                ' different job.
                Return False
            ElseIf propertyName.Equals(_CustomerNameProperty.Name) AndAlso CustomerDetails.IsValid Then
                ' The snapshot fields are writable only for a valid customer when
                ' TaxInformationRequired holds. With an invalid customer these branches are
                ' skipped and the base class decides.
                Return TaxInformationRequired
            ElseIf propertyName.Equals(_TaxNumberProperty.Name) AndAlso CustomerDetails.IsValid Then
                Return TaxInformationRequired
            ElseIf propertyName.Equals(_StreetProperty.Name) AndAlso CustomerDetails.IsValid Then
                Return TaxInformationRequired
            ElseIf propertyName.Equals(_StateProperty.Name) AndAlso CustomerDetails.IsValid Then
                Return TaxInformationRequired
            ElseIf propertyName.Equals(_SuburbProperty.Name) AndAlso CustomerDetails.IsValid Then
                Return TaxInformationRequired
            ElseIf propertyName.Equals(_PostCodeProperty.Name) AndAlso CustomerDetails.IsValid Then
                Return TaxInformationRequired
            ElseIf propertyName.Equals(_CountryProperty.Name) AndAlso CustomerDetails.IsValid Then
                Return TaxInformationRequired
            ElseIf propertyName.Equals(_RetentionDueDateProperty.Name) AndAlso Not Me.RetentionCommitted Then
                ' The due date stays read-only until retention is committed.
                Return False
            ElseIf (propertyName.Equals(_RetentionAmountProperty.Name) _
                    OrElse propertyName.Equals(_RetentionCommittedProperty.Name) _
                    OrElse propertyName.Equals(_RetentionDueDateProperty.Name) _
                    OrElse propertyName.Equals(_RetentionTaxCodeProperty.Name)) _
                    AndAlso (Me.IsProcessed OrElse Not Me.RetentionPolicyDetails.IsValid) Then
                ' All retention fields lock once the invoice is processed, or when the job's
                ' retention policy is invalid.
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function
#End Region

#Region " Authorization Rules "

#End Region

#Region " Business Rules "

        ''' <summary>
        ''' Priorities order rules on the same property. For the job: validation and default
        ''' delivery address at 0, JobUpdated at 1, UpdateTaxInfo at 2. For the customer:
        ''' validation, then credit limit, trading terms and CustomerUpdated.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf JobValidated, _JobProperty, 0)
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf JobUpdated, _JobProperty, 1)
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf SetDeliveryAddress, _JobProperty, 0)
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf JobUpdated, _HeadOfficeProperty, 1)

            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf CustomerValidated, _CustomerProperty, 0)
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf ValidateOverCreditLimit, _CustomerProperty, 1)
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf ValidateCustomerTradingTerms, _CustomerProperty, 2)
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf CustomerUpdated, _CustomerProperty, 3)
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf UpdateTaxInfo, _JobProperty, 2)
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf UpdateTaxInfo, _HeadOfficeProperty, 2)

            ' The aging date is copied first, before the transaction date validity and
            ' turnover-year checks run.
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf TransactionDateUpdated, _TransactionDateProperty, 0)

            ValidationRules.AddRule(AddressOf CommonRules.ValidTransactionDate, _TransactionDateProperty, 1)
            ValidationRules.AddRule(AddressOf CommonRules.ValidTurnoverYear, _TransactionDateProperty, 2)

            'Pre Invoice Number
            ValidationRules.AddRule(Of JobPreInvoice, CommonRules.NoAutoNumberDuplicatesAllowedArgs)( _
                AddressOf CommonRules.NoDuplicateAutoTransactionNumberAllowed, _
                New CommonRules.NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name, _
                                                      _IsAutomaticProperty.Name, "[jc].[PreInvoice]", "PreInvoiceNumber", "PreInvoiceId", Nothing))

            ' On lines, the deleted-lines check comes first, then the zero-total warning, then the
            ' retention recalculation.
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf LinesValidated, _LinesProperty, 0)

            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf ZeroValueTotalWarning, _LinesProperty, 1)

            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf CalculateRetention, _LinesProperty, 2)
            ValidationRules.AddRule(Of JobPreInvoice, CommonRules.NoDuplicateReferenceAllowedArgs)( _
                AddressOf CommonRules.WarnOnDuplicateReference, _
                New CommonRules.NoDuplicateReferenceAllowedArgs(_ReferenceProperty, _CustomerProperty, "[jc].[PreInvoice]", "PreInvoiceId", _
                    "CustomerId", "Reference", Extensions.StringExtensions.ToFriendlyName(GetType(SalesInvoice).Name), Nothing))
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf ReferenceRequired, _ReferenceProperty)
            ' Changing the customer reruns the reference rules, since ReferenceRequired depends on
            ' the customer.
            ValidationRules.AddDependentProperty(_CustomerProperty, _ReferenceProperty)

            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf AnalysisCodeValueUpdated, _AnalysisCodeProperty, 0)
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)

            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf SalesRepresentativeValueUpdated, _SalesRepresentativeProperty, 0)
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf SalesRepresentativeRequired, _SalesRepresentativeProperty)

            ' Has no priority and simply reruns line updates whenever the rate is checked,
            ' including from JobUpdated and CustomerUpdated.
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf ExchangeRateChanged, _ExchangeRateProperty)

            ' The tax invoice check comes before the tax-file-number format check.
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf TaxInvoiceInformationRequired, _TaxNumberProperty)
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf ValidTaxNumber, _TaxNumberProperty, 1)
            ' Line changes rerun the tax-number rules because the invoice totals decide whether
            ' tax invoice details are needed. Street and customer name are linked both ways with
            ' the tax number.
            ValidationRules.AddDependentProperty(_LinesProperty, _TaxNumberProperty)
            ValidationRules.AddDependentProperty(_StreetProperty, _TaxNumberProperty, True)
            ValidationRules.AddDependentProperty(_CustomerNameProperty, _TaxNumberProperty, True)


            ' Retention tax is recalculated whenever the retention amount or its tax code changes.
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf CalculateRetentionTax, _RetentionAmountProperty, 0)
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf CalculateRetentionTax, _RetentionTaxCodeProperty, 0)

            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf RetentionCommitedUpdated, _RetentionCommittedProperty)
            ValidationRules.AddRule(Of JobPreInvoice)(AddressOf RetentionDueDateRequired, _RetentionDueDateProperty)

            ' Committing retention reruns the due-date rules. Line changes rerun the customer
            ' rules, including the credit limit check on the new total.
            ValidationRules.AddDependentProperty(_RetentionCommittedProperty, _RetentionDueDateProperty)
            ValidationRules.AddDependentProperty(_LinesProperty, _CustomerProperty)

        End Sub

        Private Shared Function SetDeliveryAddress(ByVal target As JobPreInvoice, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Acts only during ordinary edits of an unprocessed invoice. It takes the job
            ' customer's default delivery address when there is one, keeping any previous address
            ' otherwise, and always replaces the instructions. LoadProperty is used so these
            ' writes trigger no further rules.
            If target.IsProcessed Then Return True
            If target.RuleState <> ValidationRuleState.None Then Return True

            Dim defaultAddress As DeliveryAddressDetailInfo = target.JobDetails.CustomerDetails.DeliveryAddress.DefaultAddress
            If defaultAddress IsNot Nothing Then
                target.LoadProperty(_DeliveryAddressProperty, defaultAddress.ToString)
                target.LoadProperty(_DeliveryAddressIdProperty, defaultAddress.Id)
            End If
            target.LoadProperty(_InstructionsProperty, target.JobDetails.CustomerDetails.DeliveryInstructions)
            Return True
        End Function

        Private Shared Function ValidTaxNumber(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            ' The tax file number format is checked by the shared country rules; processed
            ' invoices skip it.
            Return CountryRules.ValidTaxFileNumber(target, e)
        End Function

        Private Shared Function CalculateRetentionTax(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            ' Skips the update rule state and processed invoices. The engine runs when there is a
            ' base retention, or when a previous tax result remains while the retention is now
            ' zero, so stale tax is cleared. Foreign and base taxes are each calculated from their
            ' own amounts at their own decimals rather than converted from one another.
            If target.RuleState = ValidationRuleState.OnUpdate Then Return True
            If target.IsProcessed Then Return True

            If target.CustomerDetails IsNot Nothing Then
                If target.BaseRetentionAmount <> 0 OrElse (target.vRetentionTaxResult.TotalTax <> 0 AndAlso target.BaseRetentionAmount = 0) Then
                    ' Calculate tax on foreign currency amounts and base currency amounts (to prevent rounding variances caused by currency exchange rate)
                    target.vRetentionTaxResult = TaxEngine.CalculateExclusiveTax(target.RetentionAmount, target.RetentionTaxCode, target.CustomerDetails.Group.Currency.Decimals)
                    target.LoadProperty(_RetentionTaxProperty, target.vRetentionTaxResult.TotalTax)

                    ' This second run overwrites the stored result with the base calculation,
                    ' which RetentionTaxPosting later uses.
                    target.vRetentionTaxResult = TaxEngine.CalculateExclusiveTax(target.BaseRetentionAmount, target.RetentionTaxCode, target.BaseCurrencyDetails.Decimals)
                    target.LoadProperty(_BaseRetentionTaxProperty, target.vRetentionTaxResult.TotalTax)
                End If
            End If

            Return True
        End Function

        Private Shared Function CalculateRetention(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            ' Recomputes retention from the job's retention rule applied to the base charge, then
            ' converts to invoice currency. Example: base charge 1000.00, job retention 50.00,
            ' rate 0.7 gives 35.00. It is skipped outside ordinary edits and while list events are
            ' suspended.
            If target.IsProcessed Then Return True
            If target.RuleState <> ValidationRuleState.None OrElse
                    Not target.Lines.RaiseListChangedEvents Then _
                        Return True

            ' LoadProperty bypasses the setter's rounding and rules, hence the explicit rounding
            ' here and the rule check that follows, which recalculates retention tax.
            target.LoadProperty(_RetentionAmountProperty, Decimal.Round((target.JobDetails.CalculateRetention(target.BaseCharge) * target.ExchangeRate), target.CurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            target.CheckRules(_RetentionAmountProperty)
            Return True
        End Function

        Private Shared Function TaxInvoiceInformationRequired(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            ' Applies only to a non-zero invoice whose base total net of tax reaches the
            ' configured minimum. With a minimum of 1000, a base invoice total of 1100 with tax of
            ' 100 gives exactly 1000, so the rule applies.
            If target.InvoiceTotal = 0 OrElse (target.BaseInvoiceTotal - target.BaseInvoiceTax) < UserDefaultManager.GetManager.CM.TaxInvoiceDetailsReqdMinValue Then Return True

            ' Taxable customers get an error; all other tax statuses get a warning, and the
            ' message wording follows the same split.
            e.Severity = If(target.CustomerDetails.TaxStatus = Enumerations.CustomerTaxStatus.Taxable, Csla.Validation.RuleSeverity.Error, Csla.Validation.RuleSeverity.Warning)

            If UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.AUS.Code Then
                ' For Australia, any one address field or a tax number satisfies the rule; it
                ' fails only when all six are empty.
                If Not (String.IsNullOrEmpty(target.Street) AndAlso String.IsNullOrEmpty(target.Suburb) AndAlso String.IsNullOrEmpty(target.State) AndAlso _
                   String.IsNullOrEmpty(target.PostCode) AndAlso String.IsNullOrEmpty(target.Country) AndAlso String.IsNullOrEmpty(target.TaxNumber)) Then Return True
                e.Description = $"You {If(target.CustomerDetails.TaxStatus = Enumerations.CustomerTaxStatus.Taxable, "must", "should")} provide either an ABN or address for this customer."
            ElseIf UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.NZL.Code Then
                ' For New Zealand, a name plus at least one address field is needed. Any other
                ' database country always passes.
                If Not String.IsNullOrEmpty(target.CustomerName) AndAlso (Not (String.IsNullOrEmpty(target.Street) AndAlso String.IsNullOrEmpty(target.Suburb) AndAlso String.IsNullOrEmpty(target.State) AndAlso _
                                                                                        String.IsNullOrEmpty(target.PostCode) AndAlso String.IsNullOrEmpty(target.Country))) Then Return True
                e.Description = $"You {If(target.CustomerDetails.TaxStatus = Enumerations.CustomerTaxStatus.Taxable, "must", "should")} provide a name and address for this customer."
            Else
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Warns, never errors, when the line total is zero or negative, but only if some line has
        ''' a non-zero quantity, so a list of empty lines raises nothing.
        ''' </summary>
        Private Shared Function ZeroValueTotalWarning(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            If target.IsProcessed Then Return True
            Dim total As Decimal = (From obj In target.Lines
                                    Select lineTotal = obj.Total).Sum

            If total <= 0 Then
                If (From o In target.Lines
                    Where o.Quantity <> 0).Any Then
                    e.Description =
                        $"The total value of this transaction is {If(total < 0, "negative", "zero")}."
                    e.Severity = Csla.Validation.RuleSeverity.Warning
                    Return False
                End If
            End If

            Return True
        End Function

        Private Shared Function ExchangeRateChanged(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            ' During ordinary edits each line updates itself for the new rate. A missing line
            ' list, or any other rule state, does nothing.
            If target.Lines Is Nothing OrElse target.RuleState <> ValidationRuleState.None Then Return True

            target.Lines.ToList.ForEach(Sub(obj) obj.UpdatesForExchangeRateChanged)

            Return True
        End Function

        Private Shared Function ReferenceRequired(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            ' Applies only to a valid customer flagged as requiring a reference; whitespace counts
            ' as missing.
            If target.CustomerDetails.IsValid AndAlso target.CustomerDetails.ReferenceRequired AndAlso String.IsNullOrWhiteSpace(target.Reference) Then
                e.Description = "Reference requires a value"
                Return False
            End If
            Return True
        End Function

        Private Shared Function AnalysisCodeRequired(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            ' Required only when the defaults force analysis codes and set them by header. The
            ' description is set before the test but shows only when a zero code fails it.
            If target.Defaults.JC.ForceAnalysisCode AndAlso target.Defaults.JC.AnalysisCodeLevel = Enumerations.TransactionLevelMethod.ByHeader Then
                e.Description = "An analysis code is required"
                Return target.AnalysisCode <> 0
            End If
            Return True
        End Function

        Private Shared Function AnalysisCodeValueUpdated(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.None Then Return True

            Dim BeforeChangeEvents As Boolean = target.Lines.RaiseListChangedEvents
            Try
                target.Lines.RaiseListChangedEvents = False

                ' With line-level codes, any header value is reset to zero; that assignment reruns
                ' this rule, which then finds nothing to do. With header-level codes, the header
                ' value is copied to each line while list events are suspended, and the previous
                ' flag is restored in the finally block.
                If target.Defaults.JC.AnalysisCodeLevel <> Enumerations.TransactionLevelMethod.ByHeader AndAlso target.AnalysisCode <> 0 Then

                    target.AnalysisCode = 0
                ElseIf target.Defaults.JC.AnalysisCodeLevel = Enumerations.TransactionLevelMethod.ByHeader Then
                    For Each ln As JobPreInvoiceLine In target.Lines
                        ln.AnalysisCode = target.AnalysisCode
                    Next
                End If

            Finally
                target.Lines.RaiseListChangedEvents = BeforeChangeEvents
            End Try

            Return True
        End Function

        Private Shared Function SalesRepresentativeRequired(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            ' Required only when the defaults force sales representatives and set them by header.
            If target.Defaults.JC.ForceSalesRep AndAlso target.Defaults.JC.SalesRepLevel = Enumerations.TransactionLevelMethod.ByHeader Then
                e.Description = "A sales representative is required"
                Return target.SalesRepresentative <> 0
            End If
            Return True
        End Function

        Private Shared Function SalesRepresentativeValueUpdated(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            ' Follows the analysis code pattern for the sales representative, and additionally
            ' skips processed invoices.
            If target.RuleState <> ValidationRuleState.None OrElse target.IsProcessed Then Return True
            Dim BeforeChangeEvents As Boolean = target.Lines.RaiseListChangedEvents
            Try

                target.Lines.RaiseListChangedEvents = False

                If target.Defaults.JC.SalesRepLevel <> Enumerations.TransactionLevelMethod.ByHeader AndAlso target.SalesRepresentative <> 0 Then
                    target.SalesRepresentative = 0
                ElseIf target.Defaults.JC.SalesRepLevel = Enumerations.TransactionLevelMethod.ByHeader Then
                    For Each ln As JobPreInvoiceLine In target.Lines
                        ln.SalesRepresentative = target.SalesRepresentative
                    Next
                End If

            Finally
                target.Lines.RaiseListChangedEvents = BeforeChangeEvents
            End Try

            Return True
        End Function

        Private Shared Function JobValidated(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            ' Checks run in order and only the first failure is reported: invalid, inactive, not
            ' an advanced job, fixed invoicing method, then stopped invoices with any hold reason
            ' appended on a new line.
            If target.IsProcessed Then Return True

            If Not target.JobDetails.IsValid Then
                e.Description = "The job is invalid"
                Return False
            ElseIf Not target.JobDetails.Active Then
                e.Description = "The job is inactive"
                Return False
            ElseIf Not target.JobDetails.AdvancedJob Then
                e.Description = "The job is not allowed on a pre invoice"
                Return False
            ElseIf target.JobDetails.JobInvoicingMethod = Enumerations.JobInvoicingMethod.Fixed Then
                e.Description = "Fixed cost jobs are not allowed on a pre invoice"
                Return False
            ElseIf target.JobDetails.StopInvoices Then
                ' Job is flagged to stop invoices, check if with reason
                If target.JobDetails.HoldReason.Trim <> String.Empty Then
                    e.Description = $"Job is flagged to stop invoices! {Environment.NewLine} Reason: {target.JobDetails.HoldReason}"
                Else
                    e.Description = "Job is flagged to stop invoices!"
                End If
                Return False
            End If
            Return True
        End Function

        Private Shared Function JobUpdated(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            ' Refills what depends on the job during ordinary edits. The head-office flag defaults
            ' from whether the job's customer has a head office, unless the flag itself triggered
            ' this rule.
            If target.IsProcessed Then Return True
            If target.RuleState <> ValidationRuleState.None Then Return True

            If Not e.PropertyName.Equals(_HeadOfficeProperty.Name) Then
                If target.JobDetails.CustomerDetails.HeadOffice <> 0 Then
                    target.LoadProperty(_HeadOfficeProperty, True)
                Else
                    target.LoadProperty(_HeadOfficeProperty, False)
                End If
            End If

            ' The billed customer comes from the head office when flagged, else from the job's
            ' customer. Its rules run before the currency is read, because the currency comes from
            ' that customer.
            If target.HeadOffice AndAlso target.JobDetails.CustomerDetails.HeadOffice <> 0 Then
                target.LoadProperty(_CustomerProperty, target.JobDetails.CustomerDetails.HeadOffice)
            Else
                target.LoadProperty(_CustomerProperty, target.JobDetails.CustomerDetails.Id)
            End If
            target.CheckRules(_CustomerProperty)

            'Exchange Rate
            If target.CurrencyDetails.IsValid Then
                ' A valid currency takes its buy rate, and the base currency additionally gets a
                ' fixed rate. An invalid currency falls back to 1 with a floating rate.
                target.LoadProperty(_ExchangeRateProperty, target.CurrencyDetails.BuyRate)
                If target.CurrencyDetails.IsBaseCurrency Then target.LoadProperty(_ExchangeRateIsFixedProperty, True)
            Else
                target.LoadProperty(_ExchangeRateProperty, 1D)
                target.LoadProperty(_ExchangeRateIsFixedProperty, False)
            End If
            ' Rechecking the rate runs ExchangeRateChanged so the lines follow the new rate.
            target.CheckRules(_ExchangeRateProperty)
            target.CheckRules(_ExchangeRateIsFixedProperty)

            ' Default retention tax code: taxable customers use their own code, else the job's,
            ' else the taxable default when the job has none. Non-taxable and export customers use
            ' their defaults. Any other status leaves zero.
            Dim taxCode As Integer = 0
            Select Case target.CustomerDetails.TaxStatus
                Case Enumerations.CustomerTaxStatus.Taxable
                    If target.CustomerDetails.TaxCode.Id <> 0 Then
                        ' Customer Specific Default
                        taxCode = target.CustomerDetails.TaxCode.Id
                    ElseIf target.JobDetails.TaxCodeDetails.Id = 0 Then
                        taxCode = target.Defaults.DR.TaxableTaxCode
                    Else
                        taxCode = target.JobDetails.TaxCodeDetails.Id
                    End If
                Case Enumerations.CustomerTaxStatus.NonTaxable
                    taxCode = target.Defaults.DR.NonTaxableTaxCode
                Case Enumerations.CustomerTaxStatus.Export
                    taxCode = target.Defaults.DR.ExportTaxCode
            End Select
            target.LoadProperty(_RetentionTaxCodeProperty, taxCode) ' Default on retention
            target.CheckRules(_RetentionTaxCodeProperty)

            Return True
        End Function

        Private Shared Function CustomerValidated(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            ' Checks run in order and only the first failure is reported: invalid, prospective,
            ' inactive, then stopped invoices with the credit hold reason when one is given.
            If target.IsProcessed Then Return True

            If Not target.CustomerDetails.IsValid Then
                e.Description = "Customer is not valid"
                Return False
            ElseIf target.CustomerDetails.IsProspective Then
                e.Description = "Prospective customer is not allowed for this transaction"
                Return False
            ElseIf Not target.CustomerDetails.Active Then
                e.Description = "Customer is not active"
                Return False
            ElseIf target.CustomerDetails.StopInvoices Then
                ' Customer is flagged to stop invoices check if with reason
                If Not String.IsNullOrWhiteSpace(target.CustomerDetails.CreditHoldReason) Then
                    e.Description = $"Customer is flagged to stop invoices! {Environment.NewLine} Reason: {target.CustomerDetails.CreditHoldReason}"
                Else
                    e.Description = "Customer is flagged to stop invoices!"
                End If
                Return False
            End If
            Return True
        End Function

        Private Shared Function ValidateCustomerTradingTerms(ByVal target As JobPreInvoice, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            ' Fails when the warning is enabled and the customer has a non-current balance. Users
            ' allowed to process over terms see a warning instead of the rule's default severity.
            If target.Defaults.DR.WarnOnTradingTermsExceeded AndAlso target.CustomerDetails.NonCurrentBalance > 0 Then
                If SalesTransactionExtendedSecurity.CanProcessOverTradingTerms Then e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "Customer has exceeded trading terms!"
                Return False
            End If

            Return True
        End Function

        Private Shared Function CustomerUpdated(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            ' On fetch of an unprocessed invoice with a floating rate in a foreign currency, the
            ' rate is refreshed to the current buy rate when it differs, so reopened drafts use
            ' today's rate.
            If target.RuleState = ValidationRuleState.OnFetch AndAlso
                Not target.IsProcessed AndAlso
                Not target.CurrencyDetails.IsBaseCurrency AndAlso
                Not target.ExchangeRateIsFixed AndAlso
                target.CurrencyDetails.BuyRate <> target.ExchangeRate Then
                target.LoadProperty(_ExchangeRateProperty, target.CurrencyDetails.BuyRate)
                target.CheckRules(_ExchangeRateProperty)
            End If

            If target.RuleState <> ValidationRuleState.None Then Return True

            ' During ordinary edits, header-level analysis code and sales representative default
            ' from the job, falling back to the customer when the job's value is zero.
            If target.Defaults.JC.AnalysisCodeLevel = Enumerations.TransactionLevelMethod.ByHeader Then
                target.AnalysisCode = If(target.JobDetails.AnalysisCode <> 0, target.JobDetails.AnalysisCode, target.CustomerDetails.AnalysisCode)
            End If

            If target.Defaults.JC.SalesRepLevel = Enumerations.TransactionLevelMethod.ByHeader Then
                target.SalesRepresentative = If(target.JobDetails.SalesRepresentative <> 0, target.JobDetails.SalesRepresentative, target.CustomerDetails.SalesRepresentative)
            End If

            Return True
        End Function

        Private Shared Function UpdateTaxInfo(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            ' Copies the customer's tax number, name and address into the snapshot for unprocessed
            ' invoices with a valid customer.
            If target.IsProcessed Then Return True
            If Not target.CustomerDetails.IsValid Then Return True

            ' Runs on every ordinary edit. On fetch or update it runs only when the snapshot is
            ' not user-editable, so hand-entered details survive a reload. The physical address is
            ' used unless its street is empty, in which case the postal address is used.
            If target.RuleState = ValidationRuleState.None OrElse Not target.TaxInformationRequired Then
                Dim address As Debtors.AddressDetailInfo = target.CustomerDetails.PhysicalAddress
                Dim updateRequired As Boolean = False
                ' Address Selection
                If String.IsNullOrEmpty(address.Street) Then
                    address = target.CustomerDetails.PostalAddress
                End If
                ' Export customers get a blank tax number.
                UpdateTaxInfoProperty(target, _TaxNumberProperty, If(target.CustomerDetails.TaxStatus = Enumerations.CustomerTaxStatus.Export, String.Empty, target.CustomerDetails.TaxNumber), updateRequired)
                UpdateTaxInfoProperty(target, _StreetProperty, address.Street, updateRequired)
                UpdateTaxInfoProperty(target, _SuburbProperty, address.Suburb, updateRequired)
                UpdateTaxInfoProperty(target, _StateProperty, address.State, updateRequired)
                UpdateTaxInfoProperty(target, _CountryProperty, address.Country, updateRequired)
                UpdateTaxInfoProperty(target, _PostCodeProperty, address.PostCode, updateRequired)
                UpdateTaxInfoProperty(target, _CustomerNameProperty, target.CustomerDetails.Name, updateRequired)

                target.CheckRules(_TaxNumberProperty)
                target.CheckRules(_CustomerNameProperty)
                target.CheckRules(_StreetProperty)
                target.CheckRules(_SuburbProperty)
                target.CheckRules(_StateProperty)
                target.CheckRules(_CountryProperty)
                target.CheckRules(_PostCodeProperty)
                ' Only an actual change marks the object dirty, so reloading an unchanged snapshot
                ' leaves it clean.
                If updateRequired Then target.MarkDirty(True)
            End If

            Return True
        End Function

        Private Shared Sub UpdateTaxInfoProperty(target As JobPreInvoice, propertyInfo As Csla.Core.IPropertyInfo,
                                                 value As String, ByRef updateRequired As Boolean)
            ' Loads without running rules and flags a change only when the new value differs from
            ' the stored one.
            If Not target.ReadProperty(propertyInfo).Equals(value) Then
                target.LoadProperty(propertyInfo, value)
                updateRequired = True
            End If
        End Sub

        Protected Shared Function ValidateOverCreditLimit(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            ' Skipped when the warning is off or the invoice is processed. A credit limit of zero
            ' means no check.
            If Not target.Defaults.DR.WarnOnCreditLimitExceeded Then Return True
            If target.IsProcessed Then Return True

            ' Example: limit 5000, outstanding 4800 and lines totalling 300 give 5100, over the
            ' limit. Users allowed to exceed it get a warning instead of the default severity.
            If target.CustomerDetails.CreditLimit > 0 AndAlso target.CustomerDetails.OutstandingBalance + _
                    (From obj In target.Lines
                     Select obj.Total).Sum > target.CustomerDetails.CreditLimit Then
                If SalesTransactionExtendedSecurity.CanProcessOverCreditLimit Then e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "Customer has exceeded credit limit!"
                Return False
            End If
            Return True
        End Function

        Private Shared Function LinesValidated(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            ' After processing, any deleted line breaks this rule, so processed lines cannot be
            ' removed and saved.
            If target.IsProcessed AndAlso target.Lines.ContainsDeleted Then
                e.Description = "Cannot delete lines after invoice has been processed"
                Return False
            End If
            Return True
        End Function

        Private Shared Function TransactionDateUpdated(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            If target.IsProcessed Then Return True
            If target.RuleState <> ValidationRuleState.None Then Return True

            ' During ordinary edits of an unprocessed invoice, the aging date is reset to the
            ' transaction date on each change.
            target.LoadProperty(_AgingDateProperty, target.TransactionDate)

            Return True
        End Function

        Private Shared Function RetentionCommitedUpdated(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            If target.IsProcessed Then Return True
            If target.RuleState <> ValidationRuleState.None Then Return True

            If target.RetentionCommitted Then
                ' AddMonths keeps the day of month where possible and clamps to the last day of a
                ' shorter month.
                target.LoadProperty(_RetentionDueDateProperty, target.TransactionDate.AddMonths(1))
            Else
                target.LoadProperty(_RetentionDueDateProperty, Nothing)
            End If

            Return True
        End Function

        Private Shared Function RetentionDueDateRequired(target As JobPreInvoice, e As Csla.Validation.RuleArgs) As Boolean
            If target.IsProcessed Then Return True
            If target.RuleState <> ValidationRuleState.None Then Return True

            ' Only checked during ordinary edits of an unprocessed invoice.
            If target.RetentionCommitted AndAlso Not target.RetentionDueDate.HasValue Then
                e.Description = "A date is required for the retention to be committed"
                Return False
            End If

            Return True
        End Function

#End Region

#Region " Constructors "

        Private Sub New()
            ' The constructor is private, so instances come through the data portal factories. It
            ' creates the retention result so that CalculateRetentionTax can read TotalTax on its
            ' first run.
            vRetentionTaxResult = New Core.Transaction.TaxEngine.TaxResult
        End Sub

        Public Shared Function FetchAndClone(sourceObject As ITransaction, transactionId As Integer, jobId As Integer, customerId As Integer) As JobPreInvoice
            ' Builds a new pre-invoice from an existing one for another job and customer. The
            ' source is fetched, then its job, customer and retention are overwritten without
            ' property checks or rules.
            Dim retVal As JobPreInvoice = CalvefenTransactionBase(Of JobPreInvoice, JobPreInvoiceLineList, JobPreInvoiceLine).GetObject(sourceObject, transactionId)
            ' No Properties extended to the transaction will require an update as they've not been modified
            ' therefore bypass any property updates or business rules when loading
            Using retVal.BypassPropertyChecks
                retVal.SetProperty(_JobProperty, jobId)
                retVal.SetProperty(_CustomerProperty, customerId)
                retVal.SetProperty(_RetentionAmountProperty, 0D)
            End Using
            ' A new copy is made with ObjectCloner.CloneAsNew, and the customer-updated rule is
            ' then run directly on the copy.
            Dim sibiling As JobPreInvoice = ObjectCloner.CloneAsNew(retVal)
            CustomerUpdated(sibiling, New Csla.Validation.RuleArgs(_CustomerProperty))
            Return sibiling
        End Function

        Public Shared Function GetObject(sourceObject As ITransaction, transactionNumber As String) As JobPreInvoice
            ' Finds the id for a pre-invoice number with a parameterised query, then fetches
            ' through the base factory. An unknown number throws DoesNotExistException.
            Dim lngTransactionId As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @TransactionNumber", "PreInvoiceId", "[jc].[PreInvoice]", "PreInvoiceNumber"), "@TransactionNumber", transactionNumber)
            If lngTransactionId.HasValue Then
                Return CalvefenTransactionBase(Of JobPreInvoice, JobPreInvoiceLineList, JobPreInvoiceLine).GetObject(sourceObject, lngTransactionId.Value)
            Else
                Throw New DoesNotExistException(GetType(JobPreInvoice))
            End If

        End Function


        Protected Overrides Sub DataPortal_Create()

            ' Set Defaults

            ' Transaction Details
            LoadProperty(_IdProperty, GetNextId)
            ' New invoices start with the system date for transaction and aging dates, a rate of
            ' 1, an empty line list and the extended properties for this type keyed by zero.
            LoadProperty(_TransactionDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_AgingDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_ExchangeRateProperty, 1D)
            LoadProperty(_LinesProperty, JobPreInvoiceLineList.NewList)

            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(System.Enum.GetName(GetType(Enumerations.TransactionType), Me.TransactionType), 0))

            MyBase.DataPortal_Create()
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of JobPreInvoice, Integer))
            ' Forwards to the view-criteria fetch with the same id.
            DataPortal_Fetch(New ReadObjectViewCriteria(criteria.Value))
        End Sub

        Private Sub DataPortal_Fetch(criteria As ReadObjectViewCriteria)

            ' Reads the header from the first result set and the lines from the second. Customer
            ' is loaded before anything reads CurrencyDetails.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[getPreInvoice]"
                    cmd.Parameters.AddWithValue("@PreInvoiceId", criteria.Value)

                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read Then
                            ' Set Values
                            LoadProperty(_IdProperty, dr.GetInteger("PreInvoiceId"))
                            LoadProperty(_TransactionNumberProperty, dr.GetString("PreInvoiceNumber"))
                            ' Fetched invoices are marked automatic whenever automatic numbering
                            ' is on, whatever way the stored number was created.
                            If UseAutomaticNumbering Then LoadProperty(_IsAutomaticProperty, True)
                            LoadProperty(_JobProperty, dr.GetInteger("JobId"))
                            LoadProperty(_CustomerProperty, dr.GetInteger("CustomerId"))
                            LoadProperty(_ReferenceProperty, dr.GetString("Reference"))
                            LoadProperty(_TransactionDateProperty, dr.GetDateTime("TransactionDate"))
                            LoadProperty(_AgingDateProperty, dr.GetDateTime("AgingDate"))
                            LoadProperty(_AnalysisCodeProperty, dr.GetInteger("AnalysisCodeId"))
                            LoadProperty(_SalesRepresentativeProperty, dr.GetInteger("SalesRepresentativeId"))
                            LoadProperty(_NotesProperty, dr.GetString("Notes"))
                            LoadProperty(_ExchangeRateProperty, dr.GetDecimal("ExchangeRate"))
                            LoadProperty(_ExchangeRateIsFixedProperty, dr.GetBoolean("ExchangeRateIsFixed"))

                            LoadProperty(_DeliveryAddressIdProperty, dr.GetInteger("DeliveryAddressId"))
                            LoadProperty(_InstructionsProperty, dr.GetString("DeliveryInstructions"))

                            ' Debtor Address As it Appears on Tax Invoice
                            LoadProperty(_CustomerNameProperty, dr.GetString("CustomerName"))
                            LoadProperty(_StreetProperty, dr.GetString("Street"))
                            LoadProperty(_SuburbProperty, dr.GetString("Suburb"))
                            LoadProperty(_StateProperty, dr.GetString("State"))
                            LoadProperty(_PostCodeProperty, dr.GetString("PostCode"))
                            LoadProperty(_CountryProperty, dr.GetString("Country"))
                            LoadProperty(_TaxNumberProperty, dr.GetString("TaxNumber"))
                            ' Retention Details
                            LoadProperty(_RetentionAmountProperty, dr.GetDecimal("ForeignRetentionAmount"))
                            LoadProperty(_RetentionTaxProperty, dr.GetDecimal("ForeignRetentionTax"))
                            LoadProperty(_RetentionDueDateProperty, dr.GetNullableDateTime("RetentionDueDate"))
                            LoadProperty(_RetentionCommittedProperty, dr.GetBoolean("RetentionCommitted"))
                            LoadProperty(_RetentionTaxCodeProperty, dr.GetInteger("RetentionTaxCodeId"))
                            ' Base retention tax is recalculated, not read. It depends on the
                            ' rate, retention amount and tax code loaded just above, so those
                            ' loads must come first.
                            LoadProperty(_BaseRetentionTaxProperty, TaxEngine.CalculateExclusiveTax(BaseRetentionAmount, RetentionTaxCode, BaseCurrencyDetails.Decimals).TotalTax)

                            ' True when the stored customer is the job customer's head office.
                            LoadProperty(_HeadOfficeProperty, Me.Customer = JobDetails.CustomerDetails.HeadOffice)

                            ' Posted invoices are marked processed, which locks editing through
                            ' CanWriteProperty and makes most rules return early.
                            If dr.GetBoolean("IsPosted") Then MarkProcessed()

                            ' The delivery address text is rebuilt from the current list, not
                            ' stored. If the saved id is no longer listed, the text stays unset.
                            For Each row As DeliveryAddressDetailInfo In Me.DeliveryAddressList
                                If row.Id = Me.DeliveryAddressId Then LoadProperty(_DeliveryAddressProperty, row.ToString)
                            Next

                            ' Audit Trail
                            _CreatedBy = dr.GetString("CreatedBy")
                            _CreationDateTime = dr.GetDateTime("CreatedOn")
                            _LastModifiedBy = dr.GetString("LastModifiedBy")
                            _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")
                        Else
                            ' Not Found
                            Throw New DoesNotExistException(GetType(JobPreInvoice))
                        End If

                        ' Fetch Line Collection
                        dr.NextResult()
                        ' The reader has been advanced to the second result set, which holds the
                        ' lines.
                        LoadProperty(_LinesProperty, JobPreInvoiceLineList.GetList(dr))

                        LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(System.Enum.GetName(GetType(Enumerations.TransactionType), Me.TransactionType), criteria.Value))

                        ' Read-only fetches skip rules. Otherwise header and lines rules run in
                        ' the fetch state, which among other things refreshes a floating rate in
                        ' CustomerUpdated.
                        If Not criteria.ReadObjectMode Then
                            CheckRules(ValidationRuleState.OnFetch)
                            CheckRules(ValidationRuleState.OnFetch, _LinesProperty)
                        End If
                    End Using
                End Using
            End Using

        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            ' Insert and update both save through the merge with the posted flag false, inside a
            ' transaction scope.
            OnInsertUpdate(False)
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            OnInsertUpdate(False)
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of JobPreInvoice, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The deletion is logged before the delete procedure runs, within the same
                ' transaction scope.
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Enumerations.ApplicationLogAction.Delete)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[deletePreInvoice]"

                    With cmd
                        .Parameters.AddWithValue("@PreInvoiceId", criteria.Value)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

#End Region

#Region " Common "

        Private Sub OnInsertUpdate(ByVal IsPosted As Boolean)

            ' Saves the header, then the children, on one connection. A new automatic invoice gets
            ' its next number here, just before saving.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                If IsAutomatic AndAlso IsNew Then
                    LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))
                End If

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[mergePreInvoice]"

                    With cmd
                        Dim pId As SqlClient.SqlParameter = .Parameters.AddWithValue("@PreInvoiceId", Id)
                        ' The id and modified time go in as InputOutput parameters and come back
                        ' from the procedure.
                        pId.Direction = ParameterDirection.InputOutput

                        Dim pLastModifiedOn As SqlClient.SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", DateTime.Now)
                        pLastModifiedOn.Direction = ParameterDirection.InputOutput

                        .Parameters.AddWithValue("@PreInvoiceNumber", TransactionNumber)
                        .Parameters.AddWithValue("@JobId", Job)
                        .Parameters.AddWithValue("@CustomerId", Customer)
                        .Parameters.AddWithValue("@Reference", Reference)
                        .Parameters.AddWithValue("@TransactionDate", TransactionDate)
                        .Parameters.AddWithValue("@AgingDate", AgingDate)

                        .Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
                        .Parameters.AddWithValue("@IsPosted", IsPosted)

                        .Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
                        .Parameters.AddWithValue("@SalesRepresentativeId", SalesRepresentative)

                        .Parameters.AddWithValue("@RetentionCommitted", RetentionCommitted)
                        ' The due date is sent only when present; RetentionDueDate reads as
                        ' Nothing whenever retention is uncommitted.
                        If RetentionDueDate.HasValue Then .Parameters.AddWithValue("@RetentionDueDate", RetentionDueDate)
                        ' Retention, tax and totals are sent in both base and foreign form; fetch
                        ' reads the foreign retention back.
                        .Parameters.AddWithValue("@RetentionAmount", Me.BaseRetentionAmount)
                        .Parameters.AddWithValue("@RetentionTaxCodeId", RetentionTaxCode)
                        .Parameters.AddWithValue("@RetentionTax", Me.BaseRetentionTax)

                        .Parameters.AddWithValue("@Total", Me.BaseTotal)
                        .Parameters.AddWithValue("@InvoiceTotal", Me.BaseInvoiceTotal)

                        .Parameters.AddWithValue("@ForeignRetentionAmount", Me.RetentionAmount)
                        .Parameters.AddWithValue("@ForeignRetentionTax", Me.RetentionTax)

                        .Parameters.AddWithValue("@ForeignTotal", Me.Total)
                        .Parameters.AddWithValue("@ForeignInvoiceTotal", Me.InvoiceTotal)

                        .Parameters.AddWithValue("@DeliveryInstructions", Me.Instructions)
                        .Parameters.AddWithValue("@DeliveryAddressId", Me.DeliveryAddressId)

                        .Parameters.AddWithValue("@Notes", Me.Notes)

                        .Parameters.AddWithValue("@CurrencyId", Me.CurrencyDetails.Id)
                        .Parameters.AddWithValue("@ExchangeRateIsFixed", Me.ExchangeRateIsFixed)
                        .Parameters.AddWithValue("@ExchangeRate", Me.ExchangeRate)

                        .Parameters.AddWithValue("@CustomerName", Me.CustomerName)
                        .Parameters.AddWithValue("@Street", Me.Street)
                        .Parameters.AddWithValue("@Suburb", Me.Suburb)
                        .Parameters.AddWithValue("@State", Me.State)
                        .Parameters.AddWithValue("@PostCode", Me.PostCode)
                        .Parameters.AddWithValue("@Country", Me.Country)
                        .Parameters.AddWithValue("@TaxNumber", Me.TaxNumber)

                        .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                        .Parameters.AddWithValue("@ApplicationKey", "Vision453609U")

                        ' Batch, sequence and committed retention are sent only when posting.
                        If IsPosted Then
                            .Parameters.AddWithValue("@BatchNo", Me.BatchNo)
                            .Parameters.AddWithValue("@SequenceNo", Me.SequenceNo)

                            .Parameters.AddWithValue("@RetentionCommittedAmount", Me.BaseRetentionToBeCommitted)
                        End If

                        ' Execute Statement
                        .ExecuteNonQuery()

                        ' Audit Trail
                        _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                        ' The time returned by the database replaces the local time sent in.
                        _LastModifiedDateTime = Convert.ToDateTime(pLastModifiedOn.Value)

                        ' IsNew still holds at this point, so a new invoice takes its stored id
                        ' and creation audit from the returned values.
                        If IsNew Then
                            LoadProperty(_IdProperty, Convert.ToInt32(pId.Value))
                            ' Initialise Audit Trail
                            _CreatedBy = _LastModifiedBy
                            _CreationDateTime = _LastModifiedDateTime
                        End If

                        ' Logs processing, or else creation or modification, against the returned
                        ' id.
                        If IsPosted Then
                            ApplicationLog.WriteEntry(Convert.ToInt32(pId.Value), Me.GetType, Enumerations.ApplicationLogAction.Process)
                        Else
                            ApplicationLog.WriteEntry(Convert.ToInt32(pId.Value), Me.GetType, If(IsNew, Enumerations.ApplicationLogAction.Create, Enumerations.ApplicationLogAction.Modified))
                        End If

                    End With

                    ' Update Children
                    FieldManager.UpdateChildren(Me, IsPosted)

                End Using
            End Using
        End Sub

#End Region

#Region " Clone "

        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            ' Resets the copy for reuse as a new invoice: a new temporary id, system dates, a
            ' default or blank number depending on automatic numbering, and a blank reference.
            ' Rules are then rerun in the fetch state.
            MyBase.MarkNew()
            'Clone critical object data
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_AgingDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_TransactionDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            If UseAutomaticNumbering Then
                LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText)
                LoadProperty(_IsAutomaticProperty, True)
            Else
                LoadProperty(_TransactionNumberProperty, String.Empty)
            End If
            LoadProperty(_ReferenceProperty, String.Empty)


            CheckRules(ValidationRuleState.OnFetch)
        End Sub

#End Region

    End Class

End Namespace
