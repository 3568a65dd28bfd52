' Holds the date range and product flag for a sales pick history enquiry, and loads its pick lines
' only when they are first read. GetObject either creates a new instance or, for a positive id,
' fetches one through the DataPortal with a ProductCriteria. Fetching sets Id, sets DateRange to
' LastMonth and sets the product flag, then checks the DateRange rule to fill in both dates, and
' finally clears the line list. The LineList getter queries SalesPickLineInfoList with the current
' Id, dates and flag. InvalidateData drops the cached list so the next read queries again.
' CanWriteProperty makes both dates read-only unless the Custom range is chosen.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Inventory.Enquiry

    <Serializable()> _
    Public Class SalesPickHistory
        Inherits CalvefenBusinessBase(Of SalesPickHistory)
        Implements Platform.Enquiry.IInvalidateViewData

#Region " Business Methods "

        ''' <summary>
        ''' Only the fetch methods load Id, and it has no setter. It is passed to the line query as
        ''' the account id.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Int32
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

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of SalesPickLineInfoList) = RegisterProperty(Of SalesPickLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As SalesPickLineInfoList
            Get
                ' The list is cached after the first read. Changing the dates or the flag does not
                ' clear it; only InvalidateData sets it back to Nothing, which forces a fresh
                ' query with the current values.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, SalesPickLineInfoList.GetList(Id, StartDate, EndDate, Me.StructuredProduct))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

        Private Shared ReadOnly _StructuredProductProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StructuredProduct)
        Public Property StructuredProduct() As Boolean
            Get
                Return GetProperty(_StructuredProductProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_StructuredProductProperty, value)
            End Set
        End Property

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' SetStartEndDate runs whenever DateRange rules are checked. It acts as a
            ' side-effecting rule that always passes rather than as a validation.
            ValidationRules.AddRule(AddressOf SetStartEndDate, _DateRangeProperty)
            ValidationRules.AddRule(AddressOf ValidateStartEnd, _StartDateProperty)
            ' Checking EndDate also re-checks StartDate, so ValidateStartEnd reports the ordering
            ' error after either date is edited.
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
        End Sub

        ''' <summary>
        ''' Addes a business rule to the enquiry selectors.
        ''' Ensures that the end date that is selected is always greater than or equal to the starting date.
        ''' </summary>
        Private Shared Function ValidateStartEnd(ByVal target As SalesPickHistory, ByVal e As RuleArgs) As Boolean
            ' Equal dates pass. Only a start strictly later than the end is rejected.
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            End If

            Return True
        End Function


        Private Shared Function SetStartEndDate(ByVal target As SalesPickHistory, ByVal e As RuleArgs) As Boolean
            ' Each preset ends on the system date and starts that many months or years earlier.
            ' For example, with a system date of 31 March, LastMonth gives 28 or 29 February to 31
            ' March, because AddMonths clamps to the month's last day. Custom, and any other
            ' value, leaves both dates unchanged.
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

            ' LoadProperty bypasses SetProperty, so no rules fire when the dates are written. The
            ' StartDate rule is checked here explicitly so the new range is validated.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)

            Return True
        End Function

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Select Case propertyName
                Case _StartDateProperty.Name, _EndDateProperty.Name
                    ' Unless the range is Custom, both dates are refused here, which lets bound
                    ' controls show them as read-only. The presets still change them through
                    ' LoadProperty, which skips this check.
                    If Me.DateRange <> Core.Enumerations.DateChoice.Custom Then
                        Return False
                    End If
            End Select

            Return MyBase.CanWriteProperty(propertyName)
        End Function
#End Region

#Region " Factory Methods "

        Public Shared Function GetObject(ByVal id As Integer, ByVal StructuredProduct As Boolean) As SalesPickHistory
            ' A zero or negative id creates a new object and requires add permission. A positive
            ' id needs edit or access permission and is fetched.
            If id <= 0 Then
                If Not CanAdd() Then
                    Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(SalesPickHistory).Name))
                End If
                Return DataPortal.Create(Of SalesPickHistory)()
            Else
                If Not (CanEdit() OrElse CanAccess()) Then
                    Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(SalesPickHistory).Name))
                End If
                ' The ProductCriteria type routes the fetch to the DataPortal_Fetch overload that
                ' takes it, carrying the StructuredProduct flag through.
                Return DataPortal.Fetch(Of SalesPickHistory)(New ProductCriteria(id, StructuredProduct))
            End If
        End Function

        Public Sub InvalidateData() Implements Platform.Enquiry.IInvalidateViewData.InvalidateData
            ' Setting the list to Nothing makes the next LineList read reload it with the current
            ' Id, dates and flag.
            LoadProperty(_LineListProperty, Nothing)
        End Sub

#Region " Data Access "

        ''' <summary>
        ''' This overload has no product flag in its criteria, so StructuredProduct is always False
        ''' here.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesPickHistory, Int32))
            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, Core.Enumerations.DateChoice.LastMonth)
            LoadProperty(_StructuredProductProperty, False)
            ' Checking DateRange runs SetStartEndDate, which fills StartDate and EndDate from the
            ' LastMonth preset before any list is loaded.
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            InvalidateData()
        End Sub

        <Serializable()> _
        Private Class ProductCriteria
            Inherits CriteriaBase

            Private _AccountId As Integer
            Private _StructuredProduct As Boolean
            Public ReadOnly Property AccountId() As Integer
                Get
                    Return _AccountId
                End Get
            End Property
            Public ReadOnly Property StructuredProduct() As Boolean
                Get
                    Return _StructuredProduct
                End Get
            End Property
            ''' <summary>
            ''' StructuredProduct defaults to False when a caller passes only the account id.
            ''' </summary>
            Public Sub New(ByVal AccountId As Integer, Optional StructuredProduct As Boolean = False)
                _AccountId = AccountId
                _StructuredProduct = StructuredProduct
            End Sub
        End Class

        ''' <summary>
        ''' Takes the same steps as the SingleCriteria fetch, but takes the account id and the
        ''' product flag from the criteria.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As ProductCriteria)
            LoadProperty(_IdProperty, criteria.AccountId)
            LoadProperty(_DateRangeProperty, Core.Enumerations.DateChoice.LastMonth)
            LoadProperty(_StructuredProductProperty, criteria.StructuredProduct)
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            InvalidateData()
        End Sub

#End Region

#End Region

#Region " Constructors "

        Private Sub New()
            ' Assigned through the public setter, so it goes through SetProperty, unlike the fetch
            ' methods, which use LoadProperty.
            StructuredProduct = False
            ' require use of factory methods
        End Sub

#End Region

    End Class

End Namespace
