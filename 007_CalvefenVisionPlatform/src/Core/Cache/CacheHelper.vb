' Holds the string keys that identify cached data, and asks the platform database's [core].[Cache]
' and [core].[CacheDeleted] tables two questions: is a cached copy stale, and which unique ids are
' recorded as deleted under a key. Staleness compares a stored LastModifiedOn with the time the
' caller last retrieved its data. One RefreshRequired overload checks a single key through a
' parameterised command. The other checks a CacheRepository's own key together with its dependent
' keys in one MAX query. The queries compare the constants' string values with the CacheKey
' column, so a renamed constant is harmless but a changed value is not.
#Region " Imports "

Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data

#End Region

#Region " Cache Helper "

Namespace Core.Cache
    Friend Module CacheHelper
#Region " Constants "

#Region " Core "

        ' General Ledger
        Public Const ACCOUNT As String = "Account"
        Public Const ACCOUNT_TYPE As String = "AccountType"
        Public Const GENERAL_LEDGER_DEFAULTS As String = "GeneralLedgerDefaults"

        ' Project
        Public Const PROJECT As String = "Project"

        ' Org Group
        Public Const ACCOUNT_SETTINGS As String = "AccountSettings"
        Public Const ACCOUNT_SEGMENT As String = "AccountSegment"

        ' Debtor
        Public Const CUSTOMER As String = "Customer"
        Public Const CUSTOMER_GROUP As String = "CustomerGroup"
        Public Const DEBTOR_DEFAULTS As String = "DebtorDefaults"
        Public Const TERRITORY As String = "Territory"
        Public Const SALES_REPRESENTATIVE As String = "SalesRepresentative"
        Public Const INDUSTRY As String = "Industry"

        ' Creditor
        Public Const SUPPLIER As String = "Supplier"
        Public Const SUPPLIER_GROUP As String = "SupplierGroup"
        Public Const CREDITOR_DEFAULTS As String = "CreditorDefaults"

        ' Inventory
        Public Const PRODUCT As String = "Product"
        Public Const PRODUCT_GROUP As String = "ProductGroup"
        Public Const INVENTORY_DEFAULTS As String = "InventoryDefaults"
        Public Const MANUFACTURE_DEFAULTS As String = "ManufactureDefaults"
        Public Const UNIT_OF_MEASURE As String = "UnitOfMeasure"
        Public Const PRICE_SCALE As String = "PriceScale"
        Public Const SPECIAL_PRICE As String = "SpecialPrice"
        Public Const LOCATION As String = "Location"

        ' Structure
        Public Const STRUCTURE_TYPE As String = "StructureType"
        Public Const PRODUCT_STRUCTURE As String = "ProductStructure"
        ''' <summary>
        ''' The name is bracketed because Structure is a Visual Basic keyword; the stored key is
        ''' still the plain "Structure".
        ''' </summary>
        Public Const [STRUCTURE] As String = "Structure"
        Public Const STRUCTURED_PRODUCT As String = "StructuredProduct"

        ' Job Costing
        Public Const JOB As String = "Job"
        Public Const STAGE As String = "Stage"
        Public Const JOB_GROUP As String = "JobGroup"
        Public Const JOB_TEMPLATE As String = "JobTemplate"
        Public Const COST_CENTRE As String = "CostCentre"
        Public Const JOB_COSTING_DEFAULTS As String = "JobCostingDefaults"

        ' Staff
        Public Const STAFF As String = "Staff"
        Public Const STAFF_TYPE As String = "StaffType"

        ' Fixed Asset
        Public Const FIXED_ASSET As String = "FixedAsset"
        Public Const FIXED_ASSET_GROUP As String = "FixedAssetGroup"
        Public Const DEPRECIATION_BOOK As String = "DepreciationBook"
        Public Const FIXED_ASSET_LOCATION As String = "FixedAssetLocation"
        Public Const DEPRECIATION_METHOD As String = "DepreciationMethod"
        Public Const ASSET_CONDITION As String = "AssetCondition"
        Public Const ASSET_TYPE As String = "AssetType"
        Public Const PROPERTY_TYPE As String = "PropertyType"
        Public Const MAINTENANCE_TYPE As String = "MaintenanceType"
        Public Const INSURANCE As String = "Insurance"
        Public Const INSURANCE_TYPE As String = "InsuranceType"
        Public Const CUSTODIAN As String = "Custodian"
        Public Const FIXED_ASSET_DEFAULTS As String = "FixedAssetDefaults"

        ' Common
        Public Const TAX_CODE As String = "TaxCode"
        Public Const TRADING_TERM As String = "TradingTerm"
        Public Const USER_COMMON_DEFAULTS As String = "UserCommonDefaults"
        Public Const COMPANY_DETAILS As String = "CompanyDetails"

        ' Cashbook
        Public Const CASHBOOK_DEFAULTS As String = "CashbookDefaults"

        ' Reporting
        Public Const REPORT_TEMPLATE As String = "ReportTemplate"
        Public Const REPORT_SET As String = "ReportSet"
        Public Const CUSTOM_REPORT As String = "CustomReport"

        ' Scheduling
        Public Const SCHEDULE As String = "Schedule"
        Public Const SORT_CODE As String = "SortCode"
        Public Const REMINDER As String = "Reminder"
        Public Const ANALYSIS_CODE As String = "AnalysisCode"

        ' Document
        Public Const CURRENCY As String = "Currency"
        Public Const COMMON_DEFAULTS As String = "CommonDefaults"
        Public Const STATUS As String = "Status"
        Public Const PRIORITY As String = "Priority"
        Public Const DOCUMENT_CATEGORY As String = "DocumentCategory"
        Public Const CONTRACT As String = "Contract"
        Public Const RENBEVIK_DEFAULTS As String = "RENBEVIKDefaults"

        ' Activity
        Public Const ACTIVITY As String = "Activity"
        ''' <summary>
        ''' The stored key is "ActivityClassification", which differs from the constant's name, so
        ''' search by this value when tracing the entry in the cache tables.
        ''' </summary>
        Public Const ACTIVITY_CATEGORY As String = "ActivityClassification"

        ' Case File
        Public Const CASE_FILE As String = "CaseFile"
        Public Const CASE_FILE_CATEGORY As String = "CaseFileCategory"
        Public Const CASE_FILE_SUB_CATEGORY As String = "CaseFileSubCategory"

        ' Marketing
        Public Const CRM_DEFAULTS As String = "CRMDefaults"
        Public Const CAMPAIGN As String = "Campaign"
        Public Const SALE As String = "Sale"

        ' Service
        Public Const SERVICE_GROUP As String = "ServiceGroup"
        Public Const AREA As String = "Area"
        Public Const DEPARTMENT As String = "Department"
        Public Const REQUEST_TYPE As String = "RequestType"
        Public Const SERVICE_DEFAULTS As String = "ServiceDefaults"
        Public Const SERVICE_MODEL As String = "ServiceModel"
        Public Const SERVICE_ITEM As String = "ServiceItem"
        Public Const SERVICE_REQUEST As String = "ServiceRequest"
        Public Const SERVICE_TASK As String = "ServiceTask"
        Public Const METER As String = "Meter"

        ' Security Administration
        Public Const USER As String = "User"
        Public Const ROLE As String = "Role"
        Public Const ASSEMBLY As String = "Assembly"

        ' Transaction
        Public Const TRANSACTION_DEFAULTS As String = "TransactionDefaults"

