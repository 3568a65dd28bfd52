' Builds a read-only list of purchase and sales order lines for one service request within a date
' range. GetList wraps the id and dates in a criteria object for the data portal, which calls
' DataPortal_Fetch. That method runs a single stored procedure and reads its two result sets,
' passing each row to ServiceRequestOrderLineInfo.GetObject with the order type of its set.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Service.Enquiry

    <Serializable()> _
    Public NotInheritable Class ServiceRequestOrderLineInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceRequestOrderLineInfoList, ServiceRequestOrderLineInfo)

        ''' <summary>
        ''' Private so the list can only be built through GetList.
        ''' </summary>
        Private Sub New()
            ' Require use of factory method
        End Sub

        Friend Shared Function GetList(serviceRequestId As Integer, startDate As Date, endDate As Date) As ServiceRequestOrderLineInfoList
            Return DataPortal.Fetch(Of ServiceRequestOrderLineInfoList)(New ServiceRequestTransactionViewCriteria(serviceRequestId, startDate, endDate))
        End Function

        Private Overloads Sub DataPortal_Fetch(criteria As ServiceRequestTransactionViewCriteria)
            ' Unlocked with events muted only during loading; both are reset once all rows are in.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceRequestOrderLines]"

                    cmd.Parameters.AddWithValue("@ServiceRequestId", criteria.ServiceRequest)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While (dr.Read)
                            Add(ServiceRequestOrderLineInfo.GetObject(dr, Enumerations.TransactionType.PurchaseOrder))
                        End While

                        ' The second result set must hold sales order lines; GetObject reads sales
                        ' column names such as SalesOrderId for it, so a reordered procedure would
                        ' break the mapping.
                        dr.NextResult()
                        While (dr.Read)
                            Add(ServiceRequestOrderLineInfo.GetObject(dr, Enumerations.TransactionType.SalesOrder))
                        End While

                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

    End Class


End Namespace
