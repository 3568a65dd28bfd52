' Loads the contract rows for one service model into a read-only list of
' ServiceModelContractDetailInfo items, one item per row of [sv].[ServiceModelContract] whose
' ServiceModelId matches. GetList hands the id to Child_Fetch, which runs the query and builds
' each item from the reader's current row.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Service

    ''' <summary>
    ''' Read Only Child List Service Model Contract Read Only
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceModelContractDetailInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceModelContractDetailInfoList, ServiceModelContractDetailInfo)

#Region " Constructor "

        Public Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetList(ByVal ServiceModelId As Integer) As ServiceModelContractDetailInfoList
            Return DataPortal.FetchChild(Of ServiceModelContractDetailInfoList)(ServiceModelId)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal ServiceModelId As Integer)

            ' Unlocks the list so Add works and silences change notifications during the load.
            ' Both are restored after the reader closes, so callers get a locked list and no
            ' per-row events.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = _
                            String.Format("SELECT * " & vbNewLine & _
                                          "                              FROM {0} " & vbNewLine & _
                                          "                              WHERE {1} = @Id", _
                                          "[sv].[ServiceModelContract]", _
                                          "ServiceModelId")
                    ' The id goes in as a parameter, and only the constant table and column names
                    ' are formatted into the text. An id with no matching rows gives an empty
                    ' list.
                    cmd.Parameters.AddWithValue("@Id", ServiceModelId)

                    Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(ServiceModelContractDetailInfo.GetObject(dr))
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
