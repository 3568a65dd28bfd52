Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors.Transaction

    ''' <summary>
    ''' The outstanding order lines behind one suggested order line, read with the suggestion's
    ''' history and forward-order dates.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class PurchaseOrderLineSuggestDetailInfoList
        Inherits CalvefenReadOnlyListBase(Of PurchaseOrderLineSuggestDetailInfoList, PurchaseOrderLineSuggestDetailInfo)

        Private Sub New()
            ' require use of factory method
        End Sub

        Friend Shared Function GetList(ByVal line As PurchaseOrderLineSuggest) As PurchaseOrderLineSuggestDetailInfoList
            Dim root As PurchaseOrderSuggest = line.RootParent
            Return DataPortal.FetchChild(Of PurchaseOrderLineSuggestDetailInfoList)(line.LocationId, line.ProductId,
                                                                                      root.TransactionHistoryStartDate, root.TransactionHistoryEndDate,
                                                                                      root.TransactionHistoryFrequencyInDays, root.OrderEntryForwardDate)
        End Function

        Private Sub Child_Fetch(ByVal locationId As Integer, ByVal productId As Integer, ByVal historyStartDate As Date, ByVal historyEndDate As Date,
                                ByVal historyFrequencyInDays As Integer, ByVal orderEntryForwardDate As Date)
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getPurchaseOrderSuggestLineDetails]"
                    cmd.Parameters.AddWithValue("@LocationId", locationId)
                    cmd.Parameters.AddWithValue("@ProductId", productId)
                    cmd.Parameters.AddWithValue("@TransactionHistoryStartDate", historyStartDate)
                    cmd.Parameters.AddWithValue("@TransactionHistoryEndDate", historyEndDate)
                    cmd.Parameters.AddWithValue("@TransactionHistoryFrequencyInDays", historyFrequencyInDays)
                    cmd.Parameters.AddWithValue("@OrderEntryForwardDate", orderEntryForwardDate)
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(PurchaseOrderLineSuggestDetailInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

    End Class

End Namespace
