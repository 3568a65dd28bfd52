' Editable business object for one row of [cm].[DocumentCategory], with Code, Description and
' Active as managed properties. DataPortal_Create gives a new object an id and sets Active to
' True. Fetch loads a row by DocumentCategoryId and throws if the row is missing. Insert and
' update share DoInsertUpdate, which runs the merge stored procedure inside a transaction scope,
' reads back the stored id and modification time, and writes an application log entry. Delete logs
' first and then runs the delete procedure.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation

Namespace Common
  <Serializable()> _
  Public NotInheritable Class DocumentCategory
    Inherits Core.CalvefenBusinessBase(Of DocumentCategory)
    Implements Core.ILockableObject

#Region "Properties "

    ''' <summary>
    ''' Read-only to callers; only LoadProperty in create, fetch and save sets it.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(Of Integer)(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    <Required()> _
    <StringLength(25)> _
    Public Property Code() As String
      Get
        Return GetProperty(_CodeProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_CodeProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    <Required()> _
    <StringLength(50)> _
    Public Property Description() As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_DescriptionProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public Property Active() As Boolean
      Get
        Return GetProperty(_ActiveProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_ActiveProperty, value)
      End Set
    End Property

#Region " ILockableObject Implementation "

    ''' <summary>
    ''' The ILookableObject members are private and forward to the public Description and Id, so the
    ''' interface sees the same values.
    ''' </summary>
    Private ReadOnly Property DescriptionI() As String Implements Core.ILockableObject.Description
      Get
        Return Me.Description
      End Get
    End Property

    Private ReadOnly Property IdI() As Integer Implements Core.ILockableObject.Id
      Get
        Return Me.Id
      End Get
    End Property
#End Region

#End Region

#Region "Methods"
    ''' <summary>
    ''' Adds no rule of its own; write access is decided by the base class.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ' Registers the shared NoDuplicatesAllowed rule on Code, giving it the table, the Code
      ' column and the key column DocumentCategoryId to check against.
      ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[cm].[DocumentCategory]", "Code", "DocumentCategoryId"))
    End Sub
#End Region

#Region "Constructors"
    Private Sub New()
      'Required for CSLA
    End Sub
#End Region

#Region "DataAccess - for the DataPortal"
    Protected Overrides Sub DataPortal_Create()
      ' The id comes from the base GetNextId before any row exists, and the merge procedure
      ' returns the stored id on save. New categories start active.
      LoadProperty(_IdProperty, Me.GetNextId())
      LoadProperty(_ActiveProperty, True)
      MyBase.DataPortal_Create()
    End Sub

    ''' <summary>
    ''' Reads the row whose DocumentCategoryId matches the criteria. The IsActive column feeds
    ''' Active, and the audit columns feed the base bookkeeping fields.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of DocumentCategory, Integer))
      Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cm = cn.Connection.CreateCommand()
          cm.CommandType = CommandType.Text
          cm.CommandText = String.Format("SELECT * " & vbCrLf & _
                                         "                             FROM {0} " & vbCrLf & _
                                         "                             WHERE {1} = @Id", "[cm].[DocumentCategory]", "DocumentCategoryId")

          cm.Parameters.AddWithValue("@Id", criteria.Value)

          Using edr As New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)
            With edr
              If .Read Then

                LoadProperty(_IdProperty, .GetInteger("DocumentCategoryId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                'Bookkeeping
                _CreatedBy = .GetString("CreatedBy")
                _CreationDateTime = .GetDateTime("CreatedOn")
                _LastModifiedBy = .GetString("LastModifiedBy")
                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
              Else
                ' An unknown id raises DoesNotExistException instead of leaving an empty object.
                Throw New Core.Exception.DoesNotExistException(GetType(DocumentCategory))
              End If
            End With
          End Using
        End Using
      End Using
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Insert()
      ' Insert and update both take the merge path. The transaction scope wraps the procedure call
      ' and the log entry.
      DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()
      DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of DocumentCategory, Integer))
      Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

        ' The log entry is written before the delete procedure runs, and it uses the id from the
        ' criteria rather than this object's state.
        Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), Core.Enumerations.ApplicationLogAction.Delete)

        Using cm = cn.Connection.CreateCommand()
          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = "[cm].[deleteDocumentCategory]"
          With cm
            .Parameters.AddWithValue("@DocumentCategoryId", criteria.Value)
            .ExecuteNonQuery()
          End With
        End Using
      End Using
    End Sub

    Private Sub DoInsertUpdate()
      Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        ' CanMakeRecordInactive is consulted only when an already saved category is being set
        ' inactive. New rows and active rows skip the check.
        If Not Me.IsNew AndAlso Not Me.Active Then Validation.InactiveDeleteRule.CanMakeRecordInactive(GetType(DocumentCategory), Me.Id, True)

        Using cm = cn.Connection.CreateCommand()
          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = "[cm].[mergeDocumentCategory]"
          With cm
            ' InputOutput lets the procedure replace the id that was sent. A new object sends its
            ' GetNextId value, and the stored id is read back after execution.
            Dim catIdParam As SqlClient.SqlParameter = .Parameters.AddWithValue("@DocumentCategoryId", Me.Id)
            catIdParam.Direction = ParameterDirection.InputOutput
            ' Now is only the value sent; the time the procedure returns is what lands in
            ' _LastModifiedDateTime.
            Dim lastModdedOnParam As SqlClient.SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", Now)
            lastModdedOnParam.Direction = ParameterDirection.InputOutput
            With .Parameters
              .AddWithValue("@Code", Code)
              .AddWithValue("@Description", Description)
              .AddWithValue("@IsActive", Active)
              .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
              .AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
            End With
            .ExecuteNonQuery()
            LoadProperty(_IdProperty, DirectCast(catIdParam.Value, Integer))

            _LastModifiedDateTime = DirectCast(lastModdedOnParam.Value, Date)
            _LastModifiedBy = Security.Principal.CurrentPrincipal().UserName

            ' IsNew is still set here, because nothing in this method clears it. A first save
            ' therefore also fills the creation fields with the same user and time.
            If Me.IsNew Then
              _CreationDateTime = _LastModifiedDateTime
              _CreatedBy = _LastModifiedBy
            End If

            ' The same IsNew test picks Create or Update as the logged action.
            Admin.ApplicationLog.WriteEntry(Me.Id, Me.GetType(), If(Me.IsNew, Core.Enumerations.ApplicationLogAction.Create, Core.Enumerations.ApplicationLogAction.Update))

          End With

        End Using
      End Using
    End Sub
#End Region

  End Class
End Namespace
