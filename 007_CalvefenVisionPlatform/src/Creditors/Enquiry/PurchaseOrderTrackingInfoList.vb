' Builds the tracking list for one purchase order line. It runs [cr].[getPurchaseOrderTracking] on
' the platform connection and adds one PurchaseOrderTrackingInfo for each returned row. The list
' is unlocked and its change events are switched off while it fills, then it is locked again with
' events back on.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient

Namespace Creditors.Enquiry
    Public NotInheritable Class PurchaseOrderTrackingInfoList
        Inherits Calvefen.Vision.Platform.Viewer.Enquiry.OrderTrackingLineInfoList(Of PurchaseOrderTrackingInfoList, PurchaseOrderTrackingInfo)

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        Protected Friend Overrides Sub OnFetch(ByVal OrderId As Integer, ByVal OrderLineId As Integer)
            ' Add fails on a read-only list, so the lock is lifted for the load and restored at
            ' the end.
            Me.IsReadOnly = False
            ' With change events off, binding consumers are not notified once per added row.
            Me.RaiseListChangedEvents = False

            Using cn As ConnectionManager(Of SqlConnection) = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getPurchaseOrderTracking]"

                    cmd.Parameters.AddWithValue("@PurchaseOrderId", OrderId)
                    cmd.Parameters.AddWithValue("@PurchaseOrderLineId", OrderLineId)

                    Using sdr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' If the procedure returns no rows, the list stays empty. Otherwise rows
                        ' are added in the order the procedure returns them.
                        While sdr.Read
                            Me.Add(PurchaseOrderTrackingInfo.GetObject(sdr))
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
