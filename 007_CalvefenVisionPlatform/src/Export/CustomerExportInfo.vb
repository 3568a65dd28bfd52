' Holds one customer's exported details as a read-only CSLA child object, filled from a single row
' of an ExtendedSafeDataReader. Code in the same assembly passes the reader to GetObject, which
' hands it to DataPortal.FetchChild. The portal creates the instance through the parameterless
' constructor and then runs Child_Fetch. Child_Fetch copies each column into a registered property
' and, when extended properties may be accessed, fetches the customer's custom fields from the
' same reader. The shared PropertyInfo fields are created once per type and act as keys into each
' instance's managed values, so every getter returns what Child_Fetch loaded.
Imports Csla
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.Data

Namespace Export

    ''' <summary>
    ''' Serializable lets the data portal copy instances between tiers. The TypeDescriptionProvider
    ''' attribute makes System.ComponentModel consumers, such as data binding, ask
    ''' Core.CalvefenTypeDescriptionProvider for this type's property descriptors rather than using
    ''' only plain reflection.
    ''' </summary>
    <Serializable()>
    <System.ComponentModel.TypeDescriptionProvider(GetType(Core.CalvefenTypeDescriptionProvider(Of CustomerExportInfo)))>
    Public Class CustomerExportInfo
        Inherits Core.CalvefenReadOnlyBase(Of CustomerExportInfo)
        Implements IExtendedPropertyInfoList

