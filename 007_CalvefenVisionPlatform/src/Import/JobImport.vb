' Represents one job as a row of an import: a CSLA business object whose registered properties
' carry import names and editor hints, and whose rules check values against licensing, job
' defaults, cached lookup records and the database. GetJob sends a code through the data portal to
' DataPortal_Fetch, which reads the job row by code. When no row matches, it applies
' DataPortal_Create defaults, stores the code and runs the rules. Several rules write Ceiling back
' under BypassPropertyChecks, and dependent-property links make a change to one field recheck
' another field's rules. CanWriteProperty locks Code once it is set and locks the retention fields
' unless the job is flagged as advanced.
Imports Csla
Imports RuleArgs = Csla.Validation.RuleArgs
Imports RuleSeverity = Csla.Validation.RuleSeverity
Imports Calvefen.Vision.Platform.Access
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO

Namespace Import
''' <summary>
''' Serializable lets the CSLA data portal carry the object; the type description provider is built
''' for this class.
''' </summary>
< Serializable(), TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of JobImport)))>
Public Class JobImport
    Inherits Import.ImportBusinessBase(Of JobImport)
    Implements IExtendedProperty
    Implements IJobRules

#Region " Business Properties "

    ''' <summary>
    ''' Id is read-only from outside; only LoadProperty fills it, from JobId on fetch or from
    ''' GetNextId on create, and both interfaces expose it as the key.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
    Public Overrides ReadOnly Property Id() As Integer Implements IJobRules.Id, IExtendedProperty.ParentID
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Code is the lookup key. GetJob fetches by it, the duplicate rule checks it against the Code
    ''' column of [jc].[Job], and CanWriteProperty allows writing it only while it is empty.
    ''' </summary>
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Code)
    ''' <summary>
    ''' Code is required in every mode and capped at 25 characters, and its import name matches the
    ''' property name.
    ''' </summary>
    <Required(), RequiredForUpdate(), RequiredForNew(), StringLength(25), ImportPropertyAttribute("Code")>
    Public Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_CodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)
    ''' <summary>
    ''' Description is required and marked RequiredForNew but, unlike Code, has no RequiredForUpdate
    ''' marker; it is capped at 50 characters.
    ''' </summary>
    <Required(), RequiredForNew(), StringLength(50), ImportPropertyAttribute("Description")>
    Public Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ExtendedDescription)
    ''' <summary>
    ''' The optional longer description is capped at 100 characters.
    ''' </summary>
    <StringLength(100), ImportPropertyAttribute("ExtendedDescription")>
    Public Property ExtendedDescription() As String
        Get
            Return GetProperty(_ExtendedDescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_ExtendedDescriptionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Active is imported as IsActive, the same name as its database column, and also serves as
    ''' IJobRules.IsActive; new records start as True.
    ''' </summary>
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.Active)
    ''' <summary>
    ''' Gets or sets a value indicating whether this entity is used or not.
    ''' </summary>
    ''' <value><c>true</c> if active; otherwise, <c>false</c>.</value>
    ''' <returns>Boolean</returns>
    <RequiredForNew(), ImportPropertyAttribute("IsActive")>
    Public Property Active() As Boolean Implements IJobRules.IsActive
        Get
            Return GetProperty(_ActiveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_ActiveProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' SortCode holds a sort-code id; its lookup editor hint is filtered by the Product sort-code
    ''' filter, and the ValidJobSortCode rule checks the id.
    ''' </summary>
    Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SortCode)
    ''' <summary>
    ''' Gets or sets a value indicating in what class jobs can exist.
    ''' </summary>
    ''' <value>Integer: SortCodeId</value>
    ''' <returns>Integer</returns>
    <ImportPropertyAttribute("SortCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemSortCodeLookUpEdit", "FilterBy", SortCodeFilterType.Product)>
    Public Property SortCode() As Integer
        Get
            Return GetProperty(_SortCodeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SortCodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' JobGroupCode is the key GroupDetails uses to fetch cached JobGroupDetailInfo, so changing it
    ''' changes what IJobRules.GroupDetails returns.
    ''' </summary>
    Private Shared ReadOnly _JobGroupCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.JobGroupCode)
    ''' <summary>
    ''' Gets or sets the job group selected for this job.
    ''' </summary>
    ''' <value><c>integer</c> The ID of the job group.</value>
    ''' <returns>Integer</returns>
    <RequiredForNew(), ImportPropertyAttribute("JobGroupId", "Calvefen.Vision.WinUI.Controls.RepositoryItemJobGroupLookUpEdit")>
    Public Property JobGroupCode() As Integer Implements IJobRules.JobGroupCode
        Get
            Return GetProperty(_JobGroupCodeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_JobGroupCodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The field is named _DocumentFolder without the usual Property suffix. ValidFolder is
    ''' attached to it and checks only that the parent directory of the entered path exists.
    ''' </summary>
    Private Shared ReadOnly _DocumentFolder As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.DocumentFolder)
    ''' <summary>
    ''' Gets or sets the document folder. Typically used to provide a path to documentation that could potentially be associated with the job.
    ''' </summary>
    ''' <value>String containing the path</value>
    ''' <returns>String</returns>
    <StringLength(255), ImportPropertyAttribute("DocumentFolder")>
    Public Property DocumentFolder() As String
        Get
            Return GetProperty(_DocumentFolder)
        End Get
        Set(ByVal value As String)
            SetProperty(_DocumentFolder, value)
        End Set
    End Property

    ''' <summary>
    ''' CustomerCode keys the cached CustomerDetailInfo that ValidCustomer reads for its existence,
    ''' active, prospective, credit-limit and job-hold checks.
    ''' </summary>
    Private Shared ReadOnly _CustomerCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.CustomerCode)
    ''' <summary>
    ''' Gets or sets the customer to whom the job applies
    ''' </summary>
    ''' <value>Integer identifying the customer</value>
    ''' <returns>Integer</returns>
    <ImportPropertyAttribute("CustomerId", "Calvefen.Vision.WinUI.Controls.RepositoryItemCustomerLookUpEdit")>
    Public Property CustomerCode() As Integer
        Get
            Return GetProperty(_CustomerCodeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_CustomerCodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _CustomerOrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.CustomerOrderNumber)

    ''' <summary>
    ''' CustomerOrderNumber is free text with no length attribute and no rule attached.
    ''' </summary>
    <ImportPropertyAttribute("CustomerOrderNumber")>
    Public Property CustomerOrderNumber() As String
        Get
            Return GetProperty(_CustomerOrderNumberProperty)
        End Get
        Set(value As String)
            SetProperty(_CustomerOrderNumberProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' PriorityCode, StatusCode and ProjectCode each hold an id, and each is checked by a matching
    ''' CommonRules rule registered in AddBusinessRules.
    ''' </summary>
    Private Shared ReadOnly _PriorityCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.PriorityCode)
    ''' <summary>
    ''' Gets or sets the priority applied to this job
    ''' </summary>
    ''' <value><c>integer</c> representing the priority of the job.</value>
    ''' <returns>Integer</returns>
    <ImportPropertyAttribute("PriorityId", "Calvefen.Vision.WinUI.Controls.RepositoryItemPriorityLookUpEdit")>
    Public Property PriorityCode() As Integer
        Get
            Return GetProperty(_PriorityCodeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_PriorityCodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _StatusCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.StatusCode)
    ''' <summary>
    ''' Gets or sets the job status.
    ''' </summary>
    ''' <value><c>integer</c> representing the job status.</value>
    ''' <returns>Integer</returns>
    <ImportPropertyAttribute("StatusId", "Calvefen.Vision.WinUI.Controls.RepositoryItemStatusLookUpEdit")>
    Public Property StatusCode() As Integer
        Get
            Return GetProperty(_StatusCodeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_StatusCodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' JobPostByMethod drives PostByMethodValid, which also reads JobStage and CostCentre for new
    ''' records. When job defaults offer exactly one method, DataPortal_Create preselects it.
    ''' </summary>
    Private Shared ReadOnly _JobPostByMethodProperty As PropertyInfo(Of JobPostByMethod) = RegisterProperty(Of JobPostByMethod)(Function(p) p.JobPostByMethod)
    ''' <summary>
    ''' Gets or sets the method used to post the costs and charges
    ''' </summary>
    ''' <value><c>Integer</c> identifying the post by method.</value>
    ''' <returns>JobPostByMethod</returns>
    <ImportPropertyAttribute("JobPostByMethodId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(JobPostByMethod))>
    <Required(ErrorMessage:="Post by method is required."), RequiredForNew()>
    Public Property JobPostByMethod() As JobPostByMethod Implements IJobRules.JobPostByMethod
        Get
            Return GetProperty(_JobPostByMethodProperty)
        End Get
        Set(ByVal value As JobPostByMethod)
            SetProperty(_JobPostByMethodProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' JobInvoicingMethod defaults to CostPlus on create. ValidateInvoicingMethod rejects
    ''' NotApplicable, and AdvancedJobValid rejects Fixed on an advanced job.
    ''' </summary>
    Private Shared ReadOnly _JobInvoicingMethodProperty As PropertyInfo(Of JobInvoicingMethod) = RegisterProperty(Of JobInvoicingMethod)(Function(p) p.JobInvoicingMethod)
    ''' <summary>
    ''' Gets or sets job specific invoicing method.
    ''' </summary>
    ''' <value><c>integer</c> identifying the job specific invoicing method.</value>
    ''' <returns>JobInvoicingMethod</returns>
    <ImportPropertyAttribute("JobInvoicingMethodId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(JobInvoicingMethod))>
    <Required(ErrorMessage:="Invoicing method is required.")>
    Public Property JobInvoicingMethod() As JobInvoicingMethod Implements IJobRules.JobInvoicingMethod
        Get
            Return GetProperty(_JobInvoicingMethodProperty)
        End Get
        Set(ByVal value As JobInvoicingMethod)
            SetProperty(_JobInvoicingMethodProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.ProjectCode)
    ''' <summary>
    ''' Gets or sets the job specific project code.
    ''' </summary>
    ''' <value>Identifier of the project code.</value>
    ''' <returns>Integer</returns>
    <ImportPropertyAttribute("ProjectId", "Calvefen.Vision.WinUI.Controls.RepositoryItemProjectLookUpEdit")>
    Public Property ProjectCode() As Integer
        Get
            Return GetProperty(_ProjectCodeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_ProjectCodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' CostCentre matters to PostByMethodValid only for a new record posting by CostCentre. On
    ''' existing records ValidCostCentre answers any rule pass with a warning.
    ''' </summary>
    Private Shared ReadOnly _CostCentreProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.CostCentre)
    ''' <summary>
    ''' Cost centre to be used if the job is being post by cost centre. This is not used if the job is being post by job group or by stage.
    ''' </summary>
    ''' <value>The id for the cost centre.</value>
    ''' <returns>Integer</returns>
    <IgnoreForUpdate(), ImportPropertyAttribute("CostCentreId", "Calvefen.Vision.WinUI.Controls.RepositoryItemCostCentreLookUpEdit")>
    Public Property CostCentre() As Integer
        Get
            Return GetProperty(_CostCentreProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_CostCentreProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' JobStage follows the same pattern as CostCentre: it is required only for new records posting
    ''' by Stage, and ValidJobStage warns on existing records. Its lookup editor comes from a
    ''' reporting controls namespace.
    ''' </summary>
    Private Shared ReadOnly _JobStageProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.JobStage)
    ''' <summary>
    ''' Stage to be used if the job is being post by stage. This is not used if the job is being post by cost centre or by job group.
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Integer</returns>
    <IgnoreForUpdate(), ImportPropertyAttribute("StageId", "Calvefen.Vision.WinUI.Reporting.Controls.RepositoryItemStageLookUpEdit")>
    Public Property JobStage() As Integer
        Get
            Return GetProperty(_JobStageProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_JobStageProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' AdvancedJob gates two things. AdvancedJobValid checks it against the licence and the
    ''' invoicing method, and while it is False CanWriteProperty refuses writes to
    ''' RetentionPolicyCode and Ceiling.
    ''' </summary>
    Private Shared ReadOnly _AdvancedJobProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.AdvancedJob)
    ''' <summary>
    ''' Identifies that this job is associated with the advanced job plan.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    <ImportPropertyAttribute("AdvancedJob")>
    Public Property AdvancedJob() As Boolean
        Get
            Return GetProperty(_AdvancedJobProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_AdvancedJobProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The Range runs from 0 to Integer.MaxValue, so only negative day counts are rejected.
    ''' </summary>
    Private Shared ReadOnly _DaysQuoteAppliesForProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.DaysQuoteAppliesFor)
    ''' <summary>
    ''' This identifies the number of days that pricing applies for this job.
    ''' </summary>
    ''' <value>Positive integer</value>
    ''' <returns>Integer</returns>
    ''' <remarks>This is used only when using the advanced job plan.</remarks>
    <Range(0, Integer.MaxValue), ImportPropertyAttribute("DaysQuoteAppliesFor")>
    Public Property DaysQuoteAppliesFor() As Integer
        Get
            Return GetProperty(_DaysQuoteAppliesForProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_DaysQuoteAppliesForProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' StartDate is the lower bound for both completion-date rules. A change to it reruns
    ''' ValidTargetDate through the dependent link, and new records start on Date.Today.
    ''' </summary>
    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(p) p.StartDate)
    ''' <summary>
    ''' Planned starting date for this job.
    ''' </summary>
    ''' <value>DateTime</value>
    ''' <returns>Date</returns>
    <Required(), RequiredForNew(), ImportPropertyAttribute("StartDate")>
    Public Property StartDate() As Date
        Get
            Return GetProperty(_StartDateProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_StartDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' A missing target date skips ValidTargetDate. New records default it to today, the same as
    ''' the start date, which passes the strict comparison.
    ''' </summary>
    Private Shared ReadOnly _TargetCompletionDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(p) p.TargetCompletionDate)
    ''' <summary>
    ''' Planned completion of this job.
    ''' </summary>
    ''' <value>DateTime</value>
    ''' <returns>Nullable(Of Date)</returns>
    <ImportPropertyAttribute("TargetCompletionDate")>
    Public Property TargetCompletionDate() As Date?
        Get
            Return GetProperty(_TargetCompletionDateProperty)
        End Get
        Set(ByVal value As Date?)
            SetProperty(_TargetCompletionDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' DataPortal_Create leaves this date as Nothing, so ValidActualCompletionDates checks it only
    ''' once a date is supplied.
    ''' </summary>
    Private Shared ReadOnly _ActualCompletionDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(p) p.ActualCompletionDate)
    ''' <summary>
    ''' Actual completion date of this Job.
    ''' </summary>
    ''' <value>DateTime</value>
    ''' <returns>Nullable(Of Date)</returns>
    <ImportPropertyAttribute("ActualCompletionDate")>
    Public Property ActualCompletionDate() As Date?
        Get
            Return GetProperty(_ActualCompletionDateProperty)
        End Get
        Set(ByVal value As Date?)
            SetProperty(_ActualCompletionDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' TaxCode keys the cached TaxCodeDetailInfo returned by TaxCodeDetails and is checked by
    ''' CommonRules.ValidTaxCode.
    ''' </summary>
    Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.TaxCode)
    ''' <summary>
    ''' Gets or sets the tax code applied for transactions.
    ''' </summary>
    ''' <value>Integer representing the ID of the Tax Code.</value>
    ''' <returns>Integer</returns>
    <ImportPropertyAttribute("TaxCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemTaxCodeLookUpEdit")>
    Public Property TaxCode() As Integer
        Get
            Return GetProperty(_TaxCodeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_TaxCodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The five markup percentages share one pattern: PositiveRange validation and a calculator
    ''' editor hint. No rule in this class ties them to other fields.
    ''' </summary>
    Private Shared ReadOnly _LabourMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.LabourMarkUp)
    ''' <summary>
    ''' Mark up percentage applied against all labour costs charged to the job
    ''' </summary>
    ''' <value>Decimal 0 - 100</value>
    ''' <returns>Decimal</returns>
    <PositiveRange(), ImportPropertyAttribute("LabourMarkUp", "Calvefen.Vision.WinUI.Controls.RepositoryMathCalcEdit")>
    Public Property LabourMarkUp() As Decimal
        Get
            Return GetProperty(_LabourMarkUpProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_LabourMarkUpProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _MaterialMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.MaterialMarkUp)
    ''' <summary>
    ''' Mark up percentage applied against all material cost charged to the job
    ''' </summary>
    ''' <value>Decimal 0 - 100</value>
    ''' <returns>Decimal</returns>
    <PositiveRange(), ImportPropertyAttribute("MaterialMarkUp", "Calvefen.Vision.WinUI.Controls.RepositoryMathCalcEdit")>
    Public Property MaterialMarkUp() As Decimal
        Get
            Return GetProperty(_MaterialMarkUpProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_MaterialMarkUpProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PurchaseMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.PurchaseMarkUp)
    ''' <summary>
    ''' Mark up percentage applied against all purchased items charged to the job
    ''' </summary>
    ''' <value>Decimal 0 - 100</value>
    ''' <returns>Decimal</returns>
    <PositiveRange(), ImportPropertyAttribute("PurchaseMarkUp", "Calvefen.Vision.WinUI.Controls.RepositoryMathCalcEdit")>
    Public Property PurchaseMarkUp() As Decimal
        Get
            Return GetProperty(_PurchaseMarkUpProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_PurchaseMarkUpProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SubContractMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.SubContractMarkUp)
    ''' <summary>
    ''' Mark up percentage applied against all subcontacted costs charged to the job
    ''' </summary>
    ''' <value>Decimal 0 - 100</value>
    ''' <returns>Decimal</returns>
    <PositiveRange(), ImportPropertyAttribute("SubContractMarkUp", "Calvefen.Vision.WinUI.Controls.RepositoryMathCalcEdit")>
    Public Property SubContractMarkUp() As Decimal
        Get
            Return GetProperty(_SubContractMarkUpProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_SubContractMarkUpProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _EquipmentMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.EquipmentMarkUp)
    ''' <summary>
    ''' Mark up percentage applied against all equipment cost charged to the job
    ''' </summary>
    ''' <value>Decimal 0 - 100</value>
    ''' <returns>Decimal</returns>
    <PositiveRange(), ImportPropertyAttribute("EquipmentMarkUp", "Calvefen.Vision.WinUI.Controls.RepositoryMathCalcEdit")>
    Public Property EquipmentMarkUp() As Decimal
        Get
            Return GetProperty(_EquipmentMarkUpProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_EquipmentMarkUpProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' ContractValue uses the same non-negative Range as Ceiling, with Decimal.MaxValue as the
    ''' upper bound.
    ''' </summary>
    Private Shared ReadOnly _ContractValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.ContractValue)
    ''' <summary>
    ''' The total contracted value of this Job.
    ''' </summary>
    ''' <value>Currency</value>
    ''' <returns>Decimal</returns>
    <Range(0, Decimal.MaxValue), ImportPropertyAttribute("ContractValue", "Calvefen.Vision.WinUI.Controls.RepositoryMathCalcEdit")>
    Public Property ContractValue() As Decimal
        Get
            Return GetProperty(_ContractValueProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_ContractValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Remarks and Notes both allow up to 32767 characters and carry WarnPossibleTruncation; apart
    ''' from the import name they differ only in attribute order.
    ''' </summary>
    Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Remarks)
    ''' <summary>
    ''' General remarks about this Job for reference purposes.  These remarks do not print on documents.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    <WarnPossibleTruncation(), StringLength(32767), ImportPropertyAttribute("Remarks")>
    Public Property Remarks() As String
        Get
            Return GetProperty(_RemarksProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_RemarksProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _notesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Notes)
    ''' <summary>
    ''' General notes that can be shown when certain transactions are posted against the job.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    <StringLength(32767), WarnPossibleTruncation(), ImportPropertyAttribute("Notes")>
    Public Property Notes() As String
        Get
            Return GetProperty(_notesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_notesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each read calls DetailInfoCache with the current CustomerCode, so ValidCustomer's repeated
    ''' reads each do a cache lookup rather than sharing one held copy.
    ''' </summary>
    Private ReadOnly Property CustomerDetails() As CustomerDetailInfo
        Get
            Return DetailInfoCache.GetCache().GetObject(Of CustomerDetailInfo)(CustomerCode)
        End Get
    End Property

    Private ReadOnly Property TaxCodeDetails() As Common.TaxCodeDetailInfo
        Get
            Return DetailInfoCache.GetCache().GetObject(Of Common.TaxCodeDetailInfo)(TaxCode)
        End Get
    End Property

    Private Shared ReadOnly _GroupDetails As PropertyInfo(Of JobGroupDetailInfo)
    ''' <summary>
    ''' GroupDetails is private, yet it implements IJobRules.GroupDetails, so IJobRules callers see
    ''' the cached group for the current JobGroupCode.
    ''' </summary>
    Private ReadOnly Property GroupDetails() As JobGroupDetailInfo Implements IJobRules.GroupDetails
        Get
            Return DetailInfoCache.GetCache().GetObject(Of JobGroupDetailInfo)(JobGroupCode)
        End Get
    End Property

    ''' <summary>
    ''' Three rules read this property: ValidateInvoicingMethod, RetentionPolicyChanged and
    ''' ValidateCeiling. An Id of 0 means no policy is selected, which RetentionPolicyChanged turns
    ''' into a zero ceiling.
    ''' </summary>
    Private ReadOnly Property RetentionPolicyDetails() As RetentionPolicyDetailInfo
        Get
            Return DetailInfoCache.GetCache().GetObject(Of RetentionPolicyDetailInfo)(RetentionPolicyCode)
        End Get
    End Property

    ''' <summary>
    ''' RetentionPolicyCode is writable only on advanced jobs. Its rules and JobInvoicingMethod's
    ''' rules rerun each other, and a change here also reruns the ceiling rule.
    ''' </summary>
    Private Shared ReadOnly _RetentionPolicyCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.RetentionPolicyCode)
    ''' <summary>
    ''' Identifies the retention policy to be used by the job.
    ''' </summary>
    ''' <value><c>integer</c>. Identifier of the Retention Policy to be used.</value>
    ''' <returns>Integer</returns>
    <ImportPropertyAttribute("RetentionPolicyId", "Calvefen.Vision.WinUI.Controls.RepositoryItemRetentionPolicyLookupEdit")>
    Public Property RetentionPolicyCode() As Integer Implements IJobRules.RetentionPolicyCode
        Get
            Return GetProperty(_RetentionPolicyCodeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_RetentionPolicyCodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Ceiling is both entered and rule-written. RetentionPolicyChanged copies the policy's ceiling
    ''' into it, and ValidateCeiling overwrites it unless the policy's ceiling is variable.
    ''' </summary>
    Private Shared ReadOnly _CeilingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Ceiling)
    ''' <summary>
    ''' Maximum amount to be retained.
    ''' </summary>
    ''' <value>Currency</value>
    ''' <returns>Decimal</returns>
    <Range(0, Decimal.MaxValue), ImportPropertyAttribute("Ceiling", "Calvefen.Vision.WinUI.Controls.RepositoryMathCalcEdit")>
    Public Property Ceiling() As Decimal
        Get
            Return GetProperty(_CeilingProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_CeilingProperty, value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' This is a Collection of Extended Properties, These are User definable fields.
    ''' </summary>
    ''' <value>Collection of Extended Properties</value>
    ''' <returns>ExtendedPropertyList</returns>
    Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(p) p.ExtendedProperties, "Extended Properties")
    ''' <summary>
    ''' The list has no setter and is loaded whole, keyed by the job Id on fetch and by 0 on create.
    ''' </summary>
    Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
        Get
            Return GetProperty(_ExtendedPropertiesProperty)
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether to stop new orders for this job.
    ''' </summary>
    ''' <value><c>true</c> if [stop orders]; otherwise, <c>false</c>.</value>
    ''' <returns>Boolean</returns>
    Private Shared ReadOnly _StopOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.StopOrders, "@Stop Orders")
    <ImportPropertyAttribute("@StopOrders"), RequiredForNew()>
    Public Property StopOrders() As Boolean
        Get
            Return GetProperty(_StopOrdersProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_StopOrdersProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether [stop estimates] for this Job.
    ''' </summary>
    ''' <value><c>true</c> if [stop estimates]; otherwise, <c>false</c>.</value>
    ''' <returns>Boolean</returns>
    Private Shared ReadOnly _StopEstimatesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.StopEstimates, "StopEstimates")
    <ImportPropertyAttribute("@StopEstimates"), RequiredForNew()>
    Public Property StopEstimates() As Boolean
        Get
            Return GetProperty(_StopEstimatesProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_StopEstimatesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether to stop or allow new invoices for this job.
    ''' </summary>
    ''' <value><c>true</c> if [stop invoices]; otherwise, <c>false</c>.</value>
    ''' <returns>Boolean</returns>
    Private Shared ReadOnly _StopInvoicesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.StopInvoices, "StopInvoices")
    <ImportPropertyAttribute("@StopInvoices"), RequiredForNew()>
    Public Property StopInvoices() As Boolean
        Get
            Return GetProperty(_StopInvoicesProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_StopInvoicesProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _StopCostsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.StopCosts, "StopCosts")
    ''' <summary>
    ''' Gets or sets a value indicating whether to stop new costs for this job.
    ''' </summary>
    ''' <value><c>true</c> if [stop costs]; otherwise, <c>false</c>.</value>
    ''' <returns>Boolean</returns>
    <ImportPropertyAttribute("@StopCosts"), RequiredForNew()>
    Public Property StopCosts() As Boolean
        Get
            Return GetProperty(_StopCostsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_StopCostsProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _HoldReasonProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.HoldReason)
    ''' <summary>
    ''' HoldReason is capped at 255 characters and is filled from the HoldReason column on fetch.
    ''' </summary>
    <ImportPropertyAttribute("@HoldReason"), StringLength(255)>
    Public Property HoldReason As String
        Get
            Return GetProperty(_HoldReasonProperty)
        End Get
        Set(value As String)
            SetProperty(_HoldReasonProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The AnalysisCode editor hint filters to active customer analysis codes, and
    ''' ValidCustomerAnalysisCode checks the id.
    ''' </summary>
    Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.AnalysisCode)
    ''' <summary>
    ''' Analysis code selected for this job.
    ''' </summary>
    ''' <value>Integer identifying the analysis code</value>
    ''' <returns>Integer</returns>
    <ImportPropertyAttribute("@AnalysisCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemAnalysisCodeLookUpEdit", "FilterBy", AnalysisCodeFilterType.CustomersActive)>
    Public Property AnalysisCode() As Integer
        Get
            Return GetProperty(_AnalysisCodeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_AnalysisCodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The sales representative id is checked by CommonRules.ValidSalesRepresentative.
    ''' </summary>
    Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SalesRepresentative)
    ''' <summary>
    ''' Default sales representative to be used for transactions
    ''' </summary>
    ''' <value>Integer representing the ID of the Sales Representative.</value>
    ''' <returns>Integer</returns>
    <ImportPropertyAttribute("@SalesRepresentativeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemSalesRepresentativeLookUpEdit")>
    Public Property SalesRepresentative() As Integer
        Get
            Return GetProperty(_SalesRepresentativeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SalesRepresentativeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' CanWriteProperty decides access before the base check. Code is writable only while it is
    ''' null or empty, and RetentionPolicyCode and Ceiling are refused on non-advanced jobs; every
    ''' other name falls through to the base.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        ' propertyName must not be Nothing, because Equals is called on it.
        If propertyName.Equals(_CodeProperty.Name) Then
            ' DataPortal_Fetch always sets Code with LoadProperty, which skips this check. After
            ' GetJob, Code is therefore never empty, and an import cannot change it.
            Return String.IsNullOrEmpty(Code)
        End If

        ' Returning False here overrides whatever the base class would allow for these two
        ' properties.
        If Not AdvancedJob Then
            If _RetentionPolicyCodeProperty.Name.Equals(propertyName) OrElse _CeilingProperty.Name.Equals(propertyName) Then
                Return False
            End If
        End If

        Return MyBase.CanWriteProperty(propertyName)
    End Function

#Region " Rules Validation "

    ''' <summary>
    ''' Adds the business rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        ' Base rules are added first. The rules below attach to single properties and run when
        ' that property, or a property linked to it, changes.
        MyBase.AddBusinessRules()

        ' The duplicate rule checks Code against the Code column of [jc].[Job] and names JobId as
        ' the id column.
        ValidationRules.AddRule(Of Object, NoDuplicatesAllowedArgs)(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_CodeProperty, "[jc].[Job]", "Code", "JobId"))

        ' AdvancedJobValid also reads JobInvoicingMethod, so the next line makes an
        ' invoicing-method change rerun it.
        ValidationRules.AddRule(AddressOf AdvancedJobValid, _AdvancedJobProperty)

        ' With this link, switching an advanced job to Fixed invoicing flags AdvancedJob
        ' immediately.
        ValidationRules.AddDependentProperty(_JobInvoicingMethodProperty, _AdvancedJobProperty)

        ' Priority 6 runs this rule after default-priority rules. The two links below rerun it
        ' when JobStage or CostCentre change, because it reads both for new records.
        ValidationRules.AddRule(AddressOf PostByMethodValid, _JobPostByMethodProperty, 6)
        ValidationRules.AddDependentProperty(_JobStageProperty, _JobPostByMethodProperty)
        ValidationRules.AddDependentProperty(_CostCentreProperty, _JobPostByMethodProperty)

        ' Each common rule below takes the id stored in one property; the checks themselves live
        ' in CommonRules.
        ValidationRules.AddRule(AddressOf CommonRules.ValidProject, _ProjectCodeProperty)

        ' ValidCustomer is defined in this class and can query the database for the credit check.
        ValidationRules.AddRule(AddressOf ValidCustomer, _CustomerCodeProperty)

        ValidationRules.AddRule(AddressOf CommonRules.ValidTaxCode, _TaxCodeProperty)

        ValidationRules.AddRule(AddressOf CommonRules.ValidJobPriority, _PriorityCodeProperty)

        ValidationRules.AddRule(AddressOf CommonRules.ValidJobSortCode, _SortCodeProperty)

        ValidationRules.AddRule(AddressOf CommonRules.ValidJobStatus, _StatusCodeProperty)

        ValidationRules.AddRule(AddressOf CommonRules.ValidJobGroup, _JobGroupCodeProperty)

        ValidationRules.AddRule(AddressOf ValidTargetDate, _TargetCompletionDateProperty)
        ' A later StartDate can break a target date that was valid before, so the target rule
        ' reruns when StartDate changes.
        ValidationRules.AddDependentProperty(_StartDateProperty, _TargetCompletionDateProperty)

        ' ActualCompletionDate has no link from StartDate, so its rule does not rerun when only
        ' StartDate changes.
        ValidationRules.AddRule(AddressOf ValidActualCompletionDates, _ActualCompletionDateProperty)

        ValidationRules.AddRule(AddressOf ValidateCeiling, _CeilingProperty)
        ' Changing the retention policy reruns ValidateCeiling, which then copies or range-checks
        ' the ceiling for the new policy.
        ValidationRules.AddDependentProperty(_RetentionPolicyCodeProperty, _CeilingProperty)

        ValidationRules.AddRule(AddressOf ValidateInvoicingMethod, _JobInvoicingMethodProperty)
        ValidationRules.AddRule(AddressOf RetentionPolicyChanged, _RetentionPolicyCodeProperty)
        ' The True argument links both ways, so either side reruns the other's rules. This lets a
        ' CostPlus job with a percentage policy be caught whichever field changed last.
        ValidationRules.AddDependentProperty(_JobInvoicingMethodProperty, _RetentionPolicyCodeProperty, True)

        ' Only applies to new records; the value is ignored for existing records
        ValidationRules.AddRule(AddressOf ValidCostCentre, _CostCentreProperty, 7)
        ' Priority 7 places both ignored-for-existing warnings after PostByMethodValid at priority
        ' 6.
        ValidationRules.AddRule(AddressOf ValidJobStage, _JobStageProperty, 7)

        ' ValidFolder touches the file system each time DocumentFolder is checked.
        ValidationRules.AddRule(AddressOf ValidFolder, _DocumentFolder)

        ValidationRules.AddRule(AddressOf CommonRules.ValidRetentionPolicy, _RetentionPolicyCodeProperty)
        ValidationRules.AddDependentProperty(_RetentionPolicyCodeProperty, _JobInvoicingMethodProperty)
        ValidationRules.AddRule(AddressOf CommonRules.ValidCustomerAnalysisCode, _AnalysisCodeProperty)
        ValidationRules.AddRule(AddressOf CommonRules.ValidSalesRepresentative, _SalesRepresentativeProperty)

    End Sub

    ''' <summary>
    ''' ChangeJobTemplateValues returns True for any input and changes nothing.
    ''' </summary>
    Private Shared Function ChangeJobTemplateValues(ByVal target As JobImport, ByVal e As RuleArgs) As Boolean

        Return True
    End Function
    ''' <summary>
    ''' ValidateInvoicingMethod has two independent failures. Example: CostPlus with policy Id 3
    ''' whose CeilingType is Percentage fails with the first message. The same job with policy Id 0
    ''' passes, because the Id test short-circuits before CeilingType is read.
    ''' </summary>
    Private Shared Function ValidateInvoicingMethod(ByVal target As JobImport, ByVal e As RuleArgs) As Boolean

        If target.JobInvoicingMethod = JobInvoicingMethod.CostPlus AndAlso _
             target.RetentionPolicyDetails.Id > 0 AndAlso _
             target.RetentionPolicyDetails.CeilingType = CeilingType.Percentage Then
            e.Description = String.Format("Percentage based retention policies can not be assigned to {0} invoicing method jobs.", JobInvoicingMethod.CostPlus.ToString.ToFriendlyName)
            e.Severity = RuleSeverity.Error
            Return False
        End If

        ' NotApplicable is rejected whatever the retention policy is.
        If target.JobInvoicingMethod = JobInvoicingMethod.NotApplicable Then
            e.Description = "Not Applicable  is not a valid option for JobInvoicingMethod for Job"
            e.Severity = RuleSeverity.Error
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' RetentionPolicyChanged does nothing unless RuleState is NoState. With no policy (Id 0) it
    ''' clears the ceiling, an invalid policy is an error, and a valid one copies its ceiling in.
    ''' Example: a valid policy with Ceiling 500 sets Ceiling to 500.
    ''' </summary>
    Private Shared Function RetentionPolicyChanged(ByVal target As JobImport, ByVal e As RuleArgs) As Boolean

        If target.RuleState <> Validation.ValidationRuleState.NoState Then
            Return True
        End If

        If target.RetentionPolicyDetails.Id = 0 Then
            ' BypassPropertyChecks lets the rule write Ceiling even on a non-advanced job, where
            ' CanWriteProperty would refuse the write.
            Using target.BypassPropertyChecks
                target.Ceiling = 0
            End Using
            Return True
        ElseIf Not target.RetentionPolicyDetails.IsValid Then
            e.Description = "Retention policy is not valid"
            e.Severity = RuleSeverity.Error
            Return False
        ElseIf target.RetentionPolicyDetails.IsValid Then
            Using target.BypassPropertyChecks
                target.Ceiling = target.RetentionPolicyDetails.Ceiling
            End Using
        End If

        Return True
    End Function

    ''' <summary>
    ''' ValidateCeiling branches on the policy's ceiling type. None forces 0, a fixed Percentage or
    ''' Value ceiling is copied from the policy, and a variable one is only range-checked. Any other
    ''' CeilingType value falls through and returns True.
    ''' </summary>
    Private Shared Function ValidateCeiling(ByVal target As JobImport, ByVal e As RuleArgs) As Boolean

        Select Case target.RetentionPolicyDetails.CeilingType
            Case CeilingType.None
                Using target.BypassPropertyChecks
                    target.Ceiling = 0
                End Using

            Case CeilingType.Percentage
                If target.RetentionPolicyDetails.IsVariableCeiling Then
                    ' Both bounds are inclusive and both comparisons are evaluated. Example: 120
                    ' fails, while 0 and 100 pass.
                    If target.Ceiling >= 0 And target.Ceiling <= 100 Then
                        ' good to go
                    Else
                        e.Description = "Ceiling must be a percentage between 0 and 100 inclusive."
                        e.Severity = RuleSeverity.Error
                        Return False
                    End If
                Else
                    ' A fixed ceiling ignores any imported value: whatever was entered is replaced
                    ' by the policy's ceiling.
                    Using target.BypassPropertyChecks
                        target.Ceiling = target.RetentionPolicyDetails.Ceiling
                    End Using
                End If

            Case CeilingType.Value
                If target.RetentionPolicyDetails.IsVariableCeiling Then
                    ' A variable value ceiling accepts any non-negative amount with no upper
                    ' limit.
                    If target.Ceiling >= 0 Then
                        ' good to go
                    Else
                        e.Description = "Ceiling must be positive."
                        e.Severity = RuleSeverity.Error
                        Return False
                    End If
                Else
                    Using target.BypassPropertyChecks
                        target.Ceiling = target.RetentionPolicyDetails.Ceiling
                    End Using
                End If
        End Select

        Return True
    End Function
    ''' <summary>
    ''' ValidCostCentre always passes for new records. For an existing record it returns a Warning
    ''' when RuleState is NoState; in CSLA a Warning does not make the object invalid, so the import
    ''' can still go ahead.
    ''' </summary>
    Private Shared Function ValidCostCentre(ByVal target As JobImport, ByVal e As RuleArgs) As Boolean

        If Not target.IsNew AndAlso target.RuleState = Validation.ValidationRuleState.NoState Then
            e.Severity = RuleSeverity.Warning
            e.Description = "Cost Centre is ignored for existing records."
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' ValidJobStage follows the same pattern as ValidCostCentre, for JobStage.
    ''' </summary>
    Private Shared Function ValidJobStage(ByVal target As JobImport, ByVal e As RuleArgs) As Boolean

        If Not target.IsNew AndAlso target.RuleState = Validation.ValidationRuleState.NoState Then
            e.Severity = RuleSeverity.Warning
            e.Description = "Job Stage is ignored for existing records."
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The comparison is strict, so a target date equal to StartDate passes even though the message
    ''' asks for a later date. Example: one day before the start fails, the same day passes. No
    ''' severity is set, so the RuleArgs default applies.
    ''' </summary>
    Private Shared Function ValidTargetDate(ByVal target As JobImport, ByVal e As RuleArgs) As Boolean
        If target.TargetCompletionDate.HasValue AndAlso target.TargetCompletionDate < target.StartDate Then
            e.Description = "Target Completion date must be later than the start date"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' This is the same strict check as ValidTargetDate, applied to the actual completion date, and
    ''' a missing date skips it.
    ''' </summary>
    Private Shared Function ValidActualCompletionDates(ByVal target As JobImport, ByVal e As RuleArgs) As Boolean
        If target.ActualCompletionDate.HasValue AndAlso target.ActualCompletionDate < target.StartDate Then
            e.Description = "Actual Completion date must be later than the start date"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Empty or whitespace-only paths pass. Otherwise only the parent of the path must exist: for
    ''' C:\Jobs\J100 the rule checks C:\Jobs. A root path yields no parent, so Directory.Exists gets
    ''' Nothing and the rule reports that the directory does not exist.
    ''' </summary>
    Private Shared Function ValidFolder(ByVal target As JobImport, ByVal e As RuleArgs) As Boolean
        Try
            If target.DocumentFolder.ToString.Trim = String.Empty Then
                Return True
            End If

            If Not Directory.Exists(Path.GetDirectoryName(target.DocumentFolder)) Then
                e.Description = "This directory does not exist"
                Return False
            End If

        Catch ex As System.Exception
            e.Description = String.Format("This directory is not valid : {0}", ex.Message)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' validating the advanced job property against the licensing and related property values.
    ''' </summary>
    Private Shared Function AdvancedJobValid(ByVal target As JobImport, ByVal e As RuleArgs) As Boolean
        ' This reads the current module rights at rule time, and jobs not flagged as advanced
        ' always pass.
        If Not Licensing.LicenseRights.ModuleRights.HasAdvancedJobs AndAlso target.AdvancedJob Then
            e.Description = "Cannot have a job flagged for advanced jobs when you are not licensed to use advanced jobs"
            Return False
        End If


        ' An advanced job cannot use Fixed invoicing. Because of the link from JobInvoicingMethod,
        ' this also fires when the method changes.
        If target.JobInvoicingMethod = JobInvoicingMethod.Fixed AndAlso target.AdvancedJob Then
            e.Description = "Cannot have a job flagged for advanced jobs when invoicing method is Fixed"
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' validating the post by method  job property against the licensing and related property values.
    ''' </summary>
    Private Shared Function PostByMethodValid(ByVal target As JobImport, ByVal e As RuleArgs) As Boolean
        ' Without the advanced jobs licence, JobGroup is the only allowed method. Because of the
        ' ElseIf, the job-defaults check is skipped when this message is reported. Methods ordered
        ' below Job Group (unset) are not checked against AvailablePostByMethods.
        If Not Licensing.LicenseRights.ModuleRights.HasAdvancedJobs AndAlso target.JobPostByMethod <> JobPostByMethod.JobGroup Then
            ' Example: without the licence, a job set to Stage gets the licence message naming
            ' Stage.
            e.Description = String.Format("Cannot have a job flagged for posting by {0} when you are not licensed to use advanced jobs. Post by Job Group is the only option.", target.JobPostByMethod.ToString("g").ToFriendlyName())
            Return False
        ElseIf target.JobPostByMethod > 0 AndAlso Not target.Defaults.JC.AvailablePostByMethods.Contains(target.JobPostByMethod) Then
            e.Description = String.Format("Cannot have a job flagged for posting by {0} when job defaults does not allow this method.", target.JobPostByMethod.ToString("g").ToFriendlyName())
            Return False
        End If

        ' The new-record checks run only after the earlier checks pass. A Stage job with JobStage
        ' 0, or a CostCentre job with CostCentre 0, fails; existing records skip this, matching
        ' the ignored-for-existing warnings.
        If target.IsNew Then
            If target.JobPostByMethod = JobPostByMethod.Stage AndAlso target.JobStage = 0 Then
                e.Description = String.Format("New record cannot have a job flagged for posting by {0} when no stages have been selected.", target.JobPostByMethod.ToString("g").ToFriendlyName())
                Return False
            End If

            If target.JobPostByMethod = JobPostByMethod.CostCentre AndAlso target.CostCentre = 0 Then
                e.Description = String.Format("New record cannot have a job flagged for posting by {0} when no cost centre have been selected.", target.JobPostByMethod.ToString("g").ToFriendlyName())
                Return False
            End If
        End If



        Return True
    End Function

    ''' <summary>
    ''' Given a JobImport object and a RuleArgs object, verifies that the customer
    ''' ID value exists and is valid.
    ''' </summary>
    ''' <param name="target">JobImport object</param>
    ''' <param name="e">RuleArgs object</param>
    ''' <returns>True/False</returns>
    ''' <remarks>Used to check rules.</remarks>
    Public Shared Function ValidCustomer(ByVal target As JobImport, ByVal e As RuleArgs) As Boolean

        ' The customer checks apply only when a customer is chosen, in this order: exists, active,
        ' not prospective, then credit. The first failure sets the message and returns.
        If target.CustomerDetails.Id > 0 Then
            If Not target.CustomerDetails.IsValid Then
                e.Description = "Customer does not exist"
                Return False
            End If
            If Not target.CustomerDetails.Active Then
                e.Description = "Customer must be active"
                Return False
            End If
            If target.CustomerDetails.IsProspective Then
                e.Description = "Jobs with prospective customer are not valid"
                Return False
            End If
            If target.CustomerDetails.CreditLimit > 0 Then
                ' The query sums ForeignOutstanding from [trn].[PostDR] for this customer. Fixed
                ' names are formatted in, and the id is passed as a parameter.
                Const CommandText As String = "SELECT SUM({0}) FROM {1} WHERE {2} = @CustomerId"
                Dim balance As Decimal = ScalarCommand.Execute(Of Decimal)(String.Format(CommandText, "ForeignOutstanding", "[trn].[PostDR]", "CustomerId"), "@CustomerId", target.CustomerDetails.Id)

                ' Example: a limit of 1000 with 1200 outstanding fails, while a balance equal to
                ' the limit passes. A credit limit of 0 skips the query entirely.
                If balance > target.CustomerDetails.CreditLimit Then
                    ' Users allowed to process over the credit limit get a Warning instead of an
                    ' Error.
                    If Debtors.Transaction.SalesTransactionExtendedSecurity.CanProcessOverCreditLimit Then
                        e.Severity = RuleSeverity.Warning
                    Else
                        e.Severity = RuleSeverity.Error
                    End If
                    e.Description = "Customer has exceeded credit limit!"
                    Return False
                End If
            End If
        End If
        ' The job-hold flag is read outside the Id test, so it is checked even when CustomerCode
        ' is 0.
        If target.CustomerDetails.StopJobs Then
            e.Severity = RuleSeverity.Error
            e.Description = "Customer is on job hold!"
            Return False
        End If

        Return True
    End Function

#End Region

#Region " Criteria "

    ''' <summary>
    ''' Retrieves a job record based on job Code
    ''' </summary>
    ''' <param name="Code">The job Code.</param>
    ''' <remarks>
    ''' The selection criteria consists of one parameter (code)
    ''' that is specified as a SingleCriteria object.
    ''' </remarks>
    Public Shared Function GetJob(Code As String) As JobImport
        ' GetJob always returns an object: a code with no matching row yields a new job with
        ' defaults and that code.
        Return DataPortal.Fetch(Of JobImport)(New SingleCriteria(Of JobImport, String)(Code))
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' DataPortal_Fetch reads from [jc].[JobExport] matched on Code through a parameter, and only
    ''' the first row returned is used.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of JobImport, String))
        ' The Using blocks dispose the connection manager, command and reader when loading ends,
        ' including on error.
        Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = manager.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Code", "[jc].[JobExport]", "Code")
                cmd.Parameters.AddWithValue("@Code", criteria.Value)

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    If dr.Read() Then
                        With dr
                            ' Id must be loaded first, because the extended-property list below is
                            ' fetched with it.
                            LoadProperty(_IdProperty, .GetInteger("JobId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                            LoadProperty(_RemarksProperty, .GetString("Remarks"))
                            LoadProperty(_notesProperty, .GetString("Notes"))
                            LoadProperty(_SortCodeProperty, .GetInteger("SortCodeId"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_JobGroupCodeProperty, .GetInteger("JobGroupId"))
                            LoadProperty(_DocumentFolder, .GetString("DocumentFolder"))
                            LoadProperty(_CustomerCodeProperty, .GetInteger("CustomerId"))
                            LoadProperty(_CustomerOrderNumberProperty, .GetString("CustomerOrderNumber"))
                            LoadProperty(_PriorityCodeProperty, .GetInteger("PriorityId"))
                            LoadProperty(_StatusCodeProperty, .GetInteger("StatusId"))
                            ' The method columns hold integer ids that are loaded into the
                            ' enum-typed properties.
                            LoadProperty(_JobPostByMethodProperty, .GetInteger("JobPostByMethodId"))
                            LoadProperty(_JobInvoicingMethodProperty, .GetInteger("JobInvoicingMethodId"))
                            LoadProperty(_ProjectCodeProperty, .GetInteger("ProjectId"))
                            LoadProperty(_AdvancedJobProperty, .GetBoolean("AdvancedJob"))
                            LoadProperty(_DaysQuoteAppliesForProperty, .GetInteger("DaysQuoteAppliesFor"))
                            LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
                            LoadProperty(_TargetCompletionDateProperty, .GetNullableDateTime("TargetCompletionDate"))
                            LoadProperty(_ActualCompletionDateProperty, .GetNullableDateTime("ActualCompletionDate"))
                            LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                            LoadProperty(_LabourMarkUpProperty, .GetDecimal("LabourMarkUp"))
                            LoadProperty(_MaterialMarkUpProperty, .GetDecimal("MaterialMarkUp"))
                            LoadProperty(_PurchaseMarkUpProperty, .GetDecimal("PurchaseMarkUp"))
                            LoadProperty(_SubContractMarkUpProperty, .GetDecimal("SubContractMarkUp"))
                            LoadProperty(_EquipmentMarkUpProperty, .GetDecimal("EquipmentMarkUp"))
                            LoadProperty(_ContractValueProperty, .GetDecimal("ContractValue"))
                            LoadProperty(_RetentionPolicyCodeProperty, .GetInteger("RetentionPolicyId"))
                            LoadProperty(_CeilingProperty, .GetDecimal("Ceiling"))
                            ' This uses the Id loaded above, under the 'Job' key.
                            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList("Job", Id))
                            LoadProperty(_StopOrdersProperty, .GetBoolean("StopOrders"))
                            LoadProperty(_StopEstimatesProperty, .GetBoolean("StopEstimates"))
                            LoadProperty(_StopInvoicesProperty, .GetBoolean("StopInvoices"))
                            LoadProperty(_StopCostsProperty, .GetBoolean("StopCosts"))
                            LoadProperty(_HoldReasonProperty, dr.GetString("HoldReason"))
                            LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                            LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                            ' The audit fields are assigned directly instead of through
                            ' LoadProperty, so they are not registered properties of this class.
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                        End With
                    Else
                        ' probably a new record, call DataPortal_Create
                        DataPortal_Create()
                        ' Code is stored after the defaults are applied, and LoadProperty skips
                        ' the write check.
                        LoadProperty(_CodeProperty, criteria.Value)
                        ' LoadProperty runs no rules, so CheckRules is needed for the new row to
                        ' report broken rules. The branch for a found row does not call it.
                        CheckRules()
                    End If
                End Using
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' DataPortal_Create sets defaults for a new job, runs the base create, then marks the object
    ''' new. DataPortal_Fetch calls it when no row matches, so the new-record rules apply to
    ''' unmatched codes.
    ''' </summary>
    Private Overloads Sub DataPortal_Create()
        ' GetNextId supplies the Id before any row exists for the job.
        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_ActiveProperty, True)
        LoadProperty(_StartDateProperty, Date.Today)
        ' The target date starts equal to the start date, which passes ValidTargetDate's strict
        ' comparison.
        LoadProperty(_TargetCompletionDateProperty, Date.Today)
        LoadProperty(_ActualCompletionDateProperty, Nothing)
        LoadProperty(_JobInvoicingMethodProperty, JobInvoicingMethod.CostPlus)
        ' With exactly one available method it is preselected. With none or several, the property
        ' keeps its default value and PostByMethodValid judges it.
        If Defaults.JC.AvailablePostByMethods.Count = 1 Then
            LoadProperty(_JobPostByMethodProperty, Defaults.JC.AvailablePostByMethods.First)
        End If

        ' Extended properties are loaded with parent id 0 rather than the Id just assigned.
        LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList("Job", 0))

        MyBase.DataPortal_Create()

        ' MarkNew sets IsNew, which the cost-centre, stage and post-by-method rules check.
        MarkNew()
    End Sub

#End Region

End Class
End Namespace
