' Holds one supplier's record for export as a read-only CSLA object whose values all come from one
' row of an ExtendedSafeDataReader. Code in the same assembly puts the reader on a row and calls
' GetObject. GetObject goes through the CSLA child data portal to Child_Fetch, which copies each
' column into a registered managed property. When the user may access creditor extended
' properties, Child_Fetch also fetches the supplier's custom fields from the same reader. The
' public getters read back from the managed store, so values stay fixed once the fetch ends, and
' every value Child_Fetch loads needs its shared PropertyInfo registration here.
Option Explicit On
Option Strict On
Option Infer On

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Creditors

Namespace Export

    ''' <summary>
    ''' Read-only export view of one supplier, built from a single data reader row. It has no
    ''' setters: every value is placed by Child_Fetch through LoadProperty, and callers only read
    ''' it. The type description provider attribute routes component-model property discovery
    ''' through CalvefenTypeDescriptionProvider for this type. Consumers that list properties by
    ''' reflection or data binding see what that provider exposes.
    ''' </summary>
    <TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of SupplierExportInfo)))>
    Public Class SupplierExportInfo
        Inherits CalvefenReadOnlyBase(Of SupplierExportInfo)
        Implements Common.Enquiry.IExtendedPropertyInfoList

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Registered once per type as a shared field. The lambda lets CSLA take the name Id from
        ''' the expression, and this PropertyInfo is the key that both Child_Fetch and the getter
        ''' use to reach the same slot in the managed field store.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' Overrides the base class Id, so code that holds the base type still gets the supplier
        ''' key. It is filled from the SupplierId column, not a column named Id, and Child_Fetch
        ''' later passes it to the custom-fields fetch.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' ReadProperty returns the stored value without running CSLA read authorization
                ' rules, so every ReadProperty getter in this class returns what Child_Fetch
                ' loaded, whatever the caller's permissions.
                Return ReadProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' String members like this one are loaded by GetString from a column with the same name as
        ''' the property. Renaming the property alone does not change which column is read; the
        ''' literal in Child_Fetch must change too.
        ''' </summary>
        Private Shared ReadOnly _codeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

        Public ReadOnly Property Code() As String
            Get
                Return ReadProperty(_codeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Name and TradingName are two separate columns; neither is derived from the other here,
        ''' so an export row can carry a trading name that differs from the name or is empty.
        ''' </summary>
        Private Shared ReadOnly _nameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)

        Public ReadOnly Property Name() As String
            Get
                Return ReadProperty(_nameProperty)
            End Get
        End Property

        Private Shared ReadOnly _tradingNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingName)

        Public ReadOnly Property TradingName() As String
            Get
                Return ReadProperty(_tradingNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the IsActive column rather than one named Active, which is one of the places
        ''' where a property and its column differ in name.
        ''' </summary>
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

        Public ReadOnly Property Active() As Boolean
            Get
                Return ReadProperty(_ActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Group is stored as loaded and paired with GroupDescription from a separate column.
        ''' Nothing here checks that the description belongs to the code, so the two are only as
        ''' consistent as the query that produced the row.
        ''' </summary>
        Private Shared ReadOnly _groupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Group)

        Public ReadOnly Property Group As String
            Get
                ' Return the value
                Return ReadProperty(_groupProperty)

            End Get

        End Property

        ''' <summary>
        ''' Read independently of Group. Changing the query so that one of the pair is left out
        ''' would leave the other in place and need a matching edit in Child_Fetch.
        ''' </summary>
        Private Shared ReadOnly _groupDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupDescription)

        Public ReadOnly Property GroupDescription() As String
            Get
                Return ReadProperty(_groupDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Like Group, the sort code and its description arrive as two independent columns and are
        ''' kept side by side without any lookup.
        ''' </summary>
        Private Shared ReadOnly _sortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)

        Public ReadOnly Property SortCode As String
            Get
                ' Return the value
                Return ReadProperty(_sortCodeProperty)

            End Get

        End Property

        ''' <summary>
        ''' Holds the text that goes with SortCode. It is loaded in the same block of Child_Fetch as
        ''' SortCode but by its own GetString call.
        ''' </summary>
        Private Shared ReadOnly _sortCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeDescription)

        Public ReadOnly Property SortCodeDescription As String
            Get
                ' Return the value
                Return ReadProperty(_sortCodeDescriptionProperty)

            End Get

        End Property

        ''' <summary>
        ''' This PropertyInfo lacks the Property suffix its neighbours use. It is still the key
        ''' Child_Fetch uses for the ReferenceNumberRequired column, so a rename must update the
        ''' registration, the getter and the LoadProperty call together.
        ''' </summary>
        Private Shared ReadOnly _ReferenceNumberRequired As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ReferenceNumberRequired)

        Public ReadOnly Property ReferenceNumberRequired As Boolean

            Get

                ' Return the value
                Return ReadProperty(_ReferenceNumberRequired)

            End Get

        End Property

        ''' <summary>
        ''' Kept as a string, so any formatting or leading zeros in the TaxNumber column come
        ''' through unchanged.
        ''' </summary>
        Private Shared ReadOnly _taxNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxNumber)

        Public ReadOnly Property TaxNumber() As String
            Get
                Return ReadProperty(_taxNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' The field name is all lower case after the underscore, unlike the property; the
        ''' registration lambda, not the field name, gives CSLA the property name AccountingMethod.
        ''' </summary>
        Private Shared ReadOnly _accountingmethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountingMethod)

        Public ReadOnly Property AccountingMethod As String

            Get

                ' Return the value
                Return ReadProperty(_accountingmethodProperty)

            End Get

        End Property

        ''' <summary>
        ''' TradingTermType and TradingTerm are both strings read from their own columns. No numeric
        ''' meaning is parsed from either here.
        ''' </summary>
        Private Shared ReadOnly _tradingTermTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingTermType)

        Public ReadOnly Property TradingTermType() As String
            Get
                Return ReadProperty(_tradingTermTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _tradingTermProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingTerm)

        Public ReadOnly Property TradingTerm() As String
            Get
                Return ReadProperty(_tradingTermProperty)
            End Get
        End Property

        ''' <summary>
        ''' Decimal members such as CreditLimit are read with GetDecimal, so the column must hold a
        ''' value the reader can return as Decimal; the value is stored without rounding.
        ''' </summary>
        Private Shared ReadOnly _creditLimitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CreditLimit)

        Public ReadOnly Property CreditLimit() As Decimal
            Get
                Return ReadProperty(_creditLimitProperty)
            End Get
        End Property

        ''' <summary>
        ''' Stored as the Decimal read from PromptPaymentDiscount; PromptPaymentText below is a
        ''' separate string column and is not built from this number.
        ''' </summary>
        Private Shared ReadOnly _promptPaymentDiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PromptPaymentDiscount)

        Public ReadOnly Property PromptPaymentDiscount() As Decimal
            Get
                Return ReadProperty(_promptPaymentDiscountProperty)
            End Get
        End Property

        Private Shared ReadOnly _promptPaymentTextProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PromptPaymentText)

        Public ReadOnly Property PromptPaymentText() As String
            Get
                Return ReadProperty(_promptPaymentTextProperty)
            End Get
        End Property

        ''' <summary>
        ''' The voluntary withholding group is loaded from shorter column names: VoluntaryUsed,
        ''' VoluntaryRate, VoluntaryMinimumThreshold and VoluntaryMaximumThreshold, not the full
        ''' property names.
        ''' </summary>
        Private Shared ReadOnly _VoluntaryAmountWithheldUsedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.VoluntaryAmountWithheldUsed)

        Public ReadOnly Property VoluntaryAmountWithheldUsed() As Boolean
            Get
                Return ReadProperty(_VoluntaryAmountWithheldUsedProperty)
            End Get
        End Property

        ''' <summary>
        ''' Rate and thresholds are loaded even when VoluntaryAmountWithheldUsed is False; nothing
        ''' here zeroes them, so readers should check the flag before using them.
        ''' </summary>
        Private Shared ReadOnly _VoluntaryAmountWithheldRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryAmountWithheldRate)

        Public ReadOnly Property VoluntaryAmountWithheldRate() As Decimal
            Get
                Return ReadProperty(_VoluntaryAmountWithheldRateProperty)
            End Get
        End Property

        ''' <summary>
        ''' The minimum and maximum thresholds are stored as loaded; no rule in this class requires
        ''' the minimum to be at or below the maximum.
        ''' </summary>
        Private Shared ReadOnly _VoluntaryAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryAmountWithheldMinimumThreshold)

        Public ReadOnly Property VoluntaryAmountWithheldMinimumThreshold() As Decimal
            Get
                Return ReadProperty(_VoluntaryAmountWithheldMinimumThresholdProperty)
            End Get
        End Property

        Private Shared ReadOnly _VoluntaryAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryAmountWithheldMaximumThreshold)

        Public ReadOnly Property VoluntaryAmountWithheldMaximumThreshold() As Decimal
            Get
                Return ReadProperty(_VoluntaryAmountWithheldMaximumThresholdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The withholding group mixes naming: the method comes from
        ''' WithholdingAmountWithheldMethod, while rate and thresholds come from WithholdingRate,
        ''' WithholdingMinimumThreshold and WithholdingMaximumThreshold.
        ''' </summary>
        Private Shared ReadOnly _WithholdingAmountWithheldMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.WithholdingAmountWithheldMethod)

        Public ReadOnly Property WithholdingAmountWithheldMethod() As String
            Get
                Return ReadProperty(_WithholdingAmountWithheldMethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read with GetDecimal from the WithholdingRate column. A change to that column's name
        ''' must be made in Child_Fetch, since the property name does not match it.
        ''' </summary>
        Private Shared ReadOnly _WithholdingAmountWithheldRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldRate)

        Public ReadOnly Property WithholdingAmountWithheldRate() As Decimal
            Get
                Return ReadProperty(_WithholdingAmountWithheldRateProperty)
            End Get
        End Property

        Private Shared ReadOnly _WithholdingAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMinimumThreshold)

        Public ReadOnly Property WithholdingAmountWithheldMinimumThreshold() As Decimal
            Get
                Return ReadProperty(_WithholdingAmountWithheldMinimumThresholdProperty)
            End Get
        End Property

        Private Shared ReadOnly _WithholdingAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMaximumThreshold)

        Public ReadOnly Property WithholdingAmountWithheldMaximumThreshold() As Decimal
            Get
                Return ReadProperty(_WithholdingAmountWithheldMaximumThresholdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The contact fields that follow are plain strings, each from its own column, with no
        ''' formatting or validation applied in this class.
        ''' </summary>
        Private Shared ReadOnly _telephone1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone1)

        Public ReadOnly Property Telephone1() As String
            Get
                Return ReadProperty(_telephone1Property)
            End Get
        End Property

        Private Shared ReadOnly _telephone2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone2)

        Public ReadOnly Property Telephone2() As String
            Get
                Return ReadProperty(_telephone2Property)
            End Get
        End Property

        Private Shared ReadOnly _faxProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Fax)

        Public ReadOnly Property Fax() As String
            Get
                Return ReadProperty(_faxProperty)
            End Get
        End Property

        Private Shared ReadOnly _websiteProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Website)

        Public ReadOnly Property Website() As String
            Get
                Return ReadProperty(_websiteProperty)
            End Get
        End Property

        Private Shared ReadOnly _emailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Email)

        Public ReadOnly Property Email() As String
            Get
                Return ReadProperty(_emailProperty)
            End Get
        End Property

        ''' <summary>
        ''' OutlookFolder and DocumentFolder are kept as text only; nothing here opens or checks the
        ''' paths they may hold.
        ''' </summary>
        Private Shared ReadOnly _outlookFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OutlookFolder)

        Public ReadOnly Property OutlookFolder() As String
            Get
                Return ReadProperty(_outlookFolderProperty)
            End Get
        End Property

        Private Shared ReadOnly _documentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)

        Public ReadOnly Property DocumentFolder() As String
            Get
                Return ReadProperty(_documentFolderProperty)
            End Get
        End Property

        ''' <summary>
        ''' Remarks and Notes are two distinct columns; Notes is declared last in this region but
        ''' loaded between Remarks and the addresses, and the order of loads does not matter.
        ''' </summary>
        Private Shared ReadOnly _remarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)

        Public ReadOnly Property Remarks() As String
            Get
                Return ReadProperty(_remarksProperty)
            End Get
        End Property

        ''' <summary>
        ''' Physical and postal addresses are two parallel sets of five strings, each filled from
        ''' its own column, so one address never falls back to the other here.
        ''' </summary>
        Private Shared ReadOnly _physicalStreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalStreet)

        Public ReadOnly Property PhysicalStreet() As String
            Get
                Return ReadProperty(_physicalStreetProperty)
            End Get
        End Property

        Private Shared ReadOnly _physicalSuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalSuburb)

        Public ReadOnly Property PhysicalSuburb() As String
            Get
                Return ReadProperty(_physicalSuburbProperty)
            End Get
        End Property

        Private _physicalState As String

        Private Shared ReadOnly _physicalStateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalState)

        Public ReadOnly Property PhysicalState() As String
            Get
                Return ReadProperty(_physicalStateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Post codes are strings, so leading zeros and letters survive the load unchanged.
        ''' </summary>
        Private Shared ReadOnly _physicalPostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalPostCode)

        Public ReadOnly Property PhysicalPostCode() As String
            Get
                Return ReadProperty(_physicalPostCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _physicalCountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PhysicalCountry)

        Public ReadOnly Property PhysicalCountry() As String
            Get
                Return ReadProperty(_physicalCountryProperty)
            End Get
        End Property

        ''' <summary>
        ''' The postal set mirrors the physical set field for field; adding a line to one address
        ''' needs its own registration, getter and LoadProperty call.
        ''' </summary>
        Private Shared ReadOnly _postalStreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostalStreet)

        Public ReadOnly Property PostalStreet() As String
            Get
                Return ReadProperty(_postalStreetProperty)
            End Get
        End Property

        Private Shared ReadOnly _postalSuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostalSuburb)

        Public ReadOnly Property PostalSuburb() As String
            Get
                Return ReadProperty(_postalSuburbProperty)
            End Get
        End Property

        Private Shared ReadOnly _postalStateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostalState)

        Public ReadOnly Property PostalState() As String
            Get
                Return ReadProperty(_postalStateProperty)
            End Get
        End Property

        Private Shared ReadOnly _postalPostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostalPostCode)

        Public ReadOnly Property PostalPostCode() As String
            Get
                Return ReadProperty(_postalPostCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _postalCountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostalCountry)

        Public ReadOnly Property PostalCountry() As String
            Get
                Return ReadProperty(_postalCountryProperty)
            End Get
        End Property

        ''' <summary>
        ''' _deliveryInstructions holds the PropertyInfo key, not the instructions text; the text
        ''' lives in the managed store and is loaded late in Child_Fetch from DeliveryInstructions.
        ''' </summary>
        Private Shared ReadOnly _deliveryInstructions As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DeliveryInstructions)

        Public ReadOnly Property DeliveryInstructions() As String
            Get
                Return ReadProperty(_deliveryInstructions)
            End Get
        End Property

        ''' <summary>
        ''' The bank account fields are loaded from columns prefixed BankAccount, except IBAN and
        ''' SWIFT, which read columns named just IBAN and SWIFT.
        ''' </summary>
        Private Shared ReadOnly _BankAccountBankNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountBankName)

        Public ReadOnly Property BankAccountBankName() As String
            Get
                Return ReadProperty(_BankAccountBankNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _BankAccountBranchNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountBranchName)

        Public ReadOnly Property BankAccountBranchName() As String
            Get
                Return ReadProperty(_BankAccountBranchNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' The branch number is a string, so separators or leading zeros in the column are kept.
        ''' </summary>
        Private Shared ReadOnly _BankAccountBankBranchNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountBankBranchNumber)

        Public ReadOnly Property BankAccountBankBranchNumber() As String
            Get
                Return ReadProperty(_BankAccountBankBranchNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _BankAccountAccountNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountAccountName)

        Public ReadOnly Property BankAccountAccountName() As String
            Get
                Return ReadProperty(_BankAccountAccountNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _BankAccountAccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountAccountNumber)

        Public ReadOnly Property BankAccountAccountNumber() As String
            Get
                Return ReadProperty(_BankAccountAccountNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _BankAccountPayeeReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountPayeeReference)

        Public ReadOnly Property BankAccountPayeeReference() As String
            Get
                Return ReadProperty(_BankAccountPayeeReferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded like the other bank fields but read back through a different getter path below.
        ''' </summary>
        Private Shared ReadOnly _BankAccountIBANProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountIBAN)

        Public ReadOnly Property BankAccountIBAN() As String
            Get
                ' Unlike the other getters, GetProperty runs the CSLA read authorization check for
                ' this property, so whether a caller sees the loaded IBAN depends on the
                ' authorization rules for this type.
                Return GetProperty(_BankAccountIBANProperty)
            End Get
        End Property

        Private Shared ReadOnly _BankAccountSWIFTProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountSWIFT)

        Public ReadOnly Property BankAccountSWIFT() As String
            Get
                ' Uses the same authorization-checked GetProperty path as BankAccountIBAN, while
                ' all other bank fields use ReadProperty.
                Return GetProperty(_BankAccountSWIFTProperty)
            End Get
        End Property

        ''' <summary>
        ''' PurchaseLocation and its description, like AnalysisCode below, are code-and-text pairs
        ''' taken from separate columns with no lookup between them.
        ''' </summary>
        Private Shared ReadOnly _purchaseLocationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PurchaseLocation)

        Public ReadOnly Property PurchaseLocation As String
            Get
                Return ReadProperty(_purchaseLocationProperty)

            End Get

        End Property

        Private Shared ReadOnly _purchaseLocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PurchaseLocationDescription)

        Public ReadOnly Property PurchaseLocationDescription As String
            Get
                Return ReadProperty(_purchaseLocationDescriptionProperty)

            End Get

        End Property

        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCode)

        Public ReadOnly Property AnalysisCode As String
            Get
                Return ReadProperty(_AnalysisCodeProperty)

            End Get

        End Property

        Private Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeDescription)

        Public ReadOnly Property AnalysisCodeDescription As String
            Get
                Return ReadProperty(_AnalysisCodeDescriptionProperty)

            End Get

        End Property

        ''' <summary>
        ''' TaxStatus and TaxCode are independent strings; neither is derived from TaxNumber.
        ''' </summary>
        Private Shared ReadOnly _TaxStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxStatus)

        Public ReadOnly Property TaxStatus As String
            Get
                Return ReadProperty(_TaxStatusProperty)

            End Get

        End Property

        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCode)

        Public ReadOnly Property TaxCode() As String
            Get
                Return ReadProperty(_TaxCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read with GetBoolean from BlockInvoicePayments; the value is only reported here and does
        ''' not change any other member.
        ''' </summary>
        Private Shared ReadOnly _BlockInvoicePaymentsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BlockInvoicePayments)

        Public ReadOnly Property BlockInvoicePayments() As Boolean
            Get
                Return ReadProperty(_BlockInvoicePaymentsProperty)
            End Get
        End Property

        ''' <summary>
        ''' The three head-office values come from their own columns on the same row, so the export
        ''' shows the head office without a second lookup.
        ''' </summary>
        Private Shared ReadOnly _headOfficeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.HeadOfficeCode)

        Public ReadOnly Property HeadOfficeCode() As String
            Get
                Return ReadProperty(_headOfficeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _headOfficeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.HeadOfficeName)

        Public ReadOnly Property HeadOfficeName() As String
            Get
                Return ReadProperty(_headOfficeNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _headOfficeTradingNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.HeadOfficeTradingName)

        Public ReadOnly Property HeadOfficeTradingName() As String
            Get
                Return ReadProperty(_headOfficeTradingNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' MinimumOrder and MinimumFreeFreightOrder are independent Decimals; no rule here ties one
        ''' to the other.
        ''' </summary>
        Private Shared ReadOnly _MinimumOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MinimumOrder)

        Public ReadOnly Property MinimumOrder() As Decimal
            Get
                Return ReadProperty(_MinimumOrderProperty)
            End Get
        End Property

        Private Shared ReadOnly _MinimumFreeFreightOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MinimumFreeFreightOrder)

        Public ReadOnly Property MinimumFreeFreightOrder() As Decimal
            Get
                Return ReadProperty(_MinimumFreeFreightOrderProperty)
            End Get
        End Property

        ''' <summary>
        ''' Eight output-method strings follow, one per document or payment kind, each from a column
        ''' with the same name as its property. Their PropertyInfo fields drop the Property suffix.
        ''' </summary>
        Private Shared ReadOnly _purchaseRequisitionOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PurchaseRequisitionOutputMethod)

        Public ReadOnly Property PurchaseRequisitionOutputMethod() As String
            Get
                Return ReadProperty(_purchaseRequisitionOutputMethod)
            End Get
        End Property

        Private Shared ReadOnly _purchaseOrderOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PurchaseOrderOutputMethod)

        Public ReadOnly Property PurchaseOrderOutputMethod() As String
            Get
                Return ReadProperty(_purchaseOrderOutputMethod)
            End Get
        End Property

        Private Shared ReadOnly _purchaseDeliveryOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PurchaseDeliveryOutputMethod)

        Public ReadOnly Property PurchaseDeliveryOutputMethod() As String
            Get
                Return ReadProperty(_purchaseDeliveryOutputMethod)
            End Get
        End Property

        Private Shared ReadOnly _purchaseInvoiceOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PurchaseInvoiceOutputMethod)

        Public ReadOnly Property PurchaseInvoiceOutputMethod() As String
            Get
                Return ReadProperty(_purchaseInvoiceOutputMethod)
            End Get
        End Property

        Private Shared ReadOnly _purchaseReturnOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PurchaseReturnOutputMethod)

        Public ReadOnly Property PurchaseReturnOutputMethod() As String
            Get
                Return ReadProperty(_purchaseReturnOutputMethod)
            End Get
        End Property

        Private Shared ReadOnly _purchaseCreditOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PurchaseCreditOutputMethod)

        Public ReadOnly Property PurchaseCreditOutputMethod() As String
            Get
                Return ReadProperty(_purchaseCreditOutputMethod)
            End Get
        End Property

        Private Shared ReadOnly _paymentOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PaymentOutputMethod)

        Public ReadOnly Property PaymentOutputMethod() As String
            Get
                Return ReadProperty(_paymentOutputMethod)
            End Get
        End Property

        Private Shared ReadOnly _receiptOutputMethod As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ReceiptOutputMethod)

        Public ReadOnly Property ReceiptOutputMethod() As String
            Get
                Return ReadProperty(_receiptOutputMethod)
            End Get
        End Property

        ''' <summary>
        ''' Loaded in Child_Fetch next to Remarks even though it is declared last; LoadProperty keys
        ''' on the PropertyInfo, so declaration order and load order need not match.
        ''' </summary>
        Private Shared ReadOnly _notesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)

        Public ReadOnly Property Notes() As String
            Get
                Return ReadProperty(_notesProperty)
            End Get
        End Property

