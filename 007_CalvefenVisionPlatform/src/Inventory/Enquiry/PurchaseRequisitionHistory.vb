' Holds an account id, a date window and a structured-product flag, and lazily loads the matching
' purchase requisition lines. The GetObject factory checks permissions, then either creates a new
' instance or fetches one through ProductCriteria. Both fetch overloads set the id, default the
' range to LastMonth, set the flag, run the DateRange rule to fill in the dates, and clear the
' cached line list. Changing DateRange fires SetStartEndDate, which derives the dates from the
' system date and revalidates them. CanWriteProperty blocks direct date edits unless the range is
' Custom. LineList queries only while its cache is empty, and InvalidateData empties it.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Enquiry

Namespace Inventory.Enquiry

    <Serializable()> _
    Public Class PurchaseRequisitionHistory
        Inherits Core.CalvefenBusinessBase(Of PurchaseRequisitionHistory)

        Implements IInvalidateViewData

        ''' <summary>
        ''' Id has no setter; it is only loaded during a fetch.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Gets the Id value.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
        ''' <summary>
        ''' Gets or sets the Start Date value.
        ''' </summary>
        Public Property StartDate() As DateTime
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
        ''' <summary>
        ''' Gets or sets the End Date value.
        ''' </summary>
        Public Property EndDate() As DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of Core.Enumerations.DateChoice) = RegisterProperty(Of Core.Enumerations.DateChoice)(Function(c) c.DateRange)
        ''' <summary>
        ''' Gets or sets the DateRange value.
        ''' </summary>
        Public Property DateRange() As Core.Enumerations.DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(ByVal value As Core.Enumerations.DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The line list is cached in this property and stays Nothing until first read or after
        ''' InvalidateData.
        ''' </summary>
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of PurchaseRequisitionLineInfoList) = RegisterProperty(Of PurchaseRequisitionLineInfoList)(Function(c) c.LineList)
        ''' <summary>
        ''' Gets the LineList value.
        ''' </summary>
        Public ReadOnly Property LineList() As PurchaseRequisitionLineInfoList
            Get
                If ReadProperty(_LineListProperty) Is Nothing Then
                    ' The query uses whatever id, dates and flag are current at first read; later
                    ' changes to them do not refresh the cached list until InvalidateData clears
                    ' it.
                    LoadProperty(_LineListProperty, PurchaseRequisitionLineInfoList.GetList(Id, StartDate, EndDate, Me.StructuredProduct))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

        Private Shared ReadOnly _StructuredProductProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StructuredProduct)
        Public Property StructuredProduct As Boolean
            Get
                Return GetProperty(_StructuredProductProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_StructuredProductProperty, value)
            End Set
        End Property


