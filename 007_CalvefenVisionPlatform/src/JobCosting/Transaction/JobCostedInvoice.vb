' Models a job-costed customer invoice as a CSLA business object. Header fields are registered
' properties, and the invoice lines live in a child list. Totals, retention and tax are worked out
' on each read from those lines and from ExchangeRate, converting foreign amounts to base by
' dividing by the rate and rounding to the base currency's decimals. While an invoice is being
' entered (RuleState OnInsert), the rules registered in AddBusinessRules drive most state changes:
' picking a job loads its details, resolves the customer, rebuilds the lines, and sets the
' exchange rate, retention tax code and tax address fields. Saving goes through OnInsertUpdate and
' a merge stored procedure. DoProcess first reloads the job, rechecks rules in the OnUpdate state
' and marks every line dirty, then saves as posted, while the posting properties build debtor, job
' and general ledger lines from the same derived totals.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.DetailInfoCache
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Primitive
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.TaxEngine
Imports Calvefen.Vision.Platform.Core.ValueTypes
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Debtors.Primitives
Imports Calvefen.Vision.Platform.Debtors.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports System.ComponentModel

Namespace JobCosting.Transaction

    <Serializable()>
    Partial Public NotInheritable Class JobCostedInvoice
        Inherits CalvefenTransactionBase(Of JobCostedInvoice, JobCostedInvoiceLineList, JobCostedInvoiceLine)
        Implements IForeignExchange
        Implements ITransactionDocument
        Implements ExtendedProperties.IExtendedProperty

#Region "Business Properties and Methods"

#Region "Properties"

        ''' <summary>
        ''' Holds the last retention tax calculation, in the base currency.
        ''' </summary>
        Private vRetentionTaxResult As New TaxEngine.TaxResult
        ''' <summary>
        ''' Each PropertyInfo registers a CSLA managed field. The public getters and setters go
        ''' through GetProperty and SetProperty, which apply the read and write authorization (see
        ''' CanWriteProperty) and, on set, run that property's validation rules. Rules and data
        ''' access use LoadProperty and ReadProperty instead, which write and read the field
        ''' directly without those checks or rule runs.
        ''' </summary>
        Private Shared ReadOnly _AgingDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.AgingDate)
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        ''' <summary>
        ''' Base retention tax is never read from the database: fetch recalculates it from
        ''' BaseRetentionAmount and the retention tax code, and CalculateRetentionTax refreshes it
        ''' during entry.
        ''' </summary>
        Private Shared ReadOnly _BaseRetentionTaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.BaseRetentionTax)
        Private Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Country)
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
        ''' <summary>
        ''' This slot holds job details loaded fresh by JobValidated and DoProcess. While it is
        ''' empty, JobDetails falls back to the cache lookup by Job id.
        ''' </summary>
        Private Shared ReadOnly _JobDetailsProperty As PropertyInfo(Of JobDetailInfo) = RegisterProperty(Of JobDetailInfo)(Function(c) c.JobDetails)
        Private Shared ReadOnly _JobProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Job)
        ''' <summary>
        ''' This field is left out of create and fetch; LinesExtendedProperties loads it the first
        ''' time it is read.
        ''' </summary>
        Private Shared ReadOnly _LinesExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyTemplateItemInfoList) = RegisterProperty(Of ExtendedPropertyTemplateItemInfoList)(Function(c) c.LinesExtendedProperties)
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Private Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostCode)
        ''' <summary>
        ''' Holds the receipt handed to PayAndProcess while processing runs; DoAfterProcess swaps in
        ''' the receipt returned by its own processing.
        ''' </summary>
        Private Shared ReadOnly _ReceiptProperty As PropertyInfo(Of Receipt) = RegisterProperty(Of Receipt)(Function(c) c.Receipt)
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Private Shared ReadOnly _RetentionAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RetentionAmount)
        Private Shared ReadOnly _RetentionCommittedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.RetentionCommitted)
        ''' <summary>
        ''' Nullable so an uncommitted retention can carry no due date; OnInsertUpdate sends the
        ''' parameter only when a value is present.
        ''' </summary>
        Private Shared ReadOnly _RetentionDueDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.RetentionDueDate)
        Private Shared ReadOnly _RetentionTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RetentionTaxCode)
        Private Shared ReadOnly _RetentionTaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RetentionTax)
        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
        Private Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.State)
        Private Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Street)
        Private Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suburb)
        Private Shared ReadOnly _TaxNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxNumber)
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)

        ''' <summary>
        ''' Serves both as the invoice identity and, through IExtendedProperty.ParentID, as the key
        ''' that ties extended property values to this invoice. It holds the GetNextId value after
        ''' create and is replaced by the id returned from the merge procedure on the first save.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        <Required()>
        Public Property Job() As Integer
            Get
                Return GetProperty(_JobProperty)
            End Get
            Set(value As Integer)
                ' Because of the equality guard, assigning the current job again never reaches
                ' SetProperty. That avoids both the write check, which refuses Job once any line
                ' exists, and the Job rules, whose entry branch rebuilds the line list.
                If Job <> value Then SetProperty(_JobProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Most header figures reach the job through this property, directly or via Project,
        ''' RetentionPolicyDetails, the retention totals and the estimate totals, so it must resolve
        ''' before any of those are read.
        ''' </summary>
        Public ReadOnly Property JobDetails() As JobDetailInfo
            Get
                ' Freshly loaded job details are used when present. Otherwise the job is read from
                ' the cache by id.
                Dim details As JobDetailInfo = ReadProperty(_JobDetailsProperty)
                If details IsNot Nothing Then Return details
                Return GetCache().GetObject(Of JobDetailInfo)(Job)
            End Get
        End Property

        ''' <summary>
        ''' No setter: JobUpdated loads it from the job's customer or that customer's head office,
        ''' and CanWriteProperty refuses it in every state.
        ''' </summary>
        Public ReadOnly Property Customer() As Integer
            Get
                Return GetProperty(_CustomerProperty)
            End Get
        End Property

        ''' <summary>
        ''' When True and the job's customer has a head office, JobUpdated invoices the head office
        ''' instead of the job's own customer. Changing it reruns JobUpdated and UpdateTaxInfo, and
        ''' CanWriteProperty allows the edit only when such a head office exists.
        ''' </summary>
        Public Property HeadOffice() As Boolean
            Get
                Return GetProperty(_HeadOfficeProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_HeadOfficeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Returns the customer details.
        ''' </summary>
        ''' <value>Customer object</value>
        ''' <returns>CustomerDetailInfo</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property CustomerDetails() As CustomerDetailInfo
            Get
                ' Read from the shared cache by Customer id on every access, so it always reflects
                ' whichever customer JobUpdated last loaded.
                Return GetCache().GetObject(Of CustomerDetailInfo)(Customer)
            End Get
        End Property

        Public ReadOnly Property JobInvoicingMethod() As JobInvoicingMethod
            Get
                Return JobDetails.JobInvoicingMethod
            End Get
        End Property

        Public Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets the transactional type constant
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property TransactionType() As TransactionType
            Get
                ' This constant also names the extended property lists. DataPortal_Create,
                ' DataPortal_Fetch and LinesExtendedProperties turn it into text with
                ' Enum.GetName.
                Return TransactionType.JobCostedInvoice
            End Get
        End Property

        ''' <summary>
        ''' Used at header level only: AnalysisCodeValueUpdated clears it when analysis codes are
        ''' kept per line, and copies it onto every line when they are kept by header.
        ''' </summary>
        Public Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Handled the same way as AnalysisCode: SalesRepresentativeValueUpdated clears it or
        ''' copies it to the lines, depending on the sales rep level in the job costing defaults.
        ''' </summary>
        Public Property SalesRepresentative() As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SalesRepresentativeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Returns the project the job is held against.
        ''' </summary>
        ''' <value>Project ID</value>
        ''' <returns>Integer</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Project() As Integer
            Get
                Return JobDetails.ProjectId
            End Get
        End Property

        ''' <summary>
        ''' Returns the linked project details object.
        ''' </summary>
        ''' <value>Project Details Object</value>
        ''' <returns>ProjectDetailInfo</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ProjectDetails() As ProjectDetailInfo
            Get
                Return JobDetails.ProjectDetails
            End Get
        End Property

        ''' <summary>
        ''' Capped at 25 characters. ReferenceRequired and WarnOnDuplicateReference also check it,
        ''' and it is rechecked whenever the Customer rules run, because it is registered as a
        ''' dependent of Customer.
        ''' </summary>
        <StringLength(25)>
        Public Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The job's notes.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Instructions which will used to find a suitable delivery address.
        ''' </summary>
        ''' <value>String</value>
        ''' <returns>String</returns>
        ''' <remarks></remarks>
        <StringLength(255)>
        Public Property Instructions() As String
            Get
                ' SetDeliveryAddress fills this from the job customer's delivery instructions
                ' during entry, and it is saved as DeliveryInstructions.
                Return GetProperty(_InstructionsProperty)
            End Get
            Set(value As String)
                SetProperty(_InstructionsProperty, value)
            End Set
        End Property

        Public ReadOnly Property PostalAddress() As String
            Get
                ' Formats the postal address of the cached customer, so it changes when JobUpdated
                ' switches the invoiced customer.
                Return Me.CustomerDetails.PostalAddress.ToString
            End Get
        End Property

        Public ReadOnly Property PhysicalAddress() As String
            Get
                Return CustomerDetails.PhysicalAddress.ToString
            End Get
        End Property

        Public ReadOnly Property Remarks() As String
            Get
                Return Me.JobDetails.Remarks
            End Get
        End Property

        Public ReadOnly Property DeliveryAddress() As String
            Get
                ' The delivery address text is stored apart from DeliveryAddressId.
                ' SetDeliveryAddress or ChangeDeliveryAddress fill it, and on fetch it is rebuilt
                ' by matching the saved id against DeliveryAddressList.
                Dim addressText As New System.Text.StringBuilder
                ' Blank or whitespace-only text yields a placeholder message. Because AppendLine
                ' is used, that message ends with a line break, while a real address comes back
                ' trimmed with no trailing break.
                If String.IsNullOrEmpty(ReadProperty(_DeliveryAddressProperty)) OrElse String.IsNullOrWhiteSpace(ReadProperty(_DeliveryAddressProperty).Trim) Then
                    addressText.AppendLine("No delivery address details provided")
                Else
                    addressText.Append(ReadProperty(_DeliveryAddressProperty).Trim)
                End If

                Return addressText.ToString
            End Get
        End Property

        Public ReadOnly Property DeliveryAddressId() As Integer
            Get
                Return GetProperty(_DeliveryAddressIdProperty)
            End Get
        End Property


        Public ReadOnly Property DeliveryAddressList() As DeliveryAddressDetailInfoList
            Get
                ' Lists the addresses of the job's own customer rather than of Customer, so with
                ' head office invoicing the list still belongs to the job's customer; the current
                ' id is passed through to GetList.
                Return DeliveryAddressDetailInfoList.GetList(JobDetails.CustomerDetails.Id, DeliveryAddressId)
            End Get
        End Property

        ''' <summary>
        ''' Defaults to the transaction date: DataPortal_Create sets both to the system date, and
        ''' TransactionDateUpdated copies every entry-time change of TransactionDate here.
        ''' </summary>
        Public Property AgingDate() As Date
            Get
                Return GetProperty(_AgingDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_AgingDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets the unrealised gain/loss amount on the invoice but only when the exchange rate is not 
        ''' a fixed rate and the current exchangerate is different from the amount recorded when it 
        ''' was issed.
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>Decimal</returns>
        ''' <remarks>This amount is negative for a gain and positive for a loss</remarks>
        Public ReadOnly Property UnRealisedGain() As Decimal
            Get
                ' A value is returned only for a floating rate on a non-base currency whose stored
                ' rate differs from the currency's current BuyRate. Example: InvoiceTotal 750.00
                ' saved at rate 0.75 gives BaseInvoiceTotal 1000.00. At a current BuyRate of 0.70,
                ' 750.00 / 0.70 rounds to 1071.43 for a two-decimal base, so the result is 71.43.
                If (Not ExchangeRateIsFixed AndAlso (Not CurrencyDetails.IsBaseCurrency)) AndAlso (Not ExchangeRate.Equals(CurrencyDetails.BuyRate)) Then
                    Return (Decimal.Round(InvoiceTotal / CurrencyDetails.BuyRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero) - BaseInvoiceTotal)
                Else
                    Return 0
                End If
            End Get
        End Property

        ''' <summary>
        ''' The dates applicable for this invoice
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides ReadOnly Property TransactionDatesToCheck As IEnumerable(Of Date)
            Get
                ' Only the transaction date is handed to the base class date checks; the aging and
                ' retention due dates are not included.
                Return New List(Of Date) From {Me.TransactionDate}
            End Get
        End Property

