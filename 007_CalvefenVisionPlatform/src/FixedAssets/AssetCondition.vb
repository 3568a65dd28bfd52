' Editable business object for one asset condition record (code, description, active flag) stored
' in [fa].[AssetCondition]. Data moves through the CSLA data portal. DataPortal_Create seeds a new
' key and the active flag, and DataPortal_Fetch loads one row and its audit fields by key. Insert
' and update both go through DoInsertUpdate, which calls the merge stored procedure and reads back
' the key and modification time. GetObject(code) first resolves a code to a key with a scalar
' query and then loads by that key. Insert, update and delete each run inside a transaction scope.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation

Namespace FixedAssets

  <Serializable()> _
  Partial Public NotInheritable Class AssetCondition
    Inherits CalvefenBusinessBase(Of AssetCondition)
    Implements ILockableObject

#Region "Business Methods"

#Region "Properties"

    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property
    ''' <summary>
    ''' Id has no public setter, so it changes only through LoadProperty in create, fetch and save.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    ''' <summary>
    ''' Required and at most 25 characters. It is also checked for duplicates by the rule added in
    ''' AddBusinessRules.
    ''' </summary>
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

    ''' <summary>
    ''' Required and at most 50 characters. ILockableObject reads it through Description1.
    ''' </summary>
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

    ''' <summary>
    ''' New objects start active (see DataPortal_Create). Saving an existing object with this False
    ''' triggers the inactive check in DoInsertUpdate.
    ''' </summary>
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

#Region "Extended Methods"


    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#End Region

#Region "Validation Rules"

    ''' <summary>
    ''' Keeps the base rules and adds a duplicate check on Code. The rule is given the table name,
    ''' the Code column and the key column name so it can compare against stored rows. The final 0
    ''' is the rule priority.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      'No duplicate codes
      ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs( _
                                                                         Me._CodeProperty, "[fa].[AssetCondition]", _
                                                                         "Code", _
                                                                         "AssetConditionId", Nothing), 0)
    End Sub

#End Region

#Region "Factory Methods"

    Private Sub New()
      ' require use of factory methods
    End Sub

    ''' <summary>
    ''' Resolves a code to its key with a one-column query and then loads the full object by that
    ''' key. Example: for a code with no matching row the query yields no value, HasValue is False,
    ''' and DoesNotExistException is thrown rather than a load being tried.
    ''' </summary>
    Public Shared Function GetObject(ByVal code As String) As AssetCondition
      ' The format builds SELECT AssetConditionId FROM [fa].[AssetCondition] plus a newline and
      ' WHERE Code = @Code. The code itself is bound as a parameter, not formatted into the SQL
      ' text.
      Dim Id As Integer? = Core.Data.ScalarCommand.Execute(Of Integer?)( _
                                           String.Format("SELECT {0} FROM {1}{2}                                                    WHERE {3} = @Code", _
                                                         "AssetConditionId", "[fa].[AssetCondition]", _
                                                         Environment.NewLine, "Code"), _
                                           "@Code", code)

      If Id.HasValue Then
        Return CalvefenGeneralBusinessBase(Of AssetCondition).GetObject(Id.Value)
      Else
        Throw New Core.Exception.DoesNotExistException(GetType(AssetCondition))
      End If
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Seeds a key from GetNextId and sets Active to True before the base create runs. LoadProperty
    ''' sets the values without running rules.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()

      LoadProperty(_IdProperty, GetNextId())
      LoadProperty(_ActiveProperty, True)

      MyBase.DataPortal_Create()

    End Sub

    ''' <summary>
    ''' Loads one row by key, including the four audit fields. A missing key throws
    ''' DoesNotExistException instead of leaving an empty object.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AssetCondition, Integer))

      Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * {0}                             FROM {1} {0}                             WHERE {2} = @Id", _
                                          Environment.NewLine, "[fa].[AssetCondition]", "AssetConditionId")

          cmd.Parameters.AddWithValue("@Id", criteria.Value)
          Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
            If dr.Read Then

              LoadProperty(_IdProperty, dr.GetInteger("AssetConditionId"))
              LoadProperty(_CodeProperty, dr.GetString("Code"))
              LoadProperty(_DescriptionProperty, dr.GetString("Description"))
              ' The database column is IsActive while the property is Active.
              LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
              _CreatedBy = dr.GetString("CreatedBy")
              _CreationDateTime = dr.GetDateTime("CreatedOn")
              _LastModifiedBy = dr.GetString("LastModifiedBy")
              _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")

            Else
              Throw New Core.Exception.DoesNotExistException(GetType(AssetCondition))
            End If
          End Using
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Insert and update share DoInsertUpdate, because the merge procedure handles both cases.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Insert()
      DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()
      DoInsertUpdate()
    End Sub

    ''' <summary>
    ''' Deletes by key inside a transaction scope. The application log entry is written before the
    ''' delete procedure runs.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of AssetCondition, Integer))

      Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Core.Enumerations.ApplicationLogAction.Delete)

        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[fa].[deleteAssetCondition]"

          With cmd
            .Parameters.AddWithValue("@AssetConditionId", criteria.Value)
            .ExecuteNonQuery()
          End With


        End Using
      End Using

    End Sub

    ''' <summary>
    ''' Sends every field to the merge procedure. The key and LastModifiedOn parameters are
    ''' InputOutput, so the values the procedure returns replace the ones sent. The audit fields are
    ''' then filled from those returned values and the current user.
    ''' </summary>
    Private Sub DoInsertUpdate()

      Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        'Check business logic for being an inactivate record
        If Not Me.IsNew AndAlso Not Active Then
          ' Only an existing record being saved as inactive is checked, and the check runs before
          ' the procedure is called. New records skip it.
          Validation.InactiveDeleteRule.CanMakeRecordInactive(GetType(AssetCondition), Me.Id, True)
        End If

        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[fa].[mergeAssetCondition]"

          With cmd
            ' Sends the current key (the seeded one for new objects) and reads back whatever the
            ' procedure returns once the command has executed.
            Dim ParId = .Parameters.AddWithValue("@AssetConditionId", Id)
            ParId.Direction = ParameterDirection.InputOutput

            ' Sends the local clock time. The value the procedure returns becomes
            ' _LastModifiedDateTime, so the stored and in-memory timestamps agree.
            Dim ParLastModifiedOn = .Parameters.AddWithValue("@LastModifiedOn", Now)
            ParLastModifiedOn.Direction = ParameterDirection.InputOutput

            With .Parameters
              .AddWithValue("@Code", Code)
              .AddWithValue("@Description", Description)
              .AddWithValue("@IsActive", Active)
              ' The same user name is stored in _LastModifiedBy once the procedure returns.
              .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
              .AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
            End With

            .ExecuteNonQuery()

            'Load properties
            LoadProperty(_IdProperty, CInt(ParId.Value))
            _LastModifiedDateTime = CDate(ParLastModifiedOn.Value)
            _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName

            ' For a new object the creation audit fields copy the modification ones, because the
            ' first save both creates and modifies the record.
            If IsNew Then
              _CreationDateTime = _LastModifiedDateTime
              _CreatedBy = _LastModifiedBy
            End If

            ' Logs an Add or an Update, chosen by IsNew, against the key returned by the
            ' procedure.
            Admin.ApplicationLog.WriteEntry(Id, Me.GetType, CType(If(IsNew, Core.Enumerations.ApplicationLogAction.Add, _
                                                                           Core.Enumerations.ApplicationLogAction.Update), _
                                                                           Core.Enumerations.ApplicationLogAction))
          End With

        End Using
      End Using

    End Sub

#End Region

#Region "Interfaces"

    ''' <summary>
    ''' Private explicit interface members that forward to the public Description and Id properties.
    ''' </summary>
    Private ReadOnly Property Description1 As String Implements ILockableObject.Description
      Get
        Return Description
      End Get
    End Property

    Private ReadOnly Property Id1 As Integer Implements ILockableObject.Id
      Get
        Return Id
      End Get
    End Property

#End Region

  End Class

End Namespace