#Region " Overrides "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Registering EndDate as dependent on StartDate means an EndDate change also reruns
            ' the start-versus-end check.
            ValidationRules.AddRule(Of PurchaseRequisitionHistory)(AddressOf ValidateStartEnd, _StartDateProperty)
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
            ' This rule is attached to DateRange to derive the dates rather than to validate; it
            ' always returns True, so it never marks the object invalid.
            ValidationRules.AddRule(Of PurchaseRequisitionHistory)(AddressOf SetStartEndDate, _DateRangeProperty)
        End Sub

        Private Shared Function ValidateStartEnd(target As PurchaseRequisitionHistory, e As Csla.Validation.RuleArgs) As Boolean

            ' Equal dates pass; only a start strictly later than the end is reported as broken.
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            End If

            Return True

        End Function

        Private Shared Function SetStartEndDate(target As PurchaseRequisitionHistory, e As Csla.Validation.RuleArgs) As Boolean
            Select Case target.DateRange
                Case Core.Enumerations.DateChoice.LastMonth
                    ' AddMonths clamps to the month's last day, so a system date of 31 March gives
                    ' a LastMonth start of 28 or 29 February and an end of 31 March.
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case Core.Enumerations.DateChoice.LastQuarter
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case Core.Enumerations.DateChoice.LastYear
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                ' LoadProperty writes directly without running rules or the CanWriteProperty
                ' check, which is why the dates can be set here even when the range is not Custom.
                Case Core.Enumerations.DateChoice.LastThreeYears
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            End Select

            ' For Custom, or any choice not listed, the dates are left as they are; in every case
            ' the start/end rule is rechecked, because LoadProperty did not trigger it.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)

            Return True
        End Function

        ''' <summary>
        ''' While a preset range is selected, StartDate and EndDate report as not writable, so they
        ''' can only change through SetStartEndDate; other properties defer to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name OrElse
                propertyName = _EndDateProperty.Name Then
                If DateRange <> Core.Enumerations.DateChoice.Custom Then Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function
#End Region

#Region " Criteria "
        ''' <summary>
        ''' Carries the account id and the structured-product flag to the matching fetch overload;
        ''' the flag defaults to False when omitted.
        ''' </summary>
        <Serializable()> _
        Private Class ProductCriteria
            Inherits CriteriaBase

            Private _accountId As Integer
            Private _StructuredProduct As Boolean

            Public ReadOnly Property AccountId() As Integer
                Get
                    Return _accountId
                End Get
            End Property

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

        ''' <summary>
        ''' This overload takes the id from a single-value criteria and always sets
        ''' StructuredProduct to False.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of PurchaseRequisitionHistory, Integer))
            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, Core.Enumerations.DateChoice.LastMonth)
            LoadProperty(_StructuredProductProperty, False)
            ' Running the DateRange rule here fills StartDate and EndDate from LastMonth, since
            ' the LoadProperty calls above trigger no rules.
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            ' Clears any cached lines so that the first LineList read queries with the newly
            ' derived dates.
            InvalidateData()

        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ProductCriteria)
            LoadProperty(_IdProperty, criteria.AccountId)
            LoadProperty(_DateRangeProperty, Core.Enumerations.DateChoice.LastMonth)
            LoadProperty(_StructuredProductProperty, criteria.StructuredProduct)
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            InvalidateData()

        End Sub
#End Region

#Region " Constructor "
        ''' <summary>
        ''' Private so that instances come only from the data portal through GetObject.
        ''' </summary>
        Private Sub New()
            'prevent direct creation...
            Me.StructuredProduct = False
        End Sub
#End Region

#Region " Factory "
        Public Shared Function GetObject(id As Integer, StructuredProduct As Boolean) As PurchaseRequisitionHistory
            Dim ret As PurchaseRequisitionHistory

            ' An id of zero or less creates a new object and ignores the flag. For example,
            ' GetObject(0, True) calls DataPortal.Create, while GetObject(42, True) needs edit or
            ' access rights and fetches account 42 with StructuredProduct set to True.
            If id <= 0 Then
                If Not CanAdd() Then
                    Throw New System.Security.SecurityException( _
                      String.Format("User not authorised to {0} a {1}", _
                                    "Add", GetType(PurchaseRequisitionHistory).Name))
                End If
                ret = DataPortal.Create(Of PurchaseRequisitionHistory)
            Else
                If Not (CanEdit() OrElse CanAccess()) Then
                    Throw New System.Security.SecurityException( _
                      String.Format("User not authorised to {0} a {1}", _
                                    "Edit", GetType(PurchaseRequisitionHistory).Name))
                End If
                ret = DataPortal.Fetch(Of PurchaseRequisitionHistory)(New ProductCriteria(id, StructuredProduct))

            End If
            Return ret
        End Function
#End Region

#Region " Implements IInvalidateViewData "
        ''' <summary>
        ''' Invalidate the data portal result to send the application to the database
        ''' </summary>
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData

            ' DirectCast supplies a typed Nothing for the generic LoadProperty; with the cache
            ' empty, the next LineList read queries the database again.
            LoadProperty(_LineListProperty, DirectCast(Nothing, PurchaseRequisitionLineInfoList))

        End Sub
#End Region

    End Class

End Namespace
