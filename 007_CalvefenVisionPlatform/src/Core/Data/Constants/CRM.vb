''' -----------------------------------------------------------------------------
''' Project	 : Calvefen.Vision.Platform.Core.Data
''' Component : crm
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Use as a helper to avoid having to have loads of SQL calls all over...
''' </summary>
''' -----------------------------------------------------------------------------
Namespace Core.Data.Constants

    ''' <summary>
    ''' Every value here is a Const, and the compiler copies Const values into each assembly that
    ''' uses them. Renaming a database object means changing the string here and rebuilding every
    ''' calling project; a caller built earlier keeps sending the old name. The nested classes hold
    ''' only constants and carry no state.
    ''' </summary>
    Public Class CRM

#Region " Stored Proccedures "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Groups the various stored proc names and params.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Class STORED_PROCS

#Region " getCaseFileActions "
            ''' <summary>
            ''' Each class under STORED_PROCS pairs a ROUTINE_NAME with a PARAMETERS class. The
            ''' routine name is schema-qualified and bracketed. Parameter values keep the "@" as the
            ''' procedure declares it, so the spelling must match the declaration exactly. The order
            ''' of the constants carries no meaning. This procedure takes the user id and an order
            ''' argument as well as the case file id.
            ''' </summary>
            Public Class GET_CASE_FILE_ACTIONS
                ''' <summary>
                ''' Each ROUTINE_NAME holds the procedure as "[schema].[name]", with each part in
                ''' its own brackets. SQL Server accepts that form as the command text of a stored
                ''' procedure call. Keeping the brackets in the constant means callers pass it
                ''' unchanged. Searching the solution for the bracketed text finds every call site
                ''' of one procedure.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[crm].[getCaseFileActions]"
                ''' <summary>
                ''' PARAMETERS is nested inside its own procedure class, so two procedures can each
                ''' declare a CASE_FILE_ID without a clash. A reference such as
                ''' GET_CASE_FILE_ACTIONS.PARAMETERS.CASE_FILE_ID names one argument of one
                ''' procedure. Copying a constant from one procedure's PARAMETERS into code for
                ''' another is only right when the two spellings match.
                ''' </summary>
                Public Class PARAMETERS
                    Public Const CASE_FILE_ID As String = "@CaseFileId"
                    Public Const USER_ID As String = "@UserId"
                    Public Const ORDER As String = "@Order"
                End Class
            End Class
#End Region

#Region " getActivityExist"
            ''' <summary>
            ''' Existence is checked by parent id and the parent's full type name. The short
            ''' ParentType is not used, so a link saved with a different full name for the same
            ''' parent is not found.
            ''' </summary>
            Public Class GET_ACTIVITY_EXIST
                ''' <summary>
                ''' The routine takes the same two constants as GET_CASE_FILE_EXIST, with identical
                ''' spellings. Code that checks a parent for both activities and case files can
                ''' build the id and full type name once and send the pair to each routine.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[crm].[getActivityExist]"
                Public Class PARAMETERS
                    Public Const PARENT_ID As String = "@ParentId"
                    Public Const PARENT_TYPE_FULL_NAME As String = "@ParentTypeFullName"
                End Class
            End Class
#End Region

#Region " getCaseFileExist "
            ''' <summary>
            ''' Same parameter pair as GET_ACTIVITY_EXIST. Case files and activities are checked
            ''' against a parent in the same way.
            ''' </summary>
            Public Class GET_CASE_FILE_EXIST
                ''' <summary>
                ''' Only the routine name separates this class from GET_ACTIVITY_EXIST. A change to
                ''' the parameter pair of one usually needs the same change to the other.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[crm].[getCaseFileExist]"
                Public Class PARAMETERS
                    Public Const PARENT_ID As String = "@ParentId"
                    Public Const PARENT_TYPE_FULL_NAME As String = "@ParentTypeFullName"
                End Class
            End Class
#End Region

#Region " getSaleLinkInfo "
            Public Class GET_SALE_LINK_INFO
                Public Const ROUTINE_NAME As String = "[crm].[getSaleLinkInfo]"
                Public Class PARAMETERS
                    Public Const SALE_ID As String = "@SaleId"
                End Class
            End Class
#End Region

#Region " mergeSaleLink "
            ''' <summary>
            ''' The parameter set matches MERGE_CASE_FILE_LINK one for one. Both take their own link
            ''' id and the owning record's id, then parent id, short parent type, parent full type
            ''' name, comments and the last-modified pair. Neither link merge takes an application
            ''' key, while most record merges in this file do.
            ''' </summary>
            Public Class MERGE_SALE_LINK
                Public Const ROUTINE_NAME As String = "[crm].[mergeSaleLink]"
                Public Class PARAMETERS
                    Public Const SALE_LINK_ID As String = "@SaleLinkId"
                    Public Const SALE_ID As String = "@SaleId"
                    Public Const PARENT_ID As String = "@ParentId"
                    ''' <summary>
                    ''' Fill the short type and the full type name from the same parent object. A
                    ''' row whose two type values describe different parents would be found by one
                    ''' kind of reader and not the other, because the existence checks and
                    ''' DELETE_TRANSACTION_LINKS key on different columns.
                    ''' </summary>
                    Public Const PARENT_TYPE As String = "@ParentType"
                    Public Const PARENT_TYPE_FULL_NAME As String = "@ParentTypeFullName"
                    ''' <summary>
                    ''' The SaleLink FIELDS list has no Comments column; its listed text column is
                    ''' Description. MERGE_CASE_FILE_LINK and the CaseFileLink table pair the same
                    ''' two names.
                    ''' </summary>
                    Public Const COMMENTS As String = "@Comments"
                    ''' <summary>
                    ''' The last-modified user and time come from the caller. SaleLink also lists
                    ''' CreatedBy and CreatedOn columns, but this argument list carries no value for
                    ''' either.
                    ''' </summary>
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                End Class
            End Class
#End Region

#Region " deleteSaleLink"
            ''' <summary>
            ''' Deletes one link by its own id; parent id and type are not used.
            ''' </summary>
            Public Class DELETE_SALE_LINK
                Public Const ROUTINE_NAME As String = "[crm].[deleteSaleLink]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Only the link's own id is passed. Code that wants to remove a sale's link to
                    ''' a given parent must first learn that link id, for example from
                    ''' GET_SALE_LINK_INFO results.
                    ''' </summary>
                    Public Const SALE_LINK_ID As String = "@SaleLinkId"
                End Class
            End Class
#End Region

#Region " getLeadInfo "
            ''' <summary>
            ''' Takes a user id and a last retrieval date. GET_OPPORTUNITY_INFO, GET_CASE_FILE_INFO
            ''' and GET_ACTVITY_INFO take the same date under the same parameter name.
            ''' </summary>
            Public Class GET_LEAD_INFO
                Public Const ROUTINE_NAME As String = "[crm].[getLeadInfo]"
                Public Class PARAMETERS
                    Public Const USER_ID As String = "@UserId"
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
                End Class
            End Class
#End Region

#Region " getLeadIdsRemovedFromCache "
            ''' <summary>
            ''' Same user id and last retrieval date as GET_LEAD_INFO, plus a set of lead ids. The
            ''' two calls need the same user and date so their results line up.
            ''' </summary>
            Public Class GET_LEAD_IDS_REMOVED_FROM_CACHE
                ''' <summary>
                ''' The routine name differs from GET_LEAD_INFO, but both share the user and date
                ''' constants. Code that drives both can reuse one user id and one date value for
                ''' the pair of calls.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[crm].[getLeadIdsRemovedFromCache]"
                Public Class PARAMETERS
                    Public Const USER_ID As String = "@UserId"
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
                    ''' <summary>
                    ''' The constant is plural and names one argument, so the whole set of lead ids
                    ''' travels in one parameter. The encoding of that set is fixed by the
                    ''' procedure's declaration, not by this constant, and the caller must build the
                    ''' value to match it.
                    ''' </summary>
                    Public Const LEAD_IDS As String = "@LeadIds"
                End Class
            End Class
#End Region

#Region " getOpportunityInfo "
            ''' <summary>
            ''' Same two parameters and spellings as GET_LEAD_INFO; only ROUTINE_NAME differs. Code
            ''' that loads leads and opportunities can swap the routine name and keep the parameter
            ''' code unchanged.
            ''' </summary>
            Public Class GET_OPPORTUNITY_INFO
                Public Const ROUTINE_NAME As String = "[crm].[getOpportunityInfo]"
                Public Class PARAMETERS
                    Public Const USER_ID As String = "@UserId"
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
                End Class
            End Class
#End Region

#Region " getOpportunityIdsRemovedFromCache "
            ''' <summary>
            ''' Same pairing as GET_LEAD_IDS_REMOVED_FROM_CACHE, for opportunities: the user and
            ''' date from GET_OPPORTUNITY_INFO plus a set of opportunity ids.
            ''' </summary>
            Public Class GET_OPPORTUNITY_IDS_REMOVED_FROM_CACHE
                Public Const ROUTINE_NAME As String = "[crm].[getOpportunityIdsRemovedFromCache]"
                Public Class PARAMETERS
                    Public Const USER_ID As String = "@UserId"
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
                    ''' <summary>
                    ''' Plural, like LEAD_IDS, ACTIVITY_IDS and CASE_FILE_IDS. Each RemovedFromCache
                    ''' procedure takes its id set under a name that includes its record kind, so
                    ''' the set argument cannot be shared across them by name.
                    ''' </summary>
                    Public Const OPPORTUNITY_IDS As String = "@OpportunityIds"
                End Class
            End Class
#End Region

#Region " getSale "
            ''' <summary>
            ''' The Sale row carries both LeadStageId and OpportunityStageId, so this single sale id
            ''' reads either kind of record.
            ''' </summary>
            Public Class GET_SALE
                Public Const ROUTINE_NAME As String = "[crm].[getSale]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' The one key reads a sale whichever stage it is in. No separate lead or
                    ''' opportunity read routine is listed, so code for both kinds calls this same
                    ''' procedure.
                    ''' </summary>
                    Public Const SALE_ID As String = "@SaleId"
                End Class
            End Class
#End Region

#Region " deleteSale "
            ''' <summary>
            ''' Takes only the sale id. Links in SaleLink are removed by DELETE_SALE_LINK through
            ''' their own link id.
            ''' </summary>
            Public Class DELETE_SALE
                Public Const ROUTINE_NAME As String = "[crm].[deleteSale]"
                Public Class PARAMETERS
                    Public Const SALE_ID As String = "@SaleId"
                End Class
            End Class
#End Region

