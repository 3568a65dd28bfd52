' A service action template: a header of number, description, reference, notes, active flag and
' default project, plus a child list of template lines, managed as a CSLA business object. New
' templates either get a placeholder number that is swapped for the next generated number on first
' save, or a number the user types, depending on whether automatic numbering is enabled for this
' type. A change to the header project is pushed down to every line when projects are kept at
' header level. Fetch reads the header from the first result set of a stored procedure and the
' lines from the second. Insert and update share one merge procedure, then save the lines and
' write an application log entry.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation
Namespace Service
''' <summary>
''' Serializable so the object can be copied across the CSLA data portal between client and server.
''' </summary>
<Serializable()>
Public NotInheritable Class ServiceActionTemplate
  Inherits Core.CalvefenBusinessBase(Of ServiceActionTemplate)
  Implements Core.ICloneAsNew, Core.ILockableObject, Core.IAutoNoOverride

#Region " Business Properties & Methods "
#Region " Properties "
  ''' <summary>
  ''' Named for consistency, IdProperty refers to the ID of the record
  ''' defined in the database.
  ''' </summary>
  Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
      RegisterProperty(Of Integer)(Function(s) s.Id)

  ''' <summary>
  ''' Gets the unchangable unique identifier for this Service Action
  ''' </summary>
  Public Overrides ReadOnly Property Id() As Integer
    Get
      ' Id has no public setter; it is loaded on create, fetch and clone, and replaced on save by
      ' the value the merge procedure returns.
      Return GetProperty(_IdProperty)
    End Get
  End Property

  ''' <summary>
  ''' Checked for uniqueness against the ServiceActionTemplate table by the NoDuplicatesAllowed
  ''' rule, and read-only through CanWriteProperty while IsAutomatic is true.
  ''' </summary>
  Private Shared ReadOnly _ServiceActionTemplateNumberProperty As PropertyInfo(Of String) = _
          RegisterProperty(Of String)(Function(o) o.ServiceActionTemplateNumber)
  ''' <summary>
  ''' The unique identifier for this service action template per business entity
  ''' </summary>
  <Required(), StringLength(25)>
  Public Property ServiceActionTemplateNumber() As String
    Get
      Return GetProperty(_ServiceActionTemplateNumberProperty)
    End Get
    Set(ByVal value As String)
      SetProperty(_ServiceActionTemplateNumberProperty, value)
    End Set
  End Property

  Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = _
      RegisterProperty(Of Boolean)(Function(o As ServiceActionTemplate) o.Active)

  ''' <summary>
  ''' New and cloned templates start active; clearing it on an existing template is checked by
  ''' CanMakeRecordInactive when it is saved.
  ''' </summary>
  Public Property Active() As Boolean
    Get
      Return GetProperty(_ActiveProperty)
    End Get
    Set(ByVal value As Boolean)
      SetProperty(_ActiveProperty, value)
    End Set
  End Property

  Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
      RegisterProperty(Of String)(Function(o As ServiceActionTemplate) o.Description)

  ''' <summary>
  ''' A detailed description what this template is for. 50 chars max
  ''' </summary>
  <Required(), StringLength(50)>
  Public Property Description() As String
    Get
      Return GetProperty(_DescriptionProperty)
    End Get
    Set(ByVal value As String)
      SetProperty(_DescriptionProperty, value)
    End Set
  End Property

  Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = _
      RegisterProperty(Of String)(Function(o As ServiceActionTemplate) o.Reference)

  ''' <summary>
  ''' A very short 25 character (or less) name that can be used as an alias when
  ''' selecting the actions for invoicing
  ''' </summary>
  <StringLength(25)>
  Public Property Reference() As String
    Get
      Return GetProperty(_ReferenceProperty)
    End Get
    Set(ByVal value As String)
      SetProperty(_ReferenceProperty, value)
    End Set
  End Property

  Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = _
      RegisterProperty(Of String)(Function(o As ServiceActionTemplate) o.Notes)

  ''' <summary>
  ''' Any notes to clariy or help a user select this service action template
  ''' </summary>
  Public Property Notes() As String
    Get
      Return GetProperty(_NotesProperty)
    End Get
    Set(ByVal value As String)
      SetProperty(_NotesProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Zero means no project; when the project level is ByHeader, ProjectValueUpdated copies this
  ''' value into each line.
  ''' </summary>
  Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = _
      RegisterProperty(Of Integer)(Function(o As ServiceActionTemplate) o.Project)

  ''' <summary>
  ''' The default project entered for all the lines in this service action template
  ''' </summary>
  Public Property Project() As Integer
    Get
      Return GetProperty(_ProjectProperty)
    End Get
    Set(ByVal value As Integer)
      SetProperty(_ProjectProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Loaded only through LoadProperty, as an empty list on create or from the second result set on
  ''' fetch, and saved by UpdateChildren after the header.
  ''' </summary>
  Protected Shared ReadOnly _LinesProperty As PropertyInfo(Of ServiceActionTemplateLineList) = _
      RegisterProperty(Of ServiceActionTemplateLineList)(Function(o As ServiceActionTemplate) o.Lines)

  ''' <summary>
  ''' The list of ServiceActionTemplateLines within this Action Template
  ''' </summary>
  Public ReadOnly Property Lines() As ServiceActionTemplateLineList
    Get
      Return GetProperty(_LinesProperty)
    End Get
  End Property
#End Region
#End Region

#Region " State Properties "

  ''' <summary>
  ''' Implemented privately, so callers reach it by casting Me to IAutoNoOverride; it reports
  ''' whether auto numbering is switched on for this type.
  ''' </summary>
  Private ReadOnly Property UseAutomaticNumbering() As Boolean Implements Core.IAutoNoOverride.UseAutomaticNumbering
    Get
      Return TransactionAutoNumber.UseAutoGenerator(Me.GetType)
    End Get
  End Property

  ''' <summary>
  ''' Not stored in the database: fetch sets it from UseAutomaticNumbering, and create and clone set
  ''' it to True only when that is enabled.
  ''' </summary>
  Private Shared ReadOnly _IsAutomaticProperty As PropertyInfo(Of Boolean) = _
          RegisterProperty(Of Boolean)(Function(o) o.IsAutomatic)
  ''' <summary>
  ''' Determines if the unique identifier for transaction should be automatically
  ''' generated and incremented or if it should be entered and managed by the user
  ''' </summary>
  Public Property IsAutomatic() As Boolean Implements Core.IAutoNoOverride.IsAutomatic
    Get
      Return GetProperty(_IsAutomaticProperty)
    End Get
    Set(ByVal value As Boolean)
      SetProperty(_IsAutomaticProperty, value)
    End Set
  End Property

#End Region

#Region " Public Interface "

  ''' <summary>
  ''' Checks the rules of this template and of each of its lines.
  ''' </summary>
  Public Overrides Sub CheckRules()
    ' The header's rules run first, then each line is checked with the header's current RuleState,
    ' so the lines are validated in the same state as the header.
    ValidationRules.CheckRules()
    For Each line As ServiceActionTemplateLine In Lines
      line.CheckRules(RuleState)
    Next
  End Sub

  ''' <summary>
  ''' Determines whether a field can be edited.
  ''' </summary>
  ''' <param name="propertyName">The name of the property to check.</param>
  ''' <returns>
  ''' <c>true</c> if this instance can write property the specified property name; otherwise, <c>false</c>.
  ''' </returns>
  Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
    ' While IsAutomatic is true the number is locked because a generated value will replace it.
    ' IsAutomatic itself is locked when automatic numbering is off for this type, so the user
    ' cannot switch to a generator that isn't in use. All other properties fall through to the
    ' base check.
    If propertyName.Equals("ServiceActionTemplateNumber") AndAlso IsAutomatic Then
      Return False
    ElseIf propertyName.Equals("IsAutomatic") AndAlso Not DirectCast(Me, Core.IAutoNoOverride).UseAutomaticNumbering Then
      Return False
    End If
    Return MyBase.CanWriteProperty(propertyName)
  End Function
#End Region

#Region " Validation Rules "
  Protected Overrides Sub AddBusinessRules()
    MyBase.AddBusinessRules()
    ' The duplicate check is given the table, the number column and the id column to search.
    ' ProjectValueUpdated is registered at priority 0, ahead of ProjectRequired and ValidProject
    ' at priority 1, so the latter see the project after it has been reset or pushed to the lines.
    ValidationRules.AddRule(Of ServiceActionTemplate, Validation.CommonRules.NoDuplicatesAllowedArgs)(AddressOf Validation.CommonRules.NoDuplicatesAllowed, New Validation.CommonRules.NoDuplicatesAllowedArgs(_ServiceActionTemplateNumberProperty, "[sv].[ServiceActionTemplate]", "ServiceActionTemplateNumber", "ServiceActionTemplateId", Nothing), 0)
    ValidationRules.AddRule(Of ServiceActionTemplate)(AddressOf IsAutomaticUpdated, _IsAutomaticProperty)
    ValidationRules.AddRule(Of ServiceActionTemplate)(AddressOf ProjectValueUpdated, _ProjectProperty, 0)
    ValidationRules.AddRule(Of ServiceActionTemplate)(AddressOf ProjectRequired, _ProjectProperty, 1)
    ValidationRules.AddRule(Of ServiceActionTemplate)(AddressOf Validation.CommonRules.ValidProject, _ProjectProperty, 1)
  End Sub

  ''' <summary>
  ''' Acts only on a real property change of a new template; saved templates keep their number.
  ''' Turning IsAutomatic on writes the placeholder text into the number. Turning it off clears the
  ''' number only if it still holds that placeholder. It always returns True, so it never reports an
  ''' error itself.
  ''' </summary>
  Private Shared Function IsAutomaticUpdated(ByVal target As ServiceActionTemplate, ByVal e As Csla.Validation.RuleArgs) As Boolean
    If (target.RuleState = ValidationRuleState.PropertyHasChanged) Then
      If Not target.IsNew Then
        Return True
      End If
      If (target.IsAutomatic) Then
        target.LoadProperty(_ServiceActionTemplateNumberProperty, TransactionAutoNumber.GetDefaultText())
      Else
        If (target.ServiceActionTemplateNumber.Equals(TransactionAutoNumber.GetDefaultText)) Then
          target.LoadProperty(_ServiceActionTemplateNumberProperty, String.Empty)
        End If
      End If
      ' Reruns the number's own rules so Required and duplicate results match the number just
      ' loaded.
      target.CheckRules(ValidationRuleState.PropertyHasChanged, _ServiceActionTemplateNumberProperty)
      Return True
    End If
    Return True
  End Function
  ''' <summary>
  ''' When projects are forced at header level, a template with at least one line and Project 0 gets
  ''' a warning, not an error, because lines may still be added or the project filled in later. For
  ''' example, ForceProject on, ByHeader, two lines and Project 0 returns False with the warning.
  ''' Every other case is decided by ValidProject.
  ''' </summary>
  Private Shared Function ProjectRequired(ByVal target As ServiceActionTemplate, ByVal e As Csla.Validation.RuleArgs) As Boolean
    If target.Defaults.SV.ForceProject AndAlso target.Defaults.SV.ProjectLevel = Core.Enumerations.TransactionLevelMethod.ByHeader Then
      If (target.Lines.Any()) Then
        If target.Project = 0 Then
          e.Severity = Csla.Validation.RuleSeverity.Warning
          e.Description = "A project will be required"
          Return False
        End If
      End If
    End If
    Return Validation.CommonRules.ValidProject(target, e)
  End Function
  ''' <summary>
  ''' Only runs on a real property change, so fetch and clone rule passes leave the lines untouched.
  ''' </summary>
  Private Shared Function ProjectValueUpdated(ByVal target As ServiceActionTemplate, ByVal e As Csla.Validation.RuleArgs) As Boolean
    If (target.RuleState <> ValidationRuleState.PropertyHasChanged) Then
      Return True
    End If

    ' List-changed events are suspended while the lines are rewritten, so a bound list is not
    ' notified once per line, and they are restored afterwards.
    target.Lines.RaiseListChangedEvents = False
    ' If projects are not kept at header level, any header project is cleared to 0. Under
    ' ByHeader, Project 12 with three lines sets each line's Project to 12.
    If target.Defaults.SV.ProjectLevel <> Core.Enumerations.TransactionLevelMethod.ByHeader Then
      If target.Project <> 0 Then
        target.Project = 0
      End If
    Else
      For Each line As ServiceActionTemplateLine In target.Lines
        line.Project = target.Project
      Next
    End If
    target.Lines.RaiseListChangedEvents = True

    Return True
  End Function
#End Region

#Region " Factory Methods "

  ''' <summary>
  ''' Private, so instances come only from the factory methods and the data portal.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>
  ''' Selects a service action template from the database, using the alternate key
  ''' of "ServiceActionTemplateNumber"
  ''' </summary>
  ''' <param name="templateNumber">The service action template number to fetch</param>
  Public Overloads Shared Function GetObject(ByVal templateNumber As String) As ServiceActionTemplate
    ' Looks up the id for the given number with a parameterised scalar query, then loads the full
    ' object through the integer GetObject overload.
    Dim templateId As Integer? = Core.Data.ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1} WHERE {2} = @Number",
                                              "ServiceActionTemplateId",
                                              "[sv].[ServiceActionTemplate]",
                                              "ServiceActionTemplateNumber"),
                                                                   "@Number", templateNumber)
    If templateId.HasValue Then
      Return GetObject(templateId.Value)
    Else
      ' An unknown number raises DoesNotExistException, so a missing template never comes back as
      ' Nothing.
      Throw New Core.Exception.DoesNotExistException(GetType(ServiceActionTemplate))
    End If
  End Function
