' Holds the exact schema-qualified names and column names used to refer to the cr tables and
' views, so other code can build queries and read result columns through compile-time constants
' instead of repeating string literals. The nesting CR, then TABLES or VIEWS, then one class per
' table or view, then FIELDS gives each string a unique path, even where the same column name
' recurs in several places. Table classes expose TABLE_NAME and view classes expose VIEW_NAME.
' Each FIELDS class lists that object's column names. Nothing here runs or holds state, and the
' classes and constants can be read in any order.
Namespace Core.Data.Constants

    Partial Public Class CR

        Partial Public Class TABLES

            Partial Public Class SUPPLIER_JOURNAL_LINE_OFFSET

                ''' <summary>
                ''' This FIELDS class is a separate nested type from every other FIELDS in the file,
                ''' so identically named constants such as RECORD_STAMP never clash and must always
                ''' be reached through the full path of their parent class.
                ''' </summary>
                Public Class FIELDS
                    ''' <summary>
                    ''' Each of the three table classes in this file starts its FIELDS list with a
                    ''' column named after the table plus Id; this one follows that pattern.
                    ''' </summary>
                    Public Const SUPPLIER_JOURNAL_LINE_OFFSET_ID As String = "SupplierJournalLineOffsetId"
                    ''' <summary>
                    ''' The value is identical to
                    ''' SUPPLIER_JOURNAL_LINE_EXPANDED.FIELDS.SUPPLIER_JOURNAL_LINE_ID, so a value
                    ''' read from that view under this name can be matched against this column by
                    ''' equal strings.
                    ''' </summary>
                    Public Const SUPPLIER_JOURNAL_LINE_ID As String = "SupplierJournalLineId"
                    Public Const AMOUNT As String = "Amount"
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    ''' <summary>
                    ''' The string RecordStamp recurs in every table class here and in the journal
                    ''' line view; the constants differ only in path, so any one of them yields the
                    ''' same text.
                    ''' </summary>
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class

            End Class

            ''' <summary>
            ''' Table classes expose their object name as TABLE_NAME, while classes under VIEWS use
            ''' VIEW_NAME, so code handling both kinds must pick the member that matches its
            ''' container.
            ''' </summary>
            Public Class SUPPLIER_OFFSET_ALLOCATION
                ''' <summary>
                ''' The value is already schema-qualified and bracket-quoted, so it can be placed
                ''' into SQL text as is. Because it is a Const, the compiler copies the literal into
                ''' every calling assembly, and a changed value only takes effect after those
                ''' callers are recompiled.
                ''' </summary>
                Public Const TABLE_NAME As String = "[cr].[SupplierOffsetAllocation]"

                Public Class FIELDS
                    Public Const SUPPLIER_OFFSET_ALLOCATION_ID As String = "SupplierOffsetAllocationId"
                    ''' <summary>
                    ''' This Number column is a separate string from the Id column above, so code
                    ''' that looks up rows must choose between the two deliberately rather than
                    ''' treat them as aliases.
                    ''' </summary>
                    Public Const SUPPLIER_OFFSET_ALLOCATION_NUMBER As String = "SupplierOffsetAllocationNumber"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const USER_ID As String = "UserId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const NOTES As String = "Notes"
                    ''' <summary>
                    ''' Identifiers are the column names in upper snake case with a break before
                    ''' each capital letter, so ShowUnAllocated becomes SHOW_UN_ALLOCATED; keep that
                    ''' rule when adding constants so names can be found by the column they hold.
                    ''' </summary>
                    Public Const SHOW_UN_ALLOCATED As String = "ShowUnAllocated"
                    Public Const SHOW_ALLOCATED As String = "ShowAllocated"
                    ''' <summary>
                    ''' The start and end date columns are distinct strings, so a filter on a range
                    ''' has to refer to both constants.
                    ''' </summary>
                    Public Const ALLOCATED_START_DATE As String = "AllocatedStartDate"
                    Public Const ALLOCATED_END_DATE As String = "AllocatedEndDate"
                    ''' <summary>
                    ''' The BatchNo, SequenceNo and AuditNo trio appears again, with the same
                    ''' strings, in the line table below.
                    ''' </summary>
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    ''' <summary>
                    ''' The four creation and modification columns use the same strings here and in
                    ''' SUPPLIER_EXPANDED and SUPPLIER_EXPORT.
                    ''' </summary>
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class

            End Class

            ''' <summary>
            ''' This line table's FIELDS list is the longest of the three table classes in the file.
            ''' </summary>
            Public Class SUPPLIER_OFFSET_ALLOCATION_LINE
                ''' <summary>
                ''' The name is bracket-quoted like the header table's, so both can be spliced into
                ''' one statement without extra quoting.
                ''' </summary>
                Public Const TABLE_NAME As String = "[cr].[SupplierOffsetAllocationLine]"

                Public Class FIELDS
                    Public Const SUPPLIER_OFFSET_ALLOCATION_LINE_ID As String = "SupplierOffsetAllocationLineId"
                    ''' <summary>
                    ''' The value equals the first field of SUPPLIER_OFFSET_ALLOCATION.FIELDS, so
                    ''' header and line rows can be related by a column of the same name.
                    ''' </summary>
                    Public Const SUPPLIER_OFFSET_ALLOCATION_ID As String = "SupplierOffsetAllocationId"
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    ''' <summary>
                    ''' TransactionDate appears both here and in the header table, so a query that
                    ''' joins the two needs table qualifiers to tell the columns apart.
                    ''' </summary>
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const LINE_NO As String = "LineNo"
                    ''' <summary>
                    ''' Debit, Credit and Outstanding each have a Foreign-prefixed twin. The six
                    ''' strings are all different, so code that reads one amount has to use the
                    ''' constant from the matching set.
                    ''' </summary>
                    Public Const FOREIGN_DEBIT As String = "ForeignDebit"
                    Public Const FOREIGN_CREDIT As String = "ForeignCredit"
                    Public Const FOREIGN_OUTSTANDING As String = "ForeignOutstanding"
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const OUTSTANDING As String = "Outstanding"
                    Public Const REFERENCE As String = "Reference"
                    Public Const EXTERNAL_REFERENCE As String = "ExternalReference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    ''' <summary>
                    ''' CurrencyId, ExchangeRate and ExchangeRateIsFixed use the same strings as the
                    ''' journal line view's fields of those names.
                    ''' </summary>
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                    ''' <summary>
                    ''' The gain and loss columns come in a plain pair and an Offset-prefixed pair
                    ''' further down. The four strings are all different and are not
                    ''' interchangeable.
                    ''' </summary>
                    Public Const UN_REALISED_GAIN As String = "UnRealisedGain"
                    Public Const UN_REALISED_LOSS As String = "UnRealisedLoss"
                    Public Const PARENT_TRANSACTION_ID As String = "ParentTransactionId"
                    ''' <summary>
                    ''' The Offset-prefixed group that starts here covers an id, two amounts, the
                    ''' gain and loss pair and a date. Each is its own column, distinct from the
                    ''' unprefixed columns above.
                    ''' </summary>
                    Public Const OFFSET_ID As String = "OffsetId"
                    Public Const OFFSET_AMOUNT As String = "OffsetAmount"
                    Public Const OFFSET_BASE_AMOUNT As String = "OffsetBaseAmount"
                    Public Const OFFSET_UN_REALISED_GAIN As String = "OffsetUnRealisedGain"
                    Public Const OFFSET_UN_REALISED_LOSS As String = "OffsetUnRealisedLoss"
                    Public Const OFFSET_DATE As String = "OffsetDate"
                    ''' <summary>
                    ''' SourceId, ParentSourceId and ParentSourceLineNo are three separate columns.
                    ''' Only the last combines the parent source with a line number, mirroring the
                    ''' LineNo column above.
                    ''' </summary>
                    Public Const SOURCE_ID As String = "SourceId"
                    Public Const PARENT_SOURCE_ID As String = "ParentSourceId"
                    Public Const PARENT_SOURCE_LINE_NO As String = "ParentSourceLineNo"
                    Public Const PARENT_HAS_DISCOUNT As String = "ParentHasDiscount"
                    ''' <summary>
                    ''' OffsetAdjustment sits apart from the other Offset-prefixed columns in the
                    ''' list, but it follows the same naming rule.
                    ''' </summary>
                    Public Const OFFSET_ADJUSTMENT As String = "OffsetAdjustment"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class

            End Class

        End Class

        Partial Public Class VIEWS

            ''' <summary>
            ''' View classes keep the same shape as table classes, with the name constant called
            ''' VIEW_NAME and a nested FIELDS class, so lookups use CR.VIEWS.&lt;view&gt;.VIEW_NAME.
            ''' </summary>
            Public Class DEFAULTS_EXPANDED
                Public Const VIEW_NAME As String = "[cr].[DefaultsExpanded]"

                Public Class FIELDS
                    ''' <summary>
                    ''' Unlike the table classes, this FIELDS list does not begin with a column
                    ''' named after the object, so no constant here follows the &lt;name&gt;Id
                    ''' pattern for the view itself.
                    ''' </summary>
                    Public Const IMPORT_TAX_CODE_ID As String = "ImportTaxCodeId"
                    ''' <summary>
                    ''' ProjectLevel and ForceProject are each paired with a Journal-prefixed column
                    ''' further down, and both forms of each exist as separate strings.
                    ''' </summary>
                    Public Const PROJECT_LEVEL As String = "ProjectLevel"
                    Public Const FORCE_PROJECT As String = "ForceProject"
                    Public Const SHOW_AUTO_POSTING_SCREEN As String = "ShowAutoPostingScreen"
                    Public Const TRADING_TERM As String = "TradingTerm"
                    Public Const PROMPT_PAYMENT_DISCOUNT As String = "PromptPaymentDiscount"
                    Public Const PROMPT_PAYMENT_TEXT As String = "PromptPaymentText"
                    ''' <summary>
                    ''' AnalysisCodeLevel and ForceAnalysisCode likewise each have a
                    ''' Journal-prefixed twin near the end of this list.
                    ''' </summary>
                    Public Const ANALYSIS_CODE_LEVEL As String = "AnalysisCodeLevel"
                    Public Const FORCE_ANALYSIS_CODE As String = "ForceAnalysisCode"
                    Public Const RETRIEVE_DATE As String = "RetrieveDate"
                    Public Const TAXABLE_TAX_CODE_ID As String = "TaxableTaxCodeId"
                    Public Const NON_TAXABLE_TAX_CODE_ID As String = "NonTaxableTaxCodeId"
                    ''' <summary>
                    ''' In this view the withholding columns carry the AmountWithheld infix, whereas
                    ''' SUPPLIER_EXPANDED names its columns WithholdingMethod and WithholdingRate. A
                    ''' constant from one view therefore cannot stand in for the other.
                    ''' </summary>
                    Public Const WITHHOLDING_AMOUNT_WITHHELD_METHOD As String = "WithholdingAmountWithheldMethod"
                    Public Const WITHHOLDING_AMOUNT_WITHHELD_RATE As String = "WithholdingAmountWithheldRate"
                    Public Const WITHHOLDING_AMOUNT_WITHHELD_MINIMUM_THRESHOLD As String = "WithholdingAmountWithheldMinimumThreshold"
                    Public Const WITHHOLDING_AMOUNT_WITHHELD_MAXIMUM_THRESHOLD As String = "WithholdingAmountWithheldMaximumThreshold"
                    Public Const AUTO_CREATE_ORDER_FROM_REQUISITION As String = "AutoCreateOrderFromRequisition"
                    Public Const ENTER_ORDER_DETAILS As String = "EnterOrderDetails"
                    Public Const AUTO_ALLOCATE_ON_SUGGEST_ORDER As String = "AutoAllocateOnSuggestOrder"
                    ''' <summary>
                    ''' This is the first of the four Journal-prefixed twins of the project and
                    ''' analysis-code columns listed above.
                    ''' </summary>
                    Public Const JOURNAL_PROJECT_LEVEL As String = "JournalProjectLevel"
                    Public Const FORCE_JOURNAL_PROJECT As String = "ForceJournalProject"
                    Public Const JOURNAL_ANALYSIS_CODE_LEVEL As String = "JournalAnalysisCodeLevel"
                    Public Const FORCE_JOURNAL_ANALYSIS_CODE As String = "ForceJournalAnalysisCode"
                End Class

            End Class

            ''' <summary>
            ''' The analytic view mixes supplier-level and line-level columns, and several concepts
            ''' appear twice under different prefixes.
            ''' </summary>
            Public Class SUPPLIER_ANALYTIC
                Public Const VIEW_NAME As String = "[cr].[SupplierAnalytic]"

                Public Class FIELDS
                    ''' <summary>
                    ''' ObjectId and ObjectTypeId are listed separately from TransactionId and
                    ''' TransactionTypeId, so each pair must be read with its own constants.
                    ''' </summary>
                    Public Const OBJECT_ID As String = "ObjectId"
                    Public Const OBJECT_TYPE_ID As String = "ObjectTypeId"
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const SUPPLIER_CODE As String = "SupplierCode"
                    Public Const SUPPLIER_NAME As String = "SupplierName"
                    ''' <summary>
                    ''' SupplierSortCode here and the plain SortCode further down are two different
                    ''' columns of this view, so the prefix decides which one is read.
                    ''' </summary>
                    Public Const SUPPLIER_GROUP_CODE As String = "SupplierGroupCode"
                    Public Const SUPPLIER_GROUP_DESCRIPTION As String = "SupplierGroupDescription"
                    Public Const SUPPLIER_SORT_CODE As String = "SupplierSortCode"
                    Public Const SUPPLIER_SORT_CODE_DESCRIPTION As String = "SupplierSortCodeDescription"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const PURCHASE_ID As String = "PurchaseId"
                    Public Const DESCRIPTION As String = "Description"
                    ''' <summary>
                    ''' UnitCost, Cost, CostInclDiscount and Total are four separate amount columns,
                    ''' so a change to one constant does not affect the others.
                    ''' </summary>
                    Public Const UNIT_COST As String = "UnitCost"
                    Public Const COST As String = "Cost"
                    Public Const COST_INCL_DISCOUNT As String = "CostInclDiscount"
                    Public Const TOTAL As String = "Total"
                    ''' <summary>
                    ''' Account, product, analysis code, project, location, tax code, cost centre,
                    ''' stage and cost category each appear as a code and description pair, and some
                    ''' also have an Id.
                    ''' </summary>
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const ACCOUNT_CODE As String = "AccountCode"
                    Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const PRODUCT_CODE As String = "ProductCode"
                    Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
                    Public Const ACCOUNT_TYPE As String = "AccountType"
                    Public Const SORT_CODE As String = "SortCode"
                    Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                    Public Const JOB_ID As String = "JobId"
                    Public Const ANALYSIS_CODE As String = "AnalysisCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    ''' <summary>
                    ''' Project has three columns here, code, name and description, while most other
                    ''' groups in this view have only two.
                    ''' </summary>
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_NAME As String = "ProjectName"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const LOCATION_CODE As String = "LocationCode"
                    Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                    Public Const TAX_CODE As String = "TaxCode"
                    Public Const TAX_CODE_DESCRIPTION As String = "TaxCodeDescription"
                    Public Const PURCHASE_TYPE As String = "PurchaseType"
                    ''' <summary>
                    ''' Quantity is the only count-like column among the amounts in this view.
                    ''' </summary>
                    Public Const QUANTITY As String = "Quantity"
                    Public Const COST_CENTRE_CODE As String = "CostCentreCode"
                    Public Const COST_CENTRE_DESCRIPTION As String = "CostCentreDescription"
                    Public Const STAGE_CODE As String = "StageCode"
                    Public Const STAGE_DESCRIPTION As String = "StageDescription"
                    Public Const COST_CATEGORY_CODE As String = "CostCategoryCode"
                    Public Const COST_CATEGORY_DESCRIPTION As String = "CostCategoryDescription"
                End Class

            End Class

            ''' <summary>
            ''' SUPPLIER_EXPANDED and SUPPLIER_EXPORT cover many of the same supplier attributes
            ''' under partly different column names, so compare the strings rather than the
            ''' identifiers when moving code between them.
            ''' </summary>
            Public Class SUPPLIER_EXPANDED
                Public Const VIEW_NAME As String = "[cr].[SupplierExpanded]"

                Public Class FIELDS
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    ''' <summary>
                    ''' The group id column is GroupId in this view but SupplierGroupId in
                    ''' SUPPLIER_EXPORT.
                    ''' </summary>
                    Public Const GROUP_ID As String = "GroupId"
                    Public Const CODE As String = "Code"
                    Public Const NAME As String = "Name"
                    Public Const TRADING_NAME As String = "TradingName"
                    Public Const SORT_CODE_ID As String = "SortCodeId"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const REFERENCE_NUMBER_REQUIRED As String = "ReferenceNumberRequired"
                    Public Const TAX_STATUS_ID As String = "TaxStatusId"
                    Public Const TAX_STATUS As String = "TaxStatus"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    ''' <summary>
                    ''' Here the tax code column is TaxCodeCode, whereas SUPPLIER_EXPORT uses
                    ''' TaxCode. The identifier TAX_CODE_CODE follows the column name as it stands.
                    ''' </summary>
                    Public Const TAX_CODE_CODE As String = "TaxCodeCode"
                    Public Const TAX_CODE_DESCRIPTION As String = "TaxCodeDescription"
                    Public Const CREDIT_LIMIT As String = "CreditLimit"
                    Public Const TAX_NUMBER As String = "TaxNumber"
                    Public Const REMARKS As String = "Remarks"
                    Public Const OUTLOOK_FOLDER As String = "OutlookFolder"
                    Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                    Public Const WEBSITE As String = "Website"
                    Public Const NOTES As String = "Notes"
                    ''' <summary>
                    ''' Digits stay attached to the word, so Telephone1 becomes TELEPHONE1 rather
                    ''' than TELEPHONE_1.
                    ''' </summary>
                    Public Const TELEPHONE1 As String = "Telephone1"
                    Public Const TELEPHONE2 As String = "Telephone2"
                    Public Const EMAIL As String = "Email"
                    Public Const FAX As String = "Fax"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    ''' <summary>
                    ''' The group code column is GroupCode here but Group in SUPPLIER_EXPORT.
                    ''' </summary>
                    Public Const GROUP_CODE As String = "GroupCode"
                    Public Const GROUP_DESCRIPTION As String = "GroupDescription"
                    ''' <summary>
                    ''' This view has currency code and formatting columns but, unlike
                    ''' SUPPLIER_EXPORT, no CurrencyId constant.
                    ''' </summary>
                    Public Const CURRENCY_CODE As String = "CurrencyCode"
                    Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
                    Public Const CURRENCY_DECIMALS As String = "CurrencyDecimals"
                    Public Const CURRENCY_SYMBOL As String = "CurrencySymbol"
                    Public Const CURRENCY_MAJOR_UNIT As String = "CurrencyMajorUnit"
                    Public Const CURRENCY_MINOR_UNIT As String = "CurrencyMinorUnit"
                    Public Const CURRENCY_DECIMAL_SEPARATOR As String = "CurrencyDecimalSeparator"
                    Public Const CURRENCY_THOUSAND_SEPARATOR As String = "CurrencyThousandSeparator"
                    ''' <summary>
                    ''' The physical and postal address blocks use identical suffixes, so only the
                    ''' prefix tells the two addresses apart.
                    ''' </summary>
                    Public Const PHYSICAL_STREET As String = "PhysicalStreet"
                    Public Const PHYSICAL_SUBURB As String = "PhysicalSuburb"
                    Public Const PHYSICAL_STATE As String = "PhysicalState"
                    Public Const PHYSICAL_POST_CODE As String = "PhysicalPostCode"
                    Public Const PHYSICAL_COUNTRY As String = "PhysicalCountry"
                    Public Const POSTAL_STREET As String = "PostalStreet"
                    Public Const POSTAL_SUBURB As String = "PostalSuburb"
                    Public Const POSTAL_STATE As String = "PostalState"
                    Public Const POSTAL_POST_CODE As String = "PostalPostCode"
                    Public Const POSTAL_COUNTRY As String = "PostalCountry"
                    Public Const TRADING_TERM_DESCRIPTION As String = "TradingTermDescription"
                    Public Const TRADING_TERM_TYPE As String = "TradingTermType"
                    Public Const TRADING_TERM_DAYS As String = "TradingTermDays"
                    Public Const WITHHOLDING_METHOD As String = "WithholdingMethod"
                    ''' <summary>
                    ''' The sort code column is SortCodeCode here and SortCode in SUPPLIER_EXPORT.
                    ''' </summary>
                    Public Const SORT_CODE_CODE As String = "SortCodeCode"
                    Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                    Public Const CONTACT_SALUTATION As String = "ContactSalutation"
                    Public Const CONTACT_FIRST_NAME As String = "ContactFirstName"
                    Public Const CONTACT_LAST_NAME As String = "ContactLastName"
                    Public Const CONTACT_POSITION As String = "ContactPosition"
                    Public Const CONTACT_TELEPHONE As String = "ContactTelephone"
                    Public Const CONTACT_MOBILE As String = "ContactMobile"
                    Public Const CONTACT_FAX As String = "ContactFax"
                    Public Const CONTACT_EMAIL As String = "ContactEmail"
                    ''' <summary>
                    ''' The BankAccount-prefixed columns use the same six strings in both supplier
                    ''' views.
                    ''' </summary>
                    Public Const BANK_ACCOUNT_BANK_NAME As String = "BankAccountBankName"
                    Public Const BANK_ACCOUNT_BRANCH_NAME As String = "BankAccountBranchName"
                    Public Const BANK_ACCOUNT_BANK_BRANCH_NUMBER As String = "BankAccountBankBranchNumber"
                    Public Const BANK_ACCOUNT_ACCOUNT_NUMBER As String = "BankAccountAccountNumber"
                    Public Const BANK_ACCOUNT_PAYEE_REFERENCE As String = "BankAccountPayeeReference"
                    Public Const BANK_ACCOUNT_ACCOUNT_NAME As String = "BankAccountAccountName"
                    ''' <summary>
                    ''' Acronym columns keep their capitals as one word, so IBAN and SWIFT are not
                    ''' split at each letter.
                    ''' </summary>
                    Public Const IBAN As String = "IBAN"
                    Public Const SWIFT As String = "SWIFT"
                    ''' <summary>
                    ''' The analysis code column is AnalysisCodeCode here and AnalysisCode in
                    ''' SUPPLIER_EXPORT.
                    ''' </summary>
                    Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    ''' <summary>
                    ''' The purchase location column is PurchaseLocationCode here and
                    ''' PurchaseLocation in SUPPLIER_EXPORT.
                    ''' </summary>
                    Public Const PURCHASE_LOCATION_CODE As String = "PurchaseLocationCode"
                    Public Const PURCHASE_LOCATION_DESCRIPTION As String = "PurchaseLocationDescription"
                    Public Const PROMPT_PAYMENT_DISCOUNT As String = "PromptPaymentDiscount"
                    Public Const PROMPT_PAYMENT_TEXT As String = "PromptPaymentText"
                    ''' <summary>
                    ''' WithholdingMethodId and WithholdingMethod are separate columns, as are
                    ''' AccountingMethodId and AccountingMethod and TradingTermId and
                    ''' TradingTermDescription.
                    ''' </summary>
                    Public Const WITHHOLDING_METHOD_ID As String = "WithholdingMethodId"
                    Public Const WITHHOLDING_RATE As String = "WithholdingRate"
                    Public Const WITHHOLDING_MINIMUM_THRESHOLD As String = "WithholdingMinimumThreshold"
                    Public Const WITHHOLDING_MAXIMUM_THRESHOLD As String = "WithholdingMaximumThreshold"
                    ''' <summary>
                    ''' The Voluntary group mirrors the Withholding rate and threshold columns with
                    ''' a VoluntaryUsed column added.
                    ''' </summary>
                    Public Const VOLUNTARY_USED As String = "VoluntaryUsed"
                    Public Const VOLUNTARY_RATE As String = "VoluntaryRate"
                    Public Const VOLUNTARY_MINIMUM_THRESHOLD As String = "VoluntaryMinimumThreshold"
                    Public Const VOLUNTARY_MAXIMUM_THRESHOLD As String = "VoluntaryMaximumThreshold"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const PURCHASE_LOCATION_ID As String = "PurchaseLocationId"
                    Public Const ACCOUNTING_METHOD As String = "AccountingMethod"
                    Public Const TRADING_TERM_ID As String = "TradingTermId"
                    Public Const ACCOUNTING_METHOD_ID As String = "AccountingMethodId"
                    Public Const REMINDER_COUNT As String = "ReminderCount"
                    Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                    Public Const BLOCK_INVOICE_PAYMENTS As String = "BlockInvoicePayments"
                    ''' <summary>
                    ''' The head office columns use the same four strings in this view and in
                    ''' SUPPLIER_EXPORT.
                    ''' </summary>
                    Public Const HEAD_OFFICE_ID As String = "HeadOfficeId"
                    Public Const HEAD_OFFICE_CODE As String = "HeadOfficeCode"
                    Public Const HEAD_OFFICE_NAME As String = "HeadOfficeName"
                    Public Const HEAD_OFFICE_TRADING_NAME As String = "HeadOfficeTradingName"
                    Public Const MINIMUM_ORDER As String = "MinimumOrder"
                    Public Const MINIMUM_FREE_FREIGHT_ORDER As String = "MinimumFreeFreightOrder"
                End Class

            End Class

            ''' <summary>
            ''' This view's FIELDS class begins with eight OutputMethod columns, one for each of the
            ''' eight document columns in SUPPLIER_CONTACT_EXPORT, from PurchaseRequisition through
            ''' Receipt.
            ''' </summary>
            Public Class SUPPLIER_EXPORT
                Public Const VIEW_NAME As String = "[cr].[SupplierExport]"

                Public Class FIELDS
                    Public Const PURCHASE_REQUISITION_OUTPUT_METHOD As String = "PurchaseRequisitionOutputMethod"
                    Public Const PURCHASE_ORDER_OUTPUT_METHOD As String = "PurchaseOrderOutputMethod"
                    Public Const PURCHASE_DELIVERY_OUTPUT_METHOD As String = "PurchaseDeliveryOutputMethod"
                    Public Const PURCHASE_INVOICE_OUTPUT_METHOD As String = "PurchaseInvoiceOutputMethod"
                    Public Const PURCHASE_RETURN_OUTPUT_METHOD As String = "PurchaseReturnOutputMethod"
                    Public Const PURCHASE_CREDIT_OUTPUT_METHOD As String = "PurchaseCreditOutputMethod"
                    Public Const PAYMENT_OUTPUT_METHOD As String = "PaymentOutputMethod"
                    Public Const RECEIPT_OUTPUT_METHOD As String = "ReceiptOutputMethod"
                    ''' <summary>
                    ''' From here on most columns match SUPPLIER_EXPANDED by value. The exceptions
                    ''' are the Group, SortCode, TaxCode, AnalysisCode and PurchaseLocation variants
                    ''' noted there, plus TaxDescription in place of TaxCodeDescription.
                    ''' </summary>
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const CODE As String = "Code"
                    Public Const NAME As String = "Name"
                    Public Const TRADING_NAME As String = "TradingName"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                    Public Const SUPPLIER_GROUP_ID As String = "SupplierGroupId"
                    ''' <summary>
                    ''' GROUP is a reserved word in T-SQL, so if this unbracketed column name is
                    ''' concatenated into SQL text it has to be quoted, for example as [Group].
                    ''' </summary>
                    Public Const GROUP As String = "Group"
                    Public Const GROUP_DESCRIPTION As String = "GroupDescription"
                    Public Const CURRENCY_CODE As String = "CurrencyCode"
                    ''' <summary>
                    ''' Of the two supplier views, only this one includes CurrencyId.
                    ''' </summary>
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
                    Public Const CURRENCY_DECIMALS As String = "CurrencyDecimals"
                    Public Const CURRENCY_SYMBOL As String = "CurrencySymbol"
                    Public Const CURRENCY_MAJOR_UNIT As String = "CurrencyMajorUnit"
                    Public Const CURRENCY_MINOR_UNIT As String = "CurrencyMinorUnit"
                    Public Const CURRENCY_DECIMAL_SEPARATOR As String = "CurrencyDecimalSeparator"
                    Public Const CURRENCY_THOUSAND_SEPARATOR As String = "CurrencyThousandSeparator"
                    Public Const SORT_CODE_ID As String = "SortCodeId"
                    Public Const SORT_CODE As String = "SortCode"
                    Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                    Public Const TAX_NUMBER As String = "TaxNumber"
                    Public Const ACCOUNTING_METHOD_ID As String = "AccountingMethodId"
                    Public Const ACCOUNTING_METHOD As String = "AccountingMethod"
                    Public Const TRADING_TERM_TYPE As String = "TradingTermType"
                    Public Const TRADING_TERM_ID As String = "TradingTermId"
                    Public Const TRADING_TERM As String = "TradingTerm"
                    Public Const CREDIT_LIMIT As String = "CreditLimit"
                    Public Const PROMPT_PAYMENT_DISCOUNT As String = "PromptPaymentDiscount"
                    Public Const PROMPT_PAYMENT_TEXT As String = "PromptPaymentText"
                    ''' <summary>
                    ''' The withholding method columns here use the AmountWithheld infix, as in
                    ''' DEFAULTS_EXPANDED, while the rate and threshold columns below keep the
                    ''' shorter Withholding prefix.
                    ''' </summary>
                    Public Const WITHHOLDING_AMOUNT_WITHHELD_METHOD_ID As String = "WithholdingAmountWithheldMethodId"
                    Public Const WITHHOLDING_AMOUNT_WITHHELD_METHOD As String = "WithholdingAmountWithheldMethod"
                    Public Const REFERENCE_NUMBER_REQUIRED As String = "ReferenceNumberRequired"
                    Public Const WITHHOLDING_RATE As String = "WithholdingRate"
                    Public Const WITHHOLDING_MINIMUM_THRESHOLD As String = "WithholdingMinimumThreshold"
                    Public Const WITHHOLDING_MAXIMUM_THRESHOLD As String = "WithholdingMaximumThreshold"
                    Public Const VOLUNTARY_USED As String = "VoluntaryUsed"
                    Public Const VOLUNTARY_RATE As String = "VoluntaryRate"
                    Public Const VOLUNTARY_MINIMUM_THRESHOLD As String = "VoluntaryMinimumThreshold"
                    Public Const VOLUNTARY_MAXIMUM_THRESHOLD As String = "VoluntaryMaximumThreshold"
                    Public Const TELEPHONE1 As String = "Telephone1"
                    Public Const TELEPHONE2 As String = "Telephone2"
                    Public Const FAX As String = "Fax"
                    Public Const WEBSITE As String = "Website"
                    Public Const EMAIL As String = "Email"
                    Public Const OUTLOOK_FOLDER As String = "OutlookFolder"
                    Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                    Public Const REMARKS As String = "Remarks"
                    Public Const NOTES As String = "Notes"
                    Public Const BLOCK_INVOICE_PAYMENTS As String = "BlockInvoicePayments"
                    Public Const PHYSICAL_STREET As String = "PhysicalStreet"
                    Public Const PHYSICAL_SUBURB As String = "PhysicalSuburb"
                    Public Const PHYSICAL_STATE As String = "PhysicalState"
                    Public Const PHYSICAL_POST_CODE As String = "PhysicalPostCode"
                    Public Const PHYSICAL_COUNTRY As String = "PhysicalCountry"
                    Public Const POSTAL_STREET As String = "PostalStreet"
                    Public Const POSTAL_SUBURB As String = "PostalSuburb"
                    Public Const POSTAL_STATE As String = "PostalState"
                    Public Const POSTAL_POST_CODE As String = "PostalPostCode"
                    Public Const POSTAL_COUNTRY As String = "PostalCountry"
                    Public Const BANK_ACCOUNT_BANK_NAME As String = "BankAccountBankName"
                    Public Const BANK_ACCOUNT_BRANCH_NAME As String = "BankAccountBranchName"
                    Public Const BANK_ACCOUNT_BANK_BRANCH_NUMBER As String = "BankAccountBankBranchNumber"
                    Public Const BANK_ACCOUNT_ACCOUNT_NAME As String = "BankAccountAccountName"
                    Public Const BANK_ACCOUNT_ACCOUNT_NUMBER As String = "BankAccountAccountNumber"
                    Public Const BANK_ACCOUNT_PAYEE_REFERENCE As String = "BankAccountPayeeReference"
                    Public Const IBAN As String = "IBAN"
                    Public Const SWIFT As String = "SWIFT"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const ANALYSIS_CODE As String = "AnalysisCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    Public Const TAX_STATUS_ID As String = "TaxStatusId"
                    Public Const TAX_STATUS As String = "TaxStatus"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const TAX_CODE As String = "TaxCode"
                    ''' <summary>
                    ''' The tax description column is TaxDescription here, not TaxCodeDescription as
                    ''' in SUPPLIER_EXPANDED.
                    ''' </summary>
                    Public Const TAX_DESCRIPTION As String = "TaxDescription"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const PURCHASE_LOCATION_ID As String = "PurchaseLocationId"
                    Public Const PURCHASE_LOCATION As String = "PurchaseLocation"
                    Public Const PURCHASE_LOCATION_DESCRIPTION As String = "PurchaseLocationDescription"
                    Public Const HEAD_OFFICE_ID As String = "HeadOfficeId"
                    Public Const HEAD_OFFICE_CODE As String = "HeadOfficeCode"
                    Public Const HEAD_OFFICE_NAME As String = "HeadOfficeName"
                    Public Const HEAD_OFFICE_TRADING_NAME As String = "HeadOfficeTradingName"
                    Public Const MINIMUM_ORDER As String = "MinimumOrder"
                    Public Const MINIMUM_FREE_FREIGHT_ORDER As String = "MinimumFreeFreightOrder"
                End Class

            End Class

            ''' <summary>
            ''' Contact rows carry both Supplier and SupplierId, which are separate columns.
            ''' </summary>
            Public Class SUPPLIER_CONTACT_EXPORT
                Public Const VIEW_NAME As String = "[cr].[SupplierContactExport]"

                Public Class FIELDS
                    Public Const SUPPLIER As String = "Supplier"
                    Public Const CODE As String = "Code"
                    ''' <summary>
                    ''' IsPrimary and SendStatement sit among the plain contact details.
                    ''' </summary>
                    Public Const IS_PRIMARY As String = "IsPrimary"
                    Public Const SALUTATION As String = "Salutation"
                    Public Const FIRST_NAME As String = "FirstName"
                    Public Const LAST_NAME As String = "LastName"
                    Public Const EMAIL As String = "Email"
                    Public Const TELEPHONE As String = "Telephone"
                    Public Const FAX As String = "Fax"
                    Public Const MOBILE As String = "Mobile"
                    Public Const POSITION As String = "Position"
                    Public Const SEND_STATEMENT As String = "SendStatement"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    ''' <summary>
                    ''' These eight document columns match by position the eight OutputMethod
                    ''' columns at the top of SUPPLIER_EXPORT, with the OutputMethod suffix dropped.
                    ''' </summary>
                    Public Const PURCHASE_REQUISITION As String = "PurchaseRequisition"
                    Public Const PURCHASE_ORDER As String = "PurchaseOrder"
                    Public Const PURCHASE_DELIVERY As String = "PurchaseDelivery"
                    Public Const PURCHASE_INVOICE As String = "PurchaseInvoice"
                    Public Const PURCHASE_RETURN As String = "PurchaseReturn"
                    Public Const PURCHASE_CREDIT As String = "PurchaseCredit"
                    Public Const PAYMENT As String = "Payment"
                    Public Const RECEIPT As String = "Receipt"
                End Class

            End Class

            ''' <summary>
            ''' Each row pairs a supplier with a delivery method. SupplierDeliveryMethodId is listed
            ''' first, followed by the supplier and delivery method columns.
            ''' </summary>
            Public Class SUPPLIER_DELIVERY_METHOD_EXPORT
                Public Const VIEW_NAME As String = "[cr].[SupplierDeliveryMethodExport]"

                Public Class FIELDS
                    Public Const SUPPLIER_DELIVERY_METHOD_ID As String = "SupplierDeliveryMethodId"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    ''' <summary>
                    ''' Supplier and SupplierName are separate columns, the same way DeliveryMethod
                    ''' and DeliveryMethodDescription are.
                    ''' </summary>
                    Public Const SUPPLIER As String = "Supplier"
                    Public Const SUPPLIER_NAME As String = "SupplierName"
                    Public Const DELIVERY_METHOD_ID As String = "DeliveryMethodId"
                    Public Const DELIVERY_METHOD As String = "DeliveryMethod"
                    Public Const DELIVERY_METHOD_DESCRIPTION As String = "DeliveryMethodDescription"
                    Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                    ''' <summary>
                    ''' Priority is the only ordering column in this view. Whether lower or higher
                    ''' values come first is not decided here.
                    ''' </summary>
                    Public Const PRIORITY As String = "Priority"
                End Class

            End Class

            ''' <summary>
            ''' The journal line view shares many columns with the supplier journal line and offset
            ''' constants above, including SupplierJournalLineId and RecordStamp.
            ''' </summary>
            Public Class SUPPLIER_JOURNAL_LINE_EXPANDED
                Public Const VIEW_NAME As String = "[cr].[SupplierJournalLineExpanded]"

                Public Class FIELDS
                    Public Const SUPPLIER_JOURNAL_LINE_ID As String = "SupplierJournalLineId"
                    Public Const SUPPLIER_JOURNAL_ID As String = "SupplierJournalId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const REFERENCE As String = "Reference"
                    Public Const DESCRIPTION As String = "Description"
                    ''' <summary>
                    ''' Debit and Credit each have a Foreign-prefixed twin, the same pattern as in
                    ''' the offset allocation line table.
                    ''' </summary>
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const FOREIGN_DEBIT As String = "ForeignDebit"
                    Public Const FOREIGN_CREDIT As String = "ForeignCredit"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    ''' <summary>
                    ''' SystemExchangeRate is a separate column from ExchangeRate. The table
                    ''' constants in this file have no SystemExchangeRate field.
                    ''' </summary>
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const NOTES As String = "Notes"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    ''' <summary>
                    ''' The unprefixed Code and Name columns sit next to prefixed ones such as
                    ''' AccountCode and AccountName, so each prefix selects a different column.
                    ''' </summary>
                    Public Const CODE As String = "Code"
                    Public Const NAME As String = "Name"
                    Public Const ACCOUNT_CODE As String = "AccountCode"
                    Public Const ACCOUNT_NAME As String = "AccountName"
                    ''' <summary>
                    ''' Account has four columns in this view: code, name, number and description.
                    ''' </summary>
                    Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                    Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
                    ''' <summary>
                    ''' The analysis code pair uses the same AnalysisCodeCode form as
                    ''' SUPPLIER_EXPANDED.
                    ''' </summary>
                    Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const PROJECT_NAME As String = "ProjectName"
                    Public Const CURRENCY_CODE As String = "CurrencyCode"
                    Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
                End Class

            End Class

            Partial Public Class PURCHASE_CREDIT_EXPANDED
                ''' <summary>
                ''' The class is declared Partial, so this VIEW_NAME merges with any other members
                ''' declared for PURCHASE_CREDIT_EXPANDED in the namespace. A second VIEW_NAME in
                ''' any of those declarations would be a compile error.
                ''' </summary>
                Public Const VIEW_NAME As String = "[cr].[PurchaseCreditExpanded]"
            End Class

        End Class

    End Class

End Namespace