#End Region

#End Region

#Region " Methods "

#Region " Refresh Required "

        ''' <summary>
        ''' Reads the newest LastModifiedOn among the repository's key and all of its dependent
        ''' keys. A change to any one of them therefore marks the whole cached set as stale.
        ''' </summary>
        Public Function RefreshRequired(ByVal criteria As CacheRepository) As Boolean

            ' SearchCriteria supplies the quoted, comma-separated keys that fill the IN list, for
            ' example 'Customer','CustomerGroup'. The list is inserted as text, so its quoting
            ' comes entirely from CacheRepository's constructor.
            Dim LastModifiedOn As Date? = ScalarCommand.Execute(Of Date?)( _
                String.Format("SELECT MAX({0}) FROM {1} WHERE {2} IN ({3})", _
                                          "LastModifiedOn", _
                                          "[core].[Cache]", _
                                          "CacheKey", _
                                          criteria.SearchCriteria))

            ' The result has no value when none of the keys has a row, and that case counts as
            ' stale, so the caller reloads. The comparison is inclusive: data retrieved at
            ' 10:00:00 and modified at 10:00:00 gives True, so a change made in the same instant
            ' as a read is still picked up.
            Return (Not LastModifiedOn.HasValue OrElse LastModifiedOn.Value >= criteria.LastRetrievedOn)

        End Function

        Friend Function RefreshRequired(ByVal cacheKey As String, ByVal LastRetreivedOn As Date) As Boolean

            ' The Using blocks dispose the command and the connection manager when the method
            ' returns, including when the query throws.
            Using companyPlatformConnection As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using companyPlatformCommand As SqlCommand = companyPlatformConnection.Connection.CreateCommand
                    companyPlatformCommand.CommandType = CommandType.Text
                    companyPlatformCommand.CommandText = String.Format("SELECT {0} FROM {1} WHERE {2} = @CacheKey", _
                                                                  "LastModifiedOn", _
                                                                  "[core].[Cache]", _
                                                                  "CacheKey")
                    companyPlatformCommand.Parameters.AddWithValue("@CacheKey", cacheKey)
                    ' ExecuteScalar gives Nothing when no row matches. That converts to an empty
                    ' Date?, so a missing key reports a refresh as required, the same as in the
                    ' overload above.
                    Dim LastModifiedOn As Date? = CType(companyPlatformCommand.ExecuteScalar, Date?)
                    Return (Not LastModifiedOn.HasValue OrElse LastModifiedOn.Value >= LastRetreivedOn)
                End Using
            End Using

        End Function

