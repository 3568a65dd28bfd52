' Holds the period chosen for an offset enquiry and lazily loads the matching header rows. A fetch
' by Id sets the range to LastMonth, runs the rules and clears any cached header list. Choosing a
' DateRange then fills StartDate and EndDate from the user's system date, and direct edits to
' those dates are refused unless the range is Custom. A rule keeps StartDate no later than
' EndDate. HeaderList queries with Id, StartDate and EndDate only when its cache is empty, so
' InvalidateData must be called before a changed period is reloaded.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exceptions
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Enquiry

	<Serializable()>
	Public Class Offset
		Inherits CalvefenBusinessBase(Of Offset)
		Implements IInvalidateViewData

#Region " Business Methods "

		''' <summary>
		''' Id is loaded only in DataPortal_Fetch and has no setter; it is the key passed to the
		''' header query.
		''' </summary>
		Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As Offset) c.Id)

		Public Overrides ReadOnly Property Id() As Integer
			Get
				Return GetProperty(_IdProperty)
			End Get
		End Property

		Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Function(c As Offset) c.StartDate)
		Public Property StartDate() As DateTime
			Get
				Return GetProperty(_StartDateProperty)
			End Get
			Set(ByVal Value As DateTime)
				SetProperty(_StartDateProperty, Value)
			End Set
		End Property

		Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Function(c As Offset) c.EndDate)
		Public Property EndDate() As DateTime
			Get
				Return GetProperty(_EndDateProperty)
			End Get
			Set(ByVal Value As DateTime)
				SetProperty(_EndDateProperty, Value)
			End Set
		End Property

		Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Function(c As Offset) c.DateRange)
		Public Property DateRange() As DateChoice
			Get
				Return GetProperty(_DateRangeProperty)
			End Get
			Set(ByVal Value As DateChoice)
				SetProperty(_DateRangeProperty, Value)
			End Set
		End Property

		Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of OffsetHeaderInfoList) = RegisterProperty(Function(c As Offset) c.HeaderList)
		Public ReadOnly Property HeaderList() As OffsetHeaderInfoList
			Get
				' The list is fetched on first read with the dates current at that moment and then
				' kept. Later changes to StartDate or EndDate do not reload it until
				' InvalidateData sets it back to Nothing.
				If (ReadProperty(_HeaderListProperty) Is Nothing) Then _
					LoadProperty(_HeaderListProperty, OffsetHeaderInfoList.GetList(Id, StartDate, EndDate))
				Return (GetProperty(_HeaderListProperty))
			End Get
		End Property


#End Region

#Region "Validation"

		Protected Overrides Sub AddBusinessRules()
			MyBase.AddBusinessRules()

			' The start/end check is attached to StartDate only, so its broken-rule message is
			' reported against StartDate.
			ValidationRules.AddRule(Of Offset)(AddressOf ValidateStartEnd, _StartDateProperty)
			' A change to EndDate re-runs StartDate's rules, so the check fires whichever date is
			' edited.
			ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
			' Attaching the date-filling rule to DateRange means that picking a range fills both
			' dates as a side effect of validation.
			ValidationRules.AddRule(Of Offset)(AddressOf SetStartEndDate, _DateRangeProperty)
		End Sub

		Private Shared Function ValidateStartEnd(ByVal target As Offset, ByVal e As Csla.Validation.RuleArgs) As Boolean
			' Equal dates pass; only a start strictly later than the end breaks the rule.
			If (target.StartDate > target.EndDate) Then
				e.Description = "Start date cannot be greater than the end date"
				Return (False)
			Else
				Return (True)
			End If
		End Function

		Private Shared Function SetStartEndDate(ByVal target As Offset, ByVal e As Csla.Validation.RuleArgs) As Boolean

			' Each preset ends at the user's system date and starts one or three months or years
			' earlier. AddMonths keeps the day but clamps it, so with LastMonth a system date on
			' the 31st starts on the last day of a 30-day previous month. Custom and any other
			' value leave both dates untouched.
			Select Case target.DateRange
				Case DateChoice.LastMonth
					' LoadProperty is used instead of the setters because CanWriteProperty refuses
					' them for non-Custom ranges, and LoadProperty runs no rules of its own.
					target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-1))
					target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
				Case DateChoice.LastQuarter
					target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-3))
					target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
				Case DateChoice.LastYear
					target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddYears(-1))
					target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
				Case DateChoice.LastThreeYears
					target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddYears(-3))
					target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
			End Select

			' LoadProperty skipped validation, so the start/end rule is run by hand against the
			' new dates.
			target.ValidationRules.CheckRules(_StartDateProperty.Name)
			' Returns True so DateRange itself is never marked broken.
			Return (True)
		End Function

		Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

			' Start and end are writable only while DateRange is Custom; for any other range
			' SetStartEndDate drives them.
			If (propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name) Then
				If DateRange <> DateChoice.Custom Then Return False
			End If

			Return MyBase.CanWriteProperty(propertyName)

		End Function

#End Region

#Region " Factory Methods "


		Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Offset, Integer))
			LoadProperty(_IdProperty, criteria.Value)
			' The range is loaded before the rule check so the date rule has a preset to act on.
			' LoadProperty on its own triggers no rules.
			LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
			CheckRules(ValidationRuleState.OnFetch)
			' Clears any header list so the first HeaderList read queries with the dates set
			' during the fetch.
			InvalidateData()
		End Sub

		Private Sub New()
			' require use of factory methods
		End Sub

#End Region

#Region "IInvalidateViewData Implementation"

		Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
			' Nothing is cast to the list type so the generic LoadProperty binds to
			' OffsetHeaderInfoList. The emptied cache makes the next HeaderList read query again.
			LoadProperty(_HeaderListProperty, DirectCast(Nothing, OffsetHeaderInfoList))
		End Sub

#End Region

	End Class


End Namespace
