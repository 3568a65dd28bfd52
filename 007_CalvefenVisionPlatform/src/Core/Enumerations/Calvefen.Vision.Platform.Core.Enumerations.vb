Option Strict On

Namespace Core.Enumerations

	#Region " BudgetType "

	''' <summary>
	''' Type of budget used financial or cash flow.
	''' Financial budgets are used on the income statements, balance sheets and
	''' statement of change in equity reports. While cash flow budgets are used for
	''' the cash flow statement and the projected bank balance.
	''' </summary>
	''' <objecttype>Budget</objecttype>
	''' <remarks></remarks>
	<Serializable()> _
	Public Enum BudgetType
		''' <summary>
		''' Values start at 1, so an unset BudgetType field holds 0, which is not a named member.
		''' </summary>
		<EnumDescription("Financial Budget"), EnumImage("BudgetFinancial")> FinancialBudget = 1
		<EnumDescription("Cashflow Budget"), EnumImage("BudgetCash")> CashBudget = 2
	End Enum

	#End Region

	#Region " CaseFileActionsLinkType "

	<Serializable()> _
	Public Enum CaseFileActionsLinkType
		''' <summary>
		''' None is 0, so an unset link type reads as None.
		''' </summary>
		None = 0
		Creation = 1
		Activity = 2
		Maintenance = 3
		Transaction = 4
	End Enum

	#End Region

	#Region " CaseFileActionsOrder "

	<Serializable()> _
	Public Enum CaseFileActionsOrder
		Ascending = 1
		Descending = 2
	End Enum

	#End Region

	#Region " CashbookTaxMethod "

	''' <summary>
	''' Indicates the tax information for a cashbook transaction
	''' </summary>
	''' <objecttype>Cashbook</objecttype>
	Public Enum CashbookTaxMethod
		''' <summary>
		''' Default is in brackets because it is a Visual Basic keyword. Default is 0, so an unset
		''' field reads as the transaction default.
		''' </summary>
		<EnumDescription("Transaction Default")> [Default] = 0
		<EnumDescription("Reverse Account")> Reversal = 1
	End Enum

	#End Region

	#Region " CashbookTransactionLineType "

	''' <summary>
	''' Describes the line type for a payment or receipt line.
	''' </summary>
	<Serializable()>
	Public Enum CashbookTransactionLineType
		''' <summary>
		''' GL is 0, so an unassigned line type reads as GL rather than as no type at all.
		''' </summary>
		GL = 0
		DR = 1
		CR = 2
		JC = 3
		SPLIT = 4
	End Enum

	#End Region

	#Region " CeilingType"

	Public Enum CeilingType
		''' <summary>
		''' None is 0, so an unset ceiling type reads as None.
		''' </summary>
		None = 0
		Percentage = 1
		Value = 2
	End Enum

	#End Region ' /#Region " CeilingType "

	#Region " CommissionMethod "

	''' <summary>
	''' The commission for sales representatives can be done using percentage based
	''' commissions or profit based commissions.  If based on net profit, then the rep
	''' will recieve a percentage of the net profit on a transaction line. If based on
	''' turnover, then the rep will recieve a percentage of the invoice total before tax.
	''' </summary>
	''' <objecttype>Customer</objecttype>
	Public Enum CommissionMethod
		''' <summary>
		''' OnTurnOver is 0, so an unset field gives turnover-based commission.
		''' </summary>
		<EnumDescription("A Percentage Of Turnover")> OnTurnOver = 0
		<EnumDescription("A Percentage Of Net Profit")> OnProfit = 1
	End Enum

	#End Region

	#Region " CompanyDecimalSeparator "

	''' <summary>
	''' Determines the decimal separator to be used for this company in the
	''' applications detailed display of numbers.
	''' </summary>
	''' <objecttype>Company</objecttype>
	Public Enum CompanyDecimalSeparator
		''' <summary>
		''' Each description is the separator text itself, not a label. Empty and Space differ only
		''' by one blank versus two in that text, so trimming the description makes them equal.
		''' </summary>
		<EnumDescription(".")> Dot = 0
		<EnumDescription(" ")> [Empty] = 1
		<EnumDescription("  ")> Space = 2
		<EnumDescription(",")> Comma = 3
		<EnumDescription("/")> Slash = 4
	End Enum

	#End Region

	#Region " CompanyDecimals "

	''' <summary>
	''' Determines the number of decimals to be shown for this company
	''' in the applications detailed display of numbers.
	''' </summary>
	''' <objecttype>Company</objecttype>
	Public Enum CompanyDecimals
		''' <summary>
		''' Each value equals the number of decimal places, so a cast to Integer gives the digit
		''' count. For example, Two gives 2.
		''' </summary>
		None = 0
		One = 1
		Two = 2
		Three = 3
	End Enum

	#End Region

	#Region " CompanyThousandsSeparator "

	''' <summary>
	''' Determines the thousands separator to be used for this company
	''' in the applications detailed display of numbers.
	''' </summary>
	''' <objecttype>Company</objecttype>
	Public Enum CompanyThousandsSeparator
		''' <summary>
		''' Empty and Space have the same one-blank description, so only the numeric value tells
		''' them apart. Comma is 0 here but 3 in CompanyDecimalSeparator; the two enums do not share
		''' numbering.
		''' </summary>
		<EnumDescription(",")> Comma = 0
		<EnumDescription(" ")> [Empty] = 1
		<EnumDescription(" ")> Space = 2
		<EnumDescription("/")> Slash = 3
	End Enum

	#End Region

	#Region " ComponentItemType "
	''' <summary>
	''' NormalItem is 0, the value an unset component item type takes.
	''' </summary>
	Public Enum ComponentItemType
		NormalItem = 0
		LabourItem = 1
		OverheadCost = 2
	End Enum
	#End Region

	#Region " ContractChargeType "

	<Serializable()>
	Public Enum ContractChargeType
		''' <summary>
		''' ContractChargeType numbers Discount 1 and Price 2. SpecialPriceTableType numbers them 0
		''' and 1, so the two cannot be cast into each other.
		''' </summary>
		Discount = 1
		Price = 2
		PriceScale = 3
	End Enum

	#End Region

	#Region " ContractProductType "

	''' <summary>
	''' The options for the product type that invoices using a contract.
	''' </summary>
	''' <objecttype>Contract</objecttype>
	<Serializable()>
	Public Enum ContractProductType
		Product = 1
		[Group] = 2
		SortCode = 3
	End Enum

	#End Region

	#Region " CurrencyValuationMethod "

	''' <summary>
	''' Buy is 0, so an unset valuation method reads as Buy.
	''' </summary>
	Public Enum CurrencyValuationMethod
		<EnumDescription("Buy")> Buy = 0
		<EnumDescription("Sell")> Sell = 1
		<EnumDescription("Average")> Average = 2
		<EnumDescription("CustomExchangeRate")> CustomExchangeRate = 3
	End Enum

	#End Region

	#Region " CustomGridType "

	''' <summary>
	''' Each value equals the ObjectType member of the same name (Account 101, Customer 201, Job
	''' 501). Activity is the exception: its 801 is ObjectType.Remark.
	''' </summary>
	Public Enum CustomGridType
		<EnumDescription("Account"), EnumImage("GL_Account")> Account = 101
		<EnumDescription("Project"), EnumImage("GL_Project")> Project = 102
		<EnumDescription("Customer"), EnumImage("DR_Customer")> Customer = 201
		<EnumDescription("Supplier"), EnumImage("CR_Supplier")> Supplier = 301
		<EnumDescription("Product"), EnumImage("IC_Product")> Product = 401
		<EnumDescription("Location"), EnumImage("IC_Location")> Location = 404
		<EnumDescription("Assembly"), EnumImage("IC_Assembly")> Assembly = 407
		<EnumDescription("Structured Product"), EnumImage("IC_StructuredProduct")> StructuredProduct = 412
		<EnumDescription("Job"), EnumImage("JS_Job")> Job = 501
		<EnumDescription("Fixed Asset"), EnumImage("FA_FixedAsset")> FixedAsset = 705
		<EnumDescription("Insurance"), EnumImage("FA_Insurance")> Insurance = 711
		<EnumDescription("Activity"), EnumImage("SM_Activity")> Activity = 801
		<EnumDescription("CaseFile"), EnumImage("SM_Case")> CaseFile = 806
		<EnumDescription("Lead"), EnumImage("SM_Lead")> Lead = 813
		<EnumDescription("Opportunity"), EnumImage("SM_Opportunity")> Opportunity = 814
		''' <summary>
		''' Campaign (812) sits out of numeric order. The explicit values count, not the position.
		''' </summary>
		<EnumDescription("Campaign"), EnumImage("SM_Campaign")> Campaign = 812
		<EnumDescription("Service Item"), EnumImage("SV_ServiceItem")> ServiceItem = 901
		<EnumDescription("Service Request"), EnumImage("SV_ServiceRequest")> ServiceRequest = 907
		<EnumDescription("Service Model"), EnumImage("SV_ServiceModel")> ServiceModel = 906
	End Enum

	#End Region

	#Region " CustomerTaxStatus "

	''' <summary>
	''' Describes the tax status for the customer.
	''' </summary>
	''' <remarks>
	''' Values must match Sale.TaxStatus
	''' </remarks>
	''' <objecttype>Customer</objecttype>
	Public Enum CustomerTaxStatus
		''' <summary>
		''' Taxable 1 and NonTaxable 3 match SupplierTaxStatus. Export 2 exists only on the customer
		''' side, and the supplier side has Import at 4.
		''' </summary>
		<EnumDescription("Taxable")> Taxable = 1
		<EnumDescription("Export")> [Export] = 2
		<EnumDescription("Non Taxable")> NonTaxable = 3
	End Enum

	#End Region

	#Region " CustomerType "

	Public Enum CustomerType
		''' <summary>
		''' Default is 0, the value an unset customer type holds.
		''' </summary>
		[Default] = 0
		Order = 1
		Delivery = 2
		Invoice = 3
	End Enum

	#End Region

	#Region " DatabaseCountry "

	Public Enum DatabaseCountry
		''' <summary>
		''' NotSpecified is 0, the unset value. The countries run 1 to 15 with no gaps.
		''' </summary>
		NotSpecified = 0
		Australia = 1
		Fiji = 2
		Ireland = 3
		NewZealand = 4
		PapuaNewGuinea = 5
		SouthAfrica = 6
		UnitedKingdom = 7
		Singapore = 8
		Malaysia = 9
		[UnitedArabEmirates] = 10
		Bahrain = 11
		Kuwait = 12
		Oman = 13
		Qatar = 14
		[SaudiArabia] = 15
	End Enum

	#End Region

	#Region " DateChoice "

	Public Enum DateChoice
		''' <summary>
		''' LastMonth is 0, so an unset choice means last month, not Custom.
		''' </summary>
		<EnumDescription("Last Month")> LastMonth = 0
		<EnumDescription("Last Quarter")> LastQuarter = 1
		<EnumDescription("Last Year")> LastYear = 2
		<EnumDescription("Last 3 Years")> LastThreeYears = 3
		<EnumDescription("Custom")> Custom = 4
	End Enum

	#End Region

	#Region " DaysOfWeek "

	Public Enum DaysOfWeek
		''' <summary>
		''' Monday to Saturday copy System.DayOfWeek, giving 1 to 6. Sunday is 7 here, while
		''' System.DayOfWeek.Sunday is 0. A plain cast from System.DayOfWeek therefore works for
		''' every day but Sunday, which yields 0, a value no member holds.
		''' </summary>
		Monday = System.DayOfWeek.Monday
		Tuesday = System.DayOfWeek.Tuesday
		Wednesday = System.DayOfWeek.Wednesday
		Thursday = System.DayOfWeek.Thursday
		Friday = System.DayOfWeek.Friday
		Saturday = System.DayOfWeek.Saturday
		Sunday = 7
	End Enum

	#End Region

	#Region " DepreciationFrequency "

	Public Enum DepreciationFrequency
		''' <summary>
		''' NotApplicable is 0, so an unset frequency reads as not applicable.
		''' </summary>
		NotApplicable = 0
		Yearly = 1
		Monthly = 2
		Daily = 3
	End Enum

	#End Region

	#Region " DepreciationMethodType "

	''' <summary>
	''' Defines the depreciation method.
	''' </summary>
	''' <objecttype>DepreciationMethod</objecttype>
	<Serializable()> _
		Public Enum DepreciationMethodType

		''' <summary>
		''' Custom is 0, so an unset method type reads as Custom rather than as one of the named
		''' methods.
		''' </summary>
		<EnumDescription("Custom")> _
		Custom = 0

		<EnumDescription("Straight Line")> _
		StraightLine = 1

		<EnumDescription("Declining Balance")> _
		DecliningBalance = 2

		<EnumDescription("Double Declining Balance")> _
		DoubleDecliningBalance = 3

		<EnumDescription("Immediate Write Off")> _
		ImmediateWriteOff = 4

		<EnumDescription("Units Of Production")> _
		UnitsOfProduction = 5

		<EnumDescription("Sum Of Year Digits")> _
		SumOfYearDigits = 6

		<EnumDescription("Manual Depreciation")> _
		ManualDepreciation = 7

		''' <summary>
		''' NoDepreciation is 8, not 0, so an unset value never means no depreciation.
		''' </summary>
		<EnumDescription("No Depreciation")> _
		NoDepreciation = 8

	End Enum

	#End Region

	#Region " DocumentOutputMethod "

	Public Enum DocumentOutputMethod
		''' <summary>
		''' None is 0, so an unset output method does nothing until a method is chosen.
		''' </summary>
		None = 0
		Print = 1
		PrintPreview = 2
		Email = 3
		EmailPreview = 4
	End Enum

	#End Region

	#Region " EmailType "

	''' <summary>
	''' Describes the types of emails.
	''' </summary>
	''' <remarks>
	''' This does not drive application or company level settings.
	''' </remarks>
	<Serializable()> _
	Public Enum EmailType
		''' <summary>
		''' Values start at 1; no member has 0.
		''' </summary>
		<EnumDescription("SMTP")> _
		SMTP = 1
		<EnumDescription("Outlook")> _
		Outlook = 2
		<EnumDescription("Exchange")> _
		Exchange = 3
		<EnumDescription("Office365")> _
		Office365 = 4
	End Enum

	#End Region

	#Region " EndOfLineCharacter "

	''' <summary>
	''' Describes the character to use for detecting the end of line when importing text files.
	''' </summary>
	<Serializable()> _
	Public Enum EndOfLineCharacter
		''' <summary>
		''' None is 1, not 0. An unset field holds 0, which is not None.
		''' </summary>
		None = 1
		CarriageReturnAndLineFeed = 2
		CarriageReturnOnly = 3
		LineFeedOnly = 4
		Semicolon = 5
	End Enum

	#End Region

	#Region " ExcludeObjectsOther "

	<Serializable()> _
	Public Enum ExcludeObjectsOther
		CaseFile = 1
		Activity = 2
		Sale = 3
	End Enum

	#End Region

	#Region " ExpiryMethod "

	''' <summary>
	''' Describes what expiry methods are available.
	''' </summary>
	''' <objecttype>PeriodicBill</objecttype>
	Public Enum ExpiryMethod
		''' <summary>
		''' Never is 0, so an unset expiry method never expires.
		''' </summary>
		<EnumDescription("Never")> Never = 0
		<EnumDescription("Expiry Date")> ExpiryDate = 1
		<EnumDescription("Occurences")> Occurrences = 2
	End Enum

	#End Region

	#Region " ExternalApplicationType "

	Public Enum ExternalApplicationType
		<EnumDescription("Application")> Application = 1
		<EnumDescription("Breakpoint")> Breakpoint = 2
		<EnumDescription("Website")> Website = 3
		<EnumDescription("Application (x86)")> ApplicationX86 = 4
	End Enum

	#End Region

	#Region " FileTypes "

	Public Enum FileTypes
		''' <summary>
		''' PDF is 0, so an unset file type reads as PDF.
		''' </summary>
		PDF = 0
		Excel = 1
		Word = 2
		RTF = 3
		Text = 4
		HTML = 5
	End Enum

	#End Region

	#Region " FinancialPeriodAndDateChoice "

	Public Enum FinancialPeriodAndDateChoice
		''' <summary>
		''' CurrentPeriod is 0, so an unset choice reads as the current period.
		''' </summary>
		CurrentPeriod = 0
		CurrentYear = 1
		LastPeriod = 2
		LastYear = 3
		NextPeriod = 4
		Custom = 5
	End Enum

	#End Region

	#Region " FixedAssetPostingMethod "

	<Serializable()> _
	Public Enum FixedAssetPostingMethod
		''' <summary>
		''' Acquisition is 0. IPostFATransactionLine carries this setting as a plain Integer.
		''' </summary>
		<EnumDescription("Acquisition")> _
		<EnumImage("FixedAssetPostMethodAcquisition")> _
		Acquisition = 0

		<EnumDescription("Depreciation")> _
		<EnumImage("FixedAssetPostMethodDepreciation")> _
		Depreciation = 1

		<EnumDescription("Appreciation")> _
		<EnumImage("FixedAssetPostMethodAppreciation")> _
		Appreciation = 2

		<EnumDescription("Write Down")> _
		<EnumImage("FixedAssetPostMethodWriteDown")> _
		WriteDown = 3

		<EnumDescription("Disposal")> _
		<EnumImage("FixedAssetPostMethodDisposal")> _
		Disposal = 4

		<EnumDescription("GainLoss")> _
		<EnumImage("FixedAssetPostMethodGainLoss")> _
		GainLoss = 5
	End Enum

	#End Region

	#Region " HeadBranchOfficeSetting "
	''' <summary>
	''' Values correspond to PDS.Objects.HeadBranchOfficeSetting
	''' </summary>
	''' <remarks></remarks>
	<Serializable()> _
	Public Enum HeadBranchOfficeSetting
		''' <summary>
		''' In every entry, the second EnumDescription argument equals the member's own value.
		''' </summary>
		<EnumDescription("Default", 0)> [Default] = 0
		<EnumDescription("I - Invoice to Self", 1)> Invoice = 1
		<EnumDescription("M - Branch Transaction", 2)> Branch = 2
		<EnumDescription("B - Both Invoice and Branch", 3)> Both = 3
	End Enum
	#End Region

	#Region " IncludedPictureType "

	''' <summary>
	''' Indicates pictures to include when dispatching reminders.
	''' </summary>
	Public Enum IncludedPictureType
		''' <summary>
		''' None is 1 and Default is 2; 0 is not a member.
		''' </summary>
		None = 1
		[Default] = 2
		All = 3
	End Enum

	#End Region

	#Region " InventoryCostingMethod "

	<Serializable()> _
	Public Enum InventoryCostingMethod
		''' <summary>
		''' Average and Standard are 1 and 2, as in MarkupCostingMethod. From 3 on, the two enums
		''' part: 3 is FIFO here and LastPurchase there.
		''' </summary>
		<EnumDescription("By Average")> _
		Average = 1

		<EnumDescription("By Standard")> _
		Standard = 2

		<EnumDescription("By FIFO")> _
		FIFO = 3

		<EnumDescription("By LIFO")> _
		LIFO = 4

		<EnumDescription("By Serial")> _
		Serial = 5
	End Enum

	#End Region

	#Region " InventoryPostByMethod "

	''' <summary>
	''' Flags with ProductGroup 1 and Location 2, so 3 means posting by both. No member names 0.
	''' </summary>
	<Serializable(), Flags> _
	Public Enum InventoryPostByMethod
		<EnumDescription("Product Group")> _
		ProductGroup = 1

		<EnumDescription("Location")> _
		Location = 2
	End Enum

	#End Region

	#Region " JobAppointmentType "

	Public Enum JobAppointmentType
		''' <summary>
		''' None is 0, so an unset appointment type reads as None.
		''' </summary>
		<EnumDescription("None")> None = 0
		<EnumDescription("All")> All = 1
		<EnumDescription("Individual")> Individual = 2
		<EnumDescription("Group")> Group = 3
		<EnumDescription("Sort Code")> SortCode = 4
		<EnumDescription("Project")> Project = 5
	End Enum

	#End Region

	#Region " JobEstimateStatus "

	<Serializable()>
	Public Enum JobEstimateStatus
		''' <summary>
		''' Accepted 1, Rejected 2 and Pending 3 match SalesQuoteStatus and ServiceQuoteStatus
		''' number for number.
		''' </summary>
		Accepted = 1
		Rejected = 2
		Pending = 3
	End Enum

	#End Region

	#Region " JobInvoicingMethod "

	''' <summary>
	''' The options for the costing and income methods for jobs.
	''' </summary>
	''' <objecttype>Job</objecttype>
	Public Enum JobInvoicingMethod
		''' <summary>
		''' NotApplicable is 0, the unset value.
		''' </summary>
		NotApplicable = 0
		Fixed = 1
		[CostPlus] = 2
		Estimate = 3
	End Enum

	#End Region

	#Region " JobLineType "
	Public Enum JobLineType
		''' <summary>
		''' Values 4 and 6 are not used. LB is 2 here but 1 in ServiceLineType, so the codes do not
		''' share numbers across enums.
		''' </summary>
		<EnumDescription("General Ledger")> GL = 1
		<EnumDescription("Labour")> LB = 2
		<EnumDescription("Inventory Issue")> IC = 3
		<EnumDescription("Clearing")> CR = 5
		<EnumDescription("Budget")> CB = 7
	End Enum
	#End Region

	#Region " JobPostbyMethod "

	''' <summary>
	''' Flags with powers of two, so any mix of the three has its own value. All three together make
	''' 7.
	''' </summary>
	<Serializable(), Flags()> _
	Public Enum JobPostByMethod
		<EnumDescription("Job Group")> _
		JobGroup = 1

		<EnumDescription("Stage")> _
		Stage = 2

		<EnumDescription("Cost Centre")> _
		CostCentre = 4
	End Enum

	#End Region

	#Region " LabourRateFilterType "

	''' <summary>
	''' Flags, with All (3) equal to Job Or Service. HasFlag(All) is true only when both bits are
	''' set.
	''' </summary>
	<Serializable, Flags>
	Public Enum LabourRateFilterType
		None = 0
		Job = 1
		Service = 2
		All = 3
	End Enum

	#End Region

	#Region " LandedCostCalculationMethod "

	<Serializable()> _
	Public Enum LandedCostCalculationMethod
		''' <summary>
		''' None is 0, so an unset method means no landed costing.
		''' </summary>
		<EnumDescription("No Costing")> None = 0
		<EnumDescription("By Unit Quantity")> Quantity = 1
		<EnumDescription("By Line Value")> Value = 2
		<EnumDescription("By Product Weight")> Weight = 3
		<EnumDescription("By Product Volume")> Volume = 4
	End Enum

	#End Region

	#Region " LedgerType "

	Public Enum LedgerType
		''' <summary>
		''' GeneralLedger is 0, so an unset ledger type reads as the general ledger.
		''' </summary>
		GeneralLedger = 0
		DebtorLedger = 1
		CreditorLedger = 2
		InventoryLedger = 3
		JobLedger = 4
		FixedAssetLedger = 5
		ServiceLedger = 6
	End Enum

	#End Region

	#Region " ManufactureWastageType "

	<Serializable()>
	Public Enum ManufactureWastageType
		''' <summary>
		''' Components is 0, the unset value.
		''' </summary>
		<EnumDescription("Components")>
		Components = 0

		<EnumDescription("Finished Product")>
		FinishedProduct = 1
	End Enum

	#End Region

	#Region " ManufactureWorkOrderStatus "

	''' <summary>
	''' The options for the status of a Work Order, this is a view only field.
	''' </summary>
	''' <objecttype>ManufactureWorkOrderStatus</objecttype>
	<Serializable()>
	Public Enum ManufactureWorkOrderStatus
		''' <summary>
		''' Queued is 0, so a new, unset status reads as Queued. The member ProcessReady is shown as
		''' "Production Ready".
		''' </summary>
		<EnumDescription("Queued")> Queued = 0
		<EnumDescription("Production Ready")> ProcessReady = 1
		<EnumDescription("Quality Assurance Ready")> QualityAssuranceReady = 2
		<EnumDescription("Complete")> Complete = 3
	End Enum

	#End Region

	#Region " MarkupCostingMethod "

	<Serializable()> _
	Public Enum MarkupCostingMethod
		''' <summary>
		''' Average 1 and Standard 2 match InventoryCostingMethod. Values 3 to 5 mean other things
		''' here.
		''' </summary>
		<EnumDescription("Average")> _
		Average = 1

		<EnumDescription("Standard")> _
		Standard = 2

		<EnumDescription("LastPurchase")> _
		LastPurchase = 3

		<EnumDescription("MinimumPurchase")> _
		MinimumPurchase = 4

		<EnumDescription("MaximumPurchase")> _
		MaximumPurchase = 5

	End Enum

	#End Region

	#Region " SeverityLevel "
	''' <summary>
	''' Represents available levels of severity
	''' </summary>
	<Serializable()>
	Public Enum MicrosoftApplicationInsightsDataContractsSeverityLevel
		''' <summary>
		''' Debugging trace information.
		''' </summary>
		[Verbose] = 0
		''' <summary>
		''' Informational message.
		''' </summary>
		Information = 1
		''' <summary>
		''' Warning message.
		''' </summary>
		Warning = 2
		''' <summary>
		''' Error message.
		''' </summary>
		[Error] = 3
		''' <summary>
		''' Critical error message.
		''' </summary>
		Critical = 4
	End Enum
	#End Region

	#Region " MinimumInventoryMarkupMethod "

	<Serializable()> _
		Public Enum MinimumInventoryMarkupMethod

		''' <summary>
		''' No member has 0. The values rise from never enforcing (1) to always enforcing (4).
		''' </summary>
		<EnumDescription("Never Enforce")> _
		NeverEnforce = 1

		<EnumDescription("Warn Only")> _
		WarnOnly = 2

		<EnumDescription("Security Enforce")> _
		SecurityEnforce = 3

		<EnumDescription("Always Enforce")> _
		AlwaysEnforce = 4

	End Enum

	#End Region

	#Region " NoteType "

	''' <summary>
	''' The object that the note applies to
	''' </summary>
	<Serializable>
	Public Enum NoteType
		''' <summary>
		''' Values 0 to 11 match ReminderType name for name. ReminderType adds ServiceModel as 12.
		''' </summary>
		None = 0
		Customer = 1
		Supplier = 2
		GeneralLedger = 3
		Product = 4
		Job = 5
		StructuredProduct = 6
		Project = 7
		FixedAsset = 8
		Insurance = 9
		ServiceItem = 10
		Campaign = 11
	End Enum

	#End Region

	#Region " ObjectType "

	<Serializable()> _
	Public Enum ObjectType
		''' <summary>
		''' None is 1, not 0. Shared objects use 2 to 39, and each module below takes its own block
		''' of a hundred.
		''' </summary>
		None = 1
		TaxCode = 2
		Currency = 3
		Status = 4
		Priority = 5
		AnalysisCode = 6
		SortCode = 7
		TradingTerm = 8
		ExportTemplate = 9
		Schedule = 10
		Company = 11
		CustomReport = 12
		ReportSet = 13
		Note = 14
		Reminder = 15
		CustomFieldTemplate = 16
		EmailTemplate = 17
		ApplicationLog = 18
		ImportTemplate = 19
		Defaults = 20
		ExternalApplication = 21
		CustomSearch = 22
		CustomGrid = 23
		CustomPivot = 24
		CustomEnquiry = 25
		User = 26
		Role = 27
		CustomField = 28
		DocumentCategory = 29
		Staff = 30
		StaffType = 31
		LabourRate = 32
		CustomInformationPanel = 33
		Contract = 34
		ContractType = 35
		CustomScheduler = 36
		SchedulerAppointment = 37
		CustomDashboard = 38
		DeliveryMethod = 39

		' General Ledger
		Account = 101
		Project = 102
		StandingJournal = 103
		TaxYear = 104
		TaxBoxAssignment = 105
		FinancialYear = 106
		Periods = 107
		Segment = 108
		SegmentLevel = 109
		AccountSettings = 110

		' Debtors
		Customer = 201
		CustomerGroup = 202
		Territory = 203
		Industry = 204
		SalesRepresentative = 205
		SpecialPrice = 206
		PeriodicBill = 207
		SalesTemplate = 208

		' Creditors
		Supplier = 301
		SupplierGroup = 302
		PurchaseTemplate = 303
		ApprovalGroup = 304
		SupplierSpecialPrice = 306

		' Inventory
		Product = 401
		ProductGroup = 402
		PriceScale = 403
		Location = 404
		UnitOfMeasure = 405
		Stocktake = 406
		Assembly = 407
		StructureType = 408
		''' <summary>
		''' Structure is in brackets because it is a Visual Basic keyword. Value 409 is skipped.
		''' </summary>
		[Structure] = 410
		ProductStructure = 411
		StructuredProduct = 412

		' JobCosting
		Job = 501
		JobGroup = 502
		Stage = 504
		JobEstimateTemplate = 507
		CostCentre = 508
		JobTemplate = 509
		RetentionPolicy = 510
		JobBudget = 511
		CostCategory = 512

		' Cashbook
		CashbookTemplate = 601

		' Fixed Assets
		AssetCondition = 701
		AssetType = 702
		DepreciationBook = 703
		DepreciationMethod = 704
		FixedAsset = 705
		FixedAssetGroup = 706
		FixedAssetLocation = 707
		InsuranceType = 708
		MaintenanceType = 709
		PropertyType = 710
		Insurance = 711
		Custodian = 712

		' Contact Management
		ActivityCategory = 800
		''' <summary>
		''' The contact management block starts at 800 with ActivityCategory. Remark holds 801.
		''' </summary>
		Remark = 801
		Email = 802
		PhoneCall = 803
		Task = 804
		CaseFileCategory = 805
		CaseFile = 806
		ContactManagementTemplate = 807
		SalesCategory = 808
		SalesStage = 809
		SalesProcess = 810
		SalesSource = 811
		Campaign = 812
		Lead = 813
		Opportunity = 814
		CaseFileSubCategory = 815

		' Service
		ServiceItem = 901
		ServiceGroup = 902
		Area = 903
		Department = 904
		RequestType = 905
		ServiceModel = 906
		ServiceRequest = 907
		Meter = 908
		RequestTemplate = 909
		ServiceActionTemplate = 910

	End Enum

	#End Region

	#Region " OffsetMethod "

	<Serializable()> _
	Public Enum OffsetMethod
		''' <summary>
		''' ByOffset is 0, the unset value.
		''' </summary>
		<EnumDescription("By Offset")> ByOffset = 0
		<EnumDescription("By Transaction")> ByTransaction = 1
	End Enum

	#End Region

	#Region " OpenStatus "

	Public Enum OpenStatus
		NotStarted = 1
		InProgress = 2
		Closed = 3
	End Enum

	#End Region

	#Region " OutputType "

	<Serializable()> _
	Public Enum OutputType
		''' <summary>
		''' Printer is 0, so an unset output type reads as Printer.
		''' </summary>
		<EnumDescription("Printer")> _
		Printer = 0

		<EnumDescription("File")> _
		File = 1

		<EnumDescription("Email")> _
		Email = 2
	End Enum

	#End Region

	#Region " PartyType "

	<Serializable()> _
	Public Enum PartyType
		''' <summary>
		''' None is -1 so that Customer can be 0. An unset field therefore reads as Customer, not
		''' None.
		''' </summary>
		None = -1
		Customer = 0
		Supplier = 1
		Job = 2
		ServiceRequest = 3
	End Enum

	#End Region

	#Region " PayProcessDefaultAccountType "

	Public Enum PayProcessDefaultAccountType
		Unknown = 0
		Cash = 1
		Cheque = 2
		Credit = 3
		EFTPOS = 4
		Other = 5
		Account = 6
		GiftCard = 7
		Deposit = 8
	End Enum

	#End Region

	#Region " PricingMethod "

	<Serializable()>
	Public Enum PricingMethod
		''' <summary>
		''' Values start at 1, so an unset pricing method is not a named member.
		''' </summary>
		System = 1
		SpecialPrice = 2
		[Custom] = 3
		Template = 4
		Contract = 5
	End Enum

	#End Region

	#Region " PriorityFilterType "

	<Serializable>
	Public Enum PriorityFilterType
		None = 0
		Job = 1
		CaseFile = 2
		Activity = 3
		Service = 4
		Manufacturing = 5
	End Enum

	#End Region

	#Region " ProductDecisionMode "

	<Serializable()>
	Public Enum ProductDecisionMode
		Associate = 1
		Alternate = 2
		Search = 3
	End Enum

	#End Region

	#Region " PurchaseLineType "

	''' <summary>
	''' Describes the line type for supplier transactions.
	''' </summary>
	<Serializable()>
	Public Enum PurchaseLineType
		''' <summary>
		''' GL, IC and JC share their numbers with SalesLineType, but SV (6 here, 4 there) and SP (7
		''' here, 5 there) do not. A line type cannot be cast between the two enums.
		''' </summary>
		<EnumDescription("General Ledger")> GL = 1
		<EnumDescription("Inventory Control")> IC = 2
		<EnumDescription("Job Costing Goods")> JC = 3
		<EnumDescription("Job Costing Labour")> JS = 4
		<EnumDescription("Fixed Asset")> FA = 5
		<EnumDescription("Service")> SV = 6
		<EnumDescription("Special Supply")> SP = 7
	End Enum

	#End Region

	#Region " PurchaseRequisitionStatus "

	''' <summary>
	''' Defines the available statuses for a purchase requisition.
	''' </summary>
	''' <objecttype>PurchaseRequisition</objecttype>
	Public Enum PurchaseRequisitionStatus
		<EnumDescription("Open")> Open = 1
		<EnumDescription("Awaiting Approval")> AwaitingApproval = 2
		<EnumDescription("Approved")> Approved = 3
		<EnumDescription("Rejected")> Rejected = 4
		<EnumDescription("Completed")> Completed = 5
	End Enum

	#End Region

	#Region " ReminderType "

	''' <summary>
	''' The object that the reminder applies to.
	''' </summary>
	<Serializable()>
	Public Enum ReminderType
		None = 0
		Customer = 1
		Supplier = 2
		GeneralLedger = 3
		Product = 4
		Job = 5
		StructuredProduct = 6
		Project = 7
		FixedAsset = 8
		Insurance = 9
		ServiceItem = 10
		Campaign = 11
		ServiceModel = 12
	End Enum

	#End Region

	#Region " ReportGroup "

	Public Enum ReportGroup
		''' <summary>
		''' Common is 0 here, but the matching ReportIcon is 14, so no single formula maps a group
		''' to its icon.
		''' </summary>
		Common = 0
		GeneralLedger = 1
		Creditors = 2
		Debtors = 3
		Inventory = 4
		Jobs = 5
		FixedAssets = 6
		CRM = 7
		Service = 8
	End Enum

	#End Region

	#Region " ReportIcon "

	''' <summary>
	''' Describes the icon to use for a report group.
	''' </summary>
	Public Enum ReportIcon
		''' <summary>
		''' Each enabled icon has an even value, and its Disabled form is the next number. For
		''' example, Debtor is 4 and DebtorDisabled is 5.
		''' </summary>
		GeneralLedger = 0
		GeneralLedgerDisabled = 1
		Creditor = 2
		CreditorDisabled = 3
		Debtor = 4
		DebtorDisabled = 5
		Inventory = 6
		InventoryDisabled = 7
		JobCosting = 8
		JobCostingDisabled = 9
		FixedAssets = 10
		FixedAssetsDisabled = 11
		ContactManagement = 12
		ContactManagementDisabled = 13
		Common = 14
		CommonDisabled = 15
		Service = 16
		ServiceDisabled = 17
	End Enum

	#End Region

	#Region " SaleStatus "

	<Serializable()>
	Public Enum SaleStatus
		OpenLead = 1
		ClosedLead = 2
		OpenOpportunity = 3
		WonOpportunity = 4
		LostOpportunity = 5
	End Enum

	#End Region

	#Region " SalesLineType "

	''' <summary>
	''' Describes the line type for customer transactions.
	''' </summary>
	<Serializable()>
	Public Enum SalesLineType
		''' <summary>
		''' See PurchaseLineType. Only GL, IC and JC agree in number between the two.
		''' </summary>
		<EnumDescription("General Ledger")> GL = 1
		<EnumDescription("Inventory Control")> IC = 2
		<EnumDescription("Job Costing")> JC = 3
		<EnumDescription("Service")> SV = 4
		<EnumDescription("Special Supply")> SP = 5
		<EnumDescription("Markup")> IR = 6
		<EnumDescription("Subscription/Periodic Billing")> SB = 7
		<EnumDescription("Deposit")> DP = 8
	End Enum

	#End Region

	#Region " SalesPickStatus "

	<Serializable()>
	Public Enum SalesPickStatus
		Released = 1
		Picking = 2
		Picked = 3
		PickAndPacked = 4
	End Enum

	#End Region

	#Region " SalesQuoteStatus "

	<Serializable()>
	Public Enum SalesQuoteStatus
		Accepted = 1
		Rejected = 2
		Pending = 3
	End Enum

	#End Region

	#Region " ScheduleFrequency "

	''' <summary>
	''' Describes what freqeuncies are available
	''' </summary>
	Public Enum ScheduleFrequency
		''' <summary>
		''' Periodically is 0, the unset value.
		''' </summary>
		<EnumDescription("Periodically")> _
		Periodically = 0

		<EnumDescription("One Time Only")> _
		OneTimeOnly = 1
	End Enum

	#End Region

	#Region " ScheduleTypes "

	Public Enum ScheduleTypes
		''' <summary>
		''' Never is 0. The member DaysOfWeek shares its name with the DaysOfWeek enum.
		''' </summary>
		Never = 0
		DaysOfWeek = 1
		DaysOfMonth = 2
		Once = 3
	End Enum

	#End Region

	#Region " SchedulerAppointmentType "

	<Serializable(), Flags>
	Public Enum SchedulerAppointmentType
		''' <summary>
		''' Flags, with All (3) equal to Job Or ServiceRequest.
		''' </summary>
		None = 0
		Job = 1
		ServiceRequest = 2
		All = 3
	End Enum

	#End Region

	#Region " SchedulerResourceType "

	<Serializable()>
	Public Enum SchedulerResourceType
		None = 0
		Staff = 1
	End Enum

	#End Region

	#Region " ServiceLineType "
	Public Enum ServiceLineType
		''' <summary>
		''' Names and values equal those of the obsolete ServiceTaskTransactionLineType, so numbers
		''' stored under the old type read the same.
		''' </summary>
		<EnumDescription("Labour")> LB = 1
		<EnumDescription("Inventory")> IC = 2
		<EnumDescription("Product")> PI = 3
		<EnumDescription("General Ledger")> GL = 4
		<EnumDescription("Meter Reading")> MR = 5
	End Enum
	#End Region

	#Region " ServiceQuoteStatus "

	<Serializable()>
	Public Enum ServiceQuoteStatus
		Accepted = 1
		Rejected = 2
		Pending = 3
	End Enum

	#End Region

	#Region " ServiceRequestAppointmentType "

	Public Enum ServiceRequestAppointmentType
		None = 0
		All = 1
		Individual = 2
		[Group] = 3
		SortCode = 4
		RequestType = 5
		Area = 6
		Department = 7
		ServiceModel = 8
	End Enum

	#End Region

	#Region " ServiceTaskTransactionLineType - Now Obsolete "
	''' <summary>
	''' The True argument makes any use a compile error, not a warning. ServiceLineType has the same
	''' names and values.
	''' </summary>
	<Obsolete("Use ServiceLineType Instead", True)>
	Public Enum ServiceTaskTransactionLineType
		<EnumDescription("Labour")> LB = 1
		<EnumDescription("Inventory")> IC = 2
		<EnumDescription("Product")> PI = 3
		<EnumDescription("General Ledger")> GL = 4
		<EnumDescription("Meter Reading")> MR = 5
	End Enum
	#End Region

	#Region " SortCodeFilterType "

	<Serializable>
	Public Enum SortCodeFilterType
		''' <summary>
		''' None is 0, the unset value.
		''' </summary>
		None = 0
		Account = 1
		Customer = 2
		Supplier = 3
		Product = 4
		Job = 5
		FixedAsset = 6
		Service = 7
	End Enum

	#End Region

	#Region " SourceFromProductChoice "

	<Serializable()>
	Public Enum SourceFromProductChoice
		''' <summary>
		''' AllFromSourceFromProduct is 0, the unset choice.
		''' </summary>
		AllFromSourceFromProduct = 0
		AllFromProduct = 1
		Combination = 2
	End Enum

	#End Region

	#Region " SourceFromProductRatioMethod "

	<Serializable()>
	Public Enum SourceFromProductRatioMethod
		''' <summary>
		''' UnitOfMeasure is 0, so an unset ratio method uses the unit of measure.
		''' </summary>
		UnitOfMeasure = 0
		[Custom] = 1
	End Enum

	#End Region

	#Region " SpecialPriceAccountType "

	''' <summary>
	''' The links available for the account types in the special supply prices.
	''' </summary>
	<Serializable()>
	Public Enum SpecialPriceAccountType
		''' <summary>
		''' Group 1 and SortCode 2 match SpecialPriceProductType. Account 0 stands where Product 0
		''' stands there.
		''' </summary>
		Account = 0
		[Group] = 1
		SortCode = 2
	End Enum

	#End Region

	#Region " SpecialPriceProductType "


	''' <summary>
	''' The links available for the account in the special prices.
	''' </summary>
	''' <objecttype>Customer</objecttype>
	<Serializable()>
	Public Enum SpecialPriceProductType
		Product = 0
		[Group] = 1
		SortCode = 2
		StructuredProduct = 3
		[Structure] = 4
		ProductStructure = 5
	End Enum

	#End Region

	#Region " SpecialPriceTableType "

	''' <summary>
	''' The options for the special price table.
	''' </summary>
	''' <objecttype>Customer</objecttype>
	<Serializable()>
	Public Enum SpecialPriceTableType
		''' <summary>
		''' Discount is 0 here but 1 in ContractChargeType.
		''' </summary>
		Discount = 0
		Price = 1
	End Enum

	#End Region

	#Region " SpellCheck Language "

	Public Enum SpellCheckLanguage
		EnglishAU = 1
		EnglishUK = 2
		EnglishUS = 3
	End Enum

	#End Region

	#Region " StaffFilterType "

	<Serializable>
	Public Enum StaffFilterType
		''' <summary>
		''' No member has 0, unlike StatusFilterType, where None is 0.
		''' </summary>
		Job = 1
		Service = 2
	End Enum

	#End Region

	#Region " StaffResourceType "

	''' <summary>
	''' Defines the actual options for staff resources
	''' </summary>
	<Serializable>
	Public Enum StaffResourceType
		None = 0
		All = 1
		Individual = 2
		StaffType = 3
		LabourRate = 4
	End Enum

	#End Region

	#Region " StageType "

	''' <summary>
	''' Enumeration of stage types
	''' </summary>
	Public Enum StageType
		''' <summary>
		''' All is 3, which equals Lead Or Opportunity in number, but the enum has no Flags
		''' attribute.
		''' </summary>
		Lead = 1
		Opportunity = 2
		All = 3
	End Enum

	#End Region

	#Region " StatusFilterType "

	<Serializable>
	Public Enum StatusFilterType
		None = 0
		Job = 1
		CaseFile = 2
		Activity = 3
		Service = 4
	End Enum

	#End Region

	#Region " StockReplenishmentOption "
	''' <summary>
	''' Stock Replenishment handling options
	''' </summary>
	Public Enum StockReplenishmentOption
		''' <summary>
		''' Standard is 0 and is shown as "Orders and Deliveries".
		''' </summary>
		<EnumDescription("Orders and Deliveries")> Standard = 0
		<EnumDescription("Sales and Deliveries")> SalesOnly = 1
		<EnumDescription("Ignore")> Ignore = 2
	End Enum
	#End Region

	#Region " SupplierTaxStatus "

	''' <summary>
	''' Describes the tax status for the supplier.
	''' </summary>
	''' <remarks>
	''' Values must match Purchase.TaxStatus
	''' </remarks>
	''' <objecttype>Supplier</objecttype>
	Public Enum SupplierTaxStatus
		''' <summary>
		''' Value 2 is skipped here. It is Export in CustomerTaxStatus, so a status number means the
		''' same on both sides wherever both have it.
		''' </summary>
		<EnumDescription("Taxable")> Taxable = 1
		<EnumDescription("Non-Taxable")> NonTaxable = 3
		<EnumDescription("Import")> [Import] = 4
	End Enum

	#End Region

	#Region " TaxBoxAssignmentAccountType "

	<Serializable>
	Public Enum TaxBoxAssignmentAccountType
		Account = 1
		TaxCode = 2
	End Enum

	#End Region

	#Region " TaxBoxAssignmentType "

	''' <summary>
	''' Describes the ATO tax box assigned to an account or tax code.
	''' </summary>
	''' <objecttype>TaxBoxAssignment</objecttype>
	<Serializable()>
	Public Enum TaxBoxAssignmentType
		''' <summary>
		''' None is 0, so an account or tax code with no box set reads as None.
		''' </summary>
		None = 0
		SalesIncludingTax = 1
		TaxOnSales = 2
		PurchasesIncludingTax = 3
		TaxOnPurchases = 4
		SalesExcludingTax = 5
		PurchasesExcludingTax = 6
	End Enum

	#End Region

	#Region " TaxMethod "

	''' <summary>
	''' The basis on which GST is reported.
	''' </summary>
	''' <objecttype>Company</objecttype>
	Public Enum TaxMethod
		''' <summary>
		''' Cash is 0, so an unset company reports on the cash method.
		''' </summary>
		<EnumDescription("Cash Method")> _
		Cash = 0
		<EnumDescription("Accrual Method")> _
		Accrual = 1
	End Enum

	#End Region

	#Region " TaxablePaymentStateLocations "

	<Serializable()> _
	Public Enum TaxablePaymentStateLocations
		''' <summary>
		''' Values start at 1; OTH is 9.
		''' </summary>
		ACT = 1
		NSW = 2
		NT = 3
		QLD = 4
		SA = 5
		TAS = 6
		VIC = 7
		WA = 8
		OTH = 9
	End Enum

	#End Region

	#Region " TimeSheetEntryMode "

	''' <summary>
	''' Describes the entry modes for A Timesheet's detail.
	''' </summary>
	<Serializable(), Obsolete("No Longer Used")>
	Public Enum TimeSheetEntryMode
		''' <summary>
		''' This Obsolete has no error flag, so a use gives only a warning.
		''' </summary>
		StartEndTime = 0
		HoursDecimal = 1
		HoursMinutes = 2
		Units = 3
	End Enum

	#End Region

	#Region " TimesheetLineType "

	<Serializable>
	Public Enum TimesheetLineType
		JC = 1
		SV = 2
	End Enum

	#End Region

	#Region " TradingTermType "

	''' <summary>
	''' Describes the trading term options for a trading term's due date calculation.
	''' </summary>
	Public Enum TradingTermType
		''' <summary>
		''' Cash is 0, the unset trading term type.
		''' </summary>
		Cash = 0
		EndOfMonth = 1
		DaysFromInvoice = 2
		DaysFromNextMonth = 3
	End Enum

	#End Region

	#Region " TransactionCustomFieldBaseType "

	''' <summary>
	''' Defines the base types for transaction level custom fields.
	''' </summary>
	Public Enum TransactionCustomFieldBaseType
		''' <summary>
		''' These sit at 9996 to 9999, above every ObjectType value (the highest is 928), so the two
		''' ranges never overlap.
		''' </summary>
		PurchaseHeader = 9996
		PurchaseLine = 9997
		SalesHeader = 9998
		SalesLine = 9999
	End Enum

	#End Region

	#Region " TransactionLevelMethod "

	<Serializable()>
	Public Enum TransactionLevelMethod
		''' <summary>
		''' None is 0, the unset value.
		''' </summary>
		None = 0
		ByHeader = 1
		ByLine = 2
	End Enum

	#End Region

	#Region " TransactionLineAccountType "

	''' <summary>
	''' The True argument makes any use a compile error.
	''' </summary>
	<Obsolete("Use Ledger Line Types Instead", True)>
	Public Enum TransactionLineAccountType
		GL = 0
		IC = 1
		JC = 2
		JS = 3
		FA = 4
		SV = 5
		SP = 6
		IR = 7
	End Enum

	#End Region

	#Region " TransactionMethod "

	''' <summary>
	''' This enumerated list describes the nature of the information that is entered
	''' on the transaction.
	''' </summary>
	<Serializable()> _
	Public Enum TransactionMethod
		''' <summary>
		''' Payment is 0, so an unset method reads as Payment.
		''' </summary>
		Payment = 0
		Deposit = 1
	End Enum

	#End Region

	#Region " TransactionPriceMode "

	<Serializable()> _
	Public Enum TransactionPriceMode
		''' <summary>
		''' Exclusive is 0, so an unset price mode reads as Exclusive.
		''' </summary>
		Exclusive = 0
		Inclusive = 1
	End Enum

	#End Region

	#Region " TransactionPrintArchiveDocument "

	''' <summary>
	''' Defines the document archiving method
	''' </summary>
	<Serializable()>
	Public Enum TransactionPrintArchiveDocument
		None = 0
		ArchiveLatest = 1
		Archive = 2
	End Enum
	#End Region

	#Region " TransactiomPrintExportFormat "

	''' <summary>
	''' Defines the document export formats
	''' </summary>
	<Serializable()>
	Public Enum TransactionPrintExportFormat
		''' <summary>
		''' The values 1, 2 and 4 are powers of two, but the enum has no Flags attribute, and 3 is
		''' not a member.
		''' </summary>
		PDF = 1
		CSV = 2
		XLSX = 4
	End Enum

	#End Region

	#Region " TransactionPrintOutputMethod "
	''' <summary>
	''' Defines the target Ouput method.
	''' </summary>
	<Serializable()>
	Public Enum TransactionPrintOutputMethod
		''' <summary>
		''' Values 1 to 4 match DocumentOutputMethod, but this enum has no None at 0 and adds
		''' LedgerSettings at 5.
		''' </summary>
		Print = 1
		PrintPreview = 2
		Email = 3
		EmailPreview = 4
		LedgerSettings = 5
	End Enum
	#End Region

	#Region " TransactionPrintVisibility "
	''' <summary>
	''' Defines the visibility of document transaction methods.
	''' </summary>
	<Serializable()>
	Public Enum TransactionPrintVisibility
		Company = 1
		User = 2
	End Enum
	#End Region

	#Region " TransactionStatus "

	<Serializable()> _
	Public Enum TransactionStatus
		''' <summary>
		''' Saved is 0, the state an unset transaction status reads as.
		''' </summary>
		Saved = 0
		Processed = 1
		Archived = 2
	End Enum

	#End Region

	#Region " TransactionType "
	''' <summary>
	''' Defines all transaction types.
	''' </summary>
	<Serializable>
	Public Enum TransactionType
		''' <summary>
		''' Journal and CurrencyRevaluation sit below every module block. Only SalesQuote and
		''' SalesInvoice carry EnumHasDocuments.
		''' </summary>
		Journal = 0
		CurrencyRevaluation = 1

		' Customers (100 - 199)
		<EnumHasDocuments()>
		SalesQuote = 100
		SalesOrder = 101
		SalesDelivery = 102
		<EnumHasDocuments()>
		SalesInvoice = 103
		SalesReturn = 104
		SalesCredit = 105
		CustomerJournal = 106
		PeriodicBill = 107
		CustomerOffsetAllocation = 108
		SalesPick = 109
		QuickReceipt = 110

		' Creditors (200 - 299)
		PurchaseRequisition = 200
		PurchaseOrder = 201
		PurchaseDelivery = 202
		PurchaseInvoice = 203
		PurchaseReturn = 204
		PurchaseCredit = 205
		SupplierJournal = 206
		SupplierOffsetAllocation = 207

		' Inventory (300 - 399)
		Stocktake = 300
		StockTransfer = 301
		StockAdjustment = 302
		ManufactureIssue = 303
		ManufactureReturn = 304
		ManufactureOrder = 305
		ManufactureStockCount = 306
		ManufactureReturnTransfer = 307

		' JobCosting(400 - 499)
		JobEstimate = 400
		JobCost = 401
		Timesheet = 402
		JobCostedInvoice = 403
		JobCredit = 404
		''' <summary>
		''' Values 405 and 407 are skipped in the job costing block.
		''' </summary>
		JobJournal = 406
		JobPreInvoice = 408

		' Cashbook(500 - 599)
		Cashbook = 500
		Payment = 501
		Receipt = 502
		BankReconciliation = 503

		' Fixed Assets (600 - 699)
		FixedAssetJournal = 600
		DepreciationRun = 601

		'Service (700 - 799)
		ServiceAction = 700
		MeterReading = 701
		MeterBilling = 702
		MeterServicing = 703
		ServiceJournal = 704
		ServiceQuote = 705

	End Enum

	#End Region

	#Region " TransferType "
	''' <summary>
	''' Defines the types of inventory transfers
	''' </summary>
	<Serializable()>
	Public Enum TransferType
		''' <summary>
		''' LocationToLocation is 0, the unset transfer type.
		''' </summary>
		<EnumDescription("Location to Location")> LocationToLocation = 0
		<EnumDescription("Location to Job")> _
		LocationToJob = 1
		<EnumDescription("Job to Location")> _
		JobToLocation = 2
		<EnumDescription("Location to Service")> _
		LocationToService = 3
		<EnumDescription("Service to Location")> _
		ServiceToLocation = 4
		<EnumDescription("Comment")> _
		Comment = 5
	End Enum

	#End Region

	#Region " WithholdingAmountWithheldMethod "

	''' <summary>
	''' Describes the options for when to withhold tax on a payable when the supplier's
	''' sales including tax equals the maxmimum amount.
	''' </summary>
	''' <objecttype>Company</objecttype>
	<Serializable()> _
	Public Enum WithholdingAmountWithheldMethod
		''' <summary>
		''' None is 1, not 0.
		''' </summary>
		<EnumDescription("None")> None = 1
		<EnumDescription("Always")> Always = 2
		<EnumDescription("When no tax file number is provided")> NoTaxFileNumber = 3
	End Enum

	#End Region

End Namespace

Namespace Core.Enumerations.Service

	#Region " MeterDirection "

	<Serializable>
	Public Enum MeterDirection
		Ascending = 1
		Descending = 2
	End Enum

	#End Region

	#Region " MeterType "

	''' <summary>
	''' This enumerated list describes the method calculating the servicing schedule.
	''' </summary>
	''' <objecttype>Meter</objecttype>
	<Serializable>
	Public Enum MeterType
		Counter = 1
		Periodic = 2
	End Enum

	#End Region


	#Region " MeterUsage "

	''' <summary>
	''' This enumerated list describes how a meter is used.
	''' </summary>
	''' <objecttype>Meter</objecttype>
	<Serializable>
	Public Enum MeterUsage
		''' <summary>
		''' ServiceAndBilling is 3, which equals Service Or Billing in number, but the enum has no
		''' Flags attribute.
		''' </summary>
		Service = 1
		Billing = 2
		ServiceAndBilling = 3
	End Enum

	#End Region

End Namespace
