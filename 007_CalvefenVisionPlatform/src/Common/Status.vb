Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation

Namespace Common

    ''' <summary>
    ''' A status that jobs, case files, activities and service requests can take, and whether it counts as open.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class Status
        Inherits CalvefenBusinessBase(Of Status)

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        <Required(), StringLength(25)>
        Public Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <Required(), StringLength(50)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _OpenStatusProperty As PropertyInfo(Of OpenStatus) = RegisterProperty(Of OpenStatus)(Function(c) c.OpenStatus)
        Public Property OpenStatus As OpenStatus
            Get
                Return GetProperty(_OpenStatusProperty)
            End Get
            Set(ByVal value As OpenStatus)
                SetProperty(_OpenStatusProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _JobActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.JobActive)
        Public Property JobActive As Boolean
            Get
                Return GetProperty(_JobActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_JobActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CaseFileActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CaseFileActive)
        Public Property CaseFileActive As Boolean
            Get
                Return GetProperty(_CaseFileActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CaseFileActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ActivityActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ActivityActive)
        Public Property ActivityActive As Boolean
            Get
                Return GetProperty(_ActivityActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActivityActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ServiceActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceActive)
        Public Property ServiceActive As Boolean
            Get
                Return GetProperty(_ServiceActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ServiceActiveProperty, value)
            End Set
        End Property

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[cm].[Status]", "Code", "StatusId", Nothing), 0)
        End Sub

#End Region

#Region " Data Access "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_JobActiveProperty, True)
            LoadProperty(_CaseFileActiveProperty, True)
            LoadProperty(_ActivityActiveProperty, True)
            LoadProperty(_ServiceActiveProperty, True)
            MyBase.DataPortal_Create()
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Status, Integer))
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT * FROM [cm].[Status] WHERE StatusId = @Id"
                    cmd.Parameters.AddWithValue("@Id", criteria.Value)
                    Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not dr.Read Then Throw New Core.Exception.DoesNotExistException(GetType(Status))
                        LoadProperty(_IdProperty, dr.GetInteger("StatusId"))
                        LoadProperty(_CodeProperty, dr.GetString("Code"))
                        LoadProperty(_DescriptionProperty, dr.GetString("Description"))
                        LoadProperty(_OpenStatusProperty, dr.GetEnum(Of OpenStatus)("OpenStatusId"))
                        LoadProperty(_JobActiveProperty, dr.GetBoolean("JobActive"))
                        LoadProperty(_CaseFileActiveProperty, dr.GetBoolean("CaseFileActive"))
                        LoadProperty(_ActivityActiveProperty, dr.GetBoolean("ActivityActive"))
                        LoadProperty(_ServiceActiveProperty, dr.GetBoolean("ServiceActive"))
                        _CreatedBy = dr.GetString("CreatedBy")
                        _CreationDateTime = dr.GetDateTime("CreatedOn")
                        _LastModifiedBy = dr.GetString("LastModifiedBy")
                        _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")
                    End Using
                End Using
            End Using
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Status, Integer))
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[deleteStatus]"
                    cmd.Parameters.AddWithValue("@StatusId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The merge procedure adds or changes the row and hands back its id and modification time.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[mergeStatus]"
                    Dim parId = cmd.Parameters.AddWithValue("@StatusId", Id)
                    parId.Direction = ParameterDirection.InputOutput
                    Dim parLastModifiedOn = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    parLastModifiedOn.Direction = ParameterDirection.InputOutput
                    cmd.Parameters.AddWithValue("@Code", Code)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@OpenStatusId", OpenStatus)
                    cmd.Parameters.AddWithValue("@JobActive", JobActive)
                    cmd.Parameters.AddWithValue("@CaseFileActive", CaseFileActive)
                    cmd.Parameters.AddWithValue("@ActivityActive", ActivityActive)
                    cmd.Parameters.AddWithValue("@ServiceActive", ServiceActive)
                    cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                    cmd.Parameters.AddWithValue("@ApplicationKey", Core.Data.Database.APPLICATION_KEY)
                    cmd.ExecuteNonQuery()

                    LoadProperty(_IdProperty, CInt(parId.Value))
                    _LastModifiedDateTime = CDate(parLastModifiedOn.Value)
                    _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                    If IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If
                End Using

                Admin.ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Add, ApplicationLogAction.Edit))
            End Using
        End Sub

#End Region

    End Class

End Namespace
