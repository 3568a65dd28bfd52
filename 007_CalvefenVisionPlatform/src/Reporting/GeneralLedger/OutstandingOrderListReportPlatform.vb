Imports Csla
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.GeneralLedger

''' <summary>
''' Holds the parameters for the outstanding orders report and turns them into a data set. Each
''' parameter is a registered Csla property, and most carry a ReportParameter attribute naming the
''' editor control and its category. The constructor loads the defaults and then runs the validation
''' rules. The shared financial date-range rules keep PeriodChoice, StartDate and EndDate in step,
''' while CanWriteProperty locks fields that depend on other choices. GetReportData passes the
''' current values to the report command and returns the loaded tables.
''' </summary>
<Serializable()>
Public Class OutstandingOrderListReportPlatform
    Inherits ReportingBusinessBase(Of OutstandingOrderListReportPlatform)
    Implements Calvefen.Vision.Platform.Validation.IDateRange


#Region " Fields "

	''' <summary>
	''' These values have no explicit numbers, so they run 0, 1, 2; the constructor picks
	''' AccountCode.
	''' </summary>
	Enum OutstandingOrderReportSortOrder
		AccountCode
		AccountDescription
		SortCode
	End Enum

    ''' <summary>
    ''' The values start at 1, so the default enum value 0 is not a member; the constructor loads
    ''' OrderDate so a new report never holds 0.
    ''' </summary>
    Public Enum OutstandingOrderReportDateType
        OrderDate = 1
        DeliveryDate = 2
    End Enum

#End Region

