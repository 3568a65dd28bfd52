' Defines the editable service request template: its validated properties, its automatic code
' numbering, and its load, save and delete through stored procedures in the sv schema. When
' automatic numbering is configured for the type, a new template gets placeholder code text with
' IsAutomatic set, and CanWriteProperty blocks edits to Code. The real number is drawn from
' TransactionAutoNumber only inside DoInsertUpdate. Insert and update both call DoInsertUpdate in
' a transaction scope; it sends every field to one merge procedure, reads back the id and
' timestamp, fills the audit fields and writes an application log entry. A lookup by code resolves
' the id first and then loads by id.
Imports System.Text
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Csla.Security
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Interface
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Common

Namespace Service
  ''' <summary>
  ''' This represents the request template object
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class RequestTemplate
    Inherits CalvefenBusinessBase(Of RequestTemplate)
    Implements ILockableObject
    Implements IAutoNoOverride

#Region " Business Methods "

#Region " Properties "

    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)

    ''' <summary>
    ''' Code must be present, at most 25 characters long, and unique in the template table; the
    ''' uniqueness rule is added in AddBusinessRules.
    ''' </summary>
    <Required(),
      StringLength(25)>
    Public Property Code As String
      Get
        Return GetProperty(_CodeProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_CodeProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Code)

    <Required(),
      StringLength(50)>
    Public Property Description As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_DescriptionProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)

    Public Property Active As Boolean
      Get
        Return GetProperty(_ActiveProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_ActiveProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.Active)

    Public Property ServiceActionTemplate As Integer
      Get
        Return GetProperty(_ServiceActionTemplateProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_ServiceActionTemplateProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _ServiceActionTemplateProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.ServiceActionTemplate)

    <Required()>
    Public Property RequestType As Integer
      Get
        Return GetProperty(_RequestTypeProperty)
      End Get
      Set
        SetProperty(_RequestTypeProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _RequestTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.RequestType)

    <Required()>
    Public Property Department As Integer
      Get
        Return GetProperty(_DepartmentProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_DepartmentProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _DepartmentProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Department)

    <Required()>
    Public Property Priority As Integer
      Get
        Return GetProperty(_PriorityProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_PriorityProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Priority)

    ''' <summary>
    ''' Area has no Required attribute but is still checked by ValidServiceArea in AddBusinessRules.
    ''' </summary>
    Public Property Area As Integer
      Get
        Return GetProperty(_AreaProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_AreaProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _AreaProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Area)

    <Required()>
    Public Property Status As Integer
      Get
        Return GetProperty(_StatusProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_StatusProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _StatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Status)

    Public Property Issue As String
      Get
        Return GetProperty(_IssueProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_IssueProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _IssueProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Issue)

    Public Property Resolution As String
      Get
        Return GetProperty(_ResolutionProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_ResolutionProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _ResolutionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Resolution)


    ''' <summary>
    ''' Asks TransactionAutoNumber on every read whether this class generates its codes; the answer
    ''' is not stored with the object.
    ''' </summary>
    Private ReadOnly Property UseAutomaticNumbering As Boolean Implements IAutoNoOverride.UseAutomaticNumbering
      Get
        Return TransactionAutoNumber.UseAutoGenerator(Me.GetType)
      End Get
    End Property

    ''' <summary>
    ''' Kept per object; a fetch resets it from UseAutomaticNumbering instead of reading it from the
    ''' database.
    ''' </summary>
    Public Property IsAutomatic As Boolean Implements IAutoNoOverride.IsAutomatic
      Get
        Return GetProperty(_IsAutomaticProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_IsAutomaticProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _IsAutomaticProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.IsAutomatic)

#End Region

#Region " Business Rules "

    ''' <summary>
    ''' Names are compared exactly. Code is locked while IsAutomatic is true, so the placeholder or
    ''' generated code can't be typed over. IsAutomatic is locked when the type has no auto
    ''' numbering, so it can only be turned on where a generator exists. LoadProperty calls in this
    ''' class set values without passing through this check.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      If propertyName.Equals("Code") AndAlso Me.IsAutomatic Then
        Return False
      ElseIf propertyName.Equals("IsAutomatic") AndAlso Not Me.UseAutomaticNumbering Then
        Return False
      Else
        Return MyBase.CanWriteProperty(propertyName)
      End If
    End Function

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      With ValidationRules
        ' The arguments name the Code property, the table, its code column and its id column; the
        ' last argument is the rule priority.
        .AddRule(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_CodeProperty, "[sv].[ServiceRequestTemplate]", "Code", "ServiceRequestTemplateId", Nothing), 0)

        ' Each referenced id property gets its own validity rule.
        .AddRule(AddressOf ValidServiceArea, _AreaProperty)
        .AddRule(AddressOf ValidServiceDepartment, _DepartmentProperty)
        .AddRule(AddressOf ValidServicePriority, _PriorityProperty)
        .AddRule(AddressOf ValidServiceRequestType, _RequestTypeProperty)
        .AddRule(AddressOf ValidServiceActionTemplate, _ServiceActionTemplateProperty)


        .AddRule(Of RequestTemplate)(AddressOf IsAutomaticUpdated, _IsAutomaticProperty)
      End With
    End Sub

    ''' <summary>
    ''' Runs when IsAutomatic is checked. When RuleState reads as True, or the template is already
    ''' saved, nothing changes. For a new template, turning IsAutomatic on puts the placeholder text
    ''' into Code. Turning it off clears Code only if it still holds that placeholder, so a typed
    ''' code survives. Code rules then rerun so the required and duplicate checks see the new value.
    ''' It always returns True, so it never marks IsAutomatic invalid.
    ''' </summary>
    Private Shared Function IsAutomaticUpdated(target As RequestTemplate, e As RuleArgs) As Boolean

      If Not CBool(target.RuleState) Then
        If target.IsNew Then

          If target.IsAutomatic Then
            target.LoadProperty(_CodeProperty, TransactionAutoNumber.GetDefaultText)
          Else
            If target.Code.Equals(TransactionAutoNumber.GetDefaultText) Then
              target.LoadProperty(_CodeProperty, String.Empty)
            End If
          End If

          target.CheckRules(ValidationRuleState.PropertyHasChanged, _CodeProperty)
        End If
      End If

      Return True
    End Function

#End Region

#Region "Factory Methods "



    Private Sub New()
    End Sub

    ''' <summary>
    ''' Resolves the code to an id with a scalar query, then loads the full template through the
    ''' integer GetObject overload; an unknown code throws DoesNotExistException before any load.
    ''' </summary>
    Public Overloads Shared Function GetObject(ByVal code As String) As RequestTemplate

      Dim templateId As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1} WHERE {2} = @Code", "ServiceRequestTemplateId", "[sv].[ServiceRequestTemplate]", "Code"), "@Code", code)
      If templateId.HasValue Then
        Return GetObject(templateId.Value)
      Else
        Throw New DoesNotExistException(GetType(RequestTemplate))
      End If

    End Function
#End Region

#Region " Data Access "

    ''' <summary>
    ''' A new template starts active with the id from GetNextId. With auto numbering, Code holds the
    ''' placeholder text until DoInsertUpdate puts a real number in at save.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()
      LoadProperty(_IdProperty, GetNextId)
      LoadProperty(_ActiveProperty, True)

      If UseAutomaticNumbering Then
        LoadProperty(_CodeProperty, TransactionAutoNumber.GetDefaultText)
        LoadProperty(_IsAutomaticProperty, True)
      End If

      MyBase.DataPortal_Create()
    End Sub

    ''' <summary>
    ''' Reads only the first row the procedure returns, and no row throws DoesNotExistException.
    ''' IsAutomatic follows the type's current numbering setting, so a fetched template reports
    ''' automatic whenever the generator is on, which also locks Code through CanWriteProperty.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of RequestTemplate, Integer))
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[sv].[getServiceRequestTemplate]"
          cmd.Parameters.AddWithValue("@ServiceRequestTemplateId", criteria.Value)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            If dr.Read Then
              With dr
                LoadProperty(_IdProperty, .GetInteger("ServiceRequestTemplateId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_ServiceActionTemplateProperty, .GetInteger("ServiceActionTemplateId"))
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                LoadProperty(_PriorityProperty, .GetInteger("PriorityId"))
                LoadProperty(_AreaProperty, .GetInteger("AreaId"))
                LoadProperty(_DepartmentProperty, .GetInteger("DepartmentId"))
                LoadProperty(_RequestTypeProperty, .GetInteger("RequestTypeId"))
                LoadProperty(_StatusProperty, .GetInteger("StatusId"))
                LoadProperty(_IssueProperty, .GetString("Issue"))
                LoadProperty(_ResolutionProperty, .GetString("Resolution"))
                LoadProperty(_IsAutomaticProperty, UseAutomaticNumbering)

                _CreatedBy = .GetString("CreatedBy")
                _CreationDateTime = .GetDateTime("CreatedOn")
                _LastModifiedBy = .GetString("LastModifiedBy")
                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
              End With
            Else
              Throw New DoesNotExistException(GetType(RequestTemplate))
            End If
          End Using
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Insert and update share DoInsertUpdate, so both run the same merge procedure inside a
    ''' transaction scope.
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
    Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of RequestTemplate, Integer))
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        ' The deletion is logged first; then the procedure removes the template by id.
        ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

        Using cmd As SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[sv].[deleteServiceRequestTemplate]"
          cmd.Parameters.AddWithValue("@ServiceRequestTemplateId", criteria.Value)
          cmd.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    Private Sub DoInsertUpdate()
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        ' Only an existing template being saved as inactive is passed to
        ' InactiveDeleteRule.CanMakeRecordInactive; new and active templates skip the call.
        If Not Me.IsNew AndAlso Not Me.Active Then
          InactiveDeleteRule.CanMakeRecordInactive(GetType(RequestTemplate), Me.Id, True)
        End If

        Using cmd As SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[sv].[mergeServiceRequestTemplate]"

          ' A new automatic template gets its real code here, replacing the placeholder just
          ' before the parameters are built; existing templates keep their stored code.
          If IsAutomatic AndAlso MyBase.IsNew Then
            LoadProperty(_CodeProperty, TransactionAutoNumber.GetNext(Me.GetType))
          End If

          ' Both are InputOutput, so the values the procedure leaves in them are read back after
          ' it runs: the id replaces the one held since create, and the stored time replaces the
          ' local Now sent in.
          cmd.Parameters.AddWithValue("@ServiceRequestTemplateId", Me.Id).Direction = ParameterDirection.InputOutput
          cmd.Parameters.AddWithValue("@LastModifiedOn", Now).Direction = ParameterDirection.InputOutput

          cmd.Parameters.AddWithValue("@Code", Me.Code)
          cmd.Parameters.AddWithValue("@Description", Me.Description)
          cmd.Parameters.AddWithValue("@ServiceActionTemplateId", Me.ServiceActionTemplate)
          cmd.Parameters.AddWithValue("@IsActive", Me.Active)
          cmd.Parameters.AddWithValue("@Issue", Me.Issue)
          cmd.Parameters.AddWithValue("@Resolution", Me.Resolution)

          cmd.Parameters.AddWithValue("@PriorityId", Me.Priority)
          cmd.Parameters.AddWithValue("@StatusId", Me.Status)
          cmd.Parameters.AddWithValue("@RequestTypeId", Me.RequestType)
          cmd.Parameters.AddWithValue("@DepartmentId", Me.Department)
          cmd.Parameters.AddWithValue("@AreaId", Me.Area)

          cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
          cmd.Parameters.AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")

          cmd.ExecuteNonQuery()

          Me.LoadProperty(_IdProperty, CType(cmd.Parameters("@ServiceRequestTemplateId").Value, Integer))


          Me._LastModifiedDateTime = CDate(cmd.Parameters("@LastModifiedOn").Value)
          Me._LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
          ' IsNew is still true here because the object is marked old only after the insert method
          ' returns. On an insert, the creation audit fields copy the modification values and the
          ' log records Create. On an update, the creation fields keep their fetched values and
          ' the log records Update.
          If MyBase.IsNew Then
            Me._CreationDateTime = Me._LastModifiedDateTime
            Me._CreatedBy = Me._LastModifiedBy
          End If

          ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(MyBase.IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
        End Using
      End Using
    End Sub

#End Region

#End Region

#Region "ILockable"

    ''' <summary>
    ''' Explicit ILockableObject members forward to the public Id and Description, so locking code
    ''' sees the same values.
    ''' </summary>
    Private ReadOnly Property Id1 As Integer Implements ILockableObject.Id
      Get
        Return Id
      End Get
    End Property

    Private ReadOnly Property Description1 As String Implements ILockableObject.Description
      Get
        Return Description
      End Get
    End Property

#End Region

  End Class
End Namespace
