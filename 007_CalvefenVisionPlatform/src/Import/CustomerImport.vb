' Holds one customer row for import as CSLA managed properties, with ImportProperty attributes
' naming each column's parameter, editor and Primary or Secondary placement. AddBusinessRules
' wires the checks: lookups through CommonRules, a country rule and country dependencies for the
' three address sets, a duplicate-code rule, and head office and alternate-account rules. Those
' last rules read and update a register kept by the parent CustomerImportList, with
' PreviousHeadOfficeCode recording which pair was registered last. GetCustomer fetches by Code
' from [dr].[CustomerExport]; an unmatched code gives a new, defaulted record instead of an error.
' CanWriteProperty locks fields according to other field values and licence rights.
Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Validation

Namespace Import

    ''' <summary>
    ''' Serializable lets the object pass through the CSLA data portal. The class implements
    ''' ICustomerRules so shared CommonRules validators can read it through that interface, and
    ''' IExtendedProperty so extended property lists attach by ParentID.
    ''' </summary>
    <Serializable()> _
    <TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of CustomerImport)))> _
    Public Class CustomerImport : Inherits ImportBusinessBase(Of CustomerImport) : Implements ICustomerRules, IExtendedProperty

#Region " Business Methods & Properties "

#Region "Properties"

#Region "Customer Properties"

#Region "Public Properties"

#Region "Primary"
        ''' <summary>
        ''' Id has no setter anywhere in the class. It gets a value only through LoadProperty, from
        ''' the CustomerId column when fetched or from GetNextId when created. It is the key passed
        ''' to the parent list's head office methods.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.Id)
        <ImportProperty("@CustomerId", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        Public Overloads Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The private explicit implementation gives rules registered with AddRule(Of
        ''' ICustomerRules) the same Id without adding a second public member.
        ''' </summary>
        Private ReadOnly Property ICustomerRules_Id As Integer Implements ICustomerRules.Id
            Get
                Return Me.Id
            End Get
        End Property

        ''' <summary>
        ''' ParentID is the customer Id. DataPortal_Fetch loads the extended property list under
        ''' this same Id, while a new record's list is requested with 0.
        ''' </summary>
        Private ReadOnly Property ParentID As Integer Implements IExtendedProperty.ParentID
            Get
                Return Me.Id
            End Get
        End Property

        ''' <summary>
        ''' Code is the business key. GetCustomer looks records up by it, NoDuplicatesAllowed is
        ''' registered against it with the Code column of [dr].[Customer], and CanWriteProperty lets
        ''' it be written only while it is still empty.
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Code)
        ''' <summary>
        ''' Code is the only property marked RequiredForUpdate as well as RequiredForNew, so it is
        ''' demanded on both paths. It is capped at 25 characters.
        ''' </summary>
        <ImportProperty("@Code", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <StringLength(25), RequiredForUpdate(), RequiredForNew()> _
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Name is required for new records and capped at 50 characters. DataPortal_Create gives it
        ''' no default, so a record created for an unknown code starts without a name.
        ''' </summary>
        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Name)
        <ImportProperty("@Name", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <RequiredForNew()> _
        <StringLength(50)> _
        Public Property Name() As String
            Get
                Return GetProperty(_NameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NameProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' TradingName is optional with a 75-character cap. Nothing beyond its attributes validates
        ''' it.
        ''' </summary>
        Private Shared ReadOnly _TradingNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.TradingName)
        <ImportProperty("@TradingName", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <StringLength(75)> _
        Public Property TradingName() As String
            Get
                Return GetProperty(_TradingNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TradingNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' SortCode holds a sort code id checked by ValidCustomerSortCode at the default priority.
        ''' Its import attribute uses the overload that passes FilterBy with
        ''' SortCodeFilterType.Customer to the editor instead of the parent-type arguments the other
        ''' primary fields pass.
        ''' </summary>
        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.SortCode)
        <ImportProperty("@SortCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemSortCodeLookUpEdit", "FilterBy", SortCodeFilterType.Customer)> _
        Public Property SortCode() As Integer
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SortCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' DataPortal_Create loads True, so a record created for an unknown code starts active.
        ''' ICustomerRules.IsActive forwards here.
        ''' </summary>
        Private Shared ReadOnly _isActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(x) x.IsActive)
        <ImportProperty("@IsActive", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <RequiredForNew()> _
        Public Property IsActive As Boolean
            Get
                Return GetProperty(_isActiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_isActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' CanWriteProperty freezes this flag once a record is neither new nor prospective, so an
        ''' existing non-prospect cannot be turned back into a prospect. New records start False.
        ''' </summary>
        Private Shared ReadOnly _IsProspectiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(x) x.IsProspective)
        <ImportProperty("@IsProspective", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <RequiredForNew()> _
        Public Property IsProspective() As Boolean
            Get
                Return GetProperty(_IsProspectiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsProspectiveProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' StopOrders is writable only when the licence grants the sales orders module.
        ''' DataPortal_Create loads False explicitly so the flag is never left unset.
        ''' </summary>
        Private Shared ReadOnly _StopOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(x) x.StopOrders)
        <ImportProperty("@StopOrders", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <RequiredForNew()> _
        Public Property StopOrders() As Boolean
            Get
                Return GetProperty(_StopOrdersProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_StopOrdersProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' StopDeliveries shares the sales orders licence check with StopOrders in CanWriteProperty
        ''' and is likewise defaulted to False.
        ''' </summary>
        Private Shared ReadOnly _StopDeliveriesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(x) x.StopDeliveries)
        <ImportProperty("@StopDeliveries", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <RequiredForNew()> _
        Public Property StopDeliveries() As Boolean
            Get
                Return GetProperty(_StopDeliveriesProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_StopDeliveriesProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' StopInvoices defaults to False on new records. Unlike StopOrders and StopDeliveries, no
        ''' licence check governs writing it.
        ''' </summary>
        Private Shared ReadOnly _StopInvoicesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(x) x.StopInvoices)
        <ImportProperty("@StopInvoices", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <RequiredForNew()> _
        Public Property StopInvoices() As Boolean
            Get
                Return GetProperty(_StopInvoicesProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_StopInvoicesProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' StopJobs defaults to False and is read from the StopJobs column. No CanWriteProperty
        ''' condition applies.
        ''' </summary>
        Private Shared ReadOnly _StopJobsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(x) x.StopJobs)
        <ImportProperty("@StopJobs", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <RequiredForNew()> _
        Public Property StopJobs() As Boolean
            Get
                Return GetProperty(_StopJobsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_StopJobsProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' StopService is defaulted and loaded the same way as StopJobs, with no write restriction
        ''' of its own.
        ''' </summary>
        Private Shared ReadOnly _StopServiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(x) x.StopService)
        <ImportProperty("@StopService", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <RequiredForNew()> _
        Public Property StopService() As Boolean
            Get
                Return GetProperty(_StopServiceProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_StopServiceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' DataPortal_Create loads String.Empty here rather than leaving the value unset. The cap
        ''' is 255 characters.
        ''' </summary>
        Private Shared ReadOnly _CreditHoldReasonProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.CreditHoldReason)
        <ImportProperty("@CreditHoldReason", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <StringLength(255)> _
        Public Property CreditHoldReason() As String
            Get
                Return GetProperty(_CreditHoldReasonProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CreditHoldReasonProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The group id drives GroupDetails, which resolves the group through DetailInfoCache.
        ''' CheckHeadOfficeIsValid compares currencies using that group, so the currency test
        ''' follows whatever group is set here.
        ''' </summary>
        Private Shared ReadOnly _CustomerGroupProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.CustomerGroup)
        <ImportProperty("@GroupId", "Calvefen.Vision.WinUI.Controls.RepositoryItemCustomerGroupLookUpEdit", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <Required()> _
        <RequiredForNew()> _
        Public Property CustomerGroup() As Integer
            Get
                Return GetProperty(_CustomerGroupProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CustomerGroupProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The attribute limits CreditLimit to 0 through 100000000. DataPortal_Create assigns no
        ''' value.
        ''' </summary>
        Private Shared ReadOnly _CreditLimitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.CreditLimit)
        <ImportProperty("@CreditLimit", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <Range(0, 100000000), RequiredForNew()> _
        Public Property CreditLimit() As Decimal
            Get
                Return GetProperty(_CreditLimitProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_CreditLimitProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' InterestRate is limited to 0.0 through 100.0. New records take Defaults.DR.InterestRate.
        ''' </summary>
        Private Shared ReadOnly _InterestRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.InterestRate)
        <ImportProperty("@InterestRate", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <RequiredForNew(), Range(0.0, 100.0)> _
        Public Property InterestRate() As Decimal
            Get
                Return GetProperty(_InterestRateProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_InterestRateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' TaxNumber is checked by CheckTaxNumber through ICustomerRules at priority 5. TaxStatus
        ''' is declared as its trigger, so changing TaxStatus re-runs this check.
        ''' </summary>
        Private Shared ReadOnly _TaxNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.TaxNumber)
        <ImportProperty("@TaxNumber", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <StringLength(25)> _
        Public Property TaxNumber() As String
            Get
                Return GetProperty(_TaxNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TaxNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Remarks has a 32767-character cap with WarnPossibleTruncation, the same pair of
        ''' attributes as Notes.
        ''' </summary>
        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Remarks)
        <ImportProperty("@Remarks", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <StringLength(32767), WarnPossibleTruncation()> _
        Public Property Remarks() As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_RemarksProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Notes has the same limits as Remarks, is loaded from the Notes column and has no
        ''' business rule besides its attributes.
        ''' </summary>
        Private Shared ReadOnly _notesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Notes)
        <ImportProperty("@Notes", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <StringLength(32767), WarnPossibleTruncation()> _
        Public Property Notes() As String
            Get
                Return GetProperty(_notesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_notesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' OutlookFolder has no length attribute, unlike most text fields here, so only the
        ''' database limits it.
        ''' </summary>
        Private Shared ReadOnly _OutlookFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.OutlookFolder)
        <ImportProperty("@OutlookFolder", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        Public Property OutlookFolder() As String
            Get
                Return GetProperty(_OutlookFolderProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_OutlookFolderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' DocumentFolder likewise has no length attribute and no rule.
        ''' </summary>
        Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.DocumentFolder)
        <ImportProperty("@DocumentFolder", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        Public Property DocumentFolder() As String
            Get
                Return GetProperty(_DocumentFolderProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DocumentFolderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' DeliveryInstructions has a 255-character cap. No rule ties it to the Delivery address
        ''' fields, which have their own country rule.
        ''' </summary>
        Private Shared ReadOnly _DeliveryInstructionsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.DeliveryInstructions)
        <ImportProperty("@DeliveryInstructions", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <StringLength(255)> _
        Public Property DeliveryInstructions() As String
            Get
                Return GetProperty(_DeliveryInstructionsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DeliveryInstructionsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _WebSiteProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.WebSite)
        <ImportProperty("@Website", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <StringLength(100)> _
        Public Property WebSite() As String
            Get
                Return GetProperty(_WebSiteProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_WebSiteProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Territory holds a territory id checked by ValidTerritory at priority 5.
        ''' </summary>
        Private Shared ReadOnly _TerritoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.Territory)
        <ImportProperty("@TerritoryId", "Calvefen.Vision.WinUI.Controls.RepositoryItemTerritoryLookUpEdit", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        Public Property Territory() As Integer
            Get
                Return GetProperty(_TerritoryProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TerritoryProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Industry holds an industry id checked by ValidIndustry at priority 5.
        ''' </summary>
        Private Shared ReadOnly _IndustryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.Industry)
        <ImportProperty("@IndustryId", "Calvefen.Vision.WinUI.Controls.RepositoryItemIndustryLookUpEdit", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        Public Property Industry() As Integer
            Get
                Return GetProperty(_IndustryProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_IndustryProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Telephone1 has a 25-character cap, the same as Telephone2 and Fax. No format rule is
        ''' applied.
        ''' </summary>
        Private Shared ReadOnly _Telephone1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Telephone1)
        <ImportProperty("@Telephone1", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <StringLength(25)> _
        Public Property Telephone1() As String
            Get
                Return GetProperty(_Telephone1Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Telephone1Property, value)
            End Set
        End Property

        ''' <summary>
        ''' Telephone2 uses the same cap as Telephone1 and has no further check.
        ''' </summary>
        Private Shared ReadOnly _Telephone2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Telephone2)
        <ImportProperty("@Telephone2", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <StringLength(25)> _
        Public Property Telephone2() As String
            Get
                Return GetProperty(_Telephone2Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Telephone2Property, value)
            End Set
        End Property

        ''' <summary>
        ''' Fax uses the same 25-character cap and has no further check.
        ''' </summary>
        Private Shared ReadOnly _FaxProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Fax)
        <ImportProperty("@Fax", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <StringLength(25)> _
        Public Property Fax() As String
            Get
                Return GetProperty(_FaxProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_FaxProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Email combines a 100-character cap with the RegExPatterns.Email regular expression
        ''' attribute.
        ''' </summary>
        Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.Email)
        <ImportProperty("@Email", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <StringLength(100), RegularExpression(RegExPatterns.Email)> _
        Public Property Email() As String
            Get
                Return GetProperty(_EmailProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_EmailProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PriceScaleCode is required for new records, defaulted from Defaults.DR.PriceScale, and
        ''' checked by ValidPriceScale at priority 5.
        ''' </summary>
        Private Shared ReadOnly _PriceScaleCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.PriceScaleCode)
        <ImportProperty("@PriceScaleId", "Calvefen.Vision.WinUI.Controls.RepositoryItemPriceScaleLookUpEdit", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <RequiredForNew()> _
        Public Property PriceScaleCode() As Integer
            Get
                Return GetProperty(_PriceScaleCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PriceScaleCodeProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' TradingTerm is defaulted from Defaults.DR.TradingTerm and checked by
        ''' ValidCustomerTradingTerm at priority 5.
        ''' </summary>
        Private Shared ReadOnly _TradingTermProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.TradingTerm)
        <ImportProperty("@TradingTermId", "Calvefen.Vision.WinUI.Controls.RepositoryItemTradingTermLookUpEdit", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <RequiredForNew()> _
        Public Property TradingTerm() As Integer
            Get
                Return GetProperty(_TradingTermProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TradingTermProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PositiveRange(100.0) bounds PromptPaymentDiscount. Its default comes from Defaults.DR
        ''' together with PromptPaymentText.
        ''' </summary>
        Private Shared ReadOnly _PromptPaymentDiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.PromptPaymentDiscount)
        <ImportProperty("@PromptPaymentDiscount", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <PositiveRange(100.0)> _
        Public Property PromptPaymentDiscount() As Decimal
            Get
                Return GetProperty(_PromptPaymentDiscountProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_PromptPaymentDiscountProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PromptPaymentText has a 50-character cap, with its default taken from
        ''' Defaults.DR.PromptPaymentText.
        ''' </summary>
        Private Shared ReadOnly _PromptPaymentTextProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.PromptPaymentText)
        <ImportProperty("@PromptPaymentText", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <StringLength(50)> _
        Public Property PromptPaymentText() As String
            Get
                Return GetProperty(_PromptPaymentTextProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PromptPaymentTextProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' New records start as CustomerTaxStatus.Taxable. CanWriteProperty allows a change only
        ''' while TaxCode is 0, and any change re-checks TaxNumber through the declared dependency.
        ''' </summary>
        Private Shared ReadOnly _TaxStatusProperty As PropertyInfo(Of CustomerTaxStatus) = RegisterProperty(Of CustomerTaxStatus)(Function(x) x.TaxStatus)
        ''' <summary>
        ''' The value goes through the enumeration editor with GetType(CustomerTaxStatus) as its
        ''' argument. Fetch reads it with GetEnum from TaxStatusId.
        ''' </summary>
        <ImportProperty("@TaxStatusId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(CustomerTaxStatus), ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <RequiredForNew()> _
        Public Property TaxStatus() As CustomerTaxStatus
            Get
                Return GetProperty(_TaxStatusProperty)
            End Get
            Set(ByVal value As CustomerTaxStatus)
                SetProperty(_TaxStatusProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Zero means no tax code. A new record loads 0, and while TaxCode stays 0 TaxStatus
        ''' remains writable; any other value locks TaxStatus. ValidTaxCode runs at the default
        ''' priority.
        ''' </summary>
        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.TaxCode)
        <ImportProperty("@TaxCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemTaxCodeLookUpEdit", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        Public Property TaxCode() As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TaxCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This flag gates the three voluntary fields below: while it is False, CanWriteProperty
        ''' refuses writes to the rate and both thresholds. New records start False with all three
        ''' at 0.
        ''' </summary>
        Private Shared ReadOnly _VoluntaryAmountWithheldUsedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(x) x.VoluntaryAmountWithheldUsed)
        <ImportProperty("@VoluntaryUsed", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <RequiredForNew()> _
        Public Property VoluntaryAmountWithheldUsed() As Boolean
            Get
                Return GetProperty(_VoluntaryAmountWithheldUsedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_VoluntaryAmountWithheldUsedProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _VoluntaryAmountWithheldRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.VoluntaryAmountWithheldRate)
        <ImportProperty("@VoluntaryRate", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <PositiveRange(100.0)> _
        Public Property VoluntaryAmountWithheldRate() As Decimal
            Get
                Return GetProperty(_VoluntaryAmountWithheldRateProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_VoluntaryAmountWithheldRateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The threshold uses a parameterless PositiveRange, unlike the rate which passes 100.0. It
        ''' is writable only while VoluntaryAmountWithheldUsed is True.
        ''' </summary>
        Private Shared ReadOnly _VoluntaryAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.VoluntaryAmountWithheldMinimumThreshold)
        <ImportProperty("@VoluntaryMinimumThreshold", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <PositiveRange()> _
        Public Property VoluntaryAmountWithheldMinimumThreshold() As Decimal
            Get
                Return GetProperty(_VoluntaryAmountWithheldMinimumThresholdProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_VoluntaryAmountWithheldMinimumThresholdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The maximum threshold has the same attribute and the same write gate as the minimum
        ''' threshold.
        ''' </summary>
        Private Shared ReadOnly _VoluntaryAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.VoluntaryAmountWithheldMaximumThreshold)
        <ImportProperty("@VoluntaryMaximumThreshold", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <PositiveRange()> _
        Public Property VoluntaryAmountWithheldMaximumThreshold() As Decimal
            Get
                Return GetProperty(_VoluntaryAmountWithheldMaximumThresholdProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_VoluntaryAmountWithheldMaximumThresholdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' WithholdingAmountWithheldMethod.None locks the withholding rate and both thresholds in
        ''' CanWriteProperty. DataPortal_Create takes the method from Defaults.DR and fills those
        ''' three values only when the default is not None.
        ''' </summary>
        Private Shared ReadOnly _WithholdingAmountWithheldMethodProperty As PropertyInfo(Of WithholdingAmountWithheldMethod) = RegisterProperty(Of WithholdingAmountWithheldMethod)(Function(x) x.WithholdingAmountWithheldMethod)
        <ImportProperty("@WithholdingMethodId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(WithholdingAmountWithheldMethod), ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <RequiredForNew()> _
        Public Property WithholdingAmountWithheldMethod() As WithholdingAmountWithheldMethod
            Get
                Return GetProperty(_WithholdingAmountWithheldMethodProperty)
            End Get
            Set(ByVal value As WithholdingAmountWithheldMethod)
                SetProperty(_WithholdingAmountWithheldMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PositiveRange(100.0) bounds the rate, which is writable only when the method is not
        ''' None.
        ''' </summary>
        Private Shared ReadOnly _WithholdingAmountWithheldRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.WithholdingAmountWithheldRate)
        <ImportProperty("@WithholdingRate", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <PositiveRange(100.0)> _
        Public Property WithholdingAmountWithheldRate() As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldRateProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_WithholdingAmountWithheldRateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The minimum threshold is loaded from Defaults.DR only when the default method is not
        ''' None; otherwise DataPortal_Create leaves it unloaded.
        ''' </summary>
        Private Shared ReadOnly _WithholdingAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.WithholdingAmountWithheldMinimumThreshold)
        <ImportProperty("@WithholdingMinimumThreshold", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <PositiveRange()> _
        Public Property WithholdingAmountWithheldMinimumThreshold() As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldMinimumThresholdProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_WithholdingAmountWithheldMinimumThresholdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The maximum threshold follows the same default and write rules as the minimum threshold.
        ''' </summary>
        Private Shared ReadOnly _WithholdingAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(x) x.WithholdingAmountWithheldMaximumThreshold)
        <ImportProperty("@WithholdingMaximumThreshold", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <PositiveRange()> _
        Public Property WithholdingAmountWithheldMaximumThreshold() As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldMaximumThresholdProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_WithholdingAmountWithheldMaximumThresholdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' AccountingMethod is required for new records but gets no value in DataPortal_Create.
        ''' Fetch reads it with GetEnum from AccountingMethodId.
        ''' </summary>
        Private Shared ReadOnly _AccountingMethodProperty As PropertyInfo(Of AccountingMethod) = RegisterProperty(Of AccountingMethod)(Function(x) x.AccountingMethod)
        <ImportProperty("@AccountingMethodId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(AccountingMethod), ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        <RequiredForNew()> _
        Public Property AccountingMethod() As AccountingMethod
            Get
                Return GetProperty(_AccountingMethodProperty)
            End Get
            Set(ByVal value As AccountingMethod)
                SetProperty(_AccountingMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The import attribute uses the FilterBy overload with
        ''' AnalysisCodeFilterType.CustomersActive. ValidCustomerAnalysisCode runs at the default
        ''' priority, and AnalysisCodeDetails resolves the id through DetailInfoCache.
        ''' </summary>
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.AnalysisCode)
        <ImportProperty("@AnalysisCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemAnalysisCodeLookUpEdit", "FilterBy", AnalysisCodeFilterType.CustomersActive)> _
        Public Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The registration field _SalesRepresentativeIdProperty backs the SalesRepresentative
        ''' property. ValidSalesRepresentative checks it at priority 5, and
        ''' SalesRepresentativeDetails resolves it through DetailInfoCache.
        ''' </summary>
        Private Shared ReadOnly _SalesRepresentativeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.SalesRepresentative)
        <ImportProperty("@SalesRepresentativeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemSalesRepresentativeLookUpEdit", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        Public Property SalesRepresentative() As Integer
            Get
                Return GetProperty(_SalesRepresentativeIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SalesRepresentativeIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' SalesLocation is writable only under the inventory ledger maintenance licence right.
        ''' ValidLocation checks it at priority 5.
        ''' </summary>
        Private Shared ReadOnly _SalesLocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.SalesLocation)
        <ImportProperty("@SalesLocationId", "Calvefen.Vision.WinUI.Controls.RepositoryItemLocationLookUpEdit", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        Public Property SalesLocation() As Integer
            Get
                Return GetProperty(_SalesLocationIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SalesLocationIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' ReferenceNumberRequired is a plain flag: no rule or write condition refers to it.
        ''' </summary>
        Private Shared ReadOnly _ReferenceNumberRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(x) x.ReferenceNumberRequired)
        <ImportProperty("@ReferenceNumberRequired", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        Public Property ReferenceNumberRequired() As Boolean
            Get
                Return GetProperty(_ReferenceNumberRequiredProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ReferenceNumberRequiredProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The list is read-only and has no ImportProperty attribute. DataPortal_Fetch loads it for
        ''' "Customer" and this Id; DataPortal_Create loads it for "Customer" and 0.
        ''' </summary>
        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(x) x.ExtendedProperties)
        Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property
#End Region


#Region "Secondary"

#Region "Postal"
        ''' <summary>
        ''' The postal, physical and delivery sets each hold street, suburb, state, post code and
        ''' country, all marked Secondary. All fifteen fields carry CountryIsRequired at priority 5,
        ''' and changing a set's country re-runs the rules on that set's other four fields.
        ''' </summary>
        Private Shared ReadOnly _PostalStreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.PostalStreet)
        <ImportProperty("@PostalStreet", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(255)> _
        Public Property PostalStreet() As String
            Get
                Return GetProperty(_PostalStreetProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PostalStreetProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PostalSuburb has a 100-character cap and is revalidated whenever PostalCountry changes.
        ''' </summary>
        Private Shared ReadOnly _PostalSuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.PostalSuburb)
        <ImportProperty("@PostalSuburb", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(100)> _
        Public Property PostalSuburb() As String
            Get
                Return GetProperty(_PostalSuburbProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PostalSuburbProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PostalState has a 50-character cap and is revalidated whenever PostalCountry changes.
        ''' </summary>
        Private Shared ReadOnly _PostalStateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.PostalState)
        <ImportProperty("@PostalState", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(50)> _
        Public Property PostalState() As String
            Get
                Return GetProperty(_PostalStateProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PostalStateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PostalPostCode has a 25-character cap and is revalidated whenever PostalCountry changes.
        ''' </summary>
        Private Shared ReadOnly _PostalPostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.PostalPostCode)
        <ImportProperty("@PostalPostCode", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(25)> _
        Public Property PostalPostCode() As String
            Get
                Return GetProperty(_PostalPostCodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PostalPostCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Changing PostalCountry re-runs the rules on PostalStreet, PostalSuburb, PostalState and
        ''' PostalPostCode, so each is checked against the new country value.
        ''' </summary>
        Private Shared ReadOnly _PostalCountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.PostalCountry)
        <ImportProperty("@PostalCountry", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(50)> _
        Public Property PostalCountry() As String
            Get
                Return GetProperty(_PostalCountryProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PostalCountryProperty, value)
            End Set
        End Property
#End Region

#Region "Physical"

        ''' <summary>
        ''' The physical set has the same shape and rules as the postal set, with PhysicalCountry as
        ''' its trigger. ICustomerRules exposes all five physical fields.
        ''' </summary>
        Private Shared ReadOnly _PhysicalStreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.PhysicalStreet)
        <ImportProperty("@PhysicalStreet", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(255)> _
        Public Property PhysicalStreet() As String
            Get
                Return GetProperty(_PhysicalStreetProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PhysicalStreetProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PhysicalSuburb has a 100-character cap and is rechecked when PhysicalCountry changes.
        ''' </summary>
        Private Shared ReadOnly _PhysicalSuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.PhysicalSuburb)
        <ImportProperty("@PhysicalSuburb", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(100)> _
        Public Property PhysicalSuburb() As String
            Get
                Return GetProperty(_PhysicalSuburbProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PhysicalSuburbProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PhysicalState has a 50-character cap and is rechecked when PhysicalCountry changes.
        ''' </summary>
        Private Shared ReadOnly _PhysicalStateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.PhysicalState)
        <ImportProperty("@PhysicalState", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(50)> _
        Public Property PhysicalState() As String
            Get
                Return GetProperty(_PhysicalStateProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PhysicalStateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PhysicalPostCode has a 25-character cap and is rechecked when PhysicalCountry changes.
        ''' </summary>
        Private Shared ReadOnly _PhysicalPostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.PhysicalPostCode)
        <ImportProperty("@PhysicalPostCode", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(25)> _
        Public Property PhysicalPostCode() As String
            Get
                Return GetProperty(_PhysicalPostCodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PhysicalPostCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Changing PhysicalCountry re-runs the rules of the other four physical fields.
        ''' </summary>
        Private Shared ReadOnly _PhysicalCountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.PhysicalCountry)
        <ImportProperty("@PhysicalCountry", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(50)> _
        Public Property PhysicalCountry() As String
            Get
                Return GetProperty(_PhysicalCountryProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PhysicalCountryProperty, value)
            End Set
        End Property
#End Region

#Region "Delivery"

        ''' <summary>
        ''' The delivery set follows the same rules as the other two sets, but the ICustomerRules
        ''' implementations in this class cover only the postal and physical sets.
        ''' </summary>
        Private Shared ReadOnly _DeliveryStreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.DeliveryStreet)
        <ImportProperty("@DeliveryStreet", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(255)> _
        Public Property DeliveryStreet() As String
            Get
                Return GetProperty(_DeliveryStreetProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DeliveryStreetProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' DeliverySuburb has a 100-character cap and is rechecked when DeliveryCountry changes.
        ''' </summary>
        Private Shared ReadOnly _DeliverySuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.DeliverySuburb)
        <ImportProperty("@DeliverySuburb", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(100)> _
        Public Property DeliverySuburb() As String
            Get
                Return GetProperty(_DeliverySuburbProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DeliverySuburbProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' DeliveryState has a 50-character cap and is rechecked when DeliveryCountry changes.
        ''' </summary>
        Private Shared ReadOnly _DeliveryStateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.DeliveryState)
        <ImportProperty("@DeliveryState", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(50)> _
        Public Property DeliveryState() As String
            Get
                Return GetProperty(_DeliveryStateProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DeliveryStateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' DeliveryPostCode has a 25-character cap and is rechecked when DeliveryCountry changes.
        ''' </summary>
        Private Shared ReadOnly _DeliveryPostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.DeliveryPostCode)
        <ImportProperty("@DeliveryPostCode", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(25)> _
        Public Property DeliveryPostCode() As String
            Get
                Return GetProperty(_DeliveryPostCodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DeliveryPostCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Changing DeliveryCountry re-runs the rules of DeliveryStreet, DeliverySuburb,
        ''' DeliveryState and DeliveryPostCode.
        ''' </summary>
        Private Shared ReadOnly _DeliveryCountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.DeliveryCountry)
        <ImportProperty("@DeliveryCountry", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(50)> _
        Public Property DeliveryCountry() As String
            Get
                Return GetProperty(_DeliveryCountryProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DeliveryCountryProperty, value)
            End Set
        End Property
#End Region

#End Region

#End Region

#Region "Alternate"

#Region "Head Office"

        ''' <summary>
        ''' HeadOfficeCode is the id of another customer acting as head office; 0 means none, since
        ''' every check tests HeadOfficeCode &gt; 0. Two rules share it: AddRemoveHeadOfficeList at
        ''' priority 5 updates the parent list's register, and CheckHeadOfficeIsValid at priority 6
        ''' then validates the value.
        ''' </summary>
        Private Shared ReadOnly _HeadOfficeCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.HeadOfficeCode)
        ''' <summary>
        ''' It is marked Primary even though it sits with the alternate settings, and is edited with
        ''' the customer lookup editor.
        ''' </summary>
        <ImportProperty("@HeadOfficeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemCustomerLookUpEdit", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        Public Property HeadOfficeCode() As Integer
            Get
                Return GetProperty(_HeadOfficeCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_HeadOfficeCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This keeps a copy of the head office last registered with the parent list, so
        ''' AddRemoveHeadOfficeList can remove that pair before adding the current one. It has no
        ''' ImportProperty attribute, and fetch loads it from the same HeadOfficeId column as
        ''' HeadOfficeCode.
        ''' </summary>
        Private Shared ReadOnly _PreviousHeadOfficeCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(x) x.PreviousHeadOfficeCode)
        Public Property PreviousHeadOfficeCode() As Integer
            Get
                Return GetProperty(_PreviousHeadOfficeCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_PreviousHeadOfficeCodeProperty, value)
            End Set
        End Property
#Region "Bank Account"

        Private Shared ReadOnly _BankAccoutBankNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.BankAccountBankName)
        <ImportProperty("@BankName", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(50)> _
        Public Property BankAccountBankName() As String
            Get
                Return GetProperty(_BankAccoutBankNameProperty)
            End Get
            Set(value As String)
                SetProperty(_BankAccoutBankNameProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BankAccountBranchNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.BankAccountBranchName)
        <ImportProperty("@BranchName", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(50)> _
        Public Property BankAccountBranchName() As String
            Get
                Return GetProperty(_BankAccountBranchNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BankAccountBranchNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The branch number is checked by CommonRules.CheckBSB at priority 10, the highest number
        ''' registered in AddBusinessRules.
        ''' </summary>
        Private Shared ReadOnly _BankAccountBankBranchNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.BankAccountBankBranchNumber)
        <ImportProperty("@BankBranchNumber", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(25)> _
        Public Property BankAccountBankBranchNumber() As String
            Get
                Return GetProperty(_BankAccountBankBranchNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BankAccountBankBranchNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BankAccountAccountNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.BankAccountAccountName)
        <ImportProperty("@AccountName", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(50)> _
        Public Property BankAccountAccountName() As String
            Get
                Return GetProperty(_BankAccountAccountNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BankAccountAccountNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The account number combines a 50-character cap with the RegExPatterns.AccountNumber
        ''' regular expression attribute.
        ''' </summary>
        Private Shared ReadOnly _BankAccountAccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.BankAccountAccountNumber)
        <ImportProperty("@AccountNumber", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(50), RegularExpression(RegExPatterns.AccountNumber)> _
        Public Property BankAccountAccountNumber() As String
            Get
                Return GetProperty(_BankAccountAccountNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BankAccountAccountNumberProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' The payee reference has a 25-character cap and no other rule.
        ''' </summary>
        Private Shared ReadOnly _BankAccountPayeeReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.BankAccountPayeeReference)
        <ImportProperty("@PayeeReference", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(25)> _
        Public Property BankAccountPayeeReference() As String
            Get
                Return GetProperty(_BankAccountPayeeReferenceProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BankAccountPayeeReferenceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The IBAN has a 34-character cap and is checked by CountryRules.ValidIBAN at priority 5.
        ''' Fetch reads it from the IBAN column.
        ''' </summary>
        Private Shared ReadOnly _BankAccountIBANProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.BankAccountIBAN)
        <ImportProperty("@IBAN", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(34)> _
        Public Property BankAccountIBAN() As String
            Get
                Return GetProperty(_BankAccountIBANProperty)
            End Get
            Set(value As String)
                SetProperty(_BankAccountIBANProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The SWIFT value has an 11-character cap and is checked by CountryRules.ValidSWIFT at
        ''' priority 5. Fetch reads it from the SWIFT column.
        ''' </summary>
        Private Shared ReadOnly _BankAccountSWIFTProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(x) x.BankAccountSWIFT)
        <ImportProperty("@SWIFT", ImportPropertyAttribute.PropertyParentType.Secondary)> _
        <StringLength(11)> _
        Public Property BankAccountSWIFT() As String
            Get
                Return GetProperty(_BankAccountSWIFTProperty)
            End Get
            Set(value As String)
                SetProperty(_BankAccountSWIFTProperty, value)
            End Set
        End Property

#End Region
#End Region

#Region "Output Method"

        ''' <summary>
        ''' Thirteen output method properties follow, all Secondary and edited through the
        ''' enumeration editor with GetType(DocumentOutputMethod). DataPortal_Fetch reads each one
        ''' as text and parses it to the enum; DataPortal_Create assigns none of them.
        ''' </summary>
        Private Shared ReadOnly _SalesQuoteOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(x) x.SalesQuoteOutputMethod)
        <ImportProperty("@SalesQuoteOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary, "", Nothing)> _
        Public Property SalesQuoteOutputMethod() As DocumentOutputMethod
            Get
                Return GetProperty(_SalesQuoteOutputMethodProperty)
            End Get
            Set(ByVal value As DocumentOutputMethod)
                SetProperty(_SalesQuoteOutputMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The sales order method is parsed from the SalesOrderOutputMethod text column.
        ''' </summary>
        Private Shared ReadOnly _SalesOrderOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(x) x.SalesOrderOutputMethod)
        <ImportProperty("@SalesOrderOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary, "", Nothing)> _
        Public Property SalesOrderOutputMethod() As DocumentOutputMethod
            Get
                Return GetProperty(_SalesOrderOutputMethodProperty)
            End Get
            Set(ByVal value As DocumentOutputMethod)
                SetProperty(_SalesOrderOutputMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The sales delivery method is parsed from SalesDeliveryOutputMethod.
        ''' </summary>
        Private Shared ReadOnly _SalesDeliveryOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(x) x.SalesDeliveryOutputMethod)
        <ImportProperty("@SalesDeliveryOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary, "", Nothing)> _
        Public Property SalesDeliveryOutputMethod() As DocumentOutputMethod
            Get
                Return GetProperty(_SalesDeliveryOutputMethodProperty)
            End Get
            Set(ByVal value As DocumentOutputMethod)
                SetProperty(_SalesDeliveryOutputMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The sales invoice method is parsed from SalesInvoiceOutputMethod.
        ''' </summary>
        Private Shared ReadOnly _SalesInvoiceOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(x) x.SalesInvoiceOutputMethod)
        <ImportProperty("@SalesInvoiceOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary, "", Nothing)> _
        Public Property SalesInvoiceOutputMethod() As DocumentOutputMethod
            Get
                Return GetProperty(_SalesInvoiceOutputMethodProperty)
            End Get
            Set(ByVal value As DocumentOutputMethod)
                SetProperty(_SalesInvoiceOutputMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The sales return method is parsed from SalesReturnOutputMethod; fetch loads it just
        ''' after the sales credit method.
        ''' </summary>
        Private Shared ReadOnly _SalesReturnOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(x) x.SalesReturnOutputMethod)
        <ImportProperty("@SalesReturnOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary, "", Nothing)> _
        Public Property SalesReturnOutputMethod() As DocumentOutputMethod
            Get
                Return GetProperty(_SalesReturnOutputMethodProperty)
            End Get
            Set(ByVal value As DocumentOutputMethod)
                SetProperty(_SalesReturnOutputMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The sales credit method is parsed from SalesCreditOutputMethod.
        ''' </summary>
        Private Shared ReadOnly _SalesCreditOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(x) x.SalesCreditOutputMethod)
        <ImportProperty("@SalesCreditOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary, "", Nothing)> _
        Public Property SalesCreditOutputMethod() As DocumentOutputMethod
            Get
                Return GetProperty(_SalesCreditOutputMethodProperty)
            End Get
            Set(ByVal value As DocumentOutputMethod)
                SetProperty(_SalesCreditOutputMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The payment method is parsed from PaymentOutputMethod.
        ''' </summary>
        Private Shared ReadOnly _PaymentOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(x) x.PaymentOutputMethod)
        <ImportProperty("@PaymentOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary, "", Nothing)> _
        Public Property PaymentOutputMethod() As DocumentOutputMethod
            Get
                Return GetProperty(_PaymentOutputMethodProperty)
            End Get
            Set(ByVal value As DocumentOutputMethod)
                SetProperty(_PaymentOutputMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The receipt method is parsed from ReceiptOutputMethod.
        ''' </summary>
        Private Shared ReadOnly _ReceiptOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(x) x.ReceiptOutputMethod)
        <ImportProperty("@ReceiptOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary, "", Nothing)> _
        Public Property ReceiptOutputMethod() As DocumentOutputMethod
            Get
                Return GetProperty(_ReceiptOutputMethodProperty)
            End Get
            Set(ByVal value As DocumentOutputMethod)
                SetProperty(_ReceiptOutputMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The job costed invoice method is parsed from JobCostedInvoiceOutputMethod.
        ''' </summary>
        Private Shared ReadOnly _JobCostedInvoiceOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(x) x.JobCostedInvoiceOutputMethod)
        <ImportProperty("@JobCostedInvoiceOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary, "", Nothing)> _
        Public Property JobCostedInvoiceOutputMethod() As DocumentOutputMethod
            Get
                Return GetProperty(_JobCostedInvoiceOutputMethodProperty)
            End Get
            Set(ByVal value As DocumentOutputMethod)
                SetProperty(_JobCostedInvoiceOutputMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The job credit method is parsed from JobCreditOutputMethod.
        ''' </summary>
        Private Shared ReadOnly _JobCreditOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(x) x.JobCreditOutputMethod)
        <ImportProperty("@JobCreditOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary, "", Nothing)> _
        Public Property JobCreditOutputMethod() As DocumentOutputMethod
            Get
                Return GetProperty(_JobCreditOutputMethodProperty)
            End Get
            Set(ByVal value As DocumentOutputMethod)
                SetProperty(_JobCreditOutputMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The job estimate method is parsed from JobEstimateOutputMethod.
        ''' </summary>
        Private Shared ReadOnly _JobEstimateOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(x) x.JobEstimateOutputMethod)
        <ImportProperty("@JobEstimateOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary, "", Nothing)> _
        Public Property JobEstimateOutputMethod() As DocumentOutputMethod
            Get
                Return GetProperty(_JobEstimateOutputMethodProperty)
            End Get
            Set(ByVal value As DocumentOutputMethod)
                SetProperty(_JobEstimateOutputMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The job pre-invoice method is parsed from JobPreInvoiceOutputMethod.
        ''' </summary>
        Private Shared ReadOnly _JobPreInvoiceOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(x) x.JobPreInvoiceOutputMethod)
        <ImportProperty("@JobPreInvoiceOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary, "", Nothing)> _
        Public Property JobPreInvoiceOutputMethod() As DocumentOutputMethod
            Get
                Return GetProperty(_JobPreInvoiceOutputMethodProperty)
            End Get
            Set(ByVal value As DocumentOutputMethod)
                SetProperty(_JobPreInvoiceOutputMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The service quote method is parsed from ServiceQuoteOutputMethod and is the last of the
        ''' thirteen.
        ''' </summary>
        Private Shared ReadOnly _ServiceQuoteOutputMethodProperty As PropertyInfo(Of DocumentOutputMethod) = RegisterProperty(Of DocumentOutputMethod)(Function(x) x.ServiceQuoteOutputMethod)
        <ImportProperty("@ServiceQuoteOutputMethod", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(DocumentOutputMethod), ImportPropertyAttribute.PropertyParentType.Secondary, "", Nothing)> _
        Public Property ServiceQuoteOutputMethod() As DocumentOutputMethod
            Get
                Return GetProperty(_ServiceQuoteOutputMethodProperty)
            End Get
            Set(ByVal value As DocumentOutputMethod)
                SetProperty(_ServiceQuoteOutputMethodProperty, value)
            End Set
        End Property

#End Region

#End Region

#Region "Alternate Settings"


        ''' <summary>
        ''' CheckAlternateSettings makes DeliveryAccountRequired and InvoiceAccountRequired mutually
        ''' exclusive. It refuses both on accounts the parent list reports as head office or branch,
        ''' and refuses both when HeadOfficeCode is set.
        ''' </summary>
        Private Shared ReadOnly _DeliveryAccountRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(x) x.DeliveryAccountRequired)
        <ImportProperty("@DeliveryAccountRequired", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        Public Property DeliveryAccountRequired() As Boolean
            Get
                Return GetProperty(_DeliveryAccountRequiredProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_DeliveryAccountRequiredProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The dependency registered with True links this flag to DeliveryAccountRequired in both
        ''' directions, so a change to either re-runs CheckAlternateSettings on the other.
        ''' CheckHeadOfficeIsValid also re-checks this property when it passes.
        ''' </summary>
        Private Shared ReadOnly _InvoiceAccountRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(x) x.InvoiceAccountRequired)
        <ImportProperty("@InvoiceAccountRequired", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)> _
        Public Property InvoiceAccountRequired() As Boolean
            Get
                Return GetProperty(_InvoiceAccountRequiredProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_InvoiceAccountRequiredProperty, value)
            End Set
        End Property

#End Region

#End Region

#End Region

        ''' <summary>
        ''' This registers every property rule after the base rules. Rules added through AddRule(Of
        ''' ICustomerRules) receive the object as that interface; those added through AddRule(Of
        ''' CustomerImport) receive it typed, which the private head office and alternate settings
        ''' functions need. CSLA runs a property's rules in ascending priority order.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            ' The base registration runs first, and the rules below are added on top of it.
            MyBase.AddBusinessRules()

            ' ValidCustomerSortCode is registered without a priority argument, so it takes the
            ' default.
            ValidationRules.AddRule(AddressOf CommonRules.ValidCustomerSortCode, _SortCodeProperty)
            ' Group validation reads the object through ICustomerRules, which exposes
            ' GroupDetails.
            ValidationRules.AddRule(Of ICustomerRules)(AddressOf CommonRules.ValidCustomerGroup, _CustomerGroupProperty, 5)
            ' The tax number check also goes through ICustomerRules, where TaxStatus is visible.
            ' The TaxStatus dependency further down re-runs it.
            ValidationRules.AddRule(Of ICustomerRules)(AddressOf CommonRules.CheckTaxNumber, _TaxNumberProperty, 5)

            ' Territory and industry ids are checked against their lookups at priority 5.
            ValidationRules.AddRule(AddressOf CommonRules.ValidTerritory, _TerritoryProperty, 5)
            ValidationRules.AddRule(AddressOf CommonRules.ValidIndustry, _IndustryProperty, 5)

            ' Price scale and trading term are checked at priority 5; both receive defaults in
            ' DataPortal_Create.
            ValidationRules.AddRule(AddressOf CommonRules.ValidPriceScale, _PriceScaleCodeProperty, 5)
            ValidationRules.AddRule(AddressOf CommonRules.ValidCustomerTradingTerm, _TradingTermProperty, 5)

            ' ValidTaxCode runs at the default priority.
            ValidationRules.AddRule(AddressOf CommonRules.ValidTaxCode, _TaxCodeProperty)

            ' ValidCustomerAnalysisCode runs at the default priority.
            ValidationRules.AddRule(AddressOf CommonRules.ValidCustomerAnalysisCode, _AnalysisCodeProperty)

            ' CountryIsRequired is attached here to all five physical fields, and below to the
            ' five postal and five delivery fields, each at priority 5.
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CountryIsRequired, _PhysicalCountryProperty, 5)
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CountryIsRequired, _PhysicalPostCodeProperty, 5)
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CountryIsRequired, _PhysicalStateProperty, 5)
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CountryIsRequired, _PhysicalStreetProperty, 5)
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CountryIsRequired, _PhysicalSuburbProperty, 5)

            ' The same country rule covers the five postal fields.
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CountryIsRequired, _PostalCountryProperty, 5)
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CountryIsRequired, _PostalPostCodeProperty, 5)
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CountryIsRequired, _PostalStateProperty, 5)
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CountryIsRequired, _PostalStreetProperty, 5)
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CountryIsRequired, _PostalSuburbProperty, 5)

            ' The same country rule covers the five delivery fields.
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CountryIsRequired, _DeliveryCountryProperty, 5)
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CountryIsRequired, _DeliveryPostCodeProperty, 5)
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CountryIsRequired, _DeliveryStateProperty, 5)
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CountryIsRequired, _DeliveryStreetProperty, 5)
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CountryIsRequired, _DeliverySuburbProperty, 5)

            ' When DeliveryCountry changes, the rules of the four other delivery fields run again.
            ' The two blocks below do the same for the postal and physical sets.
            ValidationRules.AddDependentProperty(_DeliveryCountryProperty, _DeliveryPostCodeProperty)
            ValidationRules.AddDependentProperty(_DeliveryCountryProperty, _DeliveryStateProperty)
            ValidationRules.AddDependentProperty(_DeliveryCountryProperty, _DeliveryStreetProperty)
            ValidationRules.AddDependentProperty(_DeliveryCountryProperty, _DeliverySuburbProperty)

            ' PostalCountry triggers re-validation of the four other postal fields.
            ValidationRules.AddDependentProperty(_PostalCountryProperty, _PostalPostCodeProperty)
            ValidationRules.AddDependentProperty(_PostalCountryProperty, _PostalStateProperty)
            ValidationRules.AddDependentProperty(_PostalCountryProperty, _PostalStreetProperty)
            ValidationRules.AddDependentProperty(_PostalCountryProperty, _PostalSuburbProperty)

            ' PhysicalCountry triggers re-validation of the four other physical fields.
            ValidationRules.AddDependentProperty(_PhysicalCountryProperty, _PhysicalPostCodeProperty)
            ValidationRules.AddDependentProperty(_PhysicalCountryProperty, _PhysicalStateProperty)
            ValidationRules.AddDependentProperty(_PhysicalCountryProperty, _PhysicalStreetProperty)
            ValidationRules.AddDependentProperty(_PhysicalCountryProperty, _PhysicalSuburbProperty)

            ' Sales representative and sales location ids are checked at priority 5; the location
            ' field is also gated by licence in CanWriteProperty.
            ValidationRules.AddRule(AddressOf CommonRules.ValidSalesRepresentative, _SalesRepresentativeIdProperty, 5)
            ValidationRules.AddRule(AddressOf CommonRules.ValidLocation, _SalesLocationIdProperty, 5)
            ' IBAN and SWIFT are checked through CountryRules rather than CommonRules, both at
            ' priority 5.
            ValidationRules.AddRule(AddressOf CountryRules.ValidIBAN, _BankAccountIBANProperty, 5)
            ValidationRules.AddRule(AddressOf CountryRules.ValidSWIFT, _BankAccountSWIFTProperty, 5)
            ' The duplicate check on Code passes an args object holding the Code property, the
            ' table [dr].[Customer], the Code column, the CustomerId key column and Nothing to
            ' CommonRules.NoDuplicatesAllowed at priority 5.
            ValidationRules.AddRule(Of Object, CommonRules.NoDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[dr].[Customer]", "Code", "CustomerId", Nothing), 5)
            ' Changing TaxStatus re-validates TaxNumber, whose check reads the status through
            ' ICustomerRules.
            ValidationRules.AddDependentProperty(_TaxStatusProperty, _TaxNumberProperty)
            ' CheckBSB is registered with the typed target at priority 10.
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CommonRules.CheckBSB, _BankAccountBankBranchNumberProperty, 10)
            ' Head office validation at priority 6 runs after AddRemoveHeadOfficeList at priority
            ' 5 on the same property has updated the parent list's register.
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CheckHeadOfficeIsValid, _HeadOfficeCodeProperty, 6)
            ' This rule acts only through side effects: it always returns True and just keeps the
            ' parent list's register in step with HeadOfficeCode.
            ValidationRules.AddRule(Of CustomerImport)(AddressOf AddRemoveHeadOfficeList, _HeadOfficeCodeProperty, 5)

            ' The same function is attached to both alternate-account flags, so each flag is
            ' judged with the other in view.
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CheckAlternateSettings, _DeliveryAccountRequiredProperty)
            ValidationRules.AddRule(Of CustomerImport)(AddressOf CheckAlternateSettings, _InvoiceAccountRequiredProperty)

            ' The True argument makes the dependency bidirectional, so a change to either flag
            ' re-runs the other flag's rules.
            ValidationRules.AddDependentProperty(_InvoiceAccountRequiredProperty, _DeliveryAccountRequiredProperty, True)
        End Sub

        ''' <summary>
        ''' The function rejects alternate delivery or invoice accounts that clash with the head
        ''' office structure or with each other. Checks run in order, and the first failure sets
        ''' e.Description and returns False. Example: DeliveryAccountRequired True,
        ''' InvoiceAccountRequired False, HeadOfficeCode 42, with the list reporting neither head
        ''' office nor branch; the first three blocks pass and the HeadOfficeCode block fails.
        ''' </summary>
        Private Shared Function CheckAlternateSettings(ByVal target As CustomerImport, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' A record fetched alone through GetCustomer has no parent list to compare against, so
            ' the rule passes.
            If target.Parent Is Nothing Then
                Return True
            End If

            ' From here on the parent must be a CustomerImportList; its head office register
            ' answers the structure questions below.
            Dim parentList = DirectCast(target.Parent, CustomerImportList)

            ' The second argument is True only while RuleState is OnUpdate, and it is passed to
            ' the list together with the Id.
            If parentList.IsHeadOfficeAccount(target.Id, target.RuleState = ValidationRuleState.OnUpdate) Then
                If target.DeliveryAccountRequired Then
                    ' A head office may not use the alternate delivery account; the invoice check
                    ' follows only if this one passes.
                    e.Description = "Customer is setup as a Head Office - cannot set alternative delivery account for a head office."
                    Return False
                End If
                If target.InvoiceAccountRequired Then
                    e.Description = "Customer is setup as a Head Office - cannot set alternative invoice account for a head office."
                    Return False
                End If
            End If

            ' Branch accounts are refused either flag in the same order: delivery first, then
            ' invoice.
            If parentList.IsBranchAccount(target.Id, target.RuleState = ValidationRuleState.OnUpdate) Then
                If target.DeliveryAccountRequired Then
                    e.Description = "Customer is setup as a branch Office - cannot set alternative delivery account for a branch."
                    Return False
                End If
                If target.InvoiceAccountRequired Then
                    e.Description = "Customer is setup as a branch Office - cannot set alternative invoice account for a branch."
                    Return False
                End If
            End If

            ' Both flags together are refused even for a customer with no head office links.
            ' Example: both True with no register entries fails here.
            If target.DeliveryAccountRequired AndAlso target.InvoiceAccountRequired Then
                e.Description = "Customer cannot be configured to use both alternative delivery and alternative invoice accounts."
                Return False
            End If

            ' A customer with a head office may use neither flag. CheckHeadOfficeIsValid enforces
            ' the same condition from the HeadOfficeCode side.
            If target.HeadOfficeCode > 0 Then
                If target.DeliveryAccountRequired OrElse target.InvoiceAccountRequired Then
                    e.Description = "Customer cannot be configured to use both alternative delivery or alternative invoice accounts if they have a head office set."
                    Return False
                End If
            End If

            Return True

        End Function
        ''' <summary>
        ''' For a non-zero head office, the checks run in a fixed order: own alternate-account
        ''' flags, the head office's flags in stored data or among sibling rows in the import,
        ''' self-reference, the head office being a branch, this customer being a head office, then
        ''' a database currency comparison. The first failure sets e.Description and returns False.
        ''' </summary>
        Private Shared Function CheckHeadOfficeIsValid(ByVal target As CustomerImport, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' When HeadOfficeCode is 0 every check is skipped, but the invoice-account recheck at
            ' the end still runs.
            If target.HeadOfficeCode > 0 Then
                ' The customer's own alternate-account flags are tested first, delivery before
                ' invoice.
                If target.DeliveryAccountRequired Then
                    e.Description = "Customer is set to prompt for alternative delivery account."
                    Return False
                End If
                If target.InvoiceAccountRequired Then
                    e.Description = "Customer is set to prompt for alternative invoice account."
                    Return False
                End If

                ' The head office may be a stored customer or a row in the same import. The check
                ' fails if CustomerDetailInfo for that id, or any list entry whose Id equals
                ' HeadOfficeCode, has DeliveryAccountRequired set. Example: the stored record for
                ' 42 has the flag clear but the import row with Id 42 has it set; Exists makes the
                ' check fail.
                If CustomerDetailInfo.GetObject(target.HeadOfficeCode).DeliveryAccountRequired OrElse CType(target.Parent, CustomerImportList).ToList.Exists(Function(o) o.Id = target.HeadOfficeCode AndAlso o.DeliveryAccountRequired) Then
                    e.Description = "Head office is set to prompt for alternative delivery account."
                    Return False
                End If

                ' The same two-source test is applied to InvoiceAccountRequired.
                If CustomerDetailInfo.GetObject(target.HeadOfficeCode).InvoiceAccountRequired OrElse CType(target.Parent, CustomerImportList).ToList.Exists(Function(o) o.Id = target.HeadOfficeCode AndAlso o.InvoiceAccountRequired) Then
                    e.Description = "Head office is set to prompt for alternative invoice account."
                    Return False
                End If

                ' Self-reference is checked only after the flag checks, so a customer naming
                ' itself while a flag is set reports the flag message instead.
                If target.HeadOfficeCode = target.Id Then
                    e.Description = "Head Office cannot be the same as customer."
                    Return False
                End If

                ' The head office candidate must not already be registered as a branch in the
                ' list.
                If DirectCast(target.Parent, CustomerImportList).IsBranchAccount(target.HeadOfficeCode, target.RuleState = ValidationRuleState.OnUpdate) Then
                    e.Description = "Head Office is already set up as a Branch Office."
                    Return False
                End If

                ' A customer already acting as head office for others cannot take a head office of
                ' its own.
                If DirectCast(target.Parent, CustomerImportList).IsHeadOfficeAccount(target.Id, target.RuleState = ValidationRuleState.OnUpdate) Then
                    e.Description = "Customer is already setup as a Head Office."
                    Return False
                End If

                ' The query joins each customer to its group on GroupId and CustomerGroupId. It
                ' returns a row when a customer whose HeadOfficeId is this Id, or the customer
                ' whose CustomerId is the head office id, has a CurrencyId different from this
                ' record's group currency. Only constant table and column names go through
                ' String.Format.
                Dim sql As String = String.Format("SELECT NULL
                                        FROM {0} C 
                                      INNER JOIN {1} CG 
                                       ON C.{2} = CG.{3} 
                                      WHERE ({4} = @CustomerId OR {5} = @HeadOfficeId) 
                                       AND {6} <> @CurrencyId",
                                                  "[dr].[Customer]",
                                                  "[dr].[CustomerGroup]",
                                                  "GroupId",
                                                  "CustomerGroupId",
                                                  "HeadOfficeId",
                                                  "CustomerId",
                                                  "CurrencyId")

                ' Three parameters match the placeholders, so every value reaches the database as
                ' a parameter.
                Dim args As New Dictionary(Of String, Object)

                args.Add("@CustomerId", target.Id)
                ' The currency comes from GroupDetails, which resolves CustomerGroup through
                ' DetailInfoCache, so CustomerGroup must name a group the cache can return.
                args.Add("@CurrencyId", target.GroupDetails.Currency.Id)
                args.Add("@HeadOfficeId", target.HeadOfficeCode)

                ' RecordExists only asks whether any row exists, which is why the query selects
                ' NULL.
                If ScalarCommand.RecordExists(sql, args) Then
                    e.Description = "Customer and Head Office cannot be of a different currency."
                    Return False
                End If

            End If

            ' This re-runs the rules on InvoiceAccountRequired so CheckAlternateSettings sees the
            ' current HeadOfficeCode. It is reached only when no check above failed.
            target.CheckRules(_InvoiceAccountRequiredProperty)

            Return True

        End Function
        ''' <summary>
        ''' The function keeps the parent list's head office register in step with HeadOfficeCode
        ''' while RuleState is 0. Example: with Previous 0 and HeadOfficeCode 42 it adds (Id, 42)
        ''' and sets Previous to 42. Changing to 57 removes (Id, 42) and adds (Id, 57); clearing to
        ''' 0 removes (Id, 57) and sets Previous to 0.
        ''' </summary>
        Private Shared Function AddRemoveHeadOfficeList(ByVal target As CustomerImport, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' In any other rule state the register is left untouched.
            If target.RuleState = 0 Then
                ' Removing first means a repeated run with an unchanged code removes and re-adds
                ' the same pair rather than adding it twice.
                If target.PreviousHeadOfficeCode > 0 Then
                    DirectCast(target.Parent, CustomerImportList).RemoveHeadOffice(target.Id, target.PreviousHeadOfficeCode)
                End If

                ' Only a positive code is registered, so a cleared head office leaves just the
                ' removal.
                If target.HeadOfficeCode > 0 Then
                    DirectCast(target.Parent, CustomerImportList).AddHeadOffice(target.Id, target.HeadOfficeCode)
                End If

                ' Recording the pair just registered lets the next change remove the right one.
                target.PreviousHeadOfficeCode = target.HeadOfficeCode
            End If

            ' The rule never reports an error.
            Return True
        End Function

        ''' <summary>
        ''' Conditions are checked in order and the first match decides. The Code and TaxStatus
        ''' branches return their own answer without consulting the base class; the other branches
        ''' only refuse, and otherwise fall through to MyBase.CanWriteProperty.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            ' IsProspective stays writable for new records and for existing prospects; an existing
            ' non-prospect is locked.
            If propertyName.Equals(_IsProspectiveProperty.Name) AndAlso Not IsNew AndAlso Not IsProspective Then
                Return False
            End If

            ' With no withholding method, the rate and thresholds cannot be written. This matches
            ' DataPortal_Create, which fills them only for another method.
            If WithholdingAmountWithheldMethod = WithholdingAmountWithheldMethod.None AndAlso (propertyName.Equals(_WithholdingAmountWithheldRateProperty.Name) OrElse propertyName.Equals(_WithholdingAmountWithheldMinimumThresholdProperty.Name) OrElse propertyName.Equals(_WithholdingAmountWithheldMaximumThresholdProperty.Name)) Then
                Return False
            End If

            ' The voluntary rate and thresholds are locked while VoluntaryAmountWithheldUsed is
            ' False.
            If Not VoluntaryAmountWithheldUsed AndAlso (propertyName.Equals(_VoluntaryAmountWithheldRateProperty.Name) OrElse propertyName.Equals(_VoluntaryAmountWithheldMinimumThresholdProperty.Name) OrElse propertyName.Equals(_VoluntaryAmountWithheldMaximumThresholdProperty.Name)) Then
                Return False
            End If

            ' StopOrders and StopDeliveries need the sales orders module right; when the right is
            ' present, the check falls through to the base class.
            If (propertyName.Equals(_StopOrdersProperty.Name) OrElse propertyName.Equals(_StopDeliveriesProperty.Name)) Then
                If Not LicenseRights.ModuleRights.HasSalesOrders Then
                    Return False
                End If
            End If

            ' Code can be written only while it is empty or Nothing. A record created for an
            ' unknown code accepts one; a fetched record with code ABC does not.
            If propertyName.Equals(_CodeProperty.Name) Then
                Return String.IsNullOrEmpty(Me.Code)
            End If

            ' TaxStatus is open only while TaxCode is 0; for example, TaxCode 3 makes it
            ' read-only.
            If propertyName.Equals(_TaxStatusProperty.Name) Then
                Return (Me.TaxCode = 0)
            End If

            ' SalesLocation needs the inventory ledger maintenance right.
            If propertyName.Equals(_SalesLocationIdProperty.Name) Then
                If Not LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                    Return False
                End If
            End If

            ' All other properties, and those whose conditions above passed, defer to the base
            ' class.
            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " CSLA Framework Methods "


#Region " Shared Methods "

        ''' <summary>
        ''' The data portal looks the customer up by Code. An unknown code still returns an object,
        ''' built by DataPortal_Create with a new Id and no Code loaded.
        ''' </summary>
        Public Shared Function GetCustomer(ByVal Code As String) As CustomerImport
            Return DataPortal.Fetch(Of CustomerImport)(New SingleCriteria(Of CustomerImport, String)(Code))
        End Function


#End Region

#Region " Private Methods "

#Region " Data Access "

        ''' <summary>
        ''' Retrieves the requested customer details.
        ''' </summary>
        ''' <param name="criteria">Contains the Code of the record to be retrieved.</param>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustomerImport, String))

            ' The platform connection type is used. The Using blocks dispose the reader, command
            ' and manager in reverse order of opening.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' The query reads [dr].[CustomerExport], not the [dr].[Customer] table the
                    ' duplicate rule names. Only object names are formatted in; the code travels
                    ' as @Code.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Code", "[dr].[CustomerExport]", "Code")

                    cmd.Parameters.AddWithValue("@Code", criteria.Value)
                    ' Wrapping the reader in ExtendedSafeDataReader supplies the typed getters and
                    ' GetEnum used below.
                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Only the first matching row is read; if more than one row has the same
                        ' Code, the others are ignored.
                        If dr.Read Then
                            With dr

                                ' LoadProperty sets values without authorization or rule checks,
                                ' so a fetched record holds exactly what the row holds until rules
                                ' are run.
                                LoadProperty(_IdProperty, .GetInteger("CustomerId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_NameProperty, .GetString("Name"))
                                LoadProperty(_TradingNameProperty, .GetString("TradingName"))
                                LoadProperty(_SortCodeProperty, .GetInteger("SortCodeId"))
                                LoadProperty(_isActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_IsProspectiveProperty, .GetBoolean("IsProspective"))
                                LoadProperty(_StopOrdersProperty, .GetBoolean("StopOrders"))
                                LoadProperty(_StopDeliveriesProperty, .GetBoolean("StopDeliveries"))
                                LoadProperty(_StopInvoicesProperty, .GetBoolean("StopInvoices"))
                                LoadProperty(_StopJobsProperty, .GetBoolean("StopJobs"))
                                LoadProperty(_StopServiceProperty, .GetBoolean("StopService"))
                                LoadProperty(_CreditHoldReasonProperty, .GetString("CreditHoldReason"))
                                ' The CustomerGroupId column feeds the property imported as
                                ' @GroupId.
                                LoadProperty(_CustomerGroupProperty, .GetInteger("CustomerGroupId"))
                                LoadProperty(_CreditLimitProperty, .GetDecimal("CreditLimit"))
                                LoadProperty(_InterestRateProperty, .GetDecimal("InterestRate"))
                                LoadProperty(_TaxNumberProperty, .GetString("TaxNumber"))
                                LoadProperty(_RemarksProperty, .GetString("Remarks"))
                                LoadProperty(_notesProperty, .GetString("Notes"))
                                LoadProperty(_OutlookFolderProperty, .GetString("OutlookFolder"))
                                LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))
                                LoadProperty(_DeliveryInstructionsProperty, .GetString("DeliveryInstructions"))
                                LoadProperty(_WebSiteProperty, .GetString("Website"))
                                LoadProperty(_TerritoryProperty, .GetInteger("TerritoryId"))
                                LoadProperty(_IndustryProperty, .GetInteger("IndustryId"))
                                LoadProperty(_Telephone1Property, .GetString("Telephone1"))
                                LoadProperty(_Telephone2Property, .GetString("Telephone2"))
                                LoadProperty(_FaxProperty, .GetString("Fax"))
                                LoadProperty(_EmailProperty, .GetString("Email"))
                                LoadProperty(_PriceScaleCodeProperty, .GetInteger("PriceScaleId"))
                                LoadProperty(_TradingTermProperty, .GetInteger("TradingTermId"))
                                LoadProperty(_PromptPaymentDiscountProperty, .GetDecimal("PromptPaymentDiscount"))
                                LoadProperty(_PromptPaymentTextProperty, .GetString("PromptPaymentText"))
                                ' TaxStatus and AccountingMethod go through GetEnum, while the
                                ' withholding method is cast from an integer.
                                LoadProperty(_TaxStatusProperty, .GetEnum(Of CustomerTaxStatus)("TaxStatusId"))
                                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                                LoadProperty(_VoluntaryAmountWithheldUsedProperty, .GetBoolean("VoluntaryUsed"))
                                LoadProperty(_VoluntaryAmountWithheldRateProperty, .GetDecimal("VoluntaryRate"))
                                LoadProperty(_VoluntaryAmountWithheldMinimumThresholdProperty, .GetDecimal("VoluntaryMinimumThreshold"))
                                LoadProperty(_VoluntaryAmountWithheldMaximumThresholdProperty, .GetDecimal("VoluntaryMaximumThreshold"))
                                ' The integer column is cast directly to
                                ' WithholdingAmountWithheldMethod.
                                LoadProperty(_WithholdingAmountWithheldMethodProperty, CType(.GetInteger("WithholdingAmountWithheldMethodId"), WithholdingAmountWithheldMethod))
                                LoadProperty(_WithholdingAmountWithheldRateProperty, .GetDecimal("WithholdingRate"))
                                LoadProperty(_WithholdingAmountWithheldMinimumThresholdProperty, .GetDecimal("WithholdingMinimumThreshold"))
                                LoadProperty(_WithholdingAmountWithheldMaximumThresholdProperty, .GetDecimal("WithholdingMaximumThreshold"))
                                LoadProperty(_AccountingMethodProperty, .GetEnum(Of AccountingMethod)("AccountingMethodId"))
                                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                                LoadProperty(_SalesRepresentativeIdProperty, .GetInteger("SalesRepresentativeId"))
                                LoadProperty(_SalesLocationIdProperty, .GetInteger("SalesLocationId"))
                                LoadProperty(_ReferenceNumberRequiredProperty, .GetBoolean("ReferenceNumberRequired"))
                                ' This must follow the Id load above, because it passes the Id
                                ' property, which reads the value just loaded.
                                LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList("Customer", Id))
                                LoadProperty(_PostalStreetProperty, .GetString("PostalStreet"))
                                LoadProperty(_PostalSuburbProperty, .GetString("PostalSuburb"))
                                LoadProperty(_PostalStateProperty, .GetString("PostalState"))
                                LoadProperty(_PostalPostCodeProperty, .GetString("PostalPostCode"))
                                LoadProperty(_PostalCountryProperty, .GetString("PostalCountry"))
                                LoadProperty(_PhysicalStreetProperty, .GetString("PhysicalStreet"))
                                LoadProperty(_PhysicalSuburbProperty, .GetString("PhysicalSuburb"))
                                LoadProperty(_PhysicalStateProperty, .GetString("PhysicalState"))
                                LoadProperty(_PhysicalPostCodeProperty, .GetString("PhysicalPostCode"))
                                LoadProperty(_PhysicalCountryProperty, .GetString("PhysicalCountry"))
                                LoadProperty(_DeliveryStreetProperty, .GetString("DeliveryStreet"))
                                LoadProperty(_DeliverySuburbProperty, .GetString("DeliverySuburb"))
                                LoadProperty(_DeliveryStateProperty, .GetString("DeliveryState"))
                                LoadProperty(_DeliveryPostCodeProperty, .GetString("DeliveryPostCode"))
                                LoadProperty(_DeliveryCountryProperty, .GetString("DeliveryCountry"))
                                LoadProperty(_BankAccoutBankNameProperty, .GetString("BankAccountBankName"))
                                LoadProperty(_BankAccountBranchNameProperty, .GetString("BankAccountBranchName"))
                                LoadProperty(_BankAccountBankBranchNumberProperty, .GetString("BankAccountBankBranchNumber"))
                                LoadProperty(_BankAccountAccountNameProperty, .GetString("BankAccountAccountName"))
                                LoadProperty(_BankAccountAccountNumberProperty, .GetString("BankAccountAccountNumber"))
                                LoadProperty(_BankAccountPayeeReferenceProperty, .GetString("BankAccountPayeeReference"))
                                LoadProperty(_BankAccountIBANProperty, .GetString("IBAN"))
                                LoadProperty(_BankAccountSWIFTProperty, .GetString("SWIFT"))
                                ' Output methods are stored as text. Spaces are removed, the
                                ' remainder is parsed as a DocumentOutputMethod member name, and
                                ' the result is converted through Integer back to the enum. For
                                ' example, "A B" is parsed as "AB". Parse is case-sensitive here
                                ' and throws ArgumentException when nothing matches, which ends
                                ' the fetch.
                                LoadProperty(_SalesQuoteOutputMethodProperty, CType(CInt([Enum].Parse(GetType(DocumentOutputMethod), dr.GetString("SalesQuoteOutputMethod").Replace(" ", ""))), DocumentOutputMethod))
                                LoadProperty(_SalesOrderOutputMethodProperty, CType(CInt([Enum].Parse(GetType(DocumentOutputMethod), dr.GetString("SalesOrderOutputMethod").Replace(" ", ""))), DocumentOutputMethod))
                                LoadProperty(_SalesDeliveryOutputMethodProperty, CType(CInt([Enum].Parse(GetType(DocumentOutputMethod), dr.GetString("SalesDeliveryOutputMethod").Replace(" ", ""))), DocumentOutputMethod))
                                LoadProperty(_SalesInvoiceOutputMethodProperty, CType(CInt([Enum].Parse(GetType(DocumentOutputMethod), dr.GetString("SalesInvoiceOutputMethod").Replace(" ", ""))), DocumentOutputMethod))
                                LoadProperty(_SalesCreditOutputMethodProperty, CType(CInt([Enum].Parse(GetType(DocumentOutputMethod), dr.GetString("SalesCreditOutputMethod").Replace(" ", ""))), DocumentOutputMethod))
                                LoadProperty(_SalesReturnOutputMethodProperty, CType(CInt([Enum].Parse(GetType(DocumentOutputMethod), dr.GetString("SalesReturnOutputMethod").Replace(" ", ""))), DocumentOutputMethod))
                                LoadProperty(_PaymentOutputMethodProperty, CType(CInt([Enum].Parse(GetType(DocumentOutputMethod), dr.GetString("PaymentOutputMethod").Replace(" ", ""))), DocumentOutputMethod))
                                LoadProperty(_ReceiptOutputMethodProperty, CType(CInt([Enum].Parse(GetType(DocumentOutputMethod), dr.GetString("ReceiptOutputMethod").Replace(" ", ""))), DocumentOutputMethod))
                                LoadProperty(_JobCostedInvoiceOutputMethodProperty, CType(CInt([Enum].Parse(GetType(DocumentOutputMethod), dr.GetString("JobCostedInvoiceOutputMethod").Replace(" ", ""))), DocumentOutputMethod))
                                LoadProperty(_JobCreditOutputMethodProperty, CType(CInt([Enum].Parse(GetType(DocumentOutputMethod), dr.GetString("JobCreditOutputMethod").Replace(" ", ""))), DocumentOutputMethod))
                                LoadProperty(_JobEstimateOutputMethodProperty, CType(CInt([Enum].Parse(GetType(DocumentOutputMethod), dr.GetString("JobEstimateOutputMethod").Replace(" ", ""))), DocumentOutputMethod))
                                LoadProperty(_JobPreInvoiceOutputMethodProperty, CType(CInt([Enum].Parse(GetType(DocumentOutputMethod), dr.GetString("JobPreInvoiceOutputMethod").Replace(" ", ""))), DocumentOutputMethod))
                                LoadProperty(_ServiceQuoteOutputMethodProperty, CType(CInt([Enum].Parse(GetType(DocumentOutputMethod), dr.GetString("ServiceQuoteOutputMethod").Replace(" ", ""))), DocumentOutputMethod))
                                ' The alternate-account flags are loaded as stored. Their rules
                                ' run only when validation is triggered later.
                                LoadProperty(_DeliveryAccountRequiredProperty, .GetBoolean("DeliveryAccountRequired"))
                                LoadProperty(_InvoiceAccountRequiredProperty, .GetBoolean("InvoiceAccountRequired"))
                                LoadProperty(_HeadOfficeCodeProperty, .GetInteger("HeadOfficeId"))
                                ' The same HeadOfficeId column fills PreviousHeadOfficeCode, so
                                ' the first register update after a fetch removes and re-adds the
                                ' stored pair.
                                LoadProperty(_PreviousHeadOfficeCodeProperty, .GetInteger("HeadOfficeId"))

                                ' Audit values go straight into fields rather than through
                                ' LoadProperty.
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")

                            End With

                        Else

                            ' When no row matches, the object is initialised as new instead of
                            ' failing and rules are checked at once. The requested code is not
                            ' copied into Code, which therefore stays writable.
                            DataPortal_Create()
                            CheckRules()

                        End If
                    End Using

                End Using
            End Using

        End Sub

#End Region

        ''' <summary>
        ''' Sets the properties with their default values.
        ''' </summary>
        Private Overloads Sub DataPortal_Create()

            ' The Id comes from GetNextId rather than being left at 0.
            LoadProperty(_IdProperty, GetNextId)
            ' New records start active and not prospective.
            LoadProperty(_isActiveProperty, True)
            LoadProperty(_IsProspectiveProperty, False)

            'Defaults to False - Need them to NOT be Nothing, otherwise Null checks will fail
            LoadProperty(_StopOrdersProperty, False)
            LoadProperty(_StopDeliveriesProperty, False)
            LoadProperty(_StopInvoicesProperty, False)
            LoadProperty(_StopJobsProperty, False)
            LoadProperty(_StopServiceProperty, False)
            ' New records start as Taxable with TaxCode 0, which keeps TaxStatus writable under
            ' CanWriteProperty.
            LoadProperty(_TaxStatusProperty, CustomerTaxStatus.Taxable)
            LoadProperty(_TaxCodeProperty, 0)

            ' Trading term, prompt payment, price scale and interest defaults come from
            ' Defaults.DR; TradingTerm and PriceScaleCode are RequiredForNew fields.
            LoadProperty(_TradingTermProperty, Defaults.DR.TradingTerm)
            LoadProperty(_PromptPaymentDiscountProperty, Defaults.DR.PromptPaymentDiscount)
            LoadProperty(_PromptPaymentTextProperty, Defaults.DR.PromptPaymentText)
            LoadProperty(_PriceScaleCodeProperty, Defaults.DR.PriceScale)
            LoadProperty(_InterestRateProperty, Defaults.DR.InterestRate)
            ' CreditHoldReason starts as String.Empty.
            LoadProperty(Of String)(_CreditHoldReasonProperty, String.Empty)

            ' Voluntary withholding starts off with all three values at 0, the state in which
            ' CanWriteProperty locks them.
            LoadProperty(_VoluntaryAmountWithheldUsedProperty, False)
            LoadProperty(_VoluntaryAmountWithheldRateProperty, 0)
            LoadProperty(_VoluntaryAmountWithheldMinimumThresholdProperty, 0)
            LoadProperty(_VoluntaryAmountWithheldMaximumThresholdProperty, 0)

            ' The method comes from Defaults.DR, and the If below reads the property just loaded.
            LoadProperty(_WithholdingAmountWithheldMethodProperty, Defaults.DR.WithholdingAmountWithheldMethod)
            ' The rate and thresholds are filled only when the default method is not None; under
            ' None they stay unloaded and read-only.
            If WithholdingAmountWithheldMethod <> WithholdingAmountWithheldMethod.None Then
                LoadProperty(_WithholdingAmountWithheldRateProperty, Defaults.DR.WithholdingAmountWithheldRate)
                LoadProperty(_WithholdingAmountWithheldMinimumThresholdProperty, Defaults.DR.WithholdingAmountWithheldMinimumThreshold)
                LoadProperty(_WithholdingAmountWithheldMaximumThresholdProperty, Defaults.DR.WithholdingAmountWithheldMaximumThreshold)
            End If

            ' A new record's extended properties are requested with parent id 0, not with the Id
            ' from GetNextId.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList("Customer", 0))

            ' Base initialisation runs after these loads. MarkNew then flags the object as new,
            ' which CanWriteProperty consults through IsNew for IsProspective.
            MyBase.DataPortal_Create()
            Me.MarkNew()

        End Sub

#End Region

#End Region

#Region "ICustomerRules"

        ''' <summary>
        ''' The ICustomerRules members below forward to this class's own properties so rules
        ''' registered through the interface can read them.
        ''' </summary>
        Private ReadOnly Property ICustomerRules_IsActive As Boolean Implements ICustomerRules.IsActive
            Get
                Return Me.IsActive
            End Get
        End Property

        ''' <summary>
        ''' Each read calls DetailInfoCache with CustomerGroup. CheckHeadOfficeIsValid reads
        ''' Currency.Id from the result.
        ''' </summary>
        Private ReadOnly Property GroupDetails As CustomerGroupDetailInfo Implements ICustomerRules.GroupDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of CustomerGroupDetailInfo)(Me.CustomerGroup)
            End Get
        End Property

        ''' <summary>
        ''' The sales representative details are resolved from DetailInfoCache by the
        ''' SalesRepresentative id on each read.
        ''' </summary>
        Private ReadOnly Property SalesRepresentativeDetails As SalesRepresentativeDetailInfo Implements ICustomerRules.SalesRepresentativeDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of SalesRepresentativeDetailInfo)(Me.SalesRepresentative)
            End Get
        End Property

        ''' <summary>
        ''' The sales location details are resolved from DetailInfoCache by the SalesLocation id.
        ''' </summary>
        Private ReadOnly Property SalesLocationDetails As LocationDetailInfo Implements ICustomerRules.SalesLocationDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of LocationDetailInfo)(Me.SalesLocation)
            End Get
        End Property

        ''' <summary>
        ''' The analysis code details are resolved from DetailInfoCache by the AnalysisCode id.
        ''' </summary>
        Private ReadOnly Property AnalysisCodeDetails As AnalysisCodeDetailInfo Implements ICustomerRules.AnalysisCodeDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of AnalysisCodeDetailInfo)(Me.AnalysisCode)
            End Get
        End Property

        ''' <summary>
        ''' The tax code details are resolved from DetailInfoCache by TaxCode, which is 0 on a new
        ''' record.
        ''' </summary>
        Private ReadOnly Property TaxCodeDetails As TaxCodeDetailInfo Implements ICustomerRules.TaxCodeDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of TaxCodeDetailInfo)(Me.TaxCode)
            End Get
        End Property

        ''' <summary>
        ''' ICustomerRules.Code forwards to the public Code.
        ''' </summary>
        Private ReadOnly Property ICustomerRules_Code As String Implements ICustomerRules.Code
            Get
                Return Me.Code
            End Get
        End Property

        ''' <summary>
        ''' The postal and physical address parts are exposed through ICustomerRules; the delivery
        ''' set has no member here.
        ''' </summary>
        Private ReadOnly Property ICustomerRules_PostalStreet As String Implements ICustomerRules.PostalStreet
            Get
                Return Me.PostalStreet
            End Get
        End Property

        Private ReadOnly Property ICustomerRules_PostalSuburb As String Implements ICustomerRules.PostalSuburb
            Get
                Return Me.PostalSuburb
            End Get
        End Property

        Private ReadOnly Property ICustomerRules_PostalState As String Implements ICustomerRules.PostalState
            Get
                Return Me.PostalState
            End Get
        End Property

        Private ReadOnly Property ICustomerRules_PostalPostCode As String Implements ICustomerRules.PostalPostCode
            Get
                Return Me.PostalPostCode
            End Get
        End Property

        Private ReadOnly Property ICustomerRules_PostalCountry As String Implements ICustomerRules.PostalCountry
            Get
                Return Me.PostalCountry
            End Get
        End Property

        Private ReadOnly Property ICustomerRules_PhysicalStreet As String Implements ICustomerRules.PhysicalStreet
            Get
                Return Me.PhysicalStreet
            End Get
        End Property

        Private ReadOnly Property ICustomerRules_PhysicalSuburb As String Implements ICustomerRules.PhysicalSuburb
            Get
                Return Me.PhysicalSuburb
            End Get
        End Property

        Private ReadOnly Property ICustomerRules_PhysicalState As String Implements ICustomerRules.PhysicalState
            Get
                Return Me.PhysicalState
            End Get
        End Property

        Private ReadOnly Property ICustomerRules_PhysicalPostCode As String Implements ICustomerRules.PhysicalPostCode
            Get
                Return Me.PhysicalPostCode
            End Get
        End Property

        Private ReadOnly Property ICustomerRules_PhysicalCountry As String Implements ICustomerRules.PhysicalCountry
            Get
                Return Me.PhysicalCountry
            End Get
        End Property

        ''' <summary>
        ''' TaxStatus and TaxNumber are both forwarded so CheckTaxNumber can read them together.
        ''' </summary>
        Private ReadOnly Property ICustomerRules_TaxStatus As CustomerTaxStatus Implements ICustomerRules.TaxStatus
            Get
                Return Me.TaxStatus
            End Get
        End Property

        Private ReadOnly Property ICustomerRules_TaxNumber As String Implements ICustomerRules.TaxNumber
            Get
                Return Me.TaxNumber
            End Get
        End Property

        ''' <summary>
        ''' ICustomerRules.HeadOffice maps to HeadOfficeCode, which is 0 when no head office is set.
        ''' </summary>
        Private ReadOnly Property HeadOffice As Integer Implements ICustomerRules.HeadOffice
            Get
                Return Me.HeadOfficeCode
            End Get
        End Property


#End Region

    End Class

End Namespace