#Region " Business Methods "

        ''' <summary>
        ''' Each Private Shared ReadOnly PropertyInfo is registered once for the type.
        ''' RegisterProperty takes the member name from the lambda, so the lambda must keep naming
        ''' the matching public property. The PropertyInfo is the key that LoadProperty writes under
        ''' and ReadProperty reads under in each instance's managed field store.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Overrides the Id declared by the base class, so code that works through the base type
        ''' sees the customer id loaded from the CustomerId column.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' ReadProperty returns the stored value without running CSLA read-authorization
                ' rules. Every getter here uses this pattern except BankAccountIBAN and
                ' BankAccountSWIFT, which go through GetProperty.
                Return Me.ReadProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Code and Name are plain text copies of their columns. Nothing here checks for uniqueness
        ''' or emptiness, so an empty code is exported as it arrived.
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return Me.ReadProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
        Public ReadOnly Property Name() As String
            Get
                Return Me.ReadProperty(_NameProperty)
            End Get
        End Property

        ''' <summary>
        ''' TradingName is held separately from Name and never falls back to it, so a row with no
        ''' trading name exports an empty or null value here rather than the legal name.
        ''' </summary>
        Private Shared ReadOnly _tradingName As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingName)
        Public ReadOnly Property TradingName() As String
            Get
                Return Me.ReadProperty(_tradingName)
            End Get
        End Property

        ''' <summary>
        ''' SortCode and SortCodeDescription come from two separate columns. The description is not
        ''' looked up from the code in this class, so both are exactly what the reader supplied for
        ''' this row, even if they disagree.
        ''' </summary>
        Private Shared ReadOnly _sortCode As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
        Public ReadOnly Property SortCode() As String
            Get
                Return Me.ReadProperty(_sortCode)
            End Get
        End Property

        Private Shared ReadOnly _sortCodeDescription As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeDescription)
        Public ReadOnly Property SortCodeDescription() As String
            Get
                Return Me.ReadProperty(_sortCodeDescription)
            End Get
        End Property

        ''' <summary>
        ''' IsActive and IsProspective are independent flags read with GetBoolean. This class does
        ''' not combine them, so a row may report both True or both False, and consumers decide what
        ''' each combination means.
        ''' </summary>
        Private Shared ReadOnly _isActive As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return Me.ReadProperty(_isActive)
            End Get
        End Property

        Private Shared ReadOnly _isProspective As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsProspective)
        Public ReadOnly Property IsProspective() As Boolean
            Get
                Return Me.ReadProperty(_isProspective)
            End Get
        End Property

        ''' <summary>
        ''' The five Stop flags are kept as separate values. None is derived from another or from
        ''' CreditHoldReason, so a customer can have a hold reason with every stop flag False, or
        ''' the reverse.
        ''' </summary>
        Private Shared ReadOnly _StopOrders As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopOrders)
        Public ReadOnly Property StopOrders() As Boolean
            Get
                Return Me.ReadProperty(_StopOrders)
            End Get
        End Property

        Private Shared ReadOnly _StopDeliveries As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopDeliveries)
        Public ReadOnly Property StopDeliveries() As Boolean
            Get
                Return Me.ReadProperty(_StopDeliveries)
            End Get
        End Property

        Private Shared ReadOnly _StopInvoices As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopInvoices)
        Public ReadOnly Property StopInvoices() As Boolean
            Get
                Return Me.ReadProperty(_StopInvoices)
            End Get
        End Property

        Private Shared ReadOnly _StopJobs As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopJobs)
        Public ReadOnly Property StopJobs() As Boolean
            Get
                Return Me.ReadProperty(_StopJobs)
            End Get
        End Property

        Private Shared ReadOnly _StopService As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopService)
        Public ReadOnly Property StopService() As Boolean
            Get
                Return Me.ReadProperty(_StopService)
            End Get
        End Property

        Private Shared ReadOnly _CreditHoldReasonProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreditHoldReason)
        Public ReadOnly Property CreditHoldReason() As String
            Get
                Return Me.ReadProperty(_CreditHoldReasonProperty)
            End Get
        End Property

        ''' <summary>
        ''' CustomerGroup and CustomerGroupDescription follow the same code-plus-description pattern
        ''' as SortCode. Both values are taken from the row as supplied.
        ''' </summary>
        Private Shared ReadOnly _CustomerGroup As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerGroup)
        Public ReadOnly Property CustomerGroup() As String
            Get
                Return Me.ReadProperty(_CustomerGroup)
            End Get
        End Property

        Private Shared ReadOnly _CustomerGroupDescription As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerGroupDescription)
        Public ReadOnly Property CustomerGroupDescription() As String
            Get
                Return Me.ReadProperty(_CustomerGroupDescription)
            End Get
        End Property

        ''' <summary>
        ''' CreditLimit, InterestRate and the other Decimal properties are stored exactly as
        ''' GetDecimal returns them, with no scaling. A rate held as 2.5 in its column is exported
        ''' as 2.5, not 0.025.
        ''' </summary>
        Private Shared ReadOnly _creditLimit As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CreditLimit)
        Public ReadOnly Property CreditLimit() As Decimal
            Get
                Return Me.ReadProperty(_creditLimit)
            End Get
        End Property

        Private Shared ReadOnly _interestRate As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.InterestRate)
        Public ReadOnly Property InterestRate() As Decimal
            Get
                Return Me.ReadProperty(_interestRate)
            End Get
        End Property

        Private Shared ReadOnly _taxNumber As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxNumber)
        Public ReadOnly Property TaxNumber() As String
            Get
                Return Me.ReadProperty(_taxNumber)
            End Get
        End Property

        Private Shared ReadOnly _remarks As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
        Public ReadOnly Property Remarks() As String
            Get
                Return Me.ReadProperty(_remarks)
            End Get
        End Property

        ''' <summary>
        ''' OutlookFolder and DocumentFolder are carried as text only. Nothing here checks that the
        ''' paths exist or resolves them.
        ''' </summary>
        Private Shared ReadOnly _outlookFolder As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OutlookFolder)
        Public ReadOnly Property OutlookFolder() As String
            Get
                Return Me.ReadProperty(_outlookFolder)
            End Get
        End Property

        Private Shared ReadOnly _documentFolder As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)
        Public ReadOnly Property DocumentFolder() As String
            Get
                Return Me.ReadProperty(_documentFolder)
            End Get
        End Property

        Private Shared ReadOnly _deliveryInstructions As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DeliveryInstructions)
        Public ReadOnly Property DeliveryInstructions() As String
            Get
                Return Me.ReadProperty(_deliveryInstructions)
            End Get
        End Property

        Private Shared ReadOnly _webSite As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.WebSite)
        Public ReadOnly Property WebSite() As String
            Get
                Return Me.ReadProperty(_webSite)
            End Get
        End Property

        Private Shared ReadOnly _territory As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Territory)
        Public ReadOnly Property Territory() As String
            Get
                Return Me.ReadProperty(_territory)
            End Get
        End Property

        Private Shared ReadOnly _industry As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Industry)
        Public ReadOnly Property Industry() As String
            Get
                Return Me.ReadProperty(_industry)
            End Get
        End Property

        ''' <summary>
        ''' Telephone1, Telephone2, Fax and Email are exported as stored, with no formatting or
        ''' validation applied.
        ''' </summary>
        Private Shared ReadOnly _telephone1 As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone1)
        Public ReadOnly Property Telephone1() As String
            Get
                Return Me.ReadProperty(_telephone1)
            End Get
        End Property

        Private Shared ReadOnly _telephone2 As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone2)
        Public ReadOnly Property Telephone2() As String
            Get
                Return Me.ReadProperty(_telephone2)
            End Get
        End Property

        Private Shared ReadOnly _fax As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Fax)
        Public ReadOnly Property Fax() As String
            Get
                Return Me.ReadProperty(_fax)
            End Get
        End Property

        Private Shared ReadOnly _email As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Email)
        Public ReadOnly Property Email() As String
            Get
                Return Me.ReadProperty(_email)
            End Get
        End Property

        ''' <summary>
        ''' PriceScaleCode and PriceScaleDescription are another code-plus-description pair, loaded
        ''' side by side from the same row.
        ''' </summary>
        Private Shared ReadOnly _priceScaleCode As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PriceScaleCode)
        Public ReadOnly Property PriceScaleCode() As String
            Get
                Return Me.ReadProperty(_priceScaleCode)
            End Get
        End Property

        Private Shared ReadOnly _priceScaleDescription As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PriceScaleDescription)
        Public ReadOnly Property PriceScaleDescription() As String
            Get
                Return Me.ReadProperty(_priceScaleDescription)
            End Get
        End Property

        Private Shared ReadOnly _tradingTerm As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingTerm)
        Public ReadOnly Property TradingTerm() As String
            Get
                Return Me.ReadProperty(_tradingTerm)
            End Get
        End Property

        ''' <summary>
        ''' PromptPaymentDiscount and PromptPaymentText are loaded from separate columns. The text
        ''' is not built from the discount, so changing one column leaves the other as it was.
        ''' </summary>
        Private Shared ReadOnly _promptPaymentDiscount As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PromptPaymentDiscount)
        Public ReadOnly Property PromptPaymentDiscount() As Decimal
            Get
                Return Me.ReadProperty(_promptPaymentDiscount)
            End Get
        End Property

        Private Shared ReadOnly _promptPaymentText As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PromptPaymentText)
        Public ReadOnly Property PromptPaymentText() As String
            Get
                Return Me.ReadProperty(_promptPaymentText)
            End Get
        End Property

        ''' <summary>
        ''' ReferenceNumberRequired is a Boolean taken straight from its column, with no rule
        ''' attached in this read-only object.
        ''' </summary>
        Private Shared ReadOnly _ReferenceNumberRequired As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ReferenceNumberRequired)
        Public ReadOnly Property ReferenceNumberRequired() As Boolean
            Get
                Return Me.ReadProperty(_ReferenceNumberRequired)
            End Get
        End Property

        ''' <summary>
        ''' TaxStatus and TaxCode are independent strings. Neither is checked against TaxNumber or
        ''' against the withholding settings.
        ''' </summary>
        Private Shared ReadOnly _taxStatus As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxStatus)
        Public ReadOnly Property TaxStatus() As String
            Get
                Return Me.ReadProperty(_taxStatus)
            End Get
        End Property

        Private Shared ReadOnly _taxCode As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCode)
        Public ReadOnly Property TaxCode() As String
            Get
                Return Me.ReadProperty(_taxCode)
            End Get
        End Property

        ''' <summary>
        ''' The Voluntary group and the Withholding group each hold a rate with a minimum and a
        ''' maximum threshold. This class only carries the values and compares none of them, so a
        ''' row whose minimum exceeds its maximum is exported unchanged. Their columns use shorter
        ''' names than the properties; Child_Fetch maps them.
        ''' </summary>
        Private Shared ReadOnly _VoluntaryAmountWithheldUsedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.VoluntaryAmountWithheldUsed)
        Public ReadOnly Property VoluntaryAmountWithheldUsed() As Boolean
            Get
                Return Me.ReadProperty(_VoluntaryAmountWithheldUsedProperty)
            End Get
        End Property

        Private Shared ReadOnly _VoluntaryAmountWithheldRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryAmountWithheldRate)
        Public ReadOnly Property VoluntaryAmountWithheldRate() As Decimal
            Get
                Return Me.ReadProperty(_VoluntaryAmountWithheldRateProperty)
            End Get
        End Property

        Private Shared ReadOnly _VoluntaryAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryAmountWithheldMinimumThreshold)
        Public ReadOnly Property VoluntaryAmountWithheldMinimumThreshold() As Decimal
            Get
                Return Me.ReadProperty(_VoluntaryAmountWithheldMinimumThresholdProperty)
            End Get
        End Property

        Private Shared ReadOnly _VoluntaryAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryAmountWithheldMaximumThreshold)
        Public ReadOnly Property VoluntaryAmountWithheldMaximumThreshold() As Decimal
            Get
                Return Me.ReadProperty(_VoluntaryAmountWithheldMaximumThresholdProperty)
            End Get
        End Property

        ''' <summary>
        ''' WithholdingAmountWithheldMethod is the only value in the withholding group whose column
        ''' carries the same name as the property.
        ''' </summary>
        Private Shared ReadOnly _WithholdingAmountWithheldMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.WithholdingAmountWithheldMethod)
        Public ReadOnly Property WithholdingAmountWithheldMethod() As String
            Get
                Return Me.ReadProperty(_WithholdingAmountWithheldMethodProperty)
            End Get
        End Property

        Private Shared ReadOnly _WithholdingAmountWithheldRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldRate)
        Public ReadOnly Property WithholdingAmountWithheldRate() As Decimal
            Get
                Return Me.ReadProperty(_WithholdingAmountWithheldRateProperty)
            End Get
        End Property

        Private Shared ReadOnly _WithholdingAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMinimumThreshold)
        Public ReadOnly Property WithholdingAmountWithheldMinimumThreshold() As Decimal
            Get
                Return Me.ReadProperty(_WithholdingAmountWithheldMinimumThresholdProperty)
            End Get
        End Property

        Private Shared ReadOnly _WithholdingAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMaximumThreshold)
        Public ReadOnly Property WithholdingAmountWithheldMaximumThreshold() As Decimal
            Get
                Return Me.ReadProperty(_WithholdingAmountWithheldMaximumThresholdProperty)
            End Get
        End Property

        ''' <summary>
        ''' AccountingMethod is kept as free text, exactly as read.
        ''' </summary>
        Private Shared ReadOnly _accountingMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountingMethod)
        Public ReadOnly Property AccountingMethod() As String
            Get
                Return Me.ReadProperty(_accountingMethod)
            End Get
        End Property

        ''' <summary>
        ''' SalesRepresentative and SalesRepresentativeName are loaded as a pair. The name is not
        ''' resolved from the code here.
        ''' </summary>
        Private Shared ReadOnly _salesRepresentative As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentative)
        Public ReadOnly Property SalesRepresentative() As String
            Get
                Return Me.ReadProperty(_salesRepresentative)
            End Get
        End Property

        Private Shared ReadOnly _salesRepresentativeName As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeName)
        Public ReadOnly Property SalesRepresentativeName() As String
            Get
                Return Me.ReadProperty(_salesRepresentativeName)
            End Get
        End Property

        ''' <summary>
        ''' SalesLocation and SalesLocationDescription follow the same pair pattern, and so do
        ''' AnalysisCode and AnalysisCodeDescription below.
        ''' </summary>
        Private Shared ReadOnly _salesLocationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesLocation)
        Public ReadOnly Property SalesLocation() As String
            Get
                Return Me.ReadProperty(_salesLocationProperty)
            End Get
        End Property

        Private Shared ReadOnly _salesLocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesLocationDescription)
        Public ReadOnly Property SalesLocationDescription() As String
            Get
                Return Me.ReadProperty(_salesLocationDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _analysisCode As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCode)
        Public ReadOnly Property AnalysisCode() As String
            Get
                Return Me.ReadProperty(_analysisCode)
            End Get
        End Property

        Private Shared ReadOnly _analysisCodeDescription As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeDescription)
        Public ReadOnly Property AnalysisCodeDescription() As String
            Get
                Return Me.ReadProperty(_analysisCodeDescription)
            End Get
        End Property

        ''' <summary>
        ''' Postal, physical and delivery addresses are three separate five-part sets: street,
        ''' suburb, state, post code and country. There is no fallback between them, so an empty
        ''' delivery street is not filled from the physical or postal address.
        ''' </summary>
        Private Shared ReadOnly _postalStreet As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostalStreet)
        Public ReadOnly Property PostalStreet() As String
            Get
                Return Me.ReadProperty(_postalStreet)
            End Get
        End Property

        Private Shared ReadOnly _postalSuburb As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostalSuburb)
        Public ReadOnly Property PostalSuburb() As String
            Get
                Return Me.ReadProperty(_postalSuburb)
            End Get
        End Property

        Private Shared ReadOnly _postalState As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostalState)
        Public ReadOnly Property PostalState() As String
            Get
                Return Me.ReadProperty(_postalState)
            End Get
        End Property

        Private Shared ReadOnly _postalPostCode As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostalPostCode)
        Public ReadOnly Property PostalPostCode() As String
            Get
                Return Me.ReadProperty(_postalPostCode)
            End Get
        End Property

        Private Shared ReadOnly _postalCountry As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostalCountry)
        Public ReadOnly Property PostalCountry() As String
            Get
                Return Me.ReadProperty(_postalCountry)
            End Get
        End Property

        ''' <summary>
        ''' The physical address set is loaded in its own block in Child_Fetch, independent of the
        ''' postal set above.
        ''' </summary>
        Private Shared ReadOnly _physicalStreet As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalStreet)
        Public ReadOnly Property PhysicalStreet() As String
            Get
                Return Me.ReadProperty(_physicalStreet)
            End Get
        End Property

        Private Shared ReadOnly _physicalSuburb As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalSuburb)
        Public ReadOnly Property PhysicalSuburb() As String
            Get
                Return Me.ReadProperty(_physicalSuburb)
            End Get
        End Property

        Private Shared ReadOnly _physicalState As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalState)
        Public ReadOnly Property PhysicalState() As String
            Get
                Return Me.ReadProperty(_physicalState)
            End Get
        End Property

        Private Shared ReadOnly _physicalPostCode As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalPostCode)
        Public ReadOnly Property PhysicalPostCode() As String
            Get
                Return Me.ReadProperty(_physicalPostCode)
            End Get
        End Property

        Private Shared ReadOnly _physicalCountry As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalCountry)
        Public ReadOnly Property PhysicalCountry() As String
            Get
                Return Me.ReadProperty(_physicalCountry)
            End Get
        End Property


        ''' <summary>
        ''' The delivery address set is separate from DeliveryInstructions, which is loaded earlier
        ''' as a single text value.
        ''' </summary>
        Private Shared ReadOnly _deliveryStreet As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DeliveryStreet)
        Public ReadOnly Property DeliveryStreet() As String
            Get
                Return Me.ReadProperty(_deliveryStreet)
            End Get
        End Property

        Private Shared ReadOnly _deliverySuburb As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DeliverySuburb)
        Public ReadOnly Property DeliverySuburb() As String
            Get
                Return Me.ReadProperty(_deliverySuburb)
            End Get
        End Property

        Private Shared ReadOnly _deliveryState As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DeliveryState)
        Public ReadOnly Property DeliveryState() As String
            Get
                Return Me.ReadProperty(_deliveryState)
            End Get
        End Property

        Private Shared ReadOnly _deliveryPostCode As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DeliveryPostCode)
        Public ReadOnly Property DeliveryPostCode() As String
            Get
                Return Me.ReadProperty(_deliveryPostCode)
            End Get
        End Property

        Private Shared ReadOnly _deliveryCountry As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DeliveryCountry)
        Public ReadOnly Property DeliveryCountry() As String
            Get
                Return Me.ReadProperty(_deliveryCountry)
            End Get
        End Property

        ''' <summary>
        ''' DeliveryAccountRequired and InvoiceAccountRequired are loaded near the end of
        ''' Child_Fetch, after the output-method block. Values are matched by PropertyInfo, so that
        ''' load position has no effect on the result.
        ''' </summary>
        Private Shared ReadOnly _deliveryAccountRequired As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DeliveryAccountRequired)
        Public ReadOnly Property DeliveryAccountRequired() As Boolean
            Get
                Return Me.ReadProperty(_deliveryAccountRequired)
            End Get
        End Property

        Private Shared ReadOnly _invoiceAccountRequired As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.InvoiceAccountRequired)
        Public ReadOnly Property InvoiceAccountRequired() As Boolean
            Get
                Return Me.ReadProperty(_invoiceAccountRequired)
            End Get
        End Property

        ''' <summary>
        ''' _extendedProperties is a plain instance field, not a registered property. It is set by
        ''' direct assignment in Child_Fetch, and it stays Nothing when the extended-property access
        ''' check is False. Callers of ExtendedProperties must therefore allow for Nothing.
        ''' </summary>
        Private _extendedProperties As CustomFields(Of Platform.Debtors.CustomerInfo)
        ''' <summary>
        ''' The attribute tags this property with the "Customer" key. Implementing
        ''' IExtendedPropertyInfoList.ExtendedProperties lets code that holds only that interface
        ''' reach the same custom-field set, typed as ICustomFields.
        ''' </summary>
        <Core.ExtendedProperties.ExtendedPropertyObject("Customer")>
        Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _extendedProperties
            End Get
        End Property

        ''' <summary>
        ''' HeadOfficeCode and HeadOfficeName are another code-plus-name pair, both copied from the
        ''' row as supplied.
        ''' </summary>
        Private Shared ReadOnly _HeadOfficeCode As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.HeadOfficeCode)
        Public ReadOnly Property HeadOfficeCode() As String
            Get
                Return Me.ReadProperty(_HeadOfficeCode)
            End Get
        End Property

        Private Shared ReadOnly _HeadOfficeName As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.HeadOfficeName)
        Public ReadOnly Property HeadOfficeName() As String
            Get
                Return Me.ReadProperty(_HeadOfficeName)
            End Get
        End Property

        ''' <summary>
        ''' Notes is declared after HeadOffice but loaded next to Remarks early in Child_Fetch.
        ''' Lookups go by PropertyInfo, not by position, so the load order need not follow the
        ''' declaration order.
        ''' </summary>
        Private Shared ReadOnly _notesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return Me.ReadProperty(_notesProperty)
            End Get
        End Property


        ''' <summary>
        ''' The thirteen OutputMethod properties each hold one document type's output method as
        ''' text, read from a column of the same name. Nothing here validates or interprets the
        ''' value.
        ''' </summary>
        Private Shared ReadOnly _salesQuoteOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesQuoteOutputMethod)
        Public ReadOnly Property SalesQuoteOutputMethod() As String
            Get
                Return Me.ReadProperty(_salesQuoteOutputMethod)
            End Get
        End Property

        Private Shared ReadOnly _salesOrderOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesOrderOutputMethod)
        Public ReadOnly Property SalesOrderOutputMethod() As String
            Get
                Return Me.ReadProperty(_salesOrderOutputMethod)
            End Get
        End Property

        Private Shared ReadOnly _salesDeliveryOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesDeliveryOutputMethod)
        Public ReadOnly Property SalesDeliveryOutputMethod() As String
            Get
                Return Me.ReadProperty(_salesDeliveryOutputMethod)
            End Get
        End Property

        Private Shared ReadOnly _salesInvoiceOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesInvoiceOutputMethod)
        Public ReadOnly Property SalesInvoiceOutputMethod() As String
            Get
                Return Me.ReadProperty(_salesInvoiceOutputMethod)
            End Get
        End Property

        Private Shared ReadOnly _salesReturnOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesReturnOutputMethod)
        Public ReadOnly Property SalesReturnOutputMethod() As String
            Get
                Return Me.ReadProperty(_salesReturnOutputMethod)
            End Get
        End Property

        Private Shared ReadOnly _salesCreditOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesCreditOutputMethod)
        Public ReadOnly Property SalesCreditOutputMethod() As String
            Get
                Return Me.ReadProperty(_salesCreditOutputMethod)
            End Get
        End Property

        Private Shared ReadOnly _paymentOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PaymentOutputMethod)
        Public ReadOnly Property PaymentOutputMethod() As String
            Get
                Return Me.ReadProperty(_paymentOutputMethod)
            End Get
        End Property

        Private Shared ReadOnly _receiptOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ReceiptOutputMethod)
        Public ReadOnly Property ReceiptOutputMethod() As String
            Get
                Return Me.ReadProperty(_receiptOutputMethod)
            End Get
        End Property

        ''' <summary>
        ''' The four Job output methods are loaded together with the sales ones.
        ''' ServiceQuoteOutputMethod is loaded separately later in Child_Fetch.
        ''' </summary>
        Private Shared ReadOnly _JobCostedInvoiceOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobCostedInvoiceOutputMethod)
        Public ReadOnly Property JobCostedInvoiceOutputMethod() As String
            Get
                Return Me.ReadProperty(_JobCostedInvoiceOutputMethod)
            End Get
        End Property

        Private Shared ReadOnly _JobCreditOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobCreditOutputMethod)
        Public ReadOnly Property JobCreditOutputMethod() As String
            Get
                Return Me.ReadProperty(_JobCreditOutputMethod)
            End Get
        End Property

        Private Shared ReadOnly _JobEstimateOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobEstimateOutputMethod)
        Public ReadOnly Property JobEstimateOutputMethod() As String
            Get
                Return Me.ReadProperty(_JobEstimateOutputMethod)
            End Get
        End Property

        Private Shared ReadOnly _JobPreInvoiceOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobPreInvoiceOutputMethod)
        Public ReadOnly Property JobPreInvoiceOutputMethod() As String
            Get
                Return Me.ReadProperty(_JobPreInvoiceOutputMethod)
            End Get
        End Property

        Private Shared ReadOnly _ServiceQuoteOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceQuoteOutputMethod)
        Public ReadOnly Property ServiceQuoteOutputMethod() As String
            Get
                Return Me.ReadProperty(_ServiceQuoteOutputMethod)
            End Get
        End Property

        ''' <summary>
        ''' The bank account group holds bank name, branch name, branch number, account name,
        ''' account number, payee reference, IBAN and SWIFT, all as text. Only IBAN and SWIFT are
        ''' read through GetProperty.
        ''' </summary>
        Private Shared ReadOnly _BankAccountBankNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountBankName)
        Public ReadOnly Property BankAccountBankName() As String
            Get
                Return Me.ReadProperty(_BankAccountBankNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _BankAccountBranchNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountBranchName)
        Public ReadOnly Property BankAccountBranchName() As String
            Get
                Return Me.ReadProperty(_BankAccountBranchNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _BankAccountBankBranchNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountBankBranchNumber)
        Public ReadOnly Property BankAccountBankBranchNumber() As String
            Get
                Return Me.ReadProperty(_BankAccountBankBranchNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _BankAccountAccountNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountAccountName)
        Public ReadOnly Property BankAccountAccountName() As String
            Get
                Return Me.ReadProperty(_BankAccountAccountNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' Unlike the other getters, this one uses GetProperty, which runs CSLA's read
        ''' authorization for the property before returning it. When a rule denies read access, the
        ''' caller does not receive the stored value. The ReadProperty getters return their values
        ''' regardless of such rules.
        ''' </summary>
        Private Shared ReadOnly _BankAccountIBANProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountIBAN)
        Public ReadOnly Property BankAccountIBAN() As String
            Get
                Return GetProperty(_BankAccountIBANProperty)
            End Get
        End Property

        ''' <summary>
        ''' Like BankAccountIBAN, this getter goes through GetProperty and is therefore subject to
        ''' read-authorization rules.
        ''' </summary>
        Private Shared ReadOnly _BankAccountSWIFTProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountSWIFT)
        Public ReadOnly Property BankAccountSWIFT() As String
            Get
                Return GetProperty(_BankAccountSWIFTProperty)
            End Get
        End Property

        Private Shared ReadOnly _BankAccountAccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountAccountNumber)
        Public ReadOnly Property BankAccountAccountNumber() As String
            Get
                Return Me.ReadProperty(_BankAccountAccountNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _BankAccountPayeeReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountPayeeReference)
        Public ReadOnly Property BankAccountPayeeReference() As String
            Get
                Return Me.ReadProperty(_BankAccountPayeeReferenceProperty)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The data portal uses this parameterless constructor to create the instance before
        ''' calling Child_Fetch. It sets nothing, so every value comes from the fetch.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Builds one object from one row. The reader must already be positioned on the customer's
        ''' row, because neither this method nor Child_Fetch advances it. As a Friend method it is
        ''' reachable only from code in the same assembly.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CustomerExportInfo
            ' FetchChild picks the Child_Fetch overload whose parameters match the argument array.
            ' A change to Child_Fetch's signature must therefore be matched by the array built
            ' here.
            Return DataPortal.FetchChild(Of CustomerExportInfo) _
                (New Object() {dr})
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Runs only through the data portal. It copies the current row into the managed fields
        ''' with LoadProperty, which stores values without running rules or raising change
        ''' notifications. Each registered property has one load call here. Several column names
        ''' differ from the property names they feed; those are noted where they occur.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr
                ' Id is loaded first because the custom-field fetch at the end passes Id. Its
                ' column is named CustomerId, not Id.
                LoadProperty(_IdProperty, .GetInteger("CustomerId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_NameProperty, .GetString("Name"))
                LoadProperty(_tradingName, .GetString("TradingName"))
                LoadProperty(_sortCode, .GetString("SortCode"))
                LoadProperty(_sortCodeDescription, .GetString("SortCodeDescription"))
                LoadProperty(_isActive, .GetBoolean("IsActive"))
                LoadProperty(_isProspective, .GetBoolean("IsProspective"))
                LoadProperty(_StopOrders, .GetBoolean("StopOrders"))
                LoadProperty(_StopDeliveries, .GetBoolean("StopDeliveries"))
                LoadProperty(_StopInvoices, .GetBoolean("StopInvoices"))
                LoadProperty(_StopJobs, .GetBoolean("StopJobs"))
                LoadProperty(_StopService, .GetBoolean("StopService"))
                LoadProperty(_CreditHoldReasonProperty, .GetString("CreditHoldReason"))
                LoadProperty(_CustomerGroup, .GetString("CustomerGroup"))
                LoadProperty(_CustomerGroupDescription, .GetString("CustomerGroupDescription"))
                LoadProperty(_creditLimit, .GetDecimal("CreditLimit"))
                LoadProperty(_interestRate, .GetDecimal("InterestRate"))
                LoadProperty(_taxNumber, .GetString("TaxNumber"))
                LoadProperty(_remarks, .GetString("Remarks"))
                ' Notes is loaded here, beside Remarks, although its property is declared much
                ' later in the class.
                LoadProperty(_notesProperty, .GetString("Notes"))
                LoadProperty(_outlookFolder, .GetString("OutlookFolder"))
                LoadProperty(_documentFolder, .GetString("DocumentFolder"))
                LoadProperty(_deliveryInstructions, .GetString("DeliveryInstructions"))
                ' The column is spelled Website while the property is WebSite. Keep the column
                ' name as the reader exposes it when changing the query.
                LoadProperty(_webSite, .GetString("Website"))
                LoadProperty(_territory, .GetString("Territory"))
                LoadProperty(_industry, .GetString("Industry"))
                LoadProperty(_telephone1, .GetString("Telephone1"))
                LoadProperty(_telephone2, .GetString("Telephone2"))
                LoadProperty(_fax, .GetString("Fax"))
                LoadProperty(_email, .GetString("Email"))
                LoadProperty(_priceScaleCode, .GetString("PriceScaleCode"))
                LoadProperty(_priceScaleDescription, .GetString("PriceScaleDescription"))
                LoadProperty(_tradingTerm, .GetString("TradingTerm"))
                LoadProperty(_promptPaymentDiscount, .GetDecimal("PromptPaymentDiscount"))
                LoadProperty(_promptPaymentText, .GetString("PromptPaymentText"))
                LoadProperty(_ReferenceNumberRequired, .GetBoolean("ReferenceNumberRequired"))
                LoadProperty(_taxStatus, .GetString("TaxStatus"))
                LoadProperty(_taxCode, .GetString("TaxCode"))

                ' Only the method column shares the property's name. The rate and threshold
                ' columns drop the AmountWithheld part; for example, WithholdingRate feeds
                ' WithholdingAmountWithheldRate.
                LoadProperty(_WithholdingAmountWithheldMethodProperty, .GetString("WithholdingAmountWithheldMethod"))
                LoadProperty(_WithholdingAmountWithheldRateProperty, .GetDecimal("WithholdingRate"))
                LoadProperty(_WithholdingAmountWithheldMinimumThresholdProperty, .GetDecimal("WithholdingMinimumThreshold"))
                LoadProperty(_WithholdingAmountWithheldMaximumThresholdProperty, .GetDecimal("WithholdingMaximumThreshold"))
                ' The Voluntary columns use short names too. VoluntaryUsed feeds
                ' VoluntaryAmountWithheldUsed, and VoluntaryRate, VoluntaryMinimumThreshold and
                ' VoluntaryMaximumThreshold feed the matching AmountWithheld properties.
                LoadProperty(_VoluntaryAmountWithheldUsedProperty, .GetBoolean("VoluntaryUsed"))
                LoadProperty(_VoluntaryAmountWithheldRateProperty, .GetDecimal("VoluntaryRate"))
                LoadProperty(_VoluntaryAmountWithheldMinimumThresholdProperty, .GetDecimal("VoluntaryMinimumThreshold"))
                LoadProperty(_VoluntaryAmountWithheldMaximumThresholdProperty, .GetDecimal("VoluntaryMaximumThreshold"))
                LoadProperty(_accountingMethod, .GetString("AccountingMethod"))
                LoadProperty(_analysisCode, .GetString("AnalysisCode"))
                LoadProperty(_analysisCodeDescription, .GetString("AnalysisCodeDescription"))
                LoadProperty(_salesRepresentative, .GetString("SalesRepresentative"))
                LoadProperty(_salesRepresentativeName, .GetString("SalesRepresentativeName"))
                LoadProperty(_salesLocationProperty, .GetString("SalesLocation"))
                LoadProperty(_salesLocationDescriptionProperty, .GetString("SalesLocationDescription"))

                ' The three address blocks are read column for column with matching names, five
                ' columns per block.
                LoadProperty(_postalStreet, .GetString("PostalStreet"))
                LoadProperty(_postalSuburb, .GetString("PostalSuburb"))
                LoadProperty(_postalState, .GetString("PostalState"))
                LoadProperty(_postalPostCode, .GetString("PostalPostCode"))
                LoadProperty(_postalCountry, .GetString("PostalCountry"))

                LoadProperty(_physicalStreet, .GetString("PhysicalStreet"))
                LoadProperty(_physicalSuburb, .GetString("PhysicalSuburb"))
                LoadProperty(_physicalState, .GetString("PhysicalState"))
                LoadProperty(_physicalPostCode, .GetString("PhysicalPostCode"))
                LoadProperty(_physicalCountry, .GetString("PhysicalCountry"))

                LoadProperty(_deliveryStreet, .GetString("DeliveryStreet"))
                LoadProperty(_deliverySuburb, .GetString("DeliverySuburb"))
                LoadProperty(_deliveryState, .GetString("DeliveryState"))
                LoadProperty(_deliveryPostCode, .GetString("DeliveryPostCode"))
                LoadProperty(_deliveryCountry, .GetString("DeliveryCountry"))

                ' The first six bank columns keep the BankAccount prefix that the property names
                ' carry.
                LoadProperty(_BankAccountBankNameProperty, .GetString("BankAccountBankName"))
                LoadProperty(_BankAccountBranchNameProperty, .GetString("BankAccountBranchName"))
                LoadProperty(_BankAccountBankBranchNumberProperty, .GetString("BankAccountBankBranchNumber"))
                LoadProperty(_BankAccountAccountNameProperty, .GetString("BankAccountAccountName"))
                LoadProperty(_BankAccountAccountNumberProperty, .GetString("BankAccountAccountNumber"))
                LoadProperty(_BankAccountPayeeReferenceProperty, .GetString("BankAccountPayeeReference"))
                ' IBAN and SWIFT come from columns without the BankAccount prefix. LoadProperty
                ' stores them without any authorization check; the check happens only later, when
                ' their getters call GetProperty.
                LoadProperty(_BankAccountIBANProperty, .GetString("IBAN"))
                LoadProperty(_BankAccountSWIFTProperty, .GetString("SWIFT"))

                LoadProperty(_salesQuoteOutputMethod, .GetString("SalesQuoteOutputMethod"))
                LoadProperty(_salesOrderOutputMethod, .GetString("SalesOrderOutputMethod"))
                LoadProperty(_salesDeliveryOutputMethod, .GetString("SalesDeliveryOutputMethod"))
                LoadProperty(_salesInvoiceOutputMethod, .GetString("SalesInvoiceOutputMethod"))
                LoadProperty(_salesReturnOutputMethod, .GetString("SalesReturnOutputMethod"))
                LoadProperty(_salesCreditOutputMethod, .GetString("SalesCreditOutputMethod"))
                LoadProperty(_paymentOutputMethod, .GetString("PaymentOutputMethod"))
                LoadProperty(_receiptOutputMethod, .GetString("ReceiptOutputMethod"))
                LoadProperty(_JobCostedInvoiceOutputMethod, .GetString("JobCostedInvoiceOutputMethod"))
                LoadProperty(_JobCreditOutputMethod, .GetString("JobCreditOutputMethod"))
                LoadProperty(_JobEstimateOutputMethod, .GetString("JobEstimateOutputMethod"))
                LoadProperty(_JobPreInvoiceOutputMethod, .GetString("JobPreInvoiceOutputMethod"))

                ' These two flags are read with GetBoolean after the output methods. Their
                ' position in the fetch has no effect on their values.
                LoadProperty(_deliveryAccountRequired, .GetBoolean("DeliveryAccountRequired"))
                LoadProperty(_invoiceAccountRequired, .GetBoolean("InvoiceAccountRequired"))

                ' ServiceQuoteOutputMethod is loaded apart from the other twelve output methods
                ' but is stored the same way.
                LoadProperty(_ServiceQuoteOutputMethod, .GetString("ServiceQuoteOutputMethod"))

                ' The head office pair is the last set of plain columns read before the
                ' custom-field fetch.
                LoadProperty(_HeadOfficeCode, .GetString("HeadOfficeCode"))
                LoadProperty(_HeadOfficeName, .GetString("HeadOfficeName"))

                ' Custom fields are fetched only when ExtendedPropertyInfoList.CanAccess is True.
                ' Otherwise _extendedProperties stays Nothing and the ExtendedProperties getter
                ' returns Nothing.
                If (Debtors.Enquiry.ExtendedPropertyInfoList.CanAccess) Then
                    ' The child fetch receives the Id already loaded above and the same reader,
                    ' still on this row. Id must therefore be loaded before this line, or the
                    ' custom fields would be requested for the default Id of 0.
                    _extendedProperties = DataPortal.FetchChild(Of CustomFields(Of Platform.Debtors.CustomerInfo))(Id, edr)
                End If

            End With
        End Sub

#End Region

    End Class

End Namespace
