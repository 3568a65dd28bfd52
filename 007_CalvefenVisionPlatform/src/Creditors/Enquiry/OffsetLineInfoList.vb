' Loads the read-only list of offset lines for one transaction. GetList wraps the transaction id
' in a single-value criteria and passes it to the CSLA data portal, which calls the private
' DataPortal_Fetch. That method runs one stored procedure and adds one child object per returned
' row. The list is unlocked, with change events muted, only while it is being filled.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors.Enquiry

    <Serializable()> _
    Public Class OffsetLineInfoList
        Inherits CalvefenReadOnlyListBase(Of OffsetLineInfoList, OffsetLineInfo)

#Region " Constructors & Factory Methods "

        ''' <summary>
        ''' Private so that instances come only from GetList through the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Business Methods "

        ''' <summary> 
        ''' Gets the Offset Info for a specific transaction.
        ''' </summary> 
        ''' <returns>An OffsetLineInfoList object.</returns>
        ''' <param name="Id">The transaction id.</param>
        Friend Shared Function GetList(ByVal Id As Integer) As OffsetLineInfoList
            Return DataPortal.Fetch(Of OffsetLineInfoList)(New SingleCriteria(Of OffsetLineInfoList, Integer)(Id))
        End Function

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of OffsetLineInfoList, Integer))


            ' The list is normally locked, so it has to be opened here for Add to work; it is
            ' locked again once every row is loaded.
            IsReadOnly = False
            ' Stops a ListChanged event from being raised for each row added during the load.
            RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getOffsetLines]"

                    cmd.Parameters.AddWithValue("@TransactionId", criteria.Value)

                    Using edr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' A transaction with no offset rows yields an empty list rather than
                        ' Nothing.
                        While edr.Read
                            Me.Add(OffsetLineInfo.GetObject(edr))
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
