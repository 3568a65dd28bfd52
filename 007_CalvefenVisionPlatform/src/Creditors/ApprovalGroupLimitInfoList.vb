' Loads a read-only list of the limit records that belong to one approval group. GetList wraps the
' group id in a SingleCriteria and hands it to the child data portal, which calls Child_Fetch.
' Child_Fetch queries the ApprovalGroupLimit table for that group in ascending Limit order and
' turns each row into an ApprovalGroupLimitDetailInfo. The list is unlocked only while it is being
' filled and is locked again afterwards.
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors

    ''' <summary>
    ''' Represents a read only list of ApprovalGroupLimitDetailInfo
    ''' </summary>
    <Serializable()> _
    Public Class ApprovalGroupLimitInfoList
        Inherits CalvefenReadOnlyListBase(Of ApprovalGroupLimitInfoList, ApprovalGroupLimitDetailInfo)


#Region " Foundation "

        ''' <summary>
        ''' Private, so instances come only through GetList and the data portal.
        ''' </summary>
        Private Sub New()

            MyBase.New()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Creates a ApprovalGroupLimitInfoList object list of the ApprovalGroupLimit objects of an approval group
        ''' </summary>
        Friend Shared Function GetList(ByVal groupId As Integer) As ApprovalGroupLimitInfoList

            Return DataPortal.FetchChild(Of ApprovalGroupLimitInfoList)(New SingleCriteria(Of ApprovalGroupLimitInfoList, Integer)(groupId))

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads the ApprovalGroupLimitDetailInfo objects from the database
        ''' </summary>
        Private Sub Child_Fetch(ByVal criteria As SingleCriteria(Of ApprovalGroupLimitInfoList, Integer))

            ' Add fails on a read-only list, so the lock is lifted for the load; suppressing
            ' change events avoids one notification per row.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    ' ROW_NUMBER uses the same Limit order as the final ORDER BY, so SortOrder
                    ' matches the row order; limits 500 and 100 come back as 100 with SortOrder 1,
                    ' then 500 with SortOrder 2.
                    cmd.CommandText = String.Format("SELECT ROW_NUMBER() OVER(ORDER BY {0}) AS SortOrder, * FROM {1} 
										WHERE {2} = @ApprovalGroupId 
										ORDER BY {3}", "Limit", "[cr].[ApprovalGroupLimit]", "ApprovalGroupId", "Limit")

                    cmd.Parameters.AddWithValue("@ApprovalGroupId ", criteria.Value)

                    Using reader As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While reader.Read()
                            Me.Add(ApprovalGroupLimitDetailInfo.GetObject(reader))
                        End While
                    End Using
                End Using
            End Using

            ' Relocked and events restored so callers cannot change the list once it is loaded.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