#Region " mergeSale "
            ''' <summary>
            ''' The parameters follow Sale's columns closely but not in the same order. Owner and
            ''' assigned-to come after the dates here, and ahead of Name in TABLES.SALE. ADO.NET
            ''' binds stored procedure arguments by parameter name, so the order in which a caller
            ''' adds them does not matter as long as each name matches.
            ''' </summary>
            Public Class MERGE_SALE
                Public Const ROUTINE_NAME As String = "[crm].[mergeSale]"
                Public Class PARAMETERS
                    Public Const SALE_ID As String = "@SaleId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    ''' <summary>
                    ''' SaleExpanded returns CustomerId with CustomerCode and CustomerName beside
                    ''' it, so code that saves through this argument can read the customer's display
                    ''' values back from the view.
                    ''' </summary>
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const CAMPAIGN_ID As String = "@CampaignId"
                    Public Const SALES_CATEGORY_ID As String = "@SalesCategoryId"
                    Public Const SALES_PROCESS_ID As String = "@SalesProcessId"
                    Public Const SALES_SOURCE_ID As String = "@SalesSourceId"
                    ''' <summary>
                    ''' Lead stage and opportunity stage are two separate arguments and two separate
                    ''' Sale columns. SaleExpanded returns code and description for each.
                    ''' LeadAnalytic lists only lead stage columns, while OpportunityAnalytic lists
                    ''' both.
                    ''' </summary>
                    Public Const LEAD_STAGE_ID As String = "@LeadStageId"
                    Public Const OPPORTUNITY_STAGE_ID As String = "@OpportunityStageId"
                    ''' <summary>
                    ''' The view column names built on this id differ between views. SaleExpanded
                    ''' uses SalesRepresentativeCode and SalesRepresentativeName, and the analytic
                    ''' views use SalesRepCode and SalesRepName. Read each view through its own
                    ''' constants.
                    ''' </summary>
                    Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                    ''' <summary>
                    ''' The currency id sits beside the three Foreign amount arguments below.
                    ''' Nothing in this list computes one amount from another, so the caller sends
                    ''' every amount it means to store.
                    ''' </summary>
                    Public Const CURRENCY_ID As String = "@CurrencyId"
                    Public Const NAME As String = "@Name"
                    Public Const TRADING_NAME As String = "@TradingName"
                    Public Const TELEPHONE As String = "@Telephone"
                    Public Const MOBILE As String = "@Mobile"
                    Public Const EMAIL As String = "@Email"
                    Public Const WEBSITE As String = "@Website"
                    Public Const PHYSICAL_STREET As String = "@PhysicalStreet"
                    Public Const PHYSICAL_SUBURB As String = "@PhysicalSuburb"
                    Public Const PHYSICAL_STATE As String = "@PhysicalState"
                    Public Const PHYSICAL_POST_CODE As String = "@PhysicalPostCode"
                    Public Const PHYSICAL_COUNTRY As String = "@PhysicalCountry"
                    Public Const POSTAL_STREET As String = "@PostalStreet"
                    Public Const POSTAL_SUBURB As String = "@PostalSuburb"
                    Public Const POSTAL_STATE As String = "@PostalState"
                    Public Const POSTAL_POST_CODE As String = "@PostalPostCode"
                    Public Const POSTAL_COUNTRY As String = "@PostalCountry"
                    ''' <summary>
                    ''' Both physical and postal addresses are passed as five separate arguments
                    ''' each: street, suburb, state, post code and country. The ten spellings match
                    ''' the TABLES.SALE and SaleExpanded columns with "@" added.
                    ''' </summary>
                    Public Const NUMBER_OF_EMPLOYEES As String = "@NumberOfEmployees"
                    ''' <summary>
                    ''' Probability is set in three places: on the sale, on a sales stage
                    ''' (MERGE_SALES_STAGE) and on a stage within a process
                    ''' (MERGE_SALES_PROCESS_STAGE). SaleExpanded reports them as Probability,
                    ''' LeadProbability and OpportunityProbability.
                    ''' </summary>
                    Public Const PROBABILITY As String = "@Probability"
                    ''' <summary>
                    ''' Budget, estimated and actual amounts each arrive as a plain and a Foreign
                    ''' argument, six in all. Setting one does not set its pair in this list.
                    ''' </summary>
                    Public Const BUDGET_VALUE As String = "@BudgetValue"
                    Public Const FOREIGN_BUDGET_VALUE As String = "@ForeignBudgetValue"
                    Public Const ESTIMATED_VALUE As String = "@EstimatedValue"
                    Public Const FOREIGN_ESTIMATED_VALUE As String = "@ForeignEstimatedValue"
                    Public Const ACTUAL_VALUE As String = "@ActualValue"
                    Public Const FOREIGN_ACTUAL_VALUE As String = "@ForeignActualValue"
                    ''' <summary>
                    ''' EstimatedCompletion and the four dates after it are separate arguments.
                    ''' LeadAnalytic and OpportunityAnalytic return each of these five dates again
                    ''' as Year, Month and Day columns.
                    ''' </summary>
                    Public Const ESTIMATED_COMPLETION As String = "@EstimatedCompletion"
                    ''' <summary>
                    ''' ClosedOn, ConvertedOn, WonOn and LostOn each have their own argument.
                    ''' Nothing here marks one of them as required or ties one to another, so the
                    ''' caller decides which to fill for a given sale.
                    ''' </summary>
                    Public Const CLOSED_ON As String = "@ClosedOn"
                    Public Const CONVERTED_ON As String = "@ConvertedOn"
                    Public Const WON_ON As String = "@WonOn"
                    Public Const LOST_ON As String = "@LostOn"
                    ''' <summary>
                    ''' Sale has no Status column; this value has no column of the same name.
                    ''' </summary>
                    Public Const STATUS As String = "@Status"
                    ''' <summary>
                    ''' The owner's name comes back under different column names. SaleExpanded uses
                    ''' OwnerName through SALES_OWNER_NAME, while LeadAnalytic and
                    ''' OpportunityAnalytic use SalesOwner. Each view must be read through its own
                    ''' constant.
                    ''' </summary>
                    Public Const SALES_OWNER_ID As String = "@SalesOwnerId"
                    ''' <summary>
                    ''' Feeds the Sale column AssignedToId, which TABLES.SALE lists under the
                    ''' constant ASSIGNED_TO.
                    ''' </summary>
                    Public Const ASSIGNED_TO_ID As String = "@AssignedToId"
                    ''' <summary>
                    ''' Plain and HTML details are separate arguments, as in TABLES.SALE. An editor
                    ''' that changes one form must send the other too if both are meant to stay in
                    ''' step.
                    ''' </summary>
                    Public Const DETAILS As String = "@Details"
                    Public Const DETAILS_HTML As String = "@DetailsHTML"
                    Public Const NOTES As String = "Notes"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "ApplicationKey"
                End Class
            End Class
#End Region

#Region " getSalesStageInfo "
            ''' <summary>
            ''' The four sales lookup Info procedures (stage, source, process, category) take only a
            ''' last retrieval date, with no user id. Their results are not narrowed per user by any
            ''' parameter.
            ''' </summary>
            Public Class GET_SALES_STAGE_INFO
                Public Const ROUTINE_NAME As String = "[crm].[getSalesStageInfo]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' The date is the only argument, so the same value can be reused across the
                    ''' four lookup Info calls in one refresh.
                    ''' </summary>
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
                End Class
            End Class
#End Region

#Region " getSalesSourceInfo "
            ''' <summary>
            ''' Same single date argument and spelling as GET_SALES_STAGE_INFO; only the routine
            ''' name differs.
            ''' </summary>
            Public Class GET_SALES_SOURCE_INFO
                Public Const ROUTINE_NAME As String = "[crm].[getSalesSourceInfo]"
                Public Class PARAMETERS
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
                End Class
            End Class
#End Region

#Region " getSalesProcessInfo "
            ''' <summary>
            ''' Same single date argument as the other three sales lookup Info routines.
            ''' </summary>
            Public Class GET_SALES_PROCESS_INFO
                Public Const ROUTINE_NAME As String = "[crm].[getSalesProcessInfo]"
                Public Class PARAMETERS
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
                End Class
            End Class
#End Region

#Region " getSalesCategoryInfo "
            ''' <summary>
            ''' Same single date argument as the other three sales lookup Info routines. A loop over
            ''' the four ROUTINE_NAME values can share one parameter step.
            ''' </summary>
            Public Class GET_SALES_CATEGORY_INFO
                Public Const ROUTINE_NAME As String = "[crm].[getSalesCategoryInfo]"
                Public Class PARAMETERS
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
                End Class
            End Class
#End Region

#Region " getCampaign "
            Public Class GET_CAMPAIGN
                Public Const ROUTINE_NAME As String = "[crm].[getCampaign]"
                Public Class PARAMETERS
                    Public Const CAMPAIGN_ID As String = "@CampaignId"
                End Class
            End Class
#End Region

#Region "getCampaignChangeLog"
            Public Class GET_CAMPAIGN_CHANGE_LOG
                Public Const ROUTINE_NAME As String = "[crm].[getCampaignChangeLog]"
                Public Class PARAMETERS
                    Public Const PK_VALUE As String = "@PKValue"
                End Class
            End Class
#End Region

#Region " getCampaignInfo "
            ''' <summary>
            ''' A date only, with no user id, the same shape as the four sales lookup Info routines.
            ''' Results are not narrowed per user by any argument.
            ''' </summary>
            Public Class GET_CAMPAIGN_INFO
                Public Const ROUTINE_NAME As String = "[crm].[getCampaignInfo]"
                Public Class PARAMETERS
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
                End Class
            End Class
#End Region

#Region " deleteCampaign "
            Public Class DELETE_CAMPAIGN
                Public Const ROUTINE_NAME As String = "[crm].[deleteCampaign]"
                Public Class PARAMETERS
                    Public Const CAMPAIGN_ID As String = "@CampaignId"
                End Class
            End Class
#End Region

#Region " mergeCampaign "
            ''' <summary>
            ''' The Campaign table also has a Notes column, which has no parameter here.
            ''' </summary>
            Public Class MERGE_CAMPAIGN
                Public Const ROUTINE_NAME As String = "[crm].[mergeCampaign]"
                Public Class PARAMETERS
                    Public Const CAMPAIGN_ID As String = "@CampaignId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    ''' <summary>
                    ''' Start and end dates are two independent arguments. No constant here relates
                    ''' them, so any range rule between them lives outside this list.
                    ''' </summary>
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
#End Region

#Region " getSalesSource "
            Public Class GET_SALES_SOURCE
                Public Const ROUTINE_NAME As String = "[crm].[getSalesSource]"
                Public Class PARAMETERS
                    Public Const SALES_SOURCE_ID As String = "@SalesSourceId"
                End Class
            End Class
#End Region

#Region " mergeSalesSource "
            ''' <summary>
            ''' Sales source, sales category and sales process merges share one shape: code,
            ''' description, active flag, last-modified values and application key. A change to one
            ''' shape usually needs the same change to the other two.
            ''' </summary>
            Public Class MERGE_SALES_SOURCE
                Public Const ROUTINE_NAME As String = "[crm].[mergeSalesSource]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' The caller supplies the key, as in the other merges, and GET_SALES_SOURCE
                    ''' and DELETE_SALES_SOURCE take the same spelling.
                    ''' </summary>
                    Public Const SALES_SOURCE_ID As String = "@SalesSourceId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
#End Region

#Region " deleteSalesSource "
            ''' <summary>
            ''' Only the source id is passed. Whether sales still pointing at the source through
            ''' Sale.SalesSourceId affect the delete is not expressed in this list.
            ''' </summary>
            Public Class DELETE_SALES_SOURCE
                Public Const ROUTINE_NAME As String = "[crm].[deleteSalesSource]"
                Public Class PARAMETERS
                    Public Const SALES_SOURCE_ID As String = "@SalesSourceId"
                End Class
            End Class
#End Region

#Region " getSalesCategory "
            Public Class GET_SALES_CATEGORY
                Public Const ROUTINE_NAME As String = "[crm].[getSalesCategory]"
                Public Class PARAMETERS
                    Public Const SALES_CATEGORY_ID As String = "@SalesCategoryId"
                End Class
            End Class
#End Region

#Region " mergeSalesCategory "
            ''' <summary>
            ''' Same seven arguments as MERGE_SALES_SOURCE, with only the id name changed. The
            ''' SalesCategory table lists the same columns as SalesSource apart from its key.
            ''' </summary>
            Public Class MERGE_SALES_CATEGORY
                Public Const ROUTINE_NAME As String = "[crm].[mergeSalesCategory]"
                Public Class PARAMETERS
                    Public Const SALES_CATEGORY_ID As String = "@SalesCategoryId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
#End Region

#Region " deleteSalesCategory "
            ''' <summary>
            ''' Keyed by the category id alone, spelled as in GET_SALES_CATEGORY and MERGE_SALE.
            ''' </summary>
            Public Class DELETE_SALES_CATEGORY
                Public Const ROUTINE_NAME As String = "[crm].[deleteSalesCategory]"
                Public Class PARAMETERS
                    Public Const SALES_CATEGORY_ID As String = "@SalesCategoryId"
                End Class
            End Class
#End Region

#Region " getSalesProcess "
            Public Class GET_SALES_PROCESS
                Public Const ROUTINE_NAME As String = "[crm].[getSalesProcess]"
                Public Class PARAMETERS
                    Public Const SALES_PROCESS_ID As String = "@SalesProcessId"
                End Class
            End Class
#End Region

#Region " mergeSalesProcess "
            ''' <summary>
            ''' Same shape as the sales source and category merges. A process's stages are not part
            ''' of this argument list; they are written one at a time through
            ''' MERGE_SALES_PROCESS_STAGE.
            ''' </summary>
            Public Class MERGE_SALES_PROCESS
                Public Const ROUTINE_NAME As String = "[crm].[mergeSalesProcess]"
                Public Class PARAMETERS
                    Public Const SALES_PROCESS_ID As String = "@SalesProcessId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
#End Region

#Region " deleteSalesProcess "
            ''' <summary>
            ''' Only the process id is passed. Its stage rows carry the same id in SalesProcessStage
            ''' and are removed one by one through DELETE_SALES_PROCESS_STAGE by their own ids.
            ''' </summary>
            Public Class DELETE_SALES_PROCESS
                Public Const ROUTINE_NAME As String = "[crm].[deleteSalesProcess]"
                Public Class PARAMETERS
                    Public Const SALES_PROCESS_ID As String = "@SalesProcessId"
                End Class
            End Class
#End Region

#Region " getSalesStage "
            Public Class GET_SALES_STAGE
                Public Const ROUTINE_NAME As String = "[crm].[getSalesStage]"
                Public Class PARAMETERS
                    Public Const SALES_STAGE_ID As String = "@SalesStageId"
                End Class
            End Class
#End Region

#Region " mergeSalesProcessStage "
            ''' <summary>
            ''' A process stage row joins one SalesProcess to one SalesStage under its own
            ''' SalesProcessStageId. It adds stage type, sort order, a processable flag and a
            ''' probability. Unlike the other merges there are no last-modified or application key
            ''' parameters, and the SalesProcessStage table has no audit columns.
            ''' </summary>
            Public Class MERGE_SALES_PROCESS_STAGE
                Public Const ROUTINE_NAME As String = "[crm].[mergeSalesProcessStage]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Each process-stage row has its own id, separate from the process id and the
                    ''' stage id it joins. Deleting or changing one pairing goes through this id,
                    ''' not through the two ids it links.
                    ''' </summary>
                    Public Const SALES_PROCESS_STAGE_ID As String = "@SalesProcessStageId"
                    Public Const SALES_PROCESS_ID As String = "@SalesProcessId"
                    Public Const SALES_STAGE_ID As String = "@SalesStageId"
                    Public Const STAGE_TYPE_ID As String = "@StageTypeId"
                    ''' <summary>
                    ''' SortOrder sets a stage's position within its process. The value belongs to
                    ''' the pairing row, so one stage can sit at a different position in each
                    ''' process.
                    ''' </summary>
                    Public Const SORT_ORDER As String = "@SortOrder"
                    Public Const PROCESSABLE As String = "@Processable"
                    ''' <summary>
                    ''' Probability here belongs to the stage as used in one process. LeadAnalytic
                    ''' and OpportunityAnalytic expose it as SalesProcessStageProbability beside the
                    ''' sale's own Probability.
                    ''' </summary>
                    Public Const PROBABILITY As String = "@Probability"
                End Class
            End Class
#End Region

#Region " deleteSalesProcessStage "
            Public Class DELETE_SALES_PROCESS_STAGE
                Public Const ROUTINE_NAME As String = "[crm].[deleteSalesProcessStage]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Removes one pairing by its own id, leaving the SalesProcess and SalesStage
                    ''' rows it joined out of this argument list.
                    ''' </summary>
                    Public Const SALES_PROCESS_STAGE_ID As String = "@SalesProcessStageId"
                End Class
            End Class
#End Region

#Region " getSalesProcessStages "
            ''' <summary>
            ''' Returns the stages of one process, keyed by process id alone.
            ''' </summary>
            Public Class GET_SALES_PROCESS_STAGES
                Public Const ROUTINE_NAME As String = "[crm].[getSalesProcessStages]"
                Public Class PARAMETERS
                    Public Const SALES_PROCESS_ID As String = "@SalesProcessId"
                End Class
            End Class
