' Builds a debtor transaction history enquiry for one account over a date range.
' TransactionHistory holds the account Id, the start and end dates and the period choice, and it
' loads its list of lines only when LineList is first read. TransactionLineInfoList gets the rows
' from a stored procedure and keeps a running balance as it reads them. It passes each row and the
' balance so far to TransactionLineInfo, which loads its fields from the reader's current row.
' InvalidateData clears the cached list, so the next read of LineList queries again with the
' current dates.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors.Enquiry
    ''' <summary>
    ''' Root enquiry object for one account. Only the fetch below creates it, because the
    ''' constructor is private, and it is Serializable so it can travel through the data portal.
    ''' </summary>
    <Serializable()>
    Public Class TransactionHistory
        Inherits CalvefenBusinessBase(Of TransactionHistory)
        Implements IInvalidateViewData, IDateRange

#Region "Attributes & Properties"

        ''' <summary>
        ''' Start of the range. LineList passes it to GetList as the lower bound of the query.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property StartDate() As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' End of the range. LineList passes it to GetList together with StartDate.
        ''' </summary>
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate() As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Decides whether the dates can be edited. CanWriteProperty refuses writes to both dates
        ''' unless this is Custom.
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

#End Region

#Region "Validation Rules"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With Me.ValidationRules

                ' Registers the shared financial date range rules over the start, end and period
                ' choice properties, and hands them UpdatePeriodChoice as the callback to run.
                CommonRules.AddFinancialDateRangeRules(Of TransactionHistory)(ValidationRules,
                _StartDateProperty, _EndDateProperty,
                _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
            End With
        End Sub

        ''' <summary>
        ''' Rule callback for the shared date range rules. It calls the common period change routine
        ''' inside BypassPropertyChecks, so any property sets made during that call skip the normal
        ''' authorization and rule checks. This includes the CanWriteProperty lock on the dates. The
        ''' Using block turns normal checking back on when the call returns.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(target As TransactionHistory,
                                         e As Csla.Validation.RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

#End Region

#Region "Authorisation Rules"
        ''' <summary>
        ''' Locks the date properties unless the user picked a custom range. For example, with
        ''' PeriodChoice = CurrentPeriod a request for "StartDate" returns False, whatever the base
        ''' class would allow. Any other property name goes straight to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name OrElse
                propertyName = _EndDateProperty.Name Then
                If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function


#End Region

#Region "Factory Methods"
        ''' <summary>
        ''' Fetch runs without any database access. It only sets the Id and a default period choice,
        ''' then leaves the line list to be loaded on demand.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of TransactionHistory, Integer))
            LoadProperty(_IdProperty, criteria.Value)

            ' LoadProperty does not trigger validation, so the period choice rules are run by hand
            ' on the next line. Without that call, nothing would set the dates from the default
            ' CurrentPeriod choice.
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            'go and validate the rules for the financial period to set
            ValidationRules.CheckRules(_PeriodChoiceProperty.Name)

            ' Makes sure no list is cached. The first read of LineList then queries with the dates
            ' that the rules have just worked out.
            InvalidateData()
        End Sub
#End Region