#Region " Properties "

	''' <summary>
	''' The attribute shows this property through an enumeration look-up editor under the Sorting
	''' category.
	''' </summary>
	Private Shared ReadOnly _SortByProperty As PropertyInfo(Of OutstandingOrderReportSortOrder) = RegisterProperty(Of OutstandingOrderReportSortOrder)(Function(c) c.SortBy)
	<ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(OutstandingOrderReportSortOrder), 1)>
	Public Property SortBy() As OutstandingOrderReportSortOrder
		Get
            Return GetProperty(_SortByProperty)
        End Get
		Set(ByVal value As OutstandingOrderReportSortOrder)
			SetProperty(_SortByProperty, value)
		End Set
	End Property

	''' <summary>
	''' Unlike the other filters, this attribute is given no trailing number.
	''' </summary>
	Private Shared ReadOnly _DateTypeProperty As PropertyInfo(Of OutstandingOrderReportDateType) = RegisterProperty(Of OutstandingOrderReportDateType)(Function(c) c.DateType)
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Filtering, GetType(OutstandingOrderReportDateType))>
    Public Property DateType() As OutstandingOrderReportDateType
		Get
            Return GetProperty(_DateTypeProperty)
        End Get
		Set(ByVal value As OutstandingOrderReportDateType)
			SetProperty(_DateTypeProperty, value)
		End Set
	End Property

	''' <summary>
	''' PeriodChoice has no ReportParameter attribute; it takes part through IDateRange, which
	''' together with StartDate and EndDate is what the shared date-range rules work on.
	''' </summary>
	Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of Core.Enumerations.FinancialPeriodAndDateChoice) = RegisterProperty(Of Core.Enumerations.FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
	Public Property PeriodChoice() As Core.Enumerations.FinancialPeriodAndDateChoice Implements Calvefen.Vision.Platform.Validation.IDateRange.PeriodChoice
		Get
			Return GetProperty(_PeriodChoiceProperty)
		End Get
		Set(ByVal value As Core.Enumerations.FinancialPeriodAndDateChoice)
			SetProperty(_PeriodChoiceProperty, value)
		End Set
	End Property

	''' <summary>
	''' Writable through normal setters only when PeriodChoice is Custom; otherwise
	''' UpdatePeriodChoice fills it under a bypass.
	''' </summary>
	Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
	Public Property StartDate() As Date Implements Calvefen.Vision.Platform.Validation.IDateRange.StartDate
		Get
			Return GetProperty(_StartDateProperty)
		End Get
		Set(ByVal value As Date)
			SetProperty(_StartDateProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
	Public Property EndDate() As Date Implements Calvefen.Vision.Platform.Validation.IDateRange.EndDate
		Get
			Return GetProperty(_EndDateProperty)
		End Get
		Set(ByVal value As Date)
			SetProperty(_EndDateProperty, value)
		End Set
    End Property

	''' <summary>
	''' Holds the selected account ids as one string; the attribute's SQL puts those ids in place of
	''' {0} and builds the comma-joined account codes in the same way as the SortCodes query.
	''' </summary>
	Private Shared ReadOnly _AccountsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Accounts)
	<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [AccountCode] FROM [gl].[AccountExpanded] WHERE [AccountId] IN ({0}); SELECT @Output")>
	Public Property Accounts() As String
		Get
			Return GetProperty(_AccountsProperty)
		End Get
		Set(ByVal value As String)
			SetProperty(_AccountsProperty, value)
		End Set
	End Property

	''' <summary>
	''' The Required rule is satisfied by the constructor default "-2", so a new report passes it
	''' before anything is picked.
	''' </summary>
	Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
	''' <summary>
	''' {0} receives the selected ids; COALESCE avoids a leading comma, so codes A and B display as
	''' "A,B".
	''' </summary>
	<Platform.Validation.Required()>
	<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
	Public Property SortCodes() As String
		Get
			Return GetProperty(_SortCodesProperty)
		End Get
		Set(ByVal value As String)
			SetProperty(_SortCodesProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
	''' <summary>
	''' The display SQL joins code and name, so a project with code P1 and name Build shows as "P1
	''' (Build)".
	''' </summary>
	<ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")>
	Public Property Project() As Integer
		Get
			Return GetProperty(_ProjectProperty)
		End Get
		Set(ByVal value As Integer)
			SetProperty(_ProjectProperty, value)
		End Set
    End Property

	Private Shared ReadOnly _IncludeSubProjectsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProjects)
	''' <summary>
	''' Shown as a check box; CanWriteProperty refuses edits while Project is 0.
	''' </summary>
	<ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 7)>
	Public Property IncludeSubProjects() As Boolean
		Get
			Return GetProperty(_IncludeSubProjectsProperty)
		End Get
		Set(ByVal value As Boolean)
			SetProperty(_IncludeSubProjectsProperty, value)
		End Set
	End Property

	''' <summary>
	''' Each lock here can only refuse; when none applies, the base class still has the final say,
	''' so these checks narrow the base permission and never widen it.
	''' </summary>
	Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

		' While IsSerialized is set, every property is writable, so the locks below never apply to
		' state being restored.
		If Me.IsSerialized Then Return True

		' IncludeSubProjects is locked while no project is chosen (Project = 0).
		If propertyName = _IncludeSubProjectsProperty.Name AndAlso Me.Project = 0 Then Return False

		' StartDate and EndDate can only be edited for a Custom period choice; for any other
		' choice they are left to the period rules.
		If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
			If Me.PeriodChoice <> Core.Enumerations.FinancialPeriodAndDateChoice.Custom Then Return False
		End If

		Return MyBase.CanWriteProperty(propertyName)

	End Function

#End Region

#Region " Factory Methods "

	''' <summary>
	''' Passes the fixed report title "Outstanding Orders" with the caller's template to the base
	''' GetObject.
	''' </summary>
	Public Shared Function GetReport(ByVal defaultTemplate As String) As OutstandingOrderListReportPlatform
		Return GetObject("Outstanding Orders", defaultTemplate)
    End Function

#End Region