#End Region

#Region " mergeSalesStage "
            Public Class MERGE_SALES_STAGE
                Public Const ROUTINE_NAME As String = "[crm].[mergeSalesStage]"
                Public Class PARAMETERS
                    Public Const SALES_STAGE_ID As String = "@SalesStageId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const PROBABILITY As String = "@Probability"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
#End Region

#Region " deleteSalesStage "
            Public Class DELETE_SALES_STAGE
                Public Const ROUTINE_NAME As String = "[crm].[deleteSalesStage]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Keyed by the stage id alone, spelled as in GET_SALES_STAGE and
                    ''' MERGE_SALES_PROCESS_STAGE.
                    ''' </summary>
                    Public Const SALES_STAGE_ID As String = "@SalesStageId"
                End Class
            End Class
#End Region

#Region " deleteTransactionLinks "
            ''' <summary>
            ''' Takes no link id. The call addresses links by their parent rather than one at a
            ''' time, unlike DELETE_SALE_LINK, DELETE_ACTIVITY_LINK and DELETE_CASE_FILE_LINK.
            ''' </summary>
            Public Class DELETE_TRANSACTION_LINKS
                Public Const ROUTINE_NAME As String = "[crm].[deleteTransactionLinks]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' This is the short parent type stored in ParentType, not the full type name.
                    ''' Pass the same short value the link writers stored, or the rows written for
                    ''' that parent will not match.
                    ''' </summary>
                    Public Const PARENT_TYPE As String = "@ParentType"
                    Public Const PARENT_ID As String = "@ParentId"
                End Class
            End Class
#End Region

#Region " mergeDefault "
            ''' <summary>
            ''' Defaults are written one key and value at a time. DEFAULTS_EXPANDED reads them back
            ''' as one row with a column per default.
            ''' </summary>
            Public Class MERGE_DEFAULT
                Public Const ROUTINE_NAME As String = "[crm].[mergeDefault]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' The key is free text in this argument list. The DEFAULTS_EXPANDED columns
                    ''' name the defaults as read back, and nothing here ties those column names to
                    ''' key values.
                    ''' </summary>
                    Public Const OPTION_KEY As String = "@OptionKey"
                    ''' <summary>
                    ''' One value goes with one key per call, so saving several defaults takes one
                    ''' call per key.
                    ''' </summary>
                    Public Const OPTION_VALUE As String = "@OptionValue"
                End Class
            End Class
#End Region

#Region " getEntityFinder "
            ''' <summary>
            ''' Takes an object type, search criteria and a set of objects to exclude from the
            ''' results.
            ''' </summary>
            Public Class GET_ENTITY_FINDER
                Public Const ROUTINE_NAME As String = "[crm].[getEntityFinder]"
                Public Class PARAMETERS
                    Public Const OBJECT_TYPE As String = "@ObjectType"
                    Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
                    ''' <summary>
                    ''' The exclusion set is one plural argument. A picker that already shows some
                    ''' entities can pass them here so they are left out of the results.
                    ''' </summary>
                    Public Const EXCLUDE_OBJECTS As String = "@ExcludeObjects"
                End Class
            End Class
#End Region

#Region " getTransactionFinder "
            ''' <summary>
            ''' Filters by customer, supplier, date, type, status and users. GET_CASE_FILE_FINDER
            ''' shares the first four of these names and adds category, status and search criteria.
            ''' </summary>
            Public Class GET_TRANSACTION_FINDER
                Public Const ROUTINE_NAME As String = "[crm].[getTransactionFinder]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const TRANSACTION_TYPE As String = "@TransactionType"
                    Public Const TRANSACTION_STATUS As String = "@TransactionStatus"
                    Public Const USERS As String = "@Users"
                End Class
            End Class
#End Region

#Region " addActivityLink "
            ''' <summary>
            ''' Unlike the other link writers this procedure is named add rather than merge. It
            ''' still receives the link id, so the caller supplies the key.
            ''' </summary>
            Public Class ADD_ACTIVITY_LINK
                Public Const ROUTINE_NAME As String = "[crm].[addActivityLink]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' The caller supplies the new link's id. DELETE_ACTIVITY_LINK later removes
                    ''' the link by this same value.
                    ''' </summary>
                    Public Const ACTIVITY_LINK_ID As String = "@ActivityLinkId"
                    Public Const ACTIVITY_ID As String = "@ActivityId"
                    Public Const PARENT_ID As String = "@ParentId"
                    ''' <summary>
                    ''' Short type and full type name are both sent, as in the sale and case file
                    ''' link merges. ActivityLink stores both columns.
                    ''' </summary>
                    Public Const PARENT_TYPE As String = "@ParentType"
                    Public Const PARENT_TYPE_FULL_NAME As String = "@ParentTypeFullName"
                    ''' <summary>
                    ''' ADD_ACTIVITY_LINK takes the last-modified pair but no comments, matching the
                    ''' ActivityLink table, which lists no Description column.
                    ''' </summary>
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                End Class
            End Class
#End Region

#Region " deleteActivity "
            Public Class DELETE_ACTIVITY
                Public Const ROUTINE_NAME As String = "[crm].[deleteActivity]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Only the activity id is passed. Links in ActivityLink are removed through
                    ''' DELETE_ACTIVITY_LINK by link id, and contacts sit in ActivityContact under
                    ''' the same activity id.
                    ''' </summary>
                    Public Const ACTIVITY_ID As String = "@ActivityId"
                End Class
            End Class
#End Region

#Region " deleteActivityCategory "
            Public Class DELETE_ACTIVITY_CATEGORY
                Public Const ROUTINE_NAME As String = "[crm].[deleteActivityCategory]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Keyed by the category id alone. Activities refer to a category through
                    ''' Activity.ActivityCategoryId.
                    ''' </summary>
                    Public Const ACTIVITY_CATEGORY_ID As String = "@ActivityCategoryId"
                End Class
            End Class
#End Region

#Region " deleteActivityLink "
            Public Class DELETE_ACTIVITY_LINK
                Public Const ROUTINE_NAME As String = "[crm].[deleteActivityLink]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Removes one activity link by its own id; the activity and parent ids are not
                    ''' arguments.
                    ''' </summary>
                    Public Const ACTIVITY_LINK_ID As String = "@ActivityLinkId"
                End Class
            End Class
#End Region

#Region " deleteCaseFile "
            Public Class DELETE_CASE_FILE
                Public Const ROUTINE_NAME As String = "[crm].[deleteCaseFile]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Only the case file id is passed. Its links are removed through
                    ''' DELETE_CASE_FILE_LINK by their own ids.
                    ''' </summary>
                    Public Const CASE_FILE_ID As String = "@CaseFileId"
                End Class
            End Class
#End Region

#Region " deleteCaseFileCategory "
            Public Class DELETE_CASE_FILE_CATEGORY
                Public Const ROUTINE_NAME As String = "[crm].[deleteCaseFileCategory]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Keyed by the category id alone. Its status and priority pairings live in
                    ''' CaseFileCategoryStatus and CaseFileCategoryPriority under the same
                    ''' CaseFileCategoryId.
                    ''' </summary>
                    Public Const CASE_FILE_CATEGORY_ID As String = "@CaseFileCategoryId"
                End Class
            End Class
#End Region

#Region " deleteCaseFileSubCategory "
            Public Class DELETE_CASE_FILE_SUB_CATEGORY
                Public Const ROUTINE_NAME As String = "[crm].[deleteCaseFileSubCategory]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Keyed by the sub-category id alone, spelled as in GET_CASE_FILE_SUB_CATEGORY
                    ''' and MERGE_CASE_FILE_SUB_CATEGORY.
                    ''' </summary>
                    Public Const CASE_FILE_SUB_CATEGORY_ID As String = "@CaseFileSubCategoryId"
                End Class
            End Class
#End Region

#Region " deleteCaseFileLink "
            Public Class DELETE_CASE_FILE_LINK
                Public Const ROUTINE_NAME As String = "[crm].[deleteCaseFileLink]"
                Public Class PARAMETERS
                    Public Const CASE_FILE_LINK_ID As String = "@CaseFileLinkId"
                End Class
            End Class
#End Region

#Region " getActivity "
            ''' <summary>
            ''' Besides the activity id, this takes the user id and the activity type id, so the
            ''' same id can be read with a given type.
            ''' </summary>
            Public Class GET_ACTIVITY
                Public Const ROUTINE_NAME As String = "[crm].[getActivity]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' The user id goes in with the activity id. The read is made for a given user,
                    ''' as in GET_CASE_FILE.
                    ''' </summary>
                    Public Const USER_ID As String = "@UserId"
                    Public Const ACTIVITY_ID As String = "@ActivityId"
                    Public Const ACTIVITY_TYPE_ID As String = "@ActivityTypeId"
                End Class
            End Class
#End Region

#Region " getActivityHistory "
            ''' <summary>
            ''' Same parameters as GET_CASE_FILE_HISTORY: user, object id, object type and a start
            ''' and end date.
            ''' </summary>
            Public Class GET_ACTIVITY_HISTORY
                Public Const ROUTINE_NAME As String = "[crm].[getActivityHistory]"
                Public Class PARAMETERS
                    Public Const USER_ID As String = "@UserId"
                    Public Const OBJECT_ID As String = "@ObjectId"
                    Public Const OBJECT_TYPE As String = "@ObjectType"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class
#End Region

#Region " getActivityCategory "
            Public Class GET_ACTIVITY_CATEGORY
                Public Const ROUTINE_NAME As String = "[crm].[getActivityCategory]"
                Public Class PARAMETERS
                    Public Const ACTIVITY_CATEGORY_ID As String = "@ActivityCategoryId"
                End Class
            End Class
#End Region

#Region " getActivityHistoryInfoList "
            ''' <summary>
            ''' Filters by customer or supplier, a date range and a user.
            ''' </summary>
            Public Class GET_ACTIVITY_HISTORY_INFO_LIST
                Public Const ROUTINE_NAME As String = "[crm].[getActivityHistoryInfoList]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const USER_ID As String = "@UserId"
                End Class
            End Class
#End Region

#Region " getActivityStoreInfo "
            ''' <summary>
            ''' Reads by activity id together with a parent id and full type name.
            ''' UPDATE_ACTIVITY_STORE_INFO writes back against the same parent.
            ''' </summary>
            Public Class GET_ACTIVITY_STORE_INFO
                Public Const ROUTINE_NAME As String = "[crm].[getActivityStoreInfo]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' The activity id is sent together with the parent. The same activity can
                    ''' therefore be looked up against one particular parent.
                    ''' </summary>
                    Public Const ACTIVITY_ID As String = "@ActivityId"
                    Public Const PARENT_ID As String = "@ParentId"
                    Public Const PARENT_TYPE_FULL_NAME As String = "@ParentTypeFullName"
                End Class
            End Class
#End Region

#Region " updateActivityStoreInfo "
            ''' <summary>
            ''' Receives the existing and the deleted activity sets for one parent in a single call,
            ''' keyed by the parent's full type name and id.
            ''' </summary>
            Public Class UPDATE_ACTIVITY_STORE_INFO
                Public Const ROUTINE_NAME As String = "[crm].[updateActivityStoreInfo]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Existing and deleted sets go in one call, so a store update for one parent
                    ''' is described by a single request rather than separate adds and removes.
                    ''' </summary>
                    Public Const ACTIVITIES_EXISTING As String = "@ActivitiesExisting"
                    Public Const ACTIVITIES_DELETED As String = "@ActivitiesDeleted"
                    Public Const PARENT_TYPE_FULL_NAME As String = "@ParentTypeFullName"
                    Public Const PARENT_ID As String = "@ParentId"
                End Class
            End Class
#End Region

#Region " getActivityIdsRemovedFromCache "
            ''' <summary>
            ''' Same pairing for activities: user id, last retrieval date and a set of activity ids.
            ''' </summary>
            Public Class GET_ACTIVITY_IDS_REMOVED_FROM_CACHE
                Public Const ROUTINE_NAME As String = "[crm].[getActivityIdsRemovedFromCache]"
                Public Class PARAMETERS
                    Public Const USER_ID As String = "@UserId"
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
                    ''' <summary>
                    ''' The plural id argument follows the same pattern as LEAD_IDS and
                    ''' OPPORTUNITY_IDS under an activity-specific name.
                    ''' </summary>
                    Public Const ACTIVITY_IDS As String = "@ActivityIds"
                End Class
            End Class
#End Region

