' Shows the general-ledger transactions of one account over a range of financial periods, with a
' running balance on every line. TransactionHistory is created through the data portal with an
' account Id, defaults its period choice to the current period, and lets a validation rule derive
' the start and end periods from that choice. Start and end can only be edited while the choice is
' Custom. Its LineList is fetched lazily through TransactionLineInfoList, which runs a stored
' procedure and builds one TransactionLineInfo per row, passing in the running total accumulated
' so far. InvalidateData drops the cached list so the next read re-queries with the current
' periods.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Commands

Namespace GeneralLedger.Enquiry

    <Serializable()>
    Public Class TransactionHistory
        Inherits CalvefenBusinessBase(Of TransactionHistory)
        Implements IInvalidateViewData, IFinancialPeriodRange

        ''' <summary>
        ''' Backs StartPeriod; it is passed to the period rule in AddBusinessRules and matched by
        ''' name in CanWriteProperty.
        ''' </summary>
        Private Shared ReadOnly _StartPeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.StartPeriod)
        ''' <summary>
        ''' The start period to view the transaction for.
        ''' </summary>
        Public Property StartPeriod() As Integer Implements IFinancialPeriodRange.StartPeriod
            Get
                Return GetProperty(_StartPeriodProperty)
            End Get
            Set(ByVal value As Integer)
                ' SetProperty goes through CanWriteProperty, so a change here is refused while
                ' PeriodChoice is anything other than Custom.
                SetProperty(_StartPeriodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Backs EndPeriod and has the same rule and write restriction as StartPeriod.
        ''' </summary>
        Private Shared ReadOnly _EndPeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.EndPeriod)
        ''' <summary>
        ''' The end period to view the transaction for.
        ''' </summary>
        Public Property EndPeriod() As Integer Implements IFinancialPeriodRange.EndPeriod
            Get
                Return GetProperty(_EndPeriodProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_EndPeriodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Drives the start and end periods, because the rule attached to it in AddBusinessRules
        ''' reruns whenever the choice changes.
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        ''' <summary>
        ''' Gets or sets the period choice option for the transactions.
        ''' </summary>
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IFinancialPeriodRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Loaded only in DataPortal_Fetch from the criteria value. With no setter, the Id stays
        ''' fixed for the life of the object and serves as the account id for the line query.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Gets the Id of the object.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Both period properties share the ValidFinancialPeriod rule. It is typed against
        ''' IFinancialPeriodRange, which this class implements so that it can be passed as the rule
        ''' target.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of IFinancialPeriodRange)(AddressOf CommonRules.ValidFinancialPeriod, _StartPeriodProperty)
            ValidationRules.AddRule(Of IFinancialPeriodRange)(AddressOf CommonRules.ValidFinancialPeriod, _EndPeriodProperty)
            ' Attached to PeriodChoice, so every checked change of the choice runs
            ' UpdatePeriodChoice.
            ValidationRules.AddRule(Of TransactionHistory)(AddressOf UpdatePeriodChoice, _PeriodChoiceProperty)
        End Sub

        ''' <summary>
        ''' Runs the common choice-change rule inside BypassPropertyChecks, so any start or end
        ''' period that rule sets is not blocked by CanWriteProperty when the choice is not Custom.
        ''' The common rule's result becomes the validity of PeriodChoice.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(target As TransactionHistory, e As Csla.Validation.RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

        ''' <summary>
        ''' Makes StartPeriod and EndPeriod non-writable unless PeriodChoice is Custom. For example,
        ''' with CurrentPeriod a binding sees both periods as read-only. Every other property, and
        ''' the two periods under Custom, fall through to the base authorization check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName = _StartPeriodProperty.Name _
                OrElse propertyName = _EndPeriodProperty.Name Then
                If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#Region " Constructors "

        ''' <summary>
        ''' Root fetch with no database access of its own. The Id comes from the criteria, and the
        ''' lines are loaded only when LineList is first read.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TransactionHistory, Integer))
            LoadProperty(_IdProperty, criteria.Value)
            ' LoadProperty does not run rules, so CheckRules is called explicitly to invoke
            ' UpdatePeriodChoice and fill the periods for the current-period default.
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            ValidationRules.CheckRules(_PeriodChoiceProperty.Name)
            ' Called after the periods are set, so the first LineList read uses them rather than
            ' any earlier values.
            InvalidateData()
        End Sub

#End Region

#Region " Child Data "

        ''' <summary>
        ''' Cached child list, where Nothing means not yet loaded or invalidated.
        ''' </summary>
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of TransactionLineInfoList) = RegisterProperty(Of TransactionLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As TransactionLineInfoList
            Get
                ' The first read after construction or InvalidateData fetches with the current Id,
                ' StartPeriod and EndPeriod. Later reads return the cached list even if the
                ' periods have changed since, until InvalidateData is called again.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, TransactionLineInfoList.GetList(Id, StartPeriod, EndPeriod))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Contructor "

        ''' <summary>
        ''' Private, so instances come only through the data portal fetch above.
        ''' </summary>
        Private Sub New()
            '  prevent public constructor
        End Sub

#End Region

#Region "IInvalidateViewData Implementation "

        ''' <summary>
        ''' Changing StartPeriod, EndPeriod or PeriodChoice does not refresh LineList by itself.
        ''' Clearing the field here makes the next read query again.
        ''' </summary>
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            LoadProperty(_LineListProperty, Nothing)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Represents a single record within the transaction history information.
    ''' </summary>
    <Serializable()> _
    Public Class TransactionLineInfo
        Inherits CalvefenReadOnlyBase(Of TransactionLineInfo)
        Implements IEnquiryDetail

#Region " Property Info "

        ''' <summary>
        ''' Loaded from the reader's TransactionId column. It is separate from the TransactionId
        ''' property below, which is looked up from the audit number.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Gets the Id value
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Text taken straight from the Description column.
        ''' </summary>
        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Gets the Description value
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the reader's Reference column, whereas the Reference property below comes
        ''' from ExternalReference.
        ''' </summary>
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        ''' <summary>
        ''' Gets the Transaction Number value
        ''' </summary>
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the ExternalReference column.
        ''' </summary>
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        ''' <summary>
        ''' Gets the Reference value
        ''' </summary>
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        ''' <summary>
        ''' Gets the Transaction Date value
        ''' </summary>
        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' A value of -1 marks a line with no debit or credit of its own, which is shown bolded.
        ''' Non-negative values are cast to the TransactionType enumeration by the IEnquiryDetail
        ''' members and by TransactionId.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionTypeId)
        ''' <summary>
        ''' Gets the transaction type Id value.
        ''' </summary>
        Public ReadOnly Property TransactionTypeId() As Integer
            Get
                Return GetProperty(_TransactionTypeIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Display name from the TransactionType column. The list compares its trimmed value with
        ''' "Closing Balance" to decide whether the row adds to the running total.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionType)
        ''' <summary>
        ''' Gets the Transaction Type value.
        ''' </summary>
        Public ReadOnly Property TransactionType() As String
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Zero for type -1 lines; otherwise the Debit column.
        ''' </summary>
        Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Debit)
        ''' <summary>
        ''' Gets the Debit value
        ''' </summary>
        Public ReadOnly Property Debit() As Decimal
            Get
                Return GetProperty(_DebitProperty)
            End Get
        End Property

        ''' <summary>
        ''' Zero for type -1 lines; otherwise the Credit column.
        ''' </summary>
        Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)
        ''' <summary>
        ''' Gets the Credit value
        ''' </summary>
        Public ReadOnly Property Credit() As Decimal
            Get
                Return GetProperty(_CreditProperty)
            End Get
        End Property

        ''' <summary>
        ''' Balance after this line, computed by the list while it reads the rows and passed in,
        ''' rather than read from a column.
        ''' </summary>
        Private Shared ReadOnly _RunningTotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RunningTotal)
        ''' <summary>
        ''' Gets the Running Total value
        ''' </summary>
        Public ReadOnly Property RunningTotal() As Decimal
            Get
                Return GetProperty(_RunningTotalProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the OrderId column.
        ''' </summary>
        Private Shared ReadOnly _OrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Order)
        ''' <summary>
        ''' Gets the Order value
        ''' </summary>
        Public ReadOnly Property Order() As Integer
            Get
                Return GetProperty(_OrderProperty)
            End Get
        End Property

        ''' <summary>
        ''' Audit number used as the lookup key for TransactionId and the alternate id.
        ''' </summary>
        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        ''' <summary>
        ''' Gets the Audit Number value
        ''' </summary>
        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set only for type -1 lines. For all other lines it is never loaded, so it keeps the
        ''' Boolean default False.
        ''' </summary>
        Private Shared ReadOnly _DisplayLineBoldedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DisplayLineBolded)
        ''' <summary>
        ''' Gets a flag indicating if the line should be bolded.
        ''' </summary>
        Public ReadOnly Property DisplayLineBolded() As Boolean
            Get
                Return GetProperty(_DisplayLineBoldedProperty)
            End Get
        End Property

        ''' <summary>
        ''' Not loaded by Fetch; it is computed on the first read and then kept in the field
        ''' manager.
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
        ''' <summary>
        ''' Gets the transaction Id value.
        ''' </summary>
        Public ReadOnly Property TransactionId() As Integer
            Get
                ' FieldExists is false until the first LoadProperty, so the GetIdFromAuditNo
                ' lookup runs at most once per object. A type -1 line gets 0 without any lookup.
                If Not FieldManager.FieldExists(_TransactionIdProperty) Then
                    If TransactionTypeId = -1 Then
                        LoadProperty(_TransactionIdProperty, 0)
                    Else
                        LoadProperty(_TransactionIdProperty, CommonCommands.GetIdFromAuditNo(CType(TransactionTypeId, Core.Enumerations.TransactionType), AuditNo, True, TransactionNumber))
                    End If
                End If
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property
        ''' <summary>
        ''' The members below present the line as an IEnquiryDetail. Line number, object id, object
        ''' type and source order ids have no data here and return fixed values of 0 or None.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property
        ''' <summary>
        ''' Returns Nothing for type -1 lines; otherwise the type id cast to the enumeration.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType As Core.Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                If TransactionTypeId > -1 Then
                    Dim oTransactionType = CType(TransactionTypeId, Core.Enumerations.TransactionType)
                    CommonCommands.GetIdFromAuditNo(oTransactionType, AuditNo, True, TransactionNumber)
                    Return oTransactionType
                End If
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Delegates to TransactionId, so it shares that property's cached value.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return TransactionId
            End Get
        End Property

        ''' <summary>
        ''' Same result as TransactionType, except that the lookup passes String.Empty in place of
        ''' TransactionNumber.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionType As Core.Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                If TransactionTypeId > -1 Then
                    Dim oTransactionType = CType(TransactionTypeId, Core.Enumerations.TransactionType)
                    CommonCommands.GetIdFromAuditNo(oTransactionType, AuditNo, True, String.Empty)
                    Return oTransactionType
                End If
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Unlike TransactionId, this value is not cached. Each read for a non-negative type calls
        ''' GetIdFromAuditNo with AuditNo and String.Empty, and type -1 lines give 0.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                If TransactionTypeId > -1 Then
                    Dim oTransactionType = CType(TransactionTypeId, Core.Enumerations.TransactionType)
                    Return CommonCommands.GetIdFromAuditNo(oTransactionType, AuditNo, True, String.Empty)
                End If
                Return 0
            End Get
        End Property
        Private ReadOnly Property IEnquiryDetail_ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return 0
            End Get
        End Property
        Private ReadOnly Property IEnquiryDetail_ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return ObjectType.None
            End Get
        End Property

        ''' <summary>
        ''' Exposes the same audit number that drives the id lookups.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return AuditNo
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderId() As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderLineId() As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property
#End Region

