' Loads a read-only list of order lines for one service model within a date range. GetList wraps
' the model id and both dates in a criteria object and hands it to the CSLA data portal. The data
' portal then calls DataPortal_Fetch, which runs a stored procedure and turns each result row into
' an item through ServiceModelOrderLineInfo.GetObject.
Imports Csla
Imports Csla.Data


Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Service.Enquiry

    <Serializable()> _
    Public NotInheritable Class ServiceModelOrderLineInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceModelOrderLineInfoList, ServiceModelOrderLineInfo)

#Region " Business Methods "

#End Region

#Region " Shared Factory Methods "

        ''' <summary>
        ''' Private so instances come only from GetList through the data portal.
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation
        End Sub

        Friend Shared Function GetList(ServiceModelId As Integer, startDate As DateTime, endDate As DateTime) As ServiceModelOrderLineInfoList
            Return DataPortal.Fetch(Of ServiceModelOrderLineInfoList)(New ServiceModelTransactionViewCriteria(ServiceModelId, startDate, endDate))
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ServiceModelTransactionViewCriteria)
            ' The read-only base list refuses Add, so it is opened for the load and locked again
            ' at the end; muting ListChanged avoids one event per added row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using connection As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = connection.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceModelOrderHistory]"
                    cmd.Parameters.AddWithValue("@ServiceModelId", criteria.ServiceModelId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    ' Items keep the order the procedure returns; a result with no rows leaves an
                    ' empty, locked list.
                    Using edr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While edr.Read
                            Me.Add(ServiceModelOrderLineInfo.GetObject(edr))
                        Loop
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub


#End Region

    End Class

End Namespace