#End Region

#Region " Foreign Exchange interface "

        ''' <summary>
        ''' Editable only for a valid non-base currency (see CanWriteProperty). JobUpdated forces it
        ''' True for base-currency customers and False when the currency is invalid.
        ''' </summary>
        Public Property ExchangeRateIsFixed() As Boolean Implements IForeignExchange.ExchangeRateIsFixed
            Get
                Return GetProperty(_ExchangeRateIsFixedProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ExchangeRateIsFixedProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Foreign units per base unit in every formula here: base values are foreign values
        ''' divided by this rate, and job figures are multiplied by it. JobUpdated loads the
        ''' currency's BuyRate, or 1 for an invalid currency, and CustomerUpdated refreshes it on
        ''' fetch of a floating-rate invoice. Changing it runs ExchangeRateChanged.
        ''' </summary>
        Public Property ExchangeRate() As Decimal Implements IForeignExchange.ExchangeRate
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_ExchangeRateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Returns the use foreign exchange based on the currency selected not being the base currency
        ''' </summary>
        Public ReadOnly Property UseForeignExchange() As Boolean Implements IForeignExchange.UseForeignExchange
            Get
                ' All three conditions must hold, so an invalid customer or currency reports no
                ' foreign exchange even when the group currency is foreign.
                Return ((Not CurrencyDetails.IsBaseCurrency) AndAlso
                        CustomerDetails.IsValid AndAlso
                        CurrencyDetails.IsValid)
            End Get
        End Property

        ''' <summary>
        ''' This invoice does not have the option of a inverted exchange rate
        ''' </summary>
        Private ReadOnly Property _InvertCurrency() As Boolean Implements IForeignExchange.CurrencyDetailsInverted
            Get
                Return False
            End Get
        End Property

#End Region

#Region " Extended Properties Interface "

        Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                ' Loaded in DataPortal_Create with parent id 0 and in DataPortal_Fetch with the
                ' invoice id, in both cases under the TransactionType enum name.
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        Public ReadOnly Property LinesExtendedProperties() As ExtendedPropertyTemplateItemInfoList
            Get
                ' Loaded on first read only. The template name is the enum name of TransactionType
                ' plus Line: for TransactionType.JobCostedInvoice that is JobCostedInvoiceLine.
                ' The 0 argument is passed unchanged to GetList.
                If Not FieldManager.FieldExists(_LinesExtendedPropertiesProperty) Then
                    LoadProperty(_LinesExtendedPropertiesProperty, _
                    ExtendedPropertyTemplateItemInfoList.GetList(String.Format("{0}Line", System.Enum.GetName(GetType(TransactionType), TransactionType)), 0))
                End If
                Return GetProperty(_LinesExtendedPropertiesProperty)
            End Get
        End Property

#End Region

#Region " Retention "

        Public ReadOnly Property Receipt() As Receipt
            Get
                Return GetProperty(_ReceiptProperty)
            End Get
        End Property

        ''' <summary>
        ''' Indicates the amount of retention calculated on the costs to be invoiced
        ''' </summary>
        Public Property RetentionAmount() As Decimal
            Get
                Return GetProperty(_RetentionAmountProperty)
            End Get
            Set(value As Decimal)
                ' The value is rounded away from zero to the invoice currency's decimals before it
                ' is stored; for a two-decimal currency, 12.345 becomes 12.35. Setting it runs
                ' CalculateRetentionTax. CalculateRetention writes through LoadProperty instead,
                ' so its value skips this rounding path and the write check, and it rounds on its
                ' own.
                SetProperty(_RetentionAmountProperty, Decimal.Round(value, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Returns the base retention amount
        ''' </summary>
        Public ReadOnly Property BaseRetentionAmount() As Decimal
            Get
                ' Worked out on each read rather than stored: RetentionAmount divided by
                ' ExchangeRate, rounded to base decimals. For example, 75.00 at rate 0.75 gives
                ' 100.00. This is the retention amount saved as @RetentionAmount, posted to
                ' Retention Control and passed to the job income posting.
                Return Decimal.Round(DecimalExtensions.SafeDivide(Me.RetentionAmount, Me.ExchangeRate), Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' JobUpdated picks this from the customer's tax status. Changing it reruns
        ''' CalculateRetentionTax.
        ''' </summary>
        Public Property RetentionTaxCode() As Integer
            Get
                Return GetProperty(_RetentionTaxCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_RetentionTaxCodeProperty, value)
            End Set
        End Property

        Public ReadOnly Property RetentionTax() As Decimal
            Get
                ' No setter: only CalculateRetentionTax and fetch load this value, the latter from
                ' the stored foreign retention tax.
                Return GetProperty(_RetentionTaxProperty)
            End Get
        End Property

        Public ReadOnly Property BaseRetentionTax() As Decimal
            Get
                Return GetProperty(_BaseRetentionTaxProperty)
            End Get
        End Property

        Public ReadOnly Property RetentionTotal() As Decimal
            Get
                ' Foreign retention plus its tax. InvoiceTotal is Total less this amount.
                Return Me.RetentionAmount + Me.RetentionTax
            End Get
        End Property

        Public ReadOnly Property BaseRetentionTotal() As Decimal
            Get
                ' Sum of two separately converted base values, so it can differ by a rounding unit
                ' from RetentionTotal divided by the rate.
                Return Me.BaseRetentionAmount + Me.BaseRetentionTax
            End Get
        End Property

        Public Property RetentionDueDate() As Date?
            Get
                ' The stored date is hidden while retention is not committed. Saving an
                ' uncommitted invoice therefore sends no due date, even if one was entered before
                ' the flag was cleared.
                If RetentionCommitted Then
                    Return GetProperty(_RetentionDueDateProperty)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Date?)
                SetProperty(_RetentionDueDateProperty, value)
            End Set
        End Property

        Public Property RetentionCommitted() As Boolean
            Get
                Return GetProperty(_RetentionCommittedProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_RetentionCommittedProperty, value)
            End Set
        End Property

        Public ReadOnly Property RetentionPolicyDetails() As RetentionPolicyDetailInfo
            Get
                ' Comes from the job. CanWriteProperty checks its IsValid and locks all retention
                ' fields when the job has no valid policy.
                Return JobDetails.RetentionPolicy
            End Get
        End Property

        Public ReadOnly Property RetentionPolicy() As Integer
            Get
                Return Me.RetentionPolicyDetails.Id
            End Get
        End Property

        ''' <summary>
        ''' Returns the current retention ceiling based on the date of the invoice returns this value 
        ''' in the currency of the invoice
        ''' </summary>
        Public ReadOnly Property RetentionCeiling() As Decimal?
            Get
                ' GetActualRetentionCeiling is read once to test and once to convert. The base
                ' ceiling is multiplied by ExchangeRate and rounded to the customer's currency
                ' decimals, so a ceiling of 1000.00 at rate 0.75 gives 750.00. No ceiling gives
                ' Nothing.
                If Me.JobDetails.GetActualRetentionCeiling.HasValue Then
                    Return Decimal.Round(Me.JobDetails.GetActualRetentionCeiling.Value * Me.ExchangeRate, _
                                         Me.CustomerDetails.Group.Currency.Decimals, _
                                         MidpointRounding.AwayFromZero)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Indicates how much retention has accrued to this job
        ''' </summary>
        Public ReadOnly Property RetentionToDate() As Decimal
            Get
                ' The job holds accrued retention in base currency, and it is converted to invoice
                ' currency with this invoice's rate using the same multiply-and-round as the
                ' ceiling.
                Return Decimal.Round(Me.JobDetails.RetentionToDate * Me.ExchangeRate, _
                                     Me.CustomerDetails.Group.Currency.Decimals, _
                                     MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Indicates how much of the accrued retention has been committed
        ''' </summary>
        Public ReadOnly Property RetentionCommittedToDate() As Decimal
            Get
                Return Decimal.Round(Me.JobDetails.RetentionCommittedToDate * Me.ExchangeRate, _
                                     Me.CustomerDetails.Group.Currency.Decimals, _
                                     MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Indicates the current period retention to be committed with this invoice
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>Decimal as foreign currency rounded to the decimal places for this customer</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property RetentionToBeCommitted() As Decimal
            Get
                ' Zero unless retention is committed. Otherwise it is this invoice's retention
                ' plus what has accrued, less what is already committed: 50.00 + 200.00 - 120.00 =
                ' 130.00.
                If Not Me.RetentionCommitted Then
                    Return 0
                Else
                    Return Me.RetentionAmount + Me.RetentionToDate - Me.RetentionCommittedToDate
                End If
            End Get
        End Property

        ''' <summary>
        ''' Indicates the current period retention to be committed with this invoice
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>Decimal as base currency rounded to the decimal placed for the base currency for this company</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property BaseRetentionToBeCommitted() As Decimal
            Get
                If Not Me.RetentionCommitted Then
                    Return 0
                Else
                    ' Same formula in base currency: the job's accrued and committed figures are
                    ' used as they are, unconverted. The result is saved as
                    ' @RetentionCommittedAmount, and only when posting.
                    Return Me.BaseRetentionAmount + Me.JobDetails.RetentionToDate - Me.JobDetails.RetentionCommittedToDate
                End If
            End Get
        End Property

#End Region

#Region " Values "

        ''' <summary>
        ''' The total combined tax amount for the invoice
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>Decimal expressed as foreign currency, sum of all the line tax amounts</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Tax() As Decimal
            Get
                ' Sums every line's tax with no filter, so ignored or hidden lines count too; an
                ' empty line list gives 0.
                Return (From ln As JobCostedInvoiceLine In Me.Lines Select lineTax = ln.Tax).Sum
            End Get
        End Property

        ''' <summary>
        ''' The total combined tax amount for the invoice
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>Decimal expressed as base currency, sum of all the line base tax amounts</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property BaseTax() As Decimal
            Get
                ' Converts the foreign Tax total instead of summing line base values, so rounding
                ' happens once: 90.91 at rate 0.75 gives 121.21 for a two-decimal base.
                Return Decimal.Round(DecimalExtensions.SafeDivide(Me.Tax, Me.ExchangeRate), Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' The total combined value for the invoice
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>Decimal expressed as foreign currency, sum of all the line totals</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Total() As Decimal
            Get
                ' Sums every line's Total with no filter; an empty list gives 0.
                ' ZeroValueTotalWarning and the credit limit rule repeat this same sum.
                Return (From ln As JobCostedInvoiceLine In Me.Lines Select lineTotal = ln.Total).Sum
            End Get
        End Property

        ''' <summary>
        ''' The total combined value for the invoice
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>Decimal expressed as base currency, sum of all the line base totals</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property BaseTotal() As Decimal
            Get
                ' For example, a Total of 1000.00 at rate 0.75 gives 1333.33 for a two-decimal
                ' base currency.
                Return Decimal.Round(DecimalExtensions.SafeDivide(Me.Total, Me.ExchangeRate), Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' The total combined cost value for the invoice
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>Decimal expressed as foreign currency, sum of all the line costs</returns>
        Public ReadOnly Property Cost() As Decimal
            Get
                ' Converts in the opposite direction to the other totals: the base cost sum is
                ' multiplied by ExchangeRate and rounded to the customer's currency decimals.
                Return Decimal.Round(Me.BaseCost * Me.ExchangeRate, Me.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' The total combined cost value for the invoice
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>Decimal expressed as base currency, sum of all the line base costs</returns>
        Public ReadOnly Property BaseCost() As Decimal
            Get
                ' Sums each line's Cost, which this property treats as already being in base
                ' currency.
                Return (From ln As JobCostedInvoiceLine In Me.Lines Select ln.Cost).Sum
            End Get
        End Property

        ''' <summary>
        ''' The total combined charge value for the invoice
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>Decimal expressed as foreign currency, sum of all the line charges</returns>
        Public ReadOnly Property Charge() As Decimal
            Get
                Return (From ln As JobCostedInvoiceLine In Me.Lines Select lineCharge = ln.Charge).Sum
            End Get
        End Property

        ''' <summary>
        ''' The total combined charge value for the invoice
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>Decimal expressed as base currency, sum of all the line base charges</returns>
        Public ReadOnly Property BaseCharge() As Decimal
            Get
                ' Conversion of the Charge total. CalculateRetention passes this value to the job
                ' to size the retention.
                Return Decimal.Round(DecimalExtensions.SafeDivide(Me.Charge, Me.ExchangeRate), Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Calculates the combined tax amount to be invoiced
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>The value of the invoice tax subtracting any retention still owing, expressed as foreign currency.</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property InvoiceTax() As Decimal
            Get
                ' Line tax less the tax on retention held back: 100.00 - 10.00 = 90.00.
                ' BaseInvoiceTax is posted to Tax On Invoice Control.
                Return Me.Tax - Me.RetentionTax
            End Get
        End Property

        ''' <summary>
        ''' Calculates the combined tax amount to be invoiced
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>The value of the invoice tax subtracting any retention still owing, expressed as base currency.</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property BaseInvoiceTax() As Decimal
            Get
                Return Me.BaseTax - Me.BaseRetentionTax
            End Get
        End Property

        ''' <summary>
        ''' Calculates the combined total to be invoiced
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>The value of the invoice subtracting any retention still owing, expressed as foreign currency.</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property InvoiceTotal() As Decimal
            Get
                ' Line total less retention and its tax: 1100.00 - (100.00 + 10.00) = 990.00. This
                ' is the foreign amount the debtor posting carries and the basis of
                ' UnRealisedGain.
                Return Me.Total - Me.RetentionTotal
            End Get
        End Property

        ''' <summary>
        ''' Calculates the combined total to be invoiced
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>The value of the invoice subtracting any retention still owing, expressed as base currency.</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property BaseInvoiceTotal() As Decimal
            Get
                ' Built from separately rounded base parts rather than InvoiceTotal divided by the
                ' rate. The debtor posting and the Debtors Control posting use this figure.
                Return Me.BaseTotal - Me.BaseRetentionTotal
            End Get
        End Property

        ''' <summary>
        ''' The total value currently invoiced on the job
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>Decimal expressed as foreign currency</returns>
        Public ReadOnly Property InvoicedToDate() As Decimal
            Get
                ' The job stores this figure in base currency; it is converted at this invoice's
                ' rate, not at the rates of the earlier invoices.
                Return Decimal.Round(Me.JobDetails.InvoicedToDate * Me.ExchangeRate, _
                                     Me.CustomerDetails.Group.Currency.Decimals, _
                                     MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' The total value of the job as per the estimate
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>Decimal expressed as foreign currency</returns>
        Public ReadOnly Property TotalEstimate() As Decimal
            Get
                Return Decimal.Round(Me.JobDetails.TotalEstimateCharge * Me.ExchangeRate, _
                                     Me.CustomerDetails.Group.Currency.Decimals, _
                                     MidpointRounding.AwayFromZero)
            End Get
        End Property

#End Region

#Region "Currency Properties"

        Public ReadOnly Property CurrencyCode() As String
            Get
                Return Me.CurrencyDetails.Code
            End Get
        End Property

        Public ReadOnly Property CurrencySymbol() As String
            Get
                Return Me.CurrencyDetails.Symbol
            End Get
        End Property

        Public ReadOnly Property CurrencyDetails() As CurrencyDetailInfo Implements IForeignExchange.CurrencyDetails
            Get
                ' The invoice currency is the currency of the customer's group. Switching the
                ' customer (for example through HeadOffice) therefore changes the currency, the
                ' rounding decimals and the rate JobUpdated loads.
                Return Me.CustomerDetails.Group.Currency
            End Get
        End Property

#End Region

#Region " Postal/Delivery & Tax Address Properties "

        <StringLength(50)>
        Public Property CustomerName() As String
            Get
                Return GetProperty(_CustomerNameProperty)
            End Get
            Set(value As String)
                SetProperty(_CustomerNameProperty, value)
            End Set
        End Property

        <StringLength(255)>
        Public Property Street() As String
            Get
                Return GetProperty(_StreetProperty)
            End Get
            Set(value As String)
                SetProperty(_StreetProperty, value)
            End Set
        End Property

        <StringLength(100)>
        Public Property Suburb() As String
            Get
                Return GetProperty(_SuburbProperty)
            End Get
            Set(value As String)
                SetProperty(_SuburbProperty, value)
            End Set
        End Property

        <StringLength(50)>
        Public Property State() As String
            Get
                Return GetProperty(_StateProperty)
            End Get
            Set(value As String)
                SetProperty(_StateProperty, value)
            End Set
        End Property

        <StringLength(25)>
        Public Property PostCode() As String
            Get
                Return GetProperty(_PostCodeProperty)
            End Get
            Set(value As String)
                SetProperty(_PostCodeProperty, value)
            End Set
        End Property

        <StringLength(50)>
        Public Property Country() As String
            Get
                Return GetProperty(_CountryProperty)
            End Get
            Set(value As String)
                SetProperty(_CountryProperty, value)
            End Set
        End Property

        <StringLength(25)>
        Public Property TaxNumber() As String
            Get
                Return GetProperty(_TaxNumberProperty)
            End Get
            Set(value As String)
                SetProperty(_TaxNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Returns if the customers taxation information is required
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property TaxInformationRequired() As Boolean
            Get
                ' The result opens the tax name and address fields for editing in CanWriteProperty
                ' and decides whether UpdateTaxInfo may overwrite them after entry. Any database
                ' country other than AUS or NZL gives False.
                If UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.AUS.Code Then
                    ' For AUS, True needs the customer to be export or to lack a tax number, and
                    ' also to have no street on both the physical and the postal address. A
                    ' customer with a tax number and either street gets False.
                    Return (Me.CustomerDetails.TaxStatus = CustomerTaxStatus.Export OrElse
                        String.IsNullOrEmpty(Me.CustomerDetails.TaxNumber)) AndAlso
                         (String.IsNullOrEmpty(Me.CustomerDetails.PhysicalAddress.Street) AndAlso
                         String.IsNullOrEmpty(Me.CustomerDetails.PostalAddress.Street))
                ElseIf UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.NZL.Code Then
                    ' For NZL the tax number plays no part; a blank customer name, or a missing
                    ' street on both addresses, is enough.
                    Return String.IsNullOrEmpty(Me.CustomerDetails.Name) OrElse
                           (String.IsNullOrEmpty(Me.CustomerDetails.PhysicalAddress.Street) AndAlso
                            String.IsNullOrEmpty(Me.CustomerDetails.PostalAddress.Street))
                Else
                    Return False
                End If

            End Get
        End Property

#End Region

#Region " Ledger Postings "

        Protected Overrides ReadOnly Property DebtorLedgerPostings() As IEnumerable(Of IPostDRTransactionLine)
            Get
                ' Builds a single debtor posting for the whole invoice, carrying both the base and
                ' the foreign invoice totals, so the debtor balance excludes retention. The last
                ' two arguments split UnRealisedGain by sign: 71.43 yields 71.43 and 0, while
                ' -12.50 yields 0 and 12.50.
                Dim Postings As New List(Of IPostDRTransactionLine)
                ' Add the customer transaction record
                Postings.Add(DRPosting.NewObject(Me.Customer, Me.Id, _
                                                 Me.BaseInvoiceTotal, 0, _
                                                 Me.BaseInvoiceTotal, _
                                                 Me.InvoiceTotal, 0, Me.InvoiceTotal, Me.CurrencyDetails.Id, _
                                                 Me.ExchangeRateIsFixed, Me.ExchangeRate, _
                                                 Me.GetType.Name.ToFriendlyName, _
                                                 Me.TransactionNumber, Me.Reference, _
                                                 Me.TransactionDate, Me.AgingDate, Me.TransactionType, Nothing, _
                                                 If(Me.UnRealisedGain > 0, Me.UnRealisedGain, 0), _
                                                 If(Me.UnRealisedGain > 0, 0, -(Me.UnRealisedGain))))
                Return Postings
            End Get
        End Property

        Protected Overrides ReadOnly Property JobLedgerPostings() As IEnumerable(Of IPostJCTransactionLine)
            Get
                ' Collects each line's cost posting and offset, then appends one income posting
                ' for the whole invoice.
                Dim JobPostings As New List(Of IPostJCTransactionLine)
                Dim Offsets As New List(Of IJobOffset)

                For Each Line As JobCostedInvoiceLine In Me.Lines
                    Dim CostPosting As IPostJCTransactionLine = Line.CostPosting
                    Dim OffsetPosting As IJobOffset = Line.OffsetPosting
                    ' A line may supply neither posting; missing ones are skipped rather than
                    ' added as Nothing.
                    If CostPosting IsNot Nothing Then JobPostings.Add(CostPosting)
                    If OffsetPosting IsNot Nothing Then Offsets.Add(OffsetPosting)
                Next

                ' Income is BaseTotal less BaseTax. The summed offset amounts and the full offset
                ' list are attached, along with base retention and its tax code. The Cast requires
                ' every collected offset to be a JobOffset.
                JobPostings.Add(JCPosting.NewIncome(Me.Job, Me.Customer, Me.Id, 0, _
                                                    Me.BaseTotal - Me.BaseTax, _
                                                    Offsets.Cast(Of JobOffset).Sum(Function(obj) obj.Amount), _
                                                    "", _
                                                    Me.TransactionNumber, _
                                                    Me.Reference, _
                                                    Me.TransactionDate, _
                                                    Me.TransactionType, _
                                                    Me.BaseRetentionAmount, _
                                                    Me.RetentionTaxCode, _
                                                    Offsets))

                Return JobPostings
            End Get
        End Property

        ''' <summary>
        ''' Provides the General Ledger postings.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub AddGeneralLedgerPostings(AutoPostings As AutoPostingList, Postings As List(Of IPostGLTransactionLine))
            ' Control accounts come from the invoiced customer's group. Header postings come
            ' first: Debtors Control takes BaseInvoiceTotal in the first amount, Tax On Invoice
            ' Control takes BaseInvoiceTax in the second, and Retention Control takes
            ' BaseRetentionAmount in the first, with unrealised gain or loss routed through the
            ' group currency accounts. For a foreign currency, BaseTotal less BaseTax less the
            ' summed line base charges is posted negated to Debtors Control and also passed as
            ' realised gain or loss: 1333.33 - 121.21 - 1212.10 = 0.02 gives -0.02.
            Dim CG As CustomerGroupDetailInfo = Me.CustomerDetails.Group

            'Debtors Control
            AutoPostings.Add(GLPosting.NewObject(CG.DebtorsControl.Id, _
                                                 Me.BaseInvoiceTotal, _
                                                 0, _
                                                 "AUTOPOSTING", _
                                                 Me.TransactionNumber, _
                                                 Me.Reference, _
                                                 Me.TransactionDate, _
                                                 TransactionType.JobCostedInvoice,
                                                 Me.Project))

            ' Control Realised/Unrealised 
            AutoPostings.AddControlGainLossAutomaticPostings(CG.DebtorsControl.Id, _
                                                             CG.Currency.UnrealisedGainAccount.Id, _
                                                             CG.Currency.UnrealisedLossAccount.Id, _
                                                             Me.TransactionType, _
                                                             Me.UnRealisedGain, _
                                                             Me.TransactionDate, _
                                                             "AUTOPOSTING", _
                                                             Me.TransactionNumber, _
                                                             "", _
                                                             Me.Project)

            ' Tax On Invoice Control
            AutoPostings.Add(GLPosting.NewObject(CG.TaxOnInvoiceControl.Id, _
                                                 0, _
                                                 Me.BaseInvoiceTax, _
                                                 "AUTOPOSTING", _
                                                 Me.TransactionNumber, _
                                                 Me.Reference, _
                                                 Me.TransactionDate, _
                                                 Me.TransactionType, _
                                                 Me.Project))

            ' Retention Control
            AutoPostings.Add(GLPosting.NewObject(CG.RetentionControl.Id, _
                                                 Me.BaseRetentionAmount, _
                                                 0, _
                                                 "AUTOPOSTING", _
                                                 Me.TransactionNumber, _
                                                 Me.Reference, _
                                                 Me.TransactionDate, _
                                                 Me.TransactionType, _
                                                 Me.Project))

            ' If this is a foreign currency then offset the difference between the base totals and the base line charges
            If Not Me.CurrencyDetails.IsBaseCurrency Then AutoPostings.Add( _
                                GLPosting.NewObject(CG.DebtorsControl.Id, _
                                                    -(Me.BaseTotal - Me.BaseTax - _
                                                      (From obj As JobCostedInvoiceLine In Me.Lines _
                                                       Select obj.BaseCharge).Sum), _
                                                    0, _
                                                    "AUTOPOSTING", _
                                                    Me.TransactionNumber, _
                                                    Me.Reference, _
                                                    Me.TransactionDate, _
                                                    Me.TransactionType, _
                                                    Me.Project))

            'Sales Control
            ' If this is a foreign currency then post the realised gain or loss on that difference
            If Not Me.CurrencyDetails.IsBaseCurrency Then AutoPostings.AddControlGainLossAutomaticPostings(
                                                                    CG.DebtorsControl.Id, _
                                                                    CG.Currency.RealisedGainAccount.Id, _
                                                                    CG.Currency.RealisedLossAccount.Id, _
                                                                    Me.TransactionType, _
                                                                    (Me.BaseTotal - Me.BaseTax - _
                                                                        (From obj As JobCostedInvoiceLine In Me.Lines _
                                                                            Select obj.BaseCharge).Sum), _
                                                                    Me.TransactionDate, _
                                                                    "AUTOPOSTING", _
                                                                    Me.TransactionNumber, _
                                                                    "", _
                                                                    Me.Project)

            ' Each line moves its base cost from WIP control to Closing WIP, in opposite amount
            ' columns so the two postings cancel, and posts its base charge in the second amount
            ' to the line's sales control account.
            For Each line As JobCostedInvoiceLine In Me.Lines

                ' Closing WIP
                AutoPostings.Add(GLPosting.NewObject(line.ClosingWorkInProgressControl.Id, _
                                                     line.BaseCost, _
                                                     0, _
                                                     "AUTOPOSTING", _
                                                     Me.TransactionNumber, _
                                                     Me.Reference, _
                                                     Me.TransactionDate, _
                                                     Me.TransactionType, _
                                                     Me.Project))

                ' WIP Control
                AutoPostings.Add(GLPosting.NewObject(line.WorkInProgressControl.Id, _
                                                     0, _
                                                     line.BaseCost, _
                                                     "AUTOPOSTING", _
                                                     Me.TransactionNumber, _
                                                     Me.Reference, _
                                                     Me.TransactionDate, _
                                                     Me.TransactionType, _
                                                     Me.Project))

                ' Sales Control
                AutoPostings.Add(GLPosting.NewObject(line.SalesControl.Id, _
                                                     0, _
                                                     line.BaseCharge, _
                                                     "AUTOPOSTING", _
                                                     Me.TransactionNumber, _
                                                     Me.Reference, _
                                                     Me.TransactionDate, _
                                                     Me.TransactionType, _
                                                     Me.Project))

                ' Accrual postings are made only for lines whose accrual control account is valid.
                If line.AccrualControl.IsValid Then

                    Dim mult As Integer
                    ' The accrual amount takes the sign of the quantity: a quantity of -3 gives
                    ' mult -1, so an accrual of 40.00 posts as -40.00 to both accounts. A zero
                    ' quantity counts as positive.
                    If line.Quantity >= 0 Then mult = 1 Else mult = -1

                    ' Accrual control and closing inventory receive the same signed amount in
                    ' opposite columns, so the pair balances.
                    AutoPostings.Add(GLPosting.NewObject(line.AccrualControl.Id, _
                                                         0, _
                                                         mult * line.AccrualAmount, _
                                                         "AUTOPOSTING", _
                                                         Me.TransactionNumber, _
                                                         Me.Reference, _
                                                         Me.TransactionDate, _
                                                         Me.TransactionType, _
                                                         Me.Project))

                    AutoPostings.Add(GLPosting.NewObject(line.ClosingInventoryControl.Id, _
                                                         mult * line.AccrualAmount, _
                                                         0, _
                                                         "AUTOPOSTING", _
                                                         Me.TransactionNumber, _
                                                         Me.Reference, _
                                                         Me.TransactionDate, _
                                                         Me.TransactionType, _
                                                         Me.Project))

                End If

            Next
        End Sub

        ''' <summary>
        ''' Builds one customer tax posting per tax detail in vRetentionTaxResult. After
        ''' CalculateRetentionTax that field holds the base-currency calculation, and this property
        ''' reuses the last result instead of calculating again.
        ''' </summary>
        Friend ReadOnly Property RetentionTaxPosting() As IEnumerable(Of IPostTaxTransactionLine)

            Get

                Dim LedgerPostings As New List(Of IPostTaxTransactionLine)

                ' Retention Tax Posting
                For Each Ln As TaxDetail In vRetentionTaxResult.TaxList
                    LedgerPostings.Add(TaxPosting.NewCustomerObject(Ln.TaxCodeId, Me.Customer, Me.Id, Me.Id, 0, _
                                                                    Me.BaseRetentionAmount, Ln.TaxableAmount, Ln.TaxAmount, _
                                                                    "Retention", Me.TransactionNumber, Me.Reference, Me.TransactionDate, Me.TransactionType))
                Next

                Return LedgerPostings

            End Get

        End Property

#End Region

#Region "Processing"

        Protected Overrides Sub DoProcess()
            ' Job details are reloaded from the job rather than the cache, so the rules and
            ' postings below see current job figures.
            LoadProperty(_JobDetailsProperty, JobDetailInfo.GetObject(Me.Job))

            ' The OnUpdate state makes each entry-only rule return early, and
            ' CalculateRetentionTax skips this state explicitly. As a result, processing does not
            ' rebuild lines, recalculate retention or reload the exchange rate.
            CheckRules(ValidationRuleState.OnUpdate)

            ' Every line is marked dirty so the posted save writes each one, not only those edited
            ' since loading.
            Dim LineList As List(Of JobCostedInvoiceLine) = Me.Lines.ToList
            LineList.ForEach(Sub(obj As JobCostedInvoiceLine)
                                 If Not obj.IsDirty Then obj.MarkAsDirty()
                             End Sub)

            ' Saves with IsPosted True, which adds the batch, sequence and committed retention
            ' parameters and logs a Process entry.
            OnInsertUpdate(True)
        End Sub

#End Region

#Region "Methods"

#Region "Save / Update"

        ''' <remarks>
        ''' This is an override of the default OnChildChanged method from CSLA in order to 
        ''' appropriately set the dirty flag when changes are made to any of the child lines.
        ''' </remarks>
        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            ' While the line list has its change events switched off, as AnalysisCodeValueUpdated
            ' and SalesRepresentativeValueUpdated do during their copy loops, child changes
            ' trigger nothing here.
            If Me.Lines.RaiseListChangedEvents Then

                ' A change to the list itself reruns the Lines rules directly, without marking the
                ' Lines property as changed.
                If TypeOf e.ChildObject Is JobCostedInvoiceLineList Then
                    CheckRules(_LinesProperty)
                ElseIf TypeOf e.ChildObject Is JobCostedInvoiceLine AndAlso (e.PropertyChangedArgs?.PropertyName.Equals("Quantity") OrElse _
                                                                            e.PropertyChangedArgs?.PropertyName.Equals("TaxCode") OrElse _
                                                                            e.PropertyChangedArgs?.PropertyName.Equals("UnitCharge") OrElse _
                                                                            e.PropertyChangedArgs?.PropertyName.Equals("CostIsInvoiced") OrElse _
                                                                            e.PropertyChangedArgs?.PropertyName.Equals("ShowOnInvoice") OrElse _
                                                                            e.PropertyChangedArgs?.PropertyName.Equals("Ignore")) Then
                    ' Only the six named line properties lead to a full Lines property change.
                    ' Edits to any other line property leave the header's Lines rules alone.
                    RaiseListHasChanged()
                End If

            End If

        End Sub

        ''' <summary>
        ''' This will notify the Csla framework that the list has changed and its rules need to be re-run
        ''' </summary>
        Friend Sub RaiseListHasChanged()
            ' Reports Lines as changed, which in CSLA reruns its rules, together with its
            ' dependents TaxNumber and Customer, and marks the invoice dirty.
            MyBase.PropertyHasChanged(_LinesProperty.Name)
        End Sub

#Region " Calculate Transaction Values "

        ''' <summary>
        ''' Locks the currency and the job for processing
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub DoCheckRulesWithLocking()
            ' The currency id is sent as a one-column table parameter. The currency lock is
            ' requested only for a floating rate on a non-base currency.
            Using dt As New DataTable
                dt.Columns.Add("CurrencyId", GetType(Integer))
                dt.Rows.Add(Me.CurrencyDetails.Id)

                If (Not Me.ExchangeRateIsFixed And Not Me.CurrencyDetails.IsBaseCurrency) Then ScalarCommand.ExecuteNonQuery("[gl].[lockCurrencyProcessing]", _
                                                                                                                                  New Dictionary(Of String, Object) From _
                                                                                                                                    {{"@Currencies", dt}}, False)
            End Using

            ' The job is always locked, and both locks are taken before the base rule check runs.
            Dim jobs As New DataTable
            jobs.Columns.Add("JobId", GetType(Integer))
            jobs.Rows.Add(Me.Job)
            ScalarCommand.ExecuteNonQuery("[jc].[lockJobProcessing]", _
                                          New Dictionary(Of String, Object) From {{"@Jobs", jobs}}, _
                                         False)

            MyBase.DoCheckRulesWithLocking()

        End Sub

#End Region

        Public Sub ChangeDeliveryAddress(ByVal newAddress As DeliveryAddressDetailInfo)
            ' Passing Nothing clears both the id and the text, so DeliveryAddress then shows its
            ' placeholder.
            If newAddress Is Nothing Then
                SetProperty(_DeliveryAddressIdProperty, 0)
                SetProperty(_DeliveryAddressProperty, String.Empty)
            Else
                SetProperty(_DeliveryAddressIdProperty, newAddress.Id)
                SetProperty(_DeliveryAddressProperty, newAddress.ToString)
            End If
        End Sub

        ''' <summary>
        ''' Returns True if the Object is in a valid state for saving.
        ''' In the JobCostedInvoice we need to override the default IsValid function from CSLA, because 
        ''' we remove rules associated with customer on update of the job. This property is meant to indicate 
        ''' if a object is savable or not. When we remove the rules applicable to the customer object then 
        ''' we will get the object to come back as savable. Therefore we need to ensure that we do not set 
        ''' the savable state of the object if there is a broken customer validation rule.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                ' The invoice counts as invalid while any broken rule remains on the Job property,
                ' whatever the base result says.
                Return Me.BrokenRulesCollection.GetFirstBrokenRule(_JobProperty.Name) Is Nothing AndAlso MyBase.IsValid
            End Get
        End Property

        ''' <summary>
        '''Returns a clone of the ForeignExchange object as it stands for this invoice
        ''' </summary>
        ''' <returns>A cloned ForeignExchange object of the object</returns>
        ''' <remarks></remarks>
        Public Function GetClonedForeignExchangeObject() As ForeignExchange
            ' Built from this invoice through its IForeignExchange members.
            Return ForeignExchange.GetObject(Me)
        End Function

        ''' <summary>
        ''' Processes and pays back the given retention amount
        ''' </summary>
        ''' <param name="receipt">A payment object for this customer for the amount of the retention</param>
        ''' <returns>The object reloaded from the database</returns>
        ''' <remarks>A valid receipt object is required in order to process</remarks>
        Public Function PayAndProcess(ByVal receipt As Calvefen.Vision.Platform.Debtors.Transaction.Receipt) As JobCostedInvoice
            ' Both checks run before anything is stored. A foreign-currency receipt is refused,
            ' with its currency code in the message.
            If receipt Is Nothing Then Throw New System.ArgumentOutOfRangeException("Unable to process a null receipt")
            If Not receipt.CurrencyDetails.IsBaseCurrency Then Throw New System.ArgumentOutOfRangeException(String.Format("Unable to process a pay and process transaction against the {0} currency", receipt.CurrencyDetails.Code))

            ' The receipt is stored before processing, because DoAfterProcess processes whatever
            ' receipt is attached once Process has succeeded.
            LoadProperty(_ReceiptProperty, receipt)
            Try
                ' On a DataPortalException the receipt is detached before rethrowing, so a later
                ' plain Process call does not pick it up. Other exception types leave it attached.
                Return Process()
            Catch ex As DataPortalException
                LoadProperty(_ReceiptProperty, Nothing)
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Process a retention reversal  if necessary
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub DoAfterProcess()
            MyBase.DoAfterProcess()
            ' The receipt instance returned by Receipt.Process replaces the one that was passed
            ' in.
            If Receipt IsNot Nothing Then LoadProperty(_ReceiptProperty, Receipt.Process())
        End Sub

        ''' <summary>
        ''' Removes the loaded backing field for the job details
        ''' </summary>
        Public Sub ClearJobDetails()
            ' Afterwards JobDetails reads from the cache by Job id again, until a rule or
            ' DoProcess reloads it.
            LoadProperty(_JobDetailsProperty, DirectCast(Nothing, JobDetailInfo))
        End Sub

#End Region

#End Region ' Methods

#Region " ITransactionDocument Interface "

        ''' <summary>
        ''' Returns the accountId for the transaction i.e. the customer in this instance
        ''' </summary>
        Private ReadOnly Property AccountId() As Integer Implements ITransactionDocument.AccountId
            Get
                Return Me.Customer
            End Get
        End Property

        ''' <summary>
        ''' Returns the source object type i.e. the type of object that generated this object if any
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property SourceTransactionType() As Enumerations.TransactionType Implements ITransactionDocument.SourceTransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

        ''' <summary>
        ''' Returns the transaction id
        ''' </summary>
        Private ReadOnly Property ITransactionDocumentTransactionId() As Integer Implements ITransactionDocument.TransactionId
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' Returns the transactions reference number i.e. transaction number for this transaction
        ''' </summary>
        Private ReadOnly Property TransactionReference() As String Implements ITransactionDocument.TransactionReference
            Get
                ' Exposes the transaction number, not the customer Reference, as the document
                ' reference.
                Return Me.TransactionNumber
            End Get
        End Property

        ''' <summary>
        ''' Returns the transaction type of this transaction
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property ITransactionDocumentTransactionType() As Enumerations.TransactionType Implements ITransactionDocument.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

#End Region

#Region "Security"

        ''' <summary>
        ''' Indicates if a specific property on the JCB object can be writen to. This is based on the role membership 
        ''' and the data itself, ie. if it is processed etc.
        ''' </summary>
        ''' <param name="propertyName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Conditions are tested in order and the first match decides. A saved, processed
            ' invoice is read-only for every property unless AllowWriteAfterProcess is set.
            If Not Me.IsNew AndAlso Me.IsProcessed AndAlso Not Me.AllowWriteAfterProcess Then
                Return False
            ElseIf propertyName.Equals(_JobProperty.Name) AndAlso Me.Lines.Any Then
                ' Job is fixed once any line exists. Changing it would run JobUpdated, which
                ' replaces the whole line list.
                Return False
            ElseIf propertyName.Equals(_HeadOfficeProperty.Name) Then
                ' HeadOffice is editable only when the job's customer has a head office id other
                ' than 0.
                Return Me.JobDetails.CustomerDetails.HeadOffice <> 0
            ElseIf propertyName.Equals(_CustomerProperty.Name) Then
                ' Customer is set by the validation rule from the job. Do not show
                Return False
            ElseIf propertyName.Equals(_TransactionDateProperty.Name) AndAlso _
                Me.IsProcessed Then
                Return False
            ElseIf propertyName.Equals(_ExchangeRateIsFixedProperty.Name) OrElse _
                   propertyName.Equals(_ExchangeRateProperty.Name) Then
                ' The rate fields are open only for a valid non-base currency.
                Return Me.CurrencyDetails.IsValid AndAlso
                    Not Me.CurrencyDetails.IsBaseCurrency
            ElseIf propertyName.Equals(_CustomerNameProperty.Name) AndAlso
                Me.CustomerDetails.IsValid Then
                ' Each tax name and address field is editable only for a valid customer for whom
                ' TaxInformationRequired holds. With an invalid customer these branches do not
                ' match, and the base class decides.
                Return Me.TaxInformationRequired
            ElseIf propertyName.Equals(_TaxNumberProperty.Name) AndAlso
                Me.CustomerDetails.IsValid Then
                Return Me.TaxInformationRequired
            ElseIf propertyName.Equals(_StreetProperty.Name) AndAlso
                Me.CustomerDetails.IsValid Then
                Return Me.TaxInformationRequired
            ElseIf propertyName.Equals(_StateProperty.Name) AndAlso
                Me.CustomerDetails.IsValid Then
                Return Me.TaxInformationRequired
            ElseIf propertyName.Equals(_SuburbProperty.Name) AndAlso
                Me.CustomerDetails.IsValid Then
                Return Me.TaxInformationRequired
            ElseIf propertyName.Equals(_PostCodeProperty.Name) AndAlso
                Me.CustomerDetails.IsValid Then
                Return Me.TaxInformationRequired
            ElseIf propertyName.Equals(_CountryProperty.Name) AndAlso
                Me.CustomerDetails.IsValid Then
                Return Me.TaxInformationRequired
            ElseIf propertyName.Equals(_RetentionDueDateProperty.Name) AndAlso Not Me.RetentionCommitted Then
                ' The due date is locked while retention is uncommitted. When committed, it falls
                ' through to the general retention check below.
                Return False
            ElseIf propertyName.Equals(_RetentionAmountProperty.Name) OrElse _
                   propertyName.Equals(_RetentionCommittedProperty.Name) OrElse _
                   propertyName.Equals(_RetentionDueDateProperty.Name) OrElse _
                   propertyName.Equals(_RetentionTaxCodeProperty.Name) Then
                ' Retention fields are locked once processed or when the job has no valid
                ' retention policy; otherwise the base class decides.
                If Me.IsProcessed OrElse Not Me.RetentionPolicyDetails.IsValid Then Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Job Property
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf JobValidated, _JobProperty, 0)
            ' CSLA runs lower priority numbers first. On Job, JobValidated and SetDeliveryAddress
            ' run at 0, JobUpdated at 1 and UpdateTaxInfo at 2, so the freshly loaded job details
            ' are in place before the customer, lines and tax fields are derived from them.
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf JobUpdated, _JobProperty, 1)
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf SetDeliveryAddress, _JobProperty, 0)
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf JobUpdated, _HeadOfficeProperty, 1)

            ' Customer Property
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf CustomerValidated, _CustomerProperty, 0)
            ' The Customer rules follow the same ordering: validity, then credit limit, then
            ' trading terms, with CustomerUpdated last.
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf ValidateOverCreditLimit, _CustomerProperty, 1)
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf ValidateCustomerTradingTerms, _CustomerProperty, 2)
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf CustomerUpdated, _CustomerProperty, 3)
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf UpdateTaxInfo, _JobProperty, 2)
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf UpdateTaxInfo, _HeadOfficeProperty, 2)

            ' Aging Date
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf TransactionDateUpdated, _TransactionDateProperty, 0)

            ' TransactionDate Property
            ValidationRules.AddRule(AddressOf ValidTransactionDate, _TransactionDateProperty, 1)
            ValidationRules.AddRule(AddressOf ValidTurnoverYear, _TransactionDateProperty, 2)

            ' Checks the transaction number against the CostedInvoiceNumber column of the costed
            ' invoice table, passing the id and automatic-numbering property names so the rule can
            ' handle the invoice's own row and auto numbers.
            ValidationRules.AddRule(Of JobCostedInvoice, NoAutoNumberDuplicatesAllowedArgs)(AddressOf NoDuplicateAutoTransactionNumberAllowed, _
            New NoAutoNumberDuplicatesAllowedArgs(
                _TransactionNumberProperty, _IdProperty.Name, _IsAutomaticProperty.Name, "[jc].[CostedInvoice]", "CostedInvoiceNumber", "CostedInvoiceId"))

            ' Lines Property
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf LinesValidated, _LinesProperty, 0)
            ' The Lines rules run in this order: LinesValidated, the zero-total warning, then
            ' CalculateRetention, which recomputes retention from the current charges.
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf ZeroValueTotalWarning, _LinesProperty, 1)
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf CalculateRetention, _LinesProperty, 2)

            ' Duplicate references are checked per customer in the costed invoice table. The
            ' display name passed last comes from the SalesInvoice type.
            ValidationRules.AddRule(Of JobCostedInvoice, NoDuplicateReferenceAllowedArgs)(AddressOf WarnOnDuplicateReference, _
                                                                                          New NoDuplicateReferenceAllowedArgs(_ReferenceProperty,
                                                                                                                              _CustomerProperty,
                                                                                                                              "[jc].[CostedInvoice]",
                                                                                                                              "CostedInvoiceId",
                                                                                                                              "CustomerId",
                                                                                                                              "Reference",
                                                                                                                              GetType(SalesInvoice).Name.ToFriendlyName))

            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf ReferenceRequired, _ReferenceProperty)

            ' Have property dependacies for the customer property and the reference and the line property and the tax number
            ValidationRules.AddDependentProperty(_CustomerProperty, _ReferenceProperty)

            ' AnalysisCodeValueUpdated pushes the header code to the lines; AnalysisCodeRequired
            ' enforces a code when one is forced at header level.
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf AnalysisCodeValueUpdated, _AnalysisCodeProperty, 0)
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)

            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf SalesRepresentativeValueUpdated, _SalesRepresentativeProperty, 0)
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf SalesRepresentativeRequired, _SalesRepresentativeProperty)

            ' ExchangeRate is changed, so update the lines
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf ExchangeRateChanged, _ExchangeRateProperty)

            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf TaxInvoiceInformationRequired, _TaxNumberProperty)
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf ValidTaxNumber, _TaxNumberProperty, 1)
            ' Changes to Lines, Street or CustomerName recheck the TaxNumber rules, which look at
            ' totals and address fields. For Street and CustomerName, the True argument makes the
            ' link work in both directions.
            ValidationRules.AddDependentProperty(_LinesProperty, _TaxNumberProperty)
            ValidationRules.AddDependentProperty(_StreetProperty, _TaxNumberProperty, True)
            ValidationRules.AddDependentProperty(_CustomerNameProperty, _TaxNumberProperty, True)

            ' retention calc
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf CalculateRetentionTax, _RetentionAmountProperty, 0)
            ' Both the retention amount and the retention tax code trigger a recalculation of
            ' retention tax.
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf CalculateRetentionTax, _RetentionTaxCodeProperty, 0)
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf RetentionCommitedUpdated, _RetentionCommittedProperty)
            ValidationRules.AddRule(Of JobCostedInvoice)(AddressOf RetentionDueDateRequired, _RetentionDueDateProperty)
            ' A change to the committed flag rechecks the due date rule, and a line change
            ' rechecks Customer, including the credit limit test on line totals.
            ValidationRules.AddDependentProperty(_RetentionCommittedProperty, _RetentionDueDateProperty)
            ValidationRules.AddDependentProperty(_LinesProperty, _CustomerProperty)
        End Sub

        ''' <summary>
        ''' Indicates if the tax number for this entity is valid based on country legislation
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function ValidTaxNumber(target As JobCostedInvoice, e As RuleArgs) As Boolean
            ' Processed invoices skip the country tax number check, so a stored number never
            ' blocks them.
            If target.IsProcessed Then Return True

            Return CountryRules.ValidTaxFileNumber(target, e)
        End Function

        ''' <summary>
        ''' Calculate the retention tax amounts based on current commitment level
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function CalculateRetentionTax(ByVal target As JobCostedInvoice, ByVal e As RuleArgs) As Boolean
            ' Skipped during processing (OnUpdate) and once processed, so posted retention tax is
            ' not recalculated.
            If target.RuleState = Validation.ValidationRuleState.OnUpdate Then Return True
            If target.IsProcessed Then Return True

            ' Recalculates when there is base retention, or when an earlier result had tax but
            ' retention is now zero, so a retention reduced to zero is recalculated too. With no
            ' retention and no earlier tax, the stored values are left as they are.
            If target.CustomerDetails IsNot Nothing _
            AndAlso (target.BaseRetentionAmount <> 0 _
            OrElse (target.vRetentionTaxResult.TotalTax <> 0 AndAlso target.BaseRetentionAmount = 0)) Then
                ' The foreign tax is calculated and stored first. The shared result field is then
                ' overwritten by the base calculation, and that base result is what
                ' RetentionTaxPosting later reads.
                target.vRetentionTaxResult = CalculateExclusiveTax(target.RetentionAmount, target.RetentionTaxCode, target.CustomerDetails.Group.Currency.Decimals)
                target.LoadProperty(_RetentionTaxProperty, target.vRetentionTaxResult.TotalTax)

                target.vRetentionTaxResult = CalculateExclusiveTax(target.BaseRetentionAmount, target.RetentionTaxCode, target.BaseCurrencyDetails.Decimals)
                target.LoadProperty(_BaseRetentionTaxProperty, target.vRetentionTaxResult.TotalTax)
            End If

            Return True
        End Function

        ''' <summary>
        ''' Calculate the amount of retention that should be withheld based on the job setup and the quantities / totals on this
        ''' current transaction.
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function CalculateRetention(ByVal target As JobCostedInvoice, ByVal e As RuleArgs) As Boolean
            ' if the record has been processed then exit
            If target.IsProcessed Then Return True

            ' if the record is in the process of being updated then exit
            If target.RuleState <> Validation.ValidationRuleState.OnInsert Then Return True

            ' The job sizes retention on the base charge; the result is converted back with
            ' ExchangeRate and rounded to the invoice currency's decimals. If the job returns
            ' 10.00 at rate 0.75, RetentionAmount becomes 7.50. Because LoadProperty bypasses the
            ' setter, CheckRules is called explicitly to run CalculateRetentionTax.
            target.LoadProperty(_RetentionAmountProperty, Decimal.Round(target.JobDetails.CalculateRetention(target.BaseCharge) * _
                                                                        target.ExchangeRate, _
                                                                        target.CurrencyDetails.Decimals, _
                                                                        MidpointRounding.AwayFromZero))
            target.CheckRules(_RetentionAmountProperty)

            Return True
        End Function

        Private Shared Function TaxInvoiceInformationRequired(ByVal target As JobCostedInvoice, _
                                                              ByVal e As RuleArgs) As Boolean

            ' Nothing is demanded for a zero invoice, or when base invoice total less base invoice
            ' tax is below the company minimum. With a minimum of 1000.00, an ex-tax amount of
            ' 999.99 passes.
            If target.InvoiceTotal = 0 OrElse
                (target.BaseInvoiceTotal - target.BaseInvoiceTax) < UserDefaultManager.GetManager.CM.TaxInvoiceDetailsReqdMinValue Then Return True

            ' Taxable customers get an error, which keeps the invoice invalid; every other tax
            ' status gets only a warning.
            e.Severity = If(target.CustomerDetails.TaxStatus = CustomerTaxStatus.Taxable, RuleSeverity.Error, RuleSeverity.Warning)

            ' The required fields depend on the database country; any other country always passes.
            If UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.AUS.Code Then
                ' Do not have a tax number or address - as per spec - this is not applicable for NZ databases
                If String.IsNullOrEmpty(target.Street) AndAlso String.IsNullOrEmpty(target.Suburb) AndAlso
                    String.IsNullOrEmpty(target.State) AndAlso String.IsNullOrEmpty(target.PostCode) AndAlso
                    String.IsNullOrEmpty(target.Country) AndAlso String.IsNullOrEmpty(target.TaxNumber) Then

                    ' For AUS the rule breaks only when all five address fields and the tax number
                    ' are blank; any single filled field satisfies it.
                    e.Description = String.Format("You {0} provide either an ABN or address for this customer.",
                                              If(target.CustomerDetails.TaxStatus = CustomerTaxStatus.Taxable, "must", "should"))
                    Return False
                End If
            ElseIf UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.NZL.Code Then
                'ABN not applicable for NZ databases
                If String.IsNullOrEmpty(target.CustomerName) OrElse
                    (String.IsNullOrEmpty(target.Street) AndAlso String.IsNullOrEmpty(target.Suburb) AndAlso
                    String.IsNullOrEmpty(target.State) AndAlso String.IsNullOrEmpty(target.PostCode) AndAlso
                    String.IsNullOrEmpty(target.Country)) Then

                    ' For NZL a blank name alone breaks the rule, as do all five address fields
                    ' being blank together.
                    e.Description = String.Format("You {0} provide a name and address for this customer.",
                                              If(target.CustomerDetails.TaxStatus = CustomerTaxStatus.Taxable, "must", "should"))
                    Return False
                End If
            End If

            Return True
        End Function

        Private Shared Function ZeroValueTotalWarning(ByVal target As JobCostedInvoice,
                                                                ByVal e As RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            ' The warning needs a total at or below zero and at least one line with a nonzero
            ' quantity, so lines that all have zero quantity raise nothing. A total of -10.00 is
            ' reported as negative.
            Dim total As Decimal = (From obj As JobCostedInvoiceLine In target.Lines Select lineTotal = obj.Total).Sum
            If total <= 0 AndAlso
            (From o As JobCostedInvoiceLine In target.Lines Where o.Quantity <> 0).Any Then

                e.Description = String.Format("The total value of this transaction is {0}.", If(total < 0, "negative", "zero"))
                e.Severity = RuleSeverity.Warning
                Return False
            End If

            If (From obj As JobCostedInvoiceLine In target.Lines Select lineTotal = obj.Total).Sum = 0 AndAlso
            (From o As JobCostedInvoiceLine In target.Lines Where o.Quantity <> 0).Any Then

                e.Description = "The total value of this transaction is zero."
                e.Severity = RuleSeverity.Warning
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        '''During a fetch for new, ensure that if the Currency Exchange Rate has changed that we catch this change
        ''' in the before save rules and force a reprocess
        ''' This will only force the exchange rate change on any unfixed rate currency as the 
        ''' lines will recalculate their base values for each changed currency rate as they catch the event
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks>
        ''' This only updates the lines for changes
        ''' </remarks>
        Private Shared Function ExchangeRateChanged(ByVal target As JobCostedInvoice, ByVal e As RuleArgs) As Boolean
            If target.IsProcessed Then Return True
            'Sometimes we get called after the save has already begun and is in the before saving phase and the lines have 
            ' already dealt with all the data. This does a whole object loop so this needs to be done before the command objects are created
            If target.Lines Is Nothing OrElse target.RuleState <> Validation.ValidationRuleState.OnInsert Then Return True

            ' Every line refreshes its exchange-rate-dependent values. A missing line list, or any
            ' state other than OnInsert, returns before this point.
            target.Lines _
                            .ToList _
                            .ForEach(Sub(obj)
                                         'Ensure that all the lines are on board with the exchange rate change value used by the header object
                                         obj.UpdatesForExchangeRateChanged()
                                     End Sub)

            Return True
        End Function

        ''' <summary>
        ''' If the customer is set as Reference Required, indicate that the object isnt valid unless a value is present in the Reference Property
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function ReferenceRequired(ByVal target As JobCostedInvoice, ByVal e As RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            ' Only a valid customer flagged ReferenceRequired makes a blank or whitespace-only
            ' reference fail.
            If target.CustomerDetails.IsValid AndAlso
            target.CustomerDetails.ReferenceRequired AndAlso
            String.IsNullOrWhiteSpace(target.Reference) Then
                e.Description = "Reference requires a value"
                Return False
            End If

            Return True
        End Function

        Private Shared Function AnalysisCodeRequired(ByVal target As JobCostedInvoice, ByVal e As RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            ' The description is set before the test so it is in place whenever the result breaks
            ' the rule; an AnalysisCode of 0 means none was chosen.
            If target.Defaults.JC.ForceAnalysisCode AndAlso target.Defaults.JC.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                e.Description = "An analysis code is required"
                Return target.AnalysisCode <> 0
            End If

            Return True
        End Function

        Private Shared Function AnalysisCodeValueUpdated(ByVal target As JobCostedInvoice, ByVal e As RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            If target.RuleState <> Validation.ValidationRuleState.OnInsert Then Return True

            With target
                Dim raiseListChangedEvents As Boolean = .Lines.RaiseListChangedEvents
                Try
                    ' List change events are switched off while values are copied, so each line
                    ' assignment does not reach OnChildChanged and rerun the header Lines rules.
                    ' Finally restores the previous setting, even if a line assignment throws.
                    .Lines.RaiseListChangedEvents = False
                    ' if the default is not by header then clear the property
                    If .Defaults.JC.AnalysisCodeLevel <> TransactionLevelMethod.ByHeader AndAlso
                    .AnalysisCode <> 0 Then
                        ' Assigning through the property reruns this rule, which then finds 0 and
                        ' does nothing further.
                        .AnalysisCode = 0
                    ElseIf .Defaults.JC.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                        For Each Line As JobCostedInvoiceLine In .Lines
                            Line.AnalysisCode = .AnalysisCode
                        Next
                    End If
                Finally
                    .Lines.RaiseListChangedEvents = raiseListChangedEvents
                End Try
            End With
            Return True
        End Function

        Private Shared Function SalesRepresentativeRequired(ByVal target As JobCostedInvoice, ByVal e As RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            ' As with the analysis code, a SalesRepresentative of 0 means none was chosen, and the
            ' description only shows when the rule breaks.
            If target.Defaults.JC.ForceSalesRep AndAlso target.Defaults.JC.SalesRepLevel = TransactionLevelMethod.ByHeader Then
                e.Description = "A sales representative is required"
                Return target.SalesRepresentative <> 0
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' A guard rule that prevents this rule being run is the properties already loaded 
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function SalesRepresentativeValueUpdated(ByVal target As JobCostedInvoice, ByVal e As RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            If target.RuleState <> Validation.ValidationRuleState.OnInsert OrElse
                 target.IsProcessed Then Return True

            With target
                Dim raiseListChangedEvents As Boolean = .Lines.RaiseListChangedEvents
                Try
                    ' Stop the list from raising changed events while the lines are updated
                    .Lines.RaiseListChangedEvents = False

                    If .Defaults.JC.SalesRepLevel <> TransactionLevelMethod.ByHeader AndAlso
                    .SalesRepresentative <> 0 Then

                        ' Clearing through the property reruns this rule, which then has nothing
                        ' left to do.
                        .SalesRepresentative = 0

                    ElseIf .Defaults.JC.SalesRepLevel = TransactionLevelMethod.ByHeader Then

                        ' At header level every line receives the header value, overwriting any
                        ' value set on the line.
                        For Each Line As JobCostedInvoiceLine In .Lines
                            Line.SalesRepresentative = .SalesRepresentative
                        Next

                    End If
                Finally
                    ' Restore the operation of the list from its previous state
                    .Lines.RaiseListChangedEvents = raiseListChangedEvents
                End Try
            End With

            Return True
        End Function

        Private Shared Function JobValidated(ByVal target As JobCostedInvoice, ByVal e As RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            ' Job details are reloaded from the job on every run rather than read from the cache,
            ' and they stay loaded for the other rules and properties until ClearJobDetails.
            target.LoadProperty(_JobDetailsProperty, JobDetailInfo.GetObject(target.Job))

            Dim valid As Boolean = True
            ' The first failing condition decides, checked in this order: invalid, inactive, not
            ' an advanced job, fixed invoicing method, invoices stopped.
            If Not target.JobDetails.IsValid Then
                e.Description = "The job is invalid"
                valid = False
            ElseIf Not target.JobDetails.Active Then
                e.Description = "The job is inactive"
                valid = False
            ElseIf Not target.JobDetails.AdvancedJob Then
                e.Description = "The job is not allowed on a costed invoice"
                valid = False
            ElseIf target.JobDetails.JobInvoicingMethod = Enumerations.JobInvoicingMethod.Fixed Then
                e.Description = "Fixed cost jobs are not allowed on a costed invoice"
                valid = False
            ElseIf target.JobDetails.StopInvoices Then
                ' A non-blank hold reason is appended on its own line after the stop message.
                If target.JobDetails.HoldReason.Trim <> String.Empty Then
                    e.Description = String.Format("Job is flagged to stop invoices! {0} Reason: {1}",
                                                   Environment.NewLine,
                                                   target.JobDetails.HoldReason)
                Else
                    e.Description = "Job is flagged to stop invoices!"
                End If
                valid = False
            End If
            ' A rejected job during entry replaces the line list with a new one built from this
            ' invoice.
            If Not valid AndAlso target.RuleState = Validation.ValidationRuleState.OnInsert Then
                ' As this is only done as the first priority in the `OnInsert` rulestate then we need to reset the `Lines` property to intiate this lists required information
                target.LoadProperty(_LinesProperty, JobCostedInvoiceLineList.NewList(target))
            End If
            Return valid
        End Function

        ''' <summary>
        ''' Triggers a resave of the lines 
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function JobUpdated(ByVal target As JobCostedInvoice, e As RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            'Only applicable while the transaction is being entered
            If target.RuleState <> Validation.ValidationRuleState.OnInsert Then Return True

            'The headoffice flag has changed
            If Not e.PropertyName.Equals(_HeadOfficeProperty.Name) Then
                ' Unless HeadOffice itself triggered this run, the flag is reset from the job's
                ' customer: True exactly when that customer has a nonzero head office id.
                If target.JobDetails.CustomerDetails.HeadOffice <> 0 Then
                    target.LoadProperty(_HeadOfficeProperty, True)
                Else
                    target.LoadProperty(_HeadOfficeProperty, False)
                End If
            End If

            ' The invoiced customer is the head office when the flag is on and a head office
            ' exists; otherwise it is the job's own customer.
            If target.HeadOffice AndAlso target.JobDetails.CustomerDetails.HeadOffice <> 0 Then
                target.LoadProperty(_CustomerProperty, target.JobDetails.CustomerDetails.HeadOffice)
            Else
                target.LoadProperty(_CustomerProperty, target.JobDetails.CustomerDetails.Id)
            End If

            ' The Customer rules run immediately, so CustomerUpdated picks up the analysis code
            ' and sales representative for the new job and customer.
            target.CheckRules(_CustomerProperty)

            ' Toggling HeadOffice keeps the existing lines; only a Job change rebuilds them, which
            ' discards any values already entered on lines.
            If Not e.PropertyName.Equals(_HeadOfficeProperty.Name) Then
                If Not target.CustomerDetails.IsValid Then
                    e.Description = "Customer is not valid"
                    Return False
                End If

                'Recreate the list reloading all the costs. Will also have the effect of wiping out invoice values
                target.LoadProperty(_LinesProperty, JobCostedInvoiceLineList.NewList(target))
                ' Each new line's rules run before the Lines rules, so the header totals and
                ' retention use checked line values.
                target.Lines.ToList.ForEach(Sub(o As JobCostedInvoiceLine) o.CheckRules())
                target.CheckRules(_LinesProperty)
            End If


            ' A valid currency takes its current BuyRate, and a base currency also becomes
            ' fixed-rate. An invalid currency falls back to rate 1 and floating. A valid foreign
            ' currency keeps whatever fixed flag it already had.
            If target.CurrencyDetails.IsValid Then
                target.LoadProperty(_ExchangeRateProperty, target.CurrencyDetails.BuyRate)

                If target.CurrencyDetails.IsBaseCurrency Then target.LoadProperty(_ExchangeRateIsFixedProperty, True)
            Else
                target.LoadProperty(_ExchangeRateProperty, 1D)
                target.LoadProperty(_ExchangeRateIsFixedProperty, False)
            End If

            target.CheckRules(_ExchangeRateProperty)
            target.CheckRules(_ExchangeRateIsFixedProperty)

            'get and set the retention tax for this customer
            Dim _RetentionTaxCode As Integer = 0
            ' The retention tax code follows the customer's tax status. A taxable customer uses
            ' its own tax code, else the job's, else the debtors default taxable code. Non-taxable
            ' and export customers use the matching debtors defaults, and any other status leaves
            ' 0.
            Select Case target.CustomerDetails.TaxStatus
                Case CustomerTaxStatus.Taxable
                    'This handles when the customer has changed as the job will change too
                    If target.CustomerDetails.TaxCode.Id <> 0 Then
                        _RetentionTaxCode = target.CustomerDetails.TaxCode.Id
                    Else
                        If target.JobDetails.TaxCodeDetails.Id = 0 Then
                            _RetentionTaxCode = target.Defaults.DR.TaxableTaxCode
                        Else
                            _RetentionTaxCode = target.JobDetails.TaxCodeDetails.Id
                        End If
                    End If
                Case CustomerTaxStatus.NonTaxable
                    _RetentionTaxCode = target.Defaults.DR.NonTaxableTaxCode
                Case CustomerTaxStatus.Export
                    _RetentionTaxCode = target.Defaults.DR.ExportTaxCode
            End Select
            target.LoadProperty(_RetentionTaxCodeProperty, _RetentionTaxCode)
            ' Rechecking the tax code reruns CalculateRetentionTax with the new code.
            target.CheckRules(_RetentionTaxCodeProperty)

            Return True
        End Function

        Private Shared Function SetDeliveryAddress(ByVal target As JobCostedInvoice, ByVal e As RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            If target.RuleState <> Validation.ValidationRuleState.OnInsert Then Return True

            ' Entry only. The job customer's default delivery address, when there is one, fills
            ' both the text and the id; with none, the earlier values stay. The instructions are
            ' replaced in either case.
            Dim defaultAddress As Calvefen.Vision.Platform.Debtors.DeliveryAddressDetailInfo = target.JobDetails.CustomerDetails.DeliveryAddress.DefaultAddress
            If defaultAddress IsNot Nothing Then
                target.LoadProperty(_DeliveryAddressProperty, defaultAddress.ToString)
                target.LoadProperty(_DeliveryAddressIdProperty, defaultAddress.Id)
            End If

            target.LoadProperty(_InstructionsProperty, target.JobDetails.CustomerDetails.DeliveryInstructions)

            Return True
        End Function

        Private Shared Function CustomerValidated(ByVal target As JobCostedInvoice, ByVal e As RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            ' Checks stop at the first failure, in this order: invalid, prospective, inactive,
            ' invoices stopped.
            If Not target.CustomerDetails.IsValid Then
                e.Description = "Customer is not valid"
                Return False
            End If

            If target.CustomerDetails.IsProspective Then
                e.Description = "Prospective customer is not allowed for this transaction"
                Return False
            End If

            If Not target.CustomerDetails.Active Then
                e.Description = "Customer is not active"
                Return False
            End If

            If target.CustomerDetails.StopInvoices Then
                If Not String.IsNullOrWhiteSpace(target.CustomerDetails.CreditHoldReason) Then
                    e.Description = String.Format("Customer is flagged to stop invoices! {0} Reason: {1}",
                                                  Environment.NewLine,
                                                  target.CustomerDetails.CreditHoldReason)
                Else
                    e.Description = "Customer is flagged to stop invoices!"
                End If
                Return False
            End If

            Return True
        End Function

        Private Shared Function ValidateCustomerTradingTerms(target As JobCostedInvoice, e As RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            ' When the debtor default asks for warnings, any non-current balance counts as
            ' exceeding terms. Users allowed to process over trading terms see a warning; others
            ' get the rule's default CSLA severity, which is an error.
            If target.Defaults.DR.WarnOnTradingTermsExceeded AndAlso target.CustomerDetails.NonCurrentBalance > 0 Then
                If SalesTransactionExtendedSecurity.CanProcessOverTradingTerms Then e.Severity = RuleSeverity.Warning

                e.Description = "Customer has exceeded trading terms!"
                Return False
            End If

            Return True
        End Function

        Private Shared Function CustomerUpdated(ByVal target As JobCostedInvoice, ByVal e As RuleArgs) As Boolean

            ' When an unprocessed floating-rate foreign invoice is fetched, a stored rate that
            ' differs from the current BuyRate is replaced and the rate rules rerun. Fetch state
            ' does not pass ExchangeRateChanged's entry-only guard, so the lines are not refreshed
            ' here.
            If target.RuleState = ValidationRuleState.OnFetch AndAlso
               Not target.IsProcessed AndAlso
               Not target.CurrencyDetails.IsBaseCurrency AndAlso
               Not target.ExchangeRateIsFixed AndAlso
               target.CurrencyDetails.BuyRate <> target.ExchangeRate Then

                target.LoadProperty(_ExchangeRateProperty, target.CurrencyDetails.BuyRate)
                target.CheckRules(_ExchangeRateProperty)
            End If

            If target.RuleState <> Validation.ValidationRuleState.OnInsert Then Return True

            With target
                'the jobs and customer can potentially have different analysis codes and sales reps
                If .Defaults.JC.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                    ' Job values win over customer values, and a job value of 0 falls back to the
                    ' customer's. Assigning through the properties runs their value-updated rules,
                    ' which copy the values onto the lines.
                    .AnalysisCode = If(.JobDetails.AnalysisCode <> 0,
                                       .JobDetails.AnalysisCode,
                                       .CustomerDetails.AnalysisCode)
                End If

                If .Defaults.JC.SalesRepLevel = TransactionLevelMethod.ByHeader Then
                    .SalesRepresentative = If(.JobDetails.SalesRepresentative <> 0,
                                              .JobDetails.SalesRepresentative,
                                              .CustomerDetails.SalesRepresentative)
                End If
            End With

            Return True
        End Function

        Private Shared Function UpdateTaxInfo(target As JobCostedInvoice, e As RuleArgs) As Boolean
            If target.IsProcessed Then Return True
            ' Without a valid customer there is nothing to copy, and the existing fields stay.
            If Not target.CustomerDetails.IsValid Then Return True

            ' Outside entry, fields the user may edit (TaxInformationRequired True) are left
            ' alone; in every other case they are refreshed from the customer.
            If target.RuleState <> Validation.ValidationRuleState.OnInsert AndAlso target.TaxInformationRequired Then Return True

            Dim address As Debtors.AddressDetailInfo = target.CustomerDetails.PhysicalAddress
            Dim updateRequired As Boolean = False

            ' The physical address is used unless its street is blank, in which case the postal
            ' address is used. Only the street decides which address applies.
            If String.IsNullOrEmpty(address.Street) Then
                address = target.CustomerDetails.PostalAddress
            End If

            ' Export customers get an empty tax number.
            UpdateTaxInfoProperty(target, _TaxNumberProperty, If(target.CustomerDetails.TaxStatus <> CustomerTaxStatus.Export, target.CustomerDetails.TaxNumber, String.Empty), updateRequired)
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


            ' Marks the invoice dirty only when at least one field actually changed, so refreshing
            ' identical values leaves it clean.
            If updateRequired Then target.MarkDirty(True)

            Return True
        End Function

        Private Shared Sub UpdateTaxInfoProperty(target As JobCostedInvoice, propertyInfo As Csla.Core.IPropertyInfo, value As String, ByRef updateRequired As Boolean)
            ' Loads the new value only when it differs from the current one, and records through
            ' the ByRef flag that a change happened.
            If Not target.ReadProperty(propertyInfo).Equals(value) Then
                target.LoadProperty(propertyInfo, value)
                updateRequired = True
            End If
        End Sub

        ''' <summary>
        ''' The rule method - warns if available credit is less than 0 (not exceeded).
        ''' </summary>
        Protected Shared Function ValidateOverCreditLimit(ByVal target As JobCostedInvoice, ByVal e As RuleArgs) As Boolean

            ' Skipped entirely unless the debtor default asks for credit limit warnings.
            If Not target.Defaults.DR.WarnOnCreditLimitExceeded Then Return True

            If target.IsProcessed Then Return True

            ' A limit of 0 or less means no check. Otherwise the outstanding balance plus the line
            ' totals is compared with the limit: a limit of 5000.00, a balance of 4500.00 and
            ' lines of 800.00 give 5300.00, which breaks the rule.
            If target.CustomerDetails.CreditLimit > 0 AndAlso
            (target.CustomerDetails.OutstandingBalance + (From obj As JobCostedInvoiceLine In target.Lines _
                                                          Select obj.Total).Sum()) > target.CustomerDetails.CreditLimit Then

                'Providing the user with enough role access then they can process when over the credit limit
                If SalesTransactionExtendedSecurity.CanProcessOverCreditLimit Then e.Severity = RuleSeverity.Warning

                ' Otherwise the object is invalid and the user is both notified and prevented from saving.
                e.Description = "Customer has exceeded credit limit!"
                Return False
            End If

            Return True
        End Function

        Private Shared Function LinesValidated(ByVal target As JobCostedInvoice, ByVal e As RuleArgs) As Boolean

            ' Deleting lines from a processed invoice is still reported, even though every later
            ' check is skipped once processed.
            If target.IsProcessed AndAlso target.Lines.ContainsDeleted Then
                e.Description = "Cannot delete lines after invoice has been processed"
                Return False
            End If

            If target.IsProcessed Then Return True

            'there needs to be at least one unignored and costinvoiced line or a showoninvoice line
            If Not (From obj As Platform.JobCosting.Transaction.JobCostedInvoiceLine In target.Lines
                   Where obj.Ignore = False AndAlso (obj.CostIsInvoiced OrElse obj.ShowOnInvoice)).Any Then
                ' Passes when at least one line is not ignored and is either cost-invoiced or
                ' shown on the invoice.
                e.Description = "Must have at least one line to process an invoice"
                Return False
            End If

            ' Lines are fine
            Return True
        End Function

        Private Shared Function TransactionDateUpdated(ByVal target As JobCostedInvoice, ByVal e As RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            If target.RuleState <> Validation.ValidationRuleState.OnInsert Then Return True

            ' During entry the aging date follows every transaction date change; in later states a
            ' change to the transaction date leaves it alone.
            target.LoadProperty(_AgingDateProperty, target.TransactionDate)
            Return True
        End Function

        Private Shared Function RetentionCommitedUpdated(ByVal target As JobCostedInvoice, ByVal e As RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            If target.RuleState <> Validation.ValidationRuleState.OnInsert Then Return True

            'set the date from the invoice date
            'needs to be able to work with a blank
            If target.RetentionCommitted Then
                ' Committing sets the due date to one month after the transaction date; AddMonths
                ' clamps to the last day of a shorter month, so day 31 becomes that month's final
                ' day. Uncommitting clears the date.
                target.LoadProperty(_RetentionDueDateProperty, target.TransactionDate.AddMonths(1))
            Else
                target.LoadProperty(_RetentionDueDateProperty, CType(Nothing, Date?))
            End If
            Return True
        End Function

        Private Shared Function RetentionDueDateRequired(ByVal target As JobCostedInvoice, ByVal e As RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            If target.RuleState <> Validation.ValidationRuleState.OnInsert Then Return True

            If target.RetentionCommitted Then
                e.Description = "A date is required for the retention to be committed"
                ' Breaks while retention is committed without a due date, and is only checked
                ' during entry.
                Return target.RetentionDueDate.HasValue
            End If

            Return True
        End Function

#End Region


        ''' <summary>
        ''' Private, so instances are created through the data portal factories. The retention tax
        ''' result starts out empty.
        ''' </summary>
        Private Sub New()
            MyBase.New()
            vRetentionTaxResult = New TaxResult()
        End Sub

#End Region ' Business Properties and Methods

#Region "Factory Methods"

        Public Shared Function GetObject(ByVal sourceObject As ITransaction, ByVal transactionNumber As String) As JobCostedInvoice
            ' Only the transaction number is a query parameter; the table and column names are
            ' fixed text formatted into the statement.
            Dim invoiceId As Integer? = ScalarCommand.Execute(Of Integer?)(
                        String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @TransactionNumber",
                                                    "CostedInvoiceId",
                                                    "[jc].[CostedInvoice]", "CostedInvoiceNumber"),
                        "@TransactionNumber", transactionNumber)

            ' An unknown number throws DoesNotExistException. Otherwise the invoice is loaded by
            ' id through the base factory, together with the source object.
            If invoiceId Is Nothing Then Throw New Platform.Core.Exception.DoesNotExistException(GetType(JobCostedInvoice))

            Return CalvefenTransactionBase(Of JobCostedInvoice, JobCostedInvoiceLineList, JobCostedInvoiceLine).GetObject(sourceObject, invoiceId.Value)
        End Function

#End Region

#Region "Data Access"

#Region "Create"

        Protected Overrides Sub DataPortal_Create()
            ' A new invoice gets an id from GetNextId, the system date as both transaction and
            ' aging date, a rate of 1, and an empty line list bound to this invoice, all before
            ' the base create runs.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_AgingDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_ExchangeRateProperty, 1D)

            LoadProperty(_LinesProperty, JobCostedInvoiceLineList.NewList(Me))

            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(System.Enum.GetName(GetType(TransactionType), Me.TransactionType), 0))

            MyBase.DataPortal_Create()
        End Sub

#End Region

#Region "Fetch"

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of JobCostedInvoice, Integer))
            ' Id criteria are routed to the read-object criteria overload, which does the loading.
            DataPortal_Fetch(New ReadObjectViewCriteria(criteria.Value))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ReadObjectViewCriteria)
            Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = Ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[getCostedInvoice]"
                    cmd.Parameters.AddWithValue("@CostedInvoiceId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' A missing header row throws. The header comes from the first result set
                        ' and the lines from the second.
                        If Not dr.Read() Then
                            Throw New Platform.Core.Exception.DoesNotExistException(GetType(JobCostedInvoice))
                        Else
                            LoadProperty(_IdProperty, dr.GetInteger("CostedInvoiceId"))
                            LoadProperty(_TransactionNumberProperty, dr.GetString("CostedInvoiceNumber"))
                            ' The automatic flag follows the numbering setting rather than
                            ' anything stored in the row.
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

                            LoadProperty(_CustomerNameProperty, dr.GetString("CustomerName"))
                            LoadProperty(_StreetProperty, dr.GetString("Street"))
                            LoadProperty(_SuburbProperty, dr.GetString("Suburb"))
                            LoadProperty(_StateProperty, dr.GetString("State"))
                            LoadProperty(_PostCodeProperty, dr.GetString("PostCode"))
                            LoadProperty(_CountryProperty, dr.GetString("Country"))
                            LoadProperty(_TaxNumberProperty, dr.GetString("TaxNumber"))

                            LoadProperty(_RetentionAmountProperty, dr.GetDecimal("ForeignRetentionAmount"))
                            LoadProperty(_RetentionTaxProperty, dr.GetDecimal("ForeignRetentionTax"))
                            LoadProperty(_RetentionDueDateProperty, dr.GetNullableDateTime("RetentionDueDate"))
                            LoadProperty(_RetentionCommittedProperty, dr.GetBoolean("RetentionCommitted"))
                            LoadProperty(_RetentionTaxCodeProperty, dr.GetInteger("RetentionTaxCodeId"))
                            ' Base retention tax is recalculated rather than read; it needs
                            ' RetentionAmount and ExchangeRate, which are loaded above.
                            LoadProperty(_BaseRetentionTaxProperty, CalculateExclusiveTax(BaseRetentionAmount, RetentionTaxCode, BaseCurrencyDetails.Decimals).TotalTax)
                            ' HeadOffice is inferred as True when the stored customer equals the
                            ' job customer's head office id. No job details are loaded yet, so
                            ' JobDetails comes from the cache by Job id.
                            LoadProperty(_HeadOfficeProperty, Me.Customer = Me.JobDetails.CustomerDetails.HeadOffice)



                            'Mark the invoice as processed when it has been posted
                            If dr.GetBoolean("IsPosted") Then
                                ' Posted rows are marked processed, which makes most rules return
                                ' early and CanWriteProperty lock the invoice.
                                Me.MarkProcessed()
                            End If

                            ' The address text itself is not stored. It is rebuilt by matching the
                            ' saved id in the job customer's address list, and stays empty when
                            ' nothing matches.
                            For Each objDelAdd As DeliveryAddressDetailInfo In DeliveryAddressList
                                If objDelAdd.Id = Me.DeliveryAddressId Then
                                    ' Set the address
                                    LoadProperty(_DeliveryAddressProperty, objDelAdd.ToString)
                                End If
                            Next

                            _CreatedBy = dr.GetString("CreatedBy")
                            _CreationDateTime = dr.GetDateTime("CreatedOn")
                            _LastModifiedBy = dr.GetString("LastModifiedBy")
                            _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")
                        End If
                        ' Moves to the second result set, which the line list reads.
                        dr.NextResult()

                        LoadProperty(_LinesProperty, JobCostedInvoiceLineList.GetList(dr, Me))
                        LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(System.Enum.GetName(GetType(TransactionType), Me.TransactionType), criteria.Value))

                        ' Rules run only for editable loads; read-object mode skips them,
                        ' including CustomerUpdated's rate refresh.
                        If Not criteria.ReadObjectMode Then
                            ' Check broken rules
                            CheckRules(ValidationRuleState.OnFetch)
                            ' The Lines rules are checked in a separate call after the header
                            ' rules.
                            CheckRules(ValidationRuleState.OnFetch, _LinesProperty)
                        End If
                    End Using
                End Using
            End Using
        End Sub

#End Region

#Region " Update and Child Update "

        ''' <summary>
        ''' Insert and update share OnInsertUpdate with IsPosted False, each inside a transaction
        ''' scope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            OnInsertUpdate(False)
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            OnInsertUpdate(False)
        End Sub

#End Region

#Region "Delete"

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of JobCostedInvoice, Integer))
            Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The delete is written to the application log first, then the invoice is deleted
                ' by id through the stored procedure.
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
                Using cmd As SqlClient.SqlCommand = Ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[deleteCostedInvoice]"
                    With cmd
                        .Parameters.AddWithValue("@CostedInvoiceId", criteria.Value)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

#End Region

#Region "Insert / Update"

        Private Overloads Sub OnInsertUpdate(ByVal IsPosted As Boolean)
            Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' A new automatically numbered invoice takes its next number just before the save,
                ' so numbers are only consumed by invoices that are actually saved.
                If Me.IsAutomatic AndAlso Me.IsNew Then LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))

                Using cmd As SqlClient.SqlCommand = Ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[mergeCostedInvoice]"

                    With cmd
                        ' The id and the last-modified time are input-output, so the procedure can
                        ' return the stored id and timestamp read back after execution.
                        Dim param As SqlClient.SqlParameter = .Parameters.AddWithValue("@CostedInvoiceId", Me.Id)
                        param.Direction = ParameterDirection.InputOutput

                        Dim dateParam As SqlClient.SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", System.DateTime.Now)
                        dateParam.Direction = ParameterDirection.InputOutput

                        .Parameters.AddWithValue("@CostedInvoiceNumber", Me.TransactionNumber)
                        .Parameters.AddWithValue("@JobId", Me.Job)
                        .Parameters.AddWithValue("@CustomerId", Me.Customer)
                        .Parameters.AddWithValue("@Reference", Me.Reference)
                        .Parameters.AddWithValue("@TransactionDate", Me.TransactionDate)
                        .Parameters.AddWithValue("@AgingDate", Me.AgingDate)
                        .Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                        .Parameters.AddWithValue("@IsPosted", IsPosted)

                        .Parameters.AddWithValue("@AnalysisCodeId", Me.AnalysisCode)
                        .Parameters.AddWithValue("@SalesRepresentativeId", Me.SalesRepresentative)

                        .Parameters.AddWithValue("@RetentionCommitted", Me.RetentionCommitted)
                        ' The due date parameter is left out when there is no value, rather than
                        ' being sent as null.
                        If Me.RetentionDueDate.HasValue Then .Parameters.AddWithValue("@RetentionDueDate", Me.RetentionDueDate)
                        ' Both base and foreign amounts are saved. The base retention tax is sent
                        ' here, but fetch recalculates it instead of reading it back.
                        .Parameters.AddWithValue("@RetentionAmount", Me.BaseRetentionAmount)
                        .Parameters.AddWithValue("@RetentionTaxCodeId", Me.RetentionTaxCode)
                        .Parameters.AddWithValue("@RetentionTax", Me.BaseRetentionTax)

                        .Parameters.AddWithValue("@Total", Me.BaseTotal)
                        .Parameters.AddWithValue("@InvoiceTotal", Me.BaseInvoiceTotal)
                        .Parameters.AddWithValue("@ForeignRetentionAmount", Me.RetentionAmount)
                        .Parameters.AddWithValue("@ForeignRetentionTax", Me.RetentionTax)
                        .Parameters.AddWithValue("@ForeignTotal", Me.Total)
                        .Parameters.AddWithValue("@ForeignInvoiceTotal", Me.InvoiceTotal)

                        .Parameters.AddWithValue("@CurrencyId", Me.CurrencyDetails.Id)
                        .Parameters.AddWithValue("@ExchangeRateIsFixed", Me.ExchangeRateIsFixed)
                        .Parameters.AddWithValue("@ExchangeRate", Me.ExchangeRate)

                        .Parameters.AddWithValue("@DeliveryInstructions", Me.Instructions)
                        .Parameters.AddWithValue("@DeliveryAddressId", Me.DeliveryAddressId)
                        .Parameters.AddWithValue("@Notes", Me.Notes)

                        .Parameters.AddWithValue("@CustomerName", Me.CustomerName)
                        .Parameters.AddWithValue("@Street", Me.Street)
                        .Parameters.AddWithValue("@Suburb", Me.Suburb)
                        .Parameters.AddWithValue("@State", Me.State)
                        .Parameters.AddWithValue("@PostCode", Me.PostCode)
                        .Parameters.AddWithValue("@Country", Me.Country)
                        .Parameters.AddWithValue("@TaxNumber", Me.TaxNumber)
                        .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        .Parameters.AddWithValue("@ApplicationKey", "Vision453609U")

                        ' The batch, sequence and committed retention amount are sent only when
                        ' posting.
                        If IsPosted Then
                            .Parameters.AddWithValue("@BatchNo", Me.BatchNo)
                            .Parameters.AddWithValue("@SequenceNo", Me.SequenceNo)
                            .Parameters.AddWithValue("@RetentionCommittedAmount", Me.BaseRetentionToBeCommitted)
                        End If

                        .ExecuteNonQuery()

                        _LastModifiedBy = Principal.CurrentPrincipal.UserName
                        ' The audit fields come from the returned timestamp. A new invoice also
                        ' takes the returned id and uses the same user and time as its creation
                        ' details.
                        _LastModifiedDateTime = Convert.ToDateTime(dateParam.Value)
                        If IsNew Then
                            LoadProperty(_IdProperty, Convert.ToInt32(param.Value))
                            _CreatedBy = _LastModifiedBy
                            _CreationDateTime = _LastModifiedDateTime
                        End If

                        ' The log action is Process when posting; otherwise it is Save for a new
                        ' invoice and Update for an existing one. The id logged is the one
                        ' returned by the procedure.
                        If IsPosted Then
                            ApplicationLog.WriteEntry(Convert.ToInt32(param.Value), Me.GetType, ApplicationLogAction.Process)
                        Else
                            ApplicationLog.WriteEntry(Convert.ToInt32(param.Value), Me.GetType, If(IsNew, ApplicationLogAction.Save, ApplicationLogAction.Update))
                        End If

                    End With

                    ' Children are saved after the header, once the returned id has been loaded,
                    ' and the posted flag is passed down to them.
                    FieldManager.UpdateChildren(Me, IsPosted)
                End Using
            End Using
        End Sub

#End Region

#End Region

    End Class

End Namespace
