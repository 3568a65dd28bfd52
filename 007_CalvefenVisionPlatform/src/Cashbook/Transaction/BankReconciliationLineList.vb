' Builds the reconciliation grid for one bank account by reading posted bank transactions in one
' ordered query and folding adjacent rows into BankReconciliationLine objects, each owning the
' detail rows of its group. Child_Fetch first looks up the account's group-by option, then walks
' the reader and closes the current group whenever its break test fires. Child_Update forces every
' line dirty before calling the base update, so that each line passes the save on to its detail
' lines. RootParent exposes the owning transaction through its interface.
Imports Csla
Imports Csla.Core
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Linq

Namespace Cashbook.Transaction
<Serializable()> _
Public Class BankReconciliationLineList
    Inherits CalvefenBusinessListBase(Of BankReconciliationLineList, _
                                      BankReconciliationLine)
    Implements IBankReconciliationLineList

#Region " Factory Methods "

    Private Sub New()
        ' Require use of factory method to get objects.
    End Sub

    Friend Shared Function NewList() As BankReconciliationLineList

        Return DataPortal.CreateChild(Of BankReconciliationLineList)()

    End Function

    ''' <summary>
    ''' The date range is applied only when StartDate has a value; EndDate is sent alongside it and
    ''' is not tested by itself.
    ''' </summary>
    Friend Shared Function GetList(ByVal BankId As Integer, _
                                    Optional ByVal StartDate As DateTime? = Nothing, _
                                    Optional ByVal EndDate As DateTime? = Nothing) As BankReconciliationLineList
        Return DataPortal.FetchChild(Of BankReconciliationLineList) _
               (BankId, StartDate, EndDate)
    End Function

    ''' <summary>
    ''' Reads the grouping method configured for the account, which Child_Fetch uses to decide where
    ''' one grid row ends and the next begins.
    ''' </summary>
    Private Function GetGroupByOption(ByVal bankId As Integer) As Integer
        Return ScalarCommand.Execute(Of Integer) _
            (String.Format("Select {0} from [cb].[BankReconciliationGroupByOption] WHERE AccountId = {1}", _
                           "BankReconciliationGroupByMethodId", _
                           bankId))
    End Function

    Private Sub Child_Fetch(ByVal BankId As Integer, _
                           Optional ByVal StartDate As DateTime? = Nothing, _
                           Optional ByVal EndDate As DateTime? = Nothing)

        Dim groupByOption As Integer = GetGroupByOption(BankId)
        ' Suppresses a change notification for every Add while the list is being filled;
        ' notifications are switched back on at the end.
        RaiseListChangedEvents = False
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command = ctx.Connection.CreateCommand()
                With command
                    ' Selects rows that are unpresented, or presented but with TempPresented 0,
                    ' plus, when a range is given, any row dated within it. The cheque number
                    ' comes from the cashbook line when ParentSourceTransactionTypeId is 500, or
                    ' from the receipt line when it is 502. Ordering by date, group reference and
                    ' type places rows of one group next to each other, which the break test below
                    ' relies on.
                    .CommandText = String.Format("SELECT {0}.*, " & _
                                                 "COALESCE({9}.{10}, {12}.{13}) AS " & _
                                                 "ChequeNumber " & _
                                                 "FROM {0} " & _
                                                 "LEFT OUTER JOIN " & _
                                                 "{12} ON {12}.{14} = {0}.{7} " & _
                                                 "and {0}.{8} = 500 " & _
                                                 "LEFT OUTER JOIN {9}  " & _
                                                 "ON  {9}.{11} = {0}.{7} " & _
                                                 "and {0}.{8} = 502 " & _
                                                 If(StartDate.HasValue = True, _
                                                 "WHERE " & _
                                                 "{1} = @BankAccountId AND " & _
                                                 "((({0}.{2} = 0) OR ({0}.{2} = " & _
                                                 "1 AND {0}.{3} = 0)) OR ({0}." & _
                                                 "{4} >= @StartDate AND {0}.{4} " & _
                                                 "<= @EndDate)) ", _
                                                 "WHERE " & _
                                                 "{1} = @BankAccountId AND " & _
                                                 "(({0}.{2} = 0) OR ({0}.{2} = " & _
                                                 "1 AND {0}.{3} = 0)) ") & _
                                                 "ORDER BY {4}, " & _
                                                 "{5}, " & _
                                                 "{6}", _
                                                  "[trn].[PostBK]", _
                                                  "BankAccountId", _
                                                  "Presented", _
                                                  "TempPresented", _
                                                  "TransactionDate", _
                                                  "GroupReference", _
                                                  "TransactionTypeId", _
                                                  "SourceId", _
                                                  "ParentSourceTransactionTypeId", _
                                                  "[dr].[ReceiptLine]", _
                                                  "ChequeNumber", _
                                                  "ReceiptLineId", _
                                                  "[cb].[CashbookLine]", _
                                                  "ChequeNumber", _
                                                  "CashbookLineId")


                    If StartDate.HasValue Then
                        .Parameters.AddWithValue("@StartDate", StartDate)
                        .Parameters.AddWithValue("@EndDate", EndDate)
                    End If
                    .Parameters.AddWithValue("@BankAccountId", BankId)

                End With

                ' LastTransactionDate starts at DateTime.MinValue, because Nothing is the default
                ' for DateTime, and the loop uses that value to recognise the first row, which
                ' never starts a new line.
                Dim LastTransactionDate As DateTime = Nothing
                Dim TransactionDate As DateTime = Nothing
                Dim LastGroupReference As String = String.Empty
                Dim GroupReference As String = String.Empty
                Dim LastTransactionTypeId As Integer = -1
                Dim TransactionTypeId As Integer = -1
                Dim DetailLine As BankReconciliationDetailLine = Nothing
                Dim DetailLineList As BankReconciliationDetailLineList = _
                    BankReconciliationDetailLineList.NewList()
                Dim DetailCount As Integer = 0
                Dim NewLine As Boolean = False

                Using dr As New ExtendedSafeDataReader(command.ExecuteReader())

                    Do While dr.Read()

                        TransactionDate = dr.GetDateTime("TransactionDate")
                        GroupReference = dr.GetString("GroupReference")
                        TransactionTypeId = dr.GetInteger("TransactionTypeId")
                        NewLine = False

                        ' The break test is skipped for the first row, so that row always opens
                        ' the first group.
                        If LastTransactionDate.Equals(DateTime.MinValue) = False Then

                            ' A row closes the previous group when its date or group reference
                            ' differs, or when its group reference is empty, so each
                            ' empty-reference row stands alone. Under Deposits, a type change or
                            ' any non-Receipt row also breaks. Under DepositsAndPayments, only
                            ' rows that are neither Receipt nor Payment break, so a receipt and a
                            ' payment with the same date and reference share a line. Example under
                            ' Deposits: (d1,"G1",Receipt), (d1,"G1",Receipt), (d1,"G2",Receipt)
                            ' give two lines, with two details and one.
                            If (groupByOption = Core.Enumerations.BankReconciliationGroupBy.Deposits AndAlso Not TransactionTypeId.Equals(LastTransactionTypeId)) OrElse _
                               Not GroupReference.Equals(LastGroupReference) OrElse _
                               Not TransactionDate.Equals(LastTransactionDate) OrElse _
                               (groupByOption = Core.Enumerations.BankReconciliationGroupBy.Deposits AndAlso TransactionTypeId <> Core.Enumerations.TransactionType.Receipt) OrElse _
                               (groupByOption = Core.Enumerations.BankReconciliationGroupBy.DepositsAndPayments AndAlso TransactionTypeId <> Core.Enumerations.TransactionType.Receipt _
                                                     AndAlso TransactionTypeId <> Core.Enumerations.TransactionType.Payment) OrElse _
                               GroupReference.Equals(String.Empty) Then

                                NewLine = True
                            End If

                        End If

                        ' The finished group becomes a line before the current row is added, so
                        ' the current row opens the fresh detail list.
                        If (NewLine) Then
                            Me.Add(BankReconciliationLine.NewObject _
                                    (DetailLineList))
                            DetailLineList = BankReconciliationDetailLineList.NewList()
                            DetailCount = 0
                        End If

                        ' DetailCount counts rows in the pending group; after the loop it shows
                        ' whether a last group is still waiting to be added.
                        DetailCount += 1
                        DetailLine = BankReconciliationDetailLine.GetObject(dr)
                        DetailLineList.Add(DetailLine)

                        ' Kept for comparison with the next row; this works only because the query
                        ' orders rows by these keys.
                        LastTransactionDate = TransactionDate
                        LastGroupReference = GroupReference
                        LastTransactionTypeId = TransactionTypeId

                    Loop

                End Using
                'Because they will be grouped item by item into the details collection
                'of the BankReconciliationLine, but we still need to create the line
                If (DetailCount > 0) Then
                    Me.Add(BankReconciliationLine.NewObject _
                            (DetailLineList))
                End If
            End Using
        End Using

        RaiseListChangedEvents = True

    End Sub

    ''' <summary>
    ''' The first condition uses And, which does not short-circuit, so both operands are evaluated.
    ''' </summary>
    Protected Sub Child_Update(ByVal parent As BankReconciliation, _
                               ByVal Process As Boolean)

        If (parent IsNot Nothing And Process) Then
            ' Every line is marked dirty so the base update visits all of them, and each line then
            ' saves its detail lines with this parent and Process flag.
            Me.ToList.ForEach(Sub(obj) obj.SetDirty())
        End If
        MyBase.Child_Update(parent, Process)

    End Sub

#End Region

    Public ReadOnly Property RootParent() As IBankReconciliationTransaction _
    Implements IBankReconciliationLineList.RootParent
        Get
            ' DirectCast throws if the parent does not implement IBankReconciliationTransaction;
            ' it returns Nothing when there is no parent.
            Return DirectCast(MyBase.Parent, IBankReconciliationTransaction)
        End Get
    End Property

End Class
End Namespace
