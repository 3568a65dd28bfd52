' Loads read-only job template records from the [jc].[JobTemplate] table. JobTemplateInfoList runs
' a four-column SELECT on the Platform connection, narrowed to recently modified rows when a date
' is supplied. It hands each reader row to JobTemplateInfo.GetObject, which goes through
' DataPortal.FetchChild to Child_Fetch to copy the columns into private fields. The list is
' unlocked and its change events muted while rows are added, then both are switched back on.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace JobCosting

#Region "JobTemplateInfo"

    <Serializable()>
    Public NotInheritable Class JobTemplateInfo
        Inherits CalvefenReadOnlyBase(Of JobTemplateInfo)

#Region "Business Properties & Methods"

        Private _Id As Int32
        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return _Id
            End Get
        End Property

        Private _code As String
        Public ReadOnly Property Code() As String
            Get
                Return _code
            End Get
        End Property

        Private _description As String
        Public ReadOnly Property Description() As String
            Get
                Return _description
            End Get
        End Property

        Private _isActive As Boolean
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return _isActive
            End Get
        End Property

#End Region

#Region "Business Methods"

        Private Sub New()
        End Sub

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' The reader must already be positioned on a row. The list's While dr.Read loop guarantees
        ''' this, and nothing here advances the cursor.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As JobTemplateInfo
            Return DataPortal.FetchChild(Of JobTemplateInfo)(dr)
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' The column names must match those in the SELECT built by JobTemplateInfoList, or the
        ''' reader lookups fail.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("JobTemplateId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _isActive = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

#End Region

#Region "JobTemplateInfoList"

    <Serializable()>
    Public NotInheritable Class JobTemplateInfoList
        Inherits CalvefenReadOnlyListBase(Of JobTemplateInfoList, JobTemplateInfo)


#Region "Constructor"
        Private Sub New()
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' A Nothing date means no WHERE clause is added, so this overload returns every template.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of JobTemplateInfoList, Date?)(Nothing))
        End Sub

        ''' <summary>
        ''' When the criteria holds a date, only rows whose LastModifiedOn is on or after it are
        ''' returned. For example, passing yesterday's date returns just the templates modified
        ''' since then.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of JobTemplateInfoList, Date?))
            ' The list is unlocked so Add is accepted, and its events are muted so binders get no
            ' event per row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT {0},{1},{2},{3} FROM {4} ", "JobTemplateId", "Code", "Description", "IsActive", "[jc].[JobTemplate]")
                    'Check if we only want to Fetch records modified after the LastRetrieval Date.

                    If criteria.Value.HasValue Then
                        ' The date is sent as a parameter rather than written into the text, and
                        ' the clause follows the trailing space of the FROM part.
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(JobTemplateInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' The list is locked again only after the connection and reader are disposed, so
            ' callers receive a list they cannot add to.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub
#End Region

    End Class

#End Region

End Namespace
