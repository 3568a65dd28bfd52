' A CSLA business object that holds the date-range and product-type filters for a sales delivery
' enquiry on one account, and lazily loads the matching delivery lines. Choosing a DateRange runs
' a rule that rewrites StartDate and EndDate from the system date and then rechecks the start/end
' rule. CanWriteProperty blocks editing of the dates unless the range is Custom. Fetching sets the
' id, defaults the range to LastMonth and runs that rule so the dates are filled. InvalidateData
' then clears the cached line list, so the next read of LineList queries with the current filters.
Imports System.Security
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry

Namespace Inventory.Enquiry

    <Serializable()>
    Public Class SalesDeliveryHistory
        Inherits CalvefenBusinessBase(Of SalesDeliveryHistory)
        Implements IInvalidateViewData

#Region " Business Properties and Methods "

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property StartDate As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
        Public Property DateRange As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The line list is cached: changing StartDate, EndDate or StructuredProduct does not
        ''' reload it until InvalidateData clears it.
        ''' </summary>
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of SalesDeliveryLineInfoList) = RegisterProperty(Of SalesDeliveryLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList As SalesDeliveryLineInfoList
            Get
                ' Nothing means the list was never loaded or was invalidated; the query then uses
                ' whatever Id, dates and product flag are current at the moment of reading.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, SalesDeliveryLineInfoList.GetList(Id, StartDate, EndDate, StructuredProduct))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

        Private Shared ReadOnly _StructuredProductProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StructuredProduct)
        Public Property StructuredProduct As Boolean
            Get
                Return GetProperty(_StructuredProductProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_StructuredProductProperty, value)
            End Set
        End Property

#End Region ' Properties

#Region " Validation "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' The start/end check is attached to StartDate only, so any error is reported against
            ' the start date.
            ValidationRules.AddRule(Of SalesDeliveryHistory)(AddressOf ValidateStartEnd, _StartDateProperty)

            ' Makes a change to EndDate rerun the StartDate rules, so the start/end check also
            ' fires when only the end date moves.
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

            ' This rule never fails; it is used for its side effect of filling the dates whenever
            ' DateRange changes.
            ValidationRules.AddRule(Of SalesDeliveryHistory)(AddressOf SetStartEndDate, _DateRangeProperty)

        End Sub

#Region " Validate Name "

        Private Shared Function ValidateStartEnd(ByVal target As SalesDeliveryHistory, ByVal e As RuleArgs) As Boolean
            ' Equal dates pass, so a single-day range is valid.
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' LoadProperty writes the dates without running their rules and without the
        ''' CanWriteProperty block, which is why the start/end rule is rechecked explicitly below.
        ''' For example, with a system date of 31 March, LastMonth gives AddMonths(-1), which clamps
        ''' to the last day of February. Custom, and any value not listed, leave the dates
        ''' unchanged.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As SalesDeliveryHistory, ByVal e As RuleArgs) As Boolean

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

            target.ValidationRules.CheckRules(_StartDateProperty.Name)
            Return True

        End Function

#End Region ' Validate Name

#End Region ' Validation

#End Region ' Business Properties and Methods 

#Region " Override Methods "

        ''' <summary>
        ''' Makes the dates read-only to bindings unless DateRange is Custom. Internal LoadProperty
        ''' calls are unaffected.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If (propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name) AndAlso DateRange <> DateChoice.Custom Then Return False

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region ' Override Methods 

#Region " Factory Methods "

        ''' <summary>
        ''' This fetch receives only an id, so the product flag is always False.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of SalesDeliveryHistory, Integer))
            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            LoadProperty(_StructuredProductProperty, False)
            ' Running the DateRange rule here fills StartDate and EndDate for LastMonth, because
            ' LoadProperty did not trigger it.
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            ' Clears any list so the first LineList read uses the dates just computed.
            InvalidateData()
        End Sub

        Private Sub DataPortal_Fetch(criteria As ProductCriteria)
            LoadProperty(_IdProperty, criteria.AccountId)
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            LoadProperty(_StructuredProductProperty, criteria.StructuredProduct)
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            InvalidateData()
        End Sub

        ''' <summary>
        ''' The private constructor forces instances to come through the data portal.
        ''' StructuredProduct goes through SetProperty here, so its rules and change tracking run.
        ''' </summary>
        Private Sub New()

            StructuredProduct = False

        End Sub

        ''' <summary>
        ''' An id of zero or less creates a new object and requires add permission. A positive id
        ''' fetches through ProductCriteria, passing the product flag, and needs either edit or
        ''' access permission. For example, GetObject(0, True) creates an object and ignores the
        ''' flag.
        ''' </summary>
        Public Shared Function GetObject(ByVal id As Integer, ByVal StructuredProduct As Boolean) As SalesDeliveryHistory
            If id <= 0 Then
                If Not CanAdd() Then Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(SalesDeliveryHistory).Name))
                Return DataPortal.Create(Of SalesDeliveryHistory)()
            Else
                If Not CanEdit() AndAlso Not CanAccess() Then Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(SalesDeliveryHistory).Name))
                Return DataPortal.Fetch(Of SalesDeliveryHistory)(New ProductCriteria(id, StructuredProduct))
            End If
        End Function

        ''' <summary>
        ''' Setting the cached list to Nothing forces LineList to query again on its next read. This
        ''' is how callers apply changed filters.
        ''' </summary>
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            LoadProperty(_LineListProperty, DirectCast(Nothing, SalesDeliveryLineInfoList))
        End Sub

#End Region ' Factory Methods 

#Region " Criteria "

        ''' <summary>
        ''' Carries the account id and the product flag to the matching DataPortal_Fetch. The flag
        ''' defaults to False when omitted.
        ''' </summary>
        <Serializable()>
        Private Class ProductCriteria
            Inherits CriteriaBase

            Private _accountId As Integer
            Public ReadOnly Property AccountId As Integer
                Get
                    Return _accountId
                End Get
            End Property

            Private _StructuredProduct As Boolean
            Public ReadOnly Property StructuredProduct As Boolean
                Get
                    Return _StructuredProduct
                End Get
            End Property

            Public Sub New(accountId As Integer, Optional StructuredProduct As Boolean = False)
                _accountId = accountId
                _StructuredProduct = StructuredProduct
            End Sub

        End Class ' Criteria 

#End Region


    End Class

End Namespace