#Region " Constructors "

        '  prevent public constructor
        Protected Sub New()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Called once per reader row by TransactionLineInfoList. RunningTotal is the balance
        ''' including this row, already computed by the caller.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, ByVal RunningTotal As Decimal) As TransactionLineInfo

            Return DataPortal.FetchChild(Of TransactionLineInfo)(dr, RunningTotal)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' This routine is used to fetch a ReadOnly TransactionLineInfo object 
        ''' from the database.
        ''' </summary>
        ''' <param name="edr">The data reader.</param>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal RunningTotal As Decimal)

            ' Hands the reader, still on the caller's current row, to Fetch.
            Fetch(edr, RunningTotal)

        End Sub

        ''' <summary>
        ''' This routine is used to load a ReadOnly TransactionLineInfo object 
        ''' from the data reader.
        ''' </summary>
        ''' <param name="edr">The data reader.</param>
        Private Sub Fetch(ByVal edr As ExtendedSafeDataReader, ByVal RunningTotal As Decimal)

            ' Reads only the current row, so the caller must already have advanced the reader with
            ' Read.
            With edr
                'Each returned column map to the property 
                LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
                LoadProperty(_TransactionTypeIdProperty, .GetInteger("TransactionTypeId"))
                LoadProperty(_TransactionTypeProperty, .GetString("TransactionType"))
                LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))

                ' TransactionTypeId must already be loaded at this point, because this branch
                ' reads it. Type -1 lines ignore the Debit and Credit columns and show zero
                ' amounts in bold.
                If TransactionTypeId = -1 Then
                    LoadProperty(_DebitProperty, 0D)
                    LoadProperty(_CreditProperty, 0D)
                    LoadProperty(_DisplayLineBoldedProperty, True)
                Else
                    LoadProperty(_DebitProperty, .GetDecimal("Debit"))
                    LoadProperty(_CreditProperty, .GetDecimal("Credit"))
                End If

                ' Stored exactly as computed by the list, including for type -1 lines.
                LoadProperty(_RunningTotalProperty, RunningTotal)
                LoadProperty(_OrderProperty, .GetInteger("OrderId"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
            End With

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Represents a list of transactions that are to be displayed for an account enquiry
    ''' </summary>
    <Serializable()> _
    Public Class TransactionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of TransactionLineInfoList, TransactionLineInfo)

