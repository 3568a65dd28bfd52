' Decides whether a record may be deleted, made inactive or made active by running a SQL query
' that lists the places still referring to it. Each public check maps the record's System.Type to
' a query text held in nested constant classes, then passes that text, the id and a display label
' to a private overload. The overload runs a HasReferencesCommand through the CSLA data portal,
' which executes the query with @Id bound to the id and collects up to five ReferenceRecord rows
' of ObjectType and PropertyType. If no rows come back, the action is allowed. Otherwise the check
' returns False or, when asked, throws a HasReferencesException whose text FormatErrorMessage
' builds from those rows.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports System.Text

Namespace Validation
''' <summary>
''' Has only Shared members and a private constructor, so callers use it as
''' InactiveDeleteRule.CanDeleteRecord(...) and never create an instance. The nested CONSTANTS,
''' HasReferencesCommand and ReferenceRecord types are private or Friend helpers for those shared
''' checks.
''' </summary>
Public Class InactiveDeleteRule

    ''' <summary>
    ''' Private and empty so the class cannot be instantiated from outside; every entry point is
    ''' Shared.
    ''' </summary>
    Private Sub New()
    End Sub

#Region " SHARED METHODS "

    ''' <summary>
    ''' Returns True when the record of the given type and id may be deleted. It picks the DELETE
    ''' query for RecordType. For a type with no query, or an id of zero or less, it returns True
    ''' without touching the database. With ThrowError False a referenced record gives False. With
    ''' ThrowError True it raises HasReferencesException instead, so in that mode a normal return is
    ''' always True.
    ''' </summary>
    Public Shared Function CanDeleteRecord(ByVal RecordType As System.Type,
                                           ByVal Id As Integer,
                                           Optional ByVal ThrowError As Boolean = False) As Boolean

        ' Ids of zero or below are treated as having no references and pass straight away, so no
        ' query runs for them; for example Id 0 returns True even for a GL account.
        If Id <= 0 Then
            Return True
        End If

        Dim query As String
        ' Matching is done on the full type name string, so only the exact listed class matches; a
        ' subclass of a listed type has a different FullName and falls to Case Else. Select Case
        ' runs the first Case whose value equals the name and skips the rest.
        Select Case RecordType.FullName
            Case GetType(GeneralLedger.Account).FullName
                query = CONSTANTS.QUERY.DELETE.GL_ACCOUNT
            Case GetType(GeneralLedger.Segment).FullName
                query = CONSTANTS.QUERY.DELETE.SEGMENT
            Case GetType(Common.TaxCode).FullName
                query = CONSTANTS.QUERY.DELETE.TAX_CODE
            Case GetType(Admin.Role).FullName
                query = CONSTANTS.QUERY.DELETE.ROLE
            Case GetType(Common.SortCode).FullName
                query = CONSTANTS.QUERY.DELETE.SORT_CODE
            Case GetType(Common.TradingTerm).FullName
                query = CONSTANTS.QUERY.DELETE.TRADING_TERM
            Case GetType(Inventory.PriceScale).FullName
                query = CONSTANTS.QUERY.DELETE.PRICE_SCALE
            Case GetType(Common.Currency).FullName
                query = CONSTANTS.QUERY.DELETE.CURRENCY
            Case GetType(GeneralLedger.Project).FullName
                query = CONSTANTS.QUERY.DELETE.PROJECT
            Case GetType(Debtors.CustomerGroup).FullName
                query = CONSTANTS.QUERY.DELETE.CUSTOMER_GROUP
            Case GetType(Creditors.SupplierGroup).FullName
                query = CONSTANTS.QUERY.DELETE.SUPPLIER_GROUP
            Case GetType(Common.AnalysisCode).FullName
                query = CONSTANTS.QUERY.DELETE.ANALYSIS_CODE
            Case GetType(Common.DeliveryMethod).FullName
                query = CONSTANTS.QUERY.DELETE.DELIVERY_METHOD
            Case GetType(Common.Status).FullName
                query = CONSTANTS.QUERY.DELETE.STATUS
            Case GetType(Debtors.Territory).FullName
                query = CONSTANTS.QUERY.DELETE.TERRITORY
            Case GetType(Debtors.Industry).FullName
                query = CONSTANTS.QUERY.DELETE.INDUSTRY
            Case GetType(Common.Priority).FullName
                query = CONSTANTS.QUERY.DELETE.PRIORITY
            Case GetType(Inventory.ProductGroup).FullName
                query = CONSTANTS.QUERY.DELETE.PRODUCT_GROUP
            Case GetType(Inventory.Location).FullName
                query = CONSTANTS.QUERY.DELETE.PRODUCT_LOCATION
            Case GetType(JobCosting.JobGroup).FullName
                query = CONSTANTS.QUERY.DELETE.JOB_GROUP
            Case GetType(JobCosting.Stage).FullName
                query = CONSTANTS.QUERY.DELETE.STAGE
            Case GetType(JobCosting.CostCentre).FullName
                query = CONSTANTS.QUERY.DELETE.COST_CENTRE
            Case GetType(Debtors.SalesRepresentative).FullName
                query = CONSTANTS.QUERY.DELETE.SALES_REPRESENTATIVE
            Case GetType(Inventory.UnitOfMeasure).FullName
                query = CONSTANTS.QUERY.DELETE.PRODUCT_UNIT_OF_MEASURE
            Case GetType(Common.Schedule).FullName
                query = CONSTANTS.QUERY.DELETE.SCHEDULE
            Case GetType(Inventory.Product).FullName
                query = CONSTANTS.QUERY.DELETE.PRODUCT
            Case GetType(Inventory.Assembly).FullName
                query = CONSTANTS.QUERY.DELETE.ASSEMBLY
            Case GetType(Common.Currency).FullName
                query = CONSTANTS.QUERY.DELETE.CURRENCY
            Case GetType(JobCosting.Staff).FullName
                query = CONSTANTS.QUERY.DELETE.STAFF
            Case GetType(JobCosting.StaffType).FullName
                query = CONSTANTS.QUERY.DELETE.STAFF_TYPE
            Case GetType(JobCosting.LabourRate).FullName
                query = CONSTANTS.QUERY.DELETE.LABOUR_RATE
            Case GetType(Inventory.StructureType).FullName
                query = CONSTANTS.QUERY.DELETE.STRUCTURE_TYPE
            Case GetType(Inventory.[Structure]).FullName
                query = CONSTANTS.QUERY.DELETE.[STRUCTURE]
            Case GetType(Inventory.ProductStructure).FullName
                query = CONSTANTS.QUERY.DELETE.PRODUCT_STRUCTURE
            Case GetType(Inventory.StructuredProduct).FullName
                query = CONSTANTS.QUERY.DELETE.STRUCTURED_PRODUCT
            Case GetType(JobCosting.RetentionPolicy).FullName
                query = CONSTANTS.QUERY.DELETE.RETENTION_POLICY
            Case GetType(Debtors.Transaction.SalesQuote).FullName
                query = CONSTANTS.QUERY.DELETE.SALES_QUOTE
            Case GetType(Debtors.Transaction.SalesOrder).FullName
                query = CONSTANTS.QUERY.DELETE.SALES_ORDER
            Case GetType(Creditors.Transaction.PurchaseOrder).FullName
                query = CONSTANTS.QUERY.DELETE.PURCHASE_ORDER
            Case GetType(Inventory.Transaction.ManufactureOrder).FullName
                query = CONSTANTS.QUERY.DELETE.MANUFACTURE_ORDER
            Case GetType(Debtors.Customer).FullName
                query = CONSTANTS.QUERY.DELETE.CUSTOMER
            Case GetType(Admin.Customisation.CustomSearch).FullName
                query = CONSTANTS.QUERY.DELETE.QUICK_SEARCH
            Case GetType(Creditors.Supplier).FullName
                query = CONSTANTS.QUERY.DELETE.SUPPLIER
            Case GetType(FixedAssets.FixedAssetGroup).FullName
                query = CONSTANTS.QUERY.DELETE.FIXED_ASSET_GROUP
            Case GetType(FixedAssets.AssetCondition).FullName
                query = CONSTANTS.QUERY.DELETE.ASSET_CONDITION
            Case GetType(FixedAssets.AssetType).FullName
                query = CONSTANTS.QUERY.DELETE.ASSET_TYPE
            Case GetType(FixedAssets.Custodian).FullName
                query = CONSTANTS.QUERY.DELETE.CUSTODIAN
            Case GetType(FixedAssets.DepreciationBook).FullName
                query = CONSTANTS.QUERY.DELETE.DEPRECIATION_BOOK
            Case GetType(FixedAssets.DepreciationMethod).FullName
                query = CONSTANTS.QUERY.DELETE.DEPRECIATION_METHOD
            Case GetType(FixedAssets.Location).FullName
                query = CONSTANTS.QUERY.DELETE.FIXED_ASSET_LOCATION
            Case GetType(FixedAssets.InsuranceType).FullName
                query = CONSTANTS.QUERY.DELETE.INSURANCE_TYPE
            Case GetType(FixedAssets.PropertyType).FullName
                query = CONSTANTS.QUERY.DELETE.PROPERTY_TYPE
            Case GetType(Creditors.ApprovalGroup).FullName
                query = CONSTANTS.QUERY.DELETE.APPROVAL_GROUP
            Case GetType(Admin.User).FullName
                query = CONSTANTS.QUERY.DELETE.USER
            Case GetType(Common.DocumentCategory).FullName
                query = CONSTANTS.QUERY.DELETE.DOCUMENT_CATEGORY
            Case GetType(FixedAssets.FixedAsset).FullName
                query = CONSTANTS.QUERY.DELETE.FIXED_ASSET
            Case GetType(Service.ServiceGroup).FullName
                query = CONSTANTS.QUERY.DELETE.SERVICE_GROUP
            Case GetType(Service.Department).FullName
                query = CONSTANTS.QUERY.DELETE.DEPARTMENT
            Case GetType(Service.RequestType).FullName
                query = CONSTANTS.QUERY.DELETE.REQUEST_TYPE
            Case GetType(Service.ServiceItem).FullName
                query = CONSTANTS.QUERY.DELETE.SERVICE_ITEM
            Case GetType(Service.ServiceRequest).FullName
                query = CONSTANTS.QUERY.DELETE.SERVICE_REQUEST
            Case GetType(Service.ServiceModel).FullName
                query = CONSTANTS.QUERY.DELETE.SERVICE_MODEL
            Case GetType(ContactManagement.CaseFileCategory).FullName
                query = CONSTANTS.QUERY.DELETE.CASE_FILE_CATEGORY
            Case GetType(ContactManagement.CaseFileSubCategory).FullName
                query = CONSTANTS.QUERY.DELETE.CASE_FILE_SUB_CATEGORY
            Case GetType(ContactManagement.ActivityCategory).FullName
                query = CONSTANTS.QUERY.DELETE.ACTIVITY_CATEGORY
            Case GetType(ContactManagement.Campaign).FullName
                query = CONSTANTS.QUERY.DELETE.CAMPAIGN
            Case GetType(ContactManagement.SalesCategory).FullName
                query = CONSTANTS.QUERY.DELETE.SALES_CATEGORY
            Case GetType(ContactManagement.SalesProcess).FullName
                query = CONSTANTS.QUERY.DELETE.SALES_PROCESS
            Case GetType(ContactManagement.SalesSource).FullName
                query = CONSTANTS.QUERY.DELETE.SALES_SOURCE
            Case GetType(ContactManagement.SalesStage).FullName
                query = CONSTANTS.QUERY.DELETE.SALES_STAGE
            Case GetType(Common.ContractType).FullName
                query = CONSTANTS.QUERY.DELETE.CONTRACT_TYPE
            Case GetType(Common.Contract).FullName
                query = CONSTANTS.QUERY.DELETE.CONTRACT
            Case GetType(Service.Meter).FullName
                query = CONSTANTS.QUERY.DELETE.METER
            Case GetType(Service.Area).FullName
                query = CONSTANTS.QUERY.DELETE.AREA
            Case GetType(Service.RequestTemplate).FullName
                query = CONSTANTS.QUERY.DELETE.SERVICE_REQUEST_TEMPATE
            Case GetType(Service.ServiceActionTemplate).FullName
                query = CONSTANTS.QUERY.DELETE.SERVICE_ACTION_TEMPATE
            Case GetType(Debtors.Transaction.SalesPick).FullName
                query = CONSTANTS.QUERY.DELETE.SALES_PICK
            ' Any type without a DELETE query may be deleted unchecked. Adding a new referenced
            ' type therefore needs both a Case here and a constant in CONSTANTS.QUERY.DELETE, or
            ' deletes of it are never blocked.
            Case Else
                Return True
        End Select

        ' Hands off to the private String overload. It passes the friendly form of the type's
        ' short Name as the label for any error message, along with the chosen query, the id and
        ' the ThrowError flag unchanged.
        Return CanDeleteRecord(RecordType.Name.ToFriendlyName(), Id, query, ThrowError)

    End Function

    ''' <summary>
    ''' Same contract as CanDeleteRecord, but for switching a record to inactive. Most INACTIVE
    ''' queries count only referencing rows that are themselves active or open, so fewer things
    ''' block deactivation than block deletion. Returns True for ids of zero or less and for types
    ''' not listed.
    ''' </summary>
    Public Shared Function CanMakeRecordInactive(ByVal RecordType As System.Type,
                                                 ByVal Id As Integer,
                                                 Optional ByVal ThrowError As Boolean = False) As Boolean

        If Id <= 0 Then
            Return True
        End If

        Dim query As String
        ' The INACTIVE mapping covers a smaller set of types than DELETE; types such as
        ' TradingTerm, SortCode or Role are absent here, so making them inactive is never blocked
        ' by this method.
        Select Case RecordType.FullName
            Case GetType(GeneralLedger.Account).FullName
                query = CONSTANTS.QUERY.INACTIVE.GL_ACCOUNT
            Case GetType(GeneralLedger.Segment).FullName
                query = CONSTANTS.QUERY.INACTIVE.SEGMENT
            Case GetType(Common.TaxCode).FullName
                query = CONSTANTS.QUERY.INACTIVE.TAX_CODE
            Case GetType(GeneralLedger.Segment).FullName
                query = CONSTANTS.QUERY.INACTIVE.SEGMENT
            Case GetType(Common.Currency).FullName
                query = CONSTANTS.QUERY.INACTIVE.CURRENCY
            Case GetType(GeneralLedger.Project).FullName
                query = CONSTANTS.QUERY.INACTIVE.PROJECT
            Case GetType(Debtors.Customer).FullName
                query = CONSTANTS.QUERY.INACTIVE.CUSTOMER
            Case GetType(Debtors.CustomerGroup).FullName
                query = CONSTANTS.QUERY.INACTIVE.CUSTOMER_GROUP
            Case GetType(Creditors.SupplierGroup).FullName
                query = CONSTANTS.QUERY.INACTIVE.SUPPLIER_GROUP
            Case GetType(Common.Status).FullName
                query = CONSTANTS.QUERY.INACTIVE.STATUS
            Case GetType(Common.Priority).FullName
                query = CONSTANTS.QUERY.INACTIVE.PRIORITY
            Case GetType(Inventory.ProductGroup).FullName
                query = CONSTANTS.QUERY.INACTIVE.PRODUCT_GROUP
            Case GetType(Inventory.Location).FullName
                query = CONSTANTS.QUERY.INACTIVE.PRODUCT_LOCATION
            Case GetType(JobCosting.JobGroup).FullName
                query = CONSTANTS.QUERY.INACTIVE.JOB_GROUP
            Case GetType(JobCosting.Stage).FullName
                query = CONSTANTS.QUERY.INACTIVE.STAGE
            Case GetType(JobCosting.CostCentre).FullName
                query = CONSTANTS.QUERY.INACTIVE.COST_CENTRE
            Case GetType(Debtors.SalesRepresentative).FullName
                query = CONSTANTS.QUERY.INACTIVE.SALES_REPRESENTATIVE
            Case GetType(Inventory.UnitOfMeasure).FullName
                query = CONSTANTS.QUERY.INACTIVE.PRODUCT_UNIT_OF_MEASURE
            Case GetType(Inventory.Product).FullName
                query = CONSTANTS.QUERY.INACTIVE.PRODUCT
            Case GetType(JobCosting.StaffType).FullName
                query = CONSTANTS.QUERY.INACTIVE.STAFF_TYPE
            Case GetType(JobCosting.LabourRate).FullName
                query = CONSTANTS.QUERY.INACTIVE.LABOUR_RATE
            Case GetType(JobCosting.RetentionPolicy).FullName
                query = CONSTANTS.QUERY.INACTIVE.RETENTION_POLICY
            Case GetType(Creditors.Supplier).FullName
                query = CONSTANTS.QUERY.INACTIVE.SUPPLIER
            Case GetType(FixedAssets.FixedAsset).FullName
                query = CONSTANTS.QUERY.INACTIVE.FIXED_ASSET
            Case GetType(FixedAssets.FixedAssetGroup).FullName
                query = CONSTANTS.QUERY.INACTIVE.FIXED_ASSET_GROUP
            Case GetType(FixedAssets.Location).FullName
                query = CONSTANTS.QUERY.INACTIVE.FIXED_ASSET_LOCATION
            Case GetType(FixedAssets.Custodian).FullName
                query = CONSTANTS.QUERY.INACTIVE.CUSTODIAN
            Case GetType(FixedAssets.AssetType).FullName
                query = CONSTANTS.QUERY.INACTIVE.ASSET_TYPE
            Case GetType(FixedAssets.AssetCondition).FullName
                query = CONSTANTS.QUERY.INACTIVE.ASSET_CONDITION
            Case GetType(FixedAssets.PropertyType).FullName
                query = CONSTANTS.QUERY.INACTIVE.PROPERTY_TYPE
            Case GetType(FixedAssets.DepreciationBook).FullName
                query = CONSTANTS.QUERY.INACTIVE.DEPRECIATION_BOOK
            Case GetType(FixedAssets.DepreciationMethod).FullName
                query = CONSTANTS.QUERY.INACTIVE.DEPRECIATION_METHOD
            Case GetType(FixedAssets.InsuranceType).FullName
                query = CONSTANTS.QUERY.INACTIVE.INSURANCE_TYPE
            Case GetType(Creditors.ApprovalGroup).FullName
                query = CONSTANTS.QUERY.INACTIVE.APPROVAL_GROUP
            Case GetType(Admin.User).FullName
                query = CONSTANTS.QUERY.INACTIVE.USER
            Case GetType(Service.ServiceGroup).FullName
                query = CONSTANTS.QUERY.INACTIVE.SERVICE_GROUP
            Case GetType(Service.Department).FullName
                query = CONSTANTS.QUERY.INACTIVE.DEPARTMENT
            Case GetType(Service.RequestType).FullName
                query = CONSTANTS.QUERY.INACTIVE.REQUEST_TYPE
            Case GetType(Service.ServiceItem).FullName
                query = CONSTANTS.QUERY.INACTIVE.SERVICE_ITEM
            Case GetType(Service.ServiceRequest).FullName
                query = CONSTANTS.QUERY.INACTIVE.SERVICE_REQUEST
            Case GetType(ContactManagement.CaseFileCategory).FullName
                query = CONSTANTS.QUERY.INACTIVE.CASE_FILE_CATEGORY
            Case GetType(ContactManagement.CaseFileSubCategory).FullName
                query = CONSTANTS.QUERY.INACTIVE.CASE_FILE_SUB_CATEGORY
            Case GetType(ContactManagement.Campaign).FullName
                query = CONSTANTS.QUERY.INACTIVE.CAMPAIGN
            Case GetType(ContactManagement.SalesCategory).FullName
                query = CONSTANTS.QUERY.INACTIVE.SALES_CATEGORY
            Case GetType(ContactManagement.SalesProcess).FullName
                query = CONSTANTS.QUERY.INACTIVE.SALES_PROCESS
            Case GetType(ContactManagement.SalesSource).FullName
                query = CONSTANTS.QUERY.INACTIVE.SALES_SOURCE
            Case GetType(ContactManagement.SalesStage).FullName
                query = CONSTANTS.QUERY.INACTIVE.SALES_STAGE
            Case GetType(Common.ContractType).FullName
                query = CONSTANTS.QUERY.INACTIVE.CONTRACT_TYPE
            Case GetType(Service.ServiceActionTemplate).FullName
                query = CONSTANTS.QUERY.INACTIVE.SERVICE_ACTION_TEMPLATE
            Case GetType(Service.RequestTemplate).FullName
                query = CONSTANTS.QUERY.INACTIVE.SERVICE_REQUEST_TEMPLATE
            Case GetType(Debtors.Industry).FullName
                query = CONSTANTS.QUERY.INACTIVE.INDUSTRY
            Case GetType(Debtors.Territory).FullName
                query = CONSTANTS.QUERY.INACTIVE.TERRITORY
            Case GetType(Inventory.PriceScale).FullName
                query = CONSTANTS.QUERY.INACTIVE.PRICE_SCALE
            ' Types with no inactive rule fall through to True, the same as an unknown type.
            Case Else
                Return True
        End Select

        ' Delegates with the friendly type name, so a failure message says the record cannot be
        ' marked as inactive.
        Return CanMakeRecordInactive(RecordType.Name.ToFriendlyName(), Id, query, ThrowError)

    End Function

    ''' <summary>
    ''' Checks whether a record may be switched back to active. Only GeneralLedger.Account has a
    ''' rule; every other type, and any id of zero or less, returns True without a query.
    ''' </summary>
    Public Shared Function CanMakeRecordActive(ByVal RecordType As System.Type,
                                               ByVal Id As Integer,
                                               Optional ByVal ThrowError As Boolean = False) As Boolean

        If Id <= 0 Then
            Return True
        End If

        Dim query As String
        Select Case RecordType.FullName
            ' An account is blocked from reactivation when any of its five segment columns points
            ' at a segment that is currently inactive, as tested by ACTIVE.GL_ACCOUNT.
            Case GetType(GeneralLedger.Account).FullName
                query = CONSTANTS.QUERY.ACTIVE.GL_ACCOUNT
            Case Else
                Return True
        End Select

        ' Delegates with the activity word 'active', so a thrown message reads that the record
        ' cannot be marked as active.
        Return CanMakeRecordActive(RecordType.Name.ToFriendlyName(), Id, query, ThrowError)

    End Function

    ''' <summary>
    ''' Runs TestQuery for Id and reports whether nothing refers to the record. RecordType here is
    ''' already a display string, not a type, which is what separates this overload from the public
    ''' one. A query that returns at least one row makes the record undeletable.
    ''' </summary>
    Private Shared Function CanDeleteRecord(ByVal RecordType As String,
                                            ByVal Id As Integer,
                                            ByVal TestQuery As String,
                                            Optional ByVal ThrowError As Boolean = False) As Boolean

        Dim command As New HasReferencesCommand(TestQuery, Id)
        ' Execute runs the command's DataPortal_Execute. The returned object is used because the
        ' data portal may hand back a different instance from the one passed in, and only that
        ' instance holds the filled Results.
        command = Csla.DataPortal.Execute(command)

        ' Throwing happens only when the caller asked for it and references were found; with
        ' ThrowError False a referenced record just yields False.
        If ThrowError AndAlso command.HasReferences Then
            Throw New Core.Exception.HasReferencesException(FormatErrorMessage(RecordType, "deleted", command.Results))
        Else
            ' No rows gives True; one to five collected rows give False.
            Return Not command.HasReferences
        End If

    End Function

    ''' <summary>
    ''' Same flow as the delete overload; only the activity word 'inactive' in the error text
    ''' differs, so a change to one of these three private methods usually belongs in all three.
    ''' </summary>
    Private Shared Function CanMakeRecordInactive(ByVal RecordType As String,
                                                  ByVal Id As Integer,
                                                  ByVal TestQuery As String,
                                                  Optional ByVal ThrowError As Boolean = False) As Boolean

        Dim command As New HasReferencesCommand(TestQuery, Id)
        command = Csla.DataPortal.Execute(command)

        If ThrowError AndAlso command.HasReferences Then
            ' The Results list passed here is the one filled by the executed command, so the
            ' message names the same places that made HasReferences True.
            Throw New Core.Exception.HasReferencesException(FormatErrorMessage(RecordType, "inactive", command.Results))
        Else
            Return Not command.HasReferences
        End If

    End Function

    ''' <summary>
    ''' Third copy of the same pattern, used by CanMakeRecordActive with the word 'active'.
    ''' </summary>
    Private Shared Function CanMakeRecordActive(ByVal RecordType As String,
                                                ByVal Id As Integer,
                                                ByVal TestQuery As String,
                                                Optional ByVal ThrowError As Boolean = False) As Boolean

        Dim command As New HasReferencesCommand(TestQuery, Id)
        command = Csla.DataPortal.Execute(command)

        If ThrowError AndAlso command.HasReferences Then
            ' Reached only from the GL account rule, so the listed places are inactive segments of
            ' that account.
            Throw New Core.Exception.HasReferencesException(FormatErrorMessage(RecordType, "active", command.Results))
        Else
            Return Not command.HasReferences
        End If

    End Function

    ''' <summary>
    ''' Builds the multi-line text for HasReferencesException: a header naming the record label and
    ''' activity, then one indented line per reference. For example, RecordType 'Supplier Group',
    ''' Activity 'deleted' and one result with ObjectType 'Supplier' and PropertyType 'Supplier
    ''' Group' yield the header, then '     Supplier Group in Supplier'. An empty Results list
    ''' yields just the header line.
    ''' </summary>
    Friend Shared Function FormatErrorMessage(ByVal RecordType As String,
                                              ByVal Activity As String,
                                              ByVal Results As List(Of ReferenceRecord)) As String

        Dim builder As New StringBuilder()
        ' The words 'at least' fit the command keeping no more than five rows, so the list may be
        ' partial. AppendLine ends every line with a newline, including the last one.
        builder.AppendLine(String.Format("Cannot mark this '{0}' record as {1} as it is referenced in, at least, the following places", RecordType, Activity))

        For Each record In Results
            ' Each line prints the referencing property first and the referencing object second,
            ' indented by five spaces.
            builder.AppendLine(String.Format("     {0} in {1}", record.PropertyType, record.ObjectType))
        Next

        Return builder.ToString()

    End Function

