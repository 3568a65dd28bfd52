' Loads every row of the [gl].[SegmentExport] source into a read-only list of
' AccountSegmentExportInfo. The database reader is read forward, and each row becomes one child
' item, added in the order the rows are returned.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Export
<Serializable()> Public Class AccountSegmentExportInfoList
    Inherits CalvefenReadOnlyListBase(Of AccountSegmentExportInfoList, AccountSegmentExportInfo)

#Region " Factory Methods "

    Private Sub New()
        ' require use of factory methods
    End Sub

#End Region

#Region " Data Access "

    ''''' <summary>
    ''''' Loads all <see cref="AccountSegmentExportInfoList"/> collection items.
    ''''' </summary>
    Private Sub DataPortal_Fetch()

        ' Read-only is lifted and change events are muted while items are added. Both are restored
        ' after the connection closes, so listeners see a single finished list.
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False
        Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cm = cn.Connection.CreateCommand
                cm.CommandType = CommandType.Text
                ' Uses the report timeout; the query has no filter and reads every row of the
                ' source.
                cm.CommandTimeout = Database.DefaultReportCommandTimeOut
                cm.CommandText = String.Format("SELECT * FROM {0}",
                                                "[gl].[SegmentExport]")

                Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Me.Add(AccountSegmentExportInfo.GetObject(dr))
                    End While
                End Using
            End Using
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#End Region

End Class
End Namespace
