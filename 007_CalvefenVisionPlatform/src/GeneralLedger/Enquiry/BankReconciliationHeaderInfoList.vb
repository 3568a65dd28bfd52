' Loads the processed bank reconciliations of one bank account whose statement periods touch a
' date range, as a read-only list of BankReconciliationHeaderInfo ordered by reconciliation id.
' GetList packs the account and dates into the private criteria object and hands it to the CSLA
' data portal, which calls DataPortal_Fetch. That method runs one SQL query and turns each row
' into a header through BankReconciliationHeaderInfo.GetObject. The list is unlocked, and its
' change events muted, only while it loads.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace GeneralLedger.Enquiry

    <Serializable()> Public Class BankReconciliationHeaderInfoList
        Inherits CalvefenReadOnlyListBase(Of BankReconciliationHeaderInfoList, BankReconciliationHeaderInfo)

        Private Sub New()

        End Sub

        Friend Shared Function GetList(ByVal AccountId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As BankReconciliationHeaderInfoList
            ' The criteria constructor takes start, end, then account, unlike this method's
            ' account-first order, so the arguments are reordered here.
            Return DataPortal.Fetch(Of BankReconciliationHeaderInfoList)(New BankReconciliationViewCriteria(StartDate, EndDate, AccountId))
        End Function

        Private Sub DataPortal_Fetch(criteria As BankReconciliationViewCriteria)
            ' Add is refused while the list is read-only, so the lock is lifted for the load and
            ' restored afterwards. List-changed events are muted meanwhile, so bound views are not
            ' notified once per row.
            Me.IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text

                    ' The subquery returns the account's highest processed reconciliation id
                    ' across all dates and repeats it on every row for CanCorrect. The outer
                    ' filter keeps processed rows whose statement start lies in the range or whose
                    ' period overlaps it. For a range of days 10 to 20, a statement covering days
                    ' 5 to 12 is kept, because its end of 12 is at least 10 and its start of 5 is
                    ' at most 20.
                    cmd.CommandText = String.Format("SELECT BR.*, (SELECT MAX({0})  " & vbCrLf &
                                                    "                                              FROM {1}" & vbCrLf &
                                                    "                                             WHERE {2} = @BankAccountId" & vbCrLf &
                                                    "                                               AND {3} = 1) AS LastProcessedForBankBankReconciliationId" & vbCrLf &
                                                    "                                FROM {4} BR" & vbCrLf &
                                                    "                               WHERE BR.{5} = @BankAccountId" & vbCrLf &
                                                    "                                 AND (  (BR.{6} >= @StartDate " & vbCrLf &
                                                    "                                        AND BR.{7} <= @EndDate) " & vbCrLf &
                                                    "                                     OR (BR.{8} >= @StartDate " & vbCrLf &
                                                    "                                        AND BR.{9} <= @EndDate))" & vbCrLf &
                                                    "                                 AND BR.{10} = 1 " & vbCrLf &
                                                    "                               ORDER BY {11}",
                                                    "BankReconciliationId",
                                                    "[cb].[BankReconciliation]",
                                                    "BankAccountId",
                                                    "Processed",
                                                    "[cb].[BankReconciliation]",
                                                    "BankAccountId",
                                                    "BankStatementStartDate",
                                                    "BankStatementStartDate",
                                                    "BankStatementEndDate",
                                                    "BankStatementStartDate",
                                                    "Processed",
                                                    "BankReconciliationId")

                    ' One value serves @BankAccountId in both the subquery and the outer filter.
                    ' Only the account and the two dates are passed as parameters; the table and
                    ' column names are formatted into the text above.
                    cmd.Parameters.AddWithValue("@BankAccountId", criteria.AccountId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' Each row becomes one header; an empty result leaves the list empty.
                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            Add(BankReconciliationHeaderInfo.GetObject(dr))
                        Loop
                    End Using

                End Using

            End Using

            Me.IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#Region "Criteria"

        ''' <summary>
        ''' Serializable so the data portal can carry it to wherever DataPortal_Fetch runs, and
        ''' private so that only GetList can build one.
        ''' </summary>
        <Serializable()>
        Private Class BankReconciliationViewCriteria
            Inherits CriteriaBase

            Private _startDate As DateTime
            Private _endDate As DateTime
            Private _accountId As Integer

            Public ReadOnly Property StartDate As DateTime
                Get
                    Return _startDate
                End Get
            End Property

            Public ReadOnly Property EndDate As DateTime
                Get
                    Return _endDate
                End Get
            End Property

            Public ReadOnly Property AccountId As Integer
                Get
                    Return _accountId
                End Get
            End Property

            Public Sub New(ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal accountId As Integer)
                _startDate = startDate
                _endDate = endDate
                _accountId = accountId
            End Sub

        End Class

#End Region

    End Class
End Namespace
