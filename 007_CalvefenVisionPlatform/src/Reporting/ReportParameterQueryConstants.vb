' SQL templates that turn the ids chosen for a report parameter into readable text, such as a
' comma-joined list of codes. Each holds a {0} placeholder for an id list (used with IN) or a
' single id (used with =), fills an NVARCHAR(255) variable, and ends by selecting that variable,
' so it returns one row with one column. When no row matches, the variable stays NULL and NULL is
' what comes back.
Option Explicit On
Option Strict On

Namespace Reporting

    ''' <summary>
    ''' Friend module, so these Public constants are visible only inside this assembly. The {0} text
    ''' goes straight into the SQL, so it must already be a number or comma-separated numbers such
    ''' as 3,7; an empty list gives IN () and the batch fails.
    ''' </summary>
    Friend Module ReportParameterQueryConstants
        Public Const TAX_CODE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[TaxCode] WHERE [TaxCodeId] IN ({0});SELECT @Output"
        ''' <summary>
        ''' Customers and the other plain lists below repeat the tax code pattern, changing only the
        ''' schema, table, key and text column.
        ''' </summary>
        Public Const CUSTOMER_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output"
        Public Const CUSTOMER_GROUP_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[CustomerGroup] WHERE [CustomerGroupId] IN ({0});SELECT @Output"
        Public Const SORT_CODE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output"
        Public Const INDUSTRY_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Industry] WHERE [IndustryId] IN ({0});SELECT @Output"
        Public Const TERRITORY_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Territory] WHERE [TerritoryId] IN ({0});SELECT @Output"
        ''' <summary>
        ''' Same joining pattern, but reads SegmentCode rather than Code.
        ''' </summary>
        Public Const SEGMENT_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output"
        ''' <summary>
        ''' Matches one period by =, so {0} must be a single id; returns the description, a space,
        ''' and the year taken from EndDate. CAST to NVARCHAR with no length allows 30 characters,
        ''' ample for a year.
        ''' </summary>
        Public Const PERIOD_ID As String = "DECLARE @Output NVARCHAR(255) SELECT TOP 1 @Output = [Description] + ' ' + CAST(Year([EndDate]) AS NVARCHAR) FROM [gl].[Period] WHERE [PeriodId] = {0};SELECT @Output"
        ''' <summary>
        ''' Matches one currency by = and shows the code with the description in brackets, such as
        ''' USD (US Dollar); if Description is NULL, the whole text becomes NULL under SQL Server's
        ''' default null concatenation.
        ''' </summary>
        Public Const CURRENCY_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Description] + ')' FROM [gl].[Currency] WHERE [CurrencyId] = {0}; SELECT @Output"
        ''' <summary>
        ''' Same code (name) layout as currencies, built from the project's Code and Name.
        ''' </summary>
        Public Const PROJECT_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output"
        ''' <summary>
        ''' Returns just the description of one year.
        ''' </summary>
        Public Const FINANCIAL_YEAR_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = [Description] FROM [gl].[Year] WHERE [YearId] = {0}; SELECT @Output"
        Public Const ACCOUNT_TYPE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = [Name] FROM [gl].[AccountType] WHERE [AccountTypeId] IN ({0}); SELECT @Output"
        ''' <summary>
        ''' Same single-value assignment as account types, giving an AccountCode from
        ''' AccountExpanded.
        ''' </summary>
        Public Const ACCOUNT_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = [AccountCode] FROM [gl].[AccountExpanded] WHERE [AccountId] IN ({0}); SELECT @Output"
        Public Const SUPPLIER_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[Supplier] WHERE [SupplierId] IN ({0});SELECT @Output"
        Public Const SUPPLIER_GROUP_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[SupplierGroup] WHERE [SupplierGroupId] IN ({0});SELECT @Output"
        ''' <summary>
        ''' The join to Product on ProductId supplies the product Code shown for each assembly id.
        ''' </summary>
        Public Const ASSEMBLY_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + P.[Code] FROM [ic].[Product] P INNER JOIN [ic].[Assembly] A ON P.ProductId = A.ProductId WHERE A.[AssemblyId] IN ({0});SELECT @Output"
        Public Const PRODUCT_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[Product] WHERE [ProductId] IN ({0});SELECT @Output"
        Public Const PRODUCT_GROUP_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[ProductGroup] WHERE [ProductGroupId] IN ({0});SELECT @Output"
        ''' <summary>
        ''' Joins Description values rather than codes.
        ''' </summary>
        Public Const PRICE_SCALE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Description] FROM [ic].[PriceScale] WHERE [PriceScaleId] IN ({0});SELECT @Output"
        ''' <summary>
        ''' {0} appears twice, and the OR of = and &lt; amounts to SegmentLevelId &lt;= {0}. Among
        ''' those levels with a non-empty SegmentMask, TOP 1 with the descending order takes the
        ''' highest: for levels 1, 2 and 3 where level 3 has an empty mask and {0} is 3, the result
        ''' is level 2's SegmentName.
        ''' </summary>
        Public Const ZOOM_LEVEL_ID As String = "DECLARE @Output NVARCHAR(255) SELECT TOP 1 @Output = SegmentName FROM [gl].[SegmentLevel] WHERE SegmentMask <> '' AND ((SegmentLevelId = {0}) OR (SegmentLevelId < {0})) ORDER BY SegmentLevelId DESC;SELECT @Output"
        Public Const ANALYSIS_CODE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [cm].[AnalysisCode] WHERE [AnalysisCodeId] IN ({0});SELECT @Output"
        Public Const SALES_REPRESENTATIVE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [dr].[SalesRepresentative] WHERE [SalesRepresentativeId] IN ({0});SELECT @Output"
        Public Const TRADING_TERM_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Description] FROM [cm].[TradingTerm] WHERE [TradingTermId] IN ({0});SELECT @Output"

        ''' <summary>
        ''' This is the inventory location in the ic schema; the fixed asset location template
        ''' further down reads the fa schema's Location table instead.
        ''' </summary>
        Public Const LOCATION_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [ic].[Location] WHERE [LocationId] IN ({0});SELECT @Output"

        Public Const JOB_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[Job] WHERE [JobId] IN ({0});SELECT @Output"
        ''' <summary>
        ''' Formats as Code (Description) like currencies, but through IN, so with several ids only
        ''' one job's text remains.
        ''' </summary>
        Public Const JOB_DETAIL_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Description] + ')' FROM [jc].[Job] WHERE [JobId] IN ({0});SELECT @Output"
        Public Const JOB_GROUP_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[JobGroup] WHERE [JobGroupId] IN ({0});SELECT @Output"
        Public Const COST_CENTRE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[CostCentre] WHERE [CostCentreId] IN ({0});SELECT @Output"
        Public Const STAGE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[Stage] WHERE [StageId] IN ({0});SELECT @Output"
        Public Const COST_CATEGORY_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[CostCategory] WHERE [CostCategoryId] IN ({0});SELECT @Output"

        Public Const STATUS_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Status] WHERE [StatusId] IN ({0});SELECT @Output"
        Public Const STAFF_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Staff] WHERE [StaffId] IN ({0});SELECT @Output"
        Public Const STAFFTYPE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[StaffType] WHERE [StaffTypeId] IN ({0});SELECT @Output"
        ''' <summary>
        ''' Matches one tax period by = and returns its Description.
        ''' </summary>
        Public Const TAX_PERIOD_ID As String = "DECLARE @Output NVARCHAR(255) SELECT TOP 1 @Output = [Description] FROM [ba].[TaxPeriod] WHERE [TaxPeriodId] = {0};SELECT @Output"
        Public Const SCHEDULE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Schedule] WHERE [ScheduleId] IN ({0});SELECT @Output"
        ''' <summary>
        ''' Joins StoreNumber values from the StoreMap table in the renbevik schema, keyed by
        ''' StoreMapId.
        ''' </summary>
        Public Const STORE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [StoreNumber] FROM [renbevik].[StoreMap] WHERE [StoreMapId] IN ({0});SELECT @Output"

        Public Const ASSET_TYPE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [FA].[AssetType] WHERE [AssetTypeId] IN ({0});SELECT @Output"
        Public Const PROPERTY_TYPE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [FA].[PropertyType] WHERE [PropertyTypeId] IN ({0});SELECT @Output"
        Public Const FIXED_ASSET_GROUP_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [fa].[FixedAssetGroup] WHERE [FixedAssetGroupId] IN ({0});SELECT @Output"
        Public Const FIXED_ASSET_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [fa].[FixedAsset] WHERE [FixedAssetId] IN ({0});SELECT @Output"

        Public Const ACTIVITY_CATEGORY_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [crm].[ActivityCategory] WHERE [ActivityCategoryId] IN ({0});SELECT @Output"
        Public Const CASEFILE_CATEGORY_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [crm].[CasefileCategory] WHERE [CasefileCategoryId] IN ({0});SELECT @Output"

        ''' <summary>
        ''' Joins user names rather than codes.
        ''' </summary>
        Public Const USER_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [UserName] FROM [admin].[User] WHERE [UserId] IN ({0});SELECT @Output"
        ''' <summary>
        ''' Joins ActivityType text from the core schema.
        ''' </summary>
        Public Const ACTIVITY_TYPE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [ActivityType] FROM [core].[ActivityType] WHERE [ActivityTypeId] IN ({0});SELECT @Output"
        Public Const CUSTODIAN_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [fa].[Custodian] WHERE [CustodianId] IN ({0}); SELECT @Output"
        Public Const FIXED_ASSET_LOCATION_ID As String = "DECLARE @OutPut NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [fa].[Location] WHERE [LocationId] IN ({0}); SELECT @Output"
        Public Const ASSET_CONDITION_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [fa].[AssetCondition] WHERE [AssetConditionId] IN ({0}); SELECT @Output"
        Public Const DEPRECIATION_BOOK_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [fa].[DepreciationBook] WHERE [DepreciationBookId] IN ({0}); SELECT @Output"
        Public Const INSURANCE_TYPE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [fa].[InsuranceType] WHERE [InsuranceTypeId] IN ({0}); SELECT @Output"

        Public Const PRIORITY_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Priority] WHERE [PriorityId] IN ({0});SELECT @Output"
        ''' <summary>
        ''' Areas and departments come from the sv schema.
        ''' </summary>
        Public Const AREA_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[Area] WHERE [AreaId] IN ({0});SELECT @Output"
        Public Const DEPARTMENT_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[Department] WHERE [DepartmentId] IN ({0});SELECT @Output"
        ''' <summary>
        ''' Joins each request's ServiceRequestNumber instead of a code.
        ''' </summary>
        Public Const SERVICE_REQUEST_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [ServiceRequestNumber] FROM [sv].[ServiceRequest] WHERE [ServiceRequestId] IN ({0});SELECT @Output"
        Public Const SERVICE_REQUEST_TYPE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[RequestType] WHERE [RequestTypeId] IN ({0});SELECT @Output"
        Public Const SERVICE_GROUP_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[ServiceGroup] WHERE [ServiceGroupId] IN ({0});SELECT @Output"
        Public Const SERVICE_ITEM_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[ServiceItem] WHERE [ServiceItemId] IN ({0});SELECT @Output"
        Public Const SERVICE_MODEL_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[ServiceModel] WHERE [ServiceModelId] IN ({0});SELECT @Output"

        Public Const APPROVAL_GROUP_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[ApprovalGroup] WHERE [ApprovalGroupId] IN ({0});SELECT @Output"
        Public Const SALES_SOURCE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [crm].[SalesSource] WHERE [SalesSourceId] IN ({0});SELECT @Output"
        Public Const SALES_CATEGORY_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [crm].[SalesCategory] WHERE [SalesCategoryId] IN ({0});SELECT @Output"
        Public Const SALES_PROCESS_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [crm].[SalesProcess] WHERE [SalesProcessId] IN ({0});SELECT @Output"
        Public Const SALES_STAGE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [crm].[SalesStage] WHERE [SalesStageId] IN ({0});SELECT @Output"
        Public Const CAMPAIGN_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [crm].[Campaign] WHERE [CampaignId] IN ({0});SELECT @Output"
        ''' <summary>
        ''' This and the next two status templates join the text column that shares its table's
        ''' name.
        ''' </summary>
        Public Const SERVICE_QUOTE_STATUS_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [ServiceQuoteStatus] FROM [core].[ServiceQuoteStatus] WHERE [ServiceQuoteStatusId] IN ({0});SELECT @Output"
        Public Const SALES_QUOTE_STATUS_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SalesQuoteStatus] FROM [core].[SalesQuoteStatus] WHERE [SalesQuoteStatusId] IN ({0});SELECT @Output"
        Public Const JOB_ESTIMATE_STATUS_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [JobEstimateStatus] FROM [core].[JobEstimateStatus] WHERE [JobEstimateStatusId] IN ({0});SELECT @Output"

        ''' <summary>
        ''' Joins StocktakeNumber values for the chosen stocktakes.
        ''' </summary>
        Public Const STOCKTAKE_ID As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [StocktakeNumber] FROM [ic].[Stocktake] WHERE [StocktakeId] IN ({0});SELECT @Output"


    End Module

End Namespace
