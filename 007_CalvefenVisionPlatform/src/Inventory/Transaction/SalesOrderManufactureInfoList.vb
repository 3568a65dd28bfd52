' Loads the read-only list of sales order headers for manufacturing by running a stored procedure
' with no parameters. Each returned row becomes a SalesOrderManufactureInfo through GetObject.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory.Transaction

    <Serializable()> _
    Public NotInheritable Class SalesOrderManufactureInfoList
        Inherits CalvefenReadOnlyListBase(Of SalesOrderManufactureInfoList, SalesOrderManufactureInfo)

#Region " Constructors "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' A fetch with no criteria hands on a null date criteria; the date is never sent to the
        ''' procedure.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            Me.DataPortal_Fetch(New SingleCriteria(Of SalesOrderManufactureInfoList, Date?)(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of SalesOrderManufactureInfoList, Date?))
            ' The list is made writable so rows can be added, then locked again and list-changed
            ' events are turned back on once loading ends.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[getSalesOrderHeadersForManufacturing]"

                    Using edr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(SalesOrderManufactureInfo.GetObject(edr))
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
