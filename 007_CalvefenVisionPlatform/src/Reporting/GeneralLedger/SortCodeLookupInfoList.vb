' Builds the sort code lookup list from the cm schema's sort code table. A "(None)" placeholder
' comes first, then each row whose AccountActive column is 1. No criteria are taken and nothing is
' cached, so every fetch runs the query again.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.GeneralLedger

    <Serializable()> _
    Public NotInheritable Class SortCodeLookupInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of SortCodeLookupInfoList, SortCodeLookupInfo)

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch()
            ' Unlocked so Add can append items during loading.
            IsReadOnly = False

            ' Added before the query, so the placeholder is first even when no sort codes qualify.
            Add(SortCodeLookupInfo.NewObject())

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2} " &
                                                    "FROM {3} WHERE {4} = 1",
                                                    "SortCodeId",
                                                    "Code",
                                                    "Description",
                                                    "[cm].[SortCode]",
                                                    "AccountActive")
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            Add(SortCodeLookupInfo.GetObject(dr))
                        Loop
                    End Using

                End Using
            End Using
            ' Locked again only after the reader has been fully read and disposed.
            IsReadOnly = True

        End Sub

#End Region

    End Class
End Namespace
