Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation

Namespace ContactManagement

    ''' <summary>
    ''' A category of case file, with the statuses and priorities (comma separated ids) its case files may take.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class CaseFileCategory
        Inherits CalvefenBusinessBase(Of CaseFileCategory)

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

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StatusesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Statuses)
        Public Property Statuses As String
            Get
                Return GetProperty(_StatusesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_StatusesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PrioritiesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Priorities)
        Public Property Priorities As String
            Get
                Return GetProperty(_PrioritiesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PrioritiesProperty, value)
            End Set
        End Property

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[crm].[CaseFileCategory]", "Code", "CaseFileCategoryId", Nothing), 0)
        End Sub

#End Region

#Region " Data Access "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ActiveProperty, True)
            MyBase.DataPortal_Create()
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CaseFileCategory, Integer))
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT *, ISNULL(STUFF((SELECT ',' + CONVERT(NVARCHAR(10), S.StatusId) FROM [crm].[CaseFileCategoryStatus] S WHERE S.CaseFileCategoryId = [crm].[CaseFileCategory].CaseFileCategoryId FOR XML PATH('')), 1, 1, ''), '') AS Statuses, ISNULL(STUFF((SELECT ',' + CONVERT(NVARCHAR(10), P.PriorityId) FROM [crm].[CaseFileCategoryPriority] P WHERE P.CaseFileCategoryId = [crm].[CaseFileCategory].CaseFileCategoryId FOR XML PATH('')), 1, 1, ''), '') AS Priorities FROM [crm].[CaseFileCategory] WHERE CaseFileCategoryId = @Id"
                    cmd.Parameters.AddWithValue("@Id", criteria.Value)
                    Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not dr.Read Then Throw New Core.Exception.DoesNotExistException(GetType(CaseFileCategory))
                        LoadProperty(_IdProperty, dr.GetInteger("CaseFileCategoryId"))
                        LoadProperty(_CodeProperty, dr.GetString("Code"))
                        LoadProperty(_DescriptionProperty, dr.GetString("Description"))
                        LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
                        LoadProperty(_StatusesProperty, dr.GetString("Statuses"))
                        LoadProperty(_PrioritiesProperty, dr.GetString("Priorities"))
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
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of CaseFileCategory, Integer))
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[deleteCaseFileCategory]"
                    cmd.Parameters.AddWithValue("@CaseFileCategoryId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The merge procedure adds or changes the row and hands back its id and modification time.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                If Not Me.IsNew AndAlso Not Active Then
                    Validation.InactiveDeleteRule.CanMakeRecordInactive(GetType(CaseFileCategory), Me.Id, True)
                End If

                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[mergeCaseFileCategory]"
                    Dim parId = cmd.Parameters.AddWithValue("@CaseFileCategoryId", Id)
                    parId.Direction = ParameterDirection.InputOutput
                    Dim parLastModifiedOn = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    parLastModifiedOn.Direction = ParameterDirection.InputOutput
                    cmd.Parameters.AddWithValue("@Code", Code)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@IsActive", Active)
                    cmd.Parameters.AddWithValue("@Status", Statuses)
                    cmd.Parameters.AddWithValue("@Priority", Priorities)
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
