' Builds a read-only list of the stages attached to one job with a single join query, adding one
' JobStageDetailInfo per row.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace JobCosting

<Serializable()>
Public NotInheritable Class JobStageDetailInfoList
    Inherits Core.CalvefenReadOnlyListBase(Of JobStageDetailInfoList, JobStageDetailInfo)

#Region " Contructors "
    Public Sub New()
        ' required by MobileFormatter
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Child fetch, meant to be called while a parent object is being fetched.
    ''' </summary>
    Friend Shared Function GetList(ByVal JobId As Integer) As JobStageDetailInfoList
        Return DataPortal.FetchChild(Of JobStageDetailInfoList)(JobId)
    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal JobId As Integer)

        ' Unlocks the list for adding and mutes change notifications while it is filled. Both are
        ' restored after the reader closes.
        IsReadOnly = False
        RaiseListChangedEvents = False

        Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.Text
                    ' The query expands to SELECT * FROM [jc].[Stage] S INNER JOIN [jc].[JobStage]
                    ' JS ON S.StageId = JS.StageId AND JS.JobId = @JobId. Because the join is
                    ' inner, the job filter inside ON limits the rows just as a WHERE clause
                    ' would.
                    .CommandText = String.Format("SELECT * FROM {0} S " & _
                                                 "INNER JOIN {1} JS ON S.{3} = JS.{2} AND JS.{4} = @JobId", _
                                                 "[jc].[Stage]", _
                                                 "[jc].[JobStage]", _
                                                 "StageId", _
                                                 "StageId", _
                                                 "JobId")

                    .Parameters.AddWithValue("@JobId", JobId)

                    Using dr As New ExtendedSafeDataReader(.ExecuteReader)
                        ' One item is added per row, so a job with no stages gives an empty list.
                        While dr.Read
                            Me.Add(JobStageDetailInfo.GetObject(dr))
                        End While
                    End Using
                End With
            End Using
        End Using

        IsReadOnly = True
        RaiseListChangedEvents = True

    End Sub

#End Region

End Class
End Namespace
