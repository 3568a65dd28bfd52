' Holds the parameters for a periodic bills report as a CSLA business object and turns them into
' one call to the stored procedure [rpt].[PeriodicBills]. Each filter is a registered PropertyInfo
' whose ReportParameter attribute names an editor control, a category, an order number and a SQL
' template that turns the selected ids into readable codes. The constructor loads starting values
' and runs validation, and the validation rules tie the period choice to the start and end dates.
' CanWriteProperty locks the dates unless the choice is Custom, and locks IncludeSubProjects while
' no project is chosen. GetReportData sends every filter value to the procedure and loads three
' named tables.
Imports System.Linq.Expressions
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common

Namespace Reporting.Debtors

''' <summary>
''' Marked Serializable because CSLA business objects are copied by serialization, for example when
''' cloned or sent through the data portal.
''' </summary>
<Serializable()>
Public Class PeriodicBillsReportPlatform
    Inherits ReportingBusinessBase(Of PeriodicBillsReportPlatform)
    Implements IDateRange

#Region " Business Properties & Methods"

#Region " Properties "

#Region " Enums"

    ''' <summary>
    ''' The enum type is also passed to the SortBy attribute, so the lookup editor can offer these
    ''' members as the sort choices.
    ''' </summary>
    Public Enum PeriodicBillingListReportSortBy
        CustomerCode
        CustomerName
        SortCode
        GroupCode
    End Enum

#End Region


