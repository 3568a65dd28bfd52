Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Inventory.Transaction

    <Serializable()> _
    Public NotInheritable Class WorkOrderInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of WorkOrderInfoList, WorkOrderInfo)

#Region " Factory Methods "

#If Not Silverlight Then
        ''' <summary>
        ''' Factory Method to return ALL work order objects from database.
        ''' Obviously very careful usage of this function is expected as it may return big list.
        ''' </summary>
        ''' 
        Private Sub DataPortal_Fetch()

            ' The Nothing date never reaches the procedure, so both overloads return the same
            ' rows.
            DataPortal_Fetch(New SingleCriteria(Of WorkOrderInfoList, Date?)(Nothing))

        End Sub

        ''' <summary>
        ''' Factory Method to return work order objects from database.
        ''' </summary>
        ''' 
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of WorkOrderInfoList, Date?))

            ' The list is unlocked and change events are muted while loading; both are restored
            ' after the load.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[getWorkOrderHeadersForManufacturing]"


                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            ' Lines are not loaded here; each header loads them on first access to
                            ' Lines.
                            Me.Add(WorkOrderInfo.GetObject(edr))
                        End While
                    End Using

                End Using

            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End If

        Private Sub New()
        End Sub

#End Region

    End Class

End Namespace
