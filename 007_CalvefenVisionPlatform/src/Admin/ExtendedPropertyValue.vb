' Manages the permitted values of an extended property template item. Each ExtendedPropertyValue
' carries a value string, a default flag and OldValue, the value as last read or saved. Rules keep
' values unique among siblings, and when one item becomes default they clear the flag on every
' other sibling. The list loads the rows for one template item id. Each child saves through a
' merge procedure that receives the template item id, Value and OldValue, and deletion is also
' addressed by OldValue.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin

  <Serializable()> Public Class ExtendedPropertyValue
    Inherits Core.CalvefenGeneralBusinessBase(Of ExtendedPropertyValue)

    ''' <summary>
    ''' Items have no id of their own; saves and deletes address the row by template item id plus
    ''' OldValue.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return -1
      End Get
    End Property

    Private Shared ValueProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Value", "Value"))

    <Validation.Required()>
    <Validation.StringLength(150)>
    Public Property Value As String
      Get
        Return GetProperty(ValueProperty)
      End Get
      Set(value As String)
        SetProperty(ValueProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Holds the value as last loaded or saved and has no setter; DoInsertUpdate and
    ''' Child_DeleteSelf use it to address the stored row.
    ''' </summary>
    Private Shared OldValueProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("OldValue", "OldValue"))

    Public ReadOnly Property OldValue As String
      Get
        Return GetProperty(OldValueProperty)
      End Get
    End Property

    Private Shared IsDefaultProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("IsDefault", "IsDefault"))

    Public Property IsDefault As Boolean
      Get
        Return GetProperty(IsDefaultProperty)
      End Get
      Set(value As Boolean)
        SetProperty(IsDefaultProperty, value)
      End Set
    End Property

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ValidationRules.AddRule(Of ExtendedPropertyValue)(AddressOf UniqueValuesRequired, ValueProperty)
      ValidationRules.AddRule(Of ExtendedPropertyValue)(AddressOf SingleDefaultOnly, IsDefaultProperty)
    End Sub

    ''' <summary>
    ''' Fails with "This value is already in use" when any other item in the parent list has the
    ''' same Value; an item not yet in a list always passes. Only the item being changed is marked
    ''' broken. Example: the list holds "Red" and "Blue"; setting the second item to "Red" breaks
    ''' it, while the first stays valid.
    ''' </summary>
    Private Shared Function UniqueValuesRequired(target As ExtendedPropertyValue, e As Csla.Validation.RuleArgs) As Boolean
      If target.Parent Is Nothing Then Return True

      Dim theList As ExtendedPropertyValueList = DirectCast(target.Parent, ExtendedPropertyValueList)
      For Each prop_value In theList
        If prop_value.Value = target.Value AndAlso Not prop_value.Equals(target) Then
          e.Description = "This value is already in use"
          Return False
        End If
      Next

      Return True
    End Function

    ''' <summary>
    ''' When this item becomes default, sets IsDefault False on every other item. Each of those sets
    ''' reruns this rule, which returns at once because the flag is now False. Clearing the flag
    ''' picks no replacement, so a list can end up with no default. The rule always reports valid.
    ''' </summary>
    Private Shared Function SingleDefaultOnly(target As ExtendedPropertyValue, e As Csla.Validation.RuleArgs) As Boolean
      If target.Parent Is Nothing Then Return True

      Dim theList As ExtendedPropertyValueList = DirectCast(target.Parent, ExtendedPropertyValueList)
      If Not target.IsDefault Then Return True

      For Each prop_value In theList
        If Not prop_value.Equals(target) Then
          prop_value.IsDefault = False
        End If
      Next
      Return True
    End Function

    ''' <summary>
    ''' Creates a blank child through the child data portal; both list AddNew paths use it.
    ''' </summary>
    Friend Shared Function NewEnumeratedValue() As ExtendedPropertyValue
      Return DataPortal.CreateChild(Of ExtendedPropertyValue)()
    End Function

    Friend Shared Function GetEnumeratedValue(dr As ExtendedSafeDataReader) As ExtendedPropertyValue
      Return DataPortal.FetchChild(Of ExtendedPropertyValue)(dr)
    End Function

    Private Sub New()
      DisableIEditableObject = True
    End Sub

    ''' <summary>
    ''' Value and OldValue start equal, so an item that is never edited saves with both parameters
    ''' the same.
    ''' </summary>
    Private Sub Child_Fetch(dr As ExtendedSafeDataReader)
      With dr
        LoadProperty(ValueProperty, .GetString("Value"))
        LoadProperty(OldValueProperty, .GetString("Value"))
        LoadProperty(IsDefaultProperty, .GetBoolean("IsDefault"))
      End With
    End Sub

    Private Sub Child_Insert(ByVal Parent As ExtendedPropertyTemplateItem)
      DoInsertUpdate(Parent)
    End Sub

    Private Sub Child_Update(ByVal Parent As ExtendedPropertyTemplateItem)
      DoInsertUpdate(Parent)
    End Sub

    ''' <summary>
    ''' Uses OldValue, so a value edited before removal still deletes the row as it was stored.
    ''' </summary>
    Private Sub Child_DeleteSelf(Parent As ExtendedPropertyTemplateItem)
      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[admin].[deleteExtendedPropertyValue]"
          With cmd.Parameters
            .AddWithValue("@ExtendedPropertyTemplateItemId", Parent.Id)
            .AddWithValue("@Value", OldValue)
          End With
          cmd.ExecuteNonQuery()
        End Using
      End Using

    End Sub

    Private Sub DoInsertUpdate(ByVal Parent As ExtendedPropertyTemplateItem)
      Using connCtx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = connCtx.Connection.CreateCommand()
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[admin].[mergeExtendedPropertyValue]"
          cmd.Parameters.AddWithValue("@ExtendedPropertyTemplateItemId", Parent.Id)
          cmd.Parameters.AddWithValue("@Value", Value)
          cmd.Parameters.AddWithValue("@OldValue", OldValue)
          cmd.Parameters.AddWithValue("@IsDefault", IsDefault)
          cmd.ExecuteNonQuery()
        End Using
      End Using

      LoadProperty(OldValueProperty, Value)
    End Sub
  End Class

  <Serializable()>
  Public Class ExtendedPropertyValueList
    Inherits Core.CalvefenBusinessListBase(Of ExtendedPropertyValueList, ExtendedPropertyValue)

    ''' <summary>
    ''' Serves data binding's add-new; the child starts blank and not default.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
      Dim child As ExtendedPropertyValue = ExtendedPropertyValue.NewEnumeratedValue
      Me.Add(child)
      Return child
    End Function

    Public Overloads Function AddNew(Value As String) As ExtendedPropertyValue
      Return AddNew(Value, False)
    End Function

    ''' <summary>
    ''' The child is added before Value and IsDefault are set, so it already has the list as parent
    ''' and the uniqueness and single-default rules compare it with its siblings.
    ''' </summary>
    Public Overloads Function AddNew(Value As String, IsDefault As Boolean) As ExtendedPropertyValue
      Dim child = ExtendedPropertyValue.NewEnumeratedValue()
      Me.Add(child)
      child.Value = Value
      child.IsDefault = IsDefault
      Return child
    End Function

    ''' <summary>
    ''' Returns the first default item's value, or String.Empty when no item is default or the list
    ''' is empty.
    ''' </summary>
    Public Function GetDefaultValue() As String
      For Each value In Me
        If value.IsDefault Then Return value.Value
      Next
      Return String.Empty
    End Function

    Private Sub New()
      'default to allowing add/edit/remove actions
      'use AllowNew, AllowEdit, AllowRemove = False
      'in child objects to constrain insert/update/delete
      'operations
      AllowNew = True
      AllowEdit = True
      AllowRemove = True
    End Sub

    ''' <summary>
    ''' Loads every stored value for the given template item id. List-change events are off during
    ''' the loop, so bound controls are not notified once per row.
    ''' </summary>
    Private Sub Child_Fetch(ByVal ExtendedPropertyTemplateItemId As Integer)
      Using connCtx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = connCtx.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Id", "[admin].[ExtendedPropertyValue]", "ExtendedPropertyTemplateItemId")
          cmd.Parameters.AddWithValue("@Id", ExtendedPropertyTemplateItemId)

          Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
            RaiseListChangedEvents = False
            While dr.Read()
              Me.Add(ExtendedPropertyValue.GetEnumeratedValue(dr))
            End While
            RaiseListChangedEvents = True
          End Using

        End Using
      End Using
    End Sub

  End Class

End Namespace
