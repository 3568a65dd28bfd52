' Loads the contract rows of one job as a read-only list of JobContractDetailInfo objects. The
' only way in is GetList, which runs Child_Fetch through the data portal. Child_Fetch selects
' every JobContract row for the given JobId with no sort order and adds one info object per row.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting
    <Serializable()> _
    Public NotInheritable Class JobContractDetailInfoList
        Inherits CalvefenReadOnlyListBase(Of JobContractDetailInfoList, JobContractDetailInfo)

#Region "Constructors"

        Public Sub New()
        End Sub

#End Region

#Region "Child Data Portal"

        Friend Shared Function GetList(ByVal JobId As Integer) As JobContractDetailInfoList
            Return DataPortal.FetchChild(Of JobContractDetailInfoList)(JobId)
        End Function

        Private Sub Child_Fetch(ByVal JobId As Integer)
            ' The list is made writable and list-change events are turned off only while it is
            ' filled. Both settings are restored at the end so consumers see a read-only list and
            ' get no event for each row added.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using CMD As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using sqlComm As SqlClient.SqlCommand = CMD.Connection.CreateCommand
                    sqlComm.CommandType = CommandType.Text
                    sqlComm.CommandText = String.Format("SELECT * " & vbCrLf & _
                                                        "                              FROM {0} " & vbCrLf & _
                                                        "                              WHERE {1} = @Id", "[jc].[JobContract]", "JobId")
                    sqlComm.Parameters.AddWithValue("@Id", JobId)

                    Using dr As New ExtendedSafeDataReader(sqlComm.ExecuteReader)
                        While dr.Read
                            Me.Add(JobContractDetailInfo.GetObject(dr))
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
