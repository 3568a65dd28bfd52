Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting

    ''' <summary>
    ''' Read-only template row used for lookups. Active reflects the IsActive column.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class JobEstimateTemplateLookupInfo
        Inherits CalvefenReadOnlyBase(Of JobEstimateTemplateLookupInfo)
        Implements IWebLookupInfo

#Region " Business Methods "

        Private _Id As Integer
        ''' <summary>
        ''' The same property overrides the base Id and satisfies IWebLookupInfo.Id, so both see the
        ''' row's JobTemplateId.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements IWebLookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code() As String Implements IWebLookupInfo.Code
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String Implements IWebLookupInfo.Description
            Get
                Return _Description
            End Get
        End Property

        ''' <summary>
        ''' Starts False and is replaced in Child_Fetch by the row's IsActive value, which Active
        ''' then reports.
        ''' </summary>
        Private _IsActive As Boolean = False
        Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
            Get
                Return _IsActive
            End Get
        End Property

#End Region

#Region " Private consructors/factory methods "

        ''' <summary>
        ''' The constructor is private, so instances come only from GetObject. There the data portal
        ''' creates the object and calls Child_Fetch with the reader.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' The list calls this once per row. The reader must already sit on a row, after Read
        ''' returned True, because Child_Fetch reads that row's columns.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As JobEstimateTemplateLookupInfo

            Return DataPortal.FetchChild(Of JobEstimateTemplateLookupInfo)(edr)

        End Function

#End Region

#Region " Private Methods "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' Column names must match those selected in JobEstimateTemplateLookupInfoList.
            _Id = edr.GetInteger("JobTemplateId")
            _Code = edr.GetString("Code")
            _Description = edr.GetString("Description")
            _IsActive = edr.GetBoolean("IsActive")

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' A read-only collection of template lookup rows, filled from the Platform connection.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class JobEstimateTemplateLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of JobEstimateTemplateLookupInfoList, JobEstimateTemplateLookupInfo)

#Region " Private Consructors / Factory Methods "

        Private Sub New()

        End Sub


        ''' <summary>
        ''' Loads every template, active or not; callers filter on Active.
        ''' </summary>
        Private Sub DataPortal_Fetch()

            ' The list is opened for Add and change events are silenced while rows load, then both
            ' are restored after the loop.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            'Populate the list
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' The format arguments are fixed literals, so the query is always SELECT
                    ' JobTemplateId,Code,Description,IsActive FROM [jc].[JobTemplate]. It has no
                    ' WHERE or ORDER BY, so item order is whatever the database returns.
                    cmd.CommandText = String.Format("SELECT {0},{1},{2},{3} FROM {4}", "JobTemplateId", "Code", "Description", "IsActive", "[jc].[JobTemplate]")
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While edr.Read
                            ' Each row read becomes one item, so three table rows give a
                            ' three-item list and an empty table gives an empty list.
                            Me.Add(JobEstimateTemplateLookupInfo.GetObject(edr))
                        Loop
                    End Using
                End Using

            End Using

            ' Locks the list again so callers cannot add or remove items after loading.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
