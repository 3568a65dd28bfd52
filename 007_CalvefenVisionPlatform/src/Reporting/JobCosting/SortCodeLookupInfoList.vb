' Loads the sort codes whose JobActive column equals 1 into a read-only list, behind a (None)
' placeholder at index 0. Only the parameterless fetch exists, so every load reads all such rows
' with no date filter. List-change events stay enabled while items are added.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace Reporting.JobCosting

    <Serializable>
    Public NotInheritable Class SortCodeLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of SortCodeLookupInfoList, SortCodeLookupInfo)

        Private Sub New()
            ' Require use of Factory methods
        End Sub

        Private Sub DataPortal_Fetch()
            ' Add is refused on a read-only list, so the flag is cleared first and set again only
            ' after the reader and connection are closed.
            Me.IsReadOnly = False

            Add(SortCodeLookupInfo.NewObject())

            Using ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format(
                        "SELECT {0}, {1}, {2} FROM {3} WHERE {4} = 1",
                         "SortCodeId",
                         "Code",
                         "Description",
                         "[cm].[SortCode]",
                         "JobActive")

                    Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While dr.Read()
                            Add(SortCodeLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True

        End Sub

    End Class

End Namespace
