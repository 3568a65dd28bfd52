' Holds the parameters for a purchase requisition list report and turns them into a DataSet. The
' sort, grouping, date and filter properties are CSLA managed properties, and the report UI edits
' them through their ReportParameter attributes. CanWriteProperty locks the dates unless the
' period choice is Custom, and locks IncludeSubProjects while no project is chosen. The business
' rules derive the dates from the period choice and clear IncludeSubProjects when there is no
' project. The constructor seeds the defaults and runs those rules once, and GetReportData sends
' the filters to a stored procedure.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Creditors

    <Serializable()>
    Public Class PurchaseRequisitionListReportPlatform
        Inherits ReportingBusinessBase(Of PurchaseRequisitionListReportPlatform)
        Implements IDateRange

        ''' <summary>
        ''' Values are fixed explicitly, so the stored integer for each sort option stays stable if
        ''' members are reordered.
        ''' </summary>
        Public Enum PurchaseRequisitionReportSortBy
            SupplierCode = 0
            SupplierName = 1
        End Enum

        ''' <summary>
        ''' The constructor starts with None, so the report is ungrouped until the user picks a
        ''' grouping.
        ''' </summary>
        Public Enum PurchaseRequisitionListReportGroupBy
            None
            SupplierSortCode
            SupplierGroup
            RequestedBy
            NextAssessor
            ApprovalGroup
        End Enum

#Region " Business Properties and Methods "

