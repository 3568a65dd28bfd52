Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data.Constants
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation

Namespace JobCosting

  ''' <summary>
  ''' A category of job cost (labour, material …), with the mark-up that its costs take.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class CostCategory
    Inherits CalvefenBusinessBase(Of CostCategory)

#Region "Properties"

    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    <Required, StringLength(25)> _
    Public Property Code As String
      Get
        Return GetProperty(_CodeProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_CodeProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

    <Required, StringLength(50)> _
    Public Property Description As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_DescriptionProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

    Public Property Active As Boolean
      Get
        Return GetProperty(_ActiveProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_ActiveProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

    Public Property BaseCategory As BaseCostCategory
      Get
        Return GetProperty(_BaseCategoryProperty)
      End Get
      Set(ByVal value As BaseCostCategory)
        SetProperty(_BaseCategoryProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _BaseCategoryProperty As PropertyInfo(Of BaseCostCategory) = RegisterProperty(Of BaseCostCategory)(Function(c) c.BaseCategory)

    Public Property EnforceMarkUp As Boolean
      Get
        Return GetProperty(_EnforceMarkUpProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_EnforceMarkUpProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _EnforceMarkUpProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.EnforceMarkUp)

    Public Property MarkUp As Decimal
      Get
        Return GetProperty(_MarkUpProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_MarkUpProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _MarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MarkUp)

#End Region

#Region "Validation Rules"

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      'No duplicate codes
      ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs( _
                                                                         _CodeProperty, JC.TABLES.COST_CATEGORY.TABLE_NAME, _
                                                                         JC.TABLES.COST_CATEGORY.FIELDS.CODE, _
                                                                         JC.TABLES.COST_CATEGORY.FIELDS.COST_CATEGORY_ID, Nothing), 0)
    End Sub

#End Region

#Region "Data Access"

    Private Sub New()
      ' require use of factory methods
    End Sub

    Protected Overrides Sub DataPortal_Create()
      LoadProperty(_IdProperty, GetNextId())
      LoadProperty(_ActiveProperty, True)
      MyBase.DataPortal_Create()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CostCategory, Integer))
      Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Id", JC.TABLES.COST_CATEGORY.TABLE_NAME, JC.TABLES.COST_CATEGORY.FIELDS.COST_CATEGORY_ID)
          cmd.Parameters.AddWithValue("@Id", criteria.Value)
          Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
            If Not dr.Read Then Throw New Core.Exception.DoesNotExistException(GetType(CostCategory))
            LoadProperty(_IdProperty, dr.GetInteger(JC.TABLES.COST_CATEGORY.FIELDS.COST_CATEGORY_ID))
            LoadProperty(_CodeProperty, dr.GetString(JC.TABLES.COST_CATEGORY.FIELDS.CODE))
            LoadProperty(_DescriptionProperty, dr.GetString(JC.TABLES.COST_CATEGORY.FIELDS.DESCRIPTION))
            LoadProperty(_ActiveProperty, dr.GetBoolean(JC.TABLES.COST_CATEGORY.FIELDS.IS_ACTIVE))
            LoadProperty(_BaseCategoryProperty, dr.GetEnum(Of BaseCostCategory)(JC.TABLES.COST_CATEGORY.FIELDS.COST_CATEGORY_BASE_TYPE_ID))
            LoadProperty(_EnforceMarkUpProperty, dr.GetBoolean(JC.TABLES.COST_CATEGORY.FIELDS.ENFORCE_MARKUP))
            LoadProperty(_MarkUpProperty, dr.GetDecimal(JC.TABLES.COST_CATEGORY.FIELDS.MARKUP))
            _CreatedBy = dr.GetString(JC.TABLES.COST_CATEGORY.FIELDS.CREATED_BY)
            _CreationDateTime = dr.GetDateTime(JC.TABLES.COST_CATEGORY.FIELDS.CREATED_ON)
            _LastModifiedBy = dr.GetString(JC.TABLES.COST_CATEGORY.FIELDS.LAST_MODIFIED_BY)
            _LastModifiedDateTime = dr.GetDateTime(JC.TABLES.COST_CATEGORY.FIELDS.LAST_MODIFIED_ON)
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
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of CostCategory, Integer))
      Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Core.Enumerations.ApplicationLogAction.Delete)
        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = JC.STORED_PROCS.DELETE_COST_CATEGORY.ROUTINE_NAME
          cmd.Parameters.AddWithValue(JC.STORED_PROCS.DELETE_COST_CATEGORY.PARAMETERS.COST_CATEGORY_ID, criteria.Value)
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
          Validation.InactiveDeleteRule.CanMakeRecordInactive(GetType(CostCategory), Me.Id, True)
        End If

        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = JC.STORED_PROCS.MERGE_COST_CATEGORY.ROUTINE_NAME
          Dim parId = cmd.Parameters.AddWithValue(JC.STORED_PROCS.MERGE_COST_CATEGORY.PARAMETERS.COST_CATEGORY_ID, Id)
          parId.Direction = ParameterDirection.InputOutput
          Dim parLastModifiedOn = cmd.Parameters.AddWithValue(JC.STORED_PROCS.MERGE_COST_CATEGORY.PARAMETERS.LAST_MODIFIED_ON, Now)
          parLastModifiedOn.Direction = ParameterDirection.InputOutput
          cmd.Parameters.AddWithValue(JC.STORED_PROCS.MERGE_COST_CATEGORY.PARAMETERS.CODE, Code)
          cmd.Parameters.AddWithValue(JC.STORED_PROCS.MERGE_COST_CATEGORY.PARAMETERS.DESCRIPTION, Description)
          cmd.Parameters.AddWithValue(JC.STORED_PROCS.MERGE_COST_CATEGORY.PARAMETERS.IS_ACTIVE, Active)
          cmd.Parameters.AddWithValue(JC.STORED_PROCS.MERGE_COST_CATEGORY.PARAMETERS.COST_CATEGORY_BASE_TYPE_ID, BaseCategory)
          cmd.Parameters.AddWithValue(JC.STORED_PROCS.MERGE_COST_CATEGORY.PARAMETERS.ENFORCE_MARKUP, EnforceMarkUp)
          cmd.Parameters.AddWithValue(JC.STORED_PROCS.MERGE_COST_CATEGORY.PARAMETERS.MARKUP, MarkUp)
          cmd.Parameters.AddWithValue(JC.STORED_PROCS.MERGE_COST_CATEGORY.PARAMETERS.LAST_MODIFIED_BY, Security.Principal.CurrentPrincipal.UserName)
          cmd.Parameters.AddWithValue(JC.STORED_PROCS.MERGE_COST_CATEGORY.PARAMETERS.APPLICATION_KEY, Core.Data.Database.APPLICATION_KEY)
          cmd.ExecuteNonQuery()

          LoadProperty(_IdProperty, CInt(parId.Value))
          _LastModifiedDateTime = CDate(parLastModifiedOn.Value)
          _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
          If IsNew Then
            _CreationDateTime = _LastModifiedDateTime
            _CreatedBy = _LastModifiedBy
          End If
        End Using

        Admin.ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, Core.Enumerations.ApplicationLogAction.Add, Core.Enumerations.ApplicationLogAction.Edit))
      End Using
    End Sub

#End Region

  End Class

End Namespace
