' Holds a product's saved-transaction enquiry: a product id, a date window and a lazily loaded
' list of lines for that window. Fetching loads the id and structured flag from the criteria and
' selects the last-month range. It then runs the DateRange rule, which fills StartDate and EndDate
' from the system date and rechecks start against end. The two dates can be written only when
' DateRange is Custom. LineList fetches its lines on first read using the current id, dates and
' flag, and keeps them until InvalidateData clears them, so a caller who changes the window must
' invalidate before reading lines again.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Enquiry


Namespace Inventory.Enquiry

<Serializable()> _
Public Class ProductSavedTransactionHistory
    Inherits CalvefenBusinessBase(Of ProductSavedTransactionHistory)
    Implements IInvalidateViewData

#Region " Business Methods "

#Region "Properties"


    ''' <summary>
    ''' Read-only to callers; it is set only by the fetch methods, through LoadProperty, from the
    ''' criteria value.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public Property StartDate() As Date
        Get
            Return GetProperty(_StartDateProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_StartDateProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)

    Public Property EndDate() As Date
        Get
            Return GetProperty(_EndDateProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_EndDateProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)

    ''' <summary>
    ''' Any range other than Custom makes SetStartEndDate overwrite both dates, while Custom leaves
    ''' whatever dates are already stored.
    ''' </summary>
    Public Property DateRange() As DateChoice
        Get
            Return GetProperty(_DateRangeProperty)
        End Get
        Set(ByVal value As DateChoice)
            SetProperty(_DateRangeProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)

    Public ReadOnly Property LineList() As ProductSavedTransactionLineInfoList
        Get
            ' FieldExists covers a field that was never loaded, and the Nothing test covers a list
            ' cleared by InvalidateData; in either case the list is fetched once and then reused
            ' on later reads.
            If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
                ' The dates and flag are read at this moment, so changing them later does not
                ' alter a list that is already cached.
                LoadProperty(_LineListProperty, ProductSavedTransactionLineInfoList.GetList(Id, StartDate, EndDate, Me.StructuredProduct))
            End If
            Return GetProperty(_LineListProperty)
        End Get
    End Property
    ''' <summary>
    ''' Registered under an explicit name instead of a lambda, so the string is the name the field
    ''' is looked up by and should stay equal to the property name.
    ''' </summary>
    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ProductSavedTransactionLineInfoList) = RegisterProperty(Of ProductSavedTransactionLineInfoList)(GetType(ProductSavedTransactionHistory), New PropertyInfo(Of ProductSavedTransactionLineInfoList)("LineList"))


    Public Property StructuredProduct() As Boolean
        Get
            Return GetProperty(_StructuredProductProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_StructuredProductProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _StructuredProductProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StructuredProduct)

    ''' <summary>
    ''' An id of zero or less creates a new object after an add-rights check; a positive id is
    ''' fetched through ProductCriteria and needs edit or access rights. StructuredProduct travels
    ''' in the criteria and decides which lines are later loaded.
    ''' </summary>
    Public Shared Function GetObject(ByVal id As Integer, StructuredProduct As Boolean) As ProductSavedTransactionHistory


        If id <= 0 Then
            If Not CanAdd() Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(ProductSavedTransactionHistory).Name))
            End If
            Return DataPortal.Create(Of ProductSavedTransactionHistory)()
        Else
            If Not (CanEdit() OrElse CanAccess()) Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(ProductSavedTransactionHistory).Name))
            End If
            Return DataPortal.Fetch(Of ProductSavedTransactionHistory)(New ProductCriteria(id, StructuredProduct))
        End If

    End Function

#End Region

