' Collects an export plugin choice and a date range, and when saved runs that plugin over the
' transactions in the range. GetObject creates the object, and DataPortal_Create seeds PluginId
' with "None" and the period with the current year, whose rules fill the dates. Setting PluginId
' fires PluginUpdated, which resolves ExportObjectDefinition from the plugin list. Save checks
' access, and a new object then reaches DataPortal_Insert, which hands
' TransactionInfoList.GetList(StartDate, EndDate) to the plugin's Process.
#Region " Imports "

Imports System.Security
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Plugin
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

#End Region

Namespace Export.Transactions.FinancialExport
	<Serializable()>
	Public Class FinancialTransactionExport
		Inherits CalvefenGeneralBusinessBase(Of FinancialTransactionExport)
		Implements IDateRange

#Region " Properties "

		''' <summary>
		''' Fixed at 1 for every instance; nothing in this class loads or stores the object by key.
		''' </summary>
		Public Overrides ReadOnly Property Id As Integer
			Get
				Return 1
			End Get
		End Property

		''' <summary>
		''' Has no setter; only PluginUpdated loads it, with the plugin whose Id matches PluginId or
		''' with Nothing.
		''' </summary>
		Private Shared ReadOnly _ExportObjectDefinitionProperty As PropertyInfo(Of FinancialTransactionExportDefinitionBase) = RegisterProperty(Of FinancialTransactionExportDefinitionBase)(Function(c) c.ExportObjectDefinition)

		Public ReadOnly Property ExportObjectDefinition As FinancialTransactionExportDefinitionBase
			Get
				Return GetProperty(_ExportObjectDefinitionProperty)
			End Get
		End Property

		Private Shared ReadOnly _PluginIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PluginId)

		''' <summary>
		''' The default "None" passes Required, so a missing choice is caught by PluginUpdated,
		''' which fails whenever no plugin Id equals PluginId.
		''' </summary>
		<Required()>
		Public Property PluginId As String
			Get
				Return GetProperty(_PluginIdProperty)
			End Get
			Set(value As String)
				SetProperty(_PluginIdProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)

		Public Property PeriodChoice As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
			Get
				Return GetProperty(_PeriodChoiceProperty)
			End Get
			Set(value As FinancialPeriodAndDateChoice)
				SetProperty(_PeriodChoiceProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)

		Public Property StartDate As Date Implements IDateRange.StartDate
			Get
				Return GetProperty(_StartDateProperty)
			End Get
			Set(value As Date)
				SetProperty(_StartDateProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)

		Public Property EndDate As Date Implements IDateRange.EndDate
			Get
				Return GetProperty(_EndDateProperty)
			End Get
			Set(value As Date)
				SetProperty(_EndDateProperty, value)
			End Set
		End Property

#End Region

#Region " Authorisation Rules "

		''' <summary>
		''' Property access skips security checks; access is checked instead through CanAccess in
		''' GetObject and Save.
		''' </summary>
		Protected Overrides ReadOnly Property BypassSecurityChecks As Boolean
			Get
				Return True
			End Get
		End Property

		''' <summary>
		''' StartDate and EndDate are writable only when PeriodChoice is Custom. With CurrentYear,
		''' for example, a write to StartDate is refused and the dates come from the period rules.
		''' Other properties defer to the base.
		''' </summary>
		Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

			If Not PeriodChoice = FinancialPeriodAndDateChoice.Custom Then
				If propertyName.Equals(_StartDateProperty.Name) OrElse
				  propertyName.Equals(_EndDateProperty.Name) Then
					Return False
				End If
			End If

			Return MyBase.CanWriteProperty(propertyName)
		End Function

#End Region

