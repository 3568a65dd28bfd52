' Holds the parameters of a service analysis report and loads its data from the Platform database.
' Each filter is a CSLA registered property whose ReportParameter attribute names an editor
' control, a parameter category, a display order and, for list filters, a SQL lookup that turns
' the chosen IDs into a comma-separated list of codes. The date range is tied to PeriodChoice:
' CanWriteProperty locks StartDate and EndDate unless the choice is Custom, and the shared
' financial date range rules set them through UpdatePeriodChoice when the choice changes.
' GetReportData passes the dates and every ID list to one stored procedure and loads its results
' into a DataSet with named tables.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Service

    ''' <summary>
    ''' Serializable so the whole parameter set, including the registered property values, can be
    ''' carried as one object; the generic base is given this type so the registered properties and
    ''' factory calls resolve against it.
    ''' </summary>
    <Serializable()> _
    Public Class ServiceAnalysisReportPlatform
        Inherits ReportingBusinessBase(Of ServiceAnalysisReportPlatform)
        Implements IDateRange

#Region "Business Methods"

#Region "Properties"
        ''' <summary>
        ''' Options for grouping the report output; the ReportParameter on GroupBy passes this enum
        ''' type to the lookup editor, and the constructor starts it at None (0).
        ''' </summary>
        Public Enum ServiceAnalysisReportGroupBy
            None = 0
            RequestType = 1
            Department = 2
            ServiceItem = 3
            Area = 4
            Staff = 5
            StaffType = 6

        End Enum

        ''' <summary>
        ''' Sort options start at 1 and have no zero member, so an unset value would match neither;
        ''' the constructor loads Code explicitly for that reason.
        ''' </summary>
        Public Enum ServiceAnalysisReportSortBy
            Code = 1
            Name = 2

        End Enum

        ''' <summary>
        ''' Registered with a lambda rather than a name string, so the CSLA property name follows
        ''' the GroupBy property if it is renamed.
        ''' </summary>
        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of ServiceAnalysisReportGroupBy) = RegisterProperty(Of ServiceAnalysisReportGroupBy)(Function(c) c.GroupBy)

        ''' <summary>
        ''' Placed under Sorting with order 0 and an empty SQL string, since the value comes from
        ''' the enum passed as the third argument rather than from a database lookup.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(ServiceAnalysisReportGroupBy), 0, "")> _
        Public Property GroupBy As ServiceAnalysisReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(value As ServiceAnalysisReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of ServiceAnalysisReportSortBy) = RegisterProperty(Of ServiceAnalysisReportSortBy)(Function(c) c.SortBy)

        ''' <summary>
        ''' Order 1 places this directly after GroupBy in the Sorting category.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(ServiceAnalysisReportSortBy), 1, "")> _
        Public Property SortBy As ServiceAnalysisReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal Value As ServiceAnalysisReportSortBy)
                SetProperty(_SortByProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' PeriodChoice drives whether StartDate and EndDate can be edited; see CanWriteProperty
        ''' and UpdatePeriodChoice.
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of Core.Enumerations.FinancialPeriodAndDateChoice) =
            RegisterProperty(Of Core.Enumerations.FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        ''' <summary>
        ''' Gets or sets the value for PeriodChoice.
        ''' </summary>
        <PropertyComparer(), ReportParameter("Calvefen.Vision.WinUI.Controls.PeriodChoiceComboBoxEdit", ParameterControlCategory.Filtering, 2, "")>
        Public Property PeriodChoice() As Core.Enumerations.FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return Me.GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As Core.Enumerations.FinancialPeriodAndDateChoice)
                Me.SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        ''' <summary>
        ''' Gets or sets the StartDate.
        ''' </summary>
        <PropertyComparer(), ReportParameter("Calvefen.Vision.WinUI.Controls.DateTimeEditor", ParameterControlCategory.Filtering, 2, "")>
        Public Property StartDate() As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        ''' <summary>
        ''' Gets or sets the EndDate.
        ''' </summary>
        <PropertyComparer(), ReportParameter("Calvefen.Vision.WinUI.Controls.DateTimeEditor", ParameterControlCategory.Filtering, 3, "")>
        Public Property EndDate() As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ServiceRequestProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceRequest, "ServiceRequest")
        <ReportRequired(),
         ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceRequestCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) " & _
                                                                                                                          "SELECT @Output = COALESCE(@Output +',', '') + [ServiceRequestNumber] " & _
                                                                                                                          "FROM [sv].[ServiceRequest] " & _
                                                                                                                          "WHERE [ServiceRequestId] IN ({0});" & _
                                                                                                                          "SELECT @Output")>
        Public Property ServiceRequest As String
            Get
                Return Getproperty(_ServiceRequestProperty)
            End Get
            Set(value As String)
                SetProperty(_ServiceRequestProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Group)
        ''' <summary>
        ''' Same concatenation pattern as ServiceRequest, but it reads the Code column of the group
        ''' table.
        ''' </summary>
        <ReportRequired(),
         ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) " & _
                                                                                                                        "SELECT @Output = COALESCE(@Output +',', '') + [Code] " & _
                                                                                                                        "FROM [sv].[ServiceGroup] " & _
                                                                                                                        "WHERE [ServiceGroupId] IN ({0});" & _
                                                                                                                        "SELECT @Output")>
        Public Property Group As String
            Get
                Return Getproperty(_GroupProperty)
            End Get
            Set(value As String)
                SetProperty(_GroupProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Status)
        <ReportRequired(),
         ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceStatusCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) " & _
                                                                                                                          "SELECT @Output = COALESCE(@Output +',', '') + [Code] " & _
                                                                                                                          "FROM [cm].[Status] " & _
                                                                                                                          "WHERE [StatusId] IN ({0});" & _
                                                                                                                          "SELECT @Output")>
        Public Property Status As String
            Get
                Return Getproperty(_StatusProperty)
            End Get
            Set(value As String)
                SetProperty(_StatusProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Priority)
        <ReportRequired(),
         ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServicePriorityCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) " & _
                                                                                                                              "SELECT @Output = COALESCE(@Output +',', '') + [Code] " & _
                                                                                                                              "FROM [cm].[Priority] " & _
                                                                                                                              "WHERE [PriorityId] IN ({0});" & _
                                                                                                                              "SELECT @Output")>
        Public Property Priority As String
            Get
                Return Getproperty(_PriorityProperty)
            End Get
            Set(value As String)
                SetProperty(_PriorityProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _RequestTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.RequestType)
        <ReportRequired(),
         ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.RequestTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8, "DECLARE @Output NVARCHAR(255) " & _
                                                                                                                                  "SELECT @Output = COALESCE(@Output +',', '') + [Code] " & _
                                                                                                                                  "FROM [sv].[RequestType] " & _
                                                                                                                                  "WHERE [RequestTypeId] IN ({0});" & _
                                                                                                                                  "SELECT @Output")>
        Public Property RequestType As String
            Get
                Return Getproperty(_RequestTypeProperty)
            End Get
            Set(value As String)
                SetProperty(_RequestTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Unlike most of the list filters, Area carries ReportParameter only, without
        ''' ReportRequired; Staff and StaffType are the same.
        ''' </summary>
        Private Shared ReadOnly _AreaProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Area)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AreaCheckedComboBoxEdit", ParameterControlCategory.Filtering, 9, "DECLARE @Output NVARCHAR(255) " & _
                                                                                                  "SELECT @Output = COALESCE(@Output +',', '') + [Code] " & _
                                                                                                  "FROM [sv].[Area] " & _
                                                                                                  "WHERE [AreaId] IN ({0});" & _
                                                                                                  "SELECT @Output")>
        Public Property Area As String
            Get
                Return GetProperty(_AreaProperty)
            End Get
            Set(value As String)
                SetProperty(_AreaProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DepartmentProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Department)
        <ReportRequired(),
         ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.DepartmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, 10, "DECLARE @Output NVARCHAR(255) " & _
                                                                                                                                 "SELECT @Output = COALESCE(@Output +',', '') + [Code] " & _
                                                                                                                                 "FROM [sv].[Department] " & _
                                                                                                                                 "WHERE [DepartmentId] IN ({0});" & _
                                                                                                                                 "SELECT @Output")>
        Public Property Department As String
            Get
                Return GetProperty(_DepartmentProperty)
            End Get
            Set(value As String)
                SetProperty(_DepartmentProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This field backs the Staff property; the lambda passed to RegisterProperty sets the
        ''' registered name, not the field name.
        ''' </summary>
        Private Shared ReadOnly _StaffIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Staff)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceStaffCheckedComboBoxEdit", ParameterControlCategory.Filtering, 11, "DECLARE @Output NVARCHAR(255) " & _
                                                                                                     "SELECT @Output = COALESCE(@Output +',', '') + [Code] " & _
                                                                                                     "FROM [cm].[Staff] " & _
                                                                                                     "WHERE [StaffId] IN ({0});" & _
                                                                                                     "SELECT @Output")>
        Public Property Staff As String
            Get
                Return GetProperty(_StaffIdProperty)
            End Get
            Set(value As String)
                SetProperty(_StaffIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StaffTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StaffType)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.StaffTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 12, "DECLARE @Output NVARCHAR(255) " & _
                                                                                                         "SELECT @Output = COALESCE(@Output +',', '') + [Code] " & _
                                                                                                         "FROM [cm].[StaffType] " & _
                                                                                                         "WHERE [StaffTypeId] IN ({0});" & _
                                                                                                         "SELECT @Output")>
        Public Property StaffType As String
            Get
                Return GetProperty(_StaffTypeProperty)
            End Get
            Set(value As String)
                SetProperty(_StaffTypeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ShowTransactionsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowTransactions)
        ''' <summary>
        ''' A check box in the Filtering category; the constructor sets it to True, and
        ''' CanWriteProperty reports it as not writable outside serialization.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 13, "")>
        Public Property ShowTransactions As Boolean
            Get
                Return GetProperty(_ShowTransactionsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ShowTransactionsProperty, value)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Gives property-level write permission that editors and SetProperty check, layered over
        ''' the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' While IsSerialized is set, every property is writable, so the period and
            ' ShowTransactions checks below do not block the values being set.
            If IsSerialized Then Return True

            ' Dates are writable only for a Custom period. For any other choice, such as
            ' CurrentPeriod, the rules derive them, so hand edits are refused.
            If (propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name) AndAlso _
               (PeriodChoice <> Core.Enumerations.FinancialPeriodAndDateChoice.Custom) Then Return False
            ' ShowTransactions is refused here whatever the period choice, so only LoadProperty in
            ' the constructor or the serialized path above sets it.
            If propertyName = _ShowTransactionsProperty.Name Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' The base rules are added first, then the shared financial date range rules that link
        ''' StartDate, EndDate and PeriodChoice.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                ' UpdatePeriodChoice is passed as the handler the shared rules call when the
                ' period choice needs applying to the dates.
                CommonRules.AddFinancialDateRangeRules(Of ServiceAnalysisReportPlatform)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
            End With
        End Sub

        ''' <summary>
        ''' Runs the shared period-to-date logic for this object and returns its pass or fail result
        ''' to the rule engine.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(target As ServiceAnalysisReportPlatform, e As RuleArgs) As Boolean
            ' BypassPropertyChecks lets the shared logic set StartDate and EndDate even though
            ' CanWriteProperty refuses them for non-Custom choices; without it those sets would be
            ' rejected. The Using block restores normal checks on exit, including when the call
            ' throws.
            Using target.BypassPropertyChecks
                Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

