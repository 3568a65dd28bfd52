' Fetches a supplier's transaction history from the [cr].[getTransactionHistory] stored procedure
' as a read-only list of TransactionLineInfo items. Each item receives a running total,
' accumulated as credit minus debit across the rows in the order the procedure returns them.
' TransactionHistory.LineList calls GetList with its Id and dates.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Creditors.Enquiry

    <Serializable()> _
    Public Class TransactionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of TransactionLineInfoList, TransactionLineInfo)


#Region "Constructors and Factory Methods"

        Private Sub New()

        End Sub

        Friend Overloads Shared Function GetList(ByVal AccountId As Integer, _
                                ByVal StartDate As DateTime, _
                                ByVal EndDate As DateTime) As TransactionLineInfoList

            ' AccountId is passed in the criteria's supplier id position, after the two dates.
            Return DataPortal.Fetch(Of TransactionLineInfoList)(New SupplierTransactionViewCriteria(StartDate, _
                                                                                                    EndDate, _
                                                                                                    AccountId))

        End Function

#End Region

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SupplierTransactionViewCriteria)

            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getTransactionHistory]"
                    cmd.Parameters.AddWithValue("@SupplierId", criteria.SupplierId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Dim RunningTotal As Decimal = 0

                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader())

                        Do While dr.Read

                            ' Example: rows with credit 100, then credit 50, then debit 30, then
                            ' "Closing Balance" give totals 100, 150, 120 and 120. The trimmed
                            ' label is compared, and every row, including untyped ones, is still
                            ' added with the current total.
                            If dr.GetString("TransactionType").Trim <> "Closing Balance" Then
                                ' Because the balances are cumulative the totals are irrelevant on the 
                                ' 3rd bucket view except for the closing balance.
                                RunningTotal = RunningTotal + (dr.GetDecimal("ForeignCredit") - dr.GetDecimal("ForeignDebit"))
                            End If
                            Me.Add(TransactionLineInfo.GetObject(dr, RunningTotal))

                        Loop

                    End Using
                End Using

            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

    End Class

End Namespace