#End Region

#Region " INACTIVE "

    Private Class CONSTANTS
        ''' <summary>
        ''' Wrapper so the constants are written CONSTANTS.QUERY.&lt;action&gt;.&lt;name&gt;; the
        ''' same constant name in two action classes holds different SQL.
        ''' </summary>
        Friend Class QUERY
            ''' <summary>
            ''' Set of queries that determine if a record can be marked as inactive
            ''' </summary>
            ''' <remarks>This class is formatted like this so the 'Show All Members' setting 
            ''' in Visual Studio will fold the query strings down and the queries can be found easily </remarks>
            Friend Class INACTIVE
#Region " GENERAL LEDGER "
                ''' <summary>
                ''' This query determines if a place where an GL Account has been used or not
                ''' </summary>
                ''' <remarks>There are multiple references on these functions</remarks>
                Friend Const GL_ACCOUNT As String = "EXEC [gl].[AccountInactiveCheck] @ID=@Id"
                Friend Const SEGMENT As String = "EXEC [gl].[SegmentInactiveCheck] @ID=@Id"

                ''' <summary>
                ''' Tax code deactivation is decided entirely inside the [cm] stored procedure named
                ''' here.
                ''' </summary>
                Friend Const TAX_CODE As String = "EXEC [cm].[TaxCodeInactiveCheck] @ID=@Id"

                Friend Const ROLE As String = ""

                ''' <summary>
                ''' This query determines if a place where an currency has been used or not
                ''' </summary>
                ''' <remarks>There are multiple references on these functions</remarks>
                Friend Const CURRENCY As String = "EXEC [gl].[CurrencyInactiveCheck] @ID=@Id"

                ''' <summary>
                ''' This query determines if a place where a project has been used or not
                ''' </summary>
                ''' <remarks>There are multiple references on these functions</remarks>
                Friend Const PROJECT As String = "EXEC [gl].[ProjectInactiveCheck] @ID=@Id"
#End Region

#Region " DEBTORS "

                ''' <summary>
                ''' Only active customers in the group block deactivation. DISTINCT collapses any
                ''' number of such customers into one row, so the message lists Customer Group once
                ''' rather than once per customer.
                ''' </summary>
                Friend Const CUSTOMER_GROUP As String = "SELECT DISTINCT 'Customer' AS ObjectType, 'Customer Group' AS PropertyType FROM dr.Customer WHERE GroupId = @Id AND IsActive = 1"

