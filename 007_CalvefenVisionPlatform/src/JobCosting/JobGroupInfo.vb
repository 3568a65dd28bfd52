' Read-only job group summaries, and a list that loads them in one query on [jc].[JobGroup]. The
' query returns every row, or only rows modified on or after a given date. Each row becomes a
' JobGroupInfo through the child data portal, which copies id, code, description and active flag
' from the shared reader. While filling, the list is unlocked and its change events are off, and
' both are restored afterwards.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting

    <Serializable()>
    Public NotInheritable Class JobGroupInfo
        Inherits CalvefenReadOnlyBase(Of JobGroupInfo)

#Region " Properties & Methods "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Private _active As Boolean
        Public ReadOnly Property Active() As Boolean
            Get
                Return _active
            End Get
        End Property

#End Region

#Region "Factory Methods"

        Private Sub New()
            ' Prevent direct creation 
        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly, such as the list fetch, builds items; the reader
        ''' must already be on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As JobGroupInfo
            Return DataPortal.FetchChild(Of JobGroupInfo)(dr)
        End Function
#End Region


#Region "Data Access"
#Region "Fetch"

        ''' <summary>
        ''' Reads only four columns, so the account id columns in the list query's select are
        ''' ignored here.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As Core.Data.ExtendedSafeDataReader)

            With dr
                _Id = .GetInteger("JobGroupId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _active = .GetBoolean("IsActive")
            End With


        End Sub


#End Region
#End Region
#Region "Child Data Access"
#Region "Fetch"


#End Region
#End Region

    End Class

    <Serializable()>
    Public NotInheritable Class JobGroupInfoList
        Inherits CalvefenReadOnlyListBase(Of JobGroupInfoList, JobGroupInfo)

#Region "Factory Methods"

        Private Sub New()
            ' Prevent direct creation 
        End Sub
#End Region


#Region "Data Access"

#Region "Fetch"


        ''' <summary>
        ''' The parameterless fetch passes no date, so no WHERE clause is added and every job group
        ''' is returned.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of JobGroupInfoList, System.Nullable(Of Date))(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of JobGroupInfoList, System.Nullable(Of Date)))

            ' The list is unlocked because adding to a read-only list is refused, and change
            ' events are off so bound consumers do not react to each row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText =
                            String.Format("SELECT {0},{1},{2},{3},{4},{5},{6},{7} FROM {8} ",
                                          "JobGroupId", "Code", "Description", "IsActive",
                                          "SalesAccountId", "PurchasesAccountId",
                                          "ClosingWIPAccountId", "BalanceSheetWIPAccountId", "[jc].[JobGroup]")

                        ' A date appends a filter on LastModifiedOn, so a caller can re-fetch only
                        ' rows changed on or after its last retrieval.
                        If criteria.Value.HasValue Then
                            .CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                            .Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                        End If
                        Using dr As New Core.Data.ExtendedSafeDataReader(.ExecuteReader)
                            While dr.Read
                                Me.Add(JobGroupInfo.GetObject(dr))

                            End While
                        End Using
                    End With
                End Using
            End Using

            ' Locks the list again and re-enables change notifications once all rows are added.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub


#End Region


#End Region

    End Class
End Namespace
