' Defines an editable child business object for one field in an extended-property template group,
' using CSLA registered properties, rules and the child data portal. Creation and fetch load the
' fields. A Type change resets DefaultValue through OnPropertyChanged and resets FieldLength
' through the DefaultFieldLength rule. Validation rules then check length ranges, default-value
' length and name uniqueness among siblings. Saving runs a merge stored procedure, reads the
' stored Id back and then saves the enumerated-value and transaction-type child lists. Deletion
' clears the transaction types before removing the item row.
Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Admin

  <Serializable()> Public Class ExtendedPropertyTemplateGroupItem
    Inherits CalvefenGeneralBusinessBase(Of ExtendedPropertyTemplateGroupItem)

#Region " Business Properties "

    ''' <summary>
    ''' The Id comes from GetNextId on create or from the database on fetch, and DoInsertUpdate
    ''' replaces it with the value the merge procedure returns.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _GroupIdProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.GroupId)
    ''' <summary>
    ''' Read-only here; set only by the Child_Create overload or by a fetch, and sent to the merge
    ''' procedure as the owning group.
    ''' </summary>
    Public ReadOnly Property GroupId() As Integer
      Get
        Return GetProperty(_GroupIdProperty)
      End Get
    End Property


    Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = _
    RegisterProperty(Of String)(Function(c) c.Name)
    <Required()> _
    <StringLength(100)> _
    Public Property Name() As String
      Get
        Return GetProperty(_NameProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_NameProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _DefaultValueProperty As PropertyInfo(Of Object) = _
    RegisterProperty(Of Object)(Function(c) c.DefaultValue)
    ''' <summary>
    ''' Holds a typed value: Boolean, Date, Decimal or Integer after a fetch, and text for String,
    ''' Enumeration and Memo.
    ''' </summary>
    Public Property DefaultValue() As Object
      Get
        Return GetProperty(_DefaultValueProperty)
      End Get
      Set(ByVal value As Object)
        SetProperty(_DefaultValueProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _TypeProperty As PropertyInfo(Of ExtendedPropertyType) = _
    RegisterProperty(Of ExtendedPropertyType)(Function(c) c.Type)
    <Required()> _
    Public Property Type() As ExtendedPropertyType
      Get
        Return GetProperty(_TypeProperty)
      End Get
      Set(ByVal value As ExtendedPropertyType)
        SetProperty(_TypeProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Records the Type for which FieldLength defaults were last applied, so DefaultFieldLength can
    ''' tell a real type change from a rule re-run.
    ''' </summary>
    Private Shared ReadOnly _OldTypeProperty As PropertyInfo(Of ExtendedPropertyType) = _
    RegisterProperty(Of ExtendedPropertyType)(Function(c) c.OldType)
    <Required()> _
    Private ReadOnly Property OldType() As ExtendedPropertyType
      Get
        Return GetProperty(_OldTypeProperty)
      End Get
    End Property


    Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.SortOrder)
    <Range(0, 100)> _
    Public Property SortOrder() As Integer
      Get
        Return GetProperty(_SortOrderProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_SortOrderProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _TabDescriptionProperty As PropertyInfo(Of String) = _
      RegisterProperty(Of String)(Function(cc) cc.TabDescription, "TabDescription", "Custom Tab 1")
    <Required()> _
    <StringLength(50)> _
    Public Property TabDescription() As String
      Get
        Return GetProperty(_TabDescriptionProperty)
      End Get
      Set(value As String)
        SetProperty(_TabDescriptionProperty, value)
      End Set
    End Property


    Private Shared ReadOnly _FieldLengthProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.FieldLength)
    Public Property FieldLength() As Integer
      Get
        Return GetProperty(_FieldLengthProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_FieldLengthProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _EnumeratedValueProperty As PropertyInfo(Of ExtendedPropertyGroupValueList) = _
    RegisterProperty(Of ExtendedPropertyGroupValueList)(Function(c) c.EnumeratedValues)
    ''' <summary>
    ''' Loaded lazily on first read through the child data portal, with this item as the fetch
    ''' criterion.
    ''' </summary>
    Public ReadOnly Property EnumeratedValues As ExtendedPropertyGroupValueList
      Get
        If Not FieldManager.FieldExists(_EnumeratedValueProperty) Then
          LoadProperty(_EnumeratedValueProperty, DataPortal.FetchChild(Of ExtendedPropertyGroupValueList)(Me))
        End If
        Return GetProperty(_EnumeratedValueProperty)
      End Get
    End Property

    Private Shared ReadOnly _TransactionTypesProperty As PropertyInfo(Of ExtendedPropertyGroupTransactionTypeList) = _
      RegisterProperty(Of ExtendedPropertyGroupTransactionTypeList)(Function(cc) cc.TransactionTypes)
    ''' <summary>
    ''' Loaded lazily on first read for this GroupId and Id, so a new item queries with its
    ''' GetNextId value.
    ''' </summary>
    Public ReadOnly Property TransactionTypes As ExtendedPropertyGroupTransactionTypeList
      Get
        If Not FieldManager.FieldExists(_TransactionTypesProperty) Then
          LoadProperty(_TransactionTypesProperty, ExtendedPropertyGroupTransactionTypeList.GetList(Me.GroupId, Me.Id))
        End If
        Return GetProperty(_TransactionTypesProperty)
      End Get
    End Property


#End Region


    ''' <summary>
    ''' A Type change resets DefaultValue to False for Boolean and to Nothing otherwise. Because
    ''' SetProperty raises the change again, the DefaultValue branch then runs. For example,
    ''' switching String to Boolean sets DefaultValue to False, which is not Nothing, so the nested
    ''' call stops.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(propertyName As String)

      If propertyName.Equals(_TypeProperty.Name) Then
        'If the types have changed clear the default value
        If Me.Type = ExtendedPropertyType.Boolean Then
          SetProperty(_DefaultValueProperty, False)
        Else
          SetProperty(_DefaultValueProperty, Nothing)
        End If

      End If

      If propertyName.Equals(_DefaultValueProperty.Name) Then
        ' Keeps Boolean items from holding a Nothing default. This also stops the recursion, since
        ' setting False again leaves the value unchanged.
        If Me.Type = ExtendedPropertyType.Boolean Then
          If Me.DefaultValue Is Nothing Then
            SetProperty(_DefaultValueProperty, False)
          End If
        End If
      End If

      If propertyName.Equals(_EnumeratedValueProperty.Name) Then
        ' For Enumeration items, the default follows whichever value the enumerated list reports
        ' as its default.
        If Me.Type = ExtendedPropertyType.Enumeration Then
          Me.DefaultValue = Me.EnumeratedValues.GetDefaultValue()
        End If
      End If

      MyBase.OnPropertyChanged(propertyName)
    End Sub

    ''' <summary>
    ''' Ensure we keep child items in sync
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
      ' LoadProperty sets the recomputed default without re-entering OnPropertyChanged. The two
      ' PropertyHasChanged calls then publish the new DefaultValue and the changed list.
      If TypeOf e.ChildObject Is ExtendedPropertyGroupValue Then
        LoadProperty(_DefaultValueProperty, Me.EnumeratedValues.GetDefaultValue)
        PropertyHasChanged(_DefaultValueProperty.Name)
        PropertyHasChanged(_EnumeratedValueProperty.Name)
      ElseIf TypeOf e.ChildObject Is ExtendedPropertyGroupValueList Then
        PropertyHasChanged(_EnumeratedValueProperty.Name)
      ElseIf TypeOf e.ChildObject Is ExtendedPropertyGroupTransactionTypeList Then
        PropertyHasChanged(_TransactionTypesProperty.Name)
      ElseIf TypeOf e.ChildObject Is ExtendedPropertyGroupTransactionType Then
        PropertyHasChanged(_TransactionTypesProperty.Name)
      End If
      MyBase.OnChildChanged(e)
    End Sub

    ''' <summary>
    ''' Type can be written only while the item is new, so saved items keep their type. FieldLength
    ''' is writable only for Decimal and String items.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If propertyName.Equals(_TypeProperty.Name) AndAlso Not Me.IsNew Then
        Return False
      ElseIf propertyName.Equals(_FieldLengthProperty.Name) AndAlso Type <> ExtendedPropertyType.Decimal AndAlso Type <> ExtendedPropertyType.String Then
        Return False
      Else
        Return MyBase.CanWriteProperty(propertyName)
      End If
    End Function

    ''' <summary>
    ''' Type changes run DefaultFieldLength and ValidateEnumeration. The dependent-property links
    ''' make a Type change recheck the FieldLength rules and a FieldLength change recheck the
    ''' DefaultValue rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ValidationRules.AddRule(Of ExtendedPropertyTemplateGroupItem)(AddressOf DefaultFieldLength, _TypeProperty)
      ValidationRules.AddRule(Of ExtendedPropertyTemplateGroupItem)(AddressOf MaximumLength, _DefaultValueProperty)
      ValidationRules.AddRule(Of ExtendedPropertyTemplateGroupItem)(AddressOf ValidateFieldLength, _FieldLengthProperty)
      ValidationRules.AddRule(Of ExtendedPropertyTemplateGroupItem)(AddressOf UniqueNameRequired, _NameProperty)
      ValidationRules.AddRule(Of ExtendedPropertyTemplateGroupItem)(AddressOf ValidateEnumeration, _TypeProperty)
      ValidationRules.AddDependentProperty(_TypeProperty, _FieldLengthProperty)
      ValidationRules.AddDependentProperty(_FieldLengthProperty, _DefaultValueProperty)
    End Sub

    ''' <summary>
    ''' Always passes. Its work is the side effect of emptying the enumerated values whenever the
    ''' type is not Enumeration.
    ''' </summary>
    Private Shared Function ValidateEnumeration(target As ExtendedPropertyTemplateGroupItem, e As Csla.Validation.RuleArgs) As Boolean
      If target.Type <> ExtendedPropertyType.Enumeration Then
        target.EnumeratedValues.Clear()
      End If
      Return True
    End Function

    ''' <summary>
    ''' Compares this item's Name against every sibling in the parent list, ignoring case under the
    ''' current culture and skipping itself. For example, "Colour" next to "COLOUR" fails. An item
    ''' with no parent passes.
    ''' </summary>
    Private Shared Function UniqueNameRequired(target As ExtendedPropertyTemplateGroupItem, e As Csla.Validation.RuleArgs) As Boolean
      'because of a chicken and egg problem with the ExtendedProperty/ExtendedPropertyTemplate this code needs to remain
      If target.Parent Is Nothing Then Return True
      Dim parent As ExtendedPropertyTemplateGroupItemList = DirectCast(target.Parent, ExtendedPropertyTemplateGroupItemList)
      For Each child As ExtendedPropertyTemplateGroupItem In parent
        If child.Name.Equals(target.Name, StringComparison.CurrentCultureIgnoreCase) AndAlso Not child.Equals(target) Then
          e.Description = "This name is already in use"
          Return False
        End If
      Next
      Return True
    End Function

    ''' <summary>
    ''' Returns early when RuleState is set. Within BypassPropertyChecks, the FieldLength writes
    ''' skip the CanWriteProperty lock that would otherwise block them for non-Decimal, non-String
    ''' types.
    ''' </summary>
    Private Shared Function DefaultFieldLength(target As ExtendedPropertyTemplateGroupItem, e As Csla.Validation.RuleArgs) As Boolean

      If target.RuleState Then Return True

      Using target.BypassPropertyChecks
        ' Defaults are applied only when Type differs from OldType. New items start with OldType
        ' Integer, so choosing String gives 255 and choosing Decimal gives 4. Fetched items load
        ' OldType equal to Type, so their stored length is kept.
        If Not target.Type.Equals(target.OldType) Then
          'Changing the type to something that has a field length of NULL need to default a field length
          If target.Type = ExtendedPropertyType.String Then
            target.FieldLength = 255
          ElseIf target.Type = ExtendedPropertyType.Decimal Then
            target.FieldLength = 4
          Else
            target.FieldLength = 0
          End If

          ' Recording the applied type stops later runs of this rule from overwriting a length the
          ' user has since entered.
          target.LoadProperty(_OldTypeProperty, target.Type)
        End If
      End Using

      Return True
    End Function

    ''' <summary>
    ''' Applies only to String items with a default. For example, FieldLength 10 with "Hello world!"
    ''' (12 characters) fails. The message is set before the comparison so it is ready whenever the
    ''' result is False.
    ''' </summary>
    Private Shared Function MaximumLength(target As ExtendedPropertyTemplateGroupItem, e As Csla.Validation.RuleArgs) As Boolean

      If target.Type = ExtendedPropertyType.String Then
        ' Check maximum length of String field
        If Not target.DefaultValue Is Nothing Then
          e.Description = String.Format("Value cannot be longer than {0} characters", target.FieldLength)
          Return target.DefaultValue.ToString.Length <= target.FieldLength
        End If
      End If
      Return True
    End Function

    Private Shared Function TrimDecimalDefaultValue(target As ExtendedPropertyTemplateGroupItem, e As Csla.Validation.RuleArgs) As Boolean
      'Round decimal to desired length
      If target.Type = ExtendedPropertyType.Decimal AndAlso Not target.DefaultValue Is Nothing Then
        target.DefaultValue = Math.Round(Convert.ToDecimal(target.DefaultValue), target.FieldLength, MidpointRounding.AwayFromZero)
      End If
      Return True
    End Function

    ''' <summary>
    ''' String lengths must be 1 to 255 and Decimal lengths 1 to 18. Other types are not checked, so
    ''' their 0 length from DefaultFieldLength passes.
    ''' </summary>
    Private Shared Function ValidateFieldLength(target As ExtendedPropertyTemplateGroupItem, e As Csla.Validation.RuleArgs) As Boolean
      If target.Type = ExtendedPropertyType.String Then
        If target.FieldLength < 1 OrElse target.FieldLength > 255 Then
          e.Description = "The field length must be between 1 and 255"
          Return False
        End If
      End If

      If target.Type = ExtendedPropertyType.Decimal Then
        If target.FieldLength < 1 OrElse target.FieldLength > 18 Then
          e.Description = "Decimals must be between 1 and 18"
          Return False
        End If
      End If

      Return True
    End Function