#Region "Child Lists"
        ''' <summary>
        ''' Cache for the lines. Nothing means the list has not been loaded yet, or has been
        ''' invalidated.
        ''' </summary>
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of TransactionLineInfoList) = RegisterProperty(Of TransactionLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As TransactionLineInfoList
            Get
                ' Lazy load. The query runs only while the cache is empty, and later reads return
                ' the same list. Changing StartDate or EndDate does not clear the cache by itself,
                ' so callers must call InvalidateData to see the new range.
                If (ReadProperty(_LineListProperty) Is Nothing) Then
                    LoadProperty(_LineListProperty, TransactionLineInfoList.GetList(Id, StartDate, EndDate))
                End If

                Return GetProperty(_LineListProperty)
            End Get
        End Property
#End Region

#Region "Constructors"
        Private Sub New()
            'Require use of factory methods
        End Sub
#End Region

#Region "Methods"
        ''' <summary>
        ''' Empties the line cache so the next read of LineList queries again. DirectCast gives
        ''' LoadProperty a typed Nothing, which keeps the call on the generic overload.
        ''' </summary>
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            LoadProperty(_LineListProperty, DirectCast(Nothing, TransactionLineInfoList))
        End Sub
#End Region

    End Class


    ''' <summary>
    ''' One read-only row of the history. It covers both real transactions and balance rows, which
    ''' have no TransactionTypeId.
    ''' </summary>
    <Serializable()>
    Public Class TransactionLineInfo
        Inherits CalvefenReadOnlyBase(Of TransactionLineInfo)
        Implements IEnquiryDetail


#Region "Attributes & Properties"
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Stays Nothing when the column is DBNull. DisplayLineBolded and the loading of debit and
        ''' credit both use that to spot balance rows.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of TransactionType?) = RegisterProperty(Of TransactionType?)(Function(c) c.TransactionTypeId)
        Public ReadOnly Property TransactionTypeId() As TransactionType?
            Get
                Return GetProperty(_TransactionTypeIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As String
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled only for rows that have a transaction type. On balance rows it keeps the Decimal
        ''' default of 0, and so does Credit.
        ''' </summary>
        Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Debit)
        Public ReadOnly Property Debit() As Decimal
            Get
                Return GetProperty(_DebitProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)
        Public ReadOnly Property Credit() As Decimal
            Get
                Return GetProperty(_CreditProperty)
            End Get
        End Property

        ''' <summary>
        ''' Not a database column. The list works it out during its fetch and passes it in with each
        ''' row.
        ''' </summary>
        Private Shared ReadOnly _RunningTotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RunningTotal)
        Public ReadOnly Property RunningTotal() As Decimal
            Get
                Return GetProperty(_RunningTotalProperty)
            End Get
        End Property

        Private Shared ReadOnly _OrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Order)
        Public ReadOnly Property [Order]() As Integer
            Get
                Return GetProperty(_OrderProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)
        Public ReadOnly Property SourceId() As Integer
            Get
                Return GetProperty(_SourceIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ParentSourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentSourceId)
        Public ReadOnly Property ParentSourceId() As Integer
            Get
                Return GetProperty(_ParentSourceIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ParentSourceTransactionTypeIdProperty As PropertyInfo(Of TransactionType?) = RegisterProperty(Of TransactionType?)(Function(c) c.ParentSourceTransactionTypeId)
        Public ReadOnly Property ParentSourceTransactionTypeId() As TransactionType?
            Get
                Return GetProperty(_ParentSourceTransactionTypeIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns True if the line should be bolded (Ie Balance lines) - note this overwrites any shading that would normally be displayed for 
        ''' lines that are for an alternative period.
        ''' </summary>
        Public ReadOnly Property DisplayLineBolded() As Boolean
            Get
                ' Example: a row with no TransactionTypeId and TransactionType "Opening Balance"
                ' gives True. A row with a type id gives False whatever its text says.
                Return (TransactionTypeId.HasValue = False AndAlso TransactionType.EndsWith("Balance"))
            End Get
        End Property

#End Region

#Region "IEnquiryDetail"



        ''' <summary>
        ''' The IEnquiryDetail members are private, so callers reach them only through the
        ''' interface. LineNumber, ObjectId, SourceOrderId and SourceOrderLineId return Nothing,
        ''' which for an Integer means 0.
        ''' </summary>
        Private ReadOnly Property LineNumber() As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Given a different name because the class already has a String property called
        ''' TransactionType. It exposes the nullable enum id instead.
        ''' </summary>
        Private ReadOnly Property TransactionType1() As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionTypeId
            End Get
        End Property

        ''' <summary>
        ''' The interface's transaction id is SourceId, not the Id property, which holds the
        ''' TransactionId column.
        ''' </summary>
        Private ReadOnly Property TransactionId() As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return SourceId
            End Get
        End Property

        ''' <summary>
        ''' The alternate type and id both come from the parent source columns, so the interface
        ''' gets both halves of the parent link.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType() As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return ParentSourceTransactionTypeId
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return ParentSourceId
            End Get
        End Property

        Private ReadOnly Property ObjectId() As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' The line is not tied to any object type.
        ''' </summary>
        Private ReadOnly Property ObjectType() As Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Enumerations.ObjectType.None
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_AuditNo() As String Implements IEnquiryDetail.AuditNo
            Get
                Return Me.AuditNo
            End Get
        End Property

        Private ReadOnly Property SourceOrderId() As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId() As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Nothing
            End Get
        End Property

#End Region

#Region "Constructors"
        Protected Sub New()
            'Require use of factory methods
        End Sub
#End Region

#Region "Factory Methods"
        ''' <summary>
        ''' Creates one line from the row the reader is currently on. The caller must already have
        ''' called Read. The data portal calls Child_Fetch with the same two arguments.
        ''' </summary>
        Friend Shared Function GetObject(
            ByVal dr As ExtendedSafeDataReader,
            ByVal RunningTotal As Decimal) As TransactionLineInfo
            Return DataPortal.FetchChild(Of TransactionLineInfo)(dr, RunningTotal)
        End Function

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal RunningTotal As Decimal)
            Fetch(edr, RunningTotal)
        End Sub

        ''' <summary>
        ''' Copies the current row into the fields. The "Reference" column goes to
        ''' TransactionNumber, and "ExternalReference" goes to Reference.
        ''' </summary>
        Private Sub Fetch(ByVal edr As ExtendedSafeDataReader, ByVal RunningTotal As Decimal)
            With edr

                LoadProperty(TransactionLineInfo._IdProperty, .GetInteger("TransactionId"))
                LoadProperty(TransactionLineInfo._TransactionDateProperty, .GetDateTime("TransactionDate"))

                LoadProperty(TransactionLineInfo._TransactionNumberProperty, .GetString("Reference"))
                ' The DBNull check comes before GetNullableEnum. On a null column the property is
                ' left unloaded, so it reads as Nothing.
                If Not .IsDBNull("TransactionTypeId") Then
                    LoadProperty(TransactionLineInfo._TransactionTypeIdProperty, .GetNullableEnum(Of TransactionType)("TransactionTypeId"))
                End If
                LoadProperty(TransactionLineInfo._TransactionTypeProperty, .GetString("TransactionType"))
                LoadProperty(TransactionLineInfo._ReferenceProperty, .GetString("ExternalReference"))

                LoadProperty(TransactionLineInfo._DescriptionProperty, .GetString("Description"))

                ' Only transactional rows take debit and credit amounts. Balance rows still get a
                ' RunningTotal below, so their balance can be shown.
                If TransactionTypeId.HasValue Then
                    'transactional amounts
                    LoadProperty(TransactionLineInfo._DebitProperty, .GetDecimal("ForeignDebit"))
                    LoadProperty(TransactionLineInfo._CreditProperty, .GetDecimal("ForeignCredit"))
                End If

                ' The total passed in already includes this row's own debit and credit, so each
                ' line shows the balance after it.
                LoadProperty(TransactionLineInfo._RunningTotalProperty, RunningTotal)
                LoadProperty(TransactionLineInfo._OrderProperty, .GetInteger("OrderId"))
                LoadProperty(TransactionLineInfo._AuditNoProperty, .GetString("AuditNo"))
                LoadProperty(TransactionLineInfo._SourceIdProperty, .GetInteger("SourceId"))
                LoadProperty(TransactionLineInfo._ParentSourceIdProperty, .GetInteger("ParentSourceId"))

                If Not .IsDBNull("ParentSourceTransactionTypeId") Then
                    LoadProperty(TransactionLineInfo._ParentSourceTransactionTypeIdProperty, .GetNullableEnum(Of TransactionType)("ParentSourceTransactionTypeId"))
                End If

            End With
        End Sub

