' Loads the purchase delivery and return lines for one supplier and date range into a single
' read-only list. GetList hands the criteria to the CSLA data portal, which calls
' DataPortal_Fetch. That method runs two stored procedures on one command and turns each row into
' a PurchaseDeliveryLineInfo tagged with its transaction type.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors.Enquiry
    <Serializable()> Public Class PurchaseDeliveryLineInfoList
        Inherits CalvefenReadOnlyListBase(Of PurchaseDeliveryLineInfoList, PurchaseDeliveryLineInfo)

        Private Sub New()
        End Sub

#Region "GetByTransactionType"
        Friend Shared Function GetList(SupplierId As Integer, StartDate As Date, EndDate As Date) As PurchaseDeliveryLineInfoList
            Return DataPortal.Fetch(Of PurchaseDeliveryLineInfoList)(New SupplierTransactionViewCriteria(StartDate, EndDate, SupplierId))
        End Function

        ''' <summary>
        ''' The list is unlocked and list-change notifications are muted while rows are added. Both
        ''' are restored at the end, so callers receive a read-only list that raised no per-row
        ''' events while it was filled.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SupplierTransactionViewCriteria)
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getSupplierDeliveryHistoryLines]"

                    cmd.Parameters.AddWithValue("@SupplierId", criteria.SupplierId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(PurchaseTransactionLineInfo(Of PurchaseDeliveryLineInfo).GetObject(edr, Enumerations.TransactionType.PurchaseDelivery))
                        End While
                    End Using

                    ' The same command is reused, so the three parameters added above stay
                    ' attached and the return procedure gets the same supplier and dates. The
                    ' first reader has already been disposed, so the connection is free for this
                    ' second ExecuteReader. All return rows follow all delivery rows in the list.
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getSupplierReturnHistoryLines]"

                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(PurchaseTransactionLineInfo(Of PurchaseDeliveryLineInfo).GetObject(edr, Enumerations.TransactionType.PurchaseReturn))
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
