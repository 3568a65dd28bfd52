' Common base for editable business objects. It gates create, fetch, save and delete on the
' current principal's permissions for the type, hands out negative temporary ids, and wraps the
' validation rules with a switchable rule state and recursive collection of broken rules from
' children. Save runs the permission checks, then OnBeforeClone, then the base save, then
' OnAfterSave on the returned object and a flush of the detail info cache. DeleteObject refuses
' locked records and runs two delete rules before the portal delete. CheckRules overloads that
' take a state hold it in RuleState only while the rules run.
Imports Calvefen.Vision.Platform.Extensions

Namespace Core
<Serializable()>
Public MustInherit Class CalvefenGeneralBusinessBase(Of T As CalvefenGeneralBusinessBase(Of T))
    Inherits Csla.BusinessBase(Of T)
    Implements IGetAllBrokenRules
    Implements Transaction.ICheckRules
    Implements IHasId

    Public MustOverride ReadOnly Property Id As Integer Implements IHasId.Id

    ''' <summary>
    ''' Shared by all objects of the same closed type T. It starts at -1 and counts down, so every
    ''' id handed out is at or below -1, which GetObject treats as new.
    ''' </summary>
    Private Shared _NextID As Integer = -1
    ''' <summary>
    ''' Guards _NextID so two threads cannot receive the same id.
    ''' </summary>
    Private Shared ReadOnly _LockObj As New Object()

    Protected Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' Registers a property that carries attribute rules; the rules themselves come from the
    ''' property's attributes (Required, StringLength, PositiveRange), which the flags name.
    ''' </summary>
    Protected Overloads Shared Function RegisterProperty(Of P)(propertyLambdaExpression As System.Linq.Expressions.Expression(Of Func(Of T, P)), friendlyName As String, relationship As Csla.RelationshipTypes, ParamArray ruleFlags() As Data.ValueObjects.RuleFlags) As Csla.PropertyInfo(Of P)
        Return RegisterProperty(Of P)(propertyLambdaExpression, friendlyName, relationship)
    End Function

    Public Overloads Shared Function CanAdd() As Boolean

        Return Security.Principal.CurrentPrincipal.CanAddObject(GetType(T).FullName)

    End Function

    Public Overloads Shared Function CanEdit() As Boolean

        Return Security.Principal.CurrentPrincipal.CanEditObject(GetType(T).FullName)

    End Function

    Public Overloads Shared Function CanDelete() As Boolean

        Return Security.Principal.CurrentPrincipal.CanDeleteObject(GetType(T).FullName)

    End Function

    Public Overloads Shared Function CanAccess() As Boolean

        Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(T).FullName)

    End Function

    ''' <summary>
    ''' Derived classes return True to let Save skip its Add, Edit and Delete checks; the shared
    ''' GetObject and DeleteObject checks are unaffected.
    ''' </summary>
    Protected Overridable ReadOnly Property BypassSecurityChecks As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns the current value, then decrements it: the first call returns -1, the next -2, and
    ''' so on.
    ''' </summary>
    Protected Function GetNextId() As Integer
        SyncLock _LockObj
            GetNextId = _NextID
            _NextID -= 1
        End SyncLock
    End Function

    Protected Overridable Sub OnBeforeClone()

    End Sub

    ''' <summary>
    ''' Runs on the returned object after a successful save, and on the original object when the
    ''' data portal throws.
    ''' </summary>
    Protected Overridable Sub OnAfterSave()

    End Sub

    Public Overrides Function Save() As T
        If Not BypassSecurityChecks Then
            ' New objects need Add rights, existing objects that are not deleted need Edit, and
            ' deleted ones need Delete; a new object marked deleted is checked for both Add and
            ' Delete.
            If IsNew AndAlso Not CanAdd() Then Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(T).Name))
            If Not IsNew And Not IsDeleted AndAlso Not CanEdit() Then Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(T).Name))
            If IsDeleted AndAlso Not CanDelete() Then Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Delete", GetType(T).Name))
        End If

        OnBeforeClone()
        Try
            Dim Obj As T = MyBase.Save
            ' The base save returns another instance, so the hook runs on that object, not on Me.
            CType(Obj, CalvefenGeneralBusinessBase(Of T)).OnAfterSave()
            ' The cache is flushed only after a successful save; a failed save leaves it as it
            ' was.
            DetailInfoCache.GetCache.Flush()
            Return Obj
        Catch exp As Csla.DataPortalException
            ' On a data portal failure the hook still runs, on Me, before the exception is
            ' rethrown; other exception types skip it.
            OnAfterSave()
            Throw
        End Try
    End Function

    Public Overloads Shared Function GetObject(Id As Integer) As T

        Dim obj As T

        ' An id of zero or below means a new object. GetObject(-3) therefore creates a fresh
        ' object, and the -3 never reaches the portal.
        If Id <= 0 Then

            If CanAdd() = False Then Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(T).Name))

            obj = Csla.DataPortal.Create(Of T)()

        Else

            ' A positive id needs either Edit or Access rights; either one is enough to fetch.
            If CanEdit() = False AndAlso CanAccess() = False Then Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(T).Name))

            obj = Csla.DataPortal.Fetch(Of T)(New Csla.SingleCriteria(Of T, Integer)(Id))

        End If

        Return obj

    End Function

    ''' <summary>
    ''' Fetches with the read-mode criteria and, unlike GetObject, checks no permissions.
    ''' </summary>
    Friend Overloads Shared Function ReadObject(Id As Integer) As T

        Return Csla.DataPortal.Fetch(Of T)(New ReadObjectViewCriteria(Id, True))

    End Function


    ''' <summary>
    ''' Steps run in order: permission, lock check, the two delete rules, then the portal delete and
    ''' cache flush. The permission and lock checks throw before anything is deleted.
    ''' </summary>
    Public Overloads Shared Sub DeleteObject(Id As Integer)

        If CanDelete() = False Then Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Delete", GetType(T).Name))

        Dim LockedBy As String = ""

        If LockManager.GetManager.IsRecordLocked(GetType(T), Id, LockedBy) Then
            Throw New Exception.InvalidLockException("record", LockedBy)
        End If

        Validation.InactiveDeleteRule.CanDeleteRecord(GetType(T), Id, True)
        Validation.HasTransactionsRule.CanDeleteRecord(GetType(T), Id, True)

        Csla.DataPortal.Delete(Of T)(New Csla.SingleCriteria(Of T, Integer)(Id))
        DetailInfoCache.GetCache.Flush()
    End Sub

    ''' <summary>
    ''' RuleState is a managed property so rules can read it. Its registered default is
    ''' PropertyHasChanged, so rules see that state unless a CheckRules overload sets another.
    ''' </summary>
    Private Shared ReadOnly _RuleStateProperty As Csla.PropertyInfo(Of Validation.ValidationRuleState) = RegisterProperty(Of Validation.ValidationRuleState)(Function(c) c.RuleState, "RuleState", Validation.ValidationRuleState.PropertyHasChanged)

    Protected ReadOnly Property RuleState As Validation.ValidationRuleState
        Get
            Return GetProperty(_RuleStateProperty)
        End Get
    End Property

    Public Overridable Overloads Sub CheckRules() Implements Transaction.ICheckRules.CheckRules
        MyBase.ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Sets RuleState so the rules run under the given state, then restores the previous state in
    ''' Finally, even if a rule throws. It calls the overridable CheckRules(), so a derived override
    ''' also runs under that state.
    ''' </summary>
    Public Overridable Overloads Sub CheckRules(state As Validation.ValidationRuleState) Implements Transaction.ICheckRules.CheckRules
        Dim CurrentState As Validation.ValidationRuleState = RuleState
        Try
            LoadProperty(_RuleStateProperty, state)
            CheckRules()
        Finally
            LoadProperty(_RuleStateProperty, CurrentState)
        End Try
    End Sub

    Public Overloads Sub CheckRules(propertyInfo As Csla.Core.IPropertyInfo) Implements Transaction.ICheckRules.CheckRules
        MyBase.ValidationRules.CheckRules(propertyInfo)
    End Sub

    Public Overloads Sub CheckRules(propertyName As String) Implements Transaction.ICheckRules.CheckRules
        MyBase.ValidationRules.CheckRules(propertyName)
    End Sub

    ''' <summary>
    ''' Same save-and-restore pattern, limited to the rules of one property.
    ''' </summary>
    Public Overloads Sub CheckRules(state As Validation.ValidationRuleState, propertyName As String) Implements Transaction.ICheckRules.CheckRules
        Dim CurrentState As Validation.ValidationRuleState = RuleState
        Try
            LoadProperty(_RuleStateProperty, state)
            CheckRules(propertyName)
        Finally
            LoadProperty(_RuleStateProperty, CurrentState)
        End Try
    End Sub

    ''' <summary>
    ''' Same save-and-restore pattern, for the property given by its info.
    ''' </summary>
    Public Overloads Sub CheckRules(state As Validation.ValidationRuleState, propertyInfo As Csla.Core.IPropertyInfo) Implements Transaction.ICheckRules.CheckRules
        Dim CurrentState As Validation.ValidationRuleState = RuleState
        Try
            LoadProperty(_RuleStateProperty, state)
            CheckRules(propertyInfo)
        Finally
            LoadProperty(_RuleStateProperty, CurrentState)
        End Try
    End Sub

    ''' <summary>
    ''' Collects this object's broken rules, then walks its children. A child object that implements
    ''' IGetAllBrokenRules adds its rules recursively only when it is invalid. A child editable
    ''' collection adds the rules of every item that implements the interface, valid or not. An
    ''' object with no fields returns an empty list.
    ''' </summary>
    Public Function GetAllBrokenRules() As List(Of Csla.Validation.BrokenRule) Implements IGetAllBrokenRules.GetAllBrokenRules

        Dim BrokenRules As New List(Of Csla.Validation.BrokenRule)
        If Me.FieldManager.HasFields() Then

            BrokenRules.AddRange(BrokenRulesCollection)

            For Each child In Me.FieldManager.GetChildren
                If TypeOf (child) Is IGetAllBrokenRules AndAlso CType(child, Csla.Core.IEditableBusinessObject) IsNot Nothing AndAlso Not CType(child, Csla.Core.IEditableBusinessObject).IsValid Then
                    BrokenRules.AddRange(CType(child, IGetAllBrokenRules).GetAllBrokenRules)
                ElseIf TypeOf (child) Is Csla.Core.IEditableCollection Then
                    For Each item In CType(child, System.Collections.IEnumerable)
                        If TypeOf (item) Is IGetAllBrokenRules Then
                            BrokenRules.AddRange(CType(item, IGetAllBrokenRules).GetAllBrokenRules)
                        End If
                    Next
                End If
            Next
        End If

        Return BrokenRules
    End Function

    ''' <summary>
    ''' Appends to list2 instead of returning a list. Each of this object's rules is recorded with
    ''' ObjectLevel, Treelevel and this Id. Children are found through every registered property's
    ''' field data and receive the property name and Treelevel + 1. For example, a root at level 0
    ''' with an invalid child in property Lines records the child's rules at level 1, tagged Lines.
    ''' </summary>
    Public Sub GetAllChildrenBrokenRules(list2 As List(Of Validation.BrokenRuleInfo), ObjectLevel As String, Treelevel As Integer) Implements IGetAllBrokenRules.GetAllChildrenBrokenRules

        If Me.FieldManager.HasFields() Then
            For Each brokenRule In BrokenRulesCollection
                list2.Add(Validation.BrokenRuleInfo.GetObject(ObjectLevel.ToFriendlyName, Nothing, brokenRule, Treelevel, Id))
            Next
            For Each property1 In Me.FieldManager.GetRegisteredProperties()
                If Me.FieldManager.GetFieldData(property1) IsNot Nothing Then
                    Dim value = Me.FieldManager.GetFieldData(property1).Value
                    If TypeOf (value) Is IGetAllBrokenRules AndAlso TryCast(value, Csla.Core.IEditableBusinessObject) IsNot Nothing Then
                        If Not CType(value, Csla.Core.IEditableBusinessObject).IsValid Then
                            CType(value, IGetAllBrokenRules).GetAllChildrenBrokenRules(list2, property1.Name, Treelevel + 1)
                        End If
                    ElseIf TypeOf (value) Is Csla.Core.IEditableCollection Then
                        For Each item In CType(value, System.Collections.IEnumerable)
                            If TypeOf (item) Is IGetAllBrokenRules Then
                                CType(item, IGetAllBrokenRules).GetAllChildrenBrokenRules(list2, property1.Name, Treelevel + 1)
                            End If
                        Next
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Results build up in the ByRef flags and are never reset here, so callers pass them in as
    ''' False. An error, when findError is set, ends the search at once, and the errorFound checks
    ''' stop every level of the recursion. Warnings and information only set their flags, and the
    ''' scan goes on.
    ''' </summary>
    Public Sub BrokenRuleExists(findError As Boolean, findWarning As Boolean, findInformation As Boolean, ByRef errorFound As Boolean, ByRef warningFound As Boolean, ByRef informationFound As Boolean) Implements IGetAllBrokenRules.BrokenRuleExists

        If Me.FieldManager.HasFields() Then
            For Each brokenRule In BrokenRulesCollection
                Select Case brokenRule.Severity
                    Case Csla.Validation.RuleSeverity.Error
                        If findError Then
                            errorFound = True
                            Exit Sub
                        End If
                    Case Csla.Validation.RuleSeverity.Warning
                        If findWarning Then
                            warningFound = True
                        End If
                    Case Csla.Validation.RuleSeverity.Information
                        If findInformation Then
                            informationFound = True
                        End If
                End Select
            Next
            For Each child In Me.FieldManager.GetChildren
                If TypeOf (child) Is IGetAllBrokenRules AndAlso CType(child, Csla.Core.IEditableBusinessObject) IsNot Nothing AndAlso Not CType(child, Csla.Core.IEditableBusinessObject).IsValid Then
                    CType(child, IGetAllBrokenRules).BrokenRuleExists(findError, findWarning, findInformation, errorFound, warningFound, informationFound)
                    If errorFound Then Exit Sub
                ElseIf TypeOf (child) Is Csla.Core.IEditableCollection Then
                    For Each item In CType(child, System.Collections.IEnumerable)
                        If TypeOf (item) Is IGetAllBrokenRules Then
                            CType(item, IGetAllBrokenRules).BrokenRuleExists(findError, findWarning, findInformation, errorFound, warningFound, informationFound)
                            If errorFound Then Exit Sub
                        End If
                    Next
                End If
            Next
        End If

    End Sub

    Public Function GetBrokenRuleInfo() As List(Of Validation.BrokenRuleInfo) Implements IGetAllBrokenRules.GetBrokenRuleInfo

        ' Rules are re-run in the OnUpdate state first, so the list reflects current values rather
        ' than the last check.
        CheckRules(Validation.ValidationRuleState.OnUpdate)

        Dim list2 As New List(Of Validation.BrokenRuleInfo)

        If Me.FieldManager.HasFields() Then
            ' The root is tagged with its friendly type name at tree level 0.
            Me.GetAllChildrenBrokenRules(list2, Me.GetType.Name.ToFriendlyName, 0)
        End If

        Return list2

    End Function

    ''' <summary>
    ''' Unless a derived class overrides it, saving an object marked deleted reaches this method and
    ''' throws. Deletion goes through DeleteObject's criteria-based portal delete.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        Throw New InvalidProgramException("This method should never be called by Calvefen Programmer")
    End Sub

    ''' <summary>
    ''' Criteria carrying an id and a read-mode flag for the fetch code. ReadObject sets the flag to
    ''' True, and the one-argument constructor leaves it False.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ReadObjectViewCriteria
        Inherits Csla.CriteriaBase

        Public ReadOnly Property Value As Integer
        Public ReadOnly Property ReadObjectMode As Boolean

        Public Sub New(ObjectId As Integer)
            Value = ObjectId
            ReadObjectMode = False
        End Sub

        Public Sub New(ObjectId As Integer, ReadObjectMode As Boolean)
            Value = ObjectId
            Me.ReadObjectMode = ReadObjectMode
        End Sub

    End Class

End Class
End Namespace
