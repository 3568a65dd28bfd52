' Represents one custom field of a business object: its definition (name, type, tab, sort order,
' length, active flag, default) and a value. Every assignment to the value or the default passes
' through ParseValue, which converts it to the field's declared type. Validation rules on the
' value check text length, enumeration membership and required-ness. The parent
' ExtendedPropertyList fills InitialValue and supplies ObjectType for loading enumeration values.
' ExtendedPropertyDescriptor exposes one named field as a PropertyDescriptor so data binding can
' read and write it on IExtendedProperty or IExtendedPropertyInfoList components.
Imports System.Linq
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports System.ComponentModel

Namespace Core.ExtendedProperties

  <Serializable>
  Public Class ExtendedProperty
    Inherits CalvefenGeneralBusinessBase(Of ExtendedProperty)
    Implements ICloneAsNew
    Implements IExtendedPropertyItem


#Region " Properties "

    Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
    Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Private Shared ReadOnly _DefaultProperty As PropertyInfo(Of Object) = RegisterProperty(Of Object)(Function(c) c.DefaultValue)
    Private Shared ReadOnly _ValueProperty As PropertyInfo(Of Object) = RegisterProperty(Of Object)(Function(c) c.ObjectValue)
    ''' <summary>
    ''' Keeps the value from before the latest enumeration assignment, so CheckEnumeration can put
    ''' it back when the new value is rejected.
    ''' </summary>
    Private Shared ReadOnly _OldValueProperty As PropertyInfo(Of Object) = RegisterProperty(Of Object)(Function(c) c.OldObjectValue)
    Private Shared ReadOnly _TypeProperty As PropertyInfo(Of ExtendedPropertyType) = RegisterProperty(Of ExtendedPropertyType)(Function(c) c.Type)
    Private Shared ReadOnly _EnumerationProperty As PropertyInfo(Of ExtendedPropertyValues) = RegisterProperty(Of ExtendedPropertyValues)(Function(c) c.EnumerationValues)

    Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortOrder)
    Private Shared ReadOnly _FieldLengthProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.FieldLength)
    Private Shared ReadOnly _TabNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TabName)

    ''' <summary>
    ''' Items have no key of their own and are always -1; the list looks them up by Name.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return -1
      End Get
    End Property

    Public Property Name() As String
      Get
        Return GetProperty(_NameProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(_NameProperty, Value)
      End Set
    End Property

    Public Property Active() As Boolean
      Get
        Return GetProperty(_IsActiveProperty)
      End Get
      Set(ByVal Value As Boolean)
        SetProperty(_IsActiveProperty, Value)
      End Set
    End Property

    Public Property DefaultValue() As Object
      Get
        Return GetProperty(_DefaultProperty)
      End Get
      Private Set(ByVal Value As Object)
        ' The default is stored already converted by ParseValue, so its runtime type follows Type.
        SetProperty(_DefaultProperty, ParseValue(Value))
      End Set
    End Property

    Public Property ObjectValue() As Object
      Get
        Return GetProperty(_ValueProperty)
      End Get
      Set(ByVal Value As Object)
        ' ParseValue reads Type, so Type must be set before a value is assigned, or the value is
        ' converted under the wrong type. For Boolean, Integer, Decimal and Date fields, text that
        ' does not parse is stored as Nothing.
        SetProperty(_ValueProperty, ParseValue(value))
      End Set
    End Property

    Private Property OldObjectValue As Object
      Get
        Return GetProperty(_OldValueProperty)
      End Get
      Set(ByVal value As Object)
        SetProperty(_OldValueProperty, value)
      End Set
    End Property

    Public Property Type() As ExtendedPropertyType
      Get
        Return GetProperty(_TypeProperty)
      End Get
      Set(ByVal Value As ExtendedPropertyType)
        SetProperty(_TypeProperty, Value)
      End Set
    End Property

    Public ReadOnly Property EnumerationValues As ExtendedPropertyValues
      Get
        ' The allowed values are loaded once, on first read, and cached in the field manager. This
        ' requires Parent to be an ExtendedPropertyList, because its ObjectType and this field's
        ' Name select the list.
        If Not FieldManager.FieldExists(_EnumerationProperty) Then
          LoadProperty(_EnumerationProperty, ExtendedPropertyValues.GetList(CType(Me.Parent, ExtendedPropertyList).ObjectType, Name))
        End If
        Return GetProperty(_EnumerationProperty)
      End Get
    End Property

    'Friend so that ExtendedPropertyList can set it
    Friend WriteOnly Property InitialValue As Object
      Set(ByVal Value As Object)
        ' MarkOld after the assignment makes the field count as existing, not new, for the next
        ' save.
        ObjectValue = Value
        MarkOld()
      End Set
    End Property

    Public ReadOnly Property SortOrder() As Integer
      Get
        Return GetProperty(_SortOrderProperty)
      End Get
    End Property

    Public ReadOnly Property FieldLength() As Integer
      Get
        Return GetProperty(_FieldLengthProperty)
      End Get
    End Property

    Public ReadOnly Property TabName() As String
      Get
        Return GetProperty(_TabNameProperty)
      End Get
    End Property

#End Region

    Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
      ' A change inside the allowed-values child list is raised as a change of EnumerationValues,
      ' so binding and rules on that property are notified.
      If TypeOf e.ChildObject Is ExtendedPropertyValues Then
        PropertyHasChanged(_EnumerationProperty.Name)
      End If
      MyBase.OnChildChanged(e)
    End Sub

    ''' <summary>
    ''' Converts raw input to the CLR type for Type. Null input gives an empty string for
    ''' Enumeration, Character and Memo fields, and Nothing for all other types.
    ''' </summary>
    Friend Function ParseValue(ByVal Value As Object) As Object
      Dim PropertyValue As Object = Nothing

      If Value IsNot Nothing Then
        Select Case Type
          Case ExtendedPropertyType.Boolean
            Dim strBool = Convert.ToString(Value)
            Dim parsedBool As Boolean
            ' Boolean.TryParse accepts "True" or "false" in any letter case. Otherwise only the
            ' strings "1" and "0" map to True and False, and anything else gives Nothing.
            If Not Boolean.TryParse(strBool, parsedBool) Then
              If Value.Equals("1") Then
                PropertyValue = True
              ElseIf Value.Equals("0") Then
                PropertyValue = False
              End If
            Else
              PropertyValue = Boolean.Parse(Convert.ToString(Value))
            End If
          Case ExtendedPropertyType.Integer
            Dim i As Integer
            ' Text after the first "." is dropped before parsing, so "12.9" gives 12 and "-3.5"
            ' gives -3, which is truncation rather than rounding. Values beyond the Integer range
            ' fail TryParse and give Nothing.
            If Convert.ToString(Value).Contains(".") Then
              If Integer.TryParse(Convert.ToString(Value).Substring(0, Convert.ToString(Value).IndexOf(".")), i) Then
                PropertyValue = i
              End If
            Else
              If Integer.TryParse(Convert.ToString(Value), i) Then
                PropertyValue = i
              End If
            End If
          Case ExtendedPropertyType.Decimal
            Dim i As Decimal
            ' Decimal and Date parsing use the current culture, so "1,5" and "1.5" can give
            ' different results on different machines.
            If Decimal.TryParse(Convert.ToString(Value), i) Then
              PropertyValue = i
            End If
          Case ExtendedPropertyType.Date
            Dim d As Date
            If Date.TryParse(Convert.ToString(Value), d) Then
              PropertyValue = d
            End If
          Case ExtendedPropertyType.Enumeration
            If Parent IsNot Nothing Then
              If Not EnumerationValues.ContainsKey(ObjectValue.ToString()) Then
                ' Every enumeration branch records the current value in OldObjectValue before
                ' returning the new text.
                OldObjectValue = ObjectValue
                PropertyValue = Value.ToString()
              Else
                OldObjectValue = ObjectValue
                PropertyValue = Value.ToString()
              End If
            Else
              OldObjectValue = ObjectValue
              PropertyValue = Value.ToString()
            End If
          Case Else
            ' Character, Memo and any other types are stored as text.
            PropertyValue = Value.ToString
        End Select
      Else
        If Type = ExtendedPropertyType.Enumeration OrElse _
           Type = ExtendedPropertyType.Character OrElse _
           Type = ExtendedPropertyType.Memo Then
          PropertyValue = String.Empty
        End If
      End If

      Return PropertyValue
    End Function

    Public Sub MarkAsClean()
      ' Clears the dirty flag and marks the field as existing, so a save sees it as unchanged.
      MyBase.MarkClean()
      MarkOld()
    End Sub

#Region " Business Rules "

    Protected Overrides Sub AddBusinessRules()

      MyBase.AddBusinessRules()

      ' All three rules are attached to the value property and run whenever it changes.
      ValidationRules.AddRule(Of ExtendedProperty)(AddressOf CheckFieldLength, _ValueProperty)
      ValidationRules.AddRule(Of ExtendedProperty)(AddressOf CheckEnumeration, _ValueProperty)
      ValidationRules.AddRule(Of ExtendedProperty)(AddressOf CheckRequired, _ValueProperty)

    End Sub

    Private Shared Function CheckRequired(ByVal target As ExtendedProperty, ByVal e As Csla.Validation.RuleArgs) As Boolean

      ' A field whose default is not blank becomes mandatory. With a default of "N", a value of "
      ' " or Nothing fails this rule.
      If target.DefaultValue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(target.DefaultValue.ToString()) AndAlso
         String.IsNullOrWhiteSpace(target.ObjectValue?.ToString()) Then
        e.Description = $"Value is required for custom field {target.Name} in {target.TabName}."
        Return False
      Else
        Return True
      End If

    End Function

    Private Shared Function CheckFieldLength(ByVal target As ExtendedProperty, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If e.PropertyName.Equals(_ValueProperty.Name) Then
        If target.Type = ExtendedPropertyType.Character Then
          ' Applies only to Character fields. ParseValue turns null input for these into an empty
          ' string, so the length is measured on text. For example, with FieldLength 10, an
          ' 11-character value fails.
          If target.ObjectValue.ToString.Length > target.FieldLength Then
            e.Description = String.Format("Field Length exceeded. Field Length is : {0} ", target.FieldLength)
            e.Severity = Csla.Validation.RuleSeverity.Error
            Return False
          End If
        End If
      End If

      Return True

    End Function

    Private Shared Function CheckEnumeration(ByVal target As ExtendedProperty, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If e.PropertyName.Equals(_ValueProperty.Name) Then
        If target.Type = ExtendedPropertyType.Enumeration Then
          ' Membership is tested on the value's string form against the keys of EnumerationValues.
          If target.ObjectValue IsNot Nothing AndAlso
             Not target.EnumerationValues.ContainsKey(target.ObjectValue.ToString) Then

            e.Description = String.Format("Field value {0} is not in the set of allowed values.  Value is not changed.", target.ObjectValue)
            e.Severity = Csla.Validation.RuleSeverity.Warning
            ' LoadProperty restores the previous value directly, without ParseValue and without
            ' re-running rules, and the rule reports only a Warning.
            target.LoadProperty(_ValueProperty, target.OldObjectValue)
            Return False
          End If
        End If
      End If

      Return True

    End Function

#End Region

    Private Sub New()
      ' The private constructor means instances come from the data portal. IEditableObject
      ' behaviour is switched off for data binding.
      DisableIEditableObject = True
    End Sub

    Private Overloads Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
      With dr
        LoadProperty(_NameProperty, .GetString("Name"))
        ' Type is loaded first because the ParseValue calls below depend on it. The value and the
        ' default both come from the DefaultValue column, so a fetched field starts at its default
        ' until the list applies stored values.
        LoadProperty(_TypeProperty, CType(.GetByte("Type"), ExtendedPropertyType))
        LoadProperty(_ValueProperty, ParseValue(.GetValue("DefaultValue")))
        LoadProperty(_DefaultProperty, ParseValue(.GetValue("DefaultValue")))
        LoadProperty(_TabNameProperty, .GetString("TabDescription"))
        LoadProperty(_SortOrderProperty, .GetInteger("SortOrder"))
        LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
        LoadProperty(_FieldLengthProperty, .GetInteger("FieldLength"))
      End With
    End Sub

    Public Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
      ' Marks the field new, so the next save treats it as an insert.
      Me.MarkNew()
    End Sub
#Region "IExtendedPropertyItem"

    ''' <summary>
    ''' The explicit interface members below return the matching public properties unchanged.
    ''' </summary>
    Private ReadOnly Property IExtendedPropertyItem_Name As String Implements IExtendedPropertyItem.Name
      Get
        Return Name
      End Get
    End Property

    Private ReadOnly Property IExtendedPropertyItem_ObjectValue As Object Implements IExtendedPropertyItem.ObjectValue
      Get
        Return ObjectValue
      End Get
    End Property

    Private ReadOnly Property IExtendedPropertyItem_DefaultValue As Object Implements IExtendedPropertyItem.DefaultValue
      Get
        Return DefaultValue
      End Get
    End Property


    Private ReadOnly Property IExtendedPropertyItem_Type As ExtendedPropertyType Implements IExtendedPropertyItem.Type
      Get
        Return Type
      End Get
    End Property

    Private ReadOnly Property IExtendedPropertyItem_EnumerationValues As ExtendedPropertyValues Implements IExtendedPropertyItem.EnumerationValues
      Get
        Return EnumerationValues
      End Get
    End Property

    Private ReadOnly Property IExtendedPropertyItem_TabName As String Implements IExtendedPropertyItem.TabName
      Get
        Return TabName
      End Get
    End Property

    Private ReadOnly Property IExtendedPropertyItem_SortOrder As Integer Implements IExtendedPropertyItem.SortOrder
      Get
        Return SortOrder
      End Get
    End Property

    Private ReadOnly Property IExtendedPropertyItem_FieldLength As Integer Implements IExtendedPropertyItem.FieldLength
      Get
        Return FieldLength
      End Get
    End Property

    Private ReadOnly Property IExtendedPropertyItem_Active As Boolean Implements IExtendedPropertyItem.Active
      Get
        Return Active
      End Get
    End Property

#End Region

  End Class

  ''' <summary>
  ''' Carries an object type string on a property, readable through ObjectType.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Property)>
  Public Class ExtendedPropertyObjectAttribute
    Inherits Attribute

    Public Sub New(ByVal ObjectType As String)
      _ObjectType = ObjectType
    End Sub

    Private _ObjectType As String

    Public ReadOnly Property ObjectType() As String
      Get
        Return _ObjectType
      End Get
    End Property
  End Class

  Public Class ExtendedPropertyDescriptor
    Inherits PropertyDescriptor

    Public Sub New(extProperty As ExtendedProperty, ComponentType As Type)
      Me.New(extProperty.Name, extProperty.Type)
      _componentType = ComponentType
    End Sub

    ''' <summary>
    ''' Numeric, Date and Boolean fields map to nullable CLR types so an empty value can be bound.
    ''' Every other field type is exposed as String.
    ''' </summary>
    Public Sub New(name As String, propertyType As ExtendedPropertyType)
      MyBase.New(name, Nothing)
      _name = name

      Select Case propertyType
        Case ExtendedPropertyType.Integer : _propertyType = GetType(Integer?)
        Case ExtendedPropertyType.Date : _propertyType = GetType(Date?)
        Case ExtendedPropertyType.Boolean : _propertyType = GetType(Boolean?)
        Case ExtendedPropertyType.Decimal : _propertyType = GetType(Decimal?)
        Case Else : _propertyType = GetType(String)
      End Select

    End Sub

    Public Overrides Function CanResetValue(component As Object) As Boolean
      Return False
    End Function

    Public Overrides ReadOnly Property ComponentType As Type
      Get
        Return _componentType
      End Get
    End Property

    Public Overrides Function GetValue(component As Object) As Object
      ' Info-list components are read through GetCustomField. Any other component must implement
      ' IExtendedProperty, and the field is then looked up by name.
      Dim isCustomFieldInfoList = TryCast(component, IExtendedPropertyInfoList)
      If isCustomFieldInfoList Is Nothing Then
        Return CType(component, IExtendedProperty).ExtendedProperties(_name).ObjectValue
      End If
      Return isCustomFieldInfoList.ExtendedProperties.GetCustomField(_name)
    End Function

    Public Overrides ReadOnly Property IsReadOnly As Boolean
      Get
        ' This compares type identity, so it is True only when the component type is exactly the
        ' interface type, not a class that implements it.
        Return _componentType Is GetType(IExtendedPropertyInfoList)
      End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As Type
      Get
        Return _propertyType
      End Get
    End Property

    Public Overrides Sub ResetValue(component As Object)
      ' no op
    End Sub

    Public Overrides Sub SetValue(component As Object, value As Object)
      ' Assigning through ObjectValue runs ParseValue and the validation rules, as any other edit
      ' does.
      CType(component, IExtendedProperty).ExtendedProperties(_name).ObjectValue = value
    End Sub

    Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
      Return True
    End Function

    Private _name As String
    Private _componentType As Type
    Private _propertyType As Type

  End Class

End Namespace
