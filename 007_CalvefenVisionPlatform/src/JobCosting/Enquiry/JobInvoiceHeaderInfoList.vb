' Loads the job invoice and credit headers for one job and date range. GetList sends
' JobTransactionViewCriteria through DataPortal.Fetch, and CSLA routes it to DataPortal_Fetch.
' That method runs a stored procedure and turns each result row into a JobInvoiceHeaderInfo child.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting.Enquiry

    <Serializable()>
    Public Class JobInvoiceHeaderInfoList
        Inherits CalvefenReadOnlyListBase(Of JobInvoiceHeaderInfoList, JobInvoiceHeaderInfo)

#Region "Authorisation Rules"

#End Region

#Region "Factory Methods"

        Private Sub New()
            ' Blocks Direct Access
        End Sub

        ''' <summary>
        ''' Friend, so headers are requested from inside the assembly, for example by
        ''' JobInvoiceHistory with its current Id and dates.
        ''' </summary>
        Friend Shared Function GetList(JobId As Integer,
            StartDate As Date,
            EndDate As Date) As JobInvoiceHeaderInfoList


            Return DataPortal.Fetch(Of JobInvoiceHeaderInfoList)(
                New JobTransactionViewCriteria(JobId, StartDate, EndDate))
        End Function

#End Region

#Region "Data Access"

        Private Sub DataPortal_Fetch(criteria As JobTransactionViewCriteria)
            ' The list is unlocked and change events are turned off while rows are added; both
            ' settings are restored after the loop so callers get a locked list.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = ctx.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[jc].[getJobInvoiceCreditHistoryHeader]"
                        ' The job id and both dates go to the procedure as they are, so the
                        ' procedure does the date filtering.
                        .Parameters.AddWithValue("@JobId", criteria.JobId)
                        .Parameters.AddWithValue("@StartDate", criteria.StartDate)
                        .Parameters.AddWithValue("@EndDate", criteria.EndDate)

                        Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                            ' Each Read moves to the next row before GetObject uses it; an
                            ' unsupported transaction type throws from inside GetObject.
                            While edr.Read
                                Add(JobInvoiceHeaderInfo.GetObject(edr))
                            End While

                        End Using
                    End With
                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub
#End Region

    End Class
End Namespace
