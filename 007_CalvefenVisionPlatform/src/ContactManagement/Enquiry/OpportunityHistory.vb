' Holds the criteria and results for an opportunity history enquiry: an Id, a campaign, a date
' window and an OpportunityInfoList of lines read for that Id on first use. When DateRange holds a
' preset, its validation rule derives StartDate and EndDate from the system date. CanWriteProperty
' refuses direct date edits unless the range is Custom. A fetch loads the Id, picks the last-month
' preset, runs that rule to fill the dates and drops any cached list. The next LineList access
' then reads fresh lines, and InvalidateData gives the enquiry view the same reset.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common

Namespace ContactManagement.Enquiry

    <Serializable()> _
    Public Class OpportunityHistory
        Inherits Core.CalvefenBusinessBase(Of OpportunityHistory)
        Implements Platform.Enquiry.IInvalidateViewData

#Region " Business Properties and Methods "

#Region " Private Fields "

        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) =
            RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

#Region " Campaign Id "

        Protected Shared ReadOnly _CampaignIdProperty As PropertyInfo(Of Integer) =
            RegisterProperty(Of Integer)(Function(c) c.CampaignId)

        Public Property CampaignId() As Integer
            Get
                Return GetProperty(_CampaignIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CampaignIdProperty, value)
            End Set
        End Property

#End Region

        Private Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) =
            RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)
        Public Overridable ReadOnly Property ObjectType As ObjectType
            Get
                Return Me.GetProperty(_ObjectTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of OpportunityInfoList) =
            RegisterProperty(Of OpportunityInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList As OpportunityInfoList
            Get
                ' The cached list is checked with ReadProperty, bypassing authorization. It is
                ' fetched once for the current Id and reused until InvalidateData resets it to
                ' Nothing, so changing CampaignId or the dates alone does not refetch it.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, OpportunityInfoList.GetList(Me.Id))
                End If

                Return Me.GetProperty(_LineListProperty)
            End Get
        End Property

#Region " StartDate "

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) =
            RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property StartDate() As Date
            Get
                Return Me.GetProperty(_StartDateProperty)
            End Get
            Set(ByVal Value As Date)
                Me.SetProperty(_StartDateProperty, Value)
            End Set
        End Property

#End Region

#Region " EndDate "

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) =
            RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate() As Date
            Get
                Return Me.GetProperty(_EndDateProperty)
            End Get
            Set(ByVal Value As Date)
                Me.SetProperty(_EndDateProperty, Value)
            End Set
        End Property

#End Region

#Region " DateRange "

        Protected Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) =
            RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
        Public Property DateRange() As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(ByVal value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

#End Region

#End Region

#End Region

#Region " Business Rules "

        ''' <summary>
        ''' Both dates share the ordering rule, and the dependency means checking EndDate also
        ''' reruns the rules of StartDate. The DateRange rule recomputes the dates whenever
        ''' DateRange is checked.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of OpportunityHistory)(AddressOf ValidateStartEnd, _StartDateProperty)
            ValidationRules.AddRule(Of OpportunityHistory)(AddressOf ValidateStartEnd, _EndDateProperty)
            ValidationRules.AddRule(Of OpportunityHistory)(AddressOf SetStartEndDate, _DateRangeProperty)
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
        End Sub

        Private Shared Function ValidateStartEnd(ByVal target As OpportunityHistory, ByVal e As RuleArgs) As Boolean
            ' A start equal to the end is accepted; only a start later than the end breaks the
            ' rule, with this text as its description.
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Registered as a rule so it fires on DateRange changes; it returns True in every case and
        ''' so never reports an error of its own. LoadProperty is used because it bypasses
        ''' CanWriteProperty, which would block date writes for a preset range.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As OpportunityHistory, ByVal e As RuleArgs) As Boolean

            ' don't sync properties when user specifies custom dates
            Select Case target.DateRange
                Case DateChoice.LastMonth
                    target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)

                Case DateChoice.LastQuarter
                    ' AddMonths clamps to the end of a shorter month, e.g. a system date on day 31
                    ' whose month three back has 30 days starts on day 30.
                    target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)

                Case DateChoice.LastYear
                    target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)

                Case DateChoice.LastThreeYears
                    target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            End Select

            ' The loads above run no rules, so EndDate is rechecked here. The dependency also
            ' rechecks StartDate, keeping the ordering error in step with the newly derived dates.
            target.ValidationRules.CheckRules(_EndDateProperty.Name)
            Return True
        End Function

#End Region

#Region " Authorisation Rules "

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            ' For StartDate and EndDate, writes are allowed only while DateRange is Custom;
            ' SetProperty consults this method, so the setters cannot change dates derived from a
            ' preset.
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If DateRange <> DateChoice.Custom Then Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Methods "

        ''' <summary>
        ''' Resetting the cached list to Nothing causes the next LineList read to fetch again for
        ''' the current Id.
        ''' </summary>
        Public Sub InvalidateData() Implements Platform.Enquiry.IInvalidateViewData.InvalidateData
            LoadProperty(_LineListProperty, DirectCast(Nothing, OpportunityInfoList))
        End Sub

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of OpportunityHistory, Integer))
            LoadProperty(_IdProperty, criteria.Value)
            ' Loading DateRange this way does not fire its rule, so the rule is checked explicitly
            ' to derive the dates; InvalidateData then ensures lines are read only on first
            ' access.
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            InvalidateData()
        End Sub

#End Region

    End Class

End Namespace
