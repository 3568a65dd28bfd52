' Holds one action right of a role: the flags saying which of add, edit, delete and access the
' action supports, and the role's editable grants for each. The grants are CSLA managed
' properties, and their business rules adjust them. A grant the action does not support is
' switched back off. Granting add, edit or delete also grants access, and withdrawing access
' withdraws the other three, except in the "Transaction" group. GetObject builds the object from a
' reader row, choosing create or fetch, and both load through Fetch; saving goes through
' DoInsertUpdate, whose merge procedure returns the row id.
Imports Calvefen.Vision.Platform.Core.Data
Imports CSLA
Imports Calvefen.Vision.Platform.Validation

Namespace Admin
  <Serializable()>
  Public Class ActionRight
    Inherits Core.CalvefenGeneralBusinessBase(Of ActionRight)

#Region " Properties "
    ''' <summary>
    ''' Row id of the role-to-action link; it stays -1 until loaded and is replaced by the value the
    ''' merge procedure returns after each save.
    ''' </summary>
    Private _id As Integer = -1
    Private _actionRightId As Integer = -1
    ''' <summary>
    ''' The four ...Allowed fields are plain fields set only by Fetch, so they are not tracked for
    ''' changes, and the grant rules treat them as fixed limits.
    ''' </summary>
    Private _addActionAllowed As Boolean = False
    Private _editActionAllowed As Boolean = False
    Private _deleteActionAllowed As Boolean = False
    Private _accessViewActionAllowed As Boolean = False
    Private _name As String = String.Empty
    Private _group As String = String.Empty
    Private _subGroup As String = String.Empty
    Private _module As String = String.Empty
    Private _feature As String = String.Empty

    Public Overrides ReadOnly Property Id As Integer
      Get
        Return _id
      End Get
    End Property

    Public Property CanAddAction As Boolean
      Get
        Return GetProperty(_canAddActionProperty)
      End Get
      Set(value As Boolean)
        SetProperty(_canAddActionProperty, value)
      End Set
    End Property

    Public ReadOnly Property AddActionAllowed As Boolean
      Get
        Return _addActionAllowed
      End Get
    End Property

    Public Property CanEditAction As Boolean
      Get
        Return GetProperty(_canEditActionProperty)
      End Get
      Set(value As Boolean)
        SetProperty(_canEditActionProperty, value)
      End Set
    End Property

    Public ReadOnly Property EditActionAllowed As Boolean
      Get
        Return _editActionAllowed
      End Get
    End Property

    Public Property CanDeleteAction As Boolean
      Get
        Return GetProperty(_canDeleteActionProperty)
      End Get
      Set(value As Boolean)
        SetProperty(_canDeleteActionProperty, value)
      End Set
    End Property

    Public ReadOnly Property DeleteActionAllowed As Boolean
      Get
        Return _deleteActionAllowed
      End Get
    End Property

    Public Property CanAccessAction As Boolean
      Get
        Return GetProperty(_canAccessViewActionProperty)
      End Get
      Set(value As Boolean)
        SetProperty(_canAccessViewActionProperty, value)
      End Set
    End Property

    Public ReadOnly Property AccessActionAllowed As Boolean
      Get
        Return _accessViewActionAllowed
      End Get
    End Property

    Public ReadOnly Property Name As String
      Get
        Return _name
      End Get
    End Property

    Public ReadOnly Property [Group] As String
      Get
        Return _group
      End Get
    End Property

    Public ReadOnly Property SubGroup As String
      Get
        Return _subGroup
      End Get
    End Property

    Public ReadOnly Property [Module] As String
      Get
        Return _module
      End Get
    End Property

    Public ReadOnly Property Feature As String
      Get
        Return _feature
      End Get
    End Property

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Only these four properties are set through SetProperty, so only they fire the rules added in
    ''' AddBusinessRules, and their values are what DoInsertUpdate saves.
    ''' </summary>
    Private Shared ReadOnly _canAddActionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanAddAction)
    Private Shared ReadOnly _canEditActionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanEditAction)
    Private Shared ReadOnly _canDeleteActionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanDeleteAction)
    Private Shared ReadOnly _canAccessViewActionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanAccessAction)

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      'Action Rights: Can Edit, Can Add, Can Access, Can Delete
      ValidationRules.AddRule(Of ActionRight)(AddressOf CheckAccess, _canAddActionProperty)
      ' Add, edit and delete share one rule, which tells them apart through e.PropertyName; access
      ' has its own rule.
      ValidationRules.AddRule(Of ActionRight)(AddressOf CheckAccess, _canEditActionProperty)
      ValidationRules.AddRule(Of ActionRight)(AddressOf CheckAccess, _canDeleteActionProperty)
      ValidationRules.AddRule(Of ActionRight)(AddressOf CheckAccessView, _canAccessViewActionProperty)
    End Sub

    ''' <summary>
    ''' Adjusts the access grant and always returns True, so it never leaves the object invalid.
    ''' Setting access True when AccessActionAllowed is False sets it back to False. Clearing access
    ''' on an action that does allow access clears add, edit and delete unless Group is
    ''' "Transaction". Each reset goes through the property setters and reruns the matching rule,
    ''' which then ends at once because the value is now False. Example: group "Reports" with all
    ''' four granted; clearing CanAccessAction makes the other three False.
    ''' </summary>
    Private Shared Function CheckAccessView(target As ActionRight, e As Csla.Validation.RuleArgs) As Boolean
      If e.PropertyName = _canAccessViewActionProperty.Name Then
        If target.CanAccessAction Then
          If Not target.AccessActionAllowed Then
            target.CanAccessAction = False
          End If
        Else
          'Disabling appropriate dependency regarding Access property desabling.
          If target.AccessActionAllowed Then
            ' In the Transaction group, add, edit and delete do not depend on access; CheckAccess
            ' skips the same group when it grants access.
            If target.Group <> "Transaction" Then
              If target.CanAddAction Then
                target.CanAddAction = False
              End If
              If target.CanEditAction Then
                target.CanEditAction = False
              End If
              If target.CanDeleteAction Then
                target.CanDeleteAction = False
              End If
            End If
          End If
        End If
      End If

      Return True
    End Function

    ''' <summary>
    ''' In the first branch, a flag (add, edit or delete) that was set True while its ...Allowed
    ''' field is False is written back to False by name. That works because e.PropertyName matches
    ''' the public property name the property was registered from. In the second branch, a flag that
    ''' ends True pulls in access. Example: group "Reports", AccessActionAllowed True,
    ''' CanAccessAction False; setting CanEditAction True with EditActionAllowed True sets
    ''' CanAccessAction True, and its own rule keeps it. Always returns True.
    ''' </summary>
    Private Shared Function CheckAccess(target As ActionRight, e As Csla.Validation.RuleArgs) As Boolean
      If (e.PropertyName = _canAddActionProperty.Name AndAlso target.CanAddAction AndAlso Not target.AddActionAllowed) OrElse
       (e.PropertyName = _canEditActionProperty.Name AndAlso target.CanEditAction AndAlso Not target.EditActionAllowed) OrElse
       (e.PropertyName = _canDeleteActionProperty.Name AndAlso target.CanDeleteAction AndAlso Not target.DeleteActionAllowed) Then

        ' The late-bound set reruns this rule with the flag now False, and that run passes through
        ' both branches without changing anything.
        CallByName(target, e.PropertyName, CallType.Set, False)
        Return True
      End If

      'Enabling appropriate dependency to Access property here.
      If e.PropertyName = _canAddActionProperty.Name AndAlso target.CanAddAction OrElse
       e.PropertyName = _canEditActionProperty.Name AndAlso target.CanEditAction OrElse
       e.PropertyName = _canDeleteActionProperty.Name AndAlso target.CanDeleteAction Then

        ' Access is granted only outside the Transaction group and only when the action supports
        ' access.
        If Not target.CanAccessAction AndAlso target.Group <> "Transaction" Then
          If Not target.CanAccessAction AndAlso target.AccessActionAllowed Then
            target.CanAccessAction = True
          End If
        End If
      End If

      Return True
    End Function

