' Holds the filter and grouping choices for the cost-versus-estimate job costing report as CSLA
' managed properties, and turns them into a call to the [rpt].[CostVsEstimate] stored procedure.
' Each property carries a ReportParameter attribute with an editor control type, a Filtering or
' Sorting category and a position. For id lists, that attribute also holds a SQL lookup that joins
' the matching codes into one comma-separated string. The constructor seeds the id lists and other
' defaults and then checks rules. GetReport obtains an instance through the inherited factory, and
' GetReportData copies the current property values into command parameters and loads three named
' result tables.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Reporting.JobCosting


Namespace Reporting.JobCosting

	<Serializable()>
    Public Class CostVsEstimateReportPlatform
        Inherits ReportingBusinessBase(Of CostVsEstimateReportPlatform)

#Region " Properties "

        ''' <summary>
        ''' Registered with the friendly name "Jobs" instead of the property name; CSLA uses the
        ''' friendly name wherever a display name is needed, such as in rule messages.
        ''' </summary>
        Private Shared ReadOnly _JobIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobId, "Jobs")
        ''' <summary>
        ''' The lookup SQL walks every job whose JobId is in the {0} list and appends its Code with
        ''' a comma separator, so several selected jobs come back as one string such as "A,B".
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[Job] WHERE [JobId] IN ({0});SELECT @Output")>
        <ReportRequired()>
        Public Property JobId() As String
            Get
                Return GetProperty(_JobIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_JobIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Unlike the filters, this parameter is in the Sorting category at position 1, and the
        ''' enumeration type is handed to the attribute for the look-up editor.
        ''' </summary>
        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of CostVsEstimateReportGroupBy) = RegisterProperty(Of CostVsEstimateReportGroupBy)(Function(c) c.GroupBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(CostVsEstimateReportGroupBy), 1, "")>
        Public Property GroupBy() As CostVsEstimateReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(ByVal value As CostVsEstimateReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
        <ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, 2, "")>
        Public Property EndDate() As DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[JobGroup] WHERE [JobGroupId] IN ({0});SELECT @Output")>
        <ReportRequired()>
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
        <ReportRequired()>
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CostCentresProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCentres)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CostCentreCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[CostCentre] WHERE [CostCentreId] IN ({0});SELECT @Output")>
        <ReportRequired()>
        Public Property CostCentres() As String
            Get
                Return GetProperty(_CostCentresProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CostCentresProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StagesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Stages)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.StageCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[Stage] WHERE [StageId] IN ({0});SELECT @Output")>
        <ReportRequired()>
        Public Property Stages() As String
            Get
                Return GetProperty(_StagesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_StagesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CostCategoriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCategories)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CostCategoryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[CostCategory] WHERE [CostCategoryId] IN ({0});SELECT @Output")>
        <ReportRequired()>
        Public Property CostCategories() As String
            Get
                Return GetProperty(_CostCategoriesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CostCategoriesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Project is a single integer id, not a list: its lookup uses "= {0}" and formats one row
        ''' as "Code (Name)", and GetReportData sends it with AddWithValue rather than as a table
        ''' parameter.
        ''' </summary>
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 9, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")>
        Public Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 10, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")>
        <ReportRequired()>
        Public Property Customers() As String
            Get
                Return GetProperty(_CustomersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CustomersProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The field is named for StaffId but registered against the Staff property. Staff and
        ''' StaffType have no ReportRequired attribute and are not seeded in the constructor, so
        ''' they keep their registered default.
        ''' </summary>
        Private Shared ReadOnly _StaffIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Staff)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.StaffCheckedComboBoxEdit", ParameterControlCategory.Filtering, 11, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Staff] WHERE [StaffId] IN ({0});SELECT @Output")>
        Public Property Staff() As String
            Get
                Return GetProperty(_StaffIdProperty)
            End Get
            Set(ByVal value As String)
                Me.SetProperty(_StaffIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StaffTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StaffType)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.StaffTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 12, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[StaffType] WHERE [StaffTypeId] IN ({0});SELECT @Output")>
        Public Property StaffType() As String
            Get
                Return GetProperty(_StaffTypeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_StaffTypeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 13, "")>
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeSubProjectsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProjects)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 15, "")>
        Public Property IncludeSubProjects() As Boolean
            Get
                Return GetProperty(_IncludeSubProjectsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeSubProjectsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _HideQuantityColumnsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HideQuantityColumns)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 16, "")>
        Public Property HideQuantityColumns() As Boolean
            Get
                Return GetProperty(_HideQuantityColumnsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_HideQuantityColumnsProperty, value)
            End Set
        End Property

#End Region

#Region "Overrides"

        ''' <summary>
        ''' Any source list handed to the report is stored as the job id list, replacing the "-2"
        ''' default and whatever jobs were picked.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal value As String)
                JobId = value
            End Set
        End Property

        ''' <summary>
        ''' While IsSerialized reports True, every property is writable and the base authorization
        ''' check is skipped; otherwise the base class decides.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If IsSerialized() Then
                Return True
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            Dim rule As Csla.Validation.ValidationRules = ValidationRules
        End Sub

#End Region

#Region "Constructors"

        ''' <summary>
        ''' LoadProperty sets each default without the authorization and rule checks that
        ''' SetProperty applies, and CheckRules then runs every rule once so the broken-rule state
        ''' matches these starting values.
        ''' </summary>
        Public Sub New()
            ' Each multi-select id list starts as the string "-2" and is passed to the procedure
            ' unchanged unless a value is chosen.
            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_JobIdProperty, "-2")
            LoadProperty(_CostCentresProperty, "-2")
            LoadProperty(_StagesProperty, "-2")
            LoadProperty(_CostCategoriesProperty, "-2")
            LoadProperty(_CustomersProperty, "-2")
            LoadProperty(_GroupByProperty, CostVsEstimateReportGroupBy.Code)
            ' The end date comes from the system date held by the user defaults manager, not from
            ' the machine clock.
            LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_IncludeInactiveProperty, False)
            LoadProperty(_HideQuantityColumnsProperty, True)
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Passes the report title "Cost vs Estimate" and the given template name to the inherited
        ''' GetObject factory.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As CostVsEstimateReportPlatform
            Return GetObject("Cost vs Estimate", defaultTemplate)
        End Function

        Public Overrides Function GetReportData() As DataSet
            ' Both the connection manager and the command sit in Using blocks, so they are
            ' disposed whether the data set is returned or an exception escapes.
            Using cn As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[CostVsEstimate]")
                    ' Multi-select id strings go through the AddTableParameter extension, while
                    ' the project id, the two flags and the end date go through AddWithValue; each
                    ' name must match a parameter of [rpt].[CostVsEstimate].
                    cmd.Parameters.AddTableParameter("@JobId", JobId)
                    cmd.Parameters.AddTableParameter("@GroupId", Groups)
                    cmd.Parameters.AddTableParameter("@CostCentreId", CostCentres)
                    cmd.Parameters.AddTableParameter("@StageId", Stages)
                    cmd.Parameters.AddTableParameter("@CostCategoryId", CostCategories)
                    cmd.Parameters.AddTableParameter("@CustomerId", Customers)
                    cmd.Parameters.AddTableParameter("@SortCodeId", SortCodes)
                    cmd.Parameters.AddWithValue("@ProjectId", Project)
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    cmd.Parameters.AddWithValue("@IncludeSubProjects", IncludeSubProjects)
                    cmd.Parameters.AddWithValue("@EndDate", EndDate)
                    cmd.Parameters.AddTableParameter("@StaffId", Staff)
                    cmd.Parameters.AddTableParameter("@StaffTypeId", StaffType)

                    ' The three names are handed to LoadDataSet for the procedure's result tables,
                    ' in order, so report templates bind to Company, JobTable and Transactions.
                    Return LoadDataSet(cmd, New String() {"Company", "JobTable", "Transactions"})
                End Using
            End Using
        End Function

#End Region

#Region "Parameter Enumeration"

        ''' <summary>
        ''' The explicit start at 1 makes Code 1, Name 2 and SortCode 3, so a GroupBy value of 0
        ''' matches no member.
        ''' </summary>
        Public Enum CostVsEstimateReportGroupBy
            Code = 1
            Name
            SortCode
        End Enum

#End Region

    End Class

End Namespace
