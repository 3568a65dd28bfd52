' Job group lookup entries, and a read-only list that loads them. Each entry exposes id, code,
' description and active flag through ILookupInfo and IWebLookupInfo. The list runs one query on
' [jc].[JobGroup], either for all rows or only rows modified on or after a date, and turns each
' row into an entry through the child data portal. While filling, the list is unlocked and its
' change events are off, and both are restored afterwards.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting

    <Serializable()>
    Public NotInheritable Class JobGroupLookupInfo
        Inherits CalvefenReadOnlyBase(Of JobGroupLookupInfo)
        Implements ILookupInfo, Core.IWebLookupInfo

#Region " Properties & Methods "

        Private _Id As Integer
        ''' <summary>
        ''' One property meets the Id member of both interfaces; Code and Description do the same.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, IWebLookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Private _code As String
        Public ReadOnly Property Code() As String Implements ILookupInfo.Code, IWebLookupInfo.Code
            Get
                Return _code
            End Get
        End Property

        Private _description As String
        Public ReadOnly Property Description() As String Implements ILookupInfo.Description, IWebLookupInfo.Description
            Get
                Return _description
            End Get
        End Property

        Private _isActive As Boolean
        ''' <summary>
        ''' Active maps only to IWebLookupInfo, since ILookupInfo is not given an active member
        ''' here.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
            Get
                Return _isActive
            End Get
        End Property

#End Region
#Region "Factory Methods"

        Private Sub New()
            ' Prevent direct creation 
        End Sub

        ''' <summary>
        ''' Friend, so entries are built only from inside the assembly, with the reader already on
        ''' the current row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As JobGroupLookupInfo
            Return DataPortal.FetchChild(Of JobGroupLookupInfo)(dr)
        End Function
#End Region

#Region "Data Access"

#Region "Fetch"

        ''' <summary>
        ''' The IsActive column feeds _isActive; the other three columns map to fields of the same
        ''' meaning.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As Core.Data.ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("JobGroupId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _isActive = .GetBoolean("IsActive")
            End With


        End Sub


#End Region


#End Region

    End Class

    <Serializable()>
    Public NotInheritable Class JobGroupLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of JobGroupLookupInfoList, JobGroupLookupInfo)

#Region "Factory Methods"

        Private Sub New()
            ' Prevent direct creation 
        End Sub


#End Region
#Region "Data Access"

#Region "Fetch"

        ''' <summary>
        ''' With no date given, the query gets no WHERE clause and returns every job group.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of JobGroupLookupInfoList, System.Nullable(Of Date))(Nothing))
        End Sub
        ''' <summary>
        ''' Fetches the job groups for the lookup list.
        ''' </summary>
        ''' <param name="criteria">Timestamp data will be retrieved from</param>
        ''' <remarks>Returns records modified on or after given timestamp value.</remarks>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of JobGroupLookupInfoList, System.Nullable(Of Date)))

            ' Adding is refused while the list is read-only, so it is unlocked and events are off
            ' until filling ends.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.Text
                        ' Only the four columns a lookup entry reads are selected.
                        .CommandText =
                            String.Format("SELECT {0},{1},{2},{3} FROM {4}",
                                          "JobGroupId", "Code", "Description",
                                          "IsActive", "[jc].[JobGroup]")

                        ' A date appends the LastModifiedOn filter and is passed as a parameter,
                        ' not placed in the SQL text.
                        If criteria.Value.HasValue Then
                            .CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                            .Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                        End If
                        Using dr As New Core.Data.ExtendedSafeDataReader(.ExecuteReader)
                            While dr.Read
                                Me.Add(JobGroupLookupInfo.GetObject(dr))

                            End While
                        End Using
                    End With
                End Using
            End Using

            ' Locks the list again and turns notifications back on once every row is added.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

#End Region

    End Class
End Namespace
