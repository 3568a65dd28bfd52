' Loads every row of the ProductSupplierExport view into a read-only list of
' ProductSupplierExportInfo objects, ordered by product code and then supplier code. The data
' portal calls DataPortal_Fetch locally. It runs one query on the Platform connection and passes
' the reader to ProductSupplierExportInfo.GetObject once per row.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Export

    <Serializable()> _
    Public Class ProductSupplierExportInfoList
        Inherits CalvefenReadOnlyListBase(Of ProductSupplierExportInfoList, ProductSupplierExportInfo)

#Region " Business Methods "

#End Region

#Region " Factory Methods "


#End Region

#Region " Constructor "

        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' RunLocal keeps the fetch in the calling process, and the private constructor means only
        ''' the data portal creates the list.
        ''' </summary>
        <RunLocal()> _
        Private Sub DataPortal_Fetch()
            ' The list is unlocked so Add is allowed, and per-item change events are muted until
            ' filling ends.
            IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandTimeout = Database.DefaultReportCommandTimeOut

                    ' The line break and spaces only lay out the SQL text. The sort is
                    ' ProductCode, then SupplierCode, both ascending.
                    cmd.CommandText = String.Format("SELECT * from {0} " & vbCrLf & _
                                  "                              ORDER BY {1} , {2} ASC ", _
                                          "[ic].[ProductSupplierExport]", _
                                        "ProductCode", _
                                        "SupplierCode")

                    ' Each pass of Read moves to the next row before GetObject copies it, so each
                    ' row gives exactly one list item, in query order.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            Me.Add(ProductSupplierExportInfo.GetObject(dr))
                        Loop
                    End Using
                End Using
            End Using

            ' The list is locked and events are restored only after a fetch that runs to the end
            ' without an exception.
            IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
