' Holds a date-range enquiry for one id and lazily loads the matching sales quote lines. GetObject
' checks the caller's add, edit or access rights, then creates or fetches through the CSLA data
' portal. Fetching sets the id, a LastMonth range and the structured flag, runs the DateRange rule
' to fill in the dates, and clears any cached list. The DateRange rule writes StartDate and
' EndDate for preset ranges, and CanWriteProperty blocks direct date edits unless the range is
' Custom. LineList queries the data only on its first read after InvalidateData.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Enquiry

Namespace Inventory.Enquiry

    <Serializable()>
    Public Class SalesQuoteHistory : Inherits CalvefenBusinessBase(Of SalesQuoteHistory) : Implements IInvalidateViewData

#Region " Factory Methods "
        ''' <summary>
        ''' Retrieves an instance of the business object
        ''' </summary>
        ''' <param name="StructuredProduct">Indicates that this account is a payroll deduction for use with a 'structured' product</param>
        Public Shared Function GetObject(ByVal id As Integer, StructuredProduct As Boolean) As SalesQuoteHistory

            ' Ids of zero or below mean a new object, which needs Add rights. Positive ids need
            ' either Edit or Access rights, and these checks run before any data portal call.
            If id <= 0 Then
                If Not CalvefenGeneralBusinessBase(Of SalesQuoteHistory).CanAdd Then
                    Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(SalesQuoteHistory).Name))
                End If
                Return DataPortal.Create(Of SalesQuoteHistory)()
            Else
                If Not (CalvefenGeneralBusinessBase(Of SalesQuoteHistory).CanEdit OrElse CalvefenGeneralBusinessBase(Of SalesQuoteHistory).CanAccess) Then
                    Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(SalesQuoteHistory).Name))
                End If
                ' ProductCriteria routes to the second DataPortal_Fetch overload, which keeps the
                ' StructuredProduct flag. The SingleCriteria overload always sets that flag to
                ' False.
                Return DataPortal.Fetch(Of SalesQuoteHistory)(New ProductCriteria(id, StructuredProduct))
            End If

        End Function

        ''' <summary>
        ''' With a preset range the dates come from SetStartEndDate, so user writes to StartDate or
        ''' EndDate are refused. For Custom, and for every other property, the base permission
        ''' decides.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If Me.DateRange <> DateChoice.Custom Then
                    Return False
                End If
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function
#End Region

#Region " Data Access "
        ''' <summary>
        ''' Dropping the cached list makes the next LineList read query again with the current Id,
        ''' dates and flag. Changing DateRange or the dates does not by itself clear the list.
        ''' </summary>
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            LoadProperty(Of SalesQuoteLineInfoList)(_LineListProperty, Nothing)
        End Sub

        <Serializable()>
        Private Class ProductCriteria
            Inherits Csla.CriteriaBase

            Public ReadOnly Property AccountId As Integer
            ''' <summary>
            ''' Indicates that this account is a payroll deduction for use with a 'structured' product
            ''' </summary>
            Public ReadOnly Property StructuredProduct As Boolean

            ''' <summary>
            ''' Only the id and the flag are carried. The fetch derives the dates from the default
            ''' range instead.
            ''' </summary>
            Public Sub New(accountId As Integer, Optional StructuredProduct As Boolean = False)
                Me.AccountId = accountId
                Me.StructuredProduct = StructuredProduct
            End Sub

        End Class

        ''' <summary>
        ''' Retieves an instance of the Object
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of SalesQuoteHistory, Integer))
            ' Order matters here. Id and DateRange must be loaded before CheckRules so that
            ' SetStartEndDate can fill the dates from LastMonth. InvalidateData comes last so that
            ' no list built from earlier dates survives.
            LoadProperty(Of Integer)(_IdProperty, criteria.Value)
            LoadProperty(Of DateChoice)(_DateRangeProperty, DateChoice.LastMonth)
            LoadProperty(Of Boolean)(_StructuredProductProperty, False)
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            InvalidateData()
        End Sub

        ''' <summary>
        ''' This follows the same sequence as the overload above, except that the structured flag
        ''' comes from the criteria.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As ProductCriteria)
            LoadProperty(Of Integer)(_IdProperty, criteria.AccountId)
            LoadProperty(Of DateChoice)(_DateRangeProperty, DateChoice.LastMonth)
            LoadProperty(Of Boolean)(_StructuredProductProperty, criteria.StructuredProduct)
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            InvalidateData()
        End Sub

#End Region

#Region " Properties and Methods "
        ''' <summary>
        ''' Id has only a getter. Its value is set by the fetch through LoadProperty.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Primary Key
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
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

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of SalesQuoteLineInfoList) = RegisterProperty(Of SalesQuoteLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As SalesQuoteLineInfoList
            Get
                ' The cache is filled with LoadProperty so that loading it neither marks the
                ' object dirty nor runs rules. GetList receives Id as its accountId argument.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(Of SalesQuoteLineInfoList)(_LineListProperty, SalesQuoteLineInfoList.GetList(Id, StartDate, EndDate, Me.StructuredProduct))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

        Private Shared ReadOnly _StructuredProductProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StructuredProduct)
        ''' <summary>
        ''' Indicates if this is a payroll deduction for use with a 'structured' product
        ''' </summary>
        Public Property StructuredProduct As Boolean
            Get
                Return GetProperty(_StructuredProductProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_StructuredProductProperty, value)
            End Set
        End Property
#End Region

#Region " Business Rules "
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' SetStartEndDate runs whenever DateRange is checked, including the explicit
            ' CheckRules call in each fetch.
            ValidationRules.AddRule(Of SalesQuoteHistory)(AddressOf SetStartEndDate, _DateRangeProperty)

            ValidationRules.AddRule(Of SalesQuoteHistory)(AddressOf ValidateStartEnd, _StartDateProperty)
            ' Checking EndDate's rules also rechecks StartDate's, so editing either date re-runs
            ' ValidateStartEnd, and any error is reported on StartDate.
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
        End Sub

        ''' <summary>
        ''' Equal dates pass. Only a start strictly later than the end breaks the rule, for example
        ''' a start one day after the end.
        ''' </summary>
        Private Shared Function ValidateStartEnd(ByVal target As SalesQuoteHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Each preset ends at the system date and starts a fixed span before it. AddMonths clamps
        ''' the day, so LastMonth from the 31st of a month whose prior month has 30 days starts on
        ''' the 30th. Custom and any other value leave the dates untouched. LoadProperty bypasses
        ''' CanWriteProperty and the dates' own rules, so the explicit CheckRules validates them
        ''' afterwards. The function always returns True, so DateRange itself is never flagged.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As SalesQuoteHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Select Case target.DateRange
                Case DateChoice.LastMonth
                    target.LoadProperty(Of Date)(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate().AddMonths(-1))
                    target.LoadProperty(Of Date)(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate())

                Case DateChoice.LastQuarter
                    target.LoadProperty(Of Date)(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate().AddMonths(-3))
                    target.LoadProperty(Of Date)(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate())

                Case DateChoice.LastYear
                    target.LoadProperty(Of Date)(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate().AddYears(-1))
                    target.LoadProperty(Of Date)(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate())

                Case DateChoice.LastThreeYears
                    target.LoadProperty(Of Date)(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate().AddYears(-3))
                    target.LoadProperty(Of Date)(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate())

            End Select

            target.ValidationRules.CheckRules(_StartDateProperty.Name)

            Return True
        End Function

#End Region

#Region " Constructors "
        ''' <summary>
        ''' Private so that instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()
        End Sub
#End Region

    End Class

End Namespace
