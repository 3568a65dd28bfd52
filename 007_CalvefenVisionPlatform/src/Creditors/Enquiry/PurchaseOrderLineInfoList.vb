Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Csla.Data
Imports System.Data.SqlClient

Namespace Creditors.Enquiry
    ''' <summary>
    ''' List of purchase order info objects
    ''' </summary>
    <Serializable()> _
    Public Class PurchaseOrderLineInfoList
        Inherits CalvefenReadOnlyListBase(Of PurchaseOrderLineInfoList, PurchaseOrderLineInfo)

#Region " Validation "

#End Region

#Region " Authorisation "

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The private constructor forces callers through GetList, so every instance is filled by
        ''' the data portal.
        ''' </summary>
        Private Sub New()
            ' require use of factory method.
        End Sub

        ''' <summary>
        ''' Returns the list of order info objects for the specified supplier for the specified date range.
        ''' </summary>
        ''' <param name="SupplierId">Supplier Id to retrieve orders for.</param>
        ''' <param name="StartDate">Start date to retrieve orders for.</param>
        ''' <param name="EndDate">End date to retrieve orders for.</param>
        ''' <returns>List of Purchase Order Info objects which have been dispatched to supplier in date range.</returns>
        Friend Shared Function GetList(ByVal SupplierId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As PurchaseOrderLineInfoList


            ' The criteria constructor takes start date, end date, then supplier id, which is a
            ' different order from this method's parameters.
            Return DataPortal.Fetch(Of PurchaseOrderLineInfoList)(New SupplierTransactionViewCriteria(StartDate, EndDate, SupplierId))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Called by the data portal for SupplierTransactionViewCriteria. The list is unlocked only
        ''' while it is being filled.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SupplierTransactionViewCriteria)

            ' The list must be writable for Add to work. ListChanged is held back so bound
            ' controls are not notified once per row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cn As ConnectionManager(Of SqlClient.SqlConnection) = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getSupplierOrderHistoryLines]"

                    cmd.Parameters.AddWithValue("@SupplierId", criteria.SupplierId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using sdr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While sdr.Read
                            ' Every row is built as a PurchaseOrder transaction whatever the
                            ' procedure returns. Rows keep the order the procedure returns them
                            ' in.
                            Me.Add(PurchaseTransactionLineInfo(Of PurchaseOrderLineInfo).GetObject(sdr, TransactionType.PurchaseOrder))
                        End While
                    End Using
                End Using
            End Using

            ' Relocks the list and turns notifications back on once all rows are added.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region


    End Class


End Namespace
