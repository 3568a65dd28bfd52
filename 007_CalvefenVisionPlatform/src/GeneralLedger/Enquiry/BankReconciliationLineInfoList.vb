' Loads the bank reconciliation lines of one bank account within a date range as a read-only list
' of BankReconciliationLineInfo. GetList wraps the account and dates in the private criteria and
' calls the CSLA data portal. Its DataPortal_Fetch runs a stored procedure and turns each returned
' row into a line through BankReconciliationLineInfo.GetObject, in the order the procedure returns
' them.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace GeneralLedger.Enquiry
    <Serializable()> Public Class BankReconciliationLineInfoList
        Inherits CalvefenReadOnlyListBase(Of BankReconciliationLineInfoList, BankReconciliationLineInfo)

        Private Sub New()

        End Sub

        Friend Shared Function GetList(ByVal AccountId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As BankReconciliationLineInfoList
            ' The arguments are reordered to match the criteria constructor's start, end, account
            ' order.
            Return DataPortal.Fetch(Of BankReconciliationLineInfoList)(New BankReconciliationViewCriteria(StartDate, EndDate, AccountId))
        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As BankReconciliationViewCriteria)
            ' Unlocked so that Add works during the load and relocked afterwards, with
            ' list-changed events muted until then.
            Me.IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    ' The procedure, not this code, decides which lines fall in the range and
                    ' supplies the LastProcessedForBankBankReconciliationId column that each line
                    ' needs.
                    cmd.CommandText = "[cb].[getBankReconcilationLines]"

                    cmd.Parameters.AddWithValue("@BankAccountId", criteria.AccountId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            Add(BankReconciliationLineInfo.GetObject(dr))
                        Loop
                    End Using

                End Using

            End Using

            Me.IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#Region "Criteria"

        ''' <summary>
        ''' Same shape as the criteria in BankReconciliationHeaderInfoList but a separate private
        ''' type, so only this list's GetList can build it.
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