#Region " getCaseFile "
            ''' <summary>
            ''' Takes the case file id and a user id, unlike GET_SALE and GET_CAMPAIGN, which take
            ''' the record id alone.
            ''' </summary>
            Public Class GET_CASE_FILE
                Public Const ROUTINE_NAME As String = "[crm].[getCaseFile]"
                Public Class PARAMETERS
                    Public Const CASE_FILE_ID As String = "@CaseFileId"
                    Public Const USER_ID As String = "@UserId"
                End Class
            End Class
#End Region

#Region " getCaseFileFinder "
            ''' <summary>
            ''' Customer, supplier, transaction date and users match GET_TRANSACTION_FINDER.
            ''' Category, status and search criteria are specific to case files.
            ''' </summary>
            Public Class GET_CASE_FILE_FINDER
                Public Const ROUTINE_NAME As String = "[crm].[getCaseFileFinder]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const CATEGORY As String = "@Category"
                    Public Const STATUS As String = "@Status"
                    Public Const USERS As String = "@Users"
                    Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
                End Class
            End Class
#End Region

#Region " getCaseFileHistory "
            ''' <summary>
            ''' Same parameter set as GET_ACTIVITY_HISTORY.
            ''' </summary>
            Public Class GET_CASE_FILE_HISTORY
                Public Const ROUTINE_NAME As String = "[crm].[getCaseFileHistory]"
                Public Class PARAMETERS
                    Public Const USER_ID As String = "@UserId"
                    Public Const OBJECT_ID As String = "@ObjectId"
                    ''' <summary>
                    ''' Object type and id name the record whose history is read, as in
                    ''' GET_ACTIVITY_HISTORY.
                    ''' </summary>
                    Public Const OBJECT_TYPE As String = "@ObjectType"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class
#End Region

#Region " getCaseFileCategory "
            Public Class GET_CASE_FILE_CATEGORY
                Public Const ROUTINE_NAME As String = "[crm].[getCaseFileCategory]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Reads one category by id; its allowed statuses and priorities are held in
                    ''' the two CaseFileCategory pairing tables.
                    ''' </summary>
                    Public Const CASE_FILE_CATEGORY_ID As String = "@CaseFileCategoryId"
                End Class
            End Class
#End Region

#Region " getCaseFileSubCategory "
            Public Class GET_CASE_FILE_SUB_CATEGORY
                Public Const ROUTINE_NAME As String = "[crm].[getCaseFileSubCategory]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Reads one sub-category by id. The categories it belongs to are not held in
                    ''' the CaseFileSubCategory table.
                    ''' </summary>
                    Public Const CASE_FILE_SUB_CATEGORY_ID As String = "@CaseFileSubCategoryId"
                End Class
            End Class
#End Region

#Region " getCaseFileInfo "
            ''' <summary>
            ''' GET_ACTVITY_INFO takes the same three values in a different order. Use each class's
            ''' own constants rather than one shared list.
            ''' </summary>
            Public Class GET_CASE_FILE_INFO
                Public Const ROUTINE_NAME As String = "[crm].[getCaseFileInfo]"
                Public Class PARAMETERS
                    Public Const USER_ID As String = "@UserId"
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
                    Public Const IS_USER_LIST As String = "@IsUserlist"
                End Class
            End Class
#End Region

#Region " getcaseFileIdsRemovedFromCache "
            ''' <summary>
            ''' Same pairing for case files: user id, last retrieval date and a set of case file
            ''' ids.
            ''' </summary>
            Public Class GET_CASE_FILE_IDS_REMOVED_FROM_CACHE
                Public Const ROUTINE_NAME As String = "[crm].[getCaseFileIdsRemovedFromCache]"
                Public Class PARAMETERS
                    Public Const USER_ID As String = "@UserId"
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
                    ''' <summary>
                    ''' The plural id argument follows the lead, opportunity and activity pattern
                    ''' under a case-file-specific name.
                    ''' </summary>
                    Public Const CASE_FILE_IDS As String = "@CaseFileIds"
                End Class
            End Class
#End Region

#Region " getActivityInfo"
            ''' <summary>
            ''' Code refers to this class as GET_ACTVITY_INFO; the routine string inside is what
            ''' reaches the database.
            ''' </summary>
            Public Class GET_ACTVITY_INFO
                Public Const ROUTINE_NAME As String = "[crm].[getActivityInfo]"
                Public Class PARAMETERS
                    Public Const USER_ID As String = "@UserId"
                    Public Const IS_USER_LIST As String = "@IsUserList"
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
                End Class
            End Class
#End Region

#Region " getLinkInfo "
            ''' <summary>
            ''' Uses Object in the parameter names where the link procedures use Parent. The values
            ''' are an object's full type name and its id.
            ''' </summary>
            Public Class GET_LINK_INFO
                Public Const ROUTINE_NAME As String = "[crm].[getLinkInfo]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' The full type name comes first and the id second. Both must be the values
                    ''' the link writers stored as ParentTypeFullName and ParentId for the link to
                    ''' be found.
                    ''' </summary>
                    Public Const OBJECT_TYPE_FULL_NAME As String = "@ObjectTypeFullName"
                    Public Const OBJECT_ID As String = "@ObjectId"
                End Class
            End Class
#End Region

#Region " getActivityLinkInfo "
            ''' <summary>
            ''' Reads an activity's links by activity id only.
            ''' </summary>
            Public Class GET_ACTIVITY_LINK_INFO
                Public Const ROUTINE_NAME As String = "[crm].[getActivityLinkInfo]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Links are read by the activity id alone, so every parent kind of one
                    ''' activity comes back from one call.
                    ''' </summary>
                    Public Const ACTIVITY_ID As String = "@ActivityId"
                End Class
            End Class
#End Region

#Region " getCaseFileLinkInfo "
            ''' <summary>
            ''' Reads a case file's links by case file id only.
            ''' </summary>
            Public Class GET_CASE_FILE_LINK_INFO
                Public Const ROUTINE_NAME As String = "[crm].[getCaseFileLinkInfo]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Links are read by the case file id alone, in the same way as
                    ''' GET_ACTIVITY_LINK_INFO.
                    ''' </summary>
                    Public Const CASE_FILE_ID As String = "@CaseFileId"
                End Class
            End Class
#End Region

#Region " getCaseFileStoreInfo "
            ''' <summary>
            ''' Case file counterpart of GET_ACTIVITY_STORE_INFO: case file id plus parent id and
            ''' full type name.
            ''' </summary>
            Public Class GET_CASE_FILE_STORE_INFO
                Public Const ROUTINE_NAME As String = "[crm].[getCaseFileStoreInfo]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' The case file id is sent with a parent, so one case file can be looked up
                    ''' against one particular parent.
                    ''' </summary>
                    Public Const CASE_FILE_ID As String = "@CaseFileId"
                    Public Const PARENT_ID As String = "@ParentId"
                    Public Const PARENT_TYPE_FULL_NAME As String = "@ParentTypeFullName"
                End Class
            End Class
#End Region

#Region " updateCaseFileStoreInfo "
            ''' <summary>
            ''' Case file counterpart of UPDATE_ACTIVITY_STORE_INFO, with existing and deleted sets
            ''' for one parent.
            ''' </summary>
            Public Class UPDATE_CASE_FILE_STORE_INFO
                Public Const ROUTINE_NAME As String = "[crm].[updateCaseFileStoreInfo]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Existing and deleted case file sets travel together with the parent key, so
                    ''' one call describes the whole change for that parent.
                    ''' </summary>
                    Public Const CASE_FILES_EXISTING As String = "@CaseFilesExisting"
                    Public Const CASE_FILES_DELETED As String = "@CaseFilesDeleted"
                    Public Const PARENT_TYPE_FULL_NAME As String = "@ParentTypeFullName"
                    Public Const PARENT_ID As String = "@ParentId"
                End Class
            End Class
#End Region

#Region " mergeActivity "
            ''' <summary>
            ''' Activity has no CustomerId or SupplierId column. ActivityContact carries those per
            ''' activity, so this procedure takes them as well as the Activity columns.
            ''' </summary>
            Public Class MERGE_ACTIVITY
                Public Const ROUTINE_NAME As String = "[crm].[mergeActivity]"
                Public Class PARAMETERS
                    Public Const ACTIVITY_ID As String = "@ActivityId"
                    Public Const ACTIVITY_TYPE_ID As String = "@ActivityTypeId"
                    ''' <summary>
                    ''' Customer and supplier are both arguments, and ActivityContact has a column
                    ''' for each. The caller sends whichever applies.
                    ''' </summary>
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    ''' <summary>
                    ''' The activity number is sent by the caller and is a column apart from
                    ''' ActivityId. ActivityAnalytic and ActivityExpanded both return it.
                    ''' </summary>
                    Public Const ACTIVITY_NUMBER As String = "@ActivityNumber"
                    Public Const SUBJECT As String = "@Subject"
                    Public Const USER_ID As String = "@UserId"
                    Public Const ACTIVITY_CATEGORY_ID As String = "@ActivityCategoryId"
                    Public Const PRIORITY_ID As String = "@PriorityId"
                    Public Const STATUS_ID As String = "@StatusId"
                    Public Const ROLE_ID As String = "@RoleId"
                    Public Const STARTED_ON As String = "@StartedOn"
                    Public Const COMPLETED_ON As String = "@CompletedOn"
                    Public Const DUE_ON As String = "@DueOn"
                    Public Const AUTO_GENERATED As String = "@AutoGenerated"
                    Public Const DESCRIPTION As String = "@Description"
                    ''' <summary>
                    ''' Plain and HTML descriptions are separate arguments, as in the Activity
                    ''' table. Both forms are sent when either changes.
                    ''' </summary>
                    Public Const DESCRIPTION_HTML As String = "@DescriptionHTML"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    ''' <summary>
                    ''' The last three arguments match the common tail of the record merges.
                    ''' RecordStamp, which Activity lists, is not among them.
                    ''' </summary>
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
#End Region

#Region " mergeActivityCategory "
            ''' <summary>
            ''' One active flag per activity kind: remark, email, task and phone call.
            ''' CATEGORY_REFERENCE checks the same four kinds.
            ''' </summary>
            Public Class MERGE_ACTIVITY_CATEGORY
                Public Const ROUTINE_NAME As String = "[crm].[mergeActivityCategory]"
                Public Class PARAMETERS
                    Public Const ACTIVITY_CATEGORY_ID As String = "@ActivityCategoryId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    ''' <summary>
                    ''' The four flags here run remark, email, task, phone call, while the
                    ''' ActivityCategory table lists phone call before task. Binding is by name, so
                    ''' that difference does not change which column each flag reaches.
                    ''' </summary>
                    Public Const REMARK_ACTIVE As String = "@RemarkActive"
                    Public Const EMAIL_ACTIVE As String = "@EmailActive"
                    Public Const TASK_ACTIVE As String = "@TaskActive"
                    Public Const PHONE_CALL_ACTIVE As String = "@PhoneCallActive"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class
#End Region

#Region " mergeCaseFile "
            ''' <summary>
            ''' Matches the CaseFile columns except CreatedBy, CreatedOn and RecordStamp. Plain and
            ''' HTML forms of details, issue and resolution are passed separately, so both forms
            ''' must be supplied for each.
            ''' </summary>
            Public Class MERGE_CASE_FILE
                Public Const ROUTINE_NAME As String = "[crm].[mergeCaseFile]"
                Public Class PARAMETERS
                    Public Const CASE_FILE_ID As String = "@CaseFileId"
                    Public Const CASE_FILE_NUMBER As String = "@CaseFileNumber"
                    Public Const SUBJECT As String = "@Subject"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const USER_ID As String = "@UserId"
                    Public Const ROLE_ID As String = "@RoleId"
                    ''' <summary>
                    ''' The category and sub-category ids are separate arguments. The tie between a
                    ''' sub-category and its categories is held outside the CaseFileSubCategory
                    ''' table, and this list does not enforce it.
                    ''' </summary>
                    Public Const CASE_FILE_CATEGORY_ID As String = "@CaseFileCategoryId"
                    Public Const CASE_FILE_SUB_CATEGORY_ID As String = "@CaseFileSubCategoryId"
                    Public Const STATUS_ID As String = "@StatusId"
                    Public Const PRIORITY_ID As String = "@PriorityId"
                    ''' <summary>
                    ''' ProjectId is a column on CaseFile. CaseFileAnalytic and CaseFileExpanded
                    ''' return the project's code and name beside it.
                    ''' </summary>
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const DETAILS As String = "@Details"
                    Public Const ISSUE As String = "@Issue"
                    Public Const RESOLUTION As String = "@Resolution"
                    Public Const DETAILS_HTML As String = "@DetailsHTML"
                    Public Const ISSUE_HTML As String = "@IssueHTML"
                    Public Const RESOLUTION_HTML As String = "@ResolutionHTML"
                    Public Const STARTED_ON As String = "@StartedOn"
                    Public Const COMPLETED_ON As String = "@CompletedOn"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
#End Region

#Region " mergeCaseFileCategory "
            ''' <summary>
            ''' CaseFileCategory has no status or priority column. CaseFileCategoryStatus and
            ''' CaseFileCategoryPriority hold those pairings as separate rows.
            ''' </summary>
            Public Class MERGE_CASE_FILE_CATEGORY
                Public Const ROUTINE_NAME As String = "[crm].[mergeCaseFileCategory]"
                Public Class PARAMETERS
                    Public Const CASE_FILE_CATEGORY_ID As String = "@CaseFileCategoryId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const STATUS As String = "@Status"
                    Public Const PRIORITY As String = "@Priority"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
