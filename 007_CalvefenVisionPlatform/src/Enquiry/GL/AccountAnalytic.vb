Imports Calvefen.Vision.Platform.Core.Data

Namespace Enquiry.GL
<Serializable()> _
Public Class AccountAnalytic
    Inherits AnalyticBase(Of AccountAnalytic)

#Region " Factory Methods "
    Public Sub New()
    End Sub
#End Region

    Private Sub DataPortal_Fetch()

        ' Create an instance of the connection manager and enclose all processing in a using block to ensure
        ' that the connection is closed and disposed.
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateAnalyticCommand(cm.Connection)
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} ORDER BY {1},{2}", _
                                                "[gl].[AccountAnalytic]", "PeriodId", "AccountCode")

                ' Initialise the AnalyticList
                LoadProperty(AnalyticBase(Of AccountAnalytic)._DataProperty, _
                             New DataView(New DataTable))

                '' Read the data from the SQL Record
                Data.Table.Load(cmd.ExecuteReader, LoadOption.OverwriteChanges)
            End Using
        End Using
    End Sub

    Private Sub DataPortal_Fetch(ByVal prefilter As String)

        ' Create an instance of the connection manager and enclose all processing in a using block to ensure
        ' that the connection is closed and disposed.
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateAnalyticCommand(cm.Connection)
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} {1} ORDER BY {2},{3}",
                                                "[gl].[AccountAnalytic]",
                                                IIf(String.IsNullOrWhiteSpace(prefilter),
                                                    String.Empty,
                                                    String.Format("WHERE {0}", prefilter)),
                                                "PeriodId",
                                                "AccountCode")

                ' Initialise the AnalyticList
                LoadProperty(AnalyticBase(Of AccountAnalytic)._DataProperty, _
                             New DataView(New DataTable))

                '' Read the data from the SQL Record
                Data.Table.Load(cmd.ExecuteReader, LoadOption.OverwriteChanges)
            End Using
        End Using
    End Sub
End Class
End Namespace