#Region " Constructors "

        Private Sub New()
            ' Require use of factory methods.
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Creates a new instance of the TransactionLineInfoList object.
        ''' </summary>
        Friend Shared Function GetList(ByVal AccountId As Integer, ByVal StartPeriod As Integer, ByVal EndPeriod As Integer) As TransactionLineInfoList
            ' The criteria constructor takes the periods first and the account last, the reverse
            ' of this method's parameter order.
            Return DataPortal.Fetch(Of TransactionLineInfoList)(New AccountTransactionViewCriteria(StartPeriod, EndPeriod, AccountId))
        End Function


#End Region

#Region " Data Access "

        ''' <summary>
        ''' Represents the criteria used to recall this object.
        ''' </summary>
        <Serializable()> _
        Private Class AccountTransactionViewCriteria
            Inherits CriteriaBase

            Public ReadOnly Property StartPeriod() As Integer
                Get
                    Return _startPeriod
                End Get
            End Property

            Public ReadOnly Property EndPeriod() As Integer
                Get
                    Return _endPeriod
                End Get
            End Property

            Public ReadOnly Property AccountId() As Integer
                Get
                    Return _accountId
                End Get
            End Property


            Private _startPeriod As Integer
            Private _endPeriod As Integer
            Private _accountId As Integer

            ''' <summary>
            ''' Parameter order is start period, end period, account id, unlike GetList, which takes
            ''' the account first.
            ''' </summary>
            Public Sub New(ByVal startPeriod As Integer, ByVal endPeriod As Integer, ByVal accountId As Integer)
                _startPeriod = startPeriod
                _endPeriod = endPeriod
                _accountId = accountId
            End Sub

        End Class

        ''' <summary>
        ''' This routine is called by the server DataPortal 
        ''' on the server to fetch the data from the database.
        ''' </summary>
        ''' <param name="criteria"></param>
        Private Sub DataPortal_Fetch(ByVal criteria As AccountTransactionViewCriteria)

            ' The read-only list is unlocked so that Add works, and list-change events are muted
            ' while filling. Both are restored after the loop.
            IsReadOnly = False
            RaiseListChangedEvents = False
            With criteria

                ' Uses the Platform connection. The connection, the command and the reader are
                ' disposed when their Using blocks end, even if a read fails.
                Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd = ctx.Connection.CreateCommand
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[gl].[getTransactionHistory]"
                        'proc name

                        cmd.Parameters.AddWithValue("@AccountId", .AccountId)
                        ' The stored procedure receives the period ids exactly as given, with no
                        ' check here that start is not after end.
                        cmd.Parameters.AddWithValue("@StartPeriodId", .StartPeriod)
                        cmd.Parameters.AddWithValue("@EndPeriodId", .EndPeriod)

                        ' Accumulated in reader order, so each line's running total depends on the
                        ' row order returned by the stored procedure.
                        Dim dblRunningTotal As Decimal = 0D

                        Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                            While dr.Read
                                ' Rows whose trimmed TransactionType is "Closing Balance" do not
                                ' change the total and show the balance so far. For example, Debit
                                ' 100/Credit 0, then Debit 0/Credit 30, then a Closing Balance row
                                ' give running totals of 100, 70 and 70. Every other row adds
                                ' Debit minus Credit from the reader, including type -1 rows whose
                                ' displayed amounts Fetch sets to zero.
                                If dr.GetString("TransactionType").Trim <> "Closing Balance" Then
                                    dblRunningTotal += dr.GetDecimal("Debit") - dr.GetDecimal("Credit")
                                End If
                                ' The total is updated before Add, so each line carries the
                                ' balance after itself.
                                Add(TransactionLineInfo.GetObject(dr, dblRunningTotal))

                            End While
                        End Using

                    End Using
                End Using

            End With

            ' Relocks the list and re-enables change events once every row has been added.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
