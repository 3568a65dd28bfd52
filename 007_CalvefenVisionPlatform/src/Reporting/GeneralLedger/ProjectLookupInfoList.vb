' Builds the project lookup list: a "(None)" placeholder first, then every active project row. The
' parameterless fetch passes an empty date, so no modification-date filter is added. When a date
' is supplied, rows are limited to those changed on or after it, and the date is sent as a
' parameter.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.GeneralLedger

    <Serializable()>
    Public NotInheritable Class ProjectLookupInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of ProjectLookupInfoList, ProjectLookupInfo)


#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of ProjectLookupInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ProjectLookupInfoList, Date?))

            IsReadOnly = False
            ' The placeholder is added before the query runs, so it sits at index 0 even when no
            ' project rows come back.
            Add(ProjectLookupInfo.NewObject())

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    ' Placeholder {3} appears twice, so IsActive is both selected and used as the
                    ' filter, giving WHERE IsActive = 1.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4} WHERE {3} = 1",
                                                    "ProjectId",
                                                    "Code",
                                                    "Description",
                                                    "IsActive",
                                                    "[gl].[Project]")

                    ' The date condition is appended with AND, which depends on the base query
                    ' already having a WHERE clause.
                    If (criteria.Value.HasValue) Then
                        cmd.CommandText &= String.Format(" AND {0} >= @LastRetrievalDate",
                                                     "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        Do While dr.Read
                            Add(ProjectLookupInfo.GetObject(dr))
                        Loop

                    End Using

                End Using

            End Using
            IsReadOnly = True

        End Sub

#End Region


    End Class
End Namespace