#End Region

#Region " Data Access "
  ''' <summary>
  ''' Creates a new instance of the Service Action Template, including any defaults
  ''' for properties and child objects
  ''' </summary>
  Protected Overrides Sub DataPortal_Create()
    ' The Id comes from GetNextId until the first save replaces it with the database value.
    LoadProperty(_IdProperty, GetNextId())
    LoadProperty(_ActiveProperty, True)
    LoadProperty(_LinesProperty, ServiceActionTemplateLineList.NewList)

    ' With automatic numbering the number shows the placeholder text and IsAutomatic is set;
    ' otherwise the number stays unset for the user to enter and IsAutomatic keeps its default.
    If DirectCast(Me, Core.IAutoNoOverride).UseAutomaticNumbering Then
      LoadProperty(_ServiceActionTemplateNumberProperty, TransactionAutoNumber.GetDefaultText)
      LoadProperty(_IsAutomaticProperty, True)
    End If
    MyBase.DataPortal_Create()
  End Sub

  Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceActionTemplate, Integer))
    DataPortal_Fetch(New ReadObjectViewCriteria(criteria.Value))
  End Sub
  Private Sub DataPortal_Fetch(ByVal criteria As ReadObjectViewCriteria)
    Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
      Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "[sv].[getServiceActionTemplate]"
        cmd.Parameters.AddWithValue("@ServiceActionTemplateId", criteria.Value)

        Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
          ' No header row means no such template, so the lines are never read.
          If Not dr.Read() Then
            Throw New Core.Exception.DoesNotExistException(GetType(ServiceActionTemplate))
          End If
          LoadProperty(_IdProperty, dr.GetInteger("ServiceActionTemplateId"))
          LoadProperty(_ServiceActionTemplateNumberProperty, dr.GetString("ServiceActionTemplateNumber"))
          LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
          LoadProperty(_DescriptionProperty, dr.GetString("Description"))
          LoadProperty(_ReferenceProperty, dr.GetString("Reference"))
          LoadProperty(_NotesProperty, dr.GetString("Notes"))
          LoadProperty(_ProjectProperty, dr.GetInteger("ProjectId"))
          LoadProperty(_IsAutomaticProperty, DirectCast(Me, Core.IAutoNoOverride).UseAutomaticNumbering)
          _CreatedBy = dr.GetString("CreatedBy")
          _CreationDateTime = dr.GetDateTime("CreatedOn")
          _LastModifiedBy = dr.GetString("LastModifiedBy")
          _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")

          ' The lines are in the second result set, so NextResult must run before GetList reads
          ' from the same reader.
          dr.NextResult()
          LoadProperty(_LinesProperty, ServiceActionTemplateLineList.GetList(dr))
          ' Rules run in the OnFetch state, for the header and then each line, only when the
          ' object is not being read in read-object mode.
          If Not criteria.ReadObjectMode Then
            CheckRules(ValidationRuleState.OnFetch)
            Lines.ToList().ForEach(Sub(o) o.CheckRules(ValidationRuleState.OnFetch))
          End If
        End Using
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Insert and update share DoInsertUpdate, and the TransactionScope makes the header merge, line
  ''' saves and log entry commit or roll back together.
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
  Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of ServiceActionTemplate, Integer))
    Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
      ' The log entry is written before the delete procedure runs, inside the same transaction.
      Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), Core.Enumerations.ApplicationLogAction.Delete)

      Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "[sv].[deleteServiceActionTemplate]"
        cmd.Parameters.AddWithValue("@ServiceActionTemplateId", criteria.Value)
        cmd.ExecuteNonQuery()
      End Using
    End Using
  End Sub
  Private Sub DoInsertUpdate()
    Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
      ' Only an existing template whose Active flag was just cleared is checked, before anything
      ' is written.
      If Not IsNew AndAlso Not Active AndAlso Me.FieldManager.IsFieldDirty(_ActiveProperty) Then
        Validation.InactiveDeleteRule.CanMakeRecordInactive(Me.GetType, Id, True)
      End If

      Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "[sv].[mergeServiceActionTemplate]"
        ' The real number is drawn from the generator only at the first save of an automatic
        ' template, replacing the placeholder set on create or clone.
        If (Me.IsAutomatic AndAlso Me.IsNew) Then
          LoadProperty(_ServiceActionTemplateNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))
        End If

        ' Both parameters are InputOutput: the procedure returns the database id and the stored
        ' modification time, which are read back below.
        cmd.Parameters.AddWithValue("@ServiceActionTemplateId", Id).Direction = ParameterDirection.InputOutput
        cmd.Parameters.AddWithValue("@LastModifiedOn", Now).Direction = ParameterDirection.InputOutput
        cmd.Parameters.AddWithValue("@ServiceActionTemplateNumber", ServiceActionTemplateNumber)
        cmd.Parameters.AddWithValue("@IsActive", Active)
        cmd.Parameters.AddWithValue("@Description", Description)
        cmd.Parameters.AddWithValue("@Notes", Notes)
        cmd.Parameters.AddWithValue("@Reference", Reference)
        cmd.Parameters.AddWithValue("@ProjectId", Project)
        cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
        cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
        cmd.ExecuteNonQuery()

        LoadProperty(_IdProperty, DirectCast(cmd.Parameters("@ServiceActionTemplateId").Value, Integer))
        _LastModifiedDateTime = DirectCast(cmd.Parameters("@LastModifiedOn").Value, Date)
        _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
        ' IsNew still tells insert from update here, so on an insert the creation user and time
        ' are copied from the modification values.
        If IsNew Then
          _CreationDateTime = _LastModifiedDateTime
          _CreatedBy = _LastModifiedBy
        End If
        ' The lines are saved after the header so they can use the Id just returned.
        FieldManager.UpdateChildren(Me)

        ' Logs Insert or Update by the same IsNew test.
        Calvefen.Vision.Platform.Admin.ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(IsNew, Calvefen.Vision.Platform.Core.Enumerations.ApplicationLogAction.Insert, Calvefen.Vision.Platform.Core.Enumerations.ApplicationLogAction.Update))
      End Using
    End Using
  End Sub
#End Region

  ''' <summary>
  ''' Lets locking code identify the template by its Id and describe it by its Description.
  ''' </summary>
  Private ReadOnly Property LockableObjectId() As Integer Implements Core.ILockableObject.Id
    Get
      Return Me.Id
    End Get
  End Property

  Private ReadOnly Property LockableObjectDescription() As String Implements Core.ILockableObject.Description
    Get
      Return Me.Description
    End Get
  End Property

  ''' <summary>
  ''' The copy keeps its field values but is marked new with a fresh Id, so saving it inserts a
  ''' separate record. Its number is reset to the placeholder or to empty according to the numbering
  ''' mode, and it is made active. The rules are then rerun in the OnFetch state so the new number
  ''' is validated.
  ''' </summary>
  Private Sub CloneAsNew() Implements Core.ICloneAsNew.CloneAsNew
    MyBase.MarkNew()
    SetProperty(_IdProperty, GetNextId())
    If (DirectCast(Me, Core.IAutoNoOverride).UseAutomaticNumbering) Then
      LoadProperty(_ServiceActionTemplateNumberProperty, TransactionAutoNumber.GetDefaultText)
      LoadProperty(_IsAutomaticProperty, True)
    Else
      LoadProperty(_ServiceActionTemplateNumberProperty, String.Empty)
    End If
    LoadProperty(_ActiveProperty, True)

    CheckRules(ValidationRuleState.OnFetch)
  End Sub
End Class
End Namespace
