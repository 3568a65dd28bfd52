' Loads the read-only error detail rows of one service model through a stored procedure, building
' one ServiceModelErrorDetailInfo per reader row.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service

<Serializable()>
Public NotInheritable Class ServiceModelErrorDetailInfoList
    Inherits CalvefenReadOnlyListBase(Of ServiceModelErrorDetailInfoList, ServiceModelErrorDetailInfo)

#Region "Factory Methods"

    Friend Shared Function GetList(ByVal serviceModelId As Integer) As ServiceModelErrorDetailInfoList
        Return DataPortal.FetchChild(Of ServiceModelErrorDetailInfoList)(serviceModelId)
    End Function

    ''' <summary>
    ''' The list is opened for writing only while loading, with list-change events off so bound
    ''' controls do not react to each Add; both flags are set back at the end.
    ''' </summary>
    Private Sub Child_Fetch(ByVal serviceModelId As Integer)

        'make this collection writeable for adding to
        Me.IsReadOnly = False

        'stop Collection change notification and Sorting
        Me.RaiseListChangedEvents = False

        Using context = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command = context.Connection.CreateCommand
                With command
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[sv].[getServiceModelErrorDetailInfo]"
                    ' Only rows belonging to the given service model id are requested.
                    .Parameters.AddWithValue("@ServiceModelId", serviceModelId)
                    ' The raw reader is wrapped in ExtendedSafeDataReader, and each row is handed
                    ' to ServiceModelErrorDetailInfo.GetObject in the order the procedure returns
                    ' them.
                    Using edr = New ExtendedSafeDataReader(.ExecuteReader)
                        While edr.Read()
                            Me.Add(ServiceModelErrorDetailInfo.GetObject(edr))
                        End While
                    End Using
                End With
            End Using
        End Using

        'make this collection read-only again
        Me.IsReadOnly = True

        'restart Collection change notification and Sorting
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

End Class

End Namespace
