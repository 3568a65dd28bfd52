' Fetches a read-only list of bulletin detail rows for one service model through a stored
' procedure, with one ServiceModelBulletinDetailInfo per row.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service
<Serializable>
Public NotInheritable Class ServiceModelBulletinDetailInfoList
    Inherits CalvefenReadOnlyListBase(Of ServiceModelBulletinDetailInfoList, ServiceModelBulletinDetailInfo)

#Region "Factory Methods"
    Friend Shared Function GetList(serviceModelId As Integer) As ServiceModelBulletinDetailInfoList
        Return DataPortal.FetchChild(Of ServiceModelBulletinDetailInfoList)(serviceModelId)
    End Function
#End Region

#Region "Data Access"
    ''' <summary>
    ''' The list is unlocked and list-changed events are suppressed only while rows are added, then
    ''' it is relocked and notifications are restored. If the reader returns no rows, the list stays
    ''' empty but is still relocked.
    ''' </summary>
    Private Sub Child_Fetch(serviceModelId As Integer)
        Me.IsReadOnly = False
        RaiseListChangedEvents = False

        Using CompanyManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command = CompanyManager.Connection.CreateCommand
                With command
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[sv].[getServiceModelBulletinDetailInfo]"
                    .Parameters.AddWithValue("@ServiceModelId", serviceModelId)
                End With
                Using dr As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
                    While dr.Read
                        Me.Add(ServiceModelBulletinDetailInfo.GetObject(dr))
                    End While
                End Using
            End Using
        End Using

        Me.IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
#End Region

End Class
End Namespace