#End Region

#Region " CREDITORS "

                ''' <summary>
                ''' Mirrors the customer group check for suppliers, counting only active suppliers
                ''' in the group.
                ''' </summary>
                Friend Const SUPPLIER_GROUP As String = "SELECT DISTINCT 'Supplier' AS ObjectType, 'Supplier Group' AS PropertyType FROM cr.Supplier WHERE GroupId = @ID AND IsActive = 1"

#End Region

#Region " COMMON "

                ''' <summary>
                ''' Only active jobs are checked here; the DELETE version of STATUS also looks at
                ''' service requests, CRM and service defaults, meters and templates.
                ''' </summary>
                Friend Const STATUS As String = "SELECT DISTINCT 'Job' AS ObjectType, 'Status' AS PropertyType FROM jc.Job WHERE StatusId = @Id AND IsActive = 1"

                ''' <summary>
                ''' Like STATUS, this looks only at active jobs, while deleting a priority is
                ''' checked against many more tables.
                ''' </summary>
                Friend Const PRIORITY As String = "SELECT DISTINCT 'Job' AS ObjectType, 'Priority' AS PropertyType FROM jc.Job WHERE PriorityId = @Id AND IsActive = 1"

#End Region

#Region " JOB COSTING "

                ''' <summary>
                ''' An active job in the group blocks deactivation; inactive jobs are ignored.
                ''' </summary>
                Friend Const JOB_GROUP As String = "SELECT DISTINCT 'Job' AS ObjectType, 'Job Group' AS PropertyType FROM jc.Job WHERE JobGroupId = @Id AND IsActive = 1"

                ''' <summary>
                ''' Two sources are merged with UNION: cost centre links on active jobs and on
                ''' active job templates. Each half is DISTINCT, so the result has at most two rows,
                ''' one per kind of owner.
                ''' </summary>
                Friend Const COST_CENTRE As String = "SELECT DISTINCT 'Job' AS ObjectType, 'Cost Centre' AS PropertyType FROM jc.Job J INNER JOIN jc.JobCostCentre JC ON J.JobId = Jc.JobId WHERE CostCentreId = @Id AND IsActive = 1 UNION SELECT DISTINCT 'Job Template' AS ObjectType, 'Cost Centre' AS PropertyType FROM jc.JobTemplate JT INNER JOIN jc.JobTemplateCostCentre JC ON JT.JobTemplateId = Jc.JobTemplateId WHERE CostCentreId = @Id AND IsActive = 1"

                ''' <summary>
                ''' Same two-part shape as COST_CENTRE, using the JobStage and JobTemplateStage link
                ''' tables.
                ''' </summary>
                Friend Const STAGE As String = "SELECT DISTINCT 'Job' AS ObjectType, 'Stage' AS PropertyType FROM jc.Job J INNER JOIN jc.JobStage JC ON J.JobId = Jc.JobId WHERE StageId = @Id AND IsActive = 1 UNION SELECT DISTINCT 'Job Template' AS ObjectType, 'Stage' AS PropertyType FROM jc.JobTemplate JT INNER JOIN jc.JobTemplateStage JC ON JT.JobTemplateId = JC.JobTemplateId WHERE StageId = @Id AND IsActive = 1"
#End Region

