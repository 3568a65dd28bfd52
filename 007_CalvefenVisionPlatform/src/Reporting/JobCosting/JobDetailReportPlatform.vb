Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.JobCosting
    ''' <summary>
    ''' Job detail listing. Each list filter holds a comma-separated string of ids that is passed to
    ''' [rpt].[JobDetail] as a table parameter.
    ''' </summary>
    <Serializable()> _
    Public Class JobDetailReportPlatform
        Inherits ReportingBusinessBase(Of JobDetailReportPlatform)

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' The default sort is Code, loaded in the constructor. SortBy is not sent to
        ''' [rpt].[JobDetail] by GetReportData.
        ''' </summary>
        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of JobDetailReportSortBy) = _
            RegisterProperty(Of JobDetailReportSortBy)(Function(c) c.SortBy)
        ''' <summary>
        ''' Unlike the list filters, this parameter is in the Sorting category, and its lookup
        ''' string is empty.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(JobDetailReportSortBy), 0, "")> _
        Public Overloads Property SortBy() As JobDetailReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal value As JobDetailReportSortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The members start at 1, so a SortBy of 0 would match neither of them. That is why the
        ''' constructor loads Code rather than relying on the Integer default.
        ''' </summary>
        Public Enum JobDetailReportSortBy
            Code = 1
            Name = 2
        End Enum

        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Groups)
        ''' <summary>
        ''' {0} is replaced inside IN (...), so the value must be a comma-separated id list. The
        ''' joined codes are held in NVARCHAR(255), so a long selection is cut at 255 characters.
        ''' </summary>
        <ReportRequired()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 0, _
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[JobGroup] WHERE [JobGroupId] IN ({0});SELECT @Output")> _
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.SortCodes)
        <ReportRequired()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 1, _
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StatusIdProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Statuses)
        <ReportRequired()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobStatusCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, _
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Status] WHERE [StatusId] IN ({0});SELECT @Output")> _
        Public Property Statuses() As String
            Get
                Return GetProperty(_StatusIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_StatusIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Only Jobs passes an explicit friendly name to RegisterProperty. It is also the one
        ''' filter that SourceList overwrites.
        ''' </summary>
        Private Shared ReadOnly _JobsProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Jobs, "Jobs")
        <ReportRequired()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, _
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[Job] WHERE [JobId] IN ({0});SELECT @Output")> _
        Public Property Jobs() As String
            Get
                Return GetProperty(_JobsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_JobsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The integer after the category in each Filtering attribute runs from 0 for Groups to 10
        ''' for IncludeOnlyWithTransactions, in declaration order.
        ''' </summary>
        Private Shared ReadOnly _CostCentresProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.CostCentres)
        <ReportRequired()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CostCentreCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, _
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[CostCentre] WHERE [CostCentreId] IN ({0});SELECT @Output")> _
        Public Property CostCentres() As String
            Get
                Return GetProperty(_CostCentresProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CostCentresProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StagesProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Stages)
        <ReportRequired()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.StageCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, _
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[Stage] WHERE [StageId] IN ({0});SELECT @Output")> _
        Public Property Stages() As String
            Get
                Return GetProperty(_StagesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_StagesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Customers)
        <ReportRequired()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, _
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")> _
        Public Property Customers() As String
            Get
                Return GetProperty(_CustomersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CustomersProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Project takes a single id rather than a list. Its lookup uses = {0} instead of IN, and
        ''' it formats the result as Code (Name), so code P1 with name Main shows as "P1 (Main)".
        ''' </summary>
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Project)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 7, _
            "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")> _
        Public Property Project() As Integer
            Get
                ' The constructor never loads Project, so it stays at the Integer default of 0. In
                ' that case 0 is sent as @ProjectId.
                Return GetProperty(_ProjectProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeSubProjectsProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProjects)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 8, "")> _
        Public Property IncludeSubProjects() As Boolean
            Get
                Return GetProperty(_IncludeSubProjectsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeSubProjectsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 9, "")> _
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The constructor loads this switch as True, unlike the others.
        ''' </summary>
        Private Shared ReadOnly _IncludeOnlyWithTransactionsProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.IncludeOnlyWithTransactions)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 10, "")> _
        Public Property IncludeOnlyWithTransactions() As Boolean
            Get
                Return GetProperty(_IncludeOnlyWithTransactionsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeOnlyWithTransactionsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludedPictures As PropertyInfo(Of IncludedPictureType) = _
            RegisterProperty(Of IncludedPictureType)(Function(c) c.IncludedPictures)
        Public Property IncludedPictures() As IncludedPictureType
            Get
                Return GetProperty(_IncludedPictures)
            End Get
            Set(ByVal value As IncludedPictureType)
                SetProperty(_IncludedPictures, value)
            End Set
        End Property

        ''' <summary>
        ''' A source list replaces the Jobs filter, including its "-2" default, so the report is
        ''' limited to those job ids.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList As String
            Set(ByVal value As String)
                ' Only Jobs is replaced here. Groups, Statuses and the other list filters keep
                ' their current values, so they still narrow the job ids passed in.
                Jobs = value

            End Set

        End Property

        ''' <summary>
        ''' While IsSerialized is true every property accepts writes and the base check is skipped.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If Me.IsSerialized Then Return True
            ' When the object is not serialized, the base class decides whether the property may
            ' be written.
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' The class adds no rules of its own, so CheckRules in the constructor runs only the base
        ''' rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
        End Sub

#End Region

        ''' <summary>
        ''' The constructor is public, unlike the one in the job credit report. LoadProperty sets
        ''' the starting values directly rather than going through the public setters.
        ''' </summary>
        Public Sub New()
            '	Set any property defaults.
            LoadProperty(_SortCodesProperty, "-2")
            ' All seven list filters start as the same "-2" string. That string is sent unchanged
            ' to the procedure unless a user selection or SourceList replaces it.
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_JobsProperty, "-2")
            LoadProperty(_CostCentresProperty, "-2")
            LoadProperty(_StatusIdProperty, "-2")
            LoadProperty(_StagesProperty, "-2")
            LoadProperty(_CustomersProperty, "-2")

            ' SortBy, IncludeInactive, IncludeOnlyWithTransactions and IncludedPictures are given
            ' explicit starts here. Project and IncludeSubProjects are left at their type
            ' defaults.
            LoadProperty(_SortByProperty, JobDetailReportSortBy.Code)
            LoadProperty(_IncludeInactiveProperty, False)
            ' Unlike the other switches, this one starts True.
            LoadProperty(_IncludeOnlyWithTransactionsProperty, True)
            ' Once the defaults are in place, CheckRules validates the new object.
            LoadProperty(_IncludedPictures, IncludedPictureType.None)

            'Check Business Rules in new object
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' The report name is fixed as "Job Detail", and the caller supplies only the template.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As JobDetailReportPlatform
            Return GetObject("Job Detail", defaultTemplate)
        End Function

        Public Overrides Function GetReportData() As System.Data.DataSet
            ' This method gets its connection the same way as the job credit report, and both
            ' Using blocks close it after loading.
            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = Core.Data.ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[JobDetail]")
                    ' The parameter names are singular Id forms of the plural properties. Keep
                    ' them matched to the procedure's parameters.
                    cmd.Parameters.AddTableParameter("@JobId", Jobs)
                    ' Every list filter goes through AddTableParameter with its comma-separated
                    ' string. That covers the seven filters from Jobs through SortCodes.
                    cmd.Parameters.AddTableParameter("@GroupId", Groups)
                    cmd.Parameters.AddTableParameter("@StatusId", Statuses)
                    cmd.Parameters.AddTableParameter("@CostCentreId", CostCentres)
                    cmd.Parameters.AddTableParameter("@StageId", Stages)
                    cmd.Parameters.AddTableParameter("@CustomerId", Customers)
                    cmd.Parameters.AddTableParameter("@SortCodeId", SortCodes)

                    ' AddWithValue infers the SQL type from the value: Integer as int, Boolean as
                    ' bit, and the enum as its underlying integer.
                    cmd.Parameters.AddWithValue("@ProjectId", Project)
                    ' The three Boolean switches are sent as they stand. None of them depends on
                    ' another setting in this code.
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    cmd.Parameters.AddWithValue("@IncludeOnlyWithTransactions", IncludeOnlyWithTransactions)
                    cmd.Parameters.AddWithValue("@IncludeSubProjects", IncludeSubProjects)
                    cmd.Parameters.AddWithValue("@IncludedPictures", Me.IncludedPictures)

                    ' The report reads these tables by name, so the names must stay in the order
                    ' the procedure returns its result sets.
                    Dim ds As DataSet = LoadDataSet(cmd, _
                        New String() {"Company", "Job", "CostCategoryTable", "StageTable", "CostCentreTable", "PicturesList"})

                    ' The DataSet is returned after the connection has been disposed, so the
                    ' report reads the loaded tables without a live connection.
                    Return ds
                End Using
            End Using
        End Function

#End Region

    End Class
End Namespace