#End Region

#Region " mergeCaseFileSubCategory "
            ''' <summary>
            ''' Takes the categories as one plural parameter, and the CaseFileSubCategory table has
            ''' no category id column. The tie between a sub-category and its categories is not held
            ''' in that table.
            ''' </summary>
            Public Class MERGE_CASE_FILE_SUB_CATEGORY
                Public Const ROUTINE_NAME As String = "[crm].[mergeCaseFileSubCategory]"
                Public Class PARAMETERS
                    Public Const CASE_FILE_SUB_CATEGORY_ID As String = "@CaseFileSubCategoryId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    ''' <summary>
                    ''' The categories travel as one plural argument, so all of a sub-category's
                    ''' categories are sent together in each call.
                    ''' </summary>
                    Public Const CASE_FILE_CATEGORIES As String = "@CaseFileCategories"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
#End Region

#Region " mergeCaseFileLink "
            Public Class MERGE_CASE_FILE_LINK
                Public Const ROUTINE_NAME As String = "[crm].[mergeCaseFileLink]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' The caller supplies the link id, which DELETE_CASE_FILE_LINK later takes
                    ''' under the same spelling.
                    ''' </summary>
                    Public Const CASE_FILE_LINK_ID As String = "@CaseFileLinkId"
                    Public Const CASE_FILE_ID As String = "@CaseFileId"
                    Public Const PARENT_ID As String = "@ParentId"
                    Public Const PARENT_TYPE As String = "@ParentType"
                    Public Const PARENT_TYPE_FULL_NAME As String = "@ParentTypeFullName"
                    ''' <summary>
                    ''' The CaseFileLink FIELDS list has no Comments column; its listed text column
                    ''' is Description, as in SaleLink.
                    ''' </summary>
                    Public Const COMMENTS As String = "@Comments"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                End Class
            End Class
#End Region

#Region " deleteContactManagementTemplate "
            Public Class DELETE_CONTACT_MANAGEMENT_TEMPLATE
                Public Const ROUTINE_NAME As String = "[crm].[deleteContactManagementTemplate]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Removes one template by its id, spelled as in
                    ''' GET_CONTACT_MANAGEMENT_TEMPLATE and MERGE_CONTACT_MANAGEMENT_TEMPLATE.
                    ''' </summary>
                    Public Const CONTACT_MANAGEMENT_TEMPLATE_ID As String = "@ContactManagementTemplateId"
                End Class
            End Class
#End Region

#Region " getContactManagementTemplate "
            Public Class GET_CONTACT_MANAGEMENT_TEMPLATE
                Public Const ROUTINE_NAME As String = "[crm].[getContactManagementTemplate]"
                Public Class PARAMETERS
                    Public Const CONTACT_MANAGEMENT_TEMPLATE_ID As String = "@ContactManagementTemplateId"
                End Class
            End Class
#End Region

#Region " mergeContactManagementTemplate "
            ''' <summary>
            ''' Same four activity flags as an activity category, plus CaseFileActive, so a template
            ''' can also be enabled for case files.
            ''' </summary>
            Public Class MERGE_CONTACT_MANAGEMENT_TEMPLATE
                Public Const ROUTINE_NAME As String = "[crm].[mergeContactManagementTemplate]"
                Public Class PARAMETERS
                    Public Const CONTACT_MANAGEMENT_TEMPLATE_ID As String = "@ContactManagementTemplateId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    ''' <summary>
                    ''' Only the HTML text is passed, and the ContactManagementTemplate table lists
                    ''' only TextHTML. Unlike case files and activities, a template has no
                    ''' plain-text twin.
                    ''' </summary>
                    Public Const TEXT_HTML As String = "@TextHTML"
                    ''' <summary>
                    ''' The case file flag is listed first here and in the table, ahead of the four
                    ''' activity flags. Binding is by name, so the order does not matter to callers.
                    ''' </summary>
                    Public Const CASE_FILE_ACTIVE As String = "@CaseFileActive"
                    Public Const REMARK_ACTIVE As String = "@RemarkActive"
                    Public Const EMAIL_ACTIVE As String = "@EmailActive"
                    Public Const PHONE_CALL_ACTIVE As String = "@PhoneCallActive"
                    Public Const TASK_ACTIVE As String = "@TaskActive"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
#End Region

#Region "getLeadHistory"
            ''' <summary>
            ''' Filters by customer and campaign. GET_OPPORTUNITY_HISTORY takes the same pair.
            ''' </summary>
            Public Class GET_LEAD_HISTORY
                Public Const ROUTINE_NAME As String = "[crm].[getLeadHistory]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    ''' <summary>
                    ''' Customer and campaign are the only filters, and neither a user nor a date is
                    ''' passed.
                    ''' </summary>
                    Public Const CAMPAIGN_ID As String = "@CampaignId"
                End Class
            End Class
#End Region

#Region "GET_OPPORTUNITY_HISTORY"
            ''' <summary>
            ''' Same two filters and spellings as GET_LEAD_HISTORY; only the routine name differs.
            ''' </summary>
            Public Class GET_OPPORTUNITY_HISTORY
                Public Const ROUTINE_NAME As String = "[crm].[getOpportunityHistory]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const CAMPAIGN_ID As String = "@CampaignId"
                End Class
            End Class
#End Region

        End Class

#End Region