#Region " INVENTORY "

                ''' <summary>
                ''' Blocks deactivation while any active product is in the group.
                ''' </summary>
                Friend Const PRODUCT_GROUP As String = "SELECT DISTINCT 'Product' AS ObjectType, 'Product Group' AS PropertyType FROM ic.Product WHERE ProductGroupId = @Id AND IsActive = 1"

#End Region

#Region " CONTACT MANAGER "

                ''' <summary>
                ''' Three branches: active customers using the representative, then periodic bills,
                ''' then periodic bill lines. The periodic branches have no IsActive filter and
                ''' instead compare the single ProjectLevel value from [dr].[DefaultsExpanded]. When
                ''' it is 1 only the bill header branch can match, when it is 2 only the bill line
                ''' branch can, and any other value disables both.
                ''' </summary>
                Friend Const SALES_REPRESENTATIVE As String = "SELECT DISTINCT 'Customer' AS ObjectType, 'Sales Representative' AS PropertyType FROM dr.Customer WHERE SalesRepresentativeId = @Id AND IsActive = 1 UNION SELECT DISTINCT 'Periodic Bill' AS ObjectType, 'Sales Representative' AS PropertyType FROM dr.PeriodicBill WHERE SalesRepresentativeId = @Id AND (SELECT ProjectLevel FROM [dr].[DefaultsExpanded]) = 1 UNION SELECT DISTINCT 'Periodic Bill Line' AS ObjectType, 'Sales Representative' AS PropertyType FROM dr.PeriodicBillLine WHERE SalesRepresentativeId = @Id AND (SELECT ProjectLevel FROM [dr].[DefaultsExpanded]) = 2"

                ''' <summary>
                ''' Customers count only when active, and leads or opportunities only when IsOpen is
                ''' 1 in the sale view, so closed sales never block deactivating an industry.
                ''' </summary>
                Friend Const INDUSTRY As String = "SELECT DISTINCT 'Customer' AS ObjectType, 'Industry' AS PropertyType FROM dr.Customer WHERE IndustryId = @Id AND IsActive = 1 UNION SELECT DISTINCT 'Lead/Oppertunity' AS ObjectType, 'Industry' AS PropertyType FROM crm.SaleExpanded WHERE IndustryId = @Id AND IsOpen = 1"

                ''' <summary>
                ''' Same rule as INDUSTRY, applied to the territory column.
                ''' </summary>
                Friend Const TERRITORY As String = "SELECT DISTINCT 'Customer' AS ObjectType, 'Territory' AS PropertyType FROM dr.Customer WHERE TerritoryId = @Id AND IsActive = 1 UNION SELECT DISTINCT 'Lead/Oppertunity' AS ObjectType, 'Territory' AS PropertyType FROM crm.SaleExpanded WHERE TerritoryId = @Id AND IsOpen = 1"

                ''' <summary>
                ''' Four places are searched, each filtered by the owning record's active flag:
                ''' customers, charge rates on active contracts, prices of active products and
                ''' prices of active structured products. For example, a price scale used only by
                ''' prices on an inactive product returns no rows and may be deactivated.
                ''' </summary>
                Friend Const PRICE_SCALE As String = "SELECT DISTINCT 'Customer' AS ObjectType, 'Price Scale' AS PropertyType FROM dr.Customer WHERE PriceScaleId = @Id AND IsActive = 1 UNION SELECT DISTINCT 'Contract Product Charge Rate' AS ObjectType, 'Price Scale' AS PropertyType FROM cm.ContractProductChargeRate CPCR INNER JOIN cm.[Contract] C ON CPCR.ContractId = C.ContractId WHERE CPCR.PriceScaleId = @Id AND C.IsActive = 1 UNION SELECT DISTINCT 'Product' AS ObjectType, 'Price Scale' AS PropertyType FROM ic.ProductPrice  PP INNER JOIN ic.Product P ON PP.ProductId = P.ProductId WHERE PP.PriceScaleId = @Id AND P.IsActive = 1 UNION SELECT DISTINCT 'Structured Product' AS ObjectType, 'Price Scale' AS PropertyType FROM ic.StructuredProductPrice PP INNER JOIN ic.StructuredProduct P ON PP.StructuredProductId = P.StructuredProductId WHERE PriceScaleId = @Id AND P.IsActive = 1"

#End Region

                ''' <summary>
                ''' The join ties each unit-of-measure link to its product, so only links on active
                ''' products count.
                ''' </summary>
                Friend Const PRODUCT_UNIT_OF_MEASURE As String = "SELECT DISTINCT 'Product' AS ObjectType, 'Product Unit of Measure' AS PropertyType FROM ic.Product INNER JOIN ic.ProductUnitOfMeasure ON ic.Product.ProductId = ic.ProductUnitOfMeasure.ProductId WHERE ic.ProductUnitOfMeasure.UnitOfMeasureId = @Id and ic.Product.IsActive = 1 "
                ''' <summary>
                ''' Three checks: the product as a component of an assembly that is the current
                ''' version and can be manufactured, the product on an active service item, and
                ''' other products naming it as SourceFromProductId. The last branch has no active
                ''' filter, so any such product blocks deactivation.
                ''' </summary>
                Friend Const PRODUCT As String = "SELECT DISTINCT 'Assembly' AS ObjectType, 'Product' AS PropertyType FROM ic.Product INNER JOIN ic.AssemblyComponent ON ic.Product.ProductId = ic.AssemblyComponent.ProductId INNER JOIN ic.Assembly ON ic.AssemblyComponent.AssemblyId = ic.Assembly.AssemblyId  WHERE ic.AssemblyComponent.ProductId = @Id AND ic.Product.IsActive = 1 AND ic.Assembly.CurrentVersion = 1 AND ic.Assembly.CanManufacture = 1 UNION SELECT DISTINCT 'Service Item' AS ObjectType, 'Product' AS PropertyType FROM [sv].[ServiceItem] WHERE ProductId = @Id AND IsActive = 1 UNION SELECT DISTINCT 'Product' AS ObjectType, 'Source From Product' AS PropertyType FROM ic.Product WHERE SourceFromProductId = @Id"

                ''' <summary>
                ''' Retention policy use is checked on active jobs and active job templates, merged
                ''' into at most two rows.
                ''' </summary>
                Friend Const RETENTION_POLICY As String = "SELECT DISTINCT 'Job' AS ObjectType, 'Retention Policy' AS PropertyType FROM [jc].[Job] WHERE RetentionPolicyId = @Id AND IsActive = 1 UNION SELECT DISTINCT 'Job Template' AS ObjectType, 'Retention Policy' AS PropertyType FROM [jc].[JobTemplate] WHERE RetentionPolicyId = @Id AND IsActive = 1"
                ''' <summary>
                ''' Staff rows count when either their job or service flag is set. The parentheses
                ''' keep the OR inside the StaffTypeId filter, since AND binds tighter than OR and
                ''' the OR would otherwise match any such staff row.
                ''' </summary>
                Friend Const STAFF_TYPE As String = "SELECT DISTINCT 'Staff' AS ObjectType, 'Staff Type' AS PropertyType FROM [cm].[Staff] WHERE StaffTypeId = @Id AND (JobActive = 1 OR ServiceActive = 1)"
                ''' <summary>
                ''' Same parenthesised OR as STAFF_TYPE, keyed on LabourRateId.
                ''' </summary>
                Friend Const LABOUR_RATE As String = "SELECT DISTINCT 'Staff' AS ObjectType, 'Labour Rate' AS PropertyType FROM [cm].[Staff] WHERE LabourRateId = @Id AND (JobActive = 1 OR ServiceActive = 1)"

                ''' <summary>
                ''' Blocks while an active fixed asset sits in the group.
                ''' </summary>
                Friend Const FIXED_ASSET_GROUP As String = "SELECT DISTINCT 'Fixed Asset' AS ObjectType, 'Fixed Asset Group' AS PropertyType FROM fa.FixedAsset WHERE GroupId = @Id AND IsActive = 1"

                ''' <summary>
                ''' Checks whether the supplier is the back-to-back supplier of an active product or
                ''' active structured product whose BackToBackOrderingMethodId is not 0. The joins
                ''' are outer joins, but the WHERE conditions on PS and P discard rows where no
                ''' match was found, so only real supplier links produce a row. UNION merges the two
                ''' DISTINCT halves into at most two rows.
                ''' </summary>
                Friend Const SUPPLIER As String = "SELECT  DISTINCT 'Product' AS ObjectType, 'Supplier' AS PropertyType 
                                               FROM [cr].[Supplier] S
                                               LEFT OUTER JOIN [ic].[ProductSupplier] PS 
                                                 ON PS.SupplierId = S.SupplierId
                                               LEFT OUTER JOIN [ic].[Product] P 
                                                 ON P.ProductId = PS.ProductId
                                              WHERE S.SupplierId = @Id 
                                                AND PS.IsBackToBackSupplier = 1 
                                                AND P.BackToBackOrderingMethodId <> 0 
                                                AND P.IsActive = 1
                                              UNION
                                             SELECT DISTINCT 'Structured Product' AS ObjectType, 'Supplier' AS PropertyType 
                                               FROM [cr].[Supplier] S
                                                LEFT OUTER JOIN [ic].[StructuredProductSupplier] PS 
                                                 ON PS.SupplierId = S.SupplierId
                                                LEFT OUTER JOIN [ic].[StructuredProduct] P 
                                                 ON P.StructuredProductId = PS.StructuredProductId
                                              WHERE S.SupplierId = @Id 
                                                AND PS.IsBackToBackSupplier = 1 
                                                AND P.BackToBackOrderingMethodId <> 0 
                                                AND P.IsActive = 1"

                ''' <summary>
                ''' Purchase requisitions count only while their StatusId is 3 or below;
                ''' requisitions with higher status values do not block deactivation.
                ''' </summary>
                Friend Const APPROVAL_GROUP As String = "SELECT DISTINCT 'Purchase Requisition' AS ObjectType, 'Approval Group' AS PropertyType FROM [cr].[PurchaseRequisition] WHERE ApprovalGroupId = @Id AND StatusId <= 3"
                ''' <summary>
                ''' A user blocks deactivation while listed on an active approval group, either as a
                ''' member or in its limits. Both halves select the same constant values, so when
                ''' both match, UNION merges the two rows into one and the message shows a single
                ''' Approval Group line.
                ''' </summary>
                Friend Const USER As String = " SELECT TOP 1 'Approval Group' AS ObjectType, 'User' AS PropertyType 
                                            FROM cr.ApprovalGroup G 
                                           INNER JOIN cr.ApprovalGroupUser U 
                                              ON U.ApprovalGroupId = G.ApprovalGroupId 
                                           WHERE U.UserId = @Id AND G.IsActive = 1
                                           UNION
                                         SELECT TOP 1 'Approval Group' AS ObjectType, 'User' AS PropertyType 
                                           FROM cr.ApprovalGroup G 
                                          INNER JOIN cr.ApprovalGroupLimit B 
                                             ON B.ApprovalGroupId = G.ApprovalGroupId 
                                          WHERE B.UserId = @Id AND G.IsActive = 1"

                ''' <summary>
                ''' Service items count for the customer or invoice customer role only when active.
                ''' Service requests count while their OpenStatus text differs from 'Closed'. The
                ''' DELETE version also checks jobs, CRM sales and head office links, whatever their
                ''' state.
                ''' </summary>
                Friend Const CUSTOMER As String = "SELECT DISTINCT 'Service Item' AS ObjectType, 'Customer' AS PropertyType FROM [sv].[ServiceItem] WHERE CustomerId = @Id AND IsActive = 1 UNION SELECT DISTINCT 'Service Item' AS ObjectType, 'Invoice Customer' AS PropertyType FROM [sv].[ServiceItem] WHERE InvoiceCustomerId = @Id AND IsActive = 1 UNION SELECT DISTINCT 'Service Request' AS ObjectType, 'Customer' AS PropertyType FROM [sv].[ServiceRequestExpanded] WHERE CustomerId = @Id AND OpenStatus <> 'Closed' "

                ''' <summary>
                ''' Only active service items linked to the asset block it.
                ''' </summary>
                Friend Const FIXED_ASSET As String = "Select DISTINCT 'Service Item' AS ObjectType, 'Fixed Asset' AS PropertyType FROM [sv].[ServiceItem] WHERE FixedAssetId = @Id AND IsActive = 1"
                Friend Const FIXED_ASSET_LOCATION As String = "SELECT DISTINCT 'Fixed Asset' AS ObjectType, 'Location' AS PropertyType FROM [fa].[FixedAsset] WHERE LocationId = @Id AND IsActive = 1"
                ''' <summary>
                ''' Four branches joined with UNION ALL, which keeps every row: active customers and
                ''' suppliers using the location, active products stocked there, and product
                ''' balances at the location with a non-zero quantity. Each branch selects fixed
                ''' values and is limited to one row, so a location used by many customers still
                ''' adds one Customer row. A balance row counts whatever the product's state.
                ''' </summary>
                Friend Const PRODUCT_LOCATION As String = "SELECT TOP 1 'Customer' AS ObjectType, 'Location' AS PropertyType FROM [dr].[Customer] WHERE SalesLocationId = @Id AND IsActive = 1
                                                     UNION ALL
                                                     SELECT TOP 1 'Supplier' AS ObjectType, 'Location' AS PropertyType FROM [cr].[Supplier] WHERE PurchaseLocationId = @Id  AND IsActive = 1
                                                     UNION ALL
                                                     SELECT TOP 1 'Product' AS ObjectType, 'Location' AS PropertyType
                                                     FROM [ic].[ProductLocation] PL 
                                                     INNER JOIN [ic].[Product] P ON P.ProductId = PL.ProductId
                                                     WHERE PL.LocationId = @Id AND P.IsActive = 1
                                                     UNION ALL 
                                                     SELECT DISTINCT 'Product Balance' AS ObjectType, 'Location' AS PropertyType 
                                                     FROM [ic].[ProductBalance] PB 
                                                     WHERE PB.LocationId = @Id AND PB.Quantity <> 0"
                ''' <summary>
                ''' The fixed-asset dictionary checks from here to INSURANCE_TYPE share one pattern:
                ''' a single DISTINCT constant row when any active fixed asset, or active insurance,
                ''' uses the value.
                ''' </summary>
                Friend Const CUSTODIAN As String = "SELECT DISTINCT 'Fixed Asset' AS ObjectType, 'Custodian' AS PropertyType FROM [fa].[FixedAsset] WHERE CustodianId = @Id AND IsActive = 1"
                Friend Const ASSET_TYPE As String = "SELECT DISTINCT 'Fixed Asset' AS ObjectType, 'Asset Type' AS PropertyType FROM [fa].[FixedAsset] WHERE AssetTypeId = @Id AND IsActive = 1"
                Friend Const ASSET_CONDITION As String = "SELECT DISTINCT 'Fixed Asset' AS ObjectType, 'Asset Condition' AS PropertyType FROM [fa].[FixedAsset] WHERE AssetConditionId = @Id AND IsActive = 1"
                Friend Const PROPERTY_TYPE As String = "SELECT DISTINCT 'Fixed Asset' AS ObjectType, 'Property Type' AS PropertyType FROM [fa].[FixedAsset] WHERE PropertyTypeId = @Id AND IsActive = 1"
                ''' <summary>
                ''' Joins the asset-to-book link table to the asset, so only books attached to
                ''' active assets count.
                ''' </summary>
                Friend Const DEPRECIATION_BOOK As String = "SELECT DISTINCT 'Fixed Asset' AS ObjectType, 'Depreciation Book' AS PropertyType FROM [fa].[FixedAssetDepreciationBook] FADP INNER JOIN [fa].[FixedAsset] FA ON FADP.FixedAssetId = FA.FixedAssetId WHERE FADP.DepreciationBookId = @Id AND FA.IsActive = 1"
                ''' <summary>
                ''' Here the blocking owner is an active depreciation book, not an asset: the link
                ''' rows using the method are joined to their book and filtered on the book's
                ''' IsActive.
                ''' </summary>
                Friend Const DEPRECIATION_METHOD As String = "SELECT DISTINCT 'Depreciation Book' AS ObjectType, 'Depreciation Method' AS PropertyType FROM [fa].[FixedAssetDepreciationBook] FADP INNER JOIN [fa].[DepreciationBook] DP ON FADP.DepreciationBookId = DP.DepreciationBookId WHERE DepreciationMethodId = @Id AND DP.IsActive = 1"
                Friend Const INSURANCE_TYPE As String = "SELECT DISTINCT 'Insurance' AS ObjectType, 'Insurance Type' AS PropertyType FROM [fa].[Insurance] WHERE InsuranceTypeId = @Id AND IsActive = 1"

                Friend Const SERVICE_GROUP As String = "SELECT DISTINCT 'Service Item' AS ObjectType, 'Service Group' AS PropertyType FROM [sv].[ServiceItem] WHERE ServiceGroupId = @Id AND IsActive = 1"
                ''' <summary>
                ''' Open service requests are those whose OpenStatus in the expanded view is
                ''' anything other than the text 'Closed'; DEPARTMENT and REQUEST_TYPE below use the
                ''' same test.
                ''' </summary>
                Friend Const SERVICE_ITEM As String = "SELECT DISTINCT 'Service Request' AS ObjectType, 'Service Item' AS PropertyType FROM [sv].[ServiceRequestExpanded] WHERE ServiceItemId = @Id AND OpenStatus <> 'Closed'"
                ''' <summary>
                ''' A service request is blocked while it has any service action with IsPosted 0.
                ''' </summary>
                Friend Const SERVICE_REQUEST As String = "SELECT DISTINCT 'Service Action' AS ObjectType, 'Service Request' AS PropertyType FROM [sv].[ServiceActionExpanded] WHERE ServiceRequestId = @Id AND IsPosted = 0"
                Friend Const DEPARTMENT As String = "SELECT DISTINCT 'Service Request' AS ObjectType, 'Department' AS PropertyType FROM [sv].[ServiceRequestExpanded] WHERE DepartmentId = @Id AND OpenStatus <> 'Closed' "
                Friend Const REQUEST_TYPE As String = "SELECT DISTINCT 'Service Request' AS ObjectType, 'Request Type' AS PropertyType FROM [sv].[ServiceRequestExpanded] WHERE RequestTypeId = @Id AND OpenStatus <> 'Closed' "

                ''' <summary>
                ''' Two sources: the CRM defaults row naming this category, with no active filter,
                ''' and active sub-categories linked to it through the sub-category link table.
                ''' </summary>
                Friend Const CASE_FILE_CATEGORY As String = "SELECT DISTINCT 'CRM Defaults' As ObjectType, 'Case File Category' As PropertyType FROM [crm].[DefaultsExpanded] WHERE CaseFileCategory = @Id UNION SELECT DISTINCT 'Case File Sub Category' AS ObjectType, 'Case File Category' AS PropertyType FROM [crm].[CaseFileSubCategoryCaseFile] SCCF INNER JOIN [crm].[CaseFileSubCategory] SC ON SCCF.CaseFileSubCategoryId = SC.CaseFileSubCategoryId WHERE SCCF.CaseFileCategoryId = @Id AND SC.IsActive = 1"
                ''' <summary>
                ''' Case files count only when their status has an OpenStatusId of 1 or 2; the join
                ''' to [cm].[Status] supplies that value.
                ''' </summary>
                Friend Const CASE_FILE_SUB_CATEGORY As String = "SELECT DISTINCT 'Case File' AS ObjectType, 'Case File Sub Category' AS PropertyType FROM [crm].[CaseFile] CF INNER JOIN [cm].[Status] ST ON CF.StatusId = ST.StatusId WHERE CF.CaseFileSubCategoryId = @Id AND ST.OpenStatusId IN (1,2)"

                ''' <summary>
                ''' IIF turns StageType into the object label, 1 giving 'Lead' and any other value
                ''' 'Opportunity', so one open sale of each kind can produce two distinct rows.
                ''' </summary>
                Friend Const CAMPAIGN As String = "SELECT DISTINCT IIF(StageType = 1, 'Lead', 'Opportunity') AS ObjectType, 'Campaign' AS PropertyType FROM [crm].[SaleExpanded] WHERE CampaignId = @Id AND IsOpen = 1"
                ''' <summary>
                ''' Besides open sales, this searches the key-value table [crm].[Defaults] for the
                ''' lead and opportunity default keys whose OptionValue equals the id. The DELETE
                ''' version reads the same defaults from [crm].[DefaultsExpanded] columns instead.
                ''' </summary>
                Friend Const SALES_CATEGORY As String = "SELECT DISTINCT IIF(StageType = 1, 'Lead', 'Opportunity') AS ObjectType, 'Sales Category' AS PropertyType FROM [crm].[SaleExpanded] WHERE SalesCategoryId = @Id AND IsOpen = 1 UNION SELECT DISTINCT 'CRM Defaults' AS ObjectType, 'Lead - Sales Category' AS PropertyType FROM [crm].[Defaults] WHERE OptionKey='LEAD_SALES_CATEGORY' AND OptionValue=@Id UNION SELECT DISTINCT 'CRM Defaults' AS ObjectType, 'Opportunity - Sales Category' AS PropertyType FROM [crm].[Defaults] WHERE OptionKey='OPPORTUNITY_SALES_CATEGORY' AND OptionValue=@Id "
                ''' <summary>
                ''' Same three-branch shape as SALES_CATEGORY, with the sales process column and
                ''' default keys.
                ''' </summary>
                Friend Const SALES_PROCESS As String = "SELECT DISTINCT IIF(StageType = 1, 'Lead', 'Opportunity') AS ObjectType, 'Sales Process' AS PropertyType FROM [crm].[SaleExpanded] WHERE SalesProcessId = @Id AND IsOpen = 1 UNION SELECT DISTINCT 'CRM Defaults' AS ObjectType, 'Lead - Sales Process' AS PropertyType FROM [crm].[Defaults] WHERE OptionKey='LEAD_SALES_PROCESS' AND OptionValue=@Id UNION SELECT DISTINCT 'CRM Defaults' AS ObjectType, 'Opportunity - Sales Process' AS PropertyType FROM [crm].[Defaults] WHERE OptionKey='OPPORTUNITY_SALES_PROCESS' AND OptionValue=@Id "
                Friend Const SALES_SOURCE As String = "SELECT DISTINCT IIF(StageType = 1, 'Lead', 'Opportunity') AS ObjectType, 'Sales Source' AS PropertyType FROM [crm].[SaleExpanded] WHERE SalesSourceId = @Id AND IsOpen = 1 UNION SELECT DISTINCT 'CRM Defaults' AS ObjectType, 'Lead - Sales Source' AS PropertyType FROM [crm].[Defaults] WHERE OptionKey='LEAD_SALES_SOURCE' AND OptionValue=@Id UNION SELECT DISTINCT 'CRM Defaults' AS ObjectType, 'Opportunity - Sales Source' AS PropertyType FROM [crm].[Defaults] WHERE OptionKey='OPPORTUNITY_SALES_SOURCE' AND OptionValue=@Id "
                ''' <summary>
                ''' A stage matches a sale through either the lead or the opportunity stage column.
                ''' The OR is kept inside parentheses so IsOpen applies to both. Stages listed on
                ''' active sales processes also block.
                ''' </summary>
                Friend Const SALES_STAGE As String = "SELECT DISTINCT IIF(StageType = 1, 'Lead', 'Opportunity') AS ObjectType, 'Sales Stage' AS PropertyType FROM [crm].[SaleExpanded] WHERE (LeadStageId = @Id OR OpportunityStageId = @Id) AND IsOpen = 1 UNION SELECT DISTINCT 'Sales Process' AS ObjectType, 'Sales Stage' AS PropertyType FROM [crm].[SalesProcessStage] SPS INNER JOIN [crm].[SalesProcess] SP ON SPS.SalesProcessId = SP.SalesProcessId WHERE SalesStageId = @Id AND IsActive = 1"

                ''' <summary>
                ''' Only active contracts of the type block deactivation.
                ''' </summary>
                Friend Const CONTRACT_TYPE As String = "SELECT DISTINCT 'Contract' AS ObjectType, 'Contract Type' AS PropertyType FROM [cm].[Contract] WHERE ContractTypeId = @Id AND IsActive = 1"

                ''' <summary>
                ''' Three TOP 1 branches joined with UNION ALL: open service requests created from
                ''' the template, active service item meters and active meters using it. The result
                ''' therefore has at most three rows, one per kind of user.
                ''' </summary>
                Friend Const SERVICE_REQUEST_TEMPLATE As String = "SELECT TOP 1 'Service Request' AS ObjectType, 'Request Template' AS PropertyType FROM [sv].[ServiceRequestExpanded] SRE INNER JOIN [sv].[ServiceRequest] SR ON SR.ServiceRequestId = SRE.ServiceRequestId WHERE SRE.ServiceRequestTemplateId = @Id AND SRE.OpenStatus <> 'Closed' UNION ALL SELECT TOP 1 'Service Item Meter' AS ObjectType, 'Request Template' AS PropertyType FROM [sv].[ServiceItemMeter] WHERE ServiceRequestTemplateId = @Id AND IsActive = 1 UNION ALL SELECT TOP 1 'Meter' AS ObjectType, 'Request Template' AS PropertyType FROM [sv].[Meter] WHERE ServiceRequestTemplateId = @Id AND IsActive = 1 "
                ''' <summary>
                ''' A service action template blocks while an active service request template points
                ''' at it.
                ''' </summary>
                Friend Const SERVICE_ACTION_TEMPLATE As String = "SELECT TOP 1 'Service Request Template' AS ObjectType, 'Service Request Template' AS PropertyType FROM [sv].[ServiceRequestTemplate] WHERE ServiceActionTemplateId = @Id AND IsActive = 1"

            End Class

            ''' <summary>
            ''' Queries for reactivation checks. Here a returned row means a record this one depends
            ''' on is itself inactive, the reverse direction from the other two groups.
            ''' </summary>
            Friend Class ACTIVE

                ''' <summary>
                ''' The join matches a segment whose id equals any of the account's Segment1 to
                ''' Segment5 columns, keeps only segments with IsActive 0, and returns one DISTINCT
                ''' row. For example, an account whose Segment2 is inactive returns a single
                ''' Segments row and cannot be made active.
                ''' </summary>
                Friend Const GL_ACCOUNT As String = "SELECT DISTINCT 'Segments' AS ObjectType, 'Segment' AS PropertyType FROM [gl].[Segment] S INNER JOIN [gl].[Account] A ON S.SegmentId IN (A.Segment1, A.Segment2, A.Segment3, A.Segment4, A.Segment5) WHERE A.AccountId = @Id AND S.IsActive = 0"

            End Class

            ''' <summary>
            ''' Queries for delete checks. Most of them do not filter referencing rows by their own
            ''' active or open state, so a stored reference from a closed or inactive record also
            ''' prevents deletion.
            ''' </summary>
            Friend Class DELETE

