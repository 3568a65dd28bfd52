' Reads the whole supplier contact export view into a read-only list of SupplierContactExportInfo,
' with one item per row and no filtering or ordering. The data portal invokes the private
' DataPortal_Fetch, which opens a platform connection, runs the query and adds each row through
' GetObject.
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data


Namespace Export
    <Serializable()> _
    Public Class SupplierContactExportInfoList
        Inherits CalvefenReadOnlyListBase(Of SupplierContactExportInfoList, SupplierContactExportInfo)

#Region " Constructors "

        Private Sub New()

        End Sub

#End Region

#Region " Data Access "


        Private Sub DataPortal_Fetch()

            ' The list must be writable while items are added, and list-changed events are paused
            ' so listeners get no notice for each row. Both settings are restored only after the
            ' reader and connection are disposed.
            IsReadOnly = False
            RaiseListChangedEvents = False
            ' Get the connection manager from the current thread
            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                ' creates a command and assigns the current connection
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = System.Data.CommandType.Text
                    cmd.CommandTimeout = Database.DefaultReportCommandTimeOut
                    cmd.CommandText = String.Format("SELECT * from {0}", "[cr].[SupplierContactExport]")
                    Using safeDR As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While safeDR.Read
                            Me.Add(Export.SupplierContactExportInfo.GetObject(safeDR))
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
