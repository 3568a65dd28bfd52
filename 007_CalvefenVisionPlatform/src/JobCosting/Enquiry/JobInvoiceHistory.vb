' Holds the search settings for a job's invoice and credit history and gives back header and line
' lists for them. DataPortal_Fetch only sets the job id and a default LastMonth range, and then
' runs the rules. The SetStartEndDate rule fills the start and end dates from the system date.
' CanWriteProperty allows typed-in dates only when the range is Custom. HeaderList and LineList
' fetch once and then cache their result, until InvalidateData clears them so the next read
' queries again with the current dates.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry

Namespace JobCosting.Enquiry

    ''' <summary>
    '''   The Job Invoice/Credit History.
    ''' </summary>
    <Serializable()>
    Public Class JobInvoiceHistory
        Inherits CalvefenBusinessBase(Of JobInvoiceHistory)
        Implements IInvalidateViewData

#Region "Business Methods"

#Region "Properties"

#Region "Base Property Definitions"

        ''' <summary>
        '''   JobId that we are searching for.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        '''   Start Date for transactions
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) =
            RegisterProperty(Of Date)(Function(c) c.StartDate)

        ''' <summary>
        '''   End Date for transactions
        ''' </summary>
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) =
            RegisterProperty(Of Date)(Function(c) c.EndDate)

        ''' <summary>
        '''   Date range choice
        ''' </summary>
        Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) =
            RegisterProperty(Of DateChoice)(Function(c) c.DateRange)

        ''' <summary>
        ''' Both list properties are registered by explicit owner type and name string, and are only
        ''' loaded with LoadProperty, never set through SetProperty.
        ''' </summary>
        Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of JobInvoiceHeaderInfoList) =
         Csla.Core.BusinessBase.RegisterProperty(GetType(JobInvoiceHistory), New PropertyInfo(Of JobInvoiceHeaderInfoList)("HeaderList"))

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of JobInvoiceLineInfoList) =
         Csla.Core.BusinessBase.RegisterProperty(GetType(JobInvoiceHistory), New PropertyInfo(Of JobInvoiceLineInfoList)("LineList"))


#End Region

#Region "Public Property Getters"

        ''' <summary>
        ''' The job id taken from the fetch criteria; it is loaded once and has no setter.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        '''   The start date for the search.
        ''' </summary>

        Public Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set
                ' Writes go through SetProperty and so are subject to CanWriteProperty below,
                ' which allows them only for a Custom range.
                SetProperty(_StartDateProperty, Value)
            End Set
        End Property


        ''' <summary>
        '''   The End date for the search.
        ''' </summary>

        Public Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set
                SetProperty(_EndDateProperty, Value)
            End Set
        End Property

        ''' <summary>
        '''   The Date Range Selection for the search.
        ''' </summary>
        Public Property DateRange() As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set
                SetProperty(_DateRangeProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Queries on first read, or after InvalidateData set the field to Nothing. Later reads
        ''' return the cached list even if the dates have changed since.
        ''' </summary>
        Public ReadOnly Property HeaderList() As JobInvoiceHeaderInfoList
            Get
                If Not FieldManager.FieldExists(_HeaderListProperty) _
                    OrElse ReadProperty(_HeaderListProperty) Is Nothing Then

                    LoadProperty(_HeaderListProperty,
                                 JobInvoiceHeaderInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_HeaderListProperty)
            End Get
        End Property

        ''' <summary>
        ''' Works the same way as HeaderList but for line rows, using the same Id and dates, so the
        ''' two lists can differ if only one was invalidated and read again.
        ''' </summary>
        Public ReadOnly Property LineList() As JobInvoiceLineInfoList
            Get
                If Not FieldManager.FieldExists(_LineListProperty) _
                    OrElse ReadProperty(_LineListProperty) Is Nothing Then

                    LoadProperty(_LineListProperty,
                                 JobInvoiceLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Loading Nothing into both fields makes the next HeaderList or LineList read run the
        ''' query again with the current criteria.
        ''' </summary>
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            LoadProperty(_HeaderListProperty, CType(Nothing, JobInvoiceHeaderInfoList))
            LoadProperty(_LineListProperty, CType(Nothing, JobInvoiceLineInfoList))
        End Sub

#Region "Business Rules"

#End Region

#Region "Authorisation Rules"

#End Region

#End Region

#End Region

#Region "Business Rules"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of JobInvoiceHistory) _
                (AddressOf ValidateStartEnd, _StartDateProperty)

            ' Makes a change to EndDate re-run StartDate's rules, so ValidateStartEnd's error
            ' shows on StartDate whichever date was edited.
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

            ' Attached to DateRange for its side effect: changing the range rewrites both dates.
            ValidationRules.AddRule(Of JobInvoiceHistory) _
                (AddressOf SetStartEndDate, _DateRangeProperty)

        End Sub

        ''' <summary>
        ''' Equal dates pass; for example a start and end of the same day is valid, and only a start
        ''' later than the end fails.
        ''' </summary>
        Private Shared Function ValidateStartEnd(ByVal target As JobInvoiceHistory, _
                                                 ByVal e As RuleArgs) As Boolean
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            Else
                Return True
            End If
        End Function


        ''' <summary>
        ''' All dates count back from the system date. For example, with a system date of 15 March,
        ''' LastMonth gives 15 February to 15 March and LastQuarter gives 15 December to 15 March.
        ''' AddMonths clamps to the month's end, so 31 May minus one month is 30 April.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As JobInvoiceHistory, _
                                                ByVal e As RuleArgs) As Boolean

            Select Case target.DateRange
                Case DateChoice.LastMonth
                    ' LoadProperty skips CanWriteProperty and the rules, so the dates can be set
                    ' here even though users may not type them unless the range is Custom.
                    target.LoadProperty(_StartDateProperty,
                                        UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty,
                                        UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastQuarter
                    target.LoadProperty(_StartDateProperty,
                                        UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty,
                                        UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastYear
                    target.LoadProperty(_StartDateProperty,
                                        UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty,
                                        UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastThreeYears
                    target.LoadProperty(_StartDateProperty,
                                        UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty,
                                        UserDefaultManager.GetManager.CM.SystemDate)
                    'case custom we don't need to do anything.
                Case Else

            End Select
            ' Because LoadProperty does not run rules, the start and end check is run by hand here
            ' for the new dates. For Custom the typed-in dates are kept and checked as they are.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)

            ' Always passes, so DateRange itself is never marked invalid.
            Return True
        End Function

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean


            ' Start and end dates can be written only when DateRange is Custom; every other
            ' property, DateRange included, can be written.
            If (propertyName = _StartDateProperty.Name OrElse
                propertyName = _EndDateProperty.Name) Then

                'dates can only be entered manually when the date range is custom.
                Return (DateRange = DateChoice.Custom)
            Else
                Return True
            End If

        End Function

#End Region

#Region "Factory Methods"

        Private Sub New()
            'Blocks Direct Access
        End Sub

        ''' <summary>
        ''' Reads no data. It stores the job id and sets the range to LastMonth, and the rule check
        ''' fills the dates; the lists load only when first read.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of JobInvoiceHistory, Integer))
            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            ' Running the DateRange rules here is what sets StartDate and EndDate, because loading
            ' the property alone would not trigger SetStartEndDate.
            ValidationRules.CheckRules(_DateRangeProperty)
        End Sub

#End Region

#Region "Data Access"


#End Region

    End Class

End Namespace