#Region " GENERAL LEDGER "

                Friend Const GL_ACCOUNT As String = "EXEC [gl].[AccountDeleteCheck] @ID=@Id"
                Friend Const SEGMENT As String = "EXEC [gl].[SegmentDeleteCheck] @ID=@Id"

                Friend Const TAX_CODE As String = "EXEC [cm].[TaxCodeDeleteCheck] @ID=@Id"

                ''' <summary>
                ''' Any user-role assignment blocks deleting a role; TOP 1 keeps the result to one
                ''' row however many users hold the role.
                ''' </summary>
                Friend Const ROLE As String = "SELECT TOP 1 'Users' AS ObjectType, 'User Roles' AS PropertyType FROM admin.UserRoles WHERE RoleId = @Id"

                Friend Const CURRENCY As String = "EXEC [gl].[CurrencyDeleteCheck] @ID=@Id"

                Friend Const PROJECT As String = "EXEC [gl].[ProjectDeleteCheck] @ID=@Id"

#End Region

#Region " COMMON "

                ''' <summary>
                ''' Four TOP 1 branches merged with UNION: customers and suppliers on the term, and
                ''' the creditor and debtor default settings whose TradingTerm equals the id. Each
                ''' branch yields a fixed label pair, so the result has at most four rows.
                ''' </summary>
                Friend Const TRADING_TERM As String = "SELECT TOP 1 'Customers' AS ObjectType, 'Trading Terms' As PropertyType FROM dr.Customer WHERE TradingTermId = @Id UNION SELECT TOP 1 'Suppliers' AS ObjectType, 'Trading Terms' AS PropertyType FROM cr.Supplier WHERE TradingTermId = @Id UNION SELECT TOP 1 'Creditor Defaults' AS ObjectType, 'Defaults' AS PropertyType FROM [cr].[DefaultsExpanded] WHERE TradingTerm = @Id UNION SELECT TOP 1 'Debtor Defaults' AS ObjectType, 'Defaults' AS PropertyType FROM [dr].[DefaultsExpanded] WHERE TradingTerm = @Id "

#End Region

#Region " DEBTORS "

                ''' <summary>
                ''' Blocks deletion while a customer, any product price row or the debtor defaults
                ''' use the price scale. Unlike the INACTIVE version, it ignores product activity
                ''' and contracts.
                ''' </summary>
                Friend Const PRICE_SCALE As String = "SELECT TOP 1 'Customer' AS ObjectType, 'Price Scale' AS PropertyType FROM dr.Customer WHERE PriceScaleId = @Id UNION SELECT TOP 1 'Product Prices' AS ObjectType, 'Price Scale' AS PropertyType FROM ic.ProductPrice WHERE PriceScaleId = @Id UNION SELECT TOP 1 'Debtor Defaults' AS ObjectType, 'Defaults' AS PropertyType FROM [dr].[DefaultsExpanded] WHERE PriceScale = @Id"

#End Region

#Region " COMPLETED "
                ''' <summary>
                ''' Six branches: jobs, service items as customer and as invoice customer, service
                ''' requests, CRM sales labelled Lead or Opportunity, and customers using this one
                ''' as head office. None filters by state, so even a closed job for the customer
                ''' prevents deletion.
                ''' </summary>
                Friend Const CUSTOMER As String = "SELECT TOP 1 'Job' AS ObjectType, 'Customer' As PropertyType FROM jc.Job WHERE CustomerId = @Id UNION SELECT TOP 1 'Service Item' AS ObjectType, 'Customer' AS PropertyType FROM [sv].[ServiceItem] WHERE CustomerId = @Id UNION SELECT TOP 1 'Service Item' AS ObjectType, 'Invoice Customer' AS PropertyType FROM [sv].[ServiceItem] WHERE InvoiceCustomerId = @Id UNION SELECT TOP 1 'Service Request' AS ObjectType, 'Customer' AS PropertyType FROM [sv].[ServiceRequest] WHERE CustomerId = @Id UNION SELECT TOP 1 IIF(StageType = 1, 'Lead', 'Opportunity') AS ObjectType, 'Customer' AS PropertyType FROM [crm].[SaleExpanded] WHERE CustomerId = @Id UNION SELECT DISTINCT 'Customer' AS ObjectType, 'Head Office' AS PropertyType FROM [dr].[Customer] WHERE HeadOfficeId = @Id"

                ''' <summary>
                ''' Any customer in the group, active or not, blocks deletion.
                ''' </summary>
                Friend Const CUSTOMER_GROUP As String = "SELECT TOP 1 'Customer' AS ObjectType, 'Customer Group' As PropertyType FROM dr.Customer WHERE GroupId = @Id"
#End Region

#Region " CREDITORS "

                ''' <summary>
                ''' Any supplier in the group, active or not, blocks deletion.
                ''' </summary>
                Friend Const SUPPLIER_GROUP As String = "SELECT TOP 1 'Supplier' AS ObjectType, 'Supplier Group' AS PropertyType FROM cr.Supplier WHERE GroupId = @Id"

                ''' <summary>
                ''' Searches customers, suppliers, GL accounts, fixed assets and the debtor
                ''' back-to-back ordering default for the analysis code; each branch gives at most
                ''' one row.
                ''' </summary>
                Friend Const ANALYSIS_CODE As String = "SELECT TOP 1 'Customer' AS ObjectType, 'Analysis Code' AS PropertyType FROM dr.Customer WHERE AnalysisCodeId = @Id UNION SELECT TOP 1 'Supplier' AS ObjectType, 'Analysis Code' AS PropertyType FROM cr.Supplier WHERE AnalysisCodeId = @Id UNION SELECT TOP 1 'Account' AS ObjectType, 'Analysis Code' AS PropertyType FROM gl.Account WHERE AnalysisCodeId = @Id  UNION SELECT TOP 1 'Fixed Asset' AS ObjectType, 'Analysis Code' AS PropertyType FROM [fa].[FixedAsset] WHERE AnalysisCodeId = @Id UNION SELECT TOP 1 'Debtor Defaults' AS ObjectType, 'Back To Back Ordering' AS PropertyType FROM [dr].[DefaultsExpanded] WHERE BackToBackOrderingAnalysisCode = @Id "

                ''' <summary>
                ''' The id filter sits in the join's ON clause. For an inner join this restricts
                ''' rows as a WHERE clause would, so a row appears only when some customer or
                ''' supplier has the delivery method linked.
                ''' </summary>
                Friend Const DELIVERY_METHOD As String = "SELECT TOP 1 'Customer' AS ObjectType, 'Delivery Method' As PropertyType 	FROM [dr].[Customer] C	
                                                    INNER JOIN [dr].[CustomerDeliveryMethod] CDM ON C.CustomerId = CDM.CustomerId AND CDM.DeliveryMethodId = @Id UNION 
                                                    SELECT TOP 1 'Supplier' AS ObjectType, 'Delivery Method' As PropertyType 	FROM [cr].[Supplier] S	
                                                    INNER JOIN [cr].[SupplierDeliveryMethod] SDM ON S.SupplierId = SDM.SupplierId AND SDM.DeliveryMethodId = @Id"

#End Region