#Region " Property Definitions "

        ''' <summary>
        ''' Each registered PropertyInfo is the key passed to GetProperty, SetProperty and
        ''' LoadProperty. The lambda names the property for CSLA, and CanWriteProperty and the rules
        ''' compare against its Name.
        ''' </summary>
        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of PurchaseRequisitionReportSortBy) = RegisterProperty(Of PurchaseRequisitionReportSortBy)(Function(c) c.SortBy)

        <ReportParameter(
         "Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit",
         ParameterControlCategory.Sorting,
         GetType(PurchaseRequisitionReportSortBy),
         0)>
        Public Property SortBy() As PurchaseRequisitionReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal value As PurchaseRequisitionReportSortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of PurchaseRequisitionListReportGroupBy) = RegisterProperty(Of PurchaseRequisitionListReportGroupBy)(Function(c) c.GroupBy)

        <ReportParameter(
            "Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit",
            ParameterControlCategory.Sorting,
            GetType(PurchaseRequisitionListReportGroupBy),
            1)>
        Public Property GroupBy() As PurchaseRequisitionListReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(ByVal value As PurchaseRequisitionListReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Implements IDateRange. PeriodChoice drives the financial date range rules and decides,
        ''' in CanWriteProperty, whether StartDate and EndDate can be edited.
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = _
         RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)

        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Writable only while PeriodChoice is Custom. For other choices it is filled by the date
        ''' range rules, which run with property checks bypassed.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = _
         RegisterProperty(Of Date)(Function(c) c.StartDate)

        Public Property StartDate() As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = _
         RegisterProperty(Of Date)(Function(c) c.EndDate)

        Public Property EndDate() As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the selected supplier ids as one string and is sent as a table parameter. The
        ''' attribute's SQL replaces {0} with the ids and joins the matching supplier codes with
        ''' commas into an NVARCHAR(255) result. SourceList also writes here.
        ''' </summary>
        Private Shared ReadOnly _SuppliersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suppliers)

        <ReportParameter(
            "Calvefen.Vision.WinUI.Reporting.Controls.SupplierCheckedComboBoxEdit",
          ParameterControlCategory.Filtering,
          3,
          "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[Supplier] WHERE [SupplierId] IN ({0});SELECT @Output")>
        Public Property Suppliers() As String
            Get
                Return GetProperty(_SuppliersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SuppliersProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the supplier group ids. The attribute's SQL builds the same comma-joined code list
        ''' from [cr].[SupplierGroup].
        ''' </summary>
        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)

        <ReportParameter(
           "Calvefen.Vision.WinUI.Reporting.Controls.SupplierGroupCheckedComboBoxEdit",
         ParameterControlCategory.Filtering,
         4,
         "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[SupplierGroup] WHERE [SupplierGroupId] IN ({0});SELECT @Output")>
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the sort code ids. The constructor loads "-2" here, as it does for Groups and
        ''' Suppliers.
        ''' </summary>
        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)

        <ReportParameter(
            "Calvefen.Vision.WinUI.Reporting.Controls.SupplierSortCodeCheckedComboBoxEdit",
          ParameterControlCategory.Filtering,
          5,
          "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the analysis code ids. This is the same comma-joining query as the others, split
        ''' across concatenated string literals.
        ''' </summary>
        Private Shared ReadOnly _AnalysisCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodes)

        <ReportParameter(
            "Calvefen.Vision.WinUI.Reporting.Controls.CustomerAnalysisCodeCheckedComboBoxEdit",
          ParameterControlCategory.Filtering,
          6,
          "DECLARE @Output NVARCHAR(255) " &
          "SELECT @Output = COALESCE(@Output + ',', '') + [Code] " &
          "FROM [cm].[AnalysisCode] " &
          "WHERE [AnalysisCodeId] IN ({0});" &
          "SELECT @Output")>
        Public Property AnalysisCodes() As String
            Get
                Return GetProperty(_AnalysisCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AnalysisCodesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the requesting user ids. Its SQL joins UserName values rather than codes.
        ''' </summary>
        Private Shared ReadOnly _RequestedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.RequestedBy)

        <ReportParameter(
            "Calvefen.Vision.WinUI.Reporting.Controls.UserCheckedComboBoxEdit",
             ParameterControlCategory.Filtering,
             7,
             "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [UserName] FROM [admin].[User] WHERE [UserId] IN ({0});SELECT @Output")>
        Public Property RequestedBy() As String
            Get
                Return GetProperty(_RequestedByProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_RequestedByProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _NextAssessedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.NextAssessedBy)

        <ReportParameter(
            "Calvefen.Vision.WinUI.Reporting.Controls.UserCheckedComboBoxEdit",
              ParameterControlCategory.Filtering,
              8,
              "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [UserName] FROM [admin].[User] WHERE [UserId] IN ({0});SELECT @Output")>
        Public Property NextAssessedBy() As String
            Get
                Return GetProperty(_NextAssessedByProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NextAssessedByProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ApprovalGroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ApprovalGroups)

        <ReportParameter(
            "Calvefen.Vision.WinUI.Reporting.Controls.ApprovalGroupCheckedComboBoxEdit",
              ParameterControlCategory.Filtering,
              9,
              "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[ApprovalGroup] WHERE [ApprovalGroupId] IN ({0});SELECT @Output")>
        Public Property ApprovalGroups() As String
            Get
                Return GetProperty(_ApprovalGroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ApprovalGroupsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A single project id rather than a list. A value of 0 makes IncludeSubProjects read-only,
        ''' and a value of 0 or less makes ValidProject reset it. The attribute's SQL formats the
        ''' chosen project as "Code (Name)".
        ''' </summary>
        Public Shared _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        <ReportParameter(
            "Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit",
              ParameterControlCategory.Filtering,
              10,
              "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")>
        Public Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Only meaningful with a project selected. CanWriteProperty blocks it when Project is 0,
        ''' and ValidProject forces it back to False when Project is 0 or less.
        ''' </summary>
        Public Shared _IncludeSubProjectsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProjects)
        <ReportParameter(
              "DevExpress.XtraEditors.CheckEdit",
              ParameterControlCategory.Filtering,
              11)>
        Public Property IncludeSubProjects() As Boolean
            Get
                Return GetProperty(_IncludeSubProjectsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeSubProjectsProperty, value)
            End Set
        End Property

        Public Shared _IncludePreqWithoutSupplierProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludePreqWithoutSupplier)
        <ReportParameter(
              "DevExpress.XtraEditors.CheckEdit",
              ParameterControlCategory.Filtering,
              12)>
        Public Property IncludePreqWithoutSupplier() As Boolean
            Get
                Return GetProperty(_IncludePreqWithoutSupplierProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludePreqWithoutSupplierProperty, value)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' A source list set through the base class becomes the supplier filter. For example,
        ''' assigning "5,7" makes Suppliers "5,7".
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal value As String)
                Suppliers = value
            End Set
        End Property

        ''' <summary>
        ''' The checks run in order. While IsSerialized is true, every property is writable, so
        ''' state can be restored. Otherwise, the two project and period restrictions below are
        ''' applied before the base class decides.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Check if property name equals PropertyInfo.Name
            If IsSerialized Then Return True
            ' For example, with Project = 0 a write to IncludeSubProjects returns False. With
            ' Project = 12 it falls through to the next checks.
            If propertyName.Equals(_IncludeSubProjectsProperty.Name) AndAlso Project = 0 Then Return False

            ' For example, with PeriodChoice = CurrentPeriod, writes to StartDate or EndDate are
            ' refused. Only Custom lets the user type dates.
            If (propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name) _
                AndAlso PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' The base rules are added first. The date range helper then registers rules over the
        ''' three date properties, with UpdatePeriodChoice as the rule it calls.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                CommonRules.AddFinancialDateRangeRules(Of PurchaseRequisitionListReportPlatform)( _
                 Me.ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
                ' ValidProject runs whenever Project's rules are checked. Because
                ' IncludeSubProjects names Project as a dependent below, changing
                ' IncludeSubProjects also re-runs ValidProject.
                .AddRule(Of PurchaseRequisitionListReportPlatform)(AddressOf ValidProject, _ProjectProperty)
                .AddDependentProperty(_IncludeSubProjectsProperty, _ProjectProperty)
            End With
        End Sub

        ''' <summary>
        ''' Wraps the shared period rule in BypassPropertyChecks so it can assign StartDate and
        ''' EndDate even when CanWriteProperty would refuse them. The Using block restores normal
        ''' checks when the rule returns or throws.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As PurchaseRequisitionListReportPlatform, _
                   ByVal e As Csla.Validation.RuleArgs) As Boolean

            Using target.BypassPropertyChecks
                Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using

        End Function

        ''' <summary>
        ''' This rule never reports a broken rule, because it always returns True. It only corrects
        ''' state, using LoadProperty so the reset does not pass through CanWriteProperty or
        ''' retrigger rules. For example, Project = 0 with IncludeSubProjects = True leaves
        ''' IncludeSubProjects = False.
        ''' </summary>
        Private Shared Function ValidProject(ByVal target As PurchaseRequisitionListReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.Project <= 0 Then
                target.LoadProperty(_IncludeSubProjectsProperty, False)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Defaults are set with LoadProperty, so they skip write checks and rules during
        ''' construction. The remaining string filters stay at their type default.
        ''' </summary>
        Public Sub New()
            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_SuppliersProperty, "-2")
            LoadProperty(_SortByProperty, PurchaseRequisitionReportSortBy.SupplierCode)
            LoadProperty(_GroupByProperty, PurchaseRequisitionListReportGroupBy.None)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)

            ' Rules attached to PeriodChoice, including the date range rules registered above, run
            ' first for the CurrentPeriod default. Then all rules run so the object's initial
            ' validity reflects every property.
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ValidationRules.CheckRules()
        End Sub

