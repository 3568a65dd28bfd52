' Loads a service request's transaction history between two dates from a stored procedure into a
' read-only list, with one line per returned row in reader order. While reading, it keeps running
' sums of charge, cost and cost offset. It passes those sums to each new line, so every line
' carries the totals up to its own row.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service.Enquiry
    <Serializable()>
    Public NotInheritable Class ServiceRequestHistoryLineInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceRequestHistoryLineInfoList, ServiceRequestHistoryLineInfo)

        Private Sub New()
        End Sub

        Friend Shared Function GetList(serviceRequestId As Integer, StartDate As Date, EndDate As Date) As ServiceRequestHistoryLineInfoList
            Return DataPortal.Fetch(Of ServiceRequestHistoryLineInfoList)(New ServiceRequestTransactionViewCriteria(serviceRequestId, StartDate, EndDate))
        End Function

        Private Sub DataPortal_Fetch(criteria As ServiceRequestTransactionViewCriteria)
            ' The list is made writable and change notifications are suppressed while it is
            ' filled, then both are restored once the reader is done.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ctx.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[sv].[getServiceRequestTransactionHistory]"
                    command.Parameters.AddWithValue("@ServiceRequestId", criteria.ServiceRequest)
                    command.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    command.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    ' The accumulators start at zero for each fetch and grow in the procedure's
                    ' row order, so the running totals depend on that order.
                    Dim charge As Decimal = 0
                    Dim cost As Decimal = 0
                    Dim costOffset As Decimal = 0
                    Using dr As New ExtendedSafeDataReader(command.ExecuteReader)
                        While dr.Read
                            ' Rows whose trimmed type text is "Closing Balance" still become lines
                            ' but add nothing, so they repeat the previous totals. For example,
                            ' rows of 100/40 and 50/10 charge/cost give running values of 100/40
                            ' and then 150/50, and a following closing balance row also shows
                            ' 150/50, with a RunningTotal of 100.
                            If dr.GetString("TransactionType").Trim() <> "Closing Balance" Then
                                charge += dr.GetDecimal("Charge")
                                cost += dr.GetDecimal("Cost")
                                costOffset += dr.GetDecimal("CostOffset")
                            End If
                            ' The totals already include this row before its line is built.
                            Me.Add(ServiceRequestHistoryLineInfo.GetObject(dr, charge, cost, costOffset))
                        End While
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub
    End Class
End Namespace