#Region " COMMON "
                ''' <summary>
                ''' Covers jobs, service requests, five CRM default status settings, two service
                ''' default settings, service item meters, meters and service request templates.
                ''' Each of the twelve branches adds at most one fixed row. The command reads only
                ''' five rows, so a status used in many places is reported by whichever five rows
                ''' the server returns first.
                ''' </summary>
                Friend Const STATUS As String = "SELECT TOP 1 'Job' AS ObjectType, 'Status' AS PropertyType FROM jc.Job WHERE StatusId = @Id UNION SELECT TOP 1 'Service Request' AS ObjectType, 'Status' AS PropertyType FROM [sv].[ServiceRequest] WHERE StatusId = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'Remark Status' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE RemarkStatus = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'Email Status' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE EmailStatus = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'PhoneCall Status' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE PhoneCallStatus = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'Task Status' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE TaskStatus = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'Case File Status' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE CaseFileStatus = @Id  UNION SELECT TOP 1 'Service Defaults' AS ObjectType, 'Change Status On Invoice' AS PropertyType FROM [sv].[DefaultsExpanded] WHERE AfterInvoiceStatus = @Id UNION SELECT TOP 1 'Service Defaults' AS ObjectType, 'Allow Invoice When Status' AS PropertyType FROM [sv].[DefaultsExpanded] WHERE ProcessableInvoiceStatus = @Id UNION SELECT TOP 1 'Service Item Meter' AS ObjectType, 'Status' AS PropertyType FROM [sv].[ServiceItemMeter] WHERE ServiceStatusId = @Id UNION SELECT TOP 1 'Meter' AS ObjectType, 'Status' AS PropertyType FROM [sv].[Meter] WHERE ServiceStatusId = @Id UNION SELECT TOP 1 'Service Request Template' AS ObjectType, 'Status' AS PropertyType FROM [sv].[ServiceRequestTemplate] WHERE StatusId = @Id"

                ''' <summary>
                ''' Customers and any CRM sale with the territory block deletion, with no open or
                ''' active filter.
                ''' </summary>
                Friend Const TERRITORY As String = "SELECT TOP 1 'Customer' AS ObjectType, 'Territory' AS PropertyType FROM [dr].[Customer] WHERE TerritoryId = @Id UNION SELECT TOP 1 IIF(StageType = 1, 'Lead', 'Opportunity') AS ObjectType, 'Territory' AS PropertyType FROM [crm].[SaleExpanded] WHERE TerritoryId = @Id"

                Friend Const INDUSTRY As String = "SELECT TOP 1 'Customer' AS ObjectType, 'Industry' AS PropertyType FROM [dr].[Customer] WHERE IndustryId = @Id UNION SELECT TOP 1 IIF(StageType = 1, 'Lead', 'Opportunity') AS ObjectType, 'Industry' AS PropertyType FROM [crm].[SaleExpanded] WHERE IndustryId = @Id"

                ''' <summary>
                ''' Thirteen places are checked, from jobs and contracts through manufacture orders
                ''' and issues to CRM defaults and service meters. With UNION and TOP 1 each place
                ''' appears at most once, and HasReferencesCommand keeps only the first five rows
                ''' read.
                ''' </summary>
                Friend Const PRIORITY As String = "SELECT TOP 1 'Job' AS ObjectType, 'Priority' AS PropertyType FROM jc.Job WHERE PriorityId = @Id UNION SELECT TOP 1 'Service Request' AS ObjectType, 'Priority' AS PropertyType FROM [sv].[ServiceRequest] WHERE PriorityId = @Id UNION SELECT TOP 1 'Contract' AS ObjectType, 'Priority' AS PropertyType FROM [cm].[Contract] WHERE PriorityId = @Id UNION SELECT TOP 1 'Manufacturing Order' AS ObjectType, 'Priority' AS PropertyType FROM [ic].[ManufactureOrder] WHERE PriorityId = @Id UNION SELECT TOP 1 'Manufacturing Issue' AS ObjectType, 'Priority' AS PropertyType FROM [ic].[ManufactureIssue] WHERE PriorityId = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'Remark Priority' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE RemarkPriority = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'Email Priority' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE EmailPriority = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'PhoneCall Priority' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE PhoneCallPriority = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'Task Priority' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE TaskPriority = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'Case File Priority' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE CaseFilePriority = @Id UNION SELECT TOP 1 'Service Item Meter' AS ObjectType, 'Priority' AS PropertyType FROM [sv].[ServiceItemMeter] WHERE ServicePriorityId = @Id UNION SELECT TOP 1 'Meter' AS ObjectType, 'Priority' AS PropertyType FROM [sv].[Meter] WHERE ServicePriorityId = @Id UNION SELECT TOP 1 'Service Request Template' AS ObjectType, 'Priority' AS PropertyType FROM [sv].[ServiceRequestTemplate] WHERE PriorityId = @Id"
                Friend Const JOB As String = "SELECT TOP 1 'Cashbook Template' AS ObjectType, 'Bank Account' AS PropertyType FROM [cb].[CashbookTemplate] WHERE JobId = @Id UNION SELECT TOP 1 'Cashbook Template Line' AS ObjectType, 'Posting Account' AS PropertyType FROM [cb].[CashbookTemplateLine] WHERE JobId = @Id UNION SELECT TOP 1 'Job Estimate Template Line' AS ObjectType, 'Job' AS PropertyType FROM [jc].[JobEstimateTemplate] WHERE JobId = @Id "

#End Region

#Region " JOB COSTING "

                Friend Const JOB_GROUP As String = "SELECT TOP 1 'Job' AS ObjectType, 'Job Group' AS PropertyType FROM jc.Job WHERE JobGroupId = @Id"

                ''' <summary>
                ''' Checks the raw job and template stage link tables directly, so links on inactive
                ''' jobs or templates also block deletion.
                ''' </summary>
                Friend Const STAGE As String = "SELECT TOP 1 'Job' AS ObjectType, 'Stage' AS PropertyType FROM jc.JobStage WHERE StageId = @Id UNION SELECT TOP 1 'Job Template' AS ObjectType, 'Stage' AS PropertyType FROM jc.JobTemplateStage WHERE StageId = @Id"

                ''' <summary>
                ''' Like STAGE, against the cost-centre link tables without any active filter.
                ''' </summary>
                Friend Const COST_CENTRE As String = "SELECT TOP 1 'Job' AS ObjectType, 'Cost Centre' AS PropertyType FROM jc.JobCostCentre WHERE CostCentreId = @Id UNION SELECT TOP 1 'Job Template' AS ObjectType, 'Cost Centre' AS PropertyType FROM jc.JobTemplateCostCentre WHERE CostCentreId = @Id"

#End Region

#Region " INVENTORY "

                ''' <summary>
                ''' Any product in the group, active or not, blocks deletion.
                ''' </summary>
                Friend Const PRODUCT_GROUP As String = "SELECT TOP 1 'Product' AS ObjectType, 'Product Group' AS PropertyType FROM ic.Product WHERE ProductGroupId = @Id"

                ''' <summary>
                ''' Same three owner branches as the INACTIVE location query, but without active
                ''' filters or the product balance check; any customer, supplier or product-location
                ''' row naming the location blocks deletion.
                ''' </summary>
                Friend Const PRODUCT_LOCATION As String = "SELECT TOP 1 'Customer' AS ObjectType, 'Location' AS PropertyType FROM [dr].[Customer] WHERE SalesLocationId = @Id 
                                                     UNION ALL
                                                     SELECT TOP 1 'Supplier' AS ObjectType, 'Location' AS PropertyType FROM [cr].[Supplier] WHERE PurchaseLocationId = @Id 
                                                     UNION ALL
                                                     SELECT TOP 1 'Product' AS ObjectType, 'Location' AS PropertyType
                                                     FROM [ic].[ProductLocation] PL 
                                                     WHERE PL.LocationId = @Id"

#End Region

#Region " CONTACT MANAGER "

                ''' <summary>
                ''' Customers and any CRM sale assigned to the representative block deletion;
                ''' periodic bills are not checked here, unlike the INACTIVE version.
                ''' </summary>
                Friend Const SALES_REPRESENTATIVE As String = "SELECT TOP 1 'Customer' AS ObjectType, 'Sales Representative' AS PropertyType FROM [dr].[Customer] WHERE SalesRepresentativeId = @Id UNION SELECT TOP 1 IIF(StageType = 1, 'Lead', 'Opportunity') AS ObjectType, 'Sales Representative' AS PropertyType FROM [crm].[SaleExpanded] WHERE SalesRepresentativeId = @Id"

