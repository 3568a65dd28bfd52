' Loads a read-only list of sort codes for lookups. The list starts with a "(None)" entry,
' followed by every [cm].[SortCode] row whose ProductActive is 1. Unlike the other lookup lists it
' takes no date criteria, so each fetch reads the whole filtered table.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Csla

Namespace Reporting.Inventory
    <Serializable()> _
    Public NotInheritable Class SortCodeLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of SortCodeLookupInfoList, SortCodeLookupInfo)


#Region " Constructors "

        Private Sub New()

        End Sub


#End Region

#Region " Data Access "

        ''' <summary>
        ''' Load the list with data
        ''' </summary>
        Private Sub DataPortal_Fetch()

            IsReadOnly = False

            ' Added before the query, so the placeholder with id -1 is always the first item, even
            ' when no rows match.
            Add(SortCodeLookupInfo.NewObject)

            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' The formatted text is "SELECT SortCodeId, Code, Description FROM
                    ' [cm].[SortCode] WHERE ProductActive = 1".
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2} FROM {3} " & _
                                                    "WHERE {4} = 1", _
                                                    "SortCodeId", _
                                                    "Code", _
                                                    "Description", _
                                                    "[cm].[SortCode]", "ProductActive")

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Add(SortCodeLookupInfo.GetObject(edr))
                        End While
                    End Using

                End Using
            End Using
            IsReadOnly = True

        End Sub


#End Region

    End Class

End Namespace
