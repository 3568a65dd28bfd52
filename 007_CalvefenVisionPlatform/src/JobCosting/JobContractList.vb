' Holds the editable JobContract children of one Job and loads and saves them together. GetList
' either creates an empty list or fetches the job's rows sorted by start date and then end date.
' AddNewCore lets bound grids add rows. On save, Child_Update passes the owning Job's Id down as
' the parentId that each JobContract writes as JobId.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting
    <Serializable()> _
    Public NotInheritable Class JobContractList
        Inherits CalvefenBusinessListBase(Of JobContractList, JobContract)

#Region " Properties "

        Friend ReadOnly Property RootParent As Job
            Get
                ' Returns Nothing when the list's parent is not a Job.
                Return TryCast(Parent, Job)
            End Get
        End Property

#End Region

#Region " Interface Implementations "

        Protected Overrides Function AddNewCore() As Object
            ' New rows get the defaults from JobContract.Child_Create: a new Id and a one-year
            ' span from the system date.
            Dim C As JobContract = JobContract.GetObject
            Me.Add(C)
            Return C
        End Function

#End Region

#Region " Constructor "

        Private Sub New()
            ' Require Factory methods.
        End Sub

#End Region

#Region " DataPortal "

        Friend Shared Function GetList(ByVal JobId As Integer) As JobContractList
            ' A JobId below 1, such as 0 for a job that has not been saved, has no stored rows, so
            ' an empty list is created instead of running a query.
            If JobId < 1 Then
                Return DataPortal.CreateChild(Of JobContractList)()
            Else
                Return DataPortal.FetchChild(Of JobContractList)(JobId)
            End If
        End Function

        Friend Shared Function NewList() As JobContractList
            Return DataPortal.CreateChild(Of JobContractList)()
        End Function

        Private Sub Child_Create()
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Fetch(ByVal JobId As Integer)
            Using Cmd As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using SqlComm As SqlClient.SqlCommand = Cmd.Connection.CreateCommand
                    SqlComm.CommandType = CommandType.Text
                    SqlComm.CommandText = String.Format("SELECT * " & vbCrLf & _
                                                        "                              FROM {0} " & vbCrLf & _
                                                        "                              WHERE {1} = @Id " & vbCrLf & _
                                                        "                              ORDER BY {2} ASC, " & vbCrLf & _
                                                        "                                       {3} ASC", "[jc].[JobContract]", "JobId", "StartDate", "EndDate")
                    SqlComm.Parameters.AddWithValue("@Id", JobId)

                    Using DR As New ExtendedSafeDataReader(SqlComm.ExecuteReader)
                        While DR.Read
                            Add(JobContract.GetObject(DR))
                        End While
                    End Using
                End Using
            End Using
        End Sub

        Protected Overrides Sub Child_Update(ByVal ParamArray parameters() As Object)
            ' parameters(0) must be the owning Job, or DirectCast throws. Its Id is what each
            ' child receives as parentId.
            MyBase.Child_Update(DirectCast(parameters(0), Job).Id)
        End Sub

#End Region

    End Class

End Namespace
