' Builds supplier purchase-history enquiries from two parts. The first is a read-only list that
' holds a supplier's invoice lines and credit lines for a date range. The list runs two stored
' procedures on one command and adds every row to itself, tagging each row with its transaction
' type. The second part is a generic base class for enquiry objects, which keeps a contact Id and
' a date window. Choosing a preset DateRange fills StartDate and EndDate from the system date, and
' the dates can be edited by hand only when Custom is chosen. On fetch, the base class loads the
' Id, defaults the range to last month, runs the rules so the dates are filled, and then calls the
' subclass's InvalidateData.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry

Namespace Creditors.Enquiry

    <Serializable()> _
 Public Class PurchaseInvoiceLineInfoList
        Inherits CalvefenReadOnlyListBase(Of PurchaseInvoiceLineInfoList, PurchaseInvoiceLineInfo)

#Region " Factory Methods "
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Wraps the three values in one criteria object so that DataPortal routes the call to the
        ''' matching DataPortal_Fetch overload below.
        ''' </summary>
        Friend Shared Function GetList(ByVal SupplierId As Integer, ByVal StartDate As DateTime,
            ByVal EndDate As DateTime) As PurchaseInvoiceLineInfoList
            Return DataPortal.Fetch(Of PurchaseInvoiceLineInfoList)(New SupplierTransactionViewCriteria(StartDate, EndDate, SupplierId))
        End Function


#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SupplierTransactionViewCriteria)
            ' Add is only allowed while the list is writable, and list-changed events are held
            ' back during the bulk load; both settings are restored at the end of the method.
            MyBase.IsReadOnly = False
            RaiseListChangedEvents = False

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = cm.Connection.CreateCommand

                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[cr].[getSupplierInvoiceHistoryLines]"
                    command.Parameters.AddWithValue("@SupplierId", criteria.SupplierId)
                    command.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    command.Parameters.AddWithValue("@EndDate", criteria.EndDate)


                    ' The Using block closes this reader before the command runs again, because a
                    ' SqlClient connection normally allows only one open reader at a time.
                    Using reader = New ExtendedSafeDataReader(command.ExecuteReader)
                        While reader.Read
                            Me.Add(PurchaseTransactionLineInfo(Of PurchaseInvoiceLineInfo).GetObject(reader, TransactionType.PurchaseInvoice))
                        End While
                    End Using

                    ' The command is reused, so the supplier and date parameters from the first
                    ' call still apply. Invoice lines are added first and credit lines after them.
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[cr].[getSupplierCreditHistoryLines]"

                    Using reader = New ExtendedSafeDataReader(command.ExecuteReader)
                        While reader.Read
                            Me.Add(PurchaseTransactionLineInfo(Of PurchaseInvoiceLineInfo).GetObject(reader, TransactionType.PurchaseCredit))
                        End While
                    End Using
                End Using
            End Using


            MyBase.IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class


    ''' <summary>
    ''' T names the concrete subclass itself, which lets the shared rule methods take a typed
    ''' target.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class PurchaseTransactionHistory(Of T As PurchaseTransactionHistory(Of T))
        Inherits CalvefenBusinessBase(Of T)
        Implements IInvalidateViewData

#Region "Business Methods"

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
        ''' <summary>
        ''' Start Date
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
        ''' End Date for enquiry
        ''' </summary>
        Public Property EndDate() As DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)

        Public Property DateRange() As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Id of the contact were currently viewing transaction enquiry for
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Read-only to callers; it is set only by LoadProperty during fetch.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            With ValidationRules
                .AddRule(Of T)(AddressOf ValidateStartEnd, _StartDateProperty)
                ' Checking the EndDate rules also re-runs the StartDate rules, so ValidateStartEnd
                ' catches an end date moved before the start date.
                .AddDependentProperty(_EndDateProperty, _StartDateProperty)

                ' This rule only has side effects: it fills the dates whenever DateRange changes
                ' and never fails.
                .AddRule(Of T)(AddressOf SetStartEndDate, _DateRangeProperty)
            End With
        End Sub

        Private Shared Function ValidateStartEnd(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' Equal start and end dates pass.
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot greater than the end date"
                Return False
            End If
            Return True

        End Function

        Private Shared Function SetStartEndDate(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' LoadProperty skips CanWriteProperty and the rules, so it can set the dates even
            ' though users are blocked from writing them. Custom, and any other value, leaves the
            ' current dates as they are. AddMonths clamps the day, so a system date on the 31st
            ' goes back to the last day of a shorter previous month.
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
            ' LoadProperty does not run rules, so the start/end check is started here by hand.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)
            Return True
        End Function

#End Region

#Region " Authorization Rules "

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' Example: with DateRange set to LastQuarter, writing StartDate is refused; after the
            ' range is switched to Custom, the base rules decide.
            If (propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name) AndAlso DateRange <> DateChoice.Custom Then
                Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Data Access "

        Protected Sub New()
            ' Require use of factory methods
        End Sub


        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))
            ' The Id comes from the single-value criteria; no database read happens here.
            LoadProperty(_IdProperty, criteria.Value)

            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)

            ' Running the DateRange rule fills StartDate and EndDate for the default range before
            ' the subclass loads its data.
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            Me.InvalidateData()

        End Sub

#End Region

        ''' <summary>
        ''' Each subclass loads or refreshes its own view data here, using Id and the current date
        ''' window.
        ''' </summary>
        Public MustOverride Sub InvalidateData() Implements Vision.Platform.Enquiry.IInvalidateViewData.InvalidateData

    End Class
End Namespace
