' Fetches the delivery lines recorded against one service item between a start and end date.
' GetList packs the id and dates into a ServiceItemTransactionViewCriteria, and DataPortal_Fetch
' passes them to a stored procedure and adds one ServiceItemDeliveryLineInfo per returned row, in
' the order the procedure returns them.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Service.Enquiry

    <Serializable>
    Public NotInheritable Class ServiceItemDeliveryLineInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceItemDeliveryLineInfoList, ServiceItemDeliveryLineInfo)

        Private Sub New()

        End Sub

        ''' <summary>
        ''' Friend; ServiceItemDeliveryHistory.LineList calls this with its own Id, StartDate and
        ''' EndDate.
        ''' </summary>
        Friend Shared Function GetList(ServiceItemId As Integer, startDate As Date, endDate As Date) As ServiceItemDeliveryLineInfoList
            Return DataPortal.Fetch(Of ServiceItemDeliveryLineInfoList)(New ServiceItemTransactionViewCriteria(ServiceItemId, startDate, endDate))
        End Function

        Private Sub DataPortal_Fetch(criteria As ServiceItemTransactionViewCriteria)
            ' The list must be writable for Add to succeed, and events stay off so bound views are
            ' not refreshed per row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using Ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = Ctx.Connection.CreateCommand()
                    cmd.CommandType = System.Data.CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceItemDeliveryHistory]"
                    cmd.Parameters.AddWithValue("@ServiceItemId", criteria.ServiceItemId)
                    ' Both dates are sent unchanged, so how the range boundaries are treated is
                    ' decided by the procedure.
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using edr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While edr.Read
                            Me.Add(ServiceItemDeliveryLineInfo.GetObject(edr))
                        Loop
                    End Using
                End Using
            End Using

            ' Locked again and events restored only after the reader and connection are disposed.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

    End Class

End Namespace