#Region " Tables "

        ''' <summary>
        ''' FIELDS values are bare column names with no "@". They name columns in tables and result
        ''' sets, not procedure arguments, so never pass one as a parameter name.
        ''' </summary>
        Public Class TABLES
            ''' -----------------------------------------------------------------------------
            ''' <summary>
            ''' SaleLink table
            ''' </summary>
            ''' -----------------------------------------------------------------------------
            Public Class SALE_LINK
                ''' <summary>
                ''' ParentType and ParentTypeFullName are stored side by side. The existence checks
                ''' read the full name and DELETE_TRANSACTION_LINKS reads the short type.
                ''' </summary>
                Public Const TABLE_NAME As String = "[crm].[SaleLink]"
                ''' <summary>
                ''' Each FIELDS value is the column name as stored. These strings suit reading a
                ''' result set or building a column list, not adding procedure arguments.
                ''' </summary>
                Public Class FIELDS
                    Public Const SALE_LINK_ID As String = "SaleLinkId"
                    Public Const SALE_ID As String = "SaleId"
                    Public Const PARENT_ID As String = "ParentId"
                    Public Const PARENT_TYPE As String = "ParentType"
                    Public Const PARENT_TYPE_FULL_NAME As String = "ParentTypeFullName"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                End Class
            End Class
            ''' <summary>
            ''' The Sale table holds both lead and opportunity data in one row. Callers read either
            ''' kind through these same column constants.
            ''' </summary>
            Public Class SALE
                ''' <summary>
                ''' The table name keeps the bracketed schema form used by the routine names, so it
                ''' can be placed straight into a query.
                ''' </summary>
                Public Const TABLE_NAME As String = "[crm].[Sale]"
                Public Class FIELDS
                    Public Const SALE_ID As String = "SaleId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const TERRITORY_ID As String = "TerritoryId"
                    Public Const INDUSTRY_ID As String = "IndustryId"
                    Public Const CAMPAIGN_ID As String = "CampaignId"
                    Public Const SALES_CATEGORY_ID As String = "SalesCategoryId"
                    Public Const SALES_PROCESS_ID As String = "SalesProcessId"
                    Public Const SALES_SOURCE_ID As String = "SalesSourceId"
                    Public Const LEAD_STAGE_ID As String = "LeadStageId"
                    Public Const OPPORTUNITY_STAGE_ID As String = "OpportunityStageId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const SALES_OWNER_ID As String = "SalesOwnerId"
                    ''' <summary>
                    ''' The constant name has no Id suffix, but the column is AssignedToId, the same
                    ''' column that MERGE_SALE fills through ASSIGNED_TO_ID.
                    ''' </summary>
                    Public Const ASSIGNED_TO As String = "AssignedToId"
                    ''' <summary>
                    ''' Name, trading name and contact details sit directly on the sale row. The
                    ''' Contact table holds per-person details under the same SaleId.
                    ''' </summary>
                    Public Const NAME As String = "Name"
                    Public Const TRADING_NAME As String = "TradingName"
                    Public Const TELEPHONE As String = "Telephone"
                    Public Const MOBILE As String = "Mobile"
                    Public Const EMAIL As String = "Email"
                    Public Const WEBSITE As String = "Website"
                    ''' <summary>
                    ''' No MERGE_SALE parameter matches DocumentFolder.
                    ''' </summary>
                    Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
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
                    Public Const NUMBER_OF_EMPLOYEES As String = "NumberOfEmployees"
                    ''' <summary>
                    ''' The sale's own probability column. SaleExpanded returns it with the lead and
                    ''' opportunity stage probabilities beside it.
                    ''' </summary>
                    Public Const PROBABILITY As String = "Probability"
                    Public Const BUDGET_VALUE As String = "BudgetValue"
                    Public Const FOREIGN_BUDGET_VALUE As String = "ForeignBudgetValue"
                    Public Const ESTIMATED_VALUE As String = "EstimatedValue"
                    Public Const FOREIGN_ESTIMATED_VALUE As String = "ForeignEstimatedValue"
                    Public Const ACTUAL_VALUE As String = "ActualValue"
                    Public Const FOREIGN_ACTUAL_VALUE As String = "ForeignActualValue"
                    Public Const ESTIMATED_COMPLETION As String = "EstimatedCompletion"
                    Public Const CLOSED_ON As String = "ClosedOn"
                    Public Const CONVERTED_ON As String = "ConvertedOn"
                    Public Const WON_ON As String = "WonOn"
                    Public Const LOST_ON As String = "LostOn"
                    ''' <summary>
                    ''' No MERGE_SALE parameter matches StageType.
                    ''' </summary>
                    Public Const STAGE_TYPE As String = "StageType"
                    ''' <summary>
                    ''' Plain and HTML details are separate columns, matching the separate
                    ''' MERGE_SALE arguments.
                    ''' </summary>
                    Public Const DETAILS As String = "Details"
                    Public Const DETAILS_HTML As String = "DetailsHTML"
                    Public Const NOTES As String = "Notes"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                End Class
            End Class
            ''' <summary>
            ''' Notes has no matching MERGE_CAMPAIGN parameter.
            ''' </summary>
            Public Class CAMPAIGN
                ''' <summary>
                ''' Campaign rows are referenced from Sale.CampaignId. SaleExpanded and the analytic
                ''' views return the campaign's code with each sale.
                ''' </summary>
                Public Const TABLE_NAME As String = "[crm].[Campaign]"
                Public Class FIELDS
                    Public Const CAMPAIGN_ID As String = "CampaignId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const START_DATE As String = "StartDate"
                    Public Const END_DATE As String = "EndDate"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const NOTES As String = "Notes"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                End Class
            End Class
            ''' <summary>
            ''' Referenced from Sale.SalesSourceId. The column list, apart from the key, matches
            ''' SalesCategory and SalesProcess.
            ''' </summary>
            Public Class SALES_SOURCE
                Public Const TABLE_NAME As String = "[crm].[SalesSource]"
                Public Class FIELDS
                    Public Const SALES_SOURCE_ID As String = "SalesSourceId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                End Class
            End Class
            ''' <summary>
            ''' Referenced from Sale.SalesCategoryId, with the same column shape as SalesSource.
            ''' </summary>
            Public Class SALES_CATEGORY
                Public Const TABLE_NAME As String = "[crm].[SalesCategory]"
                Public Class FIELDS
                    Public Const SALES_CATEGORY_ID As String = "SalesCategoryId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                End Class
            End Class
            ''' <summary>
            ''' Referenced from Sale.SalesProcessId. Its stages are the SalesProcessStage rows that
            ''' carry this id.
            ''' </summary>
            Public Class SALES_PROCESS
                Public Const TABLE_NAME As String = "[crm].[SalesProcess]"
                Public Class FIELDS
                    Public Const SALES_PROCESS_ID As String = "SalesProcessId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                End Class
            End Class
            ''' <summary>
            ''' This table has no CreatedBy or LastModified columns, matching
            ''' MERGE_SALES_PROCESS_STAGE, which takes no audit values.
            ''' </summary>
            Public Class SALES_PROCESS_STAGE
                Public Const TABLE_NAME As String = "[crm].[SalesProcessStage]"
                Public Class FIELDS
                    ''' <summary>
                    ''' The row's own key, separate from the process and stage ids it joins.
                    ''' </summary>
                    Public Const SALES_PROCESS_STAGE_ID As String = "SalesProcessStageId"
                    Public Const SALES_PROCESS_ID As String = "SalesProcessId"
                    Public Const SALES_STAGE_ID As String = "SalesStageId"
                    Public Const STAGE_TYPE_ID As String = "StageTypeId"
                    Public Const SORT_ORDER As String = "SortOrder"
                    Public Const PROCESSABLE As String = "Processable"
                    Public Const PROBABILITY As String = "Probability"
                End Class
            End Class
            ''' <summary>
            ''' Stage rows are referenced from Sale.LeadStageId and Sale.OpportunityStageId, and
            ''' from SalesProcessStage.SalesStageId.
            ''' </summary>
            Public Class SALES_STAGE
                Public Const TABLE_NAME As String = "[crm].[SalesStage]"
                Public Class FIELDS
                    Public Const SALES_STAGE_ID As String = "SalesStageId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                End Class
            End Class

            ''' <summary>
            ''' There is no customer or supplier column; ActivityContact links activities to those.
            ''' RecordStamp is a column, but no merge procedure takes it as a parameter.
            ''' </summary>
            Public Class ACTIVITY
                ''' <summary>
                ''' The same column names, apart from the customer and supplier columns, are
                ''' returned by ActivityExpanded.
                ''' </summary>
                Public Const TABLE_NAME As String = "[crm].[Activity]"
                Public Class FIELDS
                    Public Const ACTIVITY_ID As String = "ActivityId"
                    Public Const ACTIVITY_TYPE_ID As String = "ActivityTypeId"
                    Public Const ACTIVITY_NUMBER As String = "ActivityNumber"
                    Public Const SUBJECT As String = "Subject"
                    Public Const USER_ID As String = "UserId"
                    Public Const ACTIVITY_CATEGORY_ID As String = "ActivityCategoryId"
                    Public Const PRIORITY_ID As String = "PriorityId"
                    Public Const STATUS_ID As String = "StatusId"
                    Public Const ROLE_ID As String = "RoleId"
                    Public Const STARTED_ON As String = "StartedOn"
                    Public Const COMPLETED_ON As String = "CompletedOn"
                    Public Const DUE_ON As String = "DueOn"
                    Public Const AUTO_GENERATED As String = "AutoGenerated"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const DESCRIPTION_HTML As String = "DescriptionHTML"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    ''' <summary>
                    ''' RecordStamp appears in Activity, ActivityCategory, CaseFile,
                    ''' CaseFileCategory, CaseFileSubCategory and ContactManagementTemplate. No
                    ''' merge procedure here receives it.
                    ''' </summary>
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            ''' <summary>
            ''' The four per-kind flags are the columns CATEGORY_REFERENCE checks through its four
            ''' check arguments.
            ''' </summary>
            Public Class ACTIVITY_CATEGORY
                Public Const TABLE_NAME As String = "[crm].[ActivityCategory]"
                Public Class FIELDS
                    Public Const ACTIVITY_CATEGORY_ID As String = "ActivityCategoryId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const REMARK_ACTIVE As String = "RemarkActive"
                    Public Const EMAIL_ACTIVE As String = "EmailActive"
                    Public Const PHONE_CALL_ACTIVE As String = "PhoneCallActive"
                    Public Const TASK_ACTIVE As String = "TaskActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class
            ''' <summary>
            ''' Each row ties one activity to a customer or supplier and an email address. One
            ''' activity can have many rows.
            ''' </summary>
            Public Class ACTIVITY_CONTACT
                ''' <summary>
                ''' Keyed by its own ActivityContactId, with ActivityId tying each row back to
                ''' Activity.
                ''' </summary>
                Public Const TABLE_NAME As String = "[crm].[ActivityContact]"
                Public Class FIELDS
                    Public Const ACTIVITY_CONTACT_ID As String = "ActivityContactId"
                    Public Const ACTIVITY_ID As String = "ActivityId"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const EMAIL As String = "Email"
                End Class
            End Class
            ''' <summary>
            ''' Unlike SaleLink and CaseFileLink, ActivityLink lists no Description column, matching
            ''' ADD_ACTIVITY_LINK, which takes no comments.
            ''' </summary>
            Public Class ACTIVITY_LINK
                Public Const TABLE_NAME As String = "[crm].[ActivityLink]"
                Public Class FIELDS
                    Public Const ACTIVITY_LINK_ID As String = "ActivityLinkId"
                    Public Const ACTIVITY_ID As String = "ActivityId"
                    Public Const PARENT_ID As String = "ParentId"
                    Public Const PARENT_TYPE As String = "ParentType"
                    Public Const PARENT_TYPE_FULL_NAME As String = "ParentTypeFullName"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                End Class
            End Class
            ''' <summary>
            ''' Plain and HTML forms of details, issue and resolution are six separate columns.
            ''' </summary>
            Public Class CASE_FILE
                Public Const TABLE_NAME As String = "[crm].[CaseFile]"
                Public Class FIELDS
                    Public Const CASE_FILE_ID As String = "CaseFileId"
                    Public Const CASE_FILE_NUMBER As String = "CaseFileNumber"
                    Public Const SUBJECT As String = "Subject"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const USER_ID As String = "UserId"
                    Public Const ROLE_ID As String = "RoleId"
                    Public Const CASE_FILE_CATEGORY_ID As String = "CaseFileCategoryId"
                    Public Const CASE_FILE_SUB_CATEGORY_ID As String = "CaseFileSubCategoryId"
                    Public Const STATUS_ID As String = "StatusId"
                    Public Const PRIORITY_ID As String = "PriorityId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const DETAILS As String = "Details"
                    Public Const ISSUE As String = "Issue"
                    Public Const RESOLUTION As String = "Resolution"
                    Public Const DETAILS_HTML As String = "DetailsHTML"
                    Public Const ISSUE_HTML As String = "IssueHTML"
                    Public Const RESOLUTION_HTML As String = "ResolutionHTML"
                    Public Const STARTED_ON As String = "StartedOn"
                    Public Const COMPLETED_ON As String = "CompletedOn"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class
            ''' <summary>
            ''' No status or priority column; see CASE_FILE_CATEGORY_STATUS and
            ''' CASE_FILE_CATEGORY_PRIORITY.
            ''' </summary>
            Public Class CASE_FILE_CATEGORY
                Public Const TABLE_NAME As String = "[crm].[CaseFileCategory]"
                Public Class FIELDS
                    Public Const CASE_FILE_CATEGORY_ID As String = "CaseFileCategoryId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class
            ''' <summary>
            ''' No category id column is listed, so a sub-category row alone does not say which
            ''' categories it belongs to.
            ''' </summary>
            Public Class CASE_FILE_SUB_CATEGORY
                Public Const TABLE_NAME As String = "[crm].[CaseFileSubCategory]"
                Public Class FIELDS
                    Public Const CASE_FILE_SUB_CATEGORY_ID As String = "CaseFileSubCategoryId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class
            ''' <summary>
            ''' One row per priority allowed for a case file category, under its own id.
            ''' </summary>
            Public Class CASE_FILE_CATEGORY_PRIORITY
                Public Const TABLE_NAME As String = "[crm].[CaseFileCategoryPriority]"
                Public Class FIELDS
                    Public Const CASE_FILE_CATEGORY_PRIORITY_ID As String = "CaseFileCategoryPriorityId"
                    Public Const CASE_FILE_CATEGORY_ID As String = "CaseFileCategoryId"
                    Public Const PRIORITY_ID As String = "PriorityId"
                End Class
            End Class
            ''' <summary>
            ''' One row per status allowed for a case file category, under its own id.
            ''' </summary>
            Public Class CASE_FILE_CATEGORY_STATUS
                Public Const TABLE_NAME As String = "[crm].[CaseFileCategoryStatus]"
                Public Class FIELDS
                    Public Const CASE_FILE_CATEGORY_STATUS_ID As String = "CaseFileCategoryStatusId"
                    Public Const CASE_FILE_CATEGORY_ID As String = "CaseFileCategoryId"
                    Public Const STATUS_ID As String = "StatusId"
                End Class
            End Class
            ''' <summary>
            ''' Only the key column, ObjectId, is listed.
            ''' </summary>
            Public Class CASE_FILE_EXTENDED_PROPERTY
                ''' <summary>
                ''' ObjectId is the only listed column. Code reading other columns of this table has
                ''' no constant to use here.
                ''' </summary>
                Public Const TABLE_NAME As String = "[crm].[CaseFileExtendedProperty]"
                Public Class FIELDS
                    Public Const OBJECT_ID As String = "ObjectId"
                End Class
            End Class
            ''' <summary>
            ''' Same columns as SaleLink with CaseFileId in place of SaleId.
            ''' </summary>
            Public Class CASE_FILE_LINK
                Public Const TABLE_NAME As String = "[crm].[CaseFileLink]"
                Public Class FIELDS
                    Public Const CASE_FILE_LINK_ID As String = "CaseFileLinkId"
                    Public Const CASE_FILE_ID As String = "CaseFileId"
                    Public Const PARENT_ID As String = "ParentId"
                    Public Const PARENT_TYPE As String = "ParentType"
                    Public Const PARENT_TYPE_FULL_NAME As String = "ParentTypeFullName"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                End Class
            End Class
            ''' <summary>
            ''' The five Active flags decide which kinds of record a template is marked for: case
            ''' file, remark, email, phone call and task.
            ''' </summary>
            Public Class CONTACT_MANAGEMENT_TEMPLATE
                Public Const TABLE_NAME As String = "[crm].[ContactManagementTemplate]"
                Public Class FIELDS
                    Public Const CONTACT_MANAGEMENT_TEMPLATE_ID As String = "ContactManagementTemplateId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const TEXT_HTML As String = "TextHTML"
                    Public Const CASE_FILE_ACTIVE As String = "CaseFileActive"
                    Public Const REMARK_ACTIVE As String = "RemarkActive"
                    Public Const EMAIL_ACTIVE As String = "EmailActive"
                    Public Const PHONE_CALL_ACTIVE As String = "PhoneCallActive"
                    Public Const TASK_ACTIVE As String = "TaskActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class
            ''' <summary>
            ''' Contacts belong to a sale through SaleId, and IsPrimary marks one of them. None of
            ''' the stored procedures listed here takes a contact parameter.
            ''' </summary>
            Public Class CONTACT
                ''' <summary>
                ''' A contact has one SaleId, so each contact belongs to a single sale.
                ''' </summary>
                Public Const TABLE_NAME As String = "[crm].[Contact]"
                Public Class FIELDS
                    Public Const CONTACT_ID As String = "ContactId"
                    Public Const SALE_ID As String = "SaleId"
                    Public Const SALUTATION As String = "Salutation"
                    Public Const FIRST_NAME As String = "FirstName"
                    Public Const LAST_NAME As String = "LastName"
                    Public Const POSITION As String = "Position"
                    Public Const TELEPHONE As String = "Telephone"
                    Public Const MOBILE As String = "Mobile"
                    Public Const FAX As String = "Fax"
                    Public Const EMAIL As String = "Email"
                    ''' <summary>
                    ''' IsPrimary is a column on each contact row. Nothing in these constants limits
                    ''' how many rows of one sale carry it.
                    ''' </summary>
                    Public Const IS_PRIMARY As String = "IsPrimary"
                End Class
            End Class

        End Class

#End Region

#Region " Views "

        ''' <summary>
        ''' Views are read-only sources. Each VIEW_NAME is used in a select, and FIELDS are the
        ''' result columns.
        ''' </summary>
        Public Class VIEWS
            ''' <summary>
            ''' Extends Sale with the code and description, or code and name, of each referenced
            ''' record: campaign, source, process, category, both stages, customer, currency,
            ''' representative, territory and industry.
            ''' </summary>
            Public Class SALE_EXPANDED
                ''' <summary>
                ''' Read-only. Writes to a sale go through MERGE_SALE, and the result is read back
                ''' here with the looked-up codes and names added.
                ''' </summary>
                Public Const VIEW_NAME As String = "[crm].[SaleExpanded]"
                Public Class FIELDS
                    Public Const SALE_ID As String = "SaleId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    ''' <summary>
                    ''' Name and TradingName are the sale's own columns. The customer's name comes
                    ''' back separately as CustomerName.
                    ''' </summary>
                    Public Const NAME As String = "Name"
                    Public Const TRADING_NAME As String = "TradingName"
                    Public Const TELEPHONE As String = "Telephone"
                    Public Const MOBILE As String = "Mobile"
                    Public Const EMAIL As String = "Email"
                    Public Const WEBSITE As String = "Website"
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
                    Public Const CAMPAIGN_ID As String = "CampaignId"
                    Public Const CAMPAIGN_CODE As String = "CampaignCode"
                    Public Const CAMPAIGN_DESCRIPTION As String = "CampaignDescription"
                    Public Const SALES_SOURCE_ID As String = "SalesSourceId"
                    Public Const SALES_SOURCE_CODE As String = "SalesSourceCode"
                    Public Const SALES_SOURCE_DESCRIPTION As String = "SalesSourceDescription"
                    Public Const SALES_PROCESS_ID As String = "SalesProcessId"
                    Public Const SALES_PROCESS_CODE As String = "SalesProcessCode"
                    Public Const SALES_PROCESS_DESCRIPTION As String = "SalesProcessDescription"
                    Public Const SALES_CATEGORY_ID As String = "SalesCategoryId"
                    Public Const SALES_CATEGORY_CODE As String = "SalesCategoryCode"
                    Public Const SALES_CATEGORY_DESCRIPTION As String = "SalesCategoryDescription"
                    Public Const LEAD_STAGE_ID As String = "LeadStageId"
                    Public Const LEAD_STAGE_CODE As String = "LeadStageCode"
                    Public Const LEAD_STAGE_DESCRIPTION As String = "LeadStageDescription"
                    Public Const OPPORTUNITY_STAGE_ID As String = "OpportunityStageId"
                    Public Const OPPORTUNITY_STAGE_CODE As String = "OpportunityStageCode"
                    Public Const OPPORTUNITY_STAGE_DESCRIPTION As String = "OpportunityStageDescription"
                    ''' <summary>
                    ''' Each referenced record appears as id, code and description or name, so one
                    ''' row carries both the key and its display text.
                    ''' </summary>
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const CUSTOMER_CODE As String = "CustomerCode"
                    Public Const CUSTOMER_NAME As String = "CustomerName"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const CURRENCY_CODE As String = "CurrencyCode"
                    Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
                    Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                    Public Const SALES_REPRESENTATIVE_CODE As String = "SalesRepresentativeCode"
                    Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
                    Public Const TERRITORY_ID As String = "TerritoryId"
                    Public Const TERRITORY_CODE As String = "TerritoryCode"
                    Public Const TERRITORY_DESCRIPTION As String = "TerritoryDescription"
                    Public Const INDUSTRY_ID As String = "IndustryId"
                    Public Const INDUSTRY_CODE As String = "IndustryCode"
                    Public Const INDUSTRY_DESCRIPTION As String = "IndustryDescription"
                    ''' <summary>
                    ''' The constant is SALES_OWNER_NAME, but the view column is OwnerName. Look
                    ''' rows up by this constant, not by a name built from the constant's wording.
                    ''' </summary>
                    Public Const SALES_OWNER_NAME As String = "OwnerName"
                    ''' <summary>
                    ''' The assigned user's name is returned as AssignedToName. The id is written
                    ''' through MERGE_SALE's ASSIGNED_TO_ID.
                    ''' </summary>
                    Public Const ASSIGNED_TO_NAME As String = "AssignedToName"
                    Public Const PROBABILITY As String = "Probability"
                    Public Const LEAD_PROBABILITY As String = "LeadProbability"
                    Public Const OPPORTUNITY_PROBABILITY As String = "OpportunityProbability"
                    Public Const NUMBER_OF_EMPLOYEES As String = "NumberOfEmployees"
                    ''' <summary>
                    ''' SaleExpanded exposes only the Foreign* value columns. BudgetValue,
                    ''' EstimatedValue and ActualValue from Sale are not listed here, so code
                    ''' reading those three must read them from Sale itself.
                    ''' </summary>
                    Public Const FOREIGN_ESTIMATED_VALUE As String = "ForeignEstimatedValue"
                    Public Const FOREIGN_BUDGET_VALUE As String = "ForeignBudgetValue"
                    Public Const FOREIGN_ACTUAL_VALUE As String = "ForeignActualValue"
                    Public Const ESTIMATED_COMPLETION As String = "EstimatedCompletion"
                    Public Const CLOSED_ON As String = "ClosedOn"
                    Public Const CONVERTED_ON As String = "ConvertedOn"
                    Public Const WON_ON As String = "WonOn"
                    Public Const LOST_ON As String = "LostOn"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    ''' <summary>
                    ''' HasDocument is also returned by ActivityExpanded and CaseFileExpanded.
                    ''' </summary>
                    Public Const HAS_DOCUMENT As String = "HasDocument"
                End Class
            End Class

            ''' <summary>
            ''' Starts with the same four keys as CaseFileAnalytic (ObjectId, ObjectTypeId,
            ''' TransactionId, TransactionTypeId) and also carries a Count and an IsOpen column.
            ''' </summary>
            Public Class ACTIVITY_ANALYTIC
                ''' <summary>
                ''' Read-only analytic source. Count and IsOpen suit grouping and filtering without
                ''' loading activities one by one.
                ''' </summary>
                Public Const VIEW_NAME As String = "[crm].[ActivityAnalytic]"
                Public Class FIELDS
                    Public Const OBJECT_ID As String = "ObjectId"
                    Public Const OBJECT_TYPE_ID As String = "ObjectTypeId"
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    ''' <summary>
                    ''' The column is named Count. In a hand-written select it may need brackets,
                    ''' since COUNT is also a SQL function name.
                    ''' </summary>
                    Public Const COUNT As String = "Count"
                    Public Const ACTIVITY_ID As String = "ActivityId"
                    Public Const ACTIVITY_NUMBER As String = "ActivityNumber"
                    Public Const STARTED_ON As String = "StartedOn"
                    Public Const COMPLETED_ON As String = "CompletedOn"
                    Public Const DUE_ON As String = "DueOn"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const ACTIVITY_TYPE As String = "ActivityType"
                    Public Const USER_NAME As String = "UserName"
                    Public Const CATEGORY_CODE As String = "CategoryCode"
                    Public Const CATEGORY_DESCRIPTION As String = "CategoryDescription"
                    Public Const STATUS_CODE As String = "StatusCode"
                    Public Const STATUS_DESCRIPTION As String = "StatusDescription"
                    Public Const PRIORITY_CODE As String = "PriorityCode"
                    Public Const PRIORITY_DESCRIPTION As String = "PriorityDescription"
                    Public Const PRIORITY_SORT_ORDER As String = "PrioritySortOrder"
                    Public Const CUSTOMER_CODE As String = "CustomerCode"
                    Public Const CUSTOMER_NAME As String = "CustomerName"
                    Public Const SUPPLIER_CODE As String = "SupplierCode"
                    Public Const SUPPLIER_NAME As String = "SupplierName"
                    ''' <summary>
                    ''' IsOpen is a column of the view. Code can filter open activities on it
                    ''' instead of testing CompletedOn itself.
                    ''' </summary>
                    Public Const IS_OPEN As String = "IsOpen"
                End Class
            End Class

            ''' <summary>
            ''' Shares the four object and transaction keys, Count and IsOpen with ActivityAnalytic,
            ''' plus case file category and project columns.
            ''' </summary>
            Public Class CASE_FILE_ANALYTIC
                ''' <summary>
                ''' Read-only analytic source with the same leading keys as ActivityAnalytic.
                ''' </summary>
                Public Const VIEW_NAME = "[crm].[CaseFileAnalytic]"
                Public Class FIELDS
                    Public Const OBJECT_ID As String = "ObjectId"
                    Public Const OBJECT_TYPE_ID As String = "ObjectTypeId"
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    ''' <summary>
                    ''' The column is spelled CasefileId here, and CaseFileId in CaseFileExpanded.
                    ''' Read each source through its own constant.
                    ''' </summary>
                    Public Const CASEFILE_ID As String = "CasefileId"
                    Public Const CASEFILE_NUMBER As String = "CasefileNumber"
                    Public Const STARTED_ON As String = "StartedOn"
                    Public Const COMPLETED_ON As String = "CompletedOn"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const CASE_FILE_CATEGORY_CODE As String = "CaseFileCategoryCode"
                    Public Const CASE_FILE_CATEGORY_DESCRIPTION As String = "CaseFileCategoryDescription"
                    Public Const STATUS_CODE As String = "StatusCode"
                    ''' <summary>
                    ''' Read this column only through this constant. ActivityAnalytic's status text
                    ''' column has a different name, so a single shared name does not fit both
                    ''' views.
                    ''' </summary>
                    Public Const STATUS_DECRIPTION As String = "StatusDecription"
                    Public Const IS_OPEN As String = "IsOpen"
                    Public Const PRIORITY_CODE As String = "PriorityCode"
                    Public Const PRIORITY_DESCRIPTION As String = "PriorityDescription"
                    Public Const PRIORITY_SORT_ORDER As String = "PrioritySortOrder"
                    Public Const CUSTOMER_CODE As String = "CustomerCode"
                    Public Const CUSTOMER_NAME As String = "CustomerName"
                    Public Const SUPPLIER_CODE As String = "SupplierCode"
                    Public Const SUPPLIER_NAME As String = "SupplierName"
                    Public Const USER_NAME As String = "UserName"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_NAME As String = "ProjectName"
                    ''' <summary>
                    ''' Count is the last column here but sits after TransactionTypeId in
                    ''' ActivityAnalytic. Read it by name, not by position.
                    ''' </summary>
                    Public Const COUNT As String = "Count"
                End Class
            End Class

            ''' <summary>
            ''' Each milestone date (estimated completion, converted, won, lost, closed) appears as
            ''' a full date plus separate Year, Month and Day columns. Grouping by month can use the
            ''' Month column without splitting the date in code. Values here are the Sale's
            ''' home-currency BudgetValue, EstimatedValue and ActualValue, with no foreign amounts.
            ''' </summary>
            Public Class LEAD_ANALYTIC
                ''' <summary>
                ''' Read-only analytic source, one row per lead keyed by ObjectId and ObjectTypeId.
                ''' </summary>
                Public Const VIEW_NAME = "[crm].[LeadAnalytic]"
                Public Class FIELDS
                    Public Const OBJECT_ID As String = "ObjectId"
                    Public Const OBJECT_TYPE_ID As String = "ObjectTypeId"
                    Public Const CUSTOMER_CODE As String = "CustomerCode"
                    Public Const CUSTOMER_NAME As String = "CustomerName"
                    Public Const TERRITORY_CODE As String = "TerritoryCode"
                    Public Const TERRITORY_DESCRIPTION As String = "TerritoryDescription"
                    Public Const INDUSTRY_CODE As String = "IndustryCode"
                    Public Const INDUSTRY_DESCRIPTION As String = "IndustryDescription"
                    ''' <summary>
                    ''' Uses the short SalesRep spelling, unlike SaleExpanded's SalesRepresentative
                    ''' columns.
                    ''' </summary>
                    Public Const SALES_REP_CODE As String = "SalesRepCode"
                    Public Const SALES_REP_NAME As String = "SalesRepName"
                    Public Const BUDGET_VALUE As String = "BudgetValue"
                    Public Const ESTIMATED_VALUE As String = "EstimatedValue"
                    Public Const ACTUAL_VALUE As String = "ActualValue"
                    ''' <summary>
                    ''' Year, Month and Day come before the full date for each milestone. Code
                    ''' reading by position would shift if that order changed, so read by name.
                    ''' </summary>
                    Public Const ESTIMATED_COMPLETION_YEAR As String = "EstimatedCompletionYear"
                    Public Const ESTIMATED_COMPLETION_MONTH As String = "EstimatedCompletionMonth"
                    Public Const ESTIMATED_COMPLETION_DAY As String = "EstimatedCompletionDay"
                    Public Const ESTIMATED_COMPLETION As String = "EstimatedCompletion"
                    Public Const CONVERTED_ON_YEAR As String = "ConvertedOnYear"
                    Public Const CONVERTED_ON_MONTH As String = "ConvertedOnMonth"
                    Public Const CONVERTED_ON_DAY As String = "ConvertedOnDay"
                    Public Const CONVERTED_ON As String = "ConvertedOn"
                    Public Const WON_ON_YEAR As String = "WonOnYear"
                    Public Const WON_ON_MONTH As String = "WonOnMonth"
                    Public Const WON_ON_DAY As String = "WonOnDay"
                    Public Const WON_ON As String = "WonOn"
                    Public Const LOST_ON_YEAR As String = "LostOnYear"
                    Public Const LOST_ON_MONTH As String = "LostOnMonth"
                    Public Const LOST_ON_DAY As String = "LostOnDay"
                    Public Const LOST_ON As String = "LostOn"
                    Public Const CLOSED_ON_YEAR As String = "ClosedOnYear"
                    Public Const CLOSED_ON_MONTH As String = "ClosedOnMonth"
                    Public Const CLOSED_ON_DAY As String = "ClosedOnDay"
                    Public Const CLOSED_ON As String = "ClosedOn"
                    Public Const CAMPAIGN_CODE As String = "CampaignCode"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const SALES_PROCESS_CODE As String = "SalesProcessCode"
                    Public Const SALES_PROCESS_DESCRIPTION As String = "SalesProcessDescription"
                    Public Const SALES_CATEGORY_CODE As String = "SalesCategoryCode"
                    Public Const SALES_CATEGORY_DESCRIPTION As String = "SalesCategoryDescription"
                    Public Const LEAD_SALES_STAGE_CODE As String = "LeadSalesStageCode"
                    Public Const LEAD_SALES_STAGE_DESCRIPTION As String = "LeadSalesStageDescription"
                    ''' <summary>
                    ''' The probability of the sale's stage within its process, beside the sale's
                    ''' own Probability column.
                    ''' </summary>
                    Public Const SALES_PROCESS_STAGE_PROBABILITY As String = "SalesProcessStageProbability"
                    Public Const SALES_OWNER As String = "SalesOwner"
                    Public Const ASSIGNED_TO As String = "AssignedTo"
                    Public Const PROBABILITY As String = "Probability"
                    ''' <summary>
                    ''' SalesCount is a column of the view, so totals can be summed from it without
                    ''' counting rows.
                    ''' </summary>
                    Public Const SALES_COUNT As String = "SalesCount"
                End Class
            End Class

            ''' <summary>
            ''' This view has the same columns as LeadAnalytic plus the opportunity sales stage code
            ''' and description. Keep the two lists in step when one changes, because shared
            ''' analytic code can read either view through the same names.
            ''' </summary>
            Public Class OPPORTUNITY_ANALYTIC
                ''' <summary>
                ''' Read-only analytic source, one row per opportunity.
                ''' </summary>
                Public Const VIEW_NAME = "[crm].[OpportunityAnalytic]"
                Public Class FIELDS
                    Public Const OBJECT_ID As String = "ObjectId"
                    Public Const OBJECT_TYPE_ID As String = "ObjectTypeId"
                    Public Const CUSTOMER_CODE As String = "CustomerCode"
                    Public Const CUSTOMER_NAME As String = "CustomerName"
                    Public Const TERRITORY_CODE As String = "TerritoryCode"
                    Public Const TERRITORY_DESCRIPTION As String = "TerritoryDescription"
                    Public Const INDUSTRY_CODE As String = "IndustryCode"
                    Public Const INDUSTRY_DESCRIPTION As String = "IndustryDescription"
                    Public Const SALES_REP_CODE As String = "SalesRepCode"
                    Public Const SALES_REP_NAME As String = "SalesRepName"
                    Public Const BUDGET_VALUE As String = "BudgetValue"
                    Public Const ESTIMATED_VALUE As String = "EstimatedValue"
                    Public Const ACTUAL_VALUE As String = "ActualValue"
                    Public Const ESTIMATED_COMPLETION_YEAR As String = "EstimatedCompletionYear"
                    Public Const ESTIMATED_COMPLETION_MONTH As String = "EstimatedCompletionMonth"
                    Public Const ESTIMATED_COMPLETION_DAY As String = "EstimatedCompletionDay"
                    Public Const ESTIMATED_COMPLETION As String = "EstimatedCompletion"
                    Public Const CONVERTED_ON_YEAR As String = "ConvertedOnYear"
                    Public Const CONVERTED_ON_MONTH As String = "ConvertedOnMonth"
                    Public Const CONVERTED_ON_DAY As String = "ConvertedOnDay"
                    Public Const CONVERTED_ON As String = "ConvertedOn"
                    Public Const WON_ON_YEAR As String = "WonOnYear"
                    Public Const WON_ON_MONTH As String = "WonOnMonth"
                    Public Const WON_ON_DAY As String = "WonOnDay"
                    Public Const WON_ON As String = "WonOn"
                    Public Const LOST_ON_YEAR As String = "LostOnYear"
                    Public Const LOST_ON_MONTH As String = "LostOnMonth"
                    Public Const LOST_ON_DAY As String = "LostOnDay"
                    Public Const LOST_ON As String = "LostOn"
                    Public Const CLOSED_ON_YEAR As String = "ClosedOnYear"
                    Public Const CLOSED_ON_MONTH As String = "ClosedOnMonth"
                    Public Const CLOSED_ON_DAY As String = "ClosedOnDay"
                    Public Const CLOSED_ON As String = "ClosedOn"
                    Public Const CAMPAIGN_CODE As String = "CampaignCode"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const SALES_PROCESS_CODE As String = "SalesProcessCode"
                    Public Const SALES_PROCESS_DESCRIPTION As String = "SalesProcessDescription"
                    Public Const SALES_CATEGORY_CODE As String = "SalesCategoryCode"
                    Public Const SALES_CATEGORY_DESCRIPTION As String = "SalesCategoryDescription"
                    Public Const LEAD_SALES_STAGE_CODE As String = "LeadSalesStageCode"
                    Public Const LEAD_SALES_STAGE_DESCRIPTION As String = "LeadSalesStageDescription"
                    ''' <summary>
                    ''' These two columns are the only names absent from LeadAnalytic. Shared code
                    ''' that reads them must check which view it is reading.
                    ''' </summary>
                    Public Const OPPORTUNITY_SALES_STAGE_CODE As String = "OpportunitySalesStageCode"
                    Public Const OPPORTUNITY_SALES_STAGE_DESCRIPTION As String = "OpportunitySalesStageDescription"
                    Public Const SALES_PROCESS_STAGE_PROBABILITY As String = "SalesProcessStageProbability"
                    Public Const SALES_OWNER As String = "SalesOwner"
                    Public Const ASSIGNED_TO As String = "AssignedTo"
                    Public Const PROBABILITY As String = "Probability"
                    Public Const SALES_COUNT As String = "SalesCount"
                End Class
            End Class

            ''' <summary>
            ''' One row with one column per default: status, priority and category for case files
            ''' and for each of the four activity kinds, then source, category and process for leads
            ''' and for opportunities.
            ''' </summary>
            Public Class DEFAULTS_EXPANDED
                ''' <summary>
                ''' A single row, so readers take the first row and look up each default by column.
                ''' </summary>
                Public Const VIEW_NAME As String = "[crm].[DefaultsExpanded]"
                Public Class FIELDS
                    ''' <summary>
                    ''' Each kind gets a status, a priority and a category column, with names built
                    ''' as kind plus Status, Priority or Category.
                    ''' </summary>
                    Public Const CASE_FILE_STATUS As String = "CaseFileStatus"
                    Public Const CASE_FILE_PRIORITY As String = "CaseFilePriority"
                    Public Const CASE_FILE_CATEGORY As String = "CaseFileCategory"
                    Public Const REMARK_STATUS As String = "RemarkStatus"
                    Public Const REMARK_PRIORITY As String = "RemarkPriority"
                    Public Const REMARK_CATEGORY As String = "RemarkCategory"
                    Public Const EMAIL_STATUS As String = "EmailStatus"
                    Public Const EMAIL_PRIORITY As String = "EmailPriority"
                    Public Const EMAIL_CATEGORY As String = "EmailCategory"
                    Public Const PHONE_CALL_STATUS As String = "PhoneCallStatus"
                    Public Const PHONE_CALL_PRIORITY As String = "PhoneCallPriority"
                    Public Const PHONE_CALL_CATEGORY As String = "PhoneCallCategory"
                    Public Const TASK_STATUS As String = "TaskStatus"
                    Public Const TASK_PRIORITY As String = "TaskPriority"
                    Public Const TASK_CATEGORY As String = "TaskCategory"
                    ''' <summary>
                    ''' Leads and opportunities each get a source, a category and a process default.
                    ''' </summary>
                    Public Const LEAD_SALES_SOURCE As String = "LeadSalesSource"
                    Public Const LEAD_SALES_CATEGORY As String = "LeadSalesCategory"
                    Public Const LEAD_SALES_PROCESS As String = "LeadSalesProcess"
                    Public Const OPPORTUNITY_SALES_SOURCE As String = "OpportunitySalesSource"
                    Public Const OPPORTUNITY_SALES_CATEGORY As String = "OpportunitySalesCategory"
                    Public Const OPPORTUNITY_SALES_PROCESS As String = "OpportunitySalesProcess"
                    ''' <summary>
                    ''' RetrieveDate is returned alongside the defaults.
                    ''' </summary>
                    Public Const RETRIEVE_DATE As String = "RetrieveDate"
                End Class
            End Class

        End Class

