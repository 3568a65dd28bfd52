' Loads the service action headers recorded against one service model within a date range, as a
' read-only list built through the CSLA data portal. GetList packs the model id and dates into a
' ServiceModelTransactionViewCriteria, and DataPortal_Fetch passes those three values to a stored
' procedure and adds one ServiceModelServiceActionHeaderInfo per returned row, in the order the
' procedure returns them. ServiceModelServiceActionHistory.HeaderList calls GetList on first
' access and keeps the result until InvalidateData sets it back to Nothing.
Imports System
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service.Enquiry

    <Serializable()> _
    Public Class ServiceModelServiceActionHeaderInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of ServiceModelServiceActionHeaderInfoList, ServiceModelServiceActionHeaderInfo)

#Region "Constructors"

        ''' <summary>
        ''' Creates and instance of the object disallowing direct creation
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Uses the same criteria type as ServiceModelSavedTransactionLineInfoList; only the stored
        ''' procedure run in DataPortal_Fetch tells the two fetches apart.
        ''' </summary>
        Friend Shared Function GetList(ByVal ServiceModelId As Integer, ByVal StartDate As DateTime, ByVal EndDate As DateTime) As ServiceModelServiceActionHeaderInfoList
            Return DataPortal.Fetch(Of ServiceModelServiceActionHeaderInfoList) _
            (New ServiceModelTransactionViewCriteria(ServiceModelId, StartDate, EndDate))
        End Function


#End Region

#Region "Data Access"

        ''' <summary>
        ''' Fills the list with the service action headers that match the criteria.
        ''' </summary>
        ''' <param name="criteria">An object containing the criteria that determines which data to
        ''' retrieve.</param>
        Private Sub DataPortal_Fetch(ByVal criteria As ServiceModelTransactionViewCriteria)
            ' Unlocks the read-only list and suppresses ListChanged events so that adding many
            ' rows does not raise one event per item.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cn As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[sv].[getServiceModelServiceActionHeaderHistory]"
                    cm.Parameters.AddWithValue("@ServiceModelId", criteria.ServiceModelId)
                    cm.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cm.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    Using edr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        While edr.Read
                            Dim item As ServiceModelServiceActionHeaderInfo = ServiceModelServiceActionHeaderInfo.GetObject(edr)
                            Add(item)
                        End While
                    End Using
                End Using
            End Using
            ' Restores the read-only state and event raising once the reader is exhausted, so
            ' callers only ever see the finished list.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region   'Data Access

    End Class

End Namespace
