Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Text
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Enquiry

Namespace JobCosting.Enquiry
    ''' <summary>
    ''' A read-only enquiry view of one job. Scalar fields, cost centres and stages are filled in a
    ''' single fetch. Histories, documents, pictures, reminders, change log and custom views are
    ''' loaded on first read and cached for the life of the instance. The class is serializable so
    ''' the data portal can move it between tiers.
    ''' </summary>
    <Serializable()>
    Public Class Job
        Inherits CalvefenReadOnlyBase(Of Job)
        Implements Calvefen.Vision.Platform.Enquiry.ICustomViewData

#Region " Business Properties "
        ''' <summary>
        ''' Overrides the base Id. It is set only from the JobId column during the fetch.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Returns the <see cref="Id"/>
        ''' </summary>
        ''' <returns>The Id value of type <see cref="Integer"/>.</returns>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Returns the <see cref="Code"/>
        ''' </summary>
        ''' <returns>The Code value of type <see cref="String"/>.</returns>
        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
        ''' <summary>
        ''' Returns the <see cref="Name"/>
        ''' </summary>
        ''' <returns>The Name value of type <see cref="String"/>.</returns>
        Public ReadOnly Property Name As String
            Get
                Return GetProperty(_NameProperty)
            End Get
        End Property

        Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentInfoList) = RegisterProperty(Of DocumentInfoList)(Function(c) c.Documents)
        ''' <summary>
        ''' Returns the <see cref="Documents"/>
        ''' </summary>
        ''' <returns>The Documents value of type <see cref="DocumentInfoList"/>.</returns>
        Public ReadOnly Property Documents As DocumentInfoList
            Get
                ' Documents are looked up by DocumentFolder, not by Id. The folder value is the
                ' one loaded at fetch time.
                If Not FieldManager.FieldExists(_DocumentsProperty) Then
                    LoadProperty(_DocumentsProperty, DocumentInfoList.GetList(Me.DocumentFolder))
                End If
                Return GetProperty(_DocumentsProperty)
            End Get
        End Property

        Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)
        ''' <summary>
        ''' Returns the <see cref="DocumentFolder"/>
        ''' </summary>
        ''' <returns>The DocumentFolder value of type <see cref="String"/>.</returns>
        Public ReadOnly Property DocumentFolder As String
            Get
                Return GetProperty(_DocumentFolderProperty)
            End Get
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        ''' <summary>
        ''' Returns the <see cref="Notes"/>
        ''' </summary>
        ''' <returns>The Notes value of type <see cref="String"/>.</returns>
        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Returns the <see cref="Description"/>
        ''' </summary>
        ''' <returns>The Description value of type <see cref="String"/>.</returns>
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        ''' <summary>
        ''' Returns the <see cref="ExtendedDescription"/>
        ''' </summary>
        ''' <returns>The ExtendedDescription value of type <see cref="String"/>.</returns>
        Public ReadOnly Property ExtendedDescription As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
        ''' <summary>
        ''' Returns the <see cref="Remarks"/>
        ''' </summary>
        ''' <returns>The Remarks value of type <see cref="String"/>.</returns>
        Public ReadOnly Property Remarks As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
        ''' <summary>
        ''' Returns the <see cref="IsActive"/>
        ''' </summary>
        ''' <returns>The IsActive value of type <see cref="boolean"/>.</returns>
        Public ReadOnly Property IsActive As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _CustomerOrderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerOrder)
        ''' <summary>
        ''' Returns the <see cref="CustomerOrder"/>
        ''' </summary>
        ''' <returns>The CustomerOrder value of type <see cref="String"/>.</returns>
        Public ReadOnly Property CustomerOrder As String
            Get
                Return GetProperty(_CustomerOrderProperty)
            End Get
        End Property

        Private Shared ReadOnly _AdvancedJobProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AdvancedJob)
        ''' <summary>
        ''' Returns the <see cref="AdvancedJob"/>
        ''' </summary>
        ''' <returns>The AdvancedJob value of type <see cref="Boolean"/>.</returns>
        Public ReadOnly Property AdvancedJob As Boolean
            Get
                Return GetProperty(_AdvancedJobProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds a value read from an integer column, so it never has a fractional part after a
        ''' fetch.
        ''' </summary>
        Private Shared ReadOnly _DaysQuoteAppliesForProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DaysQuoteAppliesFor)
        ''' <summary>
        ''' Returns the <see cref="DaysQuoteAppliesFor"/>
        ''' </summary>
        ''' <returns>The DaysQuoteAppliesFor value of type <see cref="Decimal"/>.</returns>
        Public ReadOnly Property DaysQuoteAppliesFor As Decimal
            Get
                Return GetProperty(_DaysQuoteAppliesForProperty)
            End Get
        End Property

        ''' <summary>
        ''' Held as text in short date form, not as a date, so it cannot be compared or sorted as a
        ''' date without parsing.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StartDate)
        ''' <summary>
        ''' Returns the <see cref="StartDate"/>
        ''' </summary>
        ''' <returns>The StartDate value of type <see cref="String"/>.</returns>
        Public ReadOnly Property StartDate As String
            Get
                Return GetProperty(_StartDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _TargetCompletionDateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TargetCompletionDate)
        ''' <summary>
        ''' Returns the <see cref="TargetCompletionDate"/>
        ''' </summary>
        ''' <returns>The TargetCompletionDate value of type <see cref="String"/>.</returns>
        Public ReadOnly Property TargetCompletionDate As String
            Get
                Return GetProperty(_TargetCompletionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Null when the stored completion date is not later than Date.MinValue; otherwise the
        ''' short date text.
        ''' </summary>
        Private Shared ReadOnly _ActualCompletionDateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ActualCompletionDate)
        ''' <summary>
        ''' Returns the <see cref="ActualCompletionDate"/>
        ''' </summary>
        ''' <returns>The ActualCompletionDate value of type <see cref="String"/>.</returns>
        Public ReadOnly Property ActualCompletionDate As String
            Get
                Return GetProperty(_ActualCompletionDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _LabourMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LabourMarkUp)
        ''' <summary>
        ''' Returns the <see cref="LabourMarkUp"/>
        ''' </summary>
        ''' <returns>The LabourMarkUp value of type <see cref="Decimal"/>.</returns>
        Public ReadOnly Property LabourMarkUp As Decimal
            Get
                Return GetProperty(_LabourMarkUpProperty)
            End Get
        End Property

        Private Shared ReadOnly _MaterialMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MaterialMarkUp)
        ''' <summary>
        ''' Returns the <see cref="MaterialMarkUp"/>
        ''' </summary>
        ''' <returns>The MaterialMarkUp value of type <see cref="Decimal"/>.</returns>
        Public ReadOnly Property MaterialMarkUp As Decimal
            Get
                Return GetProperty(_MaterialMarkUpProperty)
            End Get
        End Property

        Private Shared ReadOnly _PurchaseMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PurchaseMarkUp)
        ''' <summary>
        ''' Returns the <see cref="PurchaseMarkUp"/>
        ''' </summary>
        ''' <returns>The PurchaseMarkUp value of type <see cref="Decimal"/>.</returns>
        Public ReadOnly Property PurchaseMarkUp As Decimal
            Get
                Return GetProperty(_PurchaseMarkUpProperty)
            End Get
        End Property

        Private Shared ReadOnly _SubContractMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SubContractMarkUp)
        ''' <summary>
        ''' Returns the <see cref="SubContractMarkUp"/>
        ''' </summary>
        ''' <returns>The SubContractMarkUp value of type <see cref="Decimal"/>.</returns>
        Public ReadOnly Property SubContractMarkUp As Decimal
            Get
                Return GetProperty(_SubContractMarkUpProperty)
            End Get
        End Property

        Private Shared ReadOnly _EquipmentMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.EquipmentMarkUp)
        ''' <summary>
        ''' Returns the <see cref="EquipmentMarkUp"/>
        ''' </summary>
        ''' <returns>The EquipmentMarkUp value of type <see cref="Decimal"/>.</returns>
        Public ReadOnly Property EquipmentMarkUp As Decimal
            Get
                Return GetProperty(_EquipmentMarkUpProperty)
            End Get
        End Property

        Private Shared ReadOnly _GroupCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupCode)
        ''' <summary>
        ''' Returns the <see cref="GroupCode"/>
        ''' </summary>
        ''' <returns>The GroupCode value of type <see cref="String"/>.</returns>
        Public ReadOnly Property GroupCode As String
            Get
                Return GetProperty(_GroupCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _GroupDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupDescription)
        ''' <summary>
        ''' Returns the <see cref="GroupDescription"/>
        ''' </summary>
        ''' <returns>The GroupDescription value of type <see cref="String"/>.</returns>
        Public ReadOnly Property GroupDescription As String
            Get
                Return GetProperty(_GroupDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _PriorityCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PriorityCode)
        ''' <summary>
        ''' Returns the <see cref="PriorityCode"/>
        ''' </summary>
        ''' <returns>The PriorityCode value of type <see cref="String"/>.</returns>
        Public ReadOnly Property PriorityCode As String
            Get
                Return GetProperty(_PriorityCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _PriorityDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PriorityDescription)
        ''' <summary>
        ''' Returns the <see cref="PriorityDescription"/>
        ''' </summary>
        ''' <returns>The PriorityDescription value of type <see cref="String"/>.</returns>
        Public ReadOnly Property PriorityDescription As String
            Get
                Return GetProperty(_PriorityDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _SortCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeCode)
        ''' <summary>
        ''' Returns the <see cref="SortCodeCode"/>
        ''' </summary>
        ''' <returns>The SortCodeCode value of type <see cref="String"/>.</returns>
        Public ReadOnly Property SortCodeCode As String
            Get
                Return GetProperty(_SortCodeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SortCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeDescription)
        ''' <summary>
        ''' Returns the <see cref="SortCodeDescription"/>
        ''' </summary>
        ''' <returns>The SortCodeDescription value of type <see cref="String"/>.</returns>
        Public ReadOnly Property SortCodeDescription As String
            Get
                Return GetProperty(_SortCodeDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _StatusCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StatusCode)
        ''' <summary>
        ''' Returns the <see cref="StatusCode"/>
        ''' </summary>
        ''' <returns>The StatusCode value of type <see cref="String"/>.</returns>
        Public ReadOnly Property StatusCode As String
            Get
                Return GetProperty(_StatusCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _StatusDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StatusDescription)
        ''' <summary>
        ''' Returns the <see cref="StatusDescription"/>
        ''' </summary>
        ''' <returns>The StatusDescription value of type <see cref="String"/>.</returns>
        Public ReadOnly Property StatusDescription As String
            Get
                Return GetProperty(_StatusDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)
        ''' <summary>
        ''' Returns the <see cref="ProjectCode"/>
        ''' </summary>
        ''' <returns>The ProjectCode value of type <see cref="String"/>.</returns>
        Public ReadOnly Property ProjectCode As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)
        ''' <summary>
        ''' Returns the <see cref="ProjectDescription"/>
        ''' </summary>
        ''' <returns>The ProjectDescription value of type <see cref="String"/>.</returns>
        Public ReadOnly Property ProjectDescription As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectName)
        ''' <summary>
        ''' Returns the <see cref="ProjectName"/> field of this object.
        ''' </summary>
        ''' <returns>The ProjectName field of this object.</returns>
        Public ReadOnly Property ProjectName As String
            Get
                Return GetProperty(_ProjectNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobPostByMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobPostByMethod)
        ''' <summary>
        ''' Returns the <see cref="JobPostByMethod"/> field of this object.
        ''' </summary>
        ''' <returns>The JobPostByMethod field of this object.</returns>
        Public ReadOnly Property JobPostByMethod As String
            Get
                Return GetProperty(_JobPostByMethodProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobTemplateCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobTemplateCode)
        ''' <summary>
        ''' Returns the <see cref="JobTemplateCode"/> field of this object.
        ''' </summary>
        ''' <returns>The JobTemplateCode field of this object.</returns>
        Public ReadOnly Property JobTemplateCode As String
            Get
                Return GetProperty(_JobTemplateCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobTemplateDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobTemplateDescription)
        ''' <summary>
        ''' Returns the <see cref="JobTemplateDescription"/> field of this object.
        ''' </summary>
        ''' <returns>The JobTemplateDescription field of this object.</returns>
        Public ReadOnly Property JobTemplateDescription As String
            Get
                Return GetProperty(_JobTemplateDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobTemplateAdvancedJobProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.JobTemplateAdvancedJob)
        ''' <summary>
        ''' Returns the <see cref="JobTemplateAdvancedJob"/> field of this object.
        ''' </summary>
        ''' <returns>The JobTemplateAdvancedJob field of this object.</returns>
        Public ReadOnly Property JobTemplateAdvancedJob As Boolean
            Get
                Return GetProperty(_JobTemplateAdvancedJobProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobTemplateJobPostByMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobTemplateJobPostByMethod)
        ''' <summary>
        ''' Returns the <see cref="JobTemplateJobPostByMethod"/> field of this object.
        ''' </summary>
        ''' <returns>The JobTemplateJobPostByMethod field of this object.</returns>
        Public ReadOnly Property JobTemplateJobPostByMethod As String
            Get
                Return GetProperty(_JobTemplateJobPostByMethodProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobTemplateLabourMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.JobTemplateLabourMarkUp)
        ''' <summary>
        ''' Returns the <see cref="JobTemplateLabourMarkUp"/> field of this object.
        ''' </summary>
        ''' <returns>The JobTemplateLabourMarkUp field of this object.</returns>
        Public ReadOnly Property JobTemplateLabourMarkUp As Decimal
            Get
                Return GetProperty(_JobTemplateLabourMarkUpProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobTemplateMaterialMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.JobTemplateMaterialMarkUp)
        ''' <summary>
        ''' Returns the <see cref="JobTemplateMaterialMarkUp"/> field of this object.
        ''' </summary>
        ''' <returns>The JobTemplateMaterialMarkUp field of this object.</returns>
        Public ReadOnly Property JobTemplateMaterialMarkUp As Decimal
            Get
                Return GetProperty(_JobTemplateMaterialMarkUpProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobTemplatePurchaseMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.JobTemplatePurchaseMarkUp)
        ''' <summary>
        ''' Returns the <see cref="JobTemplatePurchaseMarkUp"/> field of this object.
        ''' </summary>
        ''' <returns>The JobTemplatePurchaseMarkUp field of this object.</returns>
        Public ReadOnly Property JobTemplatePurchaseMarkUp As Decimal
            Get
                Return GetProperty(_JobTemplatePurchaseMarkUpProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobTemplateSubContractMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.JobTemplateSubContractMarkUp)
        ''' <summary>
        ''' Returns the <see cref="JobTemplateSubContractMarkUp"/> field of this object.
        ''' </summary>
        ''' <returns>The JobTemplateSubContractMarkUp field of this object.</returns>
        Public ReadOnly Property JobTemplateSubContractMarkUp As Decimal
            Get
                Return GetProperty(_JobTemplateSubContractMarkUpProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobTemplateEquipmentMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.JobTemplateEquipmentMarkUp)
        ''' <summary>
        ''' Returns the <see cref="JobTemplateEquipmentMarkUp"/> field of this object.
        ''' </summary>
        ''' <returns>The JobTemplateEquipmentMarkUp field of this object.</returns>
        Public ReadOnly Property JobTemplateEquipmentMarkUp As Decimal
            Get
                Return GetProperty(_JobTemplateEquipmentMarkUpProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobTemplateDaysQuoteAppliesForProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.JobTemplateDaysQuoteAppliesFor)
        ''' <summary>
        ''' Returns the <see cref="JobTemplateDaysQuoteAppliesFor"/> field of this object.
        ''' </summary>
        ''' <returns>The JobTemplateDaysQuoteAppliesFor field of this object.</returns>
        Public ReadOnly Property JobTemplateDaysQuoteAppliesFor As Integer
            Get
                Return GetProperty(_JobTemplateDaysQuoteAppliesForProperty)
            End Get
        End Property

        Private Shared ReadOnly _CustomerIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CustomerId)
        ''' <summary>
        ''' Returns the <see cref="CustomerId"/> field of this object.
        ''' </summary>
        ''' <returns>The CustomerId field of this object.</returns>
        Public ReadOnly Property CustomerId As Integer
            Get
                Return GetProperty(_CustomerIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CustomerCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerCode)
        ''' <summary>
        ''' Returns the <see cref="CustomerCode"/> field of this object.
        ''' </summary>
        ''' <returns>The CustomerCode field of this object.</returns>
        Public ReadOnly Property CustomerCode As String
            Get
                Return GetProperty(_CustomerCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _CustomerNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerName)
        ''' <summary>
        ''' Returns the <see cref="CustomerName"/> field of this object.
        ''' </summary>
        ''' <returns>The CustomerName field of this object.</returns>
        Public ReadOnly Property CustomerName As String
            Get
                Return GetProperty(_CustomerNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' Cost centres are loaded during the fetch from the second result set, not lazily. The
        ''' getter has no load guard because the value is always set once a fetch succeeds.
        ''' </summary>
        Private Shared ReadOnly _CostCentresProperty As PropertyInfo(Of JobCostCentreList) = RegisterProperty(Of JobCostCentreList)(Function(c) c.CostCentres)
        ''' <summary>
        ''' Returns the <see cref="CostCentres"/> field of this object.
        ''' </summary>
        ''' <returns>The CostCentres field of this object.</returns>
        Public ReadOnly Property CostCentres As JobCostCentreList
            Get
                Return GetProperty(_CostCentresProperty)
            End Get
        End Property

        ''' <summary>
        ''' Stages are loaded during the fetch from the third result set, with no lazy load.
        ''' </summary>
        Private Shared ReadOnly _StagesProperty As PropertyInfo(Of JobStageList) = RegisterProperty(Of JobStageList)(Function(c) c.Stages)
        ''' <summary>
        ''' Returns the <see cref="Stages"/> field of this object.
        ''' </summary>
        ''' <returns>The Stages field of this object.</returns>
        Public ReadOnly Property Stages As JobStageList
            Get
                Return GetProperty(_StagesProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionHistoryProperty As PropertyInfo(Of TransactionHistory) = RegisterProperty(Of TransactionHistory)(Function(c) c.TransactionHistory)
        ''' <summary>
        ''' Returns the <see cref="TransactionHistory"/> field of this object.
        ''' </summary>
        ''' <returns>The TransactionHistory field of this object.</returns>
        Public ReadOnly Property TransactionHistory As TransactionHistory
            Get
                ' This is the lazy load pattern used by all the history properties. The first read
                ' fetches by Id and stores the result in the field manager. Later reads return
                ' that stored object without refetching, so data changed after the first read is
                ' not seen on this instance.
                If Not Me.FieldManager.FieldExists(_TransactionHistoryProperty) Then
                    Me.LoadProperty(_TransactionHistoryProperty, TransactionHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_TransactionHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _FinancialProperty As PropertyInfo(Of FinancialInfo) = RegisterProperty(Of FinancialInfo)(Function(c) c.Financial)
        ''' <summary>
        ''' Returns the <see cref="Financial"/> field of this object.
        ''' </summary>
        ''' <returns>The Financial field of this object.</returns>
        Public ReadOnly Property Financial As FinancialInfo
            Get
                ' Financial figures are fetched once on first read and then kept for the life of
                ' this object.
                If Not Me.FieldManager.FieldExists(_FinancialProperty) Then
                    Me.LoadProperty(_FinancialProperty, FinancialInfo.GetObject(Me.Id))
                End If
                Return GetProperty(_FinancialProperty)
            End Get
        End Property

        Private Shared ReadOnly _RemindersProperty As PropertyInfo(Of ReminderInfoList) = RegisterProperty(Of ReminderInfoList)(Function(c) c.Reminders)
        ''' <summary>
        ''' Returns the <see cref="Reminders"/> field of this object.
        ''' </summary>
        ''' <returns>The Reminders field of this object.</returns>
        Public ReadOnly Property Reminders As ReminderInfoList
            Get
                If Not Me.FieldManager.FieldExists(_RemindersProperty) Then
                    ' Reminders are filtered to ReminderType.Job for this Id, so reminders of
                    ' other types sharing the same Id are not included.
                    Me.LoadProperty(_RemindersProperty, ReminderInfoList.GetList(Me.Id, ReminderType.Job))
                End If
                Return GetProperty(_RemindersProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyInfoList) = RegisterProperty(Of ExtendedPropertyInfoList)(Function(c) c.ExtendedProperties)
        ''' <summary>
        ''' Returns the <see cref="ExtendedProperties"/> field of this object.
        ''' </summary>
        ''' <returns>The ExtendedProperties field of this object.</returns>
        Public ReadOnly Property ExtendedProperties As ExtendedPropertyInfoList
            Get
                ' Extended properties are fetched by this job's Id on first read only.
                If Not Me.FieldManager.FieldExists(_ExtendedPropertiesProperty) Then
                    Me.LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyInfoList.GetList(Me.Id))
                End If
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobCostHistoryProperty As PropertyInfo(Of JobCostHistory) = RegisterProperty(Of JobCostHistory)(Function(c) c.JobCostHistory)
        ''' <summary>
        ''' Returns the <see cref="JobCostHistory"/> field of this object.
        ''' </summary>
        ''' <returns>The JobCostHistory field of this object.</returns>
        Public ReadOnly Property JobCostHistory As JobCostHistory
            Get
                If Not Me.FieldManager.FieldExists(_JobCostHistoryProperty) Then
                    Me.LoadProperty(_JobCostHistoryProperty, JobCostHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_JobCostHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _JournalHistoryProperty As PropertyInfo(Of JournalHistory) = RegisterProperty(Of JournalHistory)(Function(c) c.JournalHistory)
        ''' <summary>
        ''' Returns the <see cref="JournalHistory"/> field of this object.
        ''' </summary>
        ''' <returns>The JournalHistory field of this object.</returns>
        Public ReadOnly Property JournalHistory As JournalHistory
            Get
                If Not Me.FieldManager.FieldExists(_JournalHistoryProperty) Then
                    Me.LoadProperty(_JournalHistoryProperty, JournalHistory.GetObject(Me.Id, False))
                End If
                Return GetProperty(_JournalHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _CashbookHistoryProperty As PropertyInfo(Of CashbookHistory) = RegisterProperty(Of CashbookHistory)(Function(c) c.CashbookHistory)
        ''' <summary>
        ''' Returns the <see cref="CashbookHistory"/> field of this object.
        ''' </summary>
        ''' <returns>The CashbookHistory field of this object.</returns>
        Public ReadOnly Property CashbookHistory As CashbookHistory
            Get
                If Not Me.FieldManager.FieldExists(_CashbookHistoryProperty) Then
                    Me.LoadProperty(_CashbookHistoryProperty, CashbookHistory.GetObject(Me.Id, False))
                End If
                Return GetProperty(_CashbookHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _ContractEnquiryProperty As PropertyInfo(Of ContractEnquiry) = RegisterProperty(Of ContractEnquiry)(Function(c) c.ContractEnquiry)
        ''' <summary>
        ''' Returns the <see cref="ContractEnquiry"/> field of this object.
        ''' </summary>
        ''' <returns>The ContractEnquiry field of this object.</returns>
        Public ReadOnly Property ContractEnquiry As ContractEnquiry
            Get
                If Not Me.FieldManager.FieldExists(_ContractEnquiryProperty) Then
                    Me.LoadProperty(_ContractEnquiryProperty, ContractEnquiry.GetObject(Me.Id))
                End If
                Return GetProperty(_ContractEnquiryProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobIncomeHistoryProperty As PropertyInfo(Of JobIncomeHistory) = RegisterProperty(Of JobIncomeHistory)(Function(c) c.JobIncomeHistory)
        ''' <summary>
        ''' Returns the <see cref="JobIncomeHistory"/> field of this object.
        ''' </summary>
        ''' <returns>The JobIncomeHistory field of this object.</returns>
        Public ReadOnly Property JobIncomeHistory As JobIncomeHistory
            Get
                If Not Me.FieldManager.FieldExists(_JobIncomeHistoryProperty) Then
                    Me.LoadProperty(_JobIncomeHistoryProperty, JobIncomeHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_JobIncomeHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobEstimateHistoryProperty As PropertyInfo(Of JobEstimateHistory) = RegisterProperty(Of JobEstimateHistory)(Function(c) c.JobEstimateHistory)
        ''' <summary>
        ''' Returns the <see cref="JobEstimateHistory"/> field of this object.
        ''' </summary>
        ''' <returns>The JobEstimateHistory field of this object.</returns>
        Public ReadOnly Property JobEstimateHistory As JobEstimateHistory
            Get
                If Not Me.FieldManager.FieldExists(_JobEstimateHistoryProperty) Then
                    Me.LoadProperty(_JobEstimateHistoryProperty, JobEstimateHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_JobEstimateHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _OrderHistoryProperty As PropertyInfo(Of OrderHistory) = RegisterProperty(Of OrderHistory)(Function(c) c.OrderHistory)
        ''' <summary>
        ''' Returns the <see cref="OrderHistory"/> field of this object.
        ''' </summary>
        ''' <returns>The OrderHistory field of this object.</returns>
        Public ReadOnly Property OrderHistory As OrderHistory
            Get
                If Not Me.FieldManager.FieldExists(_OrderHistoryProperty) Then
                    Me.LoadProperty(_OrderHistoryProperty, OrderHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_OrderHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _RequisitionHistoryProperty As PropertyInfo(Of RequisitionHistory) = RegisterProperty(Of RequisitionHistory)(Function(c) c.RequisitionHistory)
        ''' <summary>
        ''' Returns the <see cref="RequisitionHistory"/> field of this object.
        ''' </summary>
        ''' <returns>The RequisitionHistory field of this object.</returns>
        Public ReadOnly Property RequisitionHistory As RequisitionHistory
            Get
                If Not Me.FieldManager.FieldExists(_RequisitionHistoryProperty) Then
                    Me.LoadProperty(_RequisitionHistoryProperty, RequisitionHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_RequisitionHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _QuoteHistoryProperty As PropertyInfo(Of QuoteHistory) = RegisterProperty(Of QuoteHistory)(Function(c) c.QuoteHistory)
        ''' <summary>
        ''' Returns the <see cref="QuoteHistory"/> field of this object.
        ''' </summary>
        ''' <returns>The QuoteHistory field of this object.</returns>
        Public ReadOnly Property QuoteHistory As QuoteHistory
            Get
                If Not Me.FieldManager.FieldExists(_QuoteHistoryProperty) Then
                    Me.LoadProperty(_QuoteHistoryProperty, QuoteHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_QuoteHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _DeliveryHistoryProperty As PropertyInfo(Of DeliveryHistory) = RegisterProperty(Of DeliveryHistory)(Function(c) c.DeliveryHistory)
        ''' <summary>
        ''' Returns the <see cref="DeliveryHistory"/> field of this object.
        ''' </summary>
        ''' <returns>The DeliveryHistory field of this object.</returns>
        Public ReadOnly Property DeliveryHistory As DeliveryHistory
            Get
                If Not Me.FieldManager.FieldExists(_DeliveryHistoryProperty) Then
                    Me.LoadProperty(_DeliveryHistoryProperty, DeliveryHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_DeliveryHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobInvoiceHistoryProperty As PropertyInfo(Of JobInvoiceHistory) = RegisterProperty(Of JobInvoiceHistory)(Function(c) c.JobInvoiceHistory)
        ''' <summary>
        ''' Returns the <see cref="JobInvoiceHistory"/> field of this object.
        ''' </summary>
        ''' <returns>The JobInvoiceHistory field of this object.</returns>
        Public ReadOnly Property JobInvoiceHistory As JobInvoiceHistory
            Get
                If Not Me.FieldManager.FieldExists(_JobInvoiceHistoryProperty) Then
                    Me.LoadProperty(_JobInvoiceHistoryProperty, JobInvoiceHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_JobInvoiceHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobSavedTransactionHistoryProperty As PropertyInfo(Of JobSavedTransactionHistory) = RegisterProperty(Of JobSavedTransactionHistory)(Function(c) c.JobSavedTransactionHistory)
        ''' <summary>
        ''' Returns the <see cref="JobSavedTransactionHistory"/> field of this object.
        ''' </summary>
        ''' <returns>The JobSavedTransactionHistory field of this object.</returns>
        Public ReadOnly Property JobSavedTransactionHistory As JobSavedTransactionHistory
            Get
                If Not Me.FieldManager.FieldExists(_JobSavedTransactionHistoryProperty) Then
                    Me.LoadProperty(_JobSavedTransactionHistoryProperty, JobSavedTransactionHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_JobSavedTransactionHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobVsActualBudgetHistoryProperty As PropertyInfo(Of JobVsActualBudgetHistory) = RegisterProperty(Of JobVsActualBudgetHistory)(Function(c) c.JobVsActualBudgetHistory)
        ''' <summary>
        ''' Returns the <see cref="JobVsActualBudgetHistory"/> field of this object.
        ''' </summary>
        ''' <returns>The JobVsActualBudgetHistory field of this object.</returns>
        Public ReadOnly Property JobVsActualBudgetHistory As JobVsActualBudgetHistory
            Get
                If Not Me.FieldManager.FieldExists(_JobVsActualBudgetHistoryProperty) Then
                    Me.LoadProperty(_JobVsActualBudgetHistoryProperty, JobVsActualBudgetHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_JobVsActualBudgetHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _RetentionHistoryProperty As PropertyInfo(Of RetentionHistory) = RegisterProperty(Of RetentionHistory)(Function(c) c.RetentionHistory)
        ''' <summary>
        ''' Returns the <see cref="RetentionHistory"/> field of this object.
        ''' </summary>
        ''' <returns>The RetentionHistory field of this object.</returns>
        Public ReadOnly Property RetentionHistory As RetentionHistory
            Get
                If Not Me.FieldManager.FieldExists(_RetentionHistoryProperty) Then
                    Me.LoadProperty(_RetentionHistoryProperty, RetentionHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_RetentionHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Three properties share this one field: ClearChangeLogHistory, ChangeLog and
        ''' ChangeLogHistory. Whichever is read first loads the list, and the others reuse it. It is
        ''' registered against ChangeLogHistory.
        ''' </summary>
        Private Shared ReadOnly _ChangeLogProperty As PropertyInfo(Of ChangeLogInfoList) = RegisterProperty(Of ChangeLogInfoList)(Function(c) c.ChangeLogHistory)
        ''' <summary>
        ''' Use to clear the change log history
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ClearChangeLogHistory() As String
            Get
                ' This guard matches the ones in ChangeLog and ChangeLogHistory, so the list is
                ' fetched at most once, whichever of them runs first.
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList.GetList(Id))
                End If

                ' Returns the list's ClearChangeLogHistory value, loading the change log list
                ' first if no change log property has yet been read.
                Return (GetProperty(_ChangeLogProperty)).ClearChangeLogHistory
            End Get
        End Property

        ''' <summary>
        ''' Returns the <see cref="ChangeLog"/> field of this object.
        ''' </summary>
        ''' <returns>The ChangeLog field of this object.</returns>
        Public ReadOnly Property ChangeLog() As String
            Get
                If Not Me.FieldManager.FieldExists(_ChangeLogProperty) Then
                    Me.LoadProperty(_ChangeLogProperty, ChangeLogInfoList.GetList(Me.Id))
                End If
                ' The change log text is returned newest entry first (Descending), built from the
                ' shared cached list.
                Return GetProperty(_ChangeLogProperty).GetLog(ChangeLogInfoList.ChangeLogOrder.Descending)
            End Get
        End Property

        ''' <summary>
        ''' Returns the <see cref="ChangeLogHistory"/> field of this object.
        ''' </summary>
        ''' <returns>The ChangeLogHistory field of this object.</returns>
        Public ReadOnly Property ChangeLogHistory() As ChangeLogInfoList
            Get
                If Not Me.FieldManager.FieldExists(_ChangeLogProperty) Then
                    Me.LoadProperty(_ChangeLogProperty, ChangeLogInfoList.GetList(Me.Id))
                End If
                Return GetProperty(_ChangeLogProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds "{CreatedBy} - {short date}" as a single string.
        ''' </summary>
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedOn)
        ''' <summary>
        ''' Returns the <see cref="CreatedOn"/> field of this object.
        ''' </summary>
        ''' <returns>The CreatedOn field of this object.</returns>
        Public ReadOnly Property CreatedOn As String
            Get
                Return GetProperty(_CreatedOnProperty)

            End Get
        End Property

        ''' <summary>
        ''' Holds "{LastModifiedBy} - {short date}" as a single string.
        ''' </summary>
        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedOn)
        ''' <summary>
        ''' Returns the <see cref="LastModifiedOn"/> field of this object.
        ''' </summary>
        ''' <returns>The LastModifiedOn field of this object.</returns>
        Public ReadOnly Property LastModifiedOn As String
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _DocumentStoreProperty As PropertyInfo(Of DocumentStoreInfoList) = RegisterProperty(Of DocumentStoreInfoList)(Function(c) c.DocumentStore)
        ''' <summary>
        ''' Returns the <see cref="DocumentStore"/> field of this object.
        ''' </summary>
        ''' <returns>The DocumentStore field of this object.</returns>
        Public ReadOnly Property DocumentStore() As DocumentStoreInfoList
            Get
                If Not Me.FieldManager.FieldExists(_DocumentStoreProperty) Then
                    ' Passes the type of Calvefen.Vision.Platform.JobCosting.Job, not this enquiry
                    ' Job. The list is looked up under that type together with this Id.
                    Me.LoadProperty(_DocumentStoreProperty, Common.Enquiry.DocumentStoreInfoList(Of DocumentStoreInfoList).GetList(Me.Id, GetType(Calvefen.Vision.Platform.JobCosting.Job)))
                End If
                Return GetProperty(_DocumentStoreProperty)
            End Get
        End Property

        Private Shared ReadOnly _PicturesProperty As PropertyInfo(Of PictureInfoList) = RegisterProperty(Of PictureInfoList)(Function(c) c.Pictures)
        ''' <summary>
        ''' Returns the <see cref="Pictures"/> field of this object.
        ''' </summary>
        ''' <returns>The Pictures field of this object.</returns>
        Public ReadOnly Property Pictures() As PictureInfoList
            Get
                If Not Me.FieldManager.FieldExists(_PicturesProperty) Then
                    ' Pictures are looked up under the same JobCosting.Job type and Id as the
                    ' document store.
                    Me.LoadProperty(_PicturesProperty, Common.Enquiry.PictureInfoList(Of PictureInfoList).GetList(Me.Id, GetType(Calvefen.Vision.Platform.JobCosting.Job)))
                End If
                Return GetProperty(_PicturesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds a list such as "Orders, Costs" or "None", built by FormatCreditHold.
        ''' </summary>
        Private Shared ReadOnly _CreditHoldProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreditHold)
        ''' <summary>
        ''' Returns the <see cref="CreditHold"/> field of this object.
        ''' </summary>
        ''' <returns>The CreditHold field of this object.</returns>
        Public ReadOnly Property CreditHold() As String
            Get
                Return GetProperty(_CreditHoldProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreditHoldReasonProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreditHoldReason)
        ''' <summary>
        ''' Returns the <see cref="CreditHoldReason"/> field of this object.
        ''' </summary>
        ''' <returns>The CreditHoldReason field of this object.</returns>
        Public ReadOnly Property CreditHoldReason() As String
            Get
                Return GetProperty(_CreditHoldReasonProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActivityHistoryProperty As PropertyInfo(Of ActivityHistory) = RegisterProperty(Of ActivityHistory)(Function(c) c.ActivityHistory)
        ''' <summary>
        ''' Returns the <see cref="ActivityHistory"/> field of this object.
        ''' </summary>
        ''' <returns>The ActivityHistory field of this object.</returns>
        Public ReadOnly Property ActivityHistory As ActivityHistory
            Get
                If Not Me.FieldManager.FieldExists(_ActivityHistoryProperty) Then
                    Me.LoadProperty(_ActivityHistoryProperty, ActivityHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_ActivityHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _CaseFileHistoryProperty As PropertyInfo(Of CaseFileHistory) = RegisterProperty(Of CaseFileHistory)(Function(c) c.CaseFileHistory)
        ''' <summary>
        ''' Returns the <see cref="CaseFileHistory"/> field of this object.
        ''' </summary>
        ''' <returns>The CaseFileHistory field of this object.</returns>
        Public ReadOnly Property CaseFileHistory As CaseFileHistory
            Get
                If Not Me.FieldManager.FieldExists(_CaseFileHistoryProperty) Then
                    Me.LoadProperty(_CaseFileHistoryProperty, CaseFileHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_CaseFileHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' JobAppointments holds a JobSchedulerEnquiry for this job, loaded on first read.
        ''' </summary>
        Private Shared ReadOnly _JobAppointmentsProperty As PropertyInfo(Of JobSchedulerEnquiry) = RegisterProperty(Of JobSchedulerEnquiry)(Function(c) c.JobAppointments)
        ''' <summary>
        ''' Returns the <see cref="JobAppointments"/> field of this object.
        ''' </summary>
        ''' <returns>The JobAppointments field of this object.</returns>
        Public ReadOnly Property JobAppointments As JobSchedulerEnquiry
            Get
                If Not Me.FieldManager.FieldExists(_JobAppointmentsProperty) Then
                    Me.LoadProperty(_JobAppointmentsProperty, JobSchedulerEnquiry.GetObject(Me.Id))
                End If
                Return GetProperty(_JobAppointmentsProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCode)
        ''' <summary>
        ''' Returns the <see cref="AnalysisCode"/> field of this object.
        ''' </summary>
        ''' <returns>The AnalysisCode field of this object.</returns>
        Public ReadOnly Property AnalysisCode As String
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentative)
        ''' <summary>
        ''' Returns the <see cref="SalesRepresentative"/> field of this object.
        ''' </summary>
        ''' <returns>The SalesRepresentative field of this object.</returns>
        Public ReadOnly Property SalesRepresentative As String
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property

        ''' <summary>
        ''' The backing field is named _StockTransferHistoryProperty but is registered against
        ''' StockTransfers. Both names refer to the same value.
        ''' </summary>
        Private Shared ReadOnly _StockTransferHistoryProperty As PropertyInfo(Of JobStockTransferHistory) = RegisterProperty(Of JobStockTransferHistory)(Function(c) c.StockTransfers)
        ''' <summary>
        ''' Returns the <see cref="StockTransfers"/> field of this object.
        ''' </summary>
        ''' <returns>The StockTransfers field of this object.</returns>
        Public ReadOnly Property StockTransfers As JobStockTransferHistory
            Get
                If Not Me.FieldManager.FieldExists(_StockTransferHistoryProperty) Then
                    Me.LoadProperty(_StockTransferHistoryProperty, JobStockTransferHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_StockTransferHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' The backing field is named _TimeSheetHistoryProperty but is registered against
        ''' Timesheets.
        ''' </summary>
        Private Shared ReadOnly _TimeSheetHistoryProperty As PropertyInfo(Of JobTimeSheetHistory) = RegisterProperty(Of JobTimeSheetHistory)(Function(c) c.Timesheets)
        ''' <summary>
        ''' Returns the <see cref="Timesheets"/> field of this object.
        ''' </summary>
        ''' <returns>The Timesheets field of this object.</returns>
        Public ReadOnly Property Timesheets As JobTimeSheetHistory
            Get
                If Not Me.FieldManager.FieldExists(_TimeSheetHistoryProperty) Then
                    Me.LoadProperty(_TimeSheetHistoryProperty, JobTimeSheetHistory.GetObject(Me.Id))
                End If
                Return GetProperty(_TimeSheetHistoryProperty)
            End Get
        End Property

#End Region

#Region " Events "

#Region " Constructor "

        Private Sub CallbackMethod(Of T)(ByVal sender As Object, ByVal e As DataPortalResult(Of T))
            Me.LoadProperty(_DocumentsProperty, e.Object)
            OnPropertyChanged(_DocumentsProperty.Name)
        End Sub

        ''' <summary>
        ''' Creates a new Job.
        ''' </summary>

        Private Sub New()

        End Sub


#End Region

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Returns an instance of the <see cref="Job"/> class.
        ''' </summary>
        ''' <param name="Id">The value of the <see cref="Job"/>'s id.</param>
        ''' <returns>The requested <see cref="Job"/></returns>
        Public Shared Function GetObject(ByVal Id As Integer) As Job
            ' The SingleCriteria of Job and Integer routes this call to the DataPortal_Fetch
            ' overload below.
            Return DataPortal.Fetch(Of Job)(New SingleCriteria(Of Job, Integer)(Id))
        End Function


        ''' <summary>
        ''' Retrieves the requested <see cref="Job"/>.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Job, Integer))
            ' The connection comes from the Platform connection type of the company manager. The
            ' Using blocks dispose the command, reader and connection even when the fetch throws.
            Using cm = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using command = cm.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    ' This stored procedure must return the job row first, then cost centres, then
                    ' stages, to match the reads below.
                    command.CommandText = "[jc].[getJobEnquiry]"

                    ' The criteria value is passed unchanged as @JobId. Id is later read back from
                    ' the JobId column rather than copied from the criteria.
                    command.Parameters.AddWithValue("@JobId", criteria.Value)

                    ' The command's reader is wrapped in ExtendedSafeDataReader, which supplies
                    ' the typed getters used below.
                    Using reader As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
                        With reader
                            ' Only the first row of the first result set is read. When it is
                            ' missing, the Else branch throws, and cost centres and stages are
                            ' never loaded.
                            If .Read Then


                                ' Id comes from the returned row, so it reflects what the
                                ' procedure returned for @JobId.
                                LoadProperty(_IdProperty, .GetInteger("JobId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                                LoadProperty(_RemarksProperty, .GetString("Remarks"))
                                LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))
                                ' CustomerOrder is filled from the CustomerOrderNumber column.
                                LoadProperty(_CustomerOrderProperty, .GetString("CustomerOrderNumber"))
                                LoadProperty(_AdvancedJobProperty, .GetBoolean("AdvancedJob"))
                                ' An Integer column is loaded into the Decimal DaysQuoteAppliesFor
                                ' property. The template's days value, by contrast, stays Integer.
                                LoadProperty(_DaysQuoteAppliesForProperty, .GetInteger("DaysQuoteAppliesFor"))
                                ' Dates are held as strings formatted with "{0:d}", the current
                                ' culture's short date pattern at fetch time. Changing the culture
                                ' later does not reformat an already loaded Job.
                                LoadProperty(_StartDateProperty, String.Format("{0:d}", .GetDateTime("StartDate")))
                                LoadProperty(_TargetCompletionDateProperty, String.Format("{0:d}", .GetDateTime("TargetCompletionDate")))
                                ' The property is set here and then set again by the branch below.
                                ' Only the result of that branch is kept.
                                LoadProperty(_ActualCompletionDateProperty, String.Format("{0:d}", .GetDateTime("ActualCompletionDate")))
                                ' Only a completion date later than Date.MinValue is shown. Any
                                ' other value leaves the property as Nothing, so an incomplete job
                                ' shows a blank completion date rather than a formatted minimum
                                ' date.
                                If .GetDateTime("ActualCompletionDate") > Date.MinValue Then
                                    LoadProperty(_ActualCompletionDateProperty, String.Format("{0:d}", .GetDateTime("ActualCompletionDate")))
                                Else
                                    ' Nothing here overwrites the value loaded just above.
                                    ' ActualCompletionDate can therefore be null, while StartDate
                                    ' and TargetCompletionDate always hold formatted text.
                                    LoadProperty(_ActualCompletionDateProperty, Nothing)
                                End If

                                LoadProperty(_LabourMarkUpProperty, .GetDecimal("LabourMarkUp"))
                                LoadProperty(_MaterialMarkUpProperty, .GetDecimal("MaterialMarkUp"))
                                LoadProperty(_PurchaseMarkUpProperty, .GetDecimal("PurchaseMarkUp"))
                                LoadProperty(_SubContractMarkUpProperty, .GetDecimal("SubContractMarkUp"))
                                LoadProperty(_EquipmentMarkUpProperty, .GetDecimal("EquipmentMarkUp"))
                                LoadProperty(_NotesProperty, .GetString("Notes"))
                                LoadProperty(_GroupCodeProperty, .GetString("GroupCode"))
                                LoadProperty(_GroupDescriptionProperty, .GetString("GroupDescription"))
                                LoadProperty(_PriorityCodeProperty, .GetString("PriorityCode"))
                                LoadProperty(_PriorityDescriptionProperty, .GetString("PriorityDescription"))
                                LoadProperty(_SortCodeCodeProperty, .GetString("SortCodeCode"))
                                LoadProperty(_SortCodeDescriptionProperty, .GetString("SortCodeDescription"))
                                LoadProperty(_StatusCodeProperty, .GetString("StatusCode"))
                                LoadProperty(_StatusDescriptionProperty, .GetString("StatusDescription"))
                                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                                LoadProperty(_ProjectNameProperty, .GetString("ProjectName"))
                                LoadProperty(_JobPostByMethodProperty, .GetString("JobPostByMethod"))
                                LoadProperty(_JobTemplateCodeProperty, .GetString("JobTemplateCode"))
                                LoadProperty(_JobTemplateDescriptionProperty, .GetString("JobTemplateDescription"))
                                LoadProperty(_JobTemplateAdvancedJobProperty, .GetBoolean("JobTemplateAdvancedJob"))
                                LoadProperty(_JobTemplateJobPostByMethodProperty, .GetString("JobTemplateJobPostByMethod"))
                                ' The template markup columns are read by names spelled "Markup".
                                ' These names must match the procedure's output columns exactly as
                                ' written.
                                LoadProperty(_JobTemplateLabourMarkUpProperty, .GetDecimal("JobTemplateLabourMarkup"))
                                LoadProperty(_JobTemplateMaterialMarkUpProperty, .GetDecimal("JobTemplateMaterialMarkup"))
                                LoadProperty(_JobTemplatePurchaseMarkUpProperty, .GetDecimal("JobTemplatePurchaseMarkup"))
                                LoadProperty(_JobTemplateSubContractMarkUpProperty, .GetDecimal("JobTemplateSubContractMarkup"))
                                LoadProperty(_JobTemplateEquipmentMarkUpProperty, .GetDecimal("JobTemplateEquipmentMarkup"))
                                LoadProperty(_JobTemplateDaysQuoteAppliesForProperty, .GetInteger("JobTemplateDaysQuoteAppliesFor"))
                                LoadProperty(_CustomerIdProperty, .GetInteger("CustomerId"))
                                LoadProperty(_CustomerCodeProperty, .GetString("CustomerCode"))
                                LoadProperty(_CustomerNameProperty, .GetString("CustomerName"))

                                ' The four stop flags from the customer row are folded into one
                                ' display string. The individual flags are not stored, so callers
                                ' cannot test them separately.
                                LoadProperty(_CreditHoldProperty, FormatCreditHold(.GetBoolean("StopOrders"),
                                                                                   .GetBoolean("StopInvoices"),
                                                                                   .GetBoolean("StopEstimates"),
                                                                                   .GetBoolean("StopCosts")))
                                ' The hold reason is stored as returned, independent of whether
                                ' any stop flag is set.
                                LoadProperty(_CreditHoldReasonProperty, .GetString("HoldReason"))
                                ' Code and name are combined into one display string by
                                ' FormatCodeAndDescription. The separate sales representative code
                                ' is not kept.
                                LoadProperty(_SalesRepresentativeProperty, CommonCommands.FormatCodeAndDescription(.GetString("SalesRepresentativeCode"), .GetString("SalesRepresentativeName")))
                                ' Analysis code and description are combined the same way, so
                                ' AnalysisCode holds display text rather than the bare code.
                                LoadProperty(_AnalysisCodeProperty, CommonCommands.FormatCodeAndDescription(.GetString("AnalysisCode"), .GetString("AnalysisCodeDescription")))
                                ' The audit stamp is one display string of the form
                                ' "{LastModifiedBy} - {short date}". The separate user name and
                                ' date are not kept on this object.
                                LoadProperty(_LastModifiedOnProperty, String.Format("{0} - {1:d}", .GetString("LastModifiedBy"), .GetDateTime("LastModifiedOn")))
                                ' The created stamp uses the same "{user} - {short date}" form as
                                ' the last modified stamp above.
                                LoadProperty(_CreatedOnProperty, String.Format("{0} - {1:d}", .GetString("CreatedBy"), .GetDateTime("CreatedOn")))

                                ' The procedure returns three result sets in a fixed order: the
                                ' job row, then cost centres, then stages. NextResult moves the
                                ' same reader on to the next set, so these two steps must stay in
                                ' the same order as the procedure's output.
                                ' JobCostCentreList.GetList reads only the current set.
                                .NextResult()
                                LoadProperty(_CostCentresProperty, JobCostCentreList.GetList(reader))

                                ' The second NextResult moves from the cost centre set to the
                                ' stage set. JobStageList.GetList therefore receives the reader
                                ' positioned on the third result set.
                                .NextResult()
                                LoadProperty(_StagesProperty, JobStageList.GetList(reader))

                            Else
                                ' An unknown job id ends the fetch with DoesNotExistException for
                                ' this type. No partially loaded Job is returned to the caller of
                                ' GetObject.
                                Throw New DoesNotExistException(GetType(Job))
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' This builds a comma-separated list of what is stopped, always in the order Orders,
        ''' Invoices, Estimates, Costs. With only invoices and costs stopped the result is
        ''' "Invoices, Costs"; with all four it is "Orders, Invoices, Estimates, Costs"; with none
        ''' it is "None".
        ''' </summary>
        Private Function FormatCreditHold(stopOrders As Boolean, stopInvoices As Boolean, stopEstimates As Boolean, stopCosts As Boolean) As String
            Dim credit As New StringBuilder
            ' Orders is appended first and with no separator, because nothing can precede it.
            If stopOrders Then
                credit.Append("Orders")
            End If
            If stopInvoices Then
                ' A ", " separator goes in only when something is already in the builder. A single
                ' stopped item therefore never starts or ends with a comma.
                credit.AppendFormat(String.Format("{0}Invoices", If(String.IsNullOrEmpty(credit.ToString), String.Empty, ", ")))
            End If
            If stopEstimates Then
                credit.AppendFormat(String.Format("{0}Estimates", If(String.IsNullOrEmpty(credit.ToString), String.Empty, ", ")))
            End If
            If stopCosts Then
                credit.AppendFormat(String.Format("{0}Costs", If(String.IsNullOrEmpty(credit.ToString), String.Empty, ", ")))
            End If
            ' With no flag set the result is "None", so CreditHold is never an empty string after
            ' a fetch.
            If credit.Length = 0 Then
                credit.Append("None")
            End If
            ' The text depends only on the four flags, so the same flags always give the same
            ' string.
            Return credit.ToString
        End Function

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' These are cached custom view results keyed by the view's Name. Each name is fetched once
        ''' per Job instance, and later calls return the same DataSet until a new Job is fetched.
        ''' </summary>
        Private _customViewData As New Dictionary(Of String, DataSet)
        ''' <summary>
        ''' Returns the DataSet for the given custom view, loading it on first request for that view
        ''' name.
        ''' </summary>
        Public Function GetCustomViewData(info As ExternalDataViewerInfo) As System.Data.DataSet Implements ICustomViewData.GetCustomViewData
            ' Two views with the same Name share one cache entry. The second view gets whatever
            ' data was loaded for the first.
            If Not _customViewData.ContainsKey(info.Name) Then
                ' Data is fetched through CustomView for this job's Id, so the Job must already be
                ' fetched before a view is requested.
                _customViewData.Add(info.Name, CustomView.GetCustomViewData(info, Me.Id))
            End If
            ' Returns the cached DataSet, which is the same object on every call for that name.
            Return _customViewData(info.Name)
        End Function

#End Region


    End Class
End Namespace