#End Region

    End Class

    <Serializable()>
    Public Class TransactionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of TransactionLineInfoList, TransactionLineInfo)

#Region "Factory Methods"
        ''' <summary>
        ''' Private constructor, so the list can only be created through GetList and the data
        ''' portal.
        ''' </summary>
        Private Sub New()
            'Require Constructor use
        End Sub

        ''' <summary>
        ''' Wraps the account and dates in the criteria type used by DataPortal_Fetch. Note that the
        ''' criteria constructor takes the dates first and the account last.
        ''' </summary>
        Friend Shared Function GetList(
            ByVal AccountId As Integer,
            ByVal StartDate As Date,
            ByVal EndDate As Date) As TransactionLineInfoList

            Return DataPortal.Fetch(Of TransactionLineInfoList) _
                (New CustomerTransactionViewCriteria(StartDate, EndDate, AccountId))
        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As CustomerTransactionViewCriteria)
            ' Opens the list up for Add and turns off change notifications while the rows load.
            ' Both are set back before the method returns normally.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    ' Each of the three criteria values goes to the procedure as its own named
                    ' parameter.
                    cmd.CommandText = "[dr].[getTransactionHistory]"
                    cmd.Parameters.AddWithValue("@CustomerId", criteria.CustomerId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' Starts from 0 on every fetch, so the procedure's rows must come in display
                    ' order for the running total to make sense.
                    Dim CumulativeTotal As Decimal = 0

                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader())
                        Do While edr.Read

                            ' Every row except the closing balance adds its debit minus its
                            ' credit. For example, Opening Balance 100/0 gives 100, an invoice of
                            ' 50 debit gives 150, and a receipt of 30 credit gives 120. Closing
                            ' Balance then carries 120 without adding its own amounts again. Trim
                            ' lets padded text still match, but the comparison is case-sensitive.
                            If edr.GetString("TransactionType").Trim <> "Closing Balance" Then
                                CumulativeTotal = CumulativeTotal + edr.GetDecimal("ForeignDebit") - edr.GetDecimal("ForeignCredit")
                            End If

                            ' The line is built from the same current row after the total has been
                            ' updated, so its RunningTotal already includes its own amounts.
                            Me.Add(TransactionLineInfo.GetObject(edr, CumulativeTotal))
                        Loop
                    End Using
                End Using
            End Using

            ' Locks the list against changes again and turns list change events back on for bound
            ' views.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
