' Loads users into a read-only list of UserLookupInfo items, leaving out rows whose RoleId equals
' the value bound to @AdministratorRoleId. The parameterless fetch passes an empty date, so every
' remaining user is read. The dated fetch adds a LastModifiedOn filter, so only users changed at
' or after that moment come back. The list is unlocked while one item per reader row is added,
' then locked again.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace Reporting.Admin

    <Serializable>
    Public Class UserLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of UserLookupInfoList, UserLookupInfo)

        Private Sub New()
            ' Require use of Factory methods
        End Sub

        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of UserLookupInfoList, Date?)(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of UserLookupInfoList, Date?))
            ' Add is refused while the list is read-only, so the list is unlocked for loading and
            ' relocked only after the reader and connection are disposed.
            Me.IsReadOnly = False

            Using ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format(
                        "SELECT {0}, {1}, {2} FROM {3} WHERE {4} <> @AdministratorRoleId",
                         "UserId",
                         "UserName",
                         "IsActive",
                         "[admin].[User]",
                         "RoleId")
                    cmd.Parameters.AddWithValue("@AdministratorRoleId", 2)

                    ' The base query already has a WHERE, so this clause is joined with AND. A row
                    ' with a NULL RoleId never passes the <> test, so it is left out either way.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" AND {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While dr.Read()
                            Add(UserLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True

        End Sub

    End Class

End Namespace
