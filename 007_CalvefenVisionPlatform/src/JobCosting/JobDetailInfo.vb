Option Strict On
Option Explicit On

Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.AttachedObject
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Validation
Imports Calvefen.Vision.Platform.Core.Settings
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.PricingEngine
Imports Calvefen.Vision.Platform.Core.Workflow
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Inventory
Imports System.Transactions

Namespace JobCosting
    ''' <summary>
    ''' Stores Job Detail Info
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class JobDetailInfo
        Inherits CalvefenReadOnlyBase(Of JobDetailInfo)

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Private Shared ReadOnly _LabourMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LabourMarkUp)
        Private Shared ReadOnly _MaterialMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MaterialMarkUp)
        Private Shared ReadOnly _PurchasesMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PurchasesMarkUp)
        Private Shared ReadOnly _SubContractMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SubContractMarkUp)
        Private Shared ReadOnly _EquipmentMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.EquipmentMarkUp)
        Private Shared ReadOnly _DaysQuoteAppliesForProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DaysQuoteAppliesFor)
        Private Shared ReadOnly _AdvancedJobProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AdvancedJob)
        Private Shared ReadOnly _StopOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopOrders)
        Private Shared ReadOnly _StopEstimatesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopEstimates)
        Private Shared ReadOnly _StopInvoicesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopInvoices)
        Private Shared ReadOnly _StopCostsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopCosts)
        Private Shared ReadOnly _CustomerIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CustomerId)
        Private Shared ReadOnly _HoldReasonProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.HoldReason)
        Private Shared ReadOnly _CustomerDetailsProperty As PropertyInfo(Of CustomerDetailInfo) = RegisterProperty(Of CustomerDetailInfo)(Function(c) c.CustomerDetails)
        Private Shared ReadOnly _PostingMethodProperty As PropertyInfo(Of JobPostByMethod) = RegisterProperty(Of JobPostByMethod)(Function(c) c.PostingMethod)
        Private Shared ReadOnly _JobInvoicingMethodProperty As PropertyInfo(Of JobInvoicingMethod) = RegisterProperty(Of JobInvoicingMethod)(Function(c) c.JobInvoicingMethod)
        Private Shared ReadOnly _GroupIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.GroupId)
        Private Shared ReadOnly _GroupDetailsProperty As PropertyInfo(Of JobGroupDetailInfo) = RegisterProperty(Of JobGroupDetailInfo)(Function(c) c.GroupDetails)
        Private Shared ReadOnly _ProjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProjectId)
        Private Shared ReadOnly _StatusIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StatusId)
        Private Shared ReadOnly _ProjectDetailsProperty As PropertyInfo(Of ProjectDetailInfo) = RegisterProperty(Of ProjectDetailInfo)(Function(c) c.ProjectDetails)
        Private Shared ReadOnly _NotesPresentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.NotesPresent)
        Private Shared ReadOnly _RemindersPresentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.RemindersPresent)
        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
        Private Shared ReadOnly _CostCentresProperty As PropertyInfo(Of JobCostCentreDetailInfoList) = RegisterProperty(Of JobCostCentreDetailInfoList)(Function(c) c.CostCentres)
        Private Shared ReadOnly _StagesProperty As PropertyInfo(Of JobStageDetailInfoList) = RegisterProperty(Of JobStageDetailInfoList)(Function(c) c.Stages)
        Private Shared ReadOnly _TaxCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCodeId)
        Private Shared ReadOnly _TaxCodeDetailsProperty As PropertyInfo(Of TaxCodeDetailInfo) = RegisterProperty(Of TaxCodeDetailInfo)(Function(c) c.TaxCodeDetails)
        Private Shared ReadOnly _RetentionPolicyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RetentionPolicyId)
        Private Shared ReadOnly _RetentionPolicyProperty As PropertyInfo(Of RetentionPolicyDetailInfo) = RegisterProperty(Of RetentionPolicyDetailInfo)(Function(c) c.RetentionPolicy)
        Private Shared ReadOnly _RetentionToDateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RetentionToDate)
        Private Shared ReadOnly _ChargeToDateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ChargeToDate)
        Private Shared ReadOnly _CostToDateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CostToDate)
        Private Shared ReadOnly _RetentionCommittedToDateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RetentionCommittedToDate)
        Private Shared ReadOnly _TotalEstimateChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.TotalEstimateCharge)
        Private Shared ReadOnly _RetentionCeilingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RetentionCeiling)
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
        Private Shared ReadOnly _ContractsProperty As PropertyInfo(Of JobContractDetailInfoList) = RegisterProperty(Of JobContractDetailInfoList)(Function(c) c.Contracts)

        ''' <summary>
        ''' Gets the Identifier of the Job
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets a unique code used to identify the job
        ''' </summary>
        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the short desciption of the job
        ''' </summary>
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the extended description of the Job
        ''' </summary>
        Public ReadOnly Property ExtendedDescription As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets th eflag determining whether or not the job is active
        ''' </summary>
        Public ReadOnly Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the mark up percentage for costed and charged time
        ''' </summary>
        Public ReadOnly Property LabourMarkUp As Decimal
            Get
                Return GetProperty(_LabourMarkUpProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the mark up applied to materials
        ''' </summary>
        Public ReadOnly Property MaterialMarkUp As Decimal
            Get
                Return GetProperty(_MaterialMarkUpProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the amount of mark up applied to cost categories relating to purchases
        ''' </summary>
        Public ReadOnly Property PurchasesMarkUp As Decimal
            Get
                Return GetProperty(_PurchasesMarkUpProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the mark up applied to cost categories relating to subcontract labour
        ''' </summary>
        Public ReadOnly Property SubContractMarkUp As Decimal
            Get
                Return GetProperty(_SubContractMarkUpProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the markup applied to cost categories relating to equipment costs
        ''' </summary>
        Public ReadOnly Property EquipmentMarkUp As Decimal
            Get
                Return GetProperty(_EquipmentMarkUpProperty)
            End Get
        End Property

        ''' <summary>
        ''' Get the number of days quotes applied for the job
        ''' </summary>
        Public ReadOnly Property DaysQuoteAppliesFor As Integer
            Get
                Return GetProperty(_DaysQuoteAppliesForProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the flag determining whether or not the job is an advanced job.
        ''' </summary>
        Public ReadOnly Property AdvancedJob As Boolean
            Get
                Return GetProperty(_AdvancedJobProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the flag determining whether or not the job is stopped for orders
        ''' </summary>
        Public ReadOnly Property StopOrders As Boolean
            Get
                Return GetProperty(_StopOrdersProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the flag determining whether or not the job is stopped for estimates
        ''' </summary>
        Public ReadOnly Property StopEstimates As Boolean
            Get
                Return GetProperty(_StopEstimatesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the flag determining whether or not the job is stopped for invoices
        ''' </summary>
        Public ReadOnly Property StopInvoices As Boolean
            Get
                Return GetProperty(_StopInvoicesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the flag detrermining whether or not the job is stopped for costs
        ''' </summary>
        Public ReadOnly Property StopCosts As Boolean
            Get
                Return GetProperty(_StopCostsProperty)
            End Get
        End Property

        ''' <summary>
        ''' The default customer to apply when posting charges are generated
        ''' </summary>
        Private ReadOnly Property CustomerId As Integer
            Get
                Return GetProperty(_CustomerIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the reason for the heold on the job
        ''' </summary>
        Public ReadOnly Property HoldReason As String
            Get
                Return GetProperty(_HoldReasonProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the data transfer object containing the detailed information for the defualt customer of the job
        ''' </summary>
        Public ReadOnly Property CustomerDetails As CustomerDetailInfo
            Get
                ' The value is loaded on first read and kept for the object's lifetime, so the
                ' customer lookup runs once per instance and only if the property is used. The
                ' other detail and list properties below follow the same pattern.
                If Not FieldManager.FieldExists(_CustomerDetailsProperty) Then
                    LoadProperty(_CustomerDetailsProperty, CustomerDetailInfo.GetObject(CustomerId))
                End If
                Return GetProperty(_CustomerDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Posting method for the Job.
        ''' </summary>
        Public ReadOnly Property PostingMethod As JobPostByMethod
            Get
                Return GetProperty(_PostingMethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the enumerated value determining when invoices for the job will be created
        ''' </summary>
        Public ReadOnly Property JobInvoicingMethod As JobInvoicingMethod
            Get
                Return GetProperty(_JobInvoicingMethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Identifier of the Job Group
        ''' </summary>
        Public ReadOnly Property GroupId As Integer
            Get
                Return GetProperty(_GroupIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Job Group Detail object suqeezed out of the database
        ''' </summary>
        Public ReadOnly Property GroupDetails As JobGroupDetailInfo
            Get
                If Not FieldManager.FieldExists(_GroupDetailsProperty) Then
                    LoadProperty(_GroupDetailsProperty, JobGroupDetailInfo.GetObject(GroupId))
                End If
                Return GetProperty(_GroupDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Identifier of the Project object for the Project Job relationship.
        ''' </summary>
        Public ReadOnly Property ProjectId As Integer
            Get
                Return GetProperty(_ProjectIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the identifier of the Project Status Work Flow Value
        ''' </summary>
        Public ReadOnly Property StatusId As Integer
            Get
                Return GetProperty(_StatusIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the data transfer object containing the project information for the parent Project.
        ''' </summary>
        Public ReadOnly Property ProjectDetails As ProjectDetailInfo
            Get
                If Not FieldManager.FieldExists(_ProjectDetailsProperty) Then
                    LoadProperty(_ProjectDetailsProperty, ProjectDetailInfo.GetObject(ProjectId))
                End If
                Return GetProperty(_ProjectDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the flag determining whether or not notes have been placed for the Job
        ''' </summary>
        Public ReadOnly Property NotesPresent As Boolean
            Get
                Return GetProperty(_NotesPresentProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the flags determining whether or not any reminders have been set for the Job
        ''' </summary>
        Public ReadOnly Property RemindersPresent As Boolean
            Get
                Return GetProperty(_RemindersPresentProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the remarks available for the Job
        ''' </summary>
        Public ReadOnly Property Remarks As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the collection of cost centres attached to the Job
        ''' </summary>
        Public ReadOnly Property CostCentres As JobCostCentreDetailInfoList
            Get
                If Not FieldManager.FieldExists(_CostCentresProperty) Then
                    LoadProperty(_CostCentresProperty, JobCostCentreDetailInfoList.GetList(Id))
                End If
                Return GetProperty(_CostCentresProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the collection of Job Stages
        ''' </summary>
        Public ReadOnly Property Stages As JobStageDetailInfoList
            Get
                If Not FieldManager.FieldExists(_StagesProperty) Then
                    LoadProperty(_StagesProperty, JobStageDetailInfoList.GetList(Id))
                End If
                Return GetProperty(_StagesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Identifier of the Tax Code object to use when calculating tax during the generation 
        ''' of invoice charges to the customer.
        ''' </summary>
        Private ReadOnly Property TaxCodeId As Integer
            Get
                Return GetProperty(_TaxCodeIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the data transfer object containing information for the Tax Code to apply on post charges
        ''' to the customer
        ''' </summary>
        Public ReadOnly Property TaxCodeDetails As TaxCodeDetailInfo
            Get
                If Not FieldManager.FieldExists(_TaxCodeDetailsProperty) Then
                    LoadProperty(_TaxCodeDetailsProperty, TaxCodeDetailInfo.GetObject(TaxCodeId))
                End If
                Return GetProperty(_TaxCodeDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Identifier of the Retention Policy 
        ''' </summary>
        Private ReadOnly Property RetentionPolicyId As Integer
            Get
                Return GetProperty(_RetentionPolicyIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Data transfer object containing a detailed information for the retention policy.
        ''' </summary>
        Public ReadOnly Property RetentionPolicy As RetentionPolicyDetailInfo
            Get
                If Not FieldManager.FieldExists(_RetentionPolicyProperty) Then
                    LoadProperty(_RetentionPolicyProperty, RetentionPolicyDetailInfo.GetObject(RetentionPolicyId))
                End If
                Return GetProperty(_RetentionPolicyProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the value of billings on account to the Job which, at this point in time, still need to be 
        ''' collected back from the customer
        ''' </summary>
        Public ReadOnly Property OutstandingCharges As Decimal
            Get
                ' Invoicing methods other than the three below leave the result at 0. Every read
                ' runs a query; nothing is cached.
                Dim returnValue As Decimal = 0
                Select Case JobInvoicingMethod
                    Case JobInvoicingMethod.Fixed
                        'Invoice Total minus invoices to date
                        Dim contractValue As Decimal = ScalarCommand.Execute(Of Decimal)( _
                            String.Format("SELECT {0} FROM {1} WHERE {2} = @JobId", "ContractValue", "[jc].[Job]", "JobId"), _
                            "@JobId", Id)
                        ' The result is floored at zero so that over-invoicing never shows as a
                        ' negative balance. Example: contract 10,000 with 7,500 invoiced gives
                        ' 2,500; with 10,500 invoiced it gives 0. ContractValue is read live,
                        ' while InvoicedToDate comes from the totals captured at fetch.
                        returnValue = If(contractValue - InvoicedToDate < 0, 0, contractValue - InvoicedToDate)
                    Case JobInvoicingMethod.Estimate
                        'Posted Estimates minus amounts invoiced to date.
                        Dim estimatedCharges As Decimal = ScalarCommand.Execute(Of Decimal)( _
                             "SELECT SUM(Outstanding * UnitCharge) FROM [jc].[JobEstimateLine] JEL " & _
                             "INNER JOIN [jc].[JobEstimate] JE ON JE.JobEstimateId = JEL.JobEstimateId " & _
                             "AND JE.JobEstimateStatusId = @JobEstimateStatusId AND JE.JobId = @JobId", _
                             New Dictionary(Of String, Object) From {{"@JobId", Id},
                             {"@JobEstimateStatusId", Convert.ToInt32(JobEstimateStatus.Accepted)}})
                        ' This uses the same floor as the fixed branch, applied to posted estimate
                        ' lines valued at outstanding quantity times unit charge. Example: 3
                        ' outstanding at 50.00 with 100.00 invoiced gives 50.00.
                        returnValue = If(estimatedCharges - InvoicedToDate < 0, 0, estimatedCharges - InvoicedToDate)
                    Case JobInvoicingMethod.CostPlus
                        ' EstimatedCharge is cast to a wide decimal before dividing by Quantity so
                        ' that the per-unit charge keeps its fraction. Example: 100 over 3 units
                        ' with 2 outstanding gives about 66.67. Only rows with outstanding
                        ' quantity are summed.
                        Dim outstandingCosts As Decimal = ScalarCommand.Execute(Of Decimal)( _
                            "SELECT SUM(Outstanding * (CAST(EstimatedCharge AS DECIMAL(35,15)) / Quantity)) FROM [trn].[PostJC]" & _
                            " WHERE JobId = @JobId AND Outstanding <> 0", "@JobId", Id)
                        ' Unlike the other two branches, this result is not floored at zero and
                        ' does not subtract InvoicedToDate.
                        returnValue = outstandingCosts
                End Select
                Return returnValue
            End Get
        End Property

        ''' <summary>
        ''' Totals the value of costs which have been charged to the Job but oustanding to the customer. Charges
        ''' are generated on a cost categorised basis and can be generated via individual costs or costing jurnals.
        ''' </summary>
        Public ReadOnly Property OutstandingCosts As Decimal
            Get
                ' Each posting contributes its net amount less the part already offset, in
                ' proportion to quantity and rounded to the base currency's decimals. Example: net
                ' 300.00 over quantity 10 with 4 offset gives 300 - 30 × 4 = 180.00. Postings with
                ' zero quantity contribute 0, which keeps the division away from zero. Offsets are
                ' summed per TransactionId2 first, so each posting joins at most one offset row
                ' and is never counted twice. The currency join expects exactly one row with
                ' IsBase = 1, since each matching row repeats every posting in the sum.
                Return ScalarCommand.Execute(Of Decimal)( _
                           "SELECT SUM(IIF(P.Quantity = 0, CONVERT(MONEY,0), P.Debit-P.Credit-ROUND((P.Debit-P.Credit)/P.Quantity * ISNULL(OFS.OffsetQuantity,0),C.Decimals)))
                                                    FROM [trn].[PostJC] P
                                                    LEFT OUTER JOIN (SELECT TransactionId2, SUM(Quantity) AS OffsetQuantity FROM [jc].[Offset] GROUP BY TransactionId2) AS OFS ON OFS.TransactionId2 = P.TransactionId
                                                    INNER JOIN [gl].[Currency] C ON C.IsBase = 1
                                                    WHERE JobId = @JobId AND Outstanding <> 0", "@JobId", Id)
            End Get
        End Property

        ''' <summary>
        ''' Gets the total of actual costs recorded against the Job. 'Actual' cost refers to those costs
        ''' which represent some form of expenditure actually occuring as opposed to internal apportionment costs.
        ''' </summary>
        Public ReadOnly Property TotalActualCosts As Decimal
            Get
                ' Like CostToDate, this sums only posting lines flagged IsActualCost, but it
                ' is queried afresh on each read.
                Return ScalarCommand.Execute(Of Decimal)( _
                    "SELECT SUM(Debit-Credit) FROM [trn].[PostJC] WHERE IsActualCost = 1 AND JobId = @JobId", "@JobId", Id)
            End Get
        End Property

        ''' <summary>
        ''' Gets the total of costs estimated for the Job. If the Job is an estimated invoicing job, the 
        ''' costs will be determined by those currently authorised within the system whereas, if the Job is not 
        ''' estimated based, the costs estimated will be those found within the Call Off Costing entries.
        ''' </summary>
        Public ReadOnly Property TotalEstimatedCosts As Decimal
            Get
                Dim returnValue As Decimal
                ' The source depends on the invoicing method loaded at fetch. The estimate branch
                ' counts only estimates with EstimateStatus 1; the other branch sums
                ' EstimatedCharge from the posting ledger. It is queried on every read.
                If JobInvoicingMethod = JobInvoicingMethod.Estimate Then
                    returnValue = ScalarCommand.Execute(Of Decimal)( _
                        "SELECT SUM(Cost) FROM [jc].[JobEstimateLine] WHERE JobEstimateId IN " & _
                        "(SELECT JobEstimateId FROM [jc].[JobEstimate] " & _
                        "WHERE EstimateStatus = 1 AND JobId = @JobId)", "@JobId", Id)
                Else
                    returnValue = ScalarCommand.Execute(Of Decimal)( _
                        "SELECT SUM(EstimatedCharge) FROM [trn].[PostJC] WHERE JobId = @JobId", _
                        "@JobId", Id)
                End If
                Return returnValue
            End Get
        End Property

        ''' <summary>
        ''' Gets the value of bilings to hold back as retention. This factors in both the back charges of amounts
        ''' Held in Retention as well as the value of amounts against credit notes which return retention back 
        ''' to the Job
        ''' </summary>
        Public ReadOnly Property RetentionToDate As Decimal
            Get
                Return GetProperty(_RetentionToDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the total value of amounts which have been charged against the Job. This represents all amounts
        ''' charged and is inclusive of both invoices and credit notes.
        ''' </summary>
        Public ReadOnly Property InvoicedToDate As Decimal
            Get
                ' This gives charges net of retention. Example: 5,000 charged with 250 held gives
                ' 4,750. Both inputs are captured at fetch, so the value does not follow later
                ' postings.
                Return ChargeToDate - RetentionToDate
            End Get
        End Property

        ''' <summary>
        ''' Gets the total of all amounts billed against the job and is inclusive of retention 
        ''' amounts held and released to date
        ''' </summary>
        Public ReadOnly Property ChargeToDate As Decimal
            Get
                Return GetProperty(_ChargeToDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the cost value posted against the Job. This factors in the cost values within the Posting
        ''' ledger
        ''' </summary>
        Public ReadOnly Property CostToDate As Decimal
            Get
                Return GetProperty(_CostToDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the values of retention which has been created against the customer but not yet invoiced
        ''' </summary>
        Public ReadOnly Property RetentionCommittedToDate As Decimal
            Get
                Return GetProperty(_RetentionCommittedToDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the total of the charge values estimated agaisnt the Job. This is only calculated on 
        ''' estiamted invoicing Jobs. For all other types of jobs, this field will have a value of 0
        ''' </summary>
        Public ReadOnly Property TotalEstimateCharge As Decimal
            Get
                Return GetProperty(_TotalEstimateChargeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the envisaged celiing which retention billed can reach. This value is used as a base value 
        ''' to calculate whether or not retention should be picked up and billed. This will not affect the 
        ''' retention due back when the Job is closed.
        ''' </summary>
        Public ReadOnly Property RetentionCeiling As Decimal
            Get
                Return GetProperty(_RetentionCeilingProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Identifier of the Analysis Code which defualts when invoice charges are generated.
        ''' </summary>
        Public ReadOnly Property AnalysisCode As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Identifier of the Sales Representaive of the Job.
        ''' </summary>
        Public ReadOnly Property SalesRepresentative As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the collection of Contracts which have been applied against the job
        ''' </summary>
        Public ReadOnly Property Contracts As JobContractDetailInfoList
            Get
                If Not FieldManager.FieldExists(_ContractsProperty) Then
                    LoadProperty(_ContractsProperty, JobContractDetailInfoList.GetList(Id))
                End If
                Return GetProperty(_ContractsProperty)
            End Get
        End Property

        Private _isValid As Boolean = False

        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

#Region "Public Methods"

        Friend Shared Function CalculateChargeAmount(costCategoryDetails As CostCategoryDetailInfo, jobDetails As JobDetailInfo, labourRateDetails As LabourRateDetailInfo, _
                                                     baseCurrencyDetails As CurrencyDetailInfo, TransactionDate As Date, quantity As Decimal, unitCharge As Decimal, _
                                                     baseCost As Decimal, productDetails As ProductDetailInfo, baseQuantity As Decimal) As Decimal
            ' This overload serves callers that do not need to know whether a contract price was
            ' used; the flag is discarded.
            Return CalculateChargeAmount(costCategoryDetails, jobDetails, labourRateDetails, baseCurrencyDetails, TransactionDate, quantity, unitCharge, _
                                         baseCost, productDetails, baseQuantity, Nothing)
        End Function

        ''' <summary>
        ''' Determines the total charge amount for a cost to be created within the various modules (entry forms of matrix
        ''' entry. This is an isolated process which can be carried out independaent of the system/program initiating the cost
        ''' </summary>
        ''' <param name="costCategoryDetails">The Cost Category details for the cost entry.</param>
        ''' <param name="jobDetails">The data transfer object containing the details for the Job being charged.</param>
        ''' <param name="baseCurrencyDetails">Data transfer object containing the base currency details</param>
        ''' <param name="TransactionDate">The date of the transaction against which the charge will be raised</param>
        ''' <param name="quantity">The quantity at which the charge is created</param>
        ''' <param name="unitCharge">The charge imparted per unit of valuation</param>
        ''' <param name="baseCost">The Base Cost as calculated without reference to marking up and pricing categories</param>
        Friend Shared Function CalculateChargeAmount(costCategoryDetails As CostCategoryDetailInfo, jobDetails As JobDetailInfo, labourRateDetails As LabourRateDetailInfo, _
                                                     baseCurrencyDetails As CurrencyDetailInfo, TransactionDate As Date, quantity As Decimal, unitCharge As Decimal, _
                                                     baseCost As Decimal, productDetails As ProductDetailInfo, baseQuantity As Decimal, ByRef IsContractPrice As Boolean) As Decimal
            ' costCategoryDetails is read on every path and baseCurrencyDetails on every rounding
            ' path, so both are expected to be set. productDetails and labourRateDetails may be
            ' Nothing, which falls back to the base cost or the mark-up.
            Dim returnValue As Decimal
            Dim markupTotal As Decimal = 0
            ' The flag is cleared first so that every path that does not take a contract price,
            ' including the early returns, reports False to the caller.
            IsContractPrice = False

            'Check the mark up indicators.
            If costCategoryDetails.EnforceMarkUp Then
                Dim hasContractRates As Boolean = False
                ' This lookup only decides whether a contract rate exists; its price is discarded
                ' and fetched again below. Product pricing is consulted only for Materials with a
                ' product, and contract labour pricing only for Labour with a rate.
                If Not productDetails Is Nothing AndAlso costCategoryDetails.BaseCategory = BaseCostCategory.Materials Then
                    'Get the current price
                    Dim ph As PriceInfo = productDetails.GetSalesPrice(jobDetails, TransactionDate, Math.Abs(baseQuantity), 0, 4,
                                                                       DefaultManager.GetManager.DR.AlwaysUseSpecialPrices, baseCurrencyDetails.BuyRate, Nothing, True)
                    hasContractRates = ph.PricingMethod = PricingMethod.Contract
                ElseIf Not labourRateDetails Is Nothing AndAlso costCategoryDetails.BaseCategory = BaseCostCategory.Labour Then
                    Dim ph As PriceInfo = labourRateDetails.GetContractLabourPrice(jobDetails, TransactionDate, 4, Nothing)
                    hasContractRates = ph.PricingMethod = PricingMethod.Contract
                End If
                markupTotal = costCategoryDetails.MarkUp
                ' Under an enforced category, a zero mark-up returns the base cost at once only
                ' when no contract rate exists. With a contract rate it falls through to the zero
                ' mark-up pricing below. Job-level mark-ups are never consulted on this path.
                If markupTotal = 0 AndAlso hasContractRates = False Then
                    returnValue = baseCost
                    Return returnValue
                End If
            Else
                'Get the appropriate mark up value for the Cost Category Base Type.
                Select Case costCategoryDetails.BaseCategory
                    Case BaseCostCategory.Equipment
                        markupTotal = jobDetails.EquipmentMarkUp
                    Case BaseCostCategory.Labour
                        markupTotal = jobDetails.LabourMarkUp
                    Case BaseCostCategory.Materials
                        markupTotal = jobDetails.MaterialMarkUp
                    Case BaseCostCategory.Purchases
                        markupTotal = jobDetails.PurchasesMarkUp
                    Case BaseCostCategory.Subcontractor
                        markupTotal = jobDetails.SubContractMarkUp
                End Select
                'Ascertain whether or not we need to go to the default value.
                If markupTotal = 0 AndAlso Not costCategoryDetails.MarkUp = 0 Then
                    markupTotal = costCategoryDetails.MarkUp
                End If
            End If

            'Generate the charge amount.
            If markupTotal = 0 Then
                If Not productDetails Is Nothing AndAlso costCategoryDetails.BaseCategory = BaseCostCategory.Materials Then
                    Dim pricingDetails As PriceInfo = productDetails.GetSalesPrice(jobDetails, TransactionDate, Math.Abs(baseQuantity), 0, 4, _
                                                                                   DefaultManager.GetManager.DR.AlwaysUseSpecialPrices, baseCurrencyDetails.BuyRate, Nothing, False)
                    ' Customer or contract pricing applies only when the customer is set and the
                    ' price is non-zero, or when the price is a contract price; otherwise the base
                    ' cost stands. Reading CustomerDetails here loads the customer on first use.
                    ' The discount is rounded to 4 places before it is subtracted, and the line
                    ' total is rounded to the base currency's decimals. Example: price 12.50 with
                    ' discount 10 gives 1.2500, so 11.25 × 4 = 45.00. The lookup uses the absolute
                    ' base quantity but the multiplication keeps its sign, so a negative quantity
                    ' is priced at the same level and yields a negative charge.
                    If (jobDetails.CustomerDetails.Id <> 0 AndAlso pricingDetails.ExclusiveUnitPrice <> 0) OrElse _
                       pricingDetails.PricingMethod = PricingMethod.Contract Then
                        IsContractPrice = pricingDetails.PricingMethod = PricingMethod.Contract
                        'We have a valid Customer and should be picking up pricing based upon the customer.
                        returnValue = Math.Round((pricingDetails.ExclusiveUnitPrice - If(pricingDetails.DiscountPercentage = 0, 0, Math.Round(pricingDetails.ExclusiveUnitPrice * (pricingDetails.DiscountPercentage / 100), 4, MidpointRounding.AwayFromZero))) * baseQuantity, _
                                                 baseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                    Else
                        returnValue = baseCost
                    End If
                ElseIf Not labourRateDetails Is Nothing AndAlso costCategoryDetails.BaseCategory = BaseCostCategory.Labour Then
                    Dim pricingDetails As PriceInfo = labourRateDetails.GetContractLabourPrice(jobDetails, TransactionDate, 4, Nothing)
                    IsContractPrice = pricingDetails.PricingMethod = PricingMethod.Contract
                    ' Labour multiplies quantity, not baseQuantity, by the contract price or,
                    ' without a contract, by the supplied unitCharge. Example: 7.5 hours at 40.00
                    ' gives 300.00.
                    returnValue = Math.Round(quantity * If(pricingDetails.PricingMethod = PricingMethod.Contract, pricingDetails.ExclusiveUnitPrice, unitCharge), baseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                Else
                    returnValue = baseCost
                End If
            Else
                'Get the Charge amount factoring in the unit charge value.
                If Not productDetails Is Nothing AndAlso costCategoryDetails.BaseCategory = BaseCostCategory.Materials Then
                    Dim pricingDetails As PriceInfo = productDetails.GetSalesPrice(jobDetails, TransactionDate, Math.Abs(baseQuantity), 0, 4, _
                                                                                   DefaultManager.GetManager.DR.AlwaysUseSpecialPrices, baseCurrencyDetails.BuyRate, Nothing, True)
                    If pricingDetails.PricingMethod = PricingMethod.Contract Then
                        IsContractPrice = True
                        ' A contract price overrides the mark-up entirely and returns at once,
                        ' using the same discount and rounding rule as the zero mark-up branch.
                        returnValue = Math.Round((pricingDetails.ExclusiveUnitPrice - If(pricingDetails.DiscountPercentage = 0, 0, Math.Round(pricingDetails.ExclusiveUnitPrice * (pricingDetails.DiscountPercentage / 100), 4, MidpointRounding.AwayFromZero))) * baseQuantity, _
                                                 baseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                        Return returnValue
                    End If
                ElseIf Not labourRateDetails Is Nothing AndAlso costCategoryDetails.BaseCategory = BaseCostCategory.Labour Then
                    Dim pricingDetails As PriceInfo = labourRateDetails.GetContractLabourPrice(jobDetails, TransactionDate, 4, Nothing)
                    If pricingDetails.PricingMethod = PricingMethod.Contract Then
                        IsContractPrice = True
                        returnValue = Math.Round(quantity * pricingDetails.ExclusiveUnitPrice, baseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                        Return returnValue
                    End If
                End If
                ' The mark-up is a percentage on the base cost, rounded away from zero to the base
                ' currency's decimals. Example: base cost 200.00 with mark-up 15 gives 200 × 1.15
                ' = 230.00.
                returnValue = Math.Round(baseCost * ((markupTotal / 100) + 1), baseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End If

            'Return the charge.
            Return returnValue
        End Function

        ''' <summary>
        ''' Returns the margin used when calulating individual charges.
        ''' </summary>
        Friend Shared Function CalculateChargeMargin(costCategoryDetails As CostCategoryDetailInfo, jobDetails As JobDetailInfo) As Decimal
            Dim returnValue As Decimal = 0

            'Check the mark up indicators.
            If costCategoryDetails.EnforceMarkUp Then
                ' This mirrors the mark-up choice in CalculateChargeAmount but ignores contract
                ' prices, so under an enforced category it returns the category mark-up even where
                ' a contract price sets the charge. Keep the two selections in step.
                returnValue = costCategoryDetails.MarkUp
            Else
                'Get the appropriate mark up value for the Cost Category Base Type.
                Select Case costCategoryDetails.BaseCategory
                    Case BaseCostCategory.Equipment
                        returnValue = jobDetails.EquipmentMarkUp
                    Case BaseCostCategory.Labour
                        returnValue = jobDetails.LabourMarkUp
                    Case BaseCostCategory.Materials
                        returnValue = jobDetails.MaterialMarkUp
                    Case BaseCostCategory.Purchases
                        returnValue = jobDetails.PurchasesMarkUp
                    Case BaseCostCategory.Subcontractor
                        returnValue = jobDetails.SubContractMarkUp
                End Select
                'Ascertain whether or not we need to go to the default value.
                If returnValue = 0 AndAlso Not costCategoryDetails.MarkUp = 0 Then
                    returnValue = costCategoryDetails.MarkUp
                End If
            End If
            Return returnValue
        End Function

        ''' <summary>
        ''' Calculates the amount of retention according the calculated cahrge value.
        ''' </summary>
        Friend Function CalculateRetention(Charge As Decimal) As Decimal
            ' Reading RetentionPolicy loads the policy on first use; the calculation itself
            ' belongs to the policy, which receives this job.
            Return RetentionPolicy.CalculateRetention(Charge, Me)
        End Function


        Friend Function GetActualRetentionCeiling() As Decimal?
            ' The policy's nullable result is passed through unchanged.
            Return RetentionPolicy.GetActualRetentionCeiling(Me)
        End Function

#End Region

#Region "Constructor"

        ''' <summary>
        ''' The constructor is private so that instances come only from GetObject through the data
        ''' portal.
        ''' </summary>
        Private Sub New()
            ' require use of factory method
        End Sub

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' The CSLA data portal runs DataPortal_Fetch with the id as its criteria.
        ''' </summary>
        Public Shared Function GetObject(Id As Integer) As JobDetailInfo
            Return DataPortal.Fetch(Of JobDetailInfo)(New SingleCriteria(Of JobDetailInfo, Integer)(Id))
        End Function

        Public Shared Function GetObject(code As String) As JobDetailInfo
            Dim Id As Integer = ScalarCommand.Execute(Of Integer?)( _
                String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "JobId", "[jc].[Job]", "Code"), "@Code", code).GetValueOrDefault(0)
            ' An unknown code becomes id 0 and still goes through the fetch, so the result is an
            ' object whose IsValid is False unless a job with id 0 exists.
            Return JobDetailInfo.GetObject(Id)
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' This reads the job row together with a count of incomplete reminders of one type, then
        ''' loads the running totals in separate queries.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of JobDetailInfo, Integer))

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = cm.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    'Note -- Linked up with TK_Job.
                    command.CommandText = String.Format("SELECT * FROM {0} J LEFT OUTER JOIN 
                                (SELECT {1}, 
                                COUNT({2}) AS ReminderCount FROM {3} R
                                WHERE R.{4} = 5 AND R.{5} = 0 
                                GROUP BY R.{6}) AS Reminder 
                                ON Reminder.{7} = J.{8}
                              WHERE J.{9} = @JobId", "[jc].[Job]", "ObjectId",
                                                        "ObjectId", "[cm].[Reminder]", "ReminderTypeId", "IsComplete", "ObjectId", "ObjectId", "JobId", "JobId")
                    command.Parameters.AddWithValue("@JobId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(command.ExecuteReader)
                        If dr.Read Then
                            ' This is set as soon as a row is read. When no job matches, IsValid
                            ' stays False and every field keeps its type default; GetObject
                            ' returns an object either way, so callers should check IsValid.
                            _isValid = True
                            LoadProperty(_IdProperty, dr.GetInteger("JobId"))
                            LoadProperty(_CodeProperty, dr.GetString("Code"))
                            LoadProperty(_DescriptionProperty, dr.GetString("Description"))
                            LoadProperty(_ExtendedDescriptionProperty, dr.GetString("ExtendedDescription"))
                            LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
                            LoadProperty(_AdvancedJobProperty, dr.GetBoolean("AdvancedJob"))
                            LoadProperty(_PostingMethodProperty, dr.GetEnum(Of JobPostByMethod)("JobPostByMethodId"))
                            LoadProperty(_JobInvoicingMethodProperty, dr.GetEnum(Of JobInvoicingMethod)("JobInvoicingMethodId"))
                            LoadProperty(_LabourMarkUpProperty, dr.GetDecimal("LabourMarkUp"))
                            LoadProperty(_MaterialMarkUpProperty, dr.GetDecimal("MaterialMarkUp"))
                            LoadProperty(_PurchasesMarkUpProperty, dr.GetDecimal("PurchaseMarkUp"))
                            LoadProperty(_SubContractMarkUpProperty, dr.GetDecimal("SubContractMarkUp"))
                            LoadProperty(_EquipmentMarkUpProperty, dr.GetDecimal("EquipmentMarkUp"))
                            LoadProperty(_DaysQuoteAppliesForProperty, dr.GetInteger("DaysQuoteAppliesFor"))
                            LoadProperty(_GroupIdProperty, dr.GetInteger("JobGroupId"))
                            LoadProperty(_CustomerIdProperty, dr.GetInteger("CustomerId"))
                            LoadProperty(_ProjectIdProperty, dr.GetInteger("ProjectId"))
                            ' Presence is a null test only; an empty Notes value still counts as
                            ' present.
                            LoadProperty(_NotesPresentProperty, Not dr.IsDBNull("Notes"))
                            ' The reminder subquery is grouped by ObjectId, so the join adds at
                            ' most one row per job and never duplicates the job row.
                            LoadProperty(_RemindersPresentProperty, dr.GetInteger("ReminderCount") <> 0)
                            LoadProperty(_StopCostsProperty, dr.GetBoolean("StopCosts"))
                            LoadProperty(_StopEstimatesProperty, dr.GetBoolean("StopEstimates"))
                            LoadProperty(_StopInvoicesProperty, dr.GetBoolean("StopInvoices"))
                            LoadProperty(_StopOrdersProperty, dr.GetBoolean("StopOrders"))
                            LoadProperty(_HoldReasonProperty, dr.GetString("HoldReason"))
                            LoadProperty(_StatusIdProperty, dr.GetInteger("StatusId"))
                            LoadProperty(_RetentionPolicyIdProperty, dr.GetInteger("RetentionPolicyId"))
                            LoadProperty(_RetentionCeilingProperty, dr.GetDecimal("Ceiling"))
                            LoadProperty(_TaxCodeIdProperty, dr.GetInteger("TaxCodeId"))
                            LoadProperty(_RemarksProperty, dr.GetString("Remarks"))
                            LoadProperty(_AnalysisCodeProperty, dr.GetInteger("AnalysisCodeId"))
                            LoadProperty(_SalesRepresentativeProperty, dr.GetInteger("SalesRepresentativeId"))
                        End If
                    End Using
                End Using

                'Get the values for Cost To Date, Charge To Date and Retention To Date
                If IsValid Then
                    ' Totals load only when the job row was found, so an unknown id leaves them
                    ' all at 0. They are read once here and do not follow later postings.
                    ' CostToDate counts only lines flagged IsActualCost.
                    LoadProperty(_CostToDateProperty, _
                        ScalarCommand.Execute(Of Decimal)( _
                        String.Format("SELECT SUM({0}-{1}) FROM {2} WHERE {3} = 1 AND {4} = @JobId", "Debit", "Credit", "[trn].[PostJC]", "IsActualCost", "JobId"), "@JobId", Id))
                    ' This takes Credit minus Debit, the reverse of the cost sum, so that invoices
                    ' and credit notes in [trn].[PostJI] net against each other.
                    LoadProperty(_ChargeToDateProperty, _
                        ScalarCommand.Execute(Of Decimal)( _
                        String.Format("SELECT SUM({0}-{1}) FROM {2} WHERE {3} = @JobId", "Credit", "Debit", "[trn].[PostJI]", "JobId"), "@JobId", Id))
                    ' Retention is summed from the same postings as ChargeToDate, so
                    ' InvoicedToDate nets it out of a single source.
                    LoadProperty(_RetentionToDateProperty, _
                        ScalarCommand.Execute(Of Decimal)( _
                        String.Format("SELECT SUM({0}) FROM {1} WHERE {2} = @JobId", "RetentionAmount", "[trn].[PostJI]", "JobId"), "@JobId", Id))
                    ' Committed retention comes from [jc].[Retention], which is separate from what
                    ' has been posted.
                    LoadProperty(_RetentionCommittedToDateProperty, _
                        ScalarCommand.Execute(Of Decimal)( _
                        String.Format("SELECT SUM({0}) FROM {1} WHERE {2} = @JobId", "Amount", "[jc].[Retention]", "JobId"), "@JobId", Id))
                    ' Only estimates with IsPosted = 1 and JobEstimateStatusId = 1 count; the
                    ' query does not check the invoicing method.
                    LoadProperty(_TotalEstimateChargeProperty, ScalarCommand.Execute(Of Decimal)( _
                        String.Format("SELECT SUM(JEL.{0}) FROM {1} JEL INNER JOIN {3} JE ON JE.{4} = JEL.{2} WHERE JE.{5} = 1 AND JE.{6} = 1 AND JE.{7} = @JobId", _
                            "Charge", "[jc].[JobEstimateLine]", "JobEstimateId", "[jc].[JobEstimate]", "JobEstimateId", "IsPosted", "JobEstimateStatusId", "JobId"), "@JobId", Id))
                End If
            End Using
        End Sub

#End Region

    End Class

End Namespace