#Region " Factory Methods "

    ''' <summary>
    ''' Goes through the child data portal, which calls the Child_Create overload that takes the
    ''' group id.
    ''' </summary>
    Public Shared Function NewObject(GroupId As Integer) As ExtendedPropertyTemplateGroupItem
      Return DataPortal.CreateChild(Of ExtendedPropertyTemplateGroupItem)(GroupId)
    End Function

    ''' <summary>
    ''' The data portal routes the reader to Child_Fetch, which reads the current row.
    ''' </summary>
    Public Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader) As ExtendedPropertyTemplateGroupItem
      Return DataPortal.FetchChild(Of ExtendedPropertyTemplateGroupItem)(edr)
    End Function

    ''' <summary>
    ''' Private, so instances are built only through the factory methods and the data portal.
    ''' </summary>
    Private Sub New()
      MyBase.New()
      Me.DisableIEditableObject = True
    End Sub

    ''' <summary>
    ''' Sets OldType to Integer, so the first Type change to String or Decimal triggers a
    ''' FieldLength default. MarkDirty makes the new item part of the next save.
    ''' </summary>
    Protected Overrides Sub Child_Create()
      LoadProperty(_IdProperty, Me.GetNextId)
      LoadProperty(_OldTypeProperty, ExtendedPropertyType.Integer)
      MyBase.Child_Create()
      MarkDirty()
    End Sub

    Protected Overloads Sub Child_Create(GroupID As Integer)
      LoadProperty(_IdProperty, Me.GetNextId)
      LoadProperty(_GroupIdProperty, GroupID)
      LoadProperty(_OldTypeProperty, ExtendedPropertyType.Integer)
      MyBase.Child_Create()
      MarkDirty()
    End Sub

    Private Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader)
      With edr
        LoadProperty(_IdProperty, .GetInteger("ExtendedPropertyTemplateGroupItemId"))
        LoadProperty(_IdProperty, .GetInteger("ExtendedPropertyTemplateGroupItemId"))
        LoadProperty(_GroupIdProperty, .GetInteger("ExtendedPropertyTemplateGroupId"))
        LoadProperty(_NameProperty, .GetString("Name"))
        LoadProperty(_SortOrderProperty, .GetInteger("SortOrder"))
        LoadProperty(_TypeProperty, .GetEnum(Of ExtendedPropertyType)("Type"))
        LoadProperty(_OldTypeProperty, .GetEnum(Of ExtendedPropertyType)("Type"))
        LoadProperty(_FieldLengthProperty, .GetInteger("FieldLength"))
        LoadProperty(_TabDescriptionProperty, .GetString("TabDescription"))
        ' An empty or null stored default leaves DefaultValue unset. Otherwise the text is
        ' converted according to the item's Type.
        Dim oDefaultValue As String = .GetString("DefaultValue")
        If Not String.IsNullOrEmpty(oDefaultValue) Then
          Select Case GetProperty(_TypeProperty)
            Case ExtendedPropertyType.Boolean
              Dim boolDefault As Boolean
              ' Accepts "True" or "False" in any case. Otherwise "1" means True and any other
              ' text, such as "0", means False.
              If Boolean.TryParse(oDefaultValue, boolDefault) Then
                LoadProperty(_DefaultValueProperty, boolDefault)
              ElseIf oDefaultValue.Equals("1") Then
                LoadProperty(_DefaultValueProperty, True)
              Else
                LoadProperty(_DefaultValueProperty, False)
              End If
            Case ExtendedPropertyType.Date
              Dim dateDefault As Date
              ' Date and Decimal parsing use the current culture. For Date, Decimal and Integer,
              ' unparsable text leaves DefaultValue unset.
              If Date.TryParse(oDefaultValue, dateDefault) Then
                LoadProperty(_DefaultValueProperty, dateDefault)
              End If
            Case ExtendedPropertyType.Decimal
              Dim decDefault As Decimal
              If Decimal.TryParse(oDefaultValue, decDefault) Then
                LoadProperty(_DefaultValueProperty, decDefault)
              End If
            Case ExtendedPropertyType.Integer
              Dim intDefault As Integer
              If Integer.TryParse(oDefaultValue, intDefault) Then
                LoadProperty(_DefaultValueProperty, intDefault)
              End If
            Case ExtendedPropertyType.String
              'Character limiting performed on UI level not here
              LoadProperty(_DefaultValueProperty, oDefaultValue)
            Case ExtendedPropertyType.Enumeration
              'Default value set using field template on display
              LoadProperty(_DefaultValueProperty, oDefaultValue)
            Case ExtendedPropertyType.Memo
              LoadProperty(_DefaultValueProperty, oDefaultValue)
          End Select
        End If
      End With
      MarkDirty()
    End Sub


    Private Sub Child_Update(parent As ExtendedPropertyTemplate)
      DoInsertUpdate(parent)
    End Sub

    Private Sub Child_Insert(parent As ExtendedPropertyTemplate)
      DoInsertUpdate(parent)
    End Sub

    ''' <summary>
    ''' Clears the transaction types and pushes that change through FieldManager.UpdateChildren
    ''' before the item row is deleted. The log entry is written before the delete runs.
    ''' </summary>
    Protected Overrides Sub Child_DeleteSelf()
      Me.TransactionTypes.Clear()
      FieldManager.UpdateChildren()
      Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        ApplicationLog.WriteEntry(Me.Id, Me.GetType, ApplicationLogAction.Delete)
        Using cmd = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          ' Only the fixed table and column names are formatted in, and the id is passed as a
          ' parameter.
          cmd.CommandText = String.Format("DELETE FROM {0} WHERE {1} = @ExtendedPropertyTemplateGroupItemId", "[admin].[ExtendedPropertyTemplateGroupItem]", "ExtendedPropertyTemplateGroupItemId")
          With cmd
            .Parameters.AddWithValue("@ExtendedPropertyTemplateGroupItemId", Me.Id)
            .ExecuteNonQuery()
          End With
        End Using
      End Using
    End Sub
    ''' <summary>
    ''' Routes a parent-driven delete to the same code as a self-delete.
    ''' </summary>
    Protected Sub Child_Delete()
      Child_DeleteSelf()
    End Sub

    ''' <summary>
    ''' Marks every transaction type dirty so the whole list is rewritten with this item after the
    ''' merge.
    ''' </summary>
    Private Sub DoInsertUpdate(parent As ExtendedPropertyTemplate)
      Me.TransactionTypes.MarkAllDirty()

      Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand
          With cmd
            .CommandType = CommandType.StoredProcedure
            .CommandText = "[admin].[mergeExtendedPropertyTemplateGroupItem]"
            .Parameters.AddWithValue("@ExtendedPropertyTemplateGroupId", Me.GroupId)
            .Parameters.AddWithValue("@Name", Me.Name)
            .Parameters.AddWithValue("@Type", Me.Type)
            ' A Nothing default is sent as DBNull.
            .Parameters.AddWithValue("@DefaultValue", If(Me.DefaultValue Is Nothing, DBNull.Value, Me.DefaultValue))
            .Parameters.AddWithValue("@SortOrder", Me.SortOrder)
            .Parameters.AddWithValue("@FieldLength", Me.FieldLength)
            .Parameters.AddWithValue("@TabDescription", Me.TabDescription)
            ' The item is stored as active when at least one transaction type is active.
            .Parameters.AddWithValue("@IsActive", Me.TransactionTypes.Where(Function(c) c.IsActive).Count > 0)
            ' The Id is sent in and read back through this InputOutput parameter, so the
            ' procedure's stored Id replaces the one set on create.
            Dim p = New SqlParameter("@ExtendedPropertyTemplateGroupItemId", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput}
            .Parameters.Add(p)
            p.Value = Me.Id
            .ExecuteNonQuery()
            LoadProperty(_IdProperty, p.Value)


            ' Runs after the Id is loaded, so the child lists are saved against the stored Id with
            ' this item as their parent.
            DataPortal.UpdateChild(TransactionTypes, Me)

            FieldManager.UpdateChildren(Me)
            ' IsNew still holds its pre-save value here, which decides whether the entry is logged
            ' as an Insert or an Update.
            ApplicationLog.WriteEntry(Me.Id, Me.GetType, "Custom Fields", If(Me.IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
          End With
        End Using
      End Using
    End Sub

#End Region


  End Class

End Namespace
