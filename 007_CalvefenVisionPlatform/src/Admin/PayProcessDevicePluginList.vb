' Loads every row of the pay-process default table into a list of PayProcessDevicePlugin children.
' GetList runs a child fetch that opens the platform connection, issues an unfiltered SELECT, and
' builds one child per row read. If the table has no rows, the list comes back empty.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin

<Serializable()> _
Public NotInheritable Class PayProcessDevicePluginList
    Inherits CalvefenBusinessListBase(Of PayProcessDevicePluginList, PayProcessDevicePlugin)

#Region " Factory Methods "

    Private Sub New()
    End Sub

    Public Shared Function GetList() As PayProcessDevicePluginList
        Return DataPortal.FetchChild(Of PayProcessDevicePluginList)()
    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch()
        ' Notifications stay off during the bulk add so bound views are not refreshed once per
        ' row, and they are turned back on only after the reader and connection are disposed.
        Me.RaiseListChangedEvents = False
        Using Context = Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = Context.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0}", Vision.Platform.Admin.PayProcessDevicePlugin.Constants.FullTableName)

                Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    Do While edr.Read
                        MyBase.Add(PayProcessDevicePlugin.GetObject(edr))
                    Loop
                End Using
            End Using
        End Using
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

End Class

End Namespace
