' Editable sales process record with its list of stages, saved through the CSLA data portal.
' Creation assigns a new id and makes the record active. A fetch reads one row through
' [crm].[getSalesProcess] and loads the stages. Insert and update share DoInsertUpdate, which
' merges the row, reads back the key and timestamp, and then saves the stage children within the
' same transaction. Any change inside the stage list is raised as a SalesStages change, which
' re-runs ValidateStages and each stage's own stage rule.
Imports Csla
Imports Csla.Data
Imports Csla.Security
Imports Csla.Validation
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Admin

Namespace ContactManagement

  <Serializable> Public NotInheritable Class SalesProcess
    Inherits CalvefenBusinessBase(Of SalesProcess)
    Implements ILockableObject

#Region " Business Properties & Methods "

#Region " Properties "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public Overrides ReadOnly Property Id As Integer
      Get
        Return MyBase.GetProperty(_IdProperty)
      End Get
    End Property


#Region " Code "

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

    ''' <summary>
    ''' Required and at most 25 characters; AddBusinessRules also checks it for uniqueness against
    ''' existing rows.
    ''' </summary>
    <Required(), StringLength(25)>
    Public Property Code As String
      Get
        Return MyBase.GetProperty(_CodeProperty)
      End Get
      Set(ByVal value As String)
        MyBase.SetProperty(_CodeProperty, value)
      End Set
    End Property

#End Region

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
#Region " Description "

    ''' <summary>
    ''' Required and at most 50 characters; it is also the value the lock interface reports as
    ''' Description.
    ''' </summary>
    <Required(), StringLength(50)>
    Public Property Description As String
      Get
        Return MyBase.GetProperty(_DescriptionProperty)
      End Get
      Set(ByVal value As String)
        MyBase.SetProperty(_DescriptionProperty, value)
      End Set
    End Property

#End Region

#Region " IsActive "

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

    Public Property Active As Boolean
      Get
        Return MyBase.GetProperty(_ActiveProperty)
      End Get
      Set(ByVal value As Boolean)
        MyBase.SetProperty(_ActiveProperty, value)
      End Set
    End Property

#End Region

#Region " SalesStages "

    Private Shared ReadOnly _SalesStagesProperty As PropertyInfo(Of SalesProcessStageList) = RegisterProperty(Of SalesProcessStageList)(Function(c) c.SalesStages)

    ''' <summary>
    ''' No setter: the data portal methods are the only place the list is replaced, while its items
    ''' are edited in place.
    ''' </summary>
    Public ReadOnly Property SalesStages As SalesProcessStageList
      Get
        Return MyBase.GetProperty(_SalesStagesProperty)
      End Get
    End Property

#End Region


#End Region

    ''' <summary>
    ''' Private explicit implementations, so the lock interface reads the same Id and Description as
    ''' the public properties without adding public members.
    ''' </summary>
    Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
      Get
        Return Me.Id
      End Get
    End Property

    Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
      Get
        Return Me.Description
      End Get
    End Property

#Region " Methods "

    ''' <summary>
    ''' Reports a child edit as a change of SalesStages, so the rules attached to that property,
    ''' ValidateStages among them, run and the override below receives that name.
    ''' </summary>
    Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
      MyBase.PropertyHasChanged("SalesStages")
      MyBase.OnChildChanged(e)
    End Sub

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      Return MyBase.CanWriteProperty(propertyName)
    End Function

    ''' <summary>
    ''' When SalesStages changes, each stage re-checks its rule for _SalesStageProperty, so that
    ''' rule is evaluated again against the current list.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal propertyName As String)
      If propertyName.Equals(_SalesStagesProperty.Name) Then
        Call Me.SalesStages.ToList.ForEach(Sub(s As SalesProcessStage) s.CheckRules(SalesProcessStage._SalesStageProperty))
      End If
      MyBase.OnPropertyChanged(propertyName)
    End Sub

#End Region

#End Region

#Region " Validation "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ' Code must be unique in the Code column of [crm].[SalesProcess], and the SalesProcessId key
      ' column is passed along with it.
      MyBase.ValidationRules.AddRule(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_CodeProperty, "[crm].[SalesProcess]", "Code", "SalesProcessId"))
      MyBase.ValidationRules.AddRule(AddressOf ValidateStages, _SalesStagesProperty)
    End Sub

    ''' <summary>
    ''' Passes unless the RuleState reports PropertyHasChanged. It counts stages that are
    ''' opportunity stages and Processable: two Opportunity stages, both with Processable False,
    ''' give 0 and break the rule, while a single Opportunity stage with Processable True gives 1
    ''' and passes.
    ''' </summary>
    Private Shared Function ValidateStages(ByVal target As SalesProcess, e As RuleArgs) As Boolean
      If Not target.RuleState = Validation.ValidationRuleState.PropertyHasChanged Then Return True

      Dim activeStageCount As Integer = (From obj As SalesProcessStage In target.SalesStages
                                        Where obj.StageType = Core.Enumerations.StageType.Opportunity _
                                        AndAlso obj.Processable Select obj).Count

      If activeStageCount = 0 Then
        e.Description = "At least 1 opportunity stage that is winnable is required."
        Return False
      End If

      Return True
    End Function

#End Region

#Region " Factory Methods "

    Private Sub New()
      ' Require use of factory methods.
    End Sub

    ''' <summary>
    ''' Resolves the code to an id with a scalar query and then loads the record by that id; an
    ''' unknown code raises DoesNotExistException instead of returning Nothing.
    ''' </summary>
    Public Shared Function GetObject(ByVal code As String) As SalesProcess

      Dim id = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1} WHERE {2} = @Code", "SalesProcessId", "[crm].[SalesProcess]", "Code"), "@Code", code)

      If id.HasValue Then
        Return CalvefenGeneralBusinessBase(Of SalesProcess).GetObject(id.Value)
      Else
        Throw New Exception.DoesNotExistException(GetType(SalesProcess))
      End If

    End Function

    ''' <summary>
    ''' A new process starts active, with an id from GetNextId and a stage list fetched for id 0
    ''' rather than for the id just assigned.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()
      LoadProperty(_IdProperty, GetNextId())
      LoadProperty(_ActiveProperty, True)
      LoadProperty(_SalesStagesProperty, SalesProcessStageList.GetList(0))
      MyBase.DataPortal_Create()
    End Sub

