' Loads a job's transaction history for a date range through the [jc].[getTransactionHistory]
' stored procedure and builds a read-only list of lines. GetList hands the criteria to the data
' portal, which calls DataPortal_Fetch. DataPortal_Fetch reads the rows in the order the procedure
' returns them and gives each line running totals of charge, cost and cost offset.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace JobCosting.Enquiry

<Serializable()>
Public Class TransactionLineInfoList
    Inherits CalvefenReadOnlyListBase(Of TransactionLineInfoList, TransactionLineInfo)


#Region " Factory Methods "

    Private Sub New()
        ' prevents public scope
    End Sub

    Friend Shared Function GetList(ByVal JobId As Integer, StartDate As Date, EndDate As Date) As TransactionLineInfoList
        Return DataPortal.Fetch(Of TransactionLineInfoList)(New JobTransactionViewCriteria(JobId, StartDate, EndDate))
    End Function

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As JobTransactionViewCriteria)

        ' The list is unlocked so Add can run during loading, and change events are suppressed so
        ' bound views do not react to each added row.
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cm = cn.Connection.CreateCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandTimeout = Database.DefaultExtendedCommandTimeOut
                cm.CommandText = "[jc].[getTransactionHistory]"

                cm.Parameters.AddWithValue("@JobId", criteria.JobId)
                cm.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                cm.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                ' The running totals carry across rows in reader order, and each line receives the
                ' totals including its own row: charges of 10 then 5 give lines carrying 10 and
                ' 15.
                Dim charge As Decimal = 0
                Dim cost As Decimal = 0
                Dim costOffset As Decimal = 0
                Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        ' The value is trimmed, so trailing spaces still match. A Closing Balance
                        ' row adds nothing to the totals but is still added to the list, carrying
                        ' the totals accumulated so far.
                        If dr.GetString("TransactionType").Trim <> "Closing Balance" Then
                            charge = charge + dr.GetDecimal("Charge")
                            cost = cost + dr.GetDecimal("Cost")
                            costOffset = costOffset + dr.GetDecimal("CostOffset")
                        End If
                        Me.Add(TransactionLineInfo.GetObject(dr, charge, cost, costOffset))
                    End While
                End Using

            End Using
        End Using

        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub


#End Region


End Class

End Namespace