#Region "Validation Rules"

        ''' <summary>
        ''' Finds the financial year of each date by running the same period query twice and
        ''' compares the two year IDs.
        ''' </summary>
        Private Shared Function CheckYear(target As ServiceAnalysisReportPlatform, e As RuleArgs) As Boolean
            ' Produces SELECT YearId FROM [gl].[Period] WHERE @Date >= StartDate AND @Date <=
            ' EndDate, so it picks the period whose inclusive bounds contain @Date.
            Dim sql As String = String.Format("SELECT {0} FROM {1} WHERE @Date >= {2} AND @Date <= {3}", "YearId", "[gl].[Period]", "StartDate", "EndDate")
            Dim result As Boolean
            Dim vals As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
            ' One dictionary is reused for both queries; the first run binds StartDate.
            vals.Add("@Date", target.StartDate)
            Dim startDateId As Integer = ScalarCommand.Execute(Of Integer)(sql, vals)
            ' The key is removed before being added again because Dictionary.Add throws on a
            ' duplicate key.
            vals.Remove("@Date")
            vals.Add("@Date", target.EndDate)
            Dim endDateId As Integer = ScalarCommand.Execute(Of Integer)(sql, vals)
            ' For example, a StartDate in a period of year 5 and an EndDate in year 6 give 5 and
            ' 6, so the rule fails as a Warning with the message below; equal IDs pass.
            If startDateId <> endDateId Then
                e.Severity = RuleSeverity.Warning
                e.Description = "Start Date and End Date should be within same financial year."
                result = False
            Else
                result = True
            End If
            Return result
        End Function

