' Serves as the generic base for read-only lists of purchase order processing rows. A derived list
' calls Fetch with its filter flags, and Fetch runs a stored procedure and adds one
' PurchaseOrderProcessingInfo per result row. The self-referencing type parameter L lets the CSLA
' base work with the concrete derived list type.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors.Transaction

<Serializable()> _
Public MustInherit Class PurchaseOrderProcessingInfoListBase(Of L As PurchaseOrderProcessingInfoListBase(Of L))
Inherits Core.CalvefenReadOnlyListBase(Of L, PurchaseOrderProcessingInfo)

    Protected Sub New()

    End Sub

    ''' <summary>
    ''' Saved is both sent to the procedure and stamped on every row, so a fetch with Saved True
    ''' makes CanDeliver and CanInvoice False for all rows.
    ''' </summary>
    Protected Sub Fetch(ByVal InvoicedNotDelivered As Boolean, ByVal DeliveredNotInvoiced As Boolean, ByVal Saved As Boolean)

        ' Flushing the Cache here causes a complete refresh of all Detail Objects
        ' This is required as it is possible to add items that do not currently reside 
        ' within the Cache
        Core.DetailInfoCache.GetCache.Flush()

        ' The list is unlocked and change notifications are paused while it fills. Both are
        ' restored once the reader is exhausted.
        IsReadOnly = False
        RaiseListChangedEvents = False

        Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()

                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[cr].[getPurchaseOrdersForProcessing]"
                cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut

                cmd.Parameters.AddWithValue("@DeliveredNotInvoiced", DeliveredNotInvoiced)
                cmd.Parameters.AddWithValue("@InvoicedNotDelivered", InvoicedNotDelivered)
                cmd.Parameters.AddWithValue("@Saved", Saved)

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    Do While dr.Read
                        ' The reader's current row is passed on together with the same Saved flag
                        ' for every row.
                        Me.Add(PurchaseOrderProcessingInfo.GetObject(dr, Saved))
                    Loop
                End Using

            End Using
        End Using

        IsReadOnly = True
        RaiseListChangedEvents = True

    End Sub

End Class

End Namespace
