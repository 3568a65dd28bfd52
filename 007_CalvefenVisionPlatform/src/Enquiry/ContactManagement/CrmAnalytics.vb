Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Enquiry.ContactManagement
<Serializable()> _
Public Class CaseFileAnalytic
    Inherits AnalyticBase(Of CaseFileAnalytic)

#Region " Factory Methods "
    Private Sub New()
    End Sub
#End Region

    Private Sub DataPortal_Fetch()
        DataPortal_Fetch(String.Empty)
    End Sub

    Private Sub DataPortal_Fetch(ByVal prefilter As String)
        ' Create an instance of the connection manager and enclose all processing in a using block to ensure
        ' that the connection is closed and disposed.
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateAnalyticCommand(cm.Connection)
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} " & vbCrLf & StrDup(14, vbTab) & "  {1}" & vbCrLf & StrDup(14, vbTab) & "  ORDER BY {2}", _
                                                "[crm].[CaseFileAnalytic]", IIf(String.IsNullOrWhiteSpace(prefilter), String.Empty, String.Format("WHERE {0}", prefilter)), "CasefileNumber")

                ' Initialise the AnalyticList
                LoadProperty(AnalyticBase(Of CaseFileAnalytic)._DataProperty, _
                             New DataView(New DataTable))

                '' Read the data from the SQL Record
                Data.Table.Load(cmd.ExecuteReader, LoadOption.OverwriteChanges)
            End Using
        End Using
    End Sub

End Class

Public Class LeadAnalytic
    Inherits AnalyticBase(Of LeadAnalytic)

#Region " Factory Methods "
    Private Sub New()
    End Sub
#End Region

    Private Sub DataPortal_Fetch()
        DataPortal_Fetch(String.Empty)
    End Sub

    Private Sub DataPortal_Fetch(ByVal prefilter As String)
        ' Create an instance of the connection manager and enclose all processing in a using block to ensure
        ' that the connection is closed and disposed.
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateAnalyticCommand(cm.Connection)
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} " & vbCrLf & StrDup(14, vbTab) & "  {1}" & vbCrLf & StrDup(14, vbTab) & "  ORDER BY {2}", _
                                                "[crm].[LeadAnalytic]", _
                                                IIf(String.IsNullOrWhiteSpace(prefilter), String.Empty, _
                                                    String.Format("WHERE {0}", prefilter)), _
                                                "ObjectId")

                ' Initialise the AnalyticList
                LoadProperty(AnalyticBase(Of LeadAnalytic)._DataProperty, _
                             New DataView(New DataTable))

                '' Read the data from the SQL Record
                Data.Table.Load(cmd.ExecuteReader, LoadOption.OverwriteChanges)
            End Using
        End Using
    End Sub

End Class

Public Class OpportunityAnalytic
    Inherits AnalyticBase(Of OpportunityAnalytic)

#Region " Factory Methods "
    Private Sub New()
    End Sub
#End Region

    Private Sub DataPortal_Fetch()
        DataPortal_Fetch(String.Empty)
    End Sub

    Private Sub DataPortal_Fetch(ByVal prefilter As String)
        ' Create an instance of the connection manager and enclose all processing in a using block to ensure
        ' that the connection is closed and disposed.
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateAnalyticCommand(cm.Connection)
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} " & vbCrLf & StrDup(14, vbTab) & "  {1}" & vbCrLf & StrDup(14, vbTab) & "  ORDER BY {2}", _
                                                "[crm].[OpportunityAnalytic]", _
                                                IIf(String.IsNullOrWhiteSpace(prefilter), String.Empty, _
                                                    String.Format("WHERE {0}", prefilter)), _
                                                "ObjectId")

                ' Initialise the AnalyticList
                LoadProperty(AnalyticBase(Of OpportunityAnalytic)._DataProperty, _
                             New DataView(New DataTable))

                '' Read the data from the SQL Record
                Data.Table.Load(cmd.ExecuteReader, LoadOption.OverwriteChanges)
            End Using
        End Using
    End Sub
End Class
End Namespace