#Region " Property declarations "


    ''' <summary>
    ''' The lambda ties this PropertyInfo to the SortBy property, and its Name is the kind of value
    ''' CanWriteProperty compares against.
    ''' </summary>
    Private Shared ReadOnly _SortByProperty As PropertyInfo(Of PeriodicBillingListReportSortBy) = RegisterProperty(Of PeriodicBillingListReportSortBy)(Function(c) c.SortBy)
    ''' <summary>
    ''' The arguments give the editor control type, the Sorting category, the enum type feeding the
    ''' editor and order 0. The template is empty, so no code text is looked up.
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(PeriodicBillingListReportSortBy), 0, "")>
    Public Property SortBy() As PeriodicBillingListReportSortBy
        Get
            Return GetProperty(_SortByProperty)
        End Get
        Set(ByVal value As PeriodicBillingListReportSortBy)
            SetProperty(_SortByProperty, value)
        End Set
    End Property


    Private Shared ReadOnly _ShowInactivePeriodicBills As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowInactivePeriodicBills)
    ''' <summary>
    ''' Order 12 places this check box among the filtering parameters, whose orders run from 4 to
    ''' 13.
    ''' </summary>
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 12, "")>
    Public Property ShowInactivePeriodicBills() As Boolean
        Get
            Return GetProperty(_ShowInactivePeriodicBills)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_ShowInactivePeriodicBills, value)
        End Set
    End Property


    Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customer)
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")>
    <ReportRequired>
    Public Property Customer() As String
        Get
            Return GetProperty(_CustomerProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_CustomerProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _GroupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Group)
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[CustomerGroup] WHERE [CustomerGroupId] IN ({0});SELECT @Output")>
    <ReportRequired>
    Public Property Group() As String
        Get
            Return GetProperty(_GroupProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_GroupProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
    <ReportRequired>
    Public Property SortCode() As String
        Get
            Return GetProperty(_SortCodeProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SortCodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _IndustryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Industry)
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.IndustryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 9, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Industry] WHERE [IndustryId] IN ({0});SELECT @Output")>
    <ReportRequired>
    Public Property Industry() As String
        Get
            Return GetProperty(_IndustryProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_IndustryProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _TerritoryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Territory)
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.TerritoryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Territory] WHERE [TerritoryId] IN ({0});SELECT @Output")>
    <ReportRequired>
    Public Property Territory() As String
        Get
            Return GetProperty(_TerritoryProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_TerritoryProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
    ''' <summary>
    ''' Project holds a single id, so the template uses = {0} and returns "Code (Name)" instead of a
    ''' comma list. CanWriteProperty treats 0 as no project chosen.
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 10, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")>
    Public Property Project() As Integer
        Get
            Return GetProperty(_ProjectProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_ProjectProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Writable only while Project is not 0, as enforced in CanWriteProperty.
    ''' </summary>
    Public Shared _IncludeSubProjectsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProjects)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 11, "")>
    Public Property IncludeSubProjects() As Boolean
        Get
            Return GetProperty(_IncludeSubProjectsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_IncludeSubProjectsProperty, value)
        End Set
    End Property


    Private Shared ReadOnly _SchedulesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Schedules)
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ScheduleCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Schedule] WHERE [ScheduleId] IN ({0});SELECT @Output")>
    <ReportRequired>
    Public Property Schedules() As String
        Get
            Return GetProperty(_SchedulesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SchedulesProperty, value)
        End Set
    End Property


#End Region

    ''' <summary>
    ''' PeriodChoice, StartDate and EndDate carry no ReportParameter attribute. They are reached
    ''' through IDateRange and kept consistent by the date range rules added in AddBusinessRules.
    ''' </summary>
    Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
    Public Property PeriodChoice As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
        Get
            Return GetProperty(_PeriodChoiceProperty)
        End Get
        Set(ByVal value As FinancialPeriodAndDateChoice)
            SetProperty(_PeriodChoiceProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
    Public Property StartDate As Date Implements IDateRange.StartDate
        Get
            Return GetProperty(_StartDateProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_StartDateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
    Public Property EndDate As Date Implements IDateRange.EndDate
        Get
            Return GetProperty(_EndDateProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_EndDateProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _UseDeliveryCustomerProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseDeliveryCustomer)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 13, "")>
    Public Property UseDeliveryCustomer As Boolean
        Get
            Return GetProperty(_UseDeliveryCustomerProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_UseDeliveryCustomerProperty, value)
        End Set
    End Property

#End Region

#Region " Authorization Rules "

    ''' <summary>
    ''' Returning False blocks writes that go through the CSLA property checks, but values loaded
    ''' with LoadProperty are not affected.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

        ' While IsSerialized is True, every property is writable and none of the checks below
        ' apply.
        If (Me.IsSerialized) Then Return True

        ' For example, with Project = 0 the IncludeSubProjects box is read-only. After a project
        ' id such as 15 is set, the decision falls through to the base class.
        If propertyName.Equals(_IncludeSubProjectsProperty.Name) AndAlso Me.Project = 0 Then
            Return False
        ElseIf propertyName = _StartDateProperty.Name OrElse
            propertyName = _EndDateProperty.Name Then
            ' The dates can only be typed in for a Custom choice. For any other choice they are
            ' expected to follow from the period rule instead.
            If Me.PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then Return False
        End If
        ' Properties not locked above still go through the base class authorization rules.
        Return MyBase.CanWriteProperty(propertyName)

    End Function

#End Region

#Region " Business Rules "

    Protected Overrides Sub AddBusinessRules()

        MyBase.AddBusinessRules()

        With ValidationRules

            ' Registers the shared financial date range rules on the three date properties.
            ' UpdatePeriodChoice is the handler that runs when the period choice changes.
            CommonRules.AddFinancialDateRangeRules(Of PeriodicBillsReportPlatform)(ValidationRules, _StartDateProperty, _
                                                                        _EndDateProperty, _
                                                                        _PeriodChoiceProperty, _
                                                                        AddressOf UpdatePeriodChoice)
        End With

    End Sub

    Private Shared Function UpdatePeriodChoice(ByVal target As PeriodicBillsReportPlatform, ByVal e As RuleArgs) As Boolean
        ' BypassPropertyChecks lets values be written during the change even though
        ' CanWriteProperty locks StartDate and EndDate for non-Custom choices. The Using block
        ' ends the bypass as soon as the result is returned.
        Using target.BypassPropertyChecks
            Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
        End Using
    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Delegates creation to the base class, giving the report name "Periodic Bills" and the
    ''' caller's default template.
    ''' </summary>
    Public Shared Function GetReport(defaultTemplate As String) As PeriodicBillsReportPlatform
        Return ReportingBusinessBase(Of PeriodicBillsReportPlatform). _
            GetObject("Periodic Bills", defaultTemplate)
    End Function

    ''' <summary>
    ''' LoadProperty sets values without the authorization and rule checks that SetProperty runs, so
    ''' the defaults can be set regardless of CanWriteProperty.
    ''' </summary>
    Public Sub New()
        ' Each multi-select filter starts as the string "-2". GetReportData later passes this same
        ' string as the filter's table parameter.
        LoadProperty(_CustomerProperty, "-2")
        LoadProperty(_GroupProperty, "-2")
        LoadProperty(_SortCodeProperty, "-2")
        LoadProperty(_IndustryProperty, "-2")
        LoadProperty(_TerritoryProperty, "-2")
        LoadProperty(_SchedulesProperty, "-2")
        LoadProperty(_SortByProperty, PeriodicBillingListReportSortBy.CustomerCode)
        LoadProperty(_IncludeSubProjectsProperty, False)
        LoadProperty(_ShowInactivePeriodicBills, False)
        ' Runs every rule once after the defaults are loaded, so the new object's broken-rule
        ' state reflects its starting values.
        ValidationRules.CheckRules()
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Each property is read at call time, so the data reflects the parameter values as they stand
    ''' when the report runs.
    ''' </summary>
    Public Overrides Function GetReportData() As DataSet

        ' The Using blocks dispose the command and the connection manager after LoadDataSet
        ' returns, or if it throws.
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[PeriodicBills]")


                ' The multi-select filters are passed as table parameters built from their stored
                ' strings, one for each of Customer, Group, SortCode, Industry, Territory and
                ' Schedules.
                cmd.Parameters.AddTableParameter("@CustomerId", Me.Customer)
                cmd.Parameters.AddTableParameter("@GroupId", Me.Group)
                cmd.Parameters.AddTableParameter("@SortCodeId", Me.SortCode)
                cmd.Parameters.AddTableParameter("@IndustryId", Me.Industry)
                cmd.Parameters.AddTableParameter("@TerritoryId", Me.Territory)
                ' Sent as a plain integer, so 0 reaches the procedure when no project is chosen,
                ' along with the IncludeSubProjects flag.
                cmd.Parameters.AddWithValue("@ProjectId", Project)

                cmd.Parameters.AddWithValue("@IncludeSubProjects", IncludeSubProjects)

                cmd.Parameters.AddTableParameter("@ScheduleId", Me.Schedules)
                cmd.Parameters.AddWithValue("@StartDate", StartDate)
                cmd.Parameters.AddWithValue("@EndDate", EndDate)
                ' The ShowInactivePeriodicBills property feeds a parameter named
                ' @IncludeInactivePeriodicBills.
                cmd.Parameters.AddWithValue("@IncludeInactivePeriodicBills", ShowInactivePeriodicBills)
                ' The date comes from the user default manager, not the machine clock, so the
                ' procedure works from the application's system date.
                cmd.Parameters.AddWithValue("@SystemDate", UserDefaultManager.GetManager.CM.SystemDate)
                cmd.Parameters.AddWithValue("@UseDeliveryCustomer", UseDeliveryCustomer)
                ' Names the returned tables in order as Company, PeriodicBillHeader and
                ' PeriodicBillLine, and the report layout refers to the tables by these names.
                Return LoadDataSet(cmd, New String() {"Company", "PeriodicBillHeader", "PeriodicBillLine"})
            End Using
        End Using

    End Function


#End Region

#End Region

End Class
End Namespace
