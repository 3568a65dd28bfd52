' Read-only lookup lists that load job-costing cost categories, jobs and job templates, using the
' CSLA data portal. Each list's DataPortal_Fetch opens a platform connection, runs a SELECT and
' builds one child object per row through that child's GetObject factory. The child's Child_Fetch
' then reads named columns from the reader. The cost-category and job lists also accept an
' optional date, so only rows changed on or after it are loaded.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Cache

Namespace Reporting.JobCosting

#Region "Cost Category"
''' <summary>
''' Holds CostCategoryLookupInfo children. Its private constructor means instances come only through
''' the data portal.
''' </summary>
<Serializable()> _
Public NotInheritable Class CostCategoryLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of CostCategoryLookupInfoList, CostCategoryLookupInfo)

    Private Sub New()
        ' require use of factory
    End Sub    
    
    ''' <summary>
    ''' Fetching without criteria passes a null date, which the overload below treats as a full load
    ''' with no WHERE clause.
    ''' </summary>
    Private Sub DataPortal_Fetch()
        Me.DataPortal_Fetch(New SingleCriteria(Of CostCategoryLookupInfoList, Nullable(Of DateTime))(Nothing))
    End Sub

    ''' <summary>
    ''' The list is unlocked so Add works, and change events are turned off so binding does not
    ''' react to each row added.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CostCategoryLookupInfoList, Nullable(Of DateTime)))
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' SELECT * returns every column, so CostCategoryLookupInfo.GetObject picks the
                ' columns it needs by name.
                cmd.CommandText = String.Format("SELECT * FROM {0} ", "[jc].[CostCategory]")
                ' With a date, only rows whose LastModifiedOn is on or after it are loaded,
                ' because the comparison is >=.
                If criteria.Value.HasValue Then
                    cmd.CommandText += String.Format(" WHERE {0} >= {1}", "LastModifiedOn", "@LastModifiedOn")
                    cmd.Parameters.AddWithValue("@LastModifiedOn", criteria.Value)
                End If
                Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    While dr.Read
                        Me.Add(CostCategoryLookupInfo.GetObject(dr))
                    End While
                End Using
            End Using
        End Using
        ' The list is locked again and events restored only after the reader and connection are
        ' disposed, so consumers see the list complete and read-only.
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

End Class
#End Region

''' <summary>
''' One job row shaped for checked combo editors through IComboCheckedList. Values are set once in
''' Child_Fetch and only exposed through read-only properties.
''' </summary>
<Serializable()> _
Public NotInheritable Class JobLookupInfo
    Inherits CalvefenReadOnlyBase(Of JobLookupInfo)
    Implements IComboCheckedList

    Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
        Get
            Return _Id
        End Get
    End Property
    Private _Id As Integer

    Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
        Get
            Return _code
        End Get
    End Property
    Private _code As String

    Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
        Get
            Return _Description
        End Get
    End Property
    Private _Description As String


    Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
        Get
            Return _isActive
        End Get
    End Property
    Private _isActive As Boolean

    Private Sub New()
        ' require use of factory methods
    End Sub


    ''' <summary>
    ''' DataPortal.FetchChild creates the instance through the private constructor and calls
    ''' Child_Fetch with the same reader, positioned on the current row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As JobLookupInfo
        Return DataPortal.FetchChild(Of JobLookupInfo)(dr)
    End Function

    ''' <summary>
    ''' The column names read here must match the SELECT in JobLookupInfoList, which selects exactly
    ''' these four.
    ''' </summary>
    Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
        With dr
            _Id = .GetInteger("JobId")
            _code = .GetString("Code")
            _Description = .GetString("Description")
            _isActive = .GetBoolean("IsActive")
        End With
    End Sub


End Class

<Serializable()> _
Public NotInheritable Class JobLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of JobLookupInfoList, JobLookupInfo)

    Private Sub New()
        ' require use of factory
    End Sub


    ''' <summary>
    ''' Each list instance gets its own CacheRepository, keyed "Job", which the overriding
    ''' CacheProperities property exposes.
    ''' </summary>
    Private _cacheProperties As CacheRepository = New CacheRepository("Job", Nothing)
    Friend Overrides ReadOnly Property CacheProperities As CacheRepository
        Get
            Return Me._cacheProperties
        End Get
    End Property

    Private Sub DataPortal_Fetch()
        Me.DataPortal_Fetch(New SingleCriteria(Of JobLookupInfoList, Nullable(Of DateTime))(Nothing))
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of JobLookupInfoList, Nullable(Of DateTime)))
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4}", "JobId", "Code", "Description", "IsActive", "[jc].[Job]")

                If criteria.Value.HasValue Then
                    cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    While dr.Read
                        Me.Add(JobLookupInfo.GetObject(dr))
                    End While
                End Using
            End Using
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

End Class


''' <summary>
''' Job template row with the same shape as JobLookupInfo, but its id comes from the JobTemplateId
''' column.
''' </summary>
<Serializable()> _
Public NotInheritable Class JobTemplateLookupInfo
    Inherits CalvefenReadOnlyBase(Of JobTemplateLookupInfo)
    Implements IComboCheckedList

    Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
        Get
            Return _Id
        End Get
    End Property
    Private _Id As Integer

    Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
        Get
            Return _code
        End Get
    End Property
    Private _code As String

    Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
        Get
            Return _description
        End Get
    End Property
    Private _description As String

    Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
        Get
            Return _isActive
        End Get
    End Property
    Private _isActive As Boolean

    Private Sub New()
        ' require use of factory methods
    End Sub


    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As JobTemplateLookupInfo
        Return (DataPortal.FetchChild(Of JobTemplateLookupInfo)(dr))
    End Function

    Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
        With dr
            _Id = .GetInteger("JobTemplateId")
            _code = .GetString("Code")
            _description = .GetString("Description")
            _isActive = .GetBoolean("IsActive")
        End With        
    End Sub


End Class

''' <summary>
''' Job templates have only a full fetch with no date overload, so every call reloads the whole
''' [jc].[JobTemplate] table.
''' </summary>
<Serializable()> _
Public NotInheritable Class JobTemplateLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of JobTemplateLookupInfoList, JobTemplateLookupInfo)

    Private Sub New()
        ' require use of factory
    End Sub

    Private Sub DataPortal_Fetch()
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' The four selected columns are exactly the ones JobTemplateLookupInfo.Child_Fetch
                ' reads by name.
                cmd.CommandText = String.Format("SELECT {0},{1},{2},{3} FROM {4}", _
                 "JobTemplateId", "Code", "Description", "IsActive", "[jc].[JobTemplate]")

                Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    While dr.Read
                        Me.Add(JobTemplateLookupInfo.GetObject(dr))
                    End While
                End Using
            End Using
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

End Class


End Namespace
