Imports Calvefen.Vision.Platform.Core.Data

Namespace Enquiry.CR

<Serializable()> _
Public Class SupplierAnalytic
    Inherits AnalyticBase(Of SupplierAnalytic)

#Region " Factory Methods "
    Private Sub New()
    End Sub
#End Region

    Private Sub DataPortal_Fetch()

        ' Create an instance of the connection manager and enclose all processing in a using block to ensure
        ' that the connection is closed and disposed.
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateAnalyticCommand(cm.Connection)
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} ORDER BY {1}", _
                                                "[cr].[SupplierAnalytic]", "SupplierCode")


                ' Initialise the AnalyticList
                LoadProperty(AnalyticBase(Of SupplierAnalytic)._DataProperty, _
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
                cmd.CommandText = String.Format("SELECT * FROM {0} {1} ORDER BY {2}", _
                                                "[cr].[SupplierAnalytic]", IIf(String.IsNullOrWhiteSpace(prefilter), _
                                                                             String.Empty, _
                                                                             String.Format("WHERE {0}", prefilter)), _
                                                                             "SupplierCode")


                ' Initialise the AnalyticList
                LoadProperty(AnalyticBase(Of SupplierAnalytic)._DataProperty, _
                             New DataView(New DataTable))

                '' Read the data from the SQL Record
                Data.Table.Load(cmd.ExecuteReader, LoadOption.OverwriteChanges)
            End Using
        End Using
    End Sub

End Class
End Namespace