#Region " Validation Rules "

    Protected Overloads Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ValidationRules.AddRule(AddressOf ValidateStartEnd, _StartDateProperty)
        ' Makes a change to EndDate rerun the StartDate rules, so the start/end check follows
        ' whichever date changed.
        ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

        ' SetStartEndDate always returns True, so it never breaks a rule; it is used only to react
        ' to a change of DateRange.
        ValidationRules.AddRule(AddressOf SetStartEndDate, _DateRangeProperty)

    End Sub

    Private Shared Function ValidateStartEnd(ByVal target As ProductSavedTransactionHistory, ByVal e As RuleArgs) As Boolean

        ' Equal dates pass; only a start strictly later than the end fails.
        If target.StartDate > target.EndDate Then
            e.Description = "Start date cannot be greater than the end date"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' LoadProperty writes without calling CanWriteProperty or running rules, so the dates can be
    ''' set here even though non-Custom ranges block ordinary writes. AddMonths clamps the day: if
    ''' the system date is the 31st and the month before has 30 days, LastMonth starts on the 30th.
    ''' </summary>
    Private Shared Function SetStartEndDate(target As ProductSavedTransactionHistory, ByVal e As RuleArgs) As Boolean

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
        ' The LoadProperty calls ran no rules, so the start/end check is run here to update the
        ' broken-rule state for the new dates.
        target.ValidationRules.CheckRules(_StartDateProperty.Name)

        Return True
    End Function
#End Region

    ''' <summary>
    ''' Writes to either date are refused unless the range is Custom; every other property falls
    ''' through to the base check.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

        If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
            If DateRange <> DateChoice.Custom Then
                Return False
            End If
        End If

        Return MyBase.CanWriteProperty(propertyName)

    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Sets the range without running its rule, so StartDate and EndDate keep their default values
    ''' until that rule runs.
    ''' </summary>
    Private Sub New()
        LoadProperty(_DateRangeProperty, DateChoice.LastYear)
    End Sub


    ''' <summary>
    ''' Applies the same last-year default on the create path before the base create runs.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()
        LoadProperty(_DateRangeProperty, DateChoice.LastYear)
        MyBase.DataPortal_Create()
    End Sub


#End Region

#Region " DataPortal Hooks "

    Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
        ' The cast picks the typed LoadProperty overload; the next LineList read sees Nothing and
        ' fetches again.
        LoadProperty(_LineListProperty, CType(Nothing, ProductSavedTransactionLineInfoList))
    End Sub

    ''' <summary>
    ''' Takes a plain id and leaves StructuredProduct at its default of False; otherwise it follows
    ''' the same steps as the ProductCriteria fetch.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ProductSavedTransactionHistory, Integer))

        LoadProperty(_IdProperty, criteria.Value)

        ' A fetched object starts on last month, not the last-year default set in the constructor.
        LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
        ' Runs SetStartEndDate, which turns the chosen range into concrete start and end dates.
        ValidationRules.CheckRules(_DateRangeProperty.Name)

        ' Drops any cached lines so that the first read loads lines for the window just set.
        InvalidateData()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As ProductCriteria)

        LoadProperty(_IdProperty, criteria.AccountId)

        LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
        LoadProperty(_StructuredProductProperty, criteria.StructuredProduct)
        ValidationRules.CheckRules(_DateRangeProperty.Name)

        InvalidateData()
    End Sub

    ''' <summary>
    ''' Carries the product id and structured flag through the data portal; AccountId holds the id
    ''' passed to GetObject.
    ''' </summary>
    <Serializable()> _
    Private Class ProductCriteria
        Inherits CriteriaBase

        Private _accountId As Integer
        Public ReadOnly Property AccountId() As Integer
            Get
                Return _accountId
            End Get
        End Property

        Private _StructuredProduct As Boolean
        Public ReadOnly Property StructuredProduct() As Boolean
            Get
                Return _StructuredProduct
            End Get
        End Property

        Public Sub New(ByVal accountId As Integer, Optional ByVal StructuredProduct As Boolean = False)
            _accountId = accountId
            _StructuredProduct = StructuredProduct
        End Sub

    End Class


#End Region

End Class

End Namespace
