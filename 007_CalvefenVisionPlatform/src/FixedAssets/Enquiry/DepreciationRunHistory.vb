' Holds a depreciation run history enquiry: an Id and a start and end date window, used to fetch
' the run lines on demand. Picking a DateRange other than Custom makes a rule overwrite both dates
' relative to the user's system date and then re-run the start/end check. While the range is not
' Custom, the dates cannot be written. Fetch sets the Id, defaults the range to LastMonth and
' clears the cached lines, so the next read of LineList queries with that window.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Security
Imports Csla
Imports Csla.Serialization
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Enterprise

Namespace FixedAssets.Enquiry

    ''' <summary>
    ''' The object to hold the depreciation run history for the selected date criteria
    ''' </summary>
    <Serializable()>
    Public Class DepreciationRunHistory
        Inherits CalvefenBusinessBase(Of DepreciationRunHistory)
        Implements IInvalidateViewData

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)

        Public Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
        Public Property DateRange() As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(ByVal value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of DepreciationRunLineInfoList) = RegisterProperty(Of DepreciationRunLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As DepreciationRunLineInfoList
            Get
                ' The list is fetched once, using the Id and dates current at first read. Later
                ' date changes do not refresh it until InvalidateData sets it back to Nothing.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, DepreciationRunLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Constructor "

        Public Sub New()
            MyBase.New()
            'not required yet
        End Sub

#End Region

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The dependent property makes a change to EndDate re-run the StartDate rules, so a
            ' bad window is always reported on StartDate.
            ValidationRules.AddRule(Of DepreciationRunHistory)(AddressOf ValidateStartEnd, _StartDateProperty)
            ' This rule serves as a change handler for DateRange rather than as a check.
            ValidationRules.AddRule(Of DepreciationRunHistory)(AddressOf SetStartEndDate, _DateRangeProperty)
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
        End Sub

        Private Shared Function ValidateStartEnd(target As DepreciationRunHistory, e As RuleArgs) As Boolean
            ' Equal dates pass, so a single-day window is valid.
            If target.StartDate > target.EndDate Then

                e.Description = "Start date cannot be greater than the end date"
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' LoadProperty writes the dates without running rules or the CanWriteProperty block. For
        ''' example, with a system date of 31 March, LastMonth gives a start of 28 or 29 February,
        ''' because AddMonths clamps to the month's last day. Custom and any unlisted value leave
        ''' both dates unchanged.
        ''' </summary>
        Private Shared Function SetStartEndDate(target As DepreciationRunHistory, e As RuleArgs) As Boolean
            Select Case target.DateRange
                Case DateChoice.LastMonth
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastQuarter
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastYear
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastThreeYears
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            End Select
            ' LoadProperty skips rule checks, so the start/end check has to be triggered
            ' explicitly. The True result means this rule never marks the object invalid.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)
            Return True
        End Function

#End Region

#Region " Additional Functionality "

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' Both dates are writable only while the range is Custom. Otherwise they read as not
            ' writable, which also blocks SetProperty on them.
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If DateRange <> DateChoice.Custom Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            ' Clearing the cache is the only way LineList picks up a new Id or date window.
            LoadProperty(_LineListProperty, Nothing)
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of DepreciationRunHistory, Integer))
            LoadProperty(_IdProperty, criteria.Value)
            ' The range must be loaded before its rules run, because SetStartEndDate reads it to
            ' compute the dates.
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            ' This drops any list loaded earlier, so LineList reloads with the dates just set.
            InvalidateData()
        End Sub

#End Region


    End Class


End Namespace
