Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Data.Constants

Namespace Security

  ''' <summary>
  ''' What one user may do with one business object, joined over all of the user's roles.
  ''' </summary>
  <Serializable()> _
  Public Class ActionRightInfo
    Inherits CalvefenReadOnlyBase(Of ActionRightInfo)

    Private _Id As Integer
    Private _ObjectFullName As String
    Private _Module As String
    Private _Feature As String
    Private _CanAdd As Boolean
    Private _CanEdit As Boolean
    Private _CanDelete As Boolean
    Private _CanAccessView As Boolean

    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property ObjectFullName() As String
      Get
        Return _ObjectFullName
      End Get
    End Property

    Public ReadOnly Property [Module]() As String
      Get
        Return _Module
      End Get
    End Property

    Public ReadOnly Property Feature() As String
      Get
        Return _Feature
      End Get
    End Property

    Public ReadOnly Property CanAdd() As Boolean
      Get
        Return _CanAdd
      End Get
    End Property

    Public ReadOnly Property CanEdit() As Boolean
      Get
        Return _CanEdit
      End Get
    End Property

    Public ReadOnly Property CanDelete() As Boolean
      Get
        Return _CanDelete
      End Get
    End Property

    Public ReadOnly Property CanAccessView() As Boolean
      Get
        Return _CanAccessView
      End Get
    End Property

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ActionRightInfo
      Return DataPortal.Fetch(Of ActionRightInfo)(dr)
    End Function

    Private Sub New()
    End Sub

    Private Sub DataPortal_Fetch(ByVal dr As ExtendedSafeDataReader)
      With dr
        _Id = .GetInteger(ADM.TABLES.ACTION_RIGHT.FIELDS.ACTION_RIGHT_ID)
        _ObjectFullName = .GetString(ADM.TABLES.ACTION_RIGHT.FIELDS.BUSINESS_OBJECT_FULL_NAME)
        _Module = .GetString(ADM.TABLES.ACTION_RIGHT.FIELDS.MODULE)
        _Feature = .GetString(ADM.TABLES.ACTION_RIGHT.FIELDS.DESCRIPTION)
        _CanAdd = .GetBoolean(ADM.TABLES.ACTION_RIGHT.FIELDS.CAN_ADD)
        _CanEdit = .GetBoolean(ADM.TABLES.ACTION_RIGHT.FIELDS.CAN_EDIT)
        _CanDelete = .GetBoolean(ADM.TABLES.ACTION_RIGHT.FIELDS.CAN_DELETE)
        _CanAccessView = .GetBoolean(ADM.TABLES.ACTION_RIGHT.FIELDS.CAN_ACCESS)
      End With
    End Sub

  End Class

  ''' <summary>
  ''' The action rights of one user, read once by the principal to answer its privilege checks.
  ''' </summary>
  <Serializable()> _
  Public Class ActionRightInfoList
    Inherits CalvefenReadOnlyListBase(Of ActionRightInfoList, ActionRightInfo)

    ''' <summary>
    ''' No access check: the principal asks for this list while answering access checks.
    ''' </summary>
    Friend Shared Function GetUserRights(ByVal UserId As Integer) As ActionRightInfoList
      Return DataPortal.Fetch(Of ActionRightInfoList)(New SingleCriteria(Of ActionRightInfoList, Integer)(UserId))
    End Function

    Private Sub New()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ActionRightInfoList, Integer))
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = ADM.STORED_PROCS.GET_USER_ACTION_RIGHTS.ROUTINE_NAME
          cmd.Parameters.AddWithValue(ADM.STORED_PROCS.GET_USER_ACTION_RIGHTS.PARAMETERS.USER_ID, criteria.Value)
          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            While dr.Read
              Me.Add(ActionRightInfo.GetObject(dr))
            End While
          End Using
        End Using
      End Using

      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

  End Class

End Namespace