#End Region
                ''' <summary>
                ''' Any product unit-of-measure link blocks deletion, whatever the product's state.
                ''' </summary>
                Friend Const PRODUCT_UNIT_OF_MEASURE As String = "SELECT TOP 1 'Product' AS ObjectType, 'Product Unit of Measure' AS PropertyType FROM ic.ProductUnitOfMeasure WHERE UnitOfMeasureId = @Id"

                ''' <summary>
                ''' Seven places are checked: customers, special price details on either the product
                ''' or customer sort code column, suppliers, products, GL accounts, jobs and fixed
                ''' assets. The command keeps only the first five rows returned, so the message
                ''' names at most five of these seven places.
                ''' </summary>
                Friend Const SORT_CODE As String = "SELECT TOP 1 'Customers' AS ObjectType, 'Sort Code' As PropertyType FROM [dr].[Customer] WHERE SortCodeId = @Id UNION SELECT TOP 1 'Special Prices' As ObjectType, 'Sort Code' As PropertyType FROM [dr].[SpecialPriceDetail] WHERE ProductSortCodeId = @Id OR CustomerSortCodeId = @Id UNION SELECT TOP 1 'Suppliers' AS ObjectType, 'Sort Code' AS PropertyType FROM [cr].[Supplier] WHERE SortCodeId = @Id UNION SELECT TOP 1 'Products' AS ObjectType, 'Sort Code' AS PropertyType FROM [ic].[Product] WHERE SortCodeId = @Id UNION SELECT TOP 1 'Accounts' AS ObjectType, 'Sort Code' AS PropertyType FROM [gl].[Account] WHERE SortCodeId = @Id UNION SELECT TOP 1 'Jobs' AS ObjectType, 'Sort Code' AS PropertyType FROM [jc].[Job] WHERE SortCodeId = @Id UNION SELECT TOP 1 'Fixed Assets' As ObjectType, 'Sort Code' AS PropertyType FROM [fa].[FixedAsset] WHERE SortCodeId = @Id"

                ''' <summary>
                ''' A schedule is blocked by periodic bills, standing journals and meters. A meter
                ''' counts for either its service schedule or its billing schedule, and each of
                ''' those appears as its own row.
                ''' </summary>
                Friend Const SCHEDULE As String = "SELECT TOP 1 'Periodic Bill' AS ObjectType, 'Schedule' AS PropertyType FROM [dr].[PeriodicBill] WHERE ScheduleId = @Id UNION SELECT TOP 1 'Standing Journal' AS ObjectType, 'Schedule' AS PropertyType FROM [gl].[StandingJournal] WHERE ScheduleId = @Id UNION SELECT TOP 1 'Meter' AS ObjectType, 'Service Schedule' AS PropertyType FROM [sv].[Meter] WHERE ServiceScheduleId = @Id UNION SELECT TOP 1 'Meter' AS ObjectType, 'Billing Schedule' AS PropertyType FROM [sv].[Meter] WHERE BillingScheduleId = @Id"

                ''' <summary>
                ''' Ten TOP 1 branches joined with UNION ALL. Several later branches alias their
                ''' columns ReferenceType and Reference, but a UNION takes its column names from its
                ''' first SELECT, so the reader still finds ObjectType and PropertyType. The
                ''' alternate-product branch matches on ProductAlternateId rather than ProductId.
                ''' </summary>
                Friend Const PRODUCT As String = "SELECT TOP 1 'Assembly Component' AS ObjectType, 'Product' AS PropertyType FROM ic.AssemblyComponent WHERE ProductId = @Id UNION ALL SELECT TOP 1 'Assembly' AS ObjectType, 'Product' AS PropertyType FROM ic.Assembly WHERE ProductId = @Id UNION ALL SELECT TOP 1 'Product Alternate' AS ObjectType, 'Product' AS PropertyType FROM ic.ProductAlternate WHERE ProductAlternateId = @Id UNION ALL SELECT TOP 1 'Purchase Template Line' AS ReferenceType, 'Product' AS Reference FROM [cr].[PurchaseTemplateLine] WHERE ProductId = @Id UNION ALL SELECT TOP 1 'Sales Template Line' AS ReferenceType, 'Product' AS Reference FROM [dr].[SalesTemplateLine] WHERE ProductId = @Id UNION ALL SELECT TOP 1 'Periodic Bill Line' AS ReferenceType, 'Product' AS Reference FROM [dr].[PeriodicBillLine] WHERE ProductId = @Id UNION ALL SELECT TOP 1 'Job Estimate Template Line' AS ReferenceType, 'Product' AS Reference FROM [jc].[JobEstimateTemplateLine] WHERE ProductId = @Id UNION ALL SELECT TOP 1 'Service Item' AS ReferenceType, 'Product' As Reference FROM [sv].[ServiceItem] WHERE ProductId = @Id UNION ALL SELECT TOP 1 'Service Model' AS ObjectType, 'Product' AS PropertyType FROM [sv].[ServiceModelProduct] WHERE ProductId = @Id UNION ALL SELECT TOP 1 'Service Action Template' AS ObjectType, 'Product' AS PropertyType FROM [sv].[ServiceActionTemplateLine] WHERE ProductId = @Id"
                ''' <summary>
                ''' The scalar subquery fetches the product that the assembly builds, and deletion
                ''' is blocked if that product is a component of any assembly. When no assembly has
                ''' the id, the subquery yields NULL, the equality matches nothing, and no rows come
                ''' back.
                ''' </summary>
                Friend Const ASSEMBLY As String = "SELECT TOP 1 'Assembly Component' AS ObjectType, 'Assembly' AS PropertyType FROM ic.AssemblyComponent WHERE ProductId = (SELECT ProductId FROM ic.Assembly WHERE AssemblyId = @Id) "
                Friend Const STAFF As String = "SELECT TOP 1 'Appointment' AS ObjectType, 'Staff' AS PropertyType FROM [cm].[Appointment] WHERE StaffId = @Id UNION ALL SELECT TOP 1 'Service Action Template' AS ObjectType, 'Staff' AS PropertyType FROM [sv].[ServiceActionTemplateLine] WHERE StaffId = @Id"
                Friend Const STAFF_TYPE As String = "SELECT TOP 1 'Staff' AS ObjectType, 'Staff Type' AS PropertyType FROM [cm].[Staff] WHERE StaffTypeId = @Id"
                Friend Const LABOUR_RATE As String = "SELECT TOP 1 'Staff' AS ObjectType, 'Labour Rate' AS PropertyType FROM [cm].[Staff] WHERE LabourRateId = @Id UNION ALL SELECT TOP 1 'Service Action Template' AS ObjectType, 'Labour Rate' AS PropertyType FROM [sv].[ServiceActionTemplateLine] WHERE LabourRateId = @Id"
                ''' <summary>
                ''' Structure types are checked against structures and product structure segments,
                ''' one row at most from each.
                ''' </summary>
                Friend Const STRUCTURE_TYPE As String = "SELECT TOP 1 'Structure' AS ObjectType, 'Structure Type' AS PropertyType FROM [ic].[Structure] WHERE StructureTypeId = @Id UNION SELECT TOP 1 'Product Structure' AS ObjectType, 'Structure Type' AS PropertyType FROM [ic].[ProductStructureSegment] WHERE StructureTypeId = @Id"
                ''' <summary>
                ''' A structure is blocked while any product structured-stock link names it.
                ''' </summary>
                Friend Const [STRUCTURE] As String = "SELECT TOP 1 'Product' AS ObjectType, 'Structure' AS PropertyType FROM [ic].[ProductStructuredStockStructure] WHERE StructureId = @Id"
                Friend Const PRODUCT_STRUCTURE As String = "SELECT TOP 1 'Structured Product' AS ObjectType, 'Product Structure' AS PropertyType FROM [ic].[StructuredProduct] WHERE ProductStructureId = @Id"
                Private Const STRUCTURED_WHERE As String = "WHERE ProductId IN (SELECT ProductId FROM [ic].[Product] WHERE StructuredProductId = @Id) "
                ''' <summary>
                ''' Expands the structured product into every product row whose StructuredProductId
                ''' equals the id, then runs the same usage checks as PRODUCT against seven of those
                ''' tables. Plain UNION removes duplicate rows. As in PRODUCT, the ReferenceType and
                ''' Reference aliases give way to the first SELECT's column names.
                ''' </summary>
                Friend Const STRUCTURED_PRODUCT As String = "SELECT TOP 1 'Assembly Component' AS ObjectType, 'Structured Product' AS PropertyType FROM ic.AssemblyComponent WHERE ProductId IN (SELECT ProductId FROM [ic].[Product] WHERE StructuredProductId = @Id)  UNION SELECT TOP 1 'Assembly' AS ObjectType, 'Structured Product' AS PropertyType FROM ic.Assembly WHERE ProductId IN (SELECT ProductId FROM [ic].[Product] WHERE StructuredProductId = @Id) UNION SELECT TOP 1 'Product Alternate' AS ObjectType, 'Structured Product' AS PropertyType FROM ic.ProductAlternate WHERE ProductAlternateId IN (SELECT ProductId FROM [ic].[Product] WHERE StructuredProductId = @Id) UNION SELECT TOP 1 'Purchase Template Line' AS ReferenceType, 'Structured Product' AS Reference FROM [cr].[PurchaseTemplateLine] WHERE ProductId IN (SELECT ProductId FROM [ic].[Product] WHERE StructuredProductId = @Id)  UNION SELECT TOP 1 'Sales Template Line' AS ReferenceType, 'Structured Product' AS Reference FROM [dr].[SalesTemplateLine] WHERE ProductId IN (SELECT ProductId FROM [ic].[Product] WHERE StructuredProductId = @Id)  UNION SELECT TOP 1 'Periodic Bill Line' AS ReferenceType, 'Structured Product' AS Reference FROM [dr].[PeriodicBillLine] WHERE ProductId IN (SELECT ProductId FROM [ic].[Product] WHERE StructuredProductId = @Id)  UNION SELECT TOP 1 'Job Estimate Template Line' AS ReferenceType, 'Structured Product' AS Reference FROM [jc].[JobEstimateTemplateLine] WHERE ProductId IN (SELECT ProductId FROM [ic].[Product] WHERE StructuredProductId = @Id) "

                Friend Const RETENTION_POLICY As String = "SELECT TOP 1 'Job' AS ObjectType, 'Retention Policy' AS PropertyType FROM jc.Job WHERE RetentionPolicyId = @Id UNION SELECT TOP 1 'Job Template' AS ObjectType, 'Retention Policy' AS PropertyType FROM jc.JobTemplate WHERE RetentionPolicyId = @Id "

#Region " SALES ORDER PROCESSING "

                ''' <summary>
                ''' Source document links are matched on both the type text 'SalesQuote' and the id,
                ''' because SourceDocumentId alone could belong to another document kind. Orders,
                ''' invoices and deliveries created from the quote block deletion.
                ''' </summary>
                Friend Const SALES_QUOTE As String = "SELECT TOP 1 'Sales Order' AS ObjectType, 'Sales Quote' AS PropertyType FROM dr.SalesOrderLine WHERE SourceDocumentType = 'SalesQuote' AND SourceDocumentId = @Id UNION ALL SELECT TOP 1 'Sales Invoice' AS ObjectType, 'Sales Quote' AS PropertyType FROM dr.SalesInvoiceLine WHERE SourceDocumentType = 'SalesQuote' AND SourceDocumentId = @Id UNION ALL SELECT TOP 1 'Sales Delivery' AS ObjectType, 'Sales Quote' AS PropertyType FROM dr.SalesDeliveryLine  WHERE SourceDocumentType = 'SalesQuote' AND SourceDocumentId = @Id "
                ''' <summary>
                ''' A sales order is blocked once any delivery, credit, invoice, return or pick line
                ''' names it in SourceOrderId; each branch contributes at most one row.
                ''' </summary>
                Friend Const SALES_ORDER As String = "SELECT TOP 1 'Sales Delivery' AS ObjectType, 'Sales Order' AS PropertyType FROM dr.SalesDeliveryLine WHERE SourceOrderId = @Id UNION ALL SELECT TOP 1 'Sales Credit' AS ObjectType, 'Sales Order' AS PropertyType FROM dr.SalesCreditLIne WHERE SourceOrderId = @Id UNION ALL SELECT TOP 1 'Sales Invoice' AS ObjectType, 'Sales Order' AS PropertyType FROM dr.SalesInvoiceLine WHERE SourceOrderId = @Id UNION ALL SELECT TOP 1 'Sales Return' AS ObjectType, 'Sales Order' AS PropertyType FROM dr.SalesReturnLine WHERE SourceOrderId = @Id UNION ALL SELECT TOP 1 'Sales Pick' AS ObjectType, 'Sales Order' AS PropertyType FROM dr.SalesPickLine WHERE SourceOrderId = @Id"
                ''' <summary>
                ''' Purchase order counterpart of SALES_ORDER, across delivery, credit, invoice and
                ''' return lines.
                ''' </summary>
                Friend Const PURCHASE_ORDER As String = "SELECT TOP 1 'Purchase Delivery' AS ObjectType, 'Purchase Order' AS PropertyType FROM cr.PurchaseDeliveryLine WHERE SourceOrderId = @Id UNION ALL SELECT TOP 1 'Purchase Credit' AS ObjectType, 'Purchase Order' AS PropertyType FROM cr.PurchaseCreditLIne WHERE SourceOrderId = @Id UNION ALL SELECT TOP 1 'Purchase Invoice' AS ObjectType, 'Purchase Order' AS PropertyType FROM cr.PurchaseInvoiceLine WHERE SourceOrderId = @Id UNION ALL SELECT TOP 1 'Purchase Return' AS ObjectType, 'Purchase Order' AS PropertyType FROM cr.PurchaseReturnLine WHERE SourceOrderId = @Id"
                ''' <summary>
                ''' Manufacture orders are blocked by issue or return lines sourced from them.
                ''' </summary>
                Friend Const MANUFACTURE_ORDER As String = "SELECT TOP 1 'Manufacture Issue' AS ObjectType, 'Manufacture Order' AS PropertyType FROM ic.ManufactureIssueLine WHERE SourceOrderId = @Id UNION ALL SELECT TOP 1 'Manufacture Return' AS ObjectType, 'Manufacture Order' AS PropertyType FROM ic.ManufactureReturnLine WHERE SourceOrderId = @Id"

#End Region

#Region " FIXED ASSETS "

                ''' <summary>
                ''' The fixed-asset dictionaries from here to PROPERTY_TYPE block deletion when any
                ''' fixed asset, active or inactive, stores the id.
                ''' </summary>
                Friend Const FIXED_ASSET_GROUP As String = "SELECT TOP 1 'Fixed Asset' AS ObjectType, 'Fixed Asset Group' AS PropertyType FROM fa.FixedAsset WHERE GroupId = @Id"

                Friend Const ASSET_CONDITION As String = "SELECT TOP 1 'Fixed Asset' AS ObjectType, 'Asset Condition' AS PropertyType FROM fa.FixedAsset WHERE AssetConditionId = @Id"

                Friend Const ASSET_TYPE As String = "SELECT TOP 1 'Fixed Asset' AS ObjectType, 'Asset Type' AS PropertyType FROM fa.FixedAsset WHERE AssetTypeId = @Id"

                Friend Const CUSTODIAN As String = "SELECT TOP 1 'Fixed Asset' AS ObjectType, 'Custodian' AS PropertyType FROM fa.FixedAsset WHERE CustodianId = @Id"

                ''' <summary>
                ''' Depreciation book and method are both looked up in the asset-to-book link table,
                ''' so a method is blocked only by link rows carrying its id, not by book records
                ''' themselves.
                ''' </summary>
                Friend Const DEPRECIATION_BOOK As String = "SELECT TOP 1 'Fixed Asset' AS ObjectType, 'Depreciation Book' AS PropertyType FROM fa.FixedAssetDepreciationBook WHERE DepreciationBookId = @Id"

                Friend Const DEPRECIATION_METHOD As String = "SELECT TOP 1 'Fixed Asset' AS ObjectType, 'Depreciation Method' AS PropertyType FROM fa.FixedAssetDepreciationBook WHERE DepreciationMethodId = @Id"

                Friend Const FIXED_ASSET_LOCATION As String = "SELECT TOP 1 'Fixed Asset' AS ObjectType, 'Location' AS PropertyType FROM fa.FixedAsset WHERE LocationId = @Id"

                Friend Const INSURANCE_TYPE As String = "SELECT TOP 1 'Insurance' AS ObjectType, 'Insurance Type' AS PropertyType FROM fa.Insurance WHERE InsuranceTypeId = @Id"

                Friend Const PROPERTY_TYPE As String = "SELECT TOP 1 'Fixed Asset' AS ObjectType, 'Property Type' AS PropertyType FROM fa.FixedAsset WHERE PropertyTypeId = @Id"

#End Region

#Region " ADMIN "

                ''' <summary>
                ''' Only a row in [admin].[QuickSearch] with this id and IsSystem 1 blocks deletion.
                ''' The query looks at the record itself, so searches whose IsSystem is not 1 always
                ''' pass.
                ''' </summary>
                Friend Const QUICK_SEARCH As String = "SELECT TOP 1 'System Search' AS ObjectType, 'Custom Search' AS PropertyType FROM [admin].[QuickSearch] WHERE [QuickSearchId] = @Id AND [IsSystem] = 1"

#End Region

#Region " COMPLETED "

                ''' <summary>
                ''' Extends the INACTIVE supplier query with two more UNION branches: insurance
                ''' records naming the supplier as insurer, and suppliers using it as head office.
                ''' The outer join to [fa].[Insurance] acts as an inner join because the WHERE tests
                ''' I.InsuranceSupplierId, so only real insurance links count.
                ''' </summary>
                Friend Const SUPPLIER As String = "SELECT DISTINCT 'Product' AS ObjectType, 'Supplier' AS PropertyType 
                                               FROM [cr].[Supplier] S
                                               LEFT OUTER JOIN [ic].[ProductSupplier] PS 
                                                 ON PS.SupplierId = S.SupplierId
                                               LEFT OUTER JOIN [ic].[Product] P 
                                                 ON P.ProductId = PS.ProductId
                                              WHERE S.SupplierId = @Id 
                                                AND PS.IsBackToBackSupplier = 1 
                                                AND P.BackToBackOrderingMethodId <> 0 
                                                AND P.IsActive = 1
                                              UNION
                                             SELECT DISTINCT 'Structured Product' AS ObjectType, 'Supplier' AS PropertyType 
                                               FROM [cr].[Supplier] S
                                               LEFT OUTER JOIN [ic].[StructuredProductSupplier] PS 
                                                 ON PS.SupplierId = S.SupplierId
                                               LEFT OUTER JOIN [ic].[StructuredProduct] P 
                                                 ON P.StructuredProductId = PS.StructuredProductId
                                              WHERE S.SupplierId = @Id 
                                                AND PS.IsBackToBackSupplier = 1 
                                                AND P.BackToBackOrderingMethodId <> 0 
                                                AND P.IsActive = 1
                                              UNION
                                             SELECT DISTINCT 'Insurance Supplier' AS ObjectType, 'Supplier' AS PropertyType 
                                               FROM [cr].[Supplier] S
                                               LEFT OUTER JOIN [fa].[Insurance] I 
                                                 ON I.InsuranceSupplierId = S.SupplierId
                                              WHERE I.InsuranceSupplierId = @Id
                                              UNION 
                                             SELECT DISTINCT 'Supplier' AS ObjectType, 'Head Office' AS PropertyType
                                               FROM [cr].[Supplier]
                                              WHERE HeadOfficeId = @Id"

                ''' <summary>
                ''' Any purchase requisition with the group blocks deletion, whatever its status;
                ''' compare the StatusId limit in the INACTIVE version.
                ''' </summary>
                Friend Const APPROVAL_GROUP As String = "SELECT TOP 1 'Purchase Requisition' AS ObjectType, 'ApprovalGroup' AS PropertyType FROM cr.PurchaseRequisition WHERE ApprovalGroupId = @Id"

                ''' <summary>
                ''' Adds CRM sales assigned to the user to the two approval group checks, and drops
                ''' the active-group filter used when deactivating.
                ''' </summary>
                Friend Const USER As String = "SELECT TOP 1 'Approval Group' AS ObjectType, 'User' AS PropertyType FROM cr.ApprovalGroup G INNER JOIN cr.ApprovalGroupUser U ON U.ApprovalGroupId = G.ApprovalGroupId WHERE U.UserId = @Id UNION SELECT TOP 1 'Approval Group' AS ObjectType, 'User' AS PropertyType FROM cr.ApprovalGroup G INNER JOIN cr.ApprovalGroupLimit B ON B.ApprovalGroupId = G.ApprovalGroupId WHERE B.UserId = @Id UNION SELECT TOP 1 IIF(StageType = 1, 'Lead', 'Opportunity') AS ObjectType, 'Assigned To' As PropertyType FROM [crm].[SaleExpanded] WHERE AssignedToId = @Id"

#End Region

#Region " COMMON "

                ''' <summary>
                ''' Has no TOP; GROUP BY ParentType yields one row per kind of parent holding
                ''' documents in the category. PropertyType is selected first here, which does not
                ''' matter because the reader looks columns up by name.
                ''' </summary>
                Friend Const DOCUMENT_CATEGORY As String = "SELECT 'Document Category' As PropertyType, ParentType As ObjectType FROM [cm].[Document] WHERE DocumentCategoryId = @Id GROUP BY ParentType"

#End Region

