' Shared loading for the sales-order processing lists. The generic parameter L is the concrete
' list type, and Fetch fills it with SalesOrderProcessingInfo items from the
' [dr].[getSalesOrdersForProcessing] procedure, filtered by three flags.
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Debtors.Transaction

#Region " Wrapper Classes "

    <Serializable()> Public MustInherit Class SalesOrderProcessingInfoListBase(Of L As SalesOrderProcessingInfoListBase(Of L))
        Inherits CalvefenReadOnlyListBase(Of L, SalesOrderProcessingInfo)

#Region " Factory Methods "

        Protected Sub New()
        End Sub

#End Region

#Region " Data Access "


    Protected Overloads Sub Fetch(InvoicedNotDelivered As Boolean, DeliveredNotInvoiced As Boolean, Saved As Boolean)
            ' Cached detail records are discarded first, so detail lookups made after the fetch
            ' reload current data.
            DetailInfoCache.GetCache.Flush()
            ' The list is unlocked and its change notifications are suppressed while items are
            ' added; both are restored at the end.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[dr].[getSalesOrdersForProcessing]"
                        .CommandTimeout = Database.DefaultExtendedCommandTimeOut
                        .Parameters.AddWithValue("@DeliveredNotInvoiced", DeliveredNotInvoiced)
                        .Parameters.AddWithValue("@InvoicedNotDelivered", InvoicedNotDelivered)
                        ' The flag values are sent exactly as given, and the procedure decides how
                        ' they combine.
                        .Parameters.AddWithValue("@Saved", Saved)

                        Using edr As New ExtendedSafeDataReader(.ExecuteReader)
                            While edr.Read
                                ' Each row becomes one item, and the Saved flag is passed along to
                                ' it.
                                Me.Add(SalesOrderProcessingInfo.GetObject(edr, Saved))
                            End While
                        End Using
                    End With
                End Using
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

#End Region

End Namespace