#End Region


        ''' <summary>
        ''' The factory delegates to the base GetObject with the report title "Purchase
        ''' Requisitions" and the caller's template.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As PurchaseRequisitionListReportPlatform
            Return ReportingBusinessBase(Of PurchaseRequisitionListReportPlatform).GetObject( _
                "Purchase Requisitions", defaultTemplate)
        End Function

        ''' <summary>
        ''' Opens a platform company connection and builds a report command for
        ''' [rpt].[PurchaseRequisitionList]. Id-list strings go in as table parameters and scalars
        ''' go in by value. SortBy and GroupBy are not sent to the procedure. Both Using blocks
        ''' dispose the command and connection once the DataSet is loaded.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            'get SQL connection
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                'get command object
                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[PurchaseRequisitionList]")

                    'pass all parameters
                    cmd.Parameters.AddTableParameter("@SupplierId", Suppliers)
                    cmd.Parameters.AddTableParameter("@GroupId", Groups)
                    cmd.Parameters.AddTableParameter("@SortCodeId", SortCodes)
                    ' These are the dates currently held, whether typed under Custom or set by the
                    ' period rules.
                    cmd.Parameters.AddWithValue("@StartDate", StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", EndDate)
                    cmd.Parameters.AddTableParameter("@AnalysisCodeId", AnalysisCodes)
                    ' Project is passed as is, including 0 when no project is chosen.
                    ' IncludeSubProjects has already been reset to False in that case by
                    ' ValidProject.
                    cmd.Parameters.AddWithValue("@ProjectId", Project)
                    cmd.Parameters.AddWithValue("@IncludeSubProjects", IncludeSubProjects)
                    cmd.Parameters.AddWithValue("@IncludePreqWithoutSupplier", IncludePreqWithoutSupplier)

                    ' These three user and approval group filters are sent as table parameters,
                    ' like the supplier filters above.
                    cmd.Parameters.AddTableParameter("@RequestedById", RequestedBy)
                    cmd.Parameters.AddTableParameter("@NextAssessorId", NextAssessedBy)
                    cmd.Parameters.AddTableParameter("@ApprovalGroupId", ApprovalGroups)

                    ' The four table names are supplied in this order for the result sets loaded
                    ' by LoadDataSet, and the report template refers to the tables by these names.
                    Return LoadDataSet(cmd, "Company", "Supplier", "PurchaseRequisition", "PurchaseRequisitionLine")
                End Using
            End Using
        End Function
    End Class

End Namespace
