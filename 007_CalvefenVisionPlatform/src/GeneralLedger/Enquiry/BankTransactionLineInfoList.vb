Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data


Namespace GeneralLedger.Enquiry

    <Serializable()> _
    Public Class BankTransactionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of BankTransactionLineInfoList, BankTransactionLineInfo)

#Region "Factory Methods "

        Private Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' Returns a list of <c>TransactionLineInfo</c> items to associated with a 
        ''' specific bank account within a specified timeframe.
        ''' </summary>
        ''' <param name="AccountId">The id of the bank account.</param>
        ''' <param name="StartPeriod">The first Financial Period.</param>
        ''' <param name="EndPeriod">The last Financial Period.</param>
        ''' <returns>A <c>TransactionLineInfoList</c> object.</returns>
        ''' <remarks></remarks>
        Friend Shared Function GetList(ByVal AccountId As Integer, ByVal StartPeriod As Integer, ByVal EndPeriod As Integer) As BankTransactionLineInfoList

            ' The criteria constructor takes start period, end period, then account, which is a
            ' different order from this method's parameters.
            Return DataPortal.Fetch(Of BankTransactionLineInfoList)(New AccountTransactionViewCriteria(StartPeriod, EndPeriod, AccountId))

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Criteria needed to return a list of TransactionLineInfo items.
        ''' </summary>
        ''' <remarks></remarks>
        <Serializable()> Private Class AccountTransactionViewCriteria
            Inherits CriteriaBase

            Public ReadOnly Property StartPeriod() As Integer
                Get
                    Return Me._startPeriod
                End Get
            End Property
            Private _startPeriod As Integer

            Public ReadOnly Property EndPeriod() As Integer
                Get
                    Return Me._endPeriod
                End Get
            End Property
            Private _endPeriod As Integer

            Public ReadOnly Property AccountId() As Integer
                Get
                    Return Me._accountId
                End Get
            End Property
            Private _accountId As Integer

            Public Sub New(ByVal startPeriod As Integer, ByVal endPeriod As Integer, ByVal accountId As Integer)
                Me._startPeriod = startPeriod
                Me._endPeriod = endPeriod
                Me._accountId = accountId
            End Sub

        End Class

        ''' <summary>
        ''' Fetches a list of Transaction Line Info items from the database.
        ''' </summary>
        ''' <param name="criteria"></param>
        ''' <remarks></remarks>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As AccountTransactionViewCriteria)

            ' The list is opened for Add while loading and change events are suppressed, so no
            ' listener sees a partly filled list. Both are restored after the reader closes.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = mgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[gl].[getBankTransactionHistory]"
                    With cmd.Parameters
                        .AddWithValue("@AccountId", criteria.AccountId)
                        .AddWithValue("@StartPeriodId", criteria.StartPeriod)
                        .AddWithValue("@EndPeriodId", criteria.EndPeriod)
                    End With

                    ' Running Total is initialised here as this is the first transaction, so the running total starts at zero
                    Dim runningTotal As Decimal = New Decimal()

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While dr.Read

                            ' Skip if TransactionType is closing balance.
                            If dr.GetString("TransactionType").Trim <> "Closing Balance" Then
                                ' Worked example: an opening row with debit 100 gives 100; a row
                                ' with credit 30 gives 70; the closing row skips this step and
                                ' carries 70. Only an exact Closing Balance match, after trimming,
                                ' is skipped. The total depends on the row order returned by the
                                ' procedure.
                                runningTotal = runningTotal + dr.GetDecimal("Debit") - dr.GetDecimal("Credit")
                            End If

                            ' Each row is added with the total as it stands after that row,
                            ' including the balance rows.
                            Add(BankTransactionLineInfo.GetObject(dr, runningTotal))

                        End While

                    End Using

                End Using

            End Using

            ' If the reader throws, these two lines are not reached and the flags keep their
            ' loading values.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
