Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Namespace GeneralLedger

  ''' <summary>
  ''' Read-only object representing the details of a project, with its custom fields.
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class ProjectInfo
    Inherits CalvefenReadOnlyBase(Of ProjectInfo)
    Implements IExtendedPropertyInfoList

    Private _Id As Integer
    Private _Code As String
    Private _Description As String
    Private _Active As Boolean
    Private _extendedProperties As CustomFields(Of ProjectInfo)

    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property Code() As String
      Get
        Return _Code
      End Get
    End Property

    Public ReadOnly Property Description() As String
      Get
        Return _Description
      End Get
    End Property

    Public ReadOnly Property Active() As Boolean
      Get
        Return _Active
      End Get
    End Property

    Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
      Get
        Return Me._extendedProperties
      End Get
    End Property

    Private Sub New()
    End Sub

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProjectInfo
      Return DataPortal.FetchChild(Of ProjectInfo)(dr)
    End Function

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      With edr
        _Id = .GetInteger("ProjectId")
        _Code = .GetString("Code")
        _Description = .GetString("Description")
        _Active = .GetBoolean("IsActive")
        ' Custom field values are read from the same row using _Id, so _Id is set first.
        If Enquiry.ExtendedPropertyInfoList.CanAccess Then
          Me._extendedProperties = DataPortal.FetchChild(Of CustomFields(Of ProjectInfo))(_Id, edr)
        End If
      End With
    End Sub

  End Class

  ''' <summary>
  ''' Read only list of all of the projects defined in the system.
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class ProjectInfoList
    Inherits CalvefenReadOnlyListBase(Of ProjectInfoList, ProjectInfo)
    Implements IExtendedPropertyInfoList

    Private _ExtendedProperties As ICustomFields

    Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
      Get
        Return Me._ExtendedProperties
      End Get
    End Property

    Private Sub New()
    End Sub

    Private Sub DataPortal_Fetch()
      DataPortal_Fetch(New SingleCriteria(Of ProjectInfoList, Nullable(Of DateTime))(Nothing))
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ProjectInfoList, Nullable(Of DateTime)))
      Me.IsReadOnly = False
      Me.RaiseListChangedEvents = False
      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using command As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
          command.CommandType = CommandType.StoredProcedure
          command.CommandText = Core.Data.Constants.GL.STORED_PROCS.GET_PROJECT_INFO.ROUTINE_NAME
          command.CommandTimeout = Database.DefaultExtendedCommandTimeOut
          If criteria.Value.HasValue Then
            command.Parameters.AddWithValue(Core.Data.Constants.GL.STORED_PROCS.GET_PROJECT_INFO.PARAMETERS.LAST_RETRIEVAL_DATE, criteria.Value)
          End If
          Using dr As New ExtendedSafeDataReader(command.ExecuteReader)
            ' The first result set holds the custom field definitions, the second the projects.
            CustomFields(Of ProjectInfo).InitFields(GetType(Project).Name, dr)
            If Enquiry.ExtendedPropertyInfoList.CanAccess Then
              Me._ExtendedProperties = DataPortal.FetchChild(Of CustomFields(Of ProjectInfo))()
            End If
            dr.NextResult()
            While dr.Read
              Me.Add(ProjectInfo.GetObject(dr))
            End While
          End Using
        End Using
      End Using
      Me.IsReadOnly = True
      Me.RaiseListChangedEvents = True
    End Sub

  End Class
End Namespace