#End Region

#Region " Functions "

        ''' <summary>
        ''' Table functions called with a user id. FIELDS lists the columns they return; the
        ''' VisibilityRole column appears in both results.
        ''' </summary>
        Public Class FUNCTIONS
            ''' <summary>
            ''' A table function called with a user id, selected from like a view.
            ''' </summary>
            Public Class ACTIVITY_EXPANDED
                Public Const ROUTINE_NAME As String = "[crm].[ActivityExpanded]"
                ''' <summary>
                ''' The class is spelled PARAMATERS here and in CASE_FILE_EXPANDED, unlike
                ''' PARAMETERS elsewhere. References must use this spelling.
                ''' </summary>
                Public Class PARAMATERS
                    Public Const USER_ID As String = "UserId"
                End Class
                ''' <summary>
                ''' The result columns largely follow the Activity table, with type, user, category,
                ''' status, priority, customer and supplier display columns added.
                ''' </summary>
                Public Class FIELDS
                    Public Const ACTIVITY_ID As String = "ActivityId"
                    Public Const ACTIVITY_TYPE_ID As String = "ActivityTypeId"
                    Public Const ACTIVITY_NUMBER As String = "ActivityNumber"
                    Public Const SUBJECT As String = "Subject"
                    ''' <summary>
                    ''' Same string as the argument constant but a different role: this one names
                    ''' the result column.
                    ''' </summary>
                    Public Const USER_ID As String = "UserId"
                    Public Const ACTIVITY_CATEGORY_ID As String = "ActivityCategoryId"
                    Public Const PRIORITY_ID As String = "PriorityId"
                    Public Const STATUS_ID As String = "StatusId"
                    Public Const ROLE_ID As String = "RoleId"
                    Public Const STARTED_ON As String = "StartedOn"
                    Public Const COMPLETED_ON As String = "CompletedOn"
                    Public Const DUE_ON As String = "DueOn"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const DESCRIPTION_HTML As String = "DescriptionHTML"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    Public Const ACTIVITY_TYPE As String = "ActivityType"
                    Public Const USER_NAME As String = "UserName"
                    ''' <summary>
                    ''' VisibilityRole is returned per row in both table functions.
                    ''' </summary>
                    Public Const VISIBILITY_ROLE As String = "VisibilityRole"
                    Public Const CATEGORY_CODE As String = "CategoryCode"
                    Public Const CATEGORY_DESCRIPTION As String = "CategoryDescription"
                    Public Const STATUS_CODE As String = "StatusCode"
                    Public Const STATUS_DESCRIPTION As String = "StatusDescription"
                    Public Const PRIORITY_CODE As String = "PriorityCode"
                    Public Const PRIORITY_DESCRIPTION As String = "PriorityDescription"
                    Public Const PRIORITY_SORT_ORDER As String = "PrioritySortOrder"
                    Public Const CUSTOMER_CODE As String = "CustomerCode"
                    Public Const CUSTOMER_NAME As String = "CustomerName"
                    Public Const SUPPLIER_CODE As String = "SupplierCode"
                    Public Const SUPPLIER_NAME As String = "SupplierName"
                    ''' <summary>
                    ''' HasDocument is returned per activity, as it is per case file and per sale.
                    ''' </summary>
                    Public Const HAS_DOCUMENT As String = "HasDocument"
                End Class
            End Class

            ''' <summary>
            ''' The results include sub-category code and description but no CaseFileSubCategoryId,
            ''' and no Details or DetailsHTML. Reading those columns needs the CaseFile table.
            ''' </summary>
            Public Class CASE_FILE_EXPANDED
                ''' <summary>
                ''' A table function called with a user id, like ACTIVITY_EXPANDED.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[crm].[CaseFileExpanded]"
                Public Class PARAMATERS
                    Public Const USER_ID As String = "UserId"
                End Class
                Public Class FIELDS
                    Public Const CASE_FILE_ID As String = "CaseFileId"
                    Public Const CASE_FILE_NUMBER As String = "CaseFileNumber"
                    Public Const SUBJECT As String = "Subject"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    ''' <summary>
                    ''' The UserId column of the result, distinct in role from the UserId argument
                    ''' constant above, although both hold the same string.
                    ''' </summary>
                    Public Const USER_ID As String = "UserId"
                    Public Const ROLE_ID As String = "RoleId"
                    Public Const CASE_FILE_CATEGORY_ID As String = "CaseFileCategoryId"
                    Public Const STATUS_ID As String = "StatusId"
                    Public Const PRIORITY_ID As String = "PriorityId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const ISSUE As String = "Issue"
                    Public Const RESOLUTION As String = "Resolution"
                    Public Const ISSUE_HTML As String = "IssueHTML"
                    Public Const RESOLUTION_HTML As String = "ResolutionHTML"
                    Public Const STARTED_ON As String = "StartedOn"
                    Public Const COMPLETED_ON As String = "CompletedOn"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    ''' <summary>
                    ''' RecordStamp is returned here, so a reader of this function gets the stamp
                    ''' without reading CaseFile.
                    ''' </summary>
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    Public Const CASE_FILE_CATEGORY_CODE As String = "CaseFileCategoryCode"
                    Public Const CASE_FILE_CATEGORY_DESCRIPTION As String = "CaseFileCategoryDescription"
                    Public Const CASE_FILE_SUB_CATEGORY_CODE As String = "CaseFileSubCategoryCode"
                    Public Const CASE_FILE_SUB_CATEGORY_DESCRIPTION As String = "CaseFileSubCategoryDescription"
                    Public Const STATUS_CODE As String = "StatusCode"
                    ''' <summary>
                    ''' Read this column only through this constant; the spelling matches
                    ''' CaseFileAnalytic's status text column.
                    ''' </summary>
                    Public Const STATUS_DECRIPTION As String = "StatusDecription"
                    Public Const PRIORITY_CODE As String = "PriorityCode"
                    Public Const PRIORITY_DESCRIPTION As String = "PriorityDescription"
                    Public Const PRIORITY_SORT_ORDER As String = "PrioritySortOrder"
                    Public Const CUSTOMER_CODE As String = "CustomerCode"
                    Public Const CUSTOMER_NAME As String = "CustomerName"
                    Public Const SUPPLIER_CODE As String = "SupplierCode"
                    Public Const SUPPLIER_NAME As String = "SupplierName"
                    Public Const USER_NAME As String = "UserName"
                    ''' <summary>
                    ''' VisibilityRole is returned per case file, as in ActivityExpanded.
                    ''' </summary>
                    Public Const VISIBILITY_ROLE As String = "VisibilityRole"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_NAME As String = "ProjectName"
                    ''' <summary>
                    ''' HasDocument is returned per case file, as it is per activity and per sale.
                    ''' </summary>
                    Public Const HAS_DOCUMENT As String = "HasDocument"
                End Class
            End Class

            ''' <summary>
            ''' Takes a category id and four check flags, one for each activity kind: remark, email,
            ''' task and phone call. These match the active flags on ActivityCategory.
            ''' </summary>
            Public Class CATEGORY_REFERENCE
                Public Const ROUTINE_NAME As String = "[cm].[CategoryReference]"
                ''' <summary>
                ''' Takes a category id and four check flags. The flags follow the remark, email,
                ''' task, phone call order of MERGE_ACTIVITY_CATEGORY.
                ''' </summary>
                Public Class PARAMETERS
                    Public Const CATEGORY_ID As String = "@CategoryId"
                    Public Const CHECK_REMARK As String = "@CheckRemark"
                    Public Const CHECK_EMAIL As String = "@CheckEmail"
                    Public Const CHECK_TASK As String = "@CheckTask"
                    Public Const CHECK_PHONE_CALL As String = "@CheckPhoneCall"
                End Class
            End Class
        End Class

#End Region

    End Class

End Namespace
