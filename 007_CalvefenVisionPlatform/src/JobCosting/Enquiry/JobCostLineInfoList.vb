' Loads a job's cost transaction lines for a date range as a read-only list. GetList wraps the job
' id and dates in criteria and goes through the data portal to DataPortal_Fetch. That method runs
' the jc.getJobCostTransactions stored procedure and turns each returned row into a
' JobCostLineInfo.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Attributes
Imports sc = Calvefen.Vision.Platform.Controllers
Imports Calvefen.Vision.Platform.Core

Namespace JobCosting.Enquiry

    <Serializable()> _
    Public Class JobCostLineInfoList
        Inherits CalvefenReadOnlyListBase(Of JobCostLineInfoList, JobCostLineInfo)

#Region " PortalCode "

        Private Sub New()
        End Sub


        Friend Shared Function GetList(ByVal JobId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As JobCostLineInfoList
            Return DataPortal.Fetch(Of JobCostLineInfoList)(New JobTransactionViewCriteria(JobId, StartDate, EndDate))
        End Function

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As JobTransactionViewCriteria)

            ' Adding is allowed only while IsReadOnly is False, and list-changed events are muted
            ' during the load. Both are restored after the reader, command and connection have
            ' been disposed.
            IsReadOnly = False

            RaiseListChangedEvents = False

            Using cm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)


                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    ' Uses the extended timeout, giving long date ranges more time before the
                    ' command is abandoned.
                    cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut
                    cmd.CommandText = "[jc].[getJobCostTransactions]"
                    cmd.Parameters.AddWithValue("@JobId", criteria.JobId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While dr.Read
                            Me.Add(JobCostLineInfo.GetObject(dr))
                        End While

                    End Using

                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region


    End Class

End Namespace