#Region " Business Rules "

		Protected Overrides Sub AddBusinessRules()
			MyBase.AddBusinessRules()

			With ValidationRules

				' Shared date-range rules over the two dates and the period choice, with
				' UpdatePeriodChoice passed as the rule that reacts to a period change.
				Validation.CommonRules.AddFinancialDateRangeRules(Of FinancialTransactionExport)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)

				.AddRule(Of FinancialTransactionExport)(AddressOf PluginUpdated, _PluginIdProperty)

				' Registered on each date, so a change to either one reports its own warning.
				.AddRule(Of IDateRange)(AddressOf IsValidFinancialYearRange, _StartDateProperty)
				.AddRule(Of IDateRange)(AddressOf IsValidFinancialYearRange, _EndDateProperty)

			End With

		End Sub

		''' <summary>
		''' Bounds the financial year from the system date: the start date of the year's first
		''' period and the end date of its last period. A date outside those bounds gets a warning
		''' rather than an error. For example, a StartDate one day before the first period's start
		''' is flagged.
		''' </summary>
		Private Shared Function IsValidFinancialYearRange(target As IDateRange, e As RuleArgs) As Boolean
			Dim financialPeriodLookupList As Platform.GeneralLedger.FinancialPeriodLookupInfoList =
				CalvefenReadOnlyListBase(Of Platform.GeneralLedger.FinancialPeriodLookupInfoList, Platform.GeneralLedger.FinancialPeriodLookupInfo).GetList
			Dim currentDate As Date = Common.UserDefaultManager.GetManager.CM.SystemDate
			' These literal names must match the registered property names, or neither check runs
			' and the rule always passes.
			If e.PropertyName = "StartDate" Then
				If target.StartDate < financialPeriodLookupList.GetPeriodStartDate(financialPeriodLookupList.GetYearStartPeriodId(currentDate)) OrElse
					target.StartDate > financialPeriodLookupList.GetPeriodEndDate(financialPeriodLookupList.GetYearEndPeriodId(currentDate)) Then
					e.Description = "Date should be within financial year"
					e.Severity = RuleSeverity.Warning
					Return False
				End If
			End If

			If e.PropertyName = "EndDate" Then
				If target.EndDate < financialPeriodLookupList.GetPeriodStartDate(financialPeriodLookupList.GetYearStartPeriodId(currentDate)) OrElse
					 target.EndDate > financialPeriodLookupList.GetPeriodEndDate(financialPeriodLookupList.GetYearEndPeriodId(currentDate)) Then
					e.Description = "Date should be within financial year"
					e.Severity = RuleSeverity.Warning
					Return False
				End If
			End If


			Return True

		End Function

		''' <summary>
		''' Matches PluginId against each plugin's Id, which is its type's full name, and loads that
		''' definition. With no match it clears the definition and fails with a description at the
		''' default severity.
		''' </summary>
		Private Shared Function PluginUpdated(target As FinancialTransactionExport, e As RuleArgs) As Boolean

			If PluginInfoList(Of FinancialTransactionExportDefinitionBase).GetList.Any(Function(obj) target.PluginId = obj.Id) Then
				target.LoadProperty(_ExportObjectDefinitionProperty, PluginInfoList(Of FinancialTransactionExportDefinitionBase).GetList.
															Find(Function(obj) target.PluginId = obj.Id))
			Else
				target.LoadProperty(_ExportObjectDefinitionProperty, Nothing)
				e.Description = "An export plugin must be selected"
				Return False
			End If

			' This passes once a plugin matches; the rule also keeps ExportObjectDefinition in
			' step with PluginId.
			Return True

		End Function

		''' <summary>
		''' Runs with property checks bypassed so the shared period logic can write StartDate and
		''' EndDate, which CanWriteProperty refuses unless the period is Custom.
		''' </summary>
		Private Shared Function UpdatePeriodChoice(target As FinancialTransactionExport, e As RuleArgs) As Boolean
			Using target.BypassPropertyChecks
				Return Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
			End Using
		End Function

#End Region

#Region " Constructors "

		Private Sub New()
		End Sub

#End Region

#Region " Factory Methods "

		Public Shared Function GetObject() As FinancialTransactionExport
			If Not CanAccess() Then
				Throw New SecurityException($"User not authorised to {"Add"} a {GetType(FinancialTransactionExport).Name}")
			End If
			Return Csla.DataPortal.Create(Of FinancialTransactionExport)()
		End Function

		''' <summary>
		''' LoadProperty sets the defaults without firing rules. The period rules are then checked
		''' explicitly so the dates follow the current year.
		''' </summary>
		Protected Overrides Sub DataPortal_Create()
			LoadProperty(_PluginIdProperty, "None")
			LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentYear)
			ValidationRules.CheckRules(_PeriodChoiceProperty)
			MyBase.DataPortal_Create()
		End Sub

		''' <summary>
		''' RunLocal keeps the export on the calling machine, where the plugin's file path and
		''' settings apply.
		''' </summary>
		<RunLocal()>
		Protected Overrides Sub DataPortal_Insert()
			DoInsertUpdate()
		End Sub

		<RunLocal()>
		Public Overrides Function Save() As FinancialTransactionExport
			If Not CanAccess() Then
				Throw New SecurityException($"User not authorised to {"Process"} a {GetType(FinancialTransactionExport).Name}")
			End If
			Return MyBase.Save
		End Function

		<RunLocal()>
		Protected Overrides Sub DataPortal_Update()
			Throw New NotImplementedException
		End Sub

		<RunLocal()>
		Private Sub DataPortal_Delete(criteria As SingleCriteria(Of TransactionInfoList, Integer))
			Throw New NotImplementedException
		End Sub

#End Region

		''' <summary>
		''' Relies on ExportObjectDefinition, which is Nothing unless PluginUpdated found a matching
		''' plugin.
		''' </summary>
		Private Sub DoInsertUpdate()

			' Export the list of selected transactions to output file.
			Me.ExportObjectDefinition.Process(TransactionInfoList.GetList(Me.StartDate, Me.EndDate))

		End Sub

	End Class
End Namespace
