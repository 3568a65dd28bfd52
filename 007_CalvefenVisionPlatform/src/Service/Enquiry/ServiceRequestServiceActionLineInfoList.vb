' Loads all service action lines for one service request within a date range into a read-only
' list. GetList hands the criteria to the CSLA data portal, which runs DataPortal_Fetch. That
' method calls a stored procedure and turns each returned row into a child through
' ServiceRequestServiceActionLineInfo.GetObject. If the procedure returns no rows, the list is
' empty.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Namespace Service.Enquiry
    <Serializable()> _
    Public NotInheritable Class ServiceRequestServiceActionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceRequestServiceActionLineInfoList, ServiceRequestServiceActionLineInfo)

#Region "Factory Methods"
        Friend Shared Function GetList(ByVal ServiceRequestId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As ServiceRequestServiceActionLineInfoList
            Return DataPortal.Fetch(Of ServiceRequestServiceActionLineInfoList)(New ServiceRequestTransactionViewCriteria(ServiceRequestId, StartDate, EndDate))
        End Function

        ''' <summary>
        ''' Private so that instances come only through GetList and the data portal.
        ''' </summary>
        Private Sub New()
            ' require use of factory method 
        End Sub
#End Region

#Region "Server Side Loading"
        Private Sub DataPortal_Fetch(ByVal criteria As ServiceRequestTransactionViewCriteria)
            ' The list is unlocked so Add works while loading. List-changed events are switched
            ' off so adding rows does not raise an event for each one.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceRequestServiceActionLineHistory]"
                    cmd.Parameters.AddWithValue("@ServiceRequestId", criteria.ServiceRequest)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' Each successful Read moves to the next row before GetObject reads it, giving
                    ' one child per row in the order the procedure returns them.
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While (edr.Read)
                            Add(ServiceRequestServiceActionLineInfo.GetObject(edr))
                        Loop
                    End Using
                End Using
            End Using

            ' The list is locked again and events are switched back on once every row is loaded.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub
#End Region

    End Class
End Namespace
