' Loads all service action lines for one service model within a date range into a read-only list.
' GetList wraps the three arguments in a criteria object for the data portal, which runs
' DataPortal_Fetch. That method calls a stored procedure and turns each returned row into a line
' through the line class's GetObject.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Service.Enquiry

    <Serializable()>
    Public NotInheritable Class ServiceModelServiceActionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceModelServiceActionLineInfoList, ServiceModelServiceActionLineInfo)


#Region " Constructors "

        ''' <summary>
        ''' Private, so instances come only from the data portal through GetList.
        ''' </summary>
        Private Sub New()

            MyBase.New()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The dates are passed to the stored procedure unchanged, which applies the range.
        ''' </summary>
        Friend Shared Function GetList(ServiceModelId As Integer, startDate As DateTime, endDate As DateTime) As ServiceModelServiceActionLineInfoList

            Return DataPortal.Fetch(Of ServiceModelServiceActionLineInfoList) _
            (New ServiceModelTransactionViewCriteria(ServiceModelId, startDate, endDate))
        End Function

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch(criteria As ServiceModelTransactionViewCriteria)

            ' The list is unlocked so Add can run, and change events are silenced while rows load.
            ' Both are restored after the connection closes.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceModelServiceActionLineHistory]"
                    cmd.Parameters.AddWithValue("@ServiceModelId", criteria.ServiceModelId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' Each Read moves to the next row before GetObject reads it. An empty result
                    ' leaves an empty list.
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(ServiceModelServiceActionLineInfo.GetObject(edr))
                        End While
                    End Using

                End Using
            End Using
            ' Locks the list again so callers receive it read-only.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub


#End Region

    End Class

End Namespace
