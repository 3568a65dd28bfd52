Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Enquiry
Public Class CustomView
    Private Sub New()
    End Sub

    Public Shared Function GetCustomViewData(ByVal info As Admin.ExternalDataViewerInfo, ByVal Id As Integer) As DataSet
        Dim result As DataSet

        Using cm = ConnectionManager.GetCompanyManager
            Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(cm.Connection, info.Command)
                cmd.Parameters.AddWithValue("@Id", Id)

                Dim ds As New DataSet

                Using da As New SqlClient.SqlDataAdapter(cmd)
                    ' Passthrough keeps the source column names as table column names, since no
                    ' table mappings are defined.
                    da.MissingMappingAction = MissingMappingAction.Passthrough
                    da.Fill(ds)
                End Using

                result = ds

            End Using
        End Using

        Return result
    End Function

End Class
End Namespace
