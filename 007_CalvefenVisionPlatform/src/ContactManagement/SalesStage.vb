' Defines an editable sales stage with a code, a description and an active flag, which is created,
' fetched, saved and deleted through the CSLA data portal using crm stored procedures. Properties
' are registered managed fields. LoadProperty fills them from data without counting as edits,
' while the public setters go through SetProperty. Both insert and update run DoInsertUpdate,
' which calls one merge procedure, reads the id and modification time back from output parameters,
' and writes an application log entry. GetObject by code first turns the code into an id, then
' loads by that id.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace ContactManagement


  <Serializable()>
  Public NotInheritable Class SalesStage : Inherits CalvefenBusinessBase(Of SalesStage) : Implements ILockableObject


#Region " Business Methods "


    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    ''' <summary>
    ''' The Id identifying this Sales Stage
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property


    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    ''' <summary>
    ''' Code is required, limited to 25 characters, and also checked by the NoDuplicatesAllowed rule
    ''' added in AddBusinessRules.
    ''' </summary>
    <Required>
    <StringLength(25)>
    Public Property Code() As String
      Get
        Return GetProperty(_CodeProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_CodeProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    <Required>
    <StringLength(50)>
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

    Private ReadOnly Property LockableId() As Integer Implements ILockableObject.Id
      Get
        Return Me.Id
      End Get
    End Property

    Private ReadOnly Property LockableDescription() As String Implements ILockableObject.Description
      Get
        Return Me.Description
      End Get
    End Property


    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

      Return MyBase.CanWriteProperty(propertyName)

    End Function


    Protected Overrides Sub AddBusinessRules()

      MyBase.AddBusinessRules()

      ' Registers CommonRules.NoDuplicatesAllowed on Code, passing the table name, the Code column
      ' and the SalesStageId key column it checks against.
      ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, _
                                                                                                                "[crm].[SalesStage]", _
                                                                                                                "Code", _
                                                                                                                "SalesStageId"))

    End Sub

#End Region

#Region " Factory Methods "


    Public Shared Function GetObject(ByVal code As String) As SalesStage

      Dim result As SalesStage
      ' The code is resolved to an id first. The Integer? result lets a no-match case be told
      ' apart from any real id, including zero.
      Dim Id As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1} WHERE {2} = @Code", "SalesStageId", _
                                                       "[crm].[SalesStage]", _
                                                       "Code"), _
                                                     "@Code", code)

      If Id.HasValue Then

        result = CalvefenGeneralBusinessBase(Of SalesStage).GetObject(Id.Value)

      Else

        ' An unknown code fails with DoesNotExistException instead of returning Nothing.
        Throw New DoesNotExistException(GetType(SalesStage))

      End If

      Return result

    End Function

    Private Sub New()

      ' Forcing use of factory methods


    End Sub

    Protected Overrides Sub DataPortal_Create()

      ' A new stage gets its id from GetNextId and starts out active. LoadProperty sets both
      ' values without marking them as user edits.
      LoadProperty(_IdProperty, GetNextId)
      LoadProperty(_ActiveProperty, True)

      MyBase.DataPortal_Create()

    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesStage, Integer))

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd = cm.Connection.CreateCommand

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[getSalesStage]"
          cmd.Parameters.AddWithValue("@SalesStageId", criteria.Value)

          Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

            ' Only the first row is read, and an id that matches nothing throws
            ' DoesNotExistException.
            If edr.Read Then

              LoadProperty(_IdProperty, edr.GetInteger("SalesStageId"))
              LoadProperty(_CodeProperty, edr.GetString("Code"))
              LoadProperty(_DescriptionProperty, edr.GetString("Description"))
              LoadProperty(_ActiveProperty, edr.GetBoolean("IsActive"))


              ' The audit values are plain fields, not managed properties, and are copied straight
              ' from the row.
              _CreatedBy = edr.GetString("CreatedBy")
              _CreationDateTime = edr.GetDateTime("CreatedOn")
              _LastModifiedBy = edr.GetString("LastModifiedBy")
              _LastModifiedDateTime = edr.GetDateTime("LastModifiedOn")

            Else

              Throw New DoesNotExistException(GetType(SalesStage))

            End If

          End Using
        End Using
      End Using

    End Sub

    ''' <summary>
    ''' Runs inside a TransactionScope. Insert and update share DoInsertUpdate because one merge
    ''' procedure serves both.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Insert()

      DoInsertUpdate()

    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()

      DoInsertUpdate()

    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of SalesStage, Integer))

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        ' The log entry is written before the delete command runs, inside this method's
        ' transaction scope.
        ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
        Using cmd = cm.Connection.CreateCommand

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[deleteSalesStage]"
          cmd.Parameters.AddWithValue("@SalesStageId", criteria.Value)

          cmd.ExecuteNonQuery()

        End Using
      End Using

    End Sub


    ''' <summary>
    ''' Shared insert and update path: it checks the inactive rule, calls the merge procedure,
    ''' copies the returned id, time and user back into the object, and logs the action.
    ''' </summary>
    Private Sub DoInsertUpdate()

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        ' The inactive check runs only for an existing stage being saved as inactive. For example,
        ' an existing stage with Active False triggers the check, while a new stage with Active
        ' False, or any stage with Active True, skips it.
        If Not (Me.IsNew OrElse Me.Active) Then

          InactiveDeleteRule.CanMakeRecordInactive(GetType(SalesStage), Me.Id, True)

        End If


        Using cmd = cm.Connection.CreateCommand

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[mergeSalesStage]"

          ' The procedure can write back the id it stored, and that value is reloaded into Id
          ' after execution.
          Dim _IdParameter As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@SalesStageId", Id)
          _IdParameter.Direction = ParameterDirection.InputOutput

          ' Sends the local time and reads back whatever timestamp the procedure leaves in the
          ' parameter; that value becomes the in-memory last-modified time.
          Dim _LastModifiedOnParameter As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
          _LastModifiedOnParameter.Direction = ParameterDirection.InputOutput

          cmd.Parameters.AddWithValue("@Code", Me.Code)
          cmd.Parameters.AddWithValue("@Description", Me.Description)
          cmd.Parameters.AddWithValue("@IsActive", Me.Active)

          cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
          cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

          cmd.ExecuteNonQuery()

          LoadProperty(_IdProperty, CInt(_IdParameter.Value))

          _LastModifiedDateTime = CDate(_LastModifiedOnParameter.Value)
          _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName


          ' IsNew is still true here because CSLA marks the object old only after
          ' DataPortal_Insert returns. A new stage therefore copies the modification time and user
          ' into its creation fields.
          If Me.IsNew Then

            _CreationDateTime = _LastModifiedDateTime
            _CreatedBy = _LastModifiedBy

          End If

          ' The same IsNew test chooses whether Create or Update is logged as the action.
          ApplicationLog.WriteEntry(Me.Id, _
                                    Me.GetType, _
                                    If(Me.IsNew, _
                                        ApplicationLogAction.Create, _
                                        ApplicationLogAction.Update))

        End Using
      End Using

    End Sub


#End Region

  End Class

End Namespace
