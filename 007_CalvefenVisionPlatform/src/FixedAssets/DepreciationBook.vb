Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data.Constants
Imports Calvefen.Vision.Platform.Validation

Namespace FixedAssets

  ''' <summary>
  ''' A depreciation book: a set of depreciation settings kept for every fixed asset.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class DepreciationBook
    Inherits CalvefenBusinessBase(Of DepreciationBook)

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

#End Region

#Region "Validation Rules"

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      'No duplicate codes
      ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs( _
                                                                         _CodeProperty, FA.TABLES.DEPRECIATION_BOOK.TABLE_NAME, _
                                                                         FA.TABLES.DEPRECIATION_BOOK.FIELDS.CODE, _
                                                                         FA.TABLES.DEPRECIATION_BOOK.FIELDS.DEPRECIATION_BOOK_ID, Nothing), 0)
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

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of DepreciationBook, Integer))
      Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Id", FA.TABLES.DEPRECIATION_BOOK.TABLE_NAME, FA.TABLES.DEPRECIATION_BOOK.FIELDS.DEPRECIATION_BOOK_ID)
          cmd.Parameters.AddWithValue("@Id", criteria.Value)
          Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
            If Not dr.Read Then Throw New Core.Exception.DoesNotExistException(GetType(DepreciationBook))
            LoadProperty(_IdProperty, dr.GetInteger(FA.TABLES.DEPRECIATION_BOOK.FIELDS.DEPRECIATION_BOOK_ID))
            LoadProperty(_CodeProperty, dr.GetString(FA.TABLES.DEPRECIATION_BOOK.FIELDS.CODE))
            LoadProperty(_DescriptionProperty, dr.GetString(FA.TABLES.DEPRECIATION_BOOK.FIELDS.DESCRIPTION))
            LoadProperty(_ActiveProperty, dr.GetBoolean(FA.TABLES.DEPRECIATION_BOOK.FIELDS.IS_ACTIVE))
            _CreatedBy = dr.GetString(FA.TABLES.DEPRECIATION_BOOK.FIELDS.CREATED_BY)
            _CreationDateTime = dr.GetDateTime(FA.TABLES.DEPRECIATION_BOOK.FIELDS.CREATED_ON)
            _LastModifiedBy = dr.GetString(FA.TABLES.DEPRECIATION_BOOK.FIELDS.LAST_MODIFIED_BY)
            _LastModifiedDateTime = dr.GetDateTime(FA.TABLES.DEPRECIATION_BOOK.FIELDS.LAST_MODIFIED_ON)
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
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of DepreciationBook, Integer))
      Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Core.Enumerations.ApplicationLogAction.Delete)
        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = FA.STORED_PROCS.DELETE_DEPRECIATION_BOOK.ROUTINE_NAME
          cmd.Parameters.AddWithValue(FA.STORED_PROCS.DELETE_DEPRECIATION_BOOK.PARAMETERS.DEPRECIATION_BOOK_ID, criteria.Value)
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
          Validation.InactiveDeleteRule.CanMakeRecordInactive(GetType(DepreciationBook), Me.Id, True)
        End If

        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = FA.STORED_PROCS.MERGE_DEPRECIATION_BOOK.ROUTINE_NAME
          Dim parId = cmd.Parameters.AddWithValue(FA.STORED_PROCS.MERGE_DEPRECIATION_BOOK.PARAMETERS.DEPRECIATION_BOOK_ID, Id)
          parId.Direction = ParameterDirection.InputOutput
          Dim parLastModifiedOn = cmd.Parameters.AddWithValue(FA.STORED_PROCS.MERGE_DEPRECIATION_BOOK.PARAMETERS.LAST_MODIFIED_ON, Now)
          parLastModifiedOn.Direction = ParameterDirection.InputOutput
          cmd.Parameters.AddWithValue(FA.STORED_PROCS.MERGE_DEPRECIATION_BOOK.PARAMETERS.CODE, Code)
          cmd.Parameters.AddWithValue(FA.STORED_PROCS.MERGE_DEPRECIATION_BOOK.PARAMETERS.DESCRIPTION, Description)
          cmd.Parameters.AddWithValue(FA.STORED_PROCS.MERGE_DEPRECIATION_BOOK.PARAMETERS.IS_ACTIVE, Active)
          cmd.Parameters.AddWithValue(FA.STORED_PROCS.MERGE_DEPRECIATION_BOOK.PARAMETERS.LAST_MODIFIED_BY, Security.Principal.CurrentPrincipal.UserName)
          cmd.Parameters.AddWithValue(FA.STORED_PROCS.MERGE_DEPRECIATION_BOOK.PARAMETERS.APPLICATION_KEY, Core.Data.Database.APPLICATION_KEY)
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
