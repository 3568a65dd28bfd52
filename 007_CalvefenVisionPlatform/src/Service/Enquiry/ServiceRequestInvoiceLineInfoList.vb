' Builds a read-only list of the invoice and credit lines tied to one service request within a
' date range. GetList wraps the request id and the two dates in a criteria object and hands it to
' the data portal, which calls DataPortal_Fetch. That method runs one stored procedure and walks
' its four result sets in a fixed order. It builds each row through
' ServiceRequestInvoiceLineInfo.GetObject, passing the transaction type that matches the set.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Service.Enquiry

    <Serializable()> _
    Public NotInheritable Class ServiceRequestInvoiceLineInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceRequestInvoiceLineInfoList, ServiceRequestInvoiceLineInfo)

        ''' <summary>
        ''' Private so callers must go through GetList and the data portal rather than creating an
        ''' empty list directly.
        ''' </summary>
        Private Sub New()
            ' Require use of factory method
        End Sub

        Friend Shared Function GetList(serviceRequestId As Integer, startDate As Date, endDate As Date) As ServiceRequestInvoiceLineInfoList
            Return DataPortal.Fetch(Of ServiceRequestInvoiceLineInfoList)(New ServiceRequestTransactionViewCriteria(serviceRequestId, startDate, endDate))
        End Function

        Private Overloads Sub DataPortal_Fetch(criteria As ServiceRequestTransactionViewCriteria)
            ' The list is unlocked and its change events muted only while rows are added; both are
            ' restored once the reader is finished.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceRequestInvoiceLines]"

                    cmd.Parameters.AddWithValue("@ServiceRequestId", criteria.ServiceRequest)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While (dr.Read)
                            Add(ServiceRequestInvoiceLineInfo.GetObject(dr, Enumerations.TransactionType.PurchaseInvoice))
                        End While

                        ' Result sets must arrive as purchase invoices, purchase credits, sales
                        ' invoices, then sales credits; if the procedure changes that order, rows
                        ' are tagged with the wrong transaction type.
                        dr.NextResult()
                        While (dr.Read)
                            Add(ServiceRequestInvoiceLineInfo.GetObject(dr, Enumerations.TransactionType.PurchaseCredit))
                        End While

                        dr.NextResult()
                        While (dr.Read)
                            Add(ServiceRequestInvoiceLineInfo.GetObject(dr, Enumerations.TransactionType.SalesInvoice))
                        End While

                        dr.NextResult()
                        While (dr.Read)
                            Add(ServiceRequestInvoiceLineInfo.GetObject(dr, Enumerations.TransactionType.SalesCredit))
                        End While

                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

    End Class


End Namespace
