' Builds a read-only list of saved transaction lines for one service request and date range.
' GetList wraps its arguments in a ServiceRequestTransactionViewCriteria and passes it through the
' CSLA data portal to DataPortal_Fetch. That method runs a stored procedure and adds one child per
' returned row.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Service.Enquiry

    <Serializable()>
    Public NotInheritable Class ServiceRequestSavedTransactionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceRequestSavedTransactionLineInfoList, ServiceRequestSavedTransactionLineInfo)

#Region " Common Factory Methods "

        Private Sub New()

        End Sub

#End Region

#Region " Synchronous Factory Methods "

        Friend Shared Function GetList(ServiceRequest As Integer, StartDate As Date, EndDate As Date) As ServiceRequestSavedTransactionLineInfoList

            Return DataPortal.Fetch(Of ServiceRequestSavedTransactionLineInfoList)(New ServiceRequestTransactionViewCriteria(ServiceRequest, StartDate, EndDate))

        End Function

#End Region

#Region " Data Access Portal "

        Private Overloads Sub DataPortal_Fetch(criteria As ServiceRequestTransactionViewCriteria)

            ' While rows are added, the list is opened for writing and change notifications are
            ' paused; both are restored at the end. A result with no rows leaves an empty list.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using dcm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = dcm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceRequestSavedTransactionLines]"

                    cmd.Parameters.AddWithValue("@ServiceRequestId", criteria.ServiceRequest)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' Nested Using blocks close the reader, then the command, then the connection
                    ' manager when the loop ends.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())

                        While dr.Read

                            ' Each row's TransactionType is read here and passed to GetObject
                            ' along with the reader positioned on that row.
                            Add(ServiceRequestSavedTransactionLineInfo.GetObject(dr, dr.GetEnum(Of TransactionType)("TransactionType")))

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
