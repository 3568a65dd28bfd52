' Fetches, through the CSLA data portal, the saved transaction lines recorded against one service
' model between two dates, and holds them as a read-only list. GetList wraps the model id and date
' range in a ServiceModelTransactionViewCriteria; the portal then runs DataPortal_Fetch, which
' calls a stored procedure and turns each returned row into a
' ServiceModelSavedTransactionLineInfo. ServiceModelSavedTransactionHistory.LineList calls GetList
' lazily and keeps the result until InvalidateData clears it.
Imports System
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service.Enquiry

    <Serializable()> _
    Public NotInheritable Class ServiceModelSavedTransactionLineInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of ServiceModelSavedTransactionLineInfoList, ServiceModelSavedTransactionLineInfo)

#Region "Constructors"

        ''' <summary>
        ''' Creates an instance of the object disallowing direct creation
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Friend, so only code in this assembly, such as the history object's LineList, can load
        ''' the list; the dates are passed through unchanged.
        ''' </summary>
        Friend Shared Function GetList(ByVal ServiceModelId As Integer, ByVal startDate As DateTime, ByVal endDate As DateTime) As ServiceModelSavedTransactionLineInfoList
            Return DataPortal.Fetch(Of ServiceModelSavedTransactionLineInfoList) _
            (New ServiceModelTransactionViewCriteria(ServiceModelId, startDate, endDate))
        End Function

#End Region


#Region "Data Access"

        ''' <summary>
        ''' Fills the list with the saved transaction lines that match the criteria.
        ''' </summary>
        ''' <param name="criteria">An object containing the criteria that determines which data to
        ''' retrieve.</param>
        Private Sub DataPortal_Fetch(ByVal criteria As ServiceModelTransactionViewCriteria)
            ' The list is read-only once built, so it is unlocked and change notifications are
            ' switched off while rows are added one by one.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cn As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[sv].[getServiceModelSavedTransactionLines]"
                    cm.Parameters.AddWithValue("@ServiceModelId", criteria.ServiceModelId)
                    cm.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cm.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    Using edr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        While edr.Read
                            Dim item As ServiceModelSavedTransactionLineInfo = ServiceModelSavedTransactionLineInfo.GetObject(edr)
                            Add(item)
                        End While
                    End Using
                End Using
            End Using
            ' Locks the list again and turns notifications back on only after every row has been
            ' added; an empty result leaves an empty, locked list.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region   'Data Access

    End Class

End Namespace