#End Region

#Region " Criteria "

#End Region

#Region " Constructors "

        ''' <summary>
        ''' The data portal creates the object through this parameterless constructor before calling
        ''' Child_Fetch, so it must stay available and must not depend on loaded values.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Friend, so only code in this assembly can create an instance. The reader goes straight
        ''' to the child data portal, which builds the object and calls Child_Fetch with the same
        ''' reader, so the reader must already sit on the row to load and is not advanced here.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SupplierExportInfo

            Return DataPortal.FetchChild(Of SupplierExportInfo)(dr)

        End Function

        ''' <summary>
        ''' Found by the CSLA child data portal by name and parameter type, so its signature must
        ''' keep matching what GetObject passes. It loads one column per managed property, and the
        ''' loads are independent except that Id must be set before the custom-fields fetch at the
        ''' end.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' The With block makes every Get call read from the same current row of edr.
            With edr
                ' Loaded first because the extended-property fetch below reads Id as its key; a
                ' row whose SupplierId is 42 sets Id to 42, and the custom fields are then fetched
                ' for 42.
                LoadProperty(_IdProperty, .GetInteger("SupplierId"))
                LoadProperty(_codeProperty, .GetString("Code"))
                LoadProperty(_nameProperty, .GetString("Name"))
                LoadProperty(_tradingNameProperty, .GetString("TradingName"))
                ' The column is IsActive while the property is Active; this is one of the mappings
                ' that does not follow the property name.
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                LoadProperty(_groupProperty, .GetString("Group"))
                LoadProperty(_groupDescriptionProperty, .GetString("GroupDescription"))
                LoadProperty(_sortCodeProperty, .GetString("SortCode"))
                LoadProperty(_sortCodeDescriptionProperty, .GetString("SortCodeDescription"))
                LoadProperty(_taxNumberProperty, .GetString("TaxNumber"))
                LoadProperty(_accountingmethodProperty, .GetString("AccountingMethod"))
                LoadProperty(_tradingTermTypeProperty, .GetString("TradingTermType"))
                LoadProperty(_tradingTermProperty, .GetString("TradingTerm"))
                LoadProperty(_creditLimitProperty, .GetDecimal("CreditLimit"))
                LoadProperty(_promptPaymentDiscountProperty, .GetDecimal("PromptPaymentDiscount"))
                LoadProperty(_promptPaymentTextProperty, .GetString("PromptPaymentText"))
                ' Uses the suffix-less PropertyInfo declared for ReferenceNumberRequired, with the
                ' column name spelled the same as the property.
                LoadProperty(_ReferenceNumberRequired, .GetBoolean("ReferenceNumberRequired"))
                LoadProperty(_WithholdingAmountWithheldMethodProperty, .GetString("WithholdingAmountWithheldMethod"))
                ' The rate and thresholds come from the shorter Withholding column names, while
                ' the method on the line above uses the full name.
                LoadProperty(_WithholdingAmountWithheldRateProperty, .GetDecimal("WithholdingRate"))
                LoadProperty(_WithholdingAmountWithheldMinimumThresholdProperty, .GetDecimal("WithholdingMinimumThreshold"))
                LoadProperty(_WithholdingAmountWithheldMaximumThresholdProperty, .GetDecimal("WithholdingMaximumThreshold"))
                ' Voluntary columns use the short Voluntary prefix; the property names carry the
                ' longer VoluntaryAmountWithheld prefix.
                LoadProperty(_VoluntaryAmountWithheldUsedProperty, .GetBoolean("VoluntaryUsed"))
                LoadProperty(_VoluntaryAmountWithheldRateProperty, .GetDecimal("VoluntaryRate"))
                LoadProperty(_VoluntaryAmountWithheldMinimumThresholdProperty, .GetDecimal("VoluntaryMinimumThreshold"))
                LoadProperty(_VoluntaryAmountWithheldMaximumThresholdProperty, .GetDecimal("VoluntaryMaximumThreshold"))
                LoadProperty(_telephone1Property, .GetString("Telephone1"))
                LoadProperty(_telephone2Property, .GetString("Telephone2"))
                LoadProperty(_faxProperty, .GetString("Fax"))
                LoadProperty(_websiteProperty, .GetString("Website"))
                LoadProperty(_emailProperty, .GetString("Email"))
                LoadProperty(_outlookFolderProperty, .GetString("OutlookFolder"))
                LoadProperty(_documentFolderProperty, .GetString("DocumentFolder"))
                LoadProperty(_remarksProperty, .GetString("Remarks"))
                LoadProperty(_notesProperty, .GetString("Notes"))
                LoadProperty(_physicalStreetProperty, .GetString("PhysicalStreet"))
                LoadProperty(_physicalSuburbProperty, .GetString("PhysicalSuburb"))
                LoadProperty(_physicalStateProperty, .GetString("PhysicalState"))
                LoadProperty(_physicalPostCodeProperty, .GetString("PhysicalPostCode"))
                LoadProperty(_physicalCountryProperty, .GetString("PhysicalCountry"))
                LoadProperty(_postalStreetProperty, .GetString("PostalStreet"))
                LoadProperty(_postalSuburbProperty, .GetString("PostalSuburb"))
                LoadProperty(_postalStateProperty, .GetString("PostalState"))
                LoadProperty(_postalPostCodeProperty, .GetString("PostalPostCode"))
                LoadProperty(_postalCountryProperty, .GetString("PostalCountry"))
                LoadProperty(_BankAccountBankNameProperty, .GetString("BankAccountBankName"))
                LoadProperty(_BankAccountBranchNameProperty, .GetString("BankAccountBranchName"))
                LoadProperty(_BankAccountBankBranchNumberProperty, .GetString("BankAccountBankBranchNumber"))
                LoadProperty(_BankAccountAccountNameProperty, .GetString("BankAccountAccountName"))
                LoadProperty(_BankAccountAccountNumberProperty, .GetString("BankAccountAccountNumber"))
                LoadProperty(_BankAccountPayeeReferenceProperty, .GetString("BankAccountPayeeReference"))
                ' LoadProperty stores the value without an authorization check, so IBAN and SWIFT
                ' are always held; only the getters decide whether a caller can see them.
                LoadProperty(_BankAccountIBANProperty, .GetString("IBAN"))
                LoadProperty(_BankAccountSWIFTProperty, .GetString("SWIFT"))
                LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_purchaseLocationProperty, .GetString("PurchaseLocation"))
                LoadProperty(_purchaseLocationDescriptionProperty, .GetString("PurchaseLocationDescription"))
                LoadProperty(_TaxStatusProperty, .GetString("TaxStatus"))
                LoadProperty(_TaxCodeProperty, .GetString("TaxCode"))
                LoadProperty(_purchaseRequisitionOutputMethod, .GetString("PurchaseRequisitionOutputMethod"))
                LoadProperty(_purchaseOrderOutputMethod, .GetString("PurchaseOrderOutputMethod"))
                LoadProperty(_purchaseDeliveryOutputMethod, .GetString("PurchaseDeliveryOutputMethod"))
                LoadProperty(_purchaseInvoiceOutputMethod, .GetString("PurchaseInvoiceOutputMethod"))
                LoadProperty(_purchaseReturnOutputMethod, .GetString("PurchaseReturnOutputMethod"))
                LoadProperty(_purchaseCreditOutputMethod, .GetString("PurchaseCreditOutputMethod"))
                LoadProperty(_paymentOutputMethod, .GetString("PaymentOutputMethod"))
                LoadProperty(_receiptOutputMethod, .GetString("ReceiptOutputMethod"))
                LoadProperty(_deliveryInstructions, .GetString("DeliveryInstructions"))
                ' The only Boolean loaded after the strings; like the others it takes the value
                ' straight from the same-named column.
                LoadProperty(_BlockInvoicePaymentsProperty, .GetBoolean("BlockInvoicePayments"))
                LoadProperty(_headOfficeCodeProperty, .GetString("HeadOfficeCode"))
                LoadProperty(_headOfficeNameProperty, .GetString("HeadOfficeName"))
                LoadProperty(_headOfficeTradingNameProperty, .GetString("HeadOfficeTradingName"))
                ' These two Decimals are the last managed values loaded before the optional
                ' custom-fields step.
                LoadProperty(_MinimumOrderProperty, .GetDecimal("MinimumOrder"))
                LoadProperty(_MinimumFreeFreightOrderProperty, .GetDecimal("MinimumFreeFreightOrder"))

                ' Collect the extended properties
                If Creditors.Enquiry.ExtendedPropertyInfoList.CanAccess() Then
                    ' Runs only when the creditors extended-property list reports access;
                    ' otherwise _extendedProperties stays Nothing and ExtendedProperties returns
                    ' Nothing, so consumers must handle a missing set. The fetch gets both the
                    ' supplier Id and the same reader still on this row, and builds a CustomFields
                    ' typed by SupplierInfo rather than by this class.
                    _extendedProperties = DataPortal.FetchChild(Of CustomFields(Of SupplierInfo))(Id, edr)
                End If

            End With

        End Sub

#End Region

#End Region

        ''' <summary>
        ''' The attribute tags this member with the key "Supplier", and the getter exposes the
        ''' stored set through the ICustomFields interface that IExtendedPropertyInfoList requires.
        ''' </summary>
        <ExtendedPropertyObject("Supplier")>
        Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                ' Returns Nothing when Child_Fetch skipped the fetch because access was denied,
                ' and the getter applies no CSLA property authorization check of its own.
                Return _extendedProperties
            End Get
        End Property
        ''' <summary>
        ''' A plain field rather than a registered managed property, so Child_Fetch sets it directly
        ''' and it is not read through ReadProperty or GetProperty.
        ''' </summary>
        Private _extendedProperties As CustomFields(Of SupplierInfo)

    End Class

End Namespace
