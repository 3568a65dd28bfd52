' Loads sort codes flagged FixedAssetActive = 1 from [cm].[SortCode], one SortCodeLookupInfo per
' row. Before the query runs, a placeholder from SortCodeLookupInfo.NewObject is added. It has Id
' -1 and "(None)" as both code and description, so the list opens with a no-selection entry even
' when the query returns no rows. This list has no date-criterion fetch, so each load rereads
' every matching row.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Database

Namespace Reporting.FixedAssets
''' <summary>
''' Contains a collection of <see cref="SortCodeLookupInfo">SortCodeLookupInfo</see> objects.
''' </summary>
<Serializable()> _
Public NotInheritable Class SortCodeLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of SortCodeLookupInfoList, SortCodeLookupInfo)

#Region "Factory Methods"
    Private Sub New()
        ' force use of factory methods
    End Sub

#End Region

#Region "Data Access"

    Private Overloads Sub DataPortal_Fetch()
        IsReadOnly = False

        ' The placeholder is added first, so it stays at index 0 ahead of every database row. Its
        ' Active property always returns True.
        Add(SortCodeLookupInfo.NewObject)

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.Text
                    ' Only SortCodeId, Code and Description are selected, because
                    ' SortCodeLookupInfo.Child_Fetch reads just those three names.
                    .CommandText = String.Format("SELECT {0}, {1}, {2} FROM {3} WHERE {4} = 1",
                                                         "SortCodeId",
                                                         "Code",
                                                         "Description",
                                                         "[cm].[SortCode]",
                                                         "FixedAssetActive")

                    Using sdr = New ExtendedSafeDataReader(.ExecuteReader)
                        While sdr.Read
                            Me.Add(SortCodeLookupInfo.GetObject(sdr))
                        End While
                    End Using
                End With
            End Using
        End Using
        IsReadOnly = True
    End Sub

#End Region

End Class
End Namespace
