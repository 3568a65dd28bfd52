' Models a stock transfer enquiry for one record: it holds the record Id, a date range and a
' preset range choice, and lazily loads the matching transfer lines. DataPortal_Fetch stores the
' Id, selects the LastMonth preset and runs the DateRange rule. That rule fills StartDate and
' EndDate from the system date. The line list is then cleared, so the first read of LineList
' fetches lines using the Id, both dates and the derived class's ObjectTypeId. While a preset
' other than Custom is chosen, the two dates cannot be written directly.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry

Namespace Common.Enquiry

    ''' <summary>
    ''' T refers back to the derived type, so the shared rule methods receive the concrete object
    ''' and can reach its properties and LoadProperty.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class StockTransferHistory(Of T As StockTransferHistory(Of T))
        Inherits Core.CalvefenBusinessBase(Of T)
        Implements IInvalidateViewData

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' The derived class supplies this value; it becomes the object type criteria for the line
        ''' fetch.
        ''' </summary>
        Public MustOverride Property ObjectTypeId() As ObjectType

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Has no setter; it is set only by LoadProperty in DataPortal_Fetch.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
        ''' <summary>
        ''' SetProperty goes through CanWriteProperty, so a direct assignment is refused unless
        ''' DateRange is Custom; presets load the date with LoadProperty instead.
        ''' </summary>
        Public Property StartDate() As System.DateTime
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As System.DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
        Public Property EndDate() As System.DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As System.DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
        ''' <summary>
        ''' Setting this runs SetStartEndDate, which replaces both dates for every preset except
        ''' Custom.
        ''' </summary>
        Public Property DateRange() As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(ByVal value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

#End Region

#Region " Child Properties "

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of StockTransferLineInfoList) = RegisterProperty(Of StockTransferLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As StockTransferLineInfoList
            Get
                ' The list is fetched once and cached; later date or range changes do not reload
                ' it until InvalidateData resets it to Nothing.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, StockTransferLineInfoList.GetList(Id, StartDate, EndDate, ObjectTypeId))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The dependency means an EndDate change also re-runs the StartDate check, so the
            ' error shows against StartDate whichever date moved.
            ValidationRules.AddRule(Of T)(AddressOf ValidateStartEnd, _StartDateProperty)
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

            ValidationRules.AddRule(Of T)(AddressOf SetStartEndDate, _DateRangeProperty)

        End Sub

        ''' <summary>
        ''' Equal start and end dates pass; only a start strictly after the end is rejected.
        ''' </summary>
        Private Shared Function ValidateStartEnd(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If (target.StartDate > target.EndDate) Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' For example, LastQuarter sets StartDate to the system date minus three months and
        ''' EndDate to the system date. Custom, and any other value, leaves both dates unchanged.
        ''' The rule always returns True, so it never marks DateRange invalid.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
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
            ' LoadProperty does not run rules, so the StartDate check is run explicitly to clear
            ' or raise the ordering error for the new dates.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)
            Return True
        End Function

        ''' <summary>
        ''' For example, with DateRange LastYear a write to EndDate returns False here; once
        ''' DateRange is Custom, the base class decides.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name OrElse _
            propertyName = _EndDateProperty.Name Then

                If DateRange <> DateChoice.Custom Then
                    Return False
                End If
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " InvalidateViewData "
        'call InvalidateViewData() to force application to refetch fresh data from the database in case the user changes the object at a later date.
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            ' Resetting to Nothing makes the next LineList read fetch again with the current Id
            ' and dates.
            LoadProperty(_LineListProperty, CType(Nothing, StockTransferLineInfoList))
            ' Add any other lazy loaded List/Array variables here to ensure they are all cleared.
        End Sub

#End Region

#Region " Data Access & Factory Methods "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))
            ' The DateRange must be loaded before its rules run, and the rules fill both dates
            ' before any LineList read.
            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)

            ValidationRules.CheckRules(_DateRangeProperty.Name)

            ' The clear comes after the dates are set, so the first LineList read uses the
            ' LastMonth range.
            InvalidateData()
        End Sub

#End Region

    End Class

End Namespace
