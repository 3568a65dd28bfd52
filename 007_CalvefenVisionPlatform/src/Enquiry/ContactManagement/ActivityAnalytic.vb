Imports Calvefen.Vision.Platform.Core.Data

Namespace Enquiry.ContactManagement

    <Serializable()>
    Public Class ActivityAnalytic
        Inherits AnalyticBase(Of ActivityAnalytic)

#Region " Properties & Methods "


#End Region

#Region " Factory Methods & Constructor "

        Private Sub New()
            ' Prevent Direct Creation
        End Sub

        ''' <summary>
        ''' The parameterless fetch passes an empty filter, so the query gets no WHERE clause and
        ''' loads every row.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            DataPortal_Fetch("")
        End Sub

        Private Sub DataPortal_Fetch(preFilter As String)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateAnalyticCommand(ctx.Connection)
                    cmd.CommandType = CommandType.Text

                    ' preFilter goes in as written, so it must be a complete SQL predicate. For
                    ' example, "ActivityNumber > 5" yields "SELECT * FROM [crm].[ActivityAnalytic]
                    ' WHERE ActivityNumber > 5 ORDER BY ActivityNumber". A blank or
                    ' whitespace-only filter drops the WHERE.
                    cmd.CommandText = String.Format("SELECT * FROM {0} 
														 {1}
														 ORDER BY {2}",
                                            "[crm].[ActivityAnalytic]",
                                            If(String.IsNullOrWhiteSpace(preFilter), String.Empty, String.Format("WHERE {0}", preFilter)),
                                            "ActivityNumber"
                                            )
                    ' The next line reads the table through Data, so a fresh empty view must be in
                    ' place before the reader is loaded.
                    LoadProperty(_DataProperty, New DataView(New DataTable))

                    ' OverwriteChanges sets both the current and the original row values from the
                    ' reader.
                    Data.Table.Load(cmd.ExecuteReader(), LoadOption.OverwriteChanges)
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