#End Region
#Region " Factory Methods "

    ''' <summary>
    ''' A RoleActionRightId of zero or less means no stored link yet, so the row becomes a new
    ''' child, which CSLA saves through Child_Insert. A positive id gives an existing child, saved
    ''' through Child_Update.
    ''' </summary>
    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As ActionRight
      If dr.GetInt32("RoleActionRightId") <= 0 Then
        Return DataPortal.CreateChild(Of ActionRight)(dr)
      Else
        Return DataPortal.FetchChild(Of ActionRight)(dr)
      End If
    End Function

    Private Sub New()
      DisableIEditableObject = True
    End Sub

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
      Fetch(dr)
    End Sub

    ''' <summary>
    ''' Loads the same columns as a fetch before the base create, so a new link still shows the
    ''' action's names and allowed flags.
    ''' </summary>
    Protected Overloads Sub Child_Create(ByVal dr As ExtendedSafeDataReader)
      Fetch(dr)
      MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' LoadProperty sets the grants without running the business rules or marking the object
    ''' changed, so stored grants appear as read, even where they exceed the Allowed flags.
    ''' </summary>
    Private Sub Fetch(ByVal dr As ExtendedSafeDataReader)
      With dr
        _id = .GetInt32("RoleActionRightId")
        _actionRightId = .GetInt32("ActionRightId")
        _name = .GetString("ActionRight")
        _group = .GetString("BusinessObjectGroup")
        _subGroup = .GetString("BusinessObjectSubgroup")
        _module = .GetString("Module")
        _feature = .GetString("Description")
        _addActionAllowed = .GetBoolean("AddAllowed")
        _editActionAllowed = .GetBoolean("EditAllowed")
        _deleteActionAllowed = .GetBoolean("DeleteAllowed")
        _accessViewActionAllowed = .GetBoolean("AccessAllowed")
        LoadProperty(_canAddActionProperty, .GetBoolean("CanAdd"))
        LoadProperty(_canEditActionProperty, .GetBoolean("CanEdit"))
        LoadProperty(_canDeleteActionProperty, .GetBoolean("CanDelete"))
        LoadProperty(_canAccessViewActionProperty, .GetBoolean("CanAccess"))
      End With
    End Sub

    Private Sub Child_Update(parent As Role)
      DoInsertUpdate(parent)
    End Sub


    Private Sub Child_Insert(parent As Role)
      DoInsertUpdate(parent)
    End Sub

    ''' <summary>
    ''' Insert and update share one merge procedure, keyed by the parent role's Id and the action
    ''' id.
    ''' </summary>
    Private Sub DoInsertUpdate(parent As Role)
      Using connCtx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = connCtx.Connection.CreateCommand

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[admin].[mergeRoleActionRight]"

          With cmd.Parameters
            .AddWithValue("@RoleId", parent.Id)
            .AddWithValue("@ActionRightId", _actionRightId)
            .AddWithValue("@CanAdd", ReadProperty(_canAddActionProperty))
            .AddWithValue("@CanEdit", ReadProperty(_canEditActionProperty))
            .AddWithValue("@CanDelete", ReadProperty(_canDeleteActionProperty))
            .AddWithValue("@CanAccess", ReadProperty(_canAccessViewActionProperty))

            ' The current Id goes in and the procedure's id comes out; storing it in _id means the
            ' next save of this object sends the stored id.
            With .AddWithValue("@RoleActionRightId", Id)
              .Direction = ParameterDirection.InputOutput
              cmd.ExecuteNonQuery()
              _id = DirectCast(.Value, Integer)
            End With
          End With

        End Using
      End Using

    End Sub

#End Region

  End Class
End Namespace
