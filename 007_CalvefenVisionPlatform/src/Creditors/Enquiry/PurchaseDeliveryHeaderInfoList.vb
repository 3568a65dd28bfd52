' Gathers one supplier's delivery and return headers for a date range into a single read-only
' list. GetList packs the supplier id and dates into a SupplierTransactionViewCriteria and sends
' it through the data portal. DataPortal_Fetch then runs two stored procedures on one command and
' appends rows from both. Each row becomes a PurchaseDeliveryHeaderInfo tagged with its
' transaction type, which decides the columns it reads and the sign of its total.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors.Enquiry

    <Serializable()> _
    Public Class PurchaseDeliveryHeaderInfoList
        Inherits CalvefenReadOnlyListBase(Of PurchaseDeliveryHeaderInfoList, PurchaseDeliveryHeaderInfo)

#Region " Constructors & Factory Methods "

        Private Sub New()
        End Sub

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' The criteria constructor takes start date, end date and then supplier id, which is not
        ''' the parameter order of this method.
        ''' </summary>
        Friend Shared Function GetList(ByVal SupplierId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As PurchaseDeliveryHeaderInfoList
            Return DataPortal.Fetch(Of PurchaseDeliveryHeaderInfoList)(New SupplierTransactionViewCriteria(StartDate, EndDate, SupplierId))

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Retrieves the filtered list of Purchase Delivery header Info objects.
        ''' </summary>
        ''' <param name="criteria">The selection parameters.</param>
        Private Sub DataPortal_Fetch(ByVal criteria As SupplierTransactionViewCriteria)
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getSupplierDeliveryHistoryHeader]"
                    ' These three parameters are added only once and stay on the command for the
                    ' second procedure below.
                    cmd.Parameters.AddWithValue("@SupplierId", criteria.SupplierId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' This reader has to be disposed before the next ExecuteReader, because a
                    ' SqlConnection without multiple active result sets allows only one open
                    ' reader at a time.
                    Using safeReader As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While safeReader.Read
                            Me.Add(PurchaseDeliveryHeaderInfo.GetObject(safeReader, Enumerations.TransactionType.PurchaseDelivery))
                        End While
                    End Using

                    'Now load the supplier returns history
                    cmd.CommandType = CommandType.StoredProcedure
                    ' Only the command text changes, so the return procedure gets the same
                    ' supplier and date filter. Return rows are appended after all delivery rows,
                    ' and the list is not re-sorted.
                    cmd.CommandText = "[cr].[getSupplierReturnHistoryHeader]"

                    Using edr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(PurchaseDeliveryHeaderInfo.GetObject(edr, Enumerations.TransactionType.PurchaseReturn))
                        End While
                    End Using
                End Using
            End Using

            ' The list is relocked, with change events restored, only after both result sets are
            ' loaded.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