#End Region

#Region "Obejct Factory Methods"

        ''' <summary>
        ''' LoadProperty sets the defaults without authorization checks, change tracking or
        ''' per-property rules, and CheckRules at the end validates them all at once.
        ''' </summary>
        Public Sub New()
            LoadProperty(_GroupByProperty, ServiceAnalysisReportGroupBy.None)
            ' Code is chosen because the sort enum has no zero member.
            LoadProperty(_SortByProperty, ServiceAnalysisReportSortBy.Code)
            ' Starting on CurrentPeriod rather than Custom means StartDate and EndDate begin
            ' read-only through CanWriteProperty.
            LoadProperty(_PeriodChoiceProperty, Core.Enumerations.FinancialPeriodAndDateChoice.CurrentPeriod)

            ' Every list filter starts as the string -2 and is passed unchanged to
            ' AddTableParameter until the user picks values.
            LoadProperty(_ServiceRequestProperty, "-2")
            LoadProperty(_GroupProperty, "-2")
            LoadProperty(_StatusProperty, "-2")
            LoadProperty(_PriorityProperty, "-2")
            LoadProperty(_RequestTypeProperty, "-2")
            LoadProperty(_AreaProperty, "-2")
            LoadProperty(_DepartmentProperty, "-2")
            LoadProperty(_StaffIdProperty, "-2")
            LoadProperty(_StaffTypeProperty, "-2")
            ' ShowTransactions starts as True and cannot be changed through CanWriteProperty
            ' afterwards, so this is where its value is set.
            LoadProperty(_ShowTransactionsProperty, True)

            ' Runs all rules, including the financial date range rules, so the initial period
            ' choice is applied and the object's validity is known before first use.
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Passes the report name Service Analysis and the caller's template to the base GetObject,
        ''' which returns the instance.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As ServiceAnalysisReportPlatform
            Return GetObject("Service Analysis", defaultTemplate)
        End Function

#End Region

#Region " Common service report data access - DO NOT MODIFY "

        ''' <summary>
        ''' Builds one command for the ServiceAnalysis stored procedure from the current parameter
        ''' values and returns everything it selects as a DataSet.
        ''' </summary>
        Public Overrides Function GetReportData() As System.Data.DataSet
            Dim ds As DataSet

            ' The connection manager is opened for the Platform connection type; the nested Using
            ' blocks dispose the command first, then the manager, on success or error.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[ServiceAnalysis]")
                    ' Dates go in as scalar values, exactly as held, whether set by hand under
                    ' Custom or by the period rules.
                    command.Parameters.AddWithValue("@StartDate", Me.StartDate)
                    command.Parameters.AddWithValue("@EndDate", Me.EndDate)

                    ' Each comma-separated ID string, or the -2 default, is sent as a table
                    ' parameter through the AddTableParameter extension; the parameter names must
                    ' match those the stored procedure declares.
                    command.Parameters.AddTableParameter("@ServiceRequestId", Me.ServiceRequest)
                    command.Parameters.AddTableParameter("@GroupId", Me.Group)
                    command.Parameters.AddTableParameter("@StatusId", Me.Status)
                    command.Parameters.AddTableParameter("@PriorityId", Me.Priority)
                    command.Parameters.AddTableParameter("@RequestTypeId", Me.RequestType)
                    command.Parameters.AddTableParameter("@DepartmentId", Me.Department)
                    command.Parameters.AddTableParameter("@AreaId", Me.Area)
                    command.Parameters.AddTableParameter("@StaffId", Me.Staff)
                    command.Parameters.AddTableParameter("@StaffTypeId", Me.StaffType)

                    ' The names are given to the returned tables in order, so the procedure's
                    ' result sets must come back as Company, then Transactions, then
                    ' ServiceRequestExpanded.
                    ds = Me.LoadDataSet(command, New String() {"Company", "Transactions", "ServiceRequestExpanded"})
                End Using
            End Using

            Return ds
        End Function

#End Region

#End Region

    End Class

End Namespace
