' Builds the read-only list of project export rows from one text query. The query left-outer-joins
' [gl].[ProjectExport] to [gl].[ProjectExtendedProperty] on ProjectId = ObjectId, so a project
' with no extended property row still yields a row with empty extended columns. Each reader row
' becomes one ProjectExportInfo, which reads both its base and its extended columns from that row.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.GeneralLedger.Enquiry

Namespace Export
<Serializable()> Public Class ProjectExportInfoList
    Inherits CalvefenReadOnlyListBase(Of ProjectExportInfoList, ProjectExportInfo)

#Region " Factory Methods "

    Private Sub New()
        ' require use of factory methods
    End Sub

#End Region

#Region " Data Access "

    ''''' <summary>
    ''''' Loads all <see cref="ProjectExportInfoList"/> collection items.
    ''''' </summary>
    Private Sub DataPortal_Fetch()

        ' Same load pattern as the other export lists: editing and change events are suspended
        ' during the fill and restored afterward.
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False
        Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cm = cn.Connection.CreateCommand
                cm.CommandType = CommandType.Text
                cm.CommandTimeout = Database.DefaultReportCommandTimeOut
                cm.CommandText = String.Format("SELECT * from {0} left outer join {1} on {2} = {3} ",
                                               "[gl].[ProjectExport]",
                                               "[gl].[ProjectExtendedProperty]",
                                               "ProjectId",
                                               "ObjectId")
                ' Sets up the custom field definitions for the Project type name before any row is
                ' read, because each row's Child_Fetch builds a CustomFields(Of ProjectInfo) from
                ' the reader.
                Common.Enquiry.CustomFields(Of GeneralLedger.ProjectInfo).InitFields(GetType(GeneralLedger.Project).Name)

                ' One item is added per joined row.
                Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
                    While dr.Read
                        Me.Add(ProjectExportInfo.GetObject(dr))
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