#End Region

#Region " Items Deleted From Cache "

        ''' <summary>
        ''' Returns the UniqueId of every row recorded in [core].[CacheDeleted] under the key, in
        ''' the order the reader delivers them. A key with no rows gives an empty list rather than
        ''' Nothing.
        ''' </summary>
        Public Function ItemsDeletedFromCache(ByVal cacheKey As String, ByVal LastRetreivedOn As Date) As List(Of Integer)
            Dim objectsDeleted As New List(Of Integer)

            Using companyPlatformConnection As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using companyPlatformCommand As SqlCommand = companyPlatformConnection.Connection.CreateCommand
                    companyPlatformCommand.CommandType = CommandType.Text
                    ' The key is upper-cased before LOOKUP is removed, so every occurrence is
                    ' stripped in any casing and at any position: "CustomerLookup" becomes
                    ' "CUSTOMER". Unlike in RefreshRequired, the value bound here is upper case.
                    companyPlatformCommand.CommandText = String.Format("SELECT {0} FROM {1} WHERE {2} = @CacheKey", _
                                                                  "UniqueId", _
                                                                  "[core].[CacheDeleted]", _
                                                                  "CacheKey")
                    ' We want to remove any lookup prefix they may have been using for filtering\sorting validation
                    companyPlatformCommand.Parameters.AddWithValue("@CacheKey", cacheKey.ToUpper.Replace("LOOKUP", ""))

                    ' The wrapper reader is disposed before the list is returned. Each UniqueId is
                    ' read as an integer by column name.
                    Using edr As New ExtendedSafeDataReader(companyPlatformCommand.ExecuteReader)
                        While edr.Read
                            objectsDeleted.Add(edr.GetInteger("UniqueId"))
                        End While
                    End Using

                    Return objectsDeleted
                End Using
            End Using

        End Function

#End Region

#End Region

    End Module

End Namespace

#End Region
