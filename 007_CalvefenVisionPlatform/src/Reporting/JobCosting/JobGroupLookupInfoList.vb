' Reads [jc].[JobGroup] into a read-only list of JobGroupLookupInfo items, one per row, with no
' leading placeholder entry. The parameterless fetch passes an empty date and loads every group. A
' date restricts the load to groups whose LastModifiedOn is at or after it.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace Reporting.JobCosting

    <Serializable>
    Public NotInheritable Class JobGroupLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of JobGroupLookupInfoList, JobGroupLookupInfo)

        Private Sub New()
            ' Require use of Factory methods
        End Sub

        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of JobGroupLookupInfoList, Date?)(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of JobGroupLookupInfoList, Date?))
            ' Unlocked only while the load runs; the list is relocked after the reader and
            ' connection are disposed.
            Me.IsReadOnly = False

            Using ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format(
                        "SELECT {0}, {1}, {2}, {3} FROM {4}",
                         "JobGroupId",
                         "Code",
                         "Description",
                         "IsActive",
                         "[jc].[JobGroup]")

                    ' The base query has no WHERE yet, so the date filter starts one. A criteria
                    ' value of midnight on some day, for example, returns groups changed from that
                    ' moment on.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While dr.Read()
                            Add(JobGroupLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
        End Sub

    End Class

End Namespace
