' Loads every row of the ProductLocationExport view into a read-only list of
' ProductLocationExportInfo objects, sorted by product code and then location code. The data
' portal calls DataPortal_Fetch on the client. It opens a Platform connection, runs one query and
' turns each reader row into a child object through ProductLocationExportInfo.GetObject. The list
' is unlocked while it fills and locked again afterwards.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Export
    ''' <summary>
    ''' ProductLocation Export Info list.
    ''' </summary>
    <Serializable()> _
    Public Class ProductLocationExportInfoList
      Inherits CalvefenReadOnlyListBase(Of ProductLocationExportInfoList, ProductLocationExportInfo)

#Region " Business Methods "

#End Region

#Region " Factory Methods "


#End Region

#Region " Constructor "

        ''' <summary>
        ''' The constructor is private, so instances are only made through the CSLA data portal,
        ''' which then calls DataPortal_Fetch.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' RunLocal makes the CSLA data portal run this fetch in the calling process instead of on
        ''' a remote application server.
        ''' </summary>
        <RunLocal()> _
        Private Sub DataPortal_Fetch()
           ' A read-only list rejects Add, so the lock is lifted while it fills, and change events
           ' are muted so no ListChanged event fires for each row.
           IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandTimeout = Database.DefaultReportCommandTimeOut

                    ' Rows come back ordered by ProductCode and then LocationCode, both ascending,
                    ' so (B,1),(A,2),(A,1) are read as (A,1),(A,2),(B,1).
                    cmd.CommandText = String.Format("SELECT * from {0} ORDER BY {1} , {2} ASC ", _
                                              "[ic].[ProductLocationExport]", _
                                        "ProductCode", _
                                        "LocationCode")
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            ' GetObject reads the row the reader is on now, so it must be called
                            ' only after Read has returned True.
                            Me.Add(ProductLocationExportInfo.GetObject(dr))
                        Loop
                    End Using
                End Using
            End Using

            ' Locking and event raising are turned back on only after the reader and the
            ' connection are closed, and only if no exception came first.
            IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
