' Loads every row of [sv].[ServiceItemContractExport] into a read-only list, one
' ServiceItemContractExportInfo per row, over the platform connection with the report command
' timeout.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient

Namespace Export
Public Class ServiceItemContractExportInfoList
    Inherits CalvefenReadOnlyListBase(Of ServiceItemContractExportInfoList, ServiceItemContractExportInfo)

#Region " Constructor "

    Private Sub New()

    End Sub

#End Region

#Region "Data Access"

    Private Overloads Sub DataPortal_Fetch()

        ' The list must be writable for Add, and change events are off so the fill raises none per
        ' row; both are restored only after the reader, command and connection are disposed.
        IsReadOnly = False
        RaiseListChangedEvents = False

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandTimeout = Database.DefaultReportCommandTimeOut
                cmd.CommandText = String.Format("SELECT * from {0}", "[sv].[ServiceItemContractExport]")


                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read
                        Me.Add(ServiceItemContractExportInfo.GetObject(edr))
                    End While
                End Using
            End Using
        End Using

        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
#End Region

End Class
End Namespace