#End Region

#Region " Data Access "

#Region " Fetch "

    ''' <summary>
    ''' A missing row throws before any audit field is read; otherwise the audit columns come from
    ''' the same row, after the properties.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesProcess, Integer))
      Dim cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
      Using (cm)
        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[getSalesProcess]"
          cmd.Parameters.AddWithValue("@SalesProcessId", criteria.Value)
          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            If dr.Read Then

              LoadProperty(_IdProperty, dr.GetInteger("SalesProcessId"))
              LoadProperty(_CodeProperty, dr.GetString("Code"))
              LoadProperty(_DescriptionProperty, dr.GetString("Description"))
              LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
              ' Uses Me.Id, so it has to follow the Id load above.
              LoadProperty(_SalesStagesProperty, SalesProcessStageList.GetList(Me.Id))

            Else

              Throw New Exception.DoesNotExistException(GetType(SalesProcess))

            End If
            _CreatedBy = dr.GetString("CreatedBy")
            _CreationDateTime = dr.GetDateTime("CreatedOn")
            _LastModifiedBy = dr.GetString("LastModifiedBy")
            _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")
          End Using
        End Using
      End Using
    End Sub

#End Region

#Region " Save "

    ''' <summary>
    ''' Insert and update run inside a TransactionScope, so the merged row and the stage children
    ''' saved in DoInsertUpdate commit or roll back together.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Insert()
      DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()
      DoInsertUpdate()
    End Sub

#End Region

#Region " Delete "

    <Transactional(TransactionalTypes.TransactionScope)>
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of SalesProcess, Integer))
      Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        ' The log entry is written before the delete runs, inside the same transactional method.
        ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)

        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[deleteSalesProcess]"
          cmd.Parameters.AddWithValue("@SalesProcessId", criteria.Value)
          cmd.ExecuteNonQuery()
        End Using

      End Using

    End Sub

#End Region

#Region "Do Insert/Update"
    Private Sub DoInsertUpdate()
      Dim cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

      Using cm
        ' The inactivation rule is checked only for an existing record being saved as inactive;
        ' new records and active ones skip it.
        If Not IsNew AndAlso Not Me.Active Then
          Call InactiveDeleteRule.CanMakeRecordInactive(GetType(SalesProcess), Me.Id, True)
        End If

        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[mergeSalesProcess]"

          ' InputOutput: the current Id goes in, and whatever value the procedure leaves in the
          ' parameter is loaded back as Id after the call.
          Dim id = cmd.Parameters.AddWithValue("@SalesProcessId", Me.Id)
          id.Direction = ParameterDirection.InputOutput

          ' Sends the current local time and reads back the value left in the parameter, which
          ' becomes the last-modified time.
          Dim lastModifiedOn As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
          lastModifiedOn.Direction = ParameterDirection.InputOutput

          cmd.Parameters.AddWithValue("@Code", Me.Code)
          cmd.Parameters.AddWithValue("@Description", Me.Description)
          cmd.Parameters.AddWithValue("@IsActive", Me.Active)

          cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
          cmd.Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY")

          cmd.ExecuteNonQuery()

          LoadProperty(_IdProperty, DirectCast(id.Value, Integer))

          _LastModifiedDateTime = DirectCast(lastModifiedOn.Value, DateTime)
          _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
          ' IsNew still reflects the state before this save, so a first save copies the
          ' modification stamp into the creation fields.
          If IsNew Then
            _CreationDateTime = _LastModifiedDateTime
            _CreatedBy = _LastModifiedBy
          End If
          ' The children are saved after the parent row, so they run with the Id that was just
          ' read back.
          Me.FieldManager.UpdateChildren(Me)
          ' Logged as Insert or Update according to the same pre-save IsNew state.
          ApplicationLog.WriteEntry(Me.Id, Me.GetType(), If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
        End Using
      End Using
    End Sub

#End Region

#End Region
  End Class
End Namespace