#Region " SERVICE "

                ''' <summary>
                ''' Any service item linked to the asset blocks deletion, whatever its state.
                ''' </summary>
                Friend Const FIXED_ASSET As String = "SELECT TOP 1 'Service Item' AS ObjectType, 'Fixed Asset' AS PropertyType FROM [sv].[ServiceItem] WHERE FixedAssetId = @Id"

                Friend Const SERVICE_GROUP As String = "SELECT TOP 1 'Service Item' AS ObjectType, 'Service Group' AS PropertyType FROM [sv].[ServiceItem] WHERE ServiceGroupId = @Id"

                ''' <summary>
                ''' Area, department and request type share one shape: service requests, service
                ''' item meters, meters and service request templates, each tested on the column
                ''' that holds the id.
                ''' </summary>
                Friend Const AREA As String = "SELECT TOP 1 'Service Request' AS ObjectType, 'Area' AS PropertyType FROM [sv].[ServiceRequest] WHERE AreaId = @Id UNION SELECT TOP 1 'Service Item Meter' AS ObjectType, 'Area' AS PropertyType FROM [sv].[ServiceItemMeter] WHERE ServiceAreaId = @Id UNION SELECT TOP 1 'Meter' AS ObjectType, 'Area' AS PropertyType FROM [sv].[Meter] WHERE ServiceAreaId = @Id UNION SELECT TOP 1 'Service Request Template' AS ObjectType, 'Area' AS PropertyType FROM [sv].[ServiceRequestTemplate] WHERE AreaId = @Id"

                Friend Const DEPARTMENT As String = "SELECT TOP 1 'Service Request' AS ObjectType, 'Department' AS PropertyType FROM [sv].[ServiceRequest] WHERE DepartmentId = @Id UNION SELECT TOP 1 'Service Item Meter' AS ObjectType, 'Department' AS PropertyType FROM [sv].[ServiceItemMeter] WHERE ServiceDepartmentId = @Id UNION SELECT TOP 1 'Meter' AS ObjectType, 'Department' AS PropertyType FROM [sv].[Meter] WHERE ServiceDepartmentId = @Id UNION SELECT TOP 1 'Service Request Template' AS ObjectType, 'Department' AS PropertyType FROM [sv].[ServiceRequestTemplate] WHERE DepartmentId = @Id"

                Friend Const REQUEST_TYPE As String = "SELECT TOP 1 'Service Request' AS ObjectType, 'Request Type' AS PropertyType FROM [sv].[ServiceRequest] WHERE RequestTypeId = @Id UNION SELECT TOP 1 'Service Item Meter' AS ObjectType, 'Request Type' AS PropertyType FROM [sv].[ServiceItemMeter] WHERE ServiceRequestTypeId = @Id UNION SELECT TOP 1 'Meter' AS ObjectType, 'Request Type' AS PropertyType FROM [sv].[Meter] WHERE ServiceRequestTypeId = @Id UNION SELECT TOP 1 'Service Request Template' AS ObjectType, 'Request Type' AS PropertyType FROM [sv].[ServiceRequestTemplate] WHERE RequestTypeId = @Id"

                ''' <summary>
                ''' Any service request on the item blocks deletion, open or closed.
                ''' </summary>
                Friend Const SERVICE_ITEM As String = "SELECT TOP 1 'Service Request' AS ObjectType, 'Service Item' AS PropertyType FROM [sv].[ServiceRequest] WHERE ServiceItemId = @Id"

                ''' <summary>
                ''' Any service action on the request, posted or not, blocks deletion.
                ''' </summary>
                Friend Const SERVICE_REQUEST As String = "SELECT TOP 1 'Service Action' AS ObjectType, 'Service Request' AS PropertyType FROM [sv].[ServiceAction] WHERE ServiceRequestId = @Id"

                ''' <summary>
                ''' Service items built on the model block its deletion.
                ''' </summary>
                Friend Const SERVICE_MODEL As String = "SELECT TOP 1 'Service Item' AS ObjectType, 'Model' AS PropertyType FROM [sv].[ServiceItem] WHERE ServiceModelId = @Id"
#End Region

#Region " CONTACT MANAGER "

                ''' <summary>
                ''' No TOP here, but every row carries the same constants and UNION removes
                ''' duplicates, so at most two rows result however many links exist.
                ''' </summary>
                Friend Const CASE_FILE_CATEGORY As String = "SELECT 'CRM Defaults' AS ObjectType, 'Case File Category' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE CaseFileCategory = @Id UNION SELECT 'Case File Sub Category' AS ObjectType, 'Case File Category' AS PropertyType FROM [crm].[CaseFileSubCategoryCaseFile] WHERE CaseFileCategoryId = @Id"
                ''' <summary>
                ''' Without TOP or UNION, each matching case file returns its own row, and the
                ''' command keeps up to five of them.
                ''' </summary>
                Friend Const CASE_FILE_SUB_CATEGORY As String = "SELECT 'Case File' AS ObjectType, 'Case File Sub Category' AS PropertyType FROM [crm].[CaseFile] WHERE CaseFileSubCategoryId = @Id"

                ''' <summary>
                ''' Checks the four CRM default category settings for remarks, emails, phone calls
                ''' and tasks.
                ''' </summary>
                Friend Const ACTIVITY_CATEGORY As String = "SELECT TOP 1 'CRM Defaults' AS ObjectType, 'Remark Category' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE RemarkCategory = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'Email Category' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE EmailCategory = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'PhoneCall Category' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE PhoneCallCategory = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'Task Category' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE TaskCategory = @Id "

                ''' <summary>
                ''' Any CRM sale using the campaign blocks deletion, open or closed.
                ''' </summary>
                Friend Const CAMPAIGN As String = "SELECT TOP 1 IIF(StageType = 1, 'Lead', 'Opportunity') AS ObjectType, 'Campaign' As PropertyType FROM [crm].[SaleExpanded] WHERE CampaignId = @Id"

                Friend Const SALES_CATEGORY As String = "SELECT TOP 1 IIF(StageType = 1, 'Lead', 'Opportunity') AS ObjectType, 'Sales Category' AS PropertyType FROM [crm].[SaleExpanded] WHERE SalesCategoryId = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'Lead - Sales Category' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE LeadSalesCategory = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'Opportunity - Sales Category' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE OpportunitySalesCategory = @Id"

                Friend Const SALES_PROCESS As String = "SELECT TOP 1 IIF(StageType = 1, 'Lead', 'Opportunity') AS ObjectType, 'Sales Process' AS PropertyType FROM [crm].[SaleExpanded] WHERE SalesProcessId = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'Lead - Sales Process' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE LeadSalesProcess = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'Opportunity - Sales Process' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE OpportunitySalesProcess = @Id"

                Friend Const SALES_SOURCE As String = "Select TOP 1 IIF(StageType = 1, 'Lead', 'Opportunity') AS ObjectType, 'Sales Source' AS PropertyType FROM [crm].[SaleExpanded] WHERE SalesSourceId = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'Lead - Sales Source' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE LeadSalesSource = @Id UNION SELECT TOP 1 'CRM Defaults' AS ObjectType, 'Opportunity - Sales Source' AS PropertyType FROM [crm].[DefaultsExpanded] WHERE OpportunitySalesSource = @Id "

                ''' <summary>
                ''' Any sale whose lead or opportunity stage column equals the id counts, with no
                ''' open filter, and any sales process listing the stage also blocks.
                ''' </summary>
                Friend Const SALES_STAGE As String = "SELECT TOP 1 IIF(StageType = 1, 'Lead', 'Opportunity') AS ObjectType, 'Sales Stage' AS PropertyType FROM [crm].[SaleExpanded] WHERE LeadStageId = @Id OR OpportunityStageId = @Id UNION SELECT TOP 1 'Sales Process' AS ObjectType, 'Sales Stage' AS PropertyType FROM [crm].[SalesProcessStage] WHERE SalesStageId = @Id"

#End Region

#Region " CONTRACT MANAGER "

                Friend Const CONTRACT_TYPE As String = "SELECT TOP 1 'Contract' AS ObjectType, 'Contract Type' AS PropertyType FROM cm.Contract WHERE ContractTypeId = @Id"
                ''' <summary>
                ''' Contracts are checked against four link tables: service items, customers, jobs
                ''' and service models.
                ''' </summary>
                Friend Const CONTRACT As String = "SELECT TOP 1 'Service Item' AS ObjectType, 'Contract' AS PropertyType FROM [sv].[ServiceItemContract] WHERE ContractId = @Id UNION ALL SELECT TOP 1 'Customer' AS ObjectType, 'Contract' AS PropertyType FROM [dr].[CustomerContract] WHERE ContractId = @Id UNION ALL SELECT TOP 1 'Job' AS ObjectType, 'Contract' AS PropertyType FROM [jc].[JobContract] WHERE ContractId = @Id UNION ALL SELECT TOP 1 'Service Model' AS ObjectType, 'Contract' AS PropertyType FROM [sv].[ServiceModelContract] WHERE ContractId = @Id"
#End Region

#Region " EVENT MANAGER "

                ''' <summary>
                ''' Meters are blocked by service item meters and service model meters.
                ''' </summary>
                Friend Const METER As String = "SELECT TOP 1 'Service Item' AS ObjectType, 'Meter' AS PropertyType FROM [sv].[ServiceItemMeter] WHERE MeterId = @Id UNION SELECT TOP 1 'Service Model' AS ObjectType, 'Meter' AS PropertyType FROM [sv].[ServiceModelMeter] WHERE MeterId = @Id"
                ''' <summary>
                ''' Service requests and meters created from the template block it; service item
                ''' meters are not checked here, unlike the INACTIVE query.
                ''' </summary>
                Friend Const SERVICE_REQUEST_TEMPATE As String = "SELECT TOP 1 'Service Request' AS ObjectType, 'Template' AS PropertyType FROM [sv].[ServiceRequest] WHERE ServiceRequestTemplateId = @Id UNION SELECT TOP 1 'Meter' AS ObjectType, 'Service Template' AS PropertyType FROM [sv].[Meter] WHERE ServiceRequestTemplateId = @Id"
                Friend Const SERVICE_ACTION_TEMPATE As String = "SELECT TOP 1 'Service Action Template' AS ObjectType, 'Request Template' AS PropertyType FROM [sv].[ServiceRequestTemplate] WHERE ServiceActionTemplateId = @Id"
#End Region

#Region " SALES ORDER PROCESSING "

                ''' <summary>
                ''' As in SALES_QUOTE, source links are matched on the type text 'SalesPick'
                ''' together with the id, across delivery and invoice lines.
                ''' </summary>
                Friend Const SALES_PICK As String = "SELECT TOP 1 'Sales Delivery' AS ObjectType, 'Sales Pick' AS PropertyType FROM dr.SalesDeliveryLine WHERE SourceDocumentType = 'SalesPick' AND SourceDocumentId = @Id UNION ALL SELECT TOP 1 'Sales Invoice' AS ObjectType, 'Sales Pick' AS PropertyType FROM dr.SalesInvoiceLine WHERE SourceDocumentType = 'SalesPick' AND SourceDocumentId = @Id"

#End Region


            End Class
        End Class
    End Class

#End Region

#Region " INNER CLASSES "

    ''' <summary>
    ''' CSLA command that runs one reference query on the server side of the data portal and carries
    ''' the found rows back. It is Serializable so the data portal can move it, with its query, id
    ''' and results, between client and server.
    ''' </summary>
    <Serializable()> Private Class HasReferencesCommand
        Inherits Csla.CommandBase

        Private _Query As String
        Private _Id As Integer

        Public ReadOnly Property HasReferences() As Boolean
            Get
                ' True once at least one row was collected. Read it only after the data portal has
                ' executed the command; before that the list is empty and this is False.
                Return _results.Count >= 1
            End Get
        End Property

        ''' <summary>
        ''' Created with the command, so Results is never Nothing; after execution it holds at most
        ''' five records.
        ''' </summary>
        Private _results As New List(Of ReferenceRecord)
        Public ReadOnly Property Results As List(Of ReferenceRecord)
            Get
                Return _results
            End Get
        End Property

        ''' <summary>
        ''' Stores the query and id; nothing runs until the command goes through
        ''' Csla.DataPortal.Execute.
        ''' </summary>
        Public Sub New(ByVal Query As String, ByVal Id As Integer)
            _Query = Query
            _Id = Id
        End Sub

        Protected Overrides Sub DataPortal_Execute()
            Using manager = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = manager.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = _Query
                    ' AddWithValue infers an integer parameter from _Id; every query refers to it
                    ' as @Id, including the stored procedure calls that pass it on as @ID.
                    cmd.Parameters.AddWithValue("@Id", _Id)
                    Using dr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        Dim count As Integer
                        While dr.Read()
                            count += 1
                            ' Counting stops reading at the sixth row: rows 1 to 5 are added, and
                            ' on row 6 the loop exits, so a query returning 40 rows leaves exactly
                            ' five records.
                            If count > 5 Then
                                Exit While
                            Else
                                ' Columns are read by name, so a query must alias its columns
                                ' ObjectType and PropertyType; the order in which it selects them
                                ' does not matter.
                                Results.Add(New ReferenceRecord(dr.GetString("ObjectType"), dr.GetString("PropertyType")))
                            End If
                        End While
                    End Using
                End Using
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Read-only pair describing one reference: the kind of record that points at the checked
    ''' record, and the property through which it does so. Serializable because instances travel
    ''' inside HasReferencesCommand through the data portal.
    ''' </summary>
    <Serializable()> Friend Class ReferenceRecord
        Private _objectType As String
        Private _propertyType As String

        Public ReadOnly Property ObjectType As String
            Get
                Return _objectType
            End Get
        End Property

        Public ReadOnly Property PropertyType As String
            Get
                Return _propertyType
            End Get
        End Property

        ''' <summary>
        ''' Values are fixed at construction and no setters exist, so a record cannot change after
        ''' the command fills the list.
        ''' </summary>
        Public Sub New(ByVal objectType As String, ByVal propertyType As String)
            _objectType = objectType
            _propertyType = propertyType
        End Sub
    End Class
#End Region

End Class
End Namespace
