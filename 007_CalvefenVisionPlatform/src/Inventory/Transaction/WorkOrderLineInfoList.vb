' Read-only list of work order lines, filled by one of two Child_Fetch overloads. One reads from a
' reader already positioned on the lines result set. The other runs the lines procedure itself and
' skips its header result set. The CSLA child data portal picks the overload by argument count and
' types. Either way, each line gets the order's customer id and status. While the list fills it is
' unlocked and change events are off, and afterwards it is locked again.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Inventory.Transaction


    <Serializable()> _
    Public NotInheritable Class WorkOrderLineInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of WorkOrderLineInfoList, WorkOrderLineInfo)

#Region " Factory Methods "


        ''' <summary>
        ''' Factory Method for work order lines  
        ''' </summary>
        Friend Shared Function GetList(ByVal ManufactureOrderId As Integer, ByVal CustomerId As Integer, ByVal ManufactureStatusId As ManufactureWorkOrderStatus, ByVal TransactionTypeId As TransactionType) As WorkOrderLineInfoList

            ' Four arguments select the overload that opens its own connection and queries the
            ' database.
            Return DataPortal.FetchChild(Of WorkOrderLineInfoList)(ManufactureOrderId, CustomerId, ManufactureStatusId, TransactionTypeId)

        End Function

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader, ByVal CustomerId As Integer, ByVal ManufactureStatusId As ManufactureWorkOrderStatus, ByVal TransactionTypeId As TransactionType) As WorkOrderLineInfoList


            ' The three arguments select the reader overload, so TransactionTypeId is not passed
            ' on. The reader must already be past the header result set.
            Return DataPortal.FetchChild(Of WorkOrderLineInfoList)(edr, CustomerId, ManufactureStatusId)

        End Function

        Private Shared Function GetList() As WorkOrderLineInfoList
            Return Nothing
        End Function


        Private Sub New()
            ' require use of GetList
        End Sub

        ''' <summary>
        ''' Reads until the current result set is exhausted.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal CustomerId As Integer, ByVal ManufactureStatusId As ManufactureWorkOrderStatus)

            ' IsReadOnly is lifted so Add is allowed, and events are off so adding rows raises no
            ' per-row notifications.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            With edr

                While .Read
                    Me.Add(WorkOrderLineInfo.GetObject(edr, CustomerId, ManufactureStatusId))
                End While


            End With

            ' Re-locks the list and turns change notifications back on once filling ends.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub


        Private Sub Child_Fetch(ByVal ManufactureTransactionId As Integer, ByVal CustomerId As Integer, ByVal ManufactureStatusId As ManufactureWorkOrderStatus, ByVal TransactionTypeId As TransactionType)

            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[getWorkOrderLinesForManufacturing]"
                    cmd.Parameters.AddWithValue("@ManufactureTransactionId", ManufactureTransactionId)
                    cmd.Parameters.AddWithValue("@TransactionTypeId", TransactionTypeId)


                    ' The procedure returns the header first. NextResult skips it unread, so only
                    ' line rows are added, whether or not a header row came back.
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        'Details

                        edr.NextResult()

                        While edr.Read

                            ' Every line receives the same customer id and status, taken from the
                            ' header that requested them.
                            Me.Add(WorkOrderLineInfo.GetObject(edr, CustomerId, ManufactureStatusId))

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
