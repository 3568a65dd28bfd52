' Loads a read-only list of saved transaction lines for one job between two dates. GetList passes
' the job and dates as criteria to the CSLA data portal, which calls DataPortal_Fetch. That method
' runs a stored procedure on the platform connection and turns each returned row into one
' JobSavedTransactionLineInfo. While the list is filling it is writable and raises no change
' events, and both settings are restored when loading ends.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace JobCosting.Enquiry

    <Serializable()>
    Public Class JobSavedTransactionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of JobSavedTransactionLineInfoList, JobSavedTransactionLineInfo)

        ''' <summary>
        ''' Being private, the constructor leaves GetList as the only way for callers outside the
        ''' class to get a list.
        ''' </summary>
        Private Sub New()
            'do empty constructor
            'force use of factory methods
            ' to acheive this
        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly can request the list.
        ''' </summary>
        Friend Shared Function GetList(ByVal JobId As Integer, ByVal startDate As Date, ByVal endDate As Date) As JobSavedTransactionLineInfoList
            Return Csla.DataPortal.Fetch(Of JobSavedTransactionLineInfoList)(New JobTransactionViewCriteria(JobId, startDate, endDate))
        End Function

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As JobTransactionViewCriteria)
            ' The base list is read-only, so Add would be refused unless the lock is lifted for
            ' the duration of the load.
            Me.IsReadOnly = False
            ' Without this, bound controls would be notified once per added row.
            Me.RaiseListChangedEvents = False
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[getJobSavedTransactionLines]"
                    With cmd.Parameters
                        .AddWithValue("@JobId", criteria.JobId)
                        .AddWithValue("@StartDate", criteria.StartDate)
                        .AddWithValue("@EndDate", criteria.EndDate)
                    End With

                    ' The reader is wrapped so GetObject can read columns through the safe
                    ' reader's accessors, and it is disposed before the command and connection.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(JobSavedTransactionLineInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' These settings are only restored if the fetch completes; if the query throws, the
            ' method exits before reaching them.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

    End Class

End Namespace