#Region " Constructors "

	''' <summary>
	''' LoadProperty sets the values without the write checks a setter would make, so the defaults
	''' go in even though CanWriteProperty would lock some of them.
	''' </summary>
	Public Sub New()

		' Both id lists start as "-2" rather than empty, and that value reaches the table
		' parameters unchanged if the user picks nothing.
		Me.LoadProperty(_AccountsProperty, "-2")
		Me.LoadProperty(_SortCodesProperty, "-2")
		Me.LoadProperty(_SortByProperty, OutstandingOrderReportSortOrder.AccountCode)
        Me.LoadProperty(_PeriodChoiceProperty, Core.Enumerations.FinancialPeriodAndDateChoice.CurrentPeriod)
        ' DateType must be loaded here because its enum has no member for the default value 0.
        Me.LoadProperty(_DateTypeProperty, OutstandingOrderReportDateType.OrderDate)

        ' The period-choice rules run first so that the dates handled by UpdatePeriodChoice are in
        ' place before the full rule check.
        Me.ValidationRules.CheckRules(_PeriodChoiceProperty)

		' The full check runs after every default is loaded, so Required on SortCodes and the date
		' rules see final values.
		Me.ValidationRules.CheckRules()

	End Sub

#End Region

#Region " Report Data "

	''' <summary>
	''' Opens a platform connection, binds every parameter to the report command, and returns what
	''' LoadDataSet builds. The two Using blocks dispose the command and the connection holder once
	''' the data set is returned, or when an exception escapes.
	''' </summary>
	Public Overrides Function GetReportData() As DataSet

		Using connection = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
			Using cmd = Core.Data.ConnectionManager.CreateReportCommand(connection.Connection, "[rpt].[AccountOutstandingOrders]")

				' The id strings go through the AddTableParameter extension rather than
				' AddWithValue, because the command receives them as table parameters.
				cmd.Parameters.AddTableParameter("@AccountId", Me.Accounts)
				cmd.Parameters.AddTableParameter("@SortCodeId", Me.SortCodes)
				' Project 0 (no project chosen) is sent as-is.
				cmd.Parameters.AddWithValue("@ProjectId", Me.Project)
				cmd.Parameters.AddWithValue("@IncludeSubProjects", Me.IncludeSubProjects)
				' The enum value is passed directly, so the command receives OrderDate or
				' DeliveryDate as its underlying number.
				cmd.Parameters.AddWithValue("@DateType", Me.DateType)
				' The dates are sent as they stand, whether the user typed them for Custom or the
				' period rules set them.
				cmd.Parameters.AddWithValue("@StartDate", Me.StartDate)
				cmd.Parameters.AddWithValue("@EndDate", Me.EndDate)

				' The command and the table names Company, Accounts and OrderLines are handed to
				' LoadDataSet together.
				Return Me.LoadDataSet(cmd, "Company", "Accounts", "OrderLines")

			End Using
		End Using

	End Function

#End Region

#Region " Validation "

	''' <summary>
	''' Calling the base first keeps any rules the base class adds alongside the ones registered
	''' here.
	''' </summary>
	Protected Overrides Sub AddBusinessRules()
		MyBase.AddBusinessRules()

		With Me.ValidationRules

			' Ties StartDate, EndDate and PeriodChoice together, with UpdatePeriodChoice run when
			' the period choice changes.
			Platform.Validation.CommonRules.AddFinancialDateRangeRules(Of OutstandingOrderListReportPlatform)(Me.ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)

		End With

    End Sub

	''' <summary>
	''' Fits the Csla rule-handler shape of target plus RuleArgs returning Boolean, and gives back
	''' the shared handler's result as the rule outcome.
	''' </summary>
	Private Shared Function UpdatePeriodChoice(ByVal target As OutstandingOrderListReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean

		' The bypass lets the shared rule write StartDate and EndDate even when PeriodChoice is
		' not Custom, which CanWriteProperty would otherwise refuse.
		Using target.BypassPropertyChecks
			Return Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
        End Using

    End Function

#End Region

End Class

End Namespace
