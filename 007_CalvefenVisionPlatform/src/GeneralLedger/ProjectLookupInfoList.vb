Imports System
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient


Namespace GeneralLedger


    ''' <summary>
    ''' Read-only list of project lookup rows. Each fetch opens the list for adding, fills it from a
    ''' single query, then locks it again.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ProjectLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of ProjectLookupInfoList, ProjectLookupInfo)


#Region " Cache Properties "
        ''' <summary>
        ''' Supplies the base list class with the repository declared below, which is built with the
        ''' name "Project" and Nothing.
        ''' </summary>
        Friend Overrides ReadOnly Property CacheProperities() As CacheRepository
            Get
                Return _cacheProperties
            End Get
        End Property

        Private _cacheProperties As CacheRepository = New CacheRepository("Project", Nothing)

#End Region

#Region " Factory Methods "
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Returns the active projects left after removing every ProjectId that
        ''' [gl].[InvalidProjectHierarchy] yields for this pair of ids. The criteria object carries
        ''' both ids through the data portal to the fetch below.
        ''' </summary>
        Public Shared Function GetParentProjectList(ByVal projectId As Integer, ByVal parentProjectId As Integer) As ProjectLookupInfoList
            Return DataPortal.Fetch(Of ProjectLookupInfoList)(New Criteria(projectId, parentProjectId))
        End Function

        ''' <summary>
        ''' With no criteria, this delegates with a Nothing date, so no WHERE clause is added and
        ''' every project row is loaded, inactive ones included.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of ProjectLookupInfoList, Date?)(Nothing))
        End Sub

        ''' <summary>
        ''' A non-Nothing date limits the rows to those modified on or after it. With Nothing, all
        ''' rows come back, whatever their IsActive value.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ProjectLookupInfoList, Date?))

            ' The list must be writable before Add will work. List-change events are suppressed
            ' during the bulk load, and both settings are restored once the reader is exhausted.
            IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using CentralConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = CentralConnection.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' Selects exactly the four columns that ProjectLookupInfo.Child_Fetch reads.
                    ' The text ends in a space so that a WHERE clause can be appended directly.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} " & _
                                                    "FROM {4} ", _
                                                    "ProjectId", _
                                                    "Code", _
                                                    "Name", _
                                                    "IsActive", _
                                                    "[gl].[Project]", _
                                                    "LastModifiedOn")

                    If criteria.Value IsNot Nothing Then
                        ' The date goes in as a parameter, not as text, and the comparison is
                        ' inclusive, so a row modified exactly at that moment is still returned.
                        cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(ProjectLookupInfo.GetObject(dr))
                        End While
                    End Using

                End Using
            End Using
            IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

        ''' <summary>
        ''' Keeps only projects with IsActive = 1 that are not in the set returned by the function.
        ''' The IS NOT NULL filter is required because NOT IN against a set containing a NULL
        ''' matches no rows at all.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

            IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using CentralConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = CentralConnection.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' Placeholders {6} and {7} become the parameter names @ProjectId and
                    ' @ParentProjectId, so the function is called with the bound values added just
                    ' below.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} " & _
                                                    "  FROM {4} " & _
                                                    " WHERE {0} NOT IN (SELECT {0} FROM {5}({6},{7}) WHERE {0} IS NOT NULL) " & _
                                                    "   AND {3} = 1", _
                                                    "ProjectId", _
                                                    "Code", _
                                                    "Name", _
                                                    "IsActive", _
                                                    "[gl].[Project]", _
                                                    "[gl].[InvalidProjectHierarchy]", "@ProjectId", "@ParentProjectId")

                    cmd.Parameters.AddWithValue("@ProjectId", criteria.ProjectId)
                    cmd.Parameters.AddWithValue("@ParentProjectId", criteria.ParentProjectId)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(ProjectLookupInfo.GetObject(dr))
                        End While
                    End Using

                End Using
            End Using
            IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region
        ''' <summary>
        ''' Carries the two ids from GetParentProjectList to the criteria fetch. It is serializable
        ''' so it can travel through the data portal.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Inherits CriteriaBase

            Public ReadOnly Property ProjectId As Integer
            Public ReadOnly Property ParentProjectId As Integer

            Public Sub New(ByVal projectIdValue As Integer, ByVal parentProjectIdValue As Integer)
                Me.ProjectId = projectIdValue
                Me.ParentProjectId = parentProjectIdValue
            End Sub

        End Class

    End Class

End Namespace
