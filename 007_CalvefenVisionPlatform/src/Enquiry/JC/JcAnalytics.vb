Imports Calvefen.Vision.Platform.Core.Data

Namespace Enquiry.JC
<Serializable()> _
Public Class JobActualVsBudgetAnalytic
    Inherits AnalyticBase(Of JobActualVsBudgetAnalytic)

#Region " Factory Methods "

    Public Sub New()
    End Sub
#End Region

#Region " Data Access "
    Private Sub DataPortal_Fetch(ByVal prefilter As String)

        ' Create an instance of the connection manager and enclose all processing in a using block to ensure
        ' that the connection is closed and disposed.
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateAnalyticCommand(cm.Connection)
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1}", _
                                                "[jc].[JobActualVsBudgetAnalytic]", IIf(String.IsNullOrWhiteSpace(prefilter), "1=1", prefilter))

                ' Initialise the AnalyticList
                LoadProperty(AnalyticBase(Of JobActualVsBudgetAnalytic)._DataProperty, _
                             New DataView(New DataTable))

                '' Read the data from the SQL Record
                Data.Table.Load(cmd.ExecuteReader, LoadOption.OverwriteChanges)
            End Using
        End Using
    End Sub
#End Region

End Class

<Serializable()> _
Public Class JobAnalytic
    Inherits AnalyticBase(Of JobAnalytic)

#Region " Factory Methods "
    Public Sub New()
    End Sub
#End Region

    Private Sub DataPortal_Fetch(ByVal prefilter As String)
        ' Create an instance of the connection manager and enclose all processing in a using block to ensure
        ' that the connection is closed and disposed.
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateAnalyticCommand(cm.Connection)
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} ORDER BY {2}", _
                                                "[jc].[JobAnalytic]", IIf(String.IsNullOrWhiteSpace(prefilter), "1=1", prefilter), "JobCode")

                LoadProperty(AnalyticBase(Of JobAnalytic)._DataProperty, New DataView(New DataTable))

                '' Read the data from the SQL Record 
                Data.Table.Load(cmd.ExecuteReader, LoadOption.OverwriteChanges)
            End Using
        End Using
    End Sub
End Class
End Namespace
