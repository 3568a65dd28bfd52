' Loads a read-only list of saved transaction header rows for one job within a start and end date,
' by running a stored procedure and turning each result row into a header item. Callers use
' GetList, which sends the job id and dates through the data portal to DataPortal_Fetch. The list
' is opened for writing only while rows are added and is locked again afterwards.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core

Namespace JobCosting.Enquiry

<Serializable()> _
Public Class JobSavedTransactionHeaderInfoList
    Inherits CalvefenReadOnlyListBase(Of JobSavedTransactionHeaderInfoList, JobSavedTransactionHeaderInfo)

#Region " Factory Methods "
    Private Sub New()
        'require use of factory methods
    End Sub
    ''' <summary>
    ''' Friend, so only code in this assembly can build the list; the job id and dates travel to
    ''' DataPortal_Fetch inside a JobTransactionViewCriteria.
    ''' </summary>
    Friend Shared Function GetList(JobId As Integer, startDate As Date, endDate As Date) As JobSavedTransactionHeaderInfoList
        Return DataPortal.Fetch(Of JobSavedTransactionHeaderInfoList)(New JobTransactionViewCriteria(JobId, startDate, endDate))
    End Function

#End Region

#Region " Data Access "
    Private Overloads Sub DataPortal_Fetch(criteria As JobTransactionViewCriteria)

        ' The base list rejects Add while read-only, so it is unlocked for the load and locked
        ' again below.
        Me.IsReadOnly = False

        ' Notifications are off during the load so bound controls are not told about every single
        ' row added.
        RaiseListChangedEvents = False
        Using cn As ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[jc].[getJobSavedTransactionHeader]"
                    .Parameters.AddWithValue("@JobId", criteria.JobId)
                    .Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    .Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    Using dr As New Core.Data.ExtendedSafeDataReader(.ExecuteReader)
                        While dr.Read
                            ' One item is added per result row, in the order the procedure returns
                            ' them; no rows leaves the list empty.
                            Me.Add(JobSavedTransactionHeaderInfo.GetObject(dr))
                        End While
                    End Using
                End With
            End Using
        End Using

        Me.IsReadOnly = True

        RaiseListChangedEvents = True

    End Sub

#End Region

End Class

End Namespace
