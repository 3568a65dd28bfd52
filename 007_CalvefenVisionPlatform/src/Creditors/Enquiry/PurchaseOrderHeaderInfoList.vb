' Fetches the purchase order headers for one supplier within a date range as a read-only list.
' GetList passes a SupplierTransactionViewCriteria to the CSLA data portal, which invokes
' DataPortal_Fetch. That method runs one stored procedure and builds one PurchaseOrderHeaderInfo
' per returned row, tagged as a PurchaseOrder transaction.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors.Enquiry
    <Serializable()> Public Class PurchaseOrderHeaderInfoList
        Inherits CalvefenReadOnlyListBase(Of PurchaseOrderHeaderInfoList, PurchaseOrderHeaderInfo)

        Private Sub New()
        End Sub

#Region "GetByTransactionType"
        Friend Shared Function GetList(supplierId As Integer, startDate As Date, endDate As Date) As PurchaseOrderHeaderInfoList
            Return DataPortal.Fetch(Of PurchaseOrderHeaderInfoList)(New SupplierTransactionViewCriteria(startDate, endDate, supplierId))
        End Function

        ''' <summary>
        ''' Editing is allowed and list-change events are muted only while rows are appended. Both
        ''' are switched back at the end, so the finished list is read-only.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SupplierTransactionViewCriteria)
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getSupplierOrderHistoryHeader]"

                    cmd.Parameters.AddWithValue("@SupplierId", criteria.SupplierId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Rows are added in the order the procedure returns them.
                        While edr.Read
                            Me.Add(PurchaseTransactionHeaderInfo(Of PurchaseOrderHeaderInfo).GetObject(edr, Enumerations.TransactionType.PurchaseOrder))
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
