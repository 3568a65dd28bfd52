' Models one field definition inside an extended-property template: its name, data type, default
' value, field length, tab, sort order, active flag and, for enumeration fields, its list of
' allowed values. Property-change hooks and validation rules keep these values consistent with the
' chosen type. Changing Type resets the default value and the field length, and the enumerated
' values set the default for enumeration fields. Items are created or fetched as children of
' ExtendedPropertyTemplateItemList, which supplies the siblings checked by the unique-name rule.
' Saving merges the row through a stored procedure, reads back the stored Id and then saves the
' enumerated values.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.ExtendedProperties


Namespace Admin

    ''' <summary>
    ''' Instances come only from NewObject or GetObject, because the constructor is private.
    ''' </summary>
    <Serializable()> _
    Public Class ExtendedPropertyTemplateItem
        Inherits CalvefenGeneralBusinessBase(Of ExtendedPropertyTemplateItem)

#Region " Business Properties "

        ''' <summary>
        ''' Set by GetNextId on create and replaced by the Id the merge procedure returns on save;
        ''' it is also the key used to fetch EnumeratedValues.
        ''' </summary>
        Private Shared _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return MyBase.GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded only from a fetched row; new items leave it at its default.
        ''' </summary>
        Private Shared _TemplateIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TemplateId)
        Public ReadOnly Property TemplateId As Integer
            Get
                Return MyBase.GetProperty(_TemplateIdProperty)
            End Get
        End Property

        Private Shared _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
        <Required()>
        <StringLength(100)>
        Public Property Name As String
            Get
                Return GetProperty(_NameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Typed as Object because the stored value follows Type: Child_Fetch loads a Boolean,
        ''' Date, Decimal, Integer or String here.
        ''' </summary>
        Private Shared _DefaultValueProperty As PropertyInfo(Of Object) = RegisterProperty(Of Object)(Function(c) c.DefaultValue)
        Public Property DefaultValue As Object
            Get
                Return GetProperty(_DefaultValueProperty)
            End Get
            Set(ByVal value As Object)
                SetProperty(_DefaultValueProperty, value)
            End Set
        End Property

        Private Shared _TypeProperty As PropertyInfo(Of ExtendedPropertyType) = RegisterProperty(Of ExtendedPropertyType)(Function(c) c.Type)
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
        ''' Holds the last Type for which DefaultFieldLength applied its length defaults; while Type
        ''' equals it, FieldLength is left alone. Child_Fetch loads it equal to Type, so lengths
        ''' read from the database are kept.
        ''' </summary>
        Private Shared _OldTypeProperty As PropertyInfo(Of ExtendedPropertyType) = RegisterProperty(Of ExtendedPropertyType)(Function(c) c.OldType)
        <Required()> _
        Private ReadOnly Property OldType() As ExtendedPropertyType
            Get
                Return GetProperty(_OldTypeProperty)
            End Get
        End Property

        Private Shared _SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortOrder)
        <Range(0, 100)>
        Public Property SortOrder As Integer
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SortOrderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The third RegisterProperty argument is the default, so new items start on "Custom Tab
        ''' 1".
        ''' </summary>
        Private Shared _TabDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TabDescription, "TabDescription", "Custom Tab 1")
        <Required()>
        <StringLength(50)>
        Public Property TabDescription As String
            Get
                Return GetProperty(_TabDescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TabDescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' For String items this is the maximum default-value length, 1 to 255; for Decimal items
        ''' it is the number of decimals, 1 to 18. CanWriteProperty blocks it for every other type.
        ''' </summary>
        Private Shared _FieldLengthProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.FieldLength)
        Public Property FieldLength As Integer
            Get
                Return GetProperty(_FieldLengthProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_FieldLengthProperty, Value)
            End Set
        End Property

        Private Shared _EnumeratedValueProperty As PropertyInfo(Of ExtendedPropertyValueList) = RegisterProperty(Of ExtendedPropertyValueList)(Function(c) c.EnumeratedValues)
        Public ReadOnly Property EnumeratedValues As ExtendedPropertyValueList
            Get
                ' Loaded lazily on first access by fetching the child list keyed by this item's
                ' Id; later reads return the same loaded list.
                If Not FieldManager.FieldExists(_EnumeratedValueProperty) Then
                    LoadProperty(_EnumeratedValueProperty, DataPortal.FetchChild(Of ExtendedPropertyValueList)(Id))
                End If
                Return GetProperty(_EnumeratedValueProperty)
            End Get
        End Property

        Private Shared _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
        Public Property IsActive() As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsActiveProperty, value)
            End Set
        End Property


#End Region

#Region " Business Methods "

        Protected Overrides Sub OnPropertyChanged(ByVal propertyName As String)
            ' A type change replaces the default with one that fits the new type: False for
            ' Boolean, Nothing for everything else.
            If propertyName.Equals(_TypeProperty.Name) Then
                If Type = ExtendedPropertyType.Boolean Then
                    SetProperty(_DefaultValueProperty, False)
                Else
                    SetProperty(_DefaultValueProperty, CType(Nothing, Object))
                End If
            End If

            ' Keeps Boolean items from holding a Nothing default, so a cleared Boolean default
            ' becomes False.
            If propertyName.Equals(_DefaultValueProperty.Name) Then
                If Type = ExtendedPropertyType.Boolean AndAlso DefaultValue Is Nothing Then SetProperty(_DefaultValueProperty, False)
            End If

            ' For enumeration items the default always comes from whichever value the list reports
            ' as default.
            If propertyName.Equals(_EnumeratedValueProperty.Name) AndAlso Type = ExtendedPropertyType.Enumeration Then
                Me.DefaultValue = Me.EnumeratedValues.GetDefaultValue()
            End If

            MyBase.OnPropertyChanged(propertyName)
        End Sub

        Protected Overrides Sub OnChildChanged(ByVal e As ChildChangedEventArgs)
            ' An edit to a single value can change which value is the default, so the default is
            ' reloaded without rule checks and then both properties are announced so rules and
            ' bindings refresh. A change to the list itself only announces EnumeratedValues.
            If TypeOf e.ChildObject Is ExtendedPropertyValue Then
                LoadProperty(_DefaultValueProperty, EnumeratedValues.GetDefaultValue())
                PropertyHasChanged(_DefaultValueProperty.Name)
                PropertyHasChanged(_EnumeratedValueProperty.Name)
            ElseIf TypeOf e.ChildObject Is ExtendedPropertyValueList Then
                PropertyHasChanged(_EnumeratedValueProperty.Name)
            End If

            MyBase.OnChildChanged(e)
        End Sub

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' Type is fixed once the item has been saved; only new items may change it.
            If propertyName.Equals(_TypeProperty.Name) AndAlso Not IsNew Then
                Return False
            End If

            If propertyName.Equals(_FieldLengthProperty.Name) Then
                ' For example, with Type Boolean, skip is True and FieldLength is read-only; with
                ' String or Decimal, the base authorization decides.
                Dim skip = Not Type = ExtendedPropertyType.Decimal AndAlso Not Type = ExtendedPropertyType.String
                Return Not skip AndAlso MyBase.CanWriteProperty(propertyName)
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' When Type changes, its rules run and FieldLength is checked again; when FieldLength
            ' changes, DefaultValue is checked again, so a shorter string length can break an
            ' existing default.
            ValidationRules.AddRule(Of ExtendedPropertyTemplateItem)(AddressOf DefaultFieldLength, _TypeProperty)
            ValidationRules.AddRule(Of ExtendedPropertyTemplateItem)(AddressOf MaximumLength, _DefaultValueProperty)
            ValidationRules.AddRule(Of ExtendedPropertyTemplateItem)(AddressOf ValidateFieldLength, _FieldLengthProperty)
            ValidationRules.AddRule(Of ExtendedPropertyTemplateItem)(AddressOf UniqueNameRequired, _NameProperty)
            ValidationRules.AddRule(Of ExtendedPropertyTemplateItem)(AddressOf ValidateEnumeration, _TypeProperty)
            ValidationRules.AddDependentProperty(_TypeProperty, _FieldLengthProperty)
            ValidationRules.AddDependentProperty(_FieldLengthProperty, _DefaultValueProperty)
        End Sub

        Private Shared Function DefaultFieldLength(ByVal target As ExtendedPropertyTemplateItem, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Does nothing unless rules are in their normal state.
            If target.RuleState <> ValidationRuleState.Normal Then Return True
            ' Bypassing property checks lets this rule set FieldLength even when CanWriteProperty
            ' would refuse it, for example writing 0 for a Boolean item.
            Using target.BypassPropertyChecks
                If Not target.Type.Equals(target.OldType) Then
                    ' Defaults: String gets 255, Decimal gets 4 and every other type gets 0. These
                    ' are written only when Type differs from OldType, so a length the user edits
                    ' afterwards is not overwritten.
                    If target.Type = ExtendedPropertyType.String Then
                        target.FieldLength = 255
                    ElseIf target.Type = ExtendedPropertyType.Decimal Then
                        target.FieldLength = 4
                    Else
                        target.FieldLength = 0
                    End If


                    ' Recording the new type stops the next rule pass from resetting the length
                    ' again.
                    target.LoadProperty(_OldTypeProperty, target.Type)
                End If
            End Using

            Return True
        End Function

        Private Shared Function MaximumLength(ByVal target As ExtendedPropertyTemplateItem, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Only non-empty String defaults are limited; for example "abcdef" with FieldLength 5
            ' gives 6 <= 5, which is False, and the rule breaks with "Value cannot be longer than
            ' 5 characters".
            If target.Type = ExtendedPropertyType.String AndAlso Not target.DefaultValue Is Nothing Then
                e.Description = String.Format("Value cannot be longer than {0} characters", target.FieldLength)
                Return target.DefaultValue.ToString.Length <= target.FieldLength
            End If

            Return True
        End Function

        Private Shared Function UniqueNameRequired(ByVal target As ExtendedPropertyTemplateItem, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' An item not yet inside a list has no siblings to clash with, so it passes.
            If target.Parent Is Nothing Then
                Return True
            End If

            Dim list = CType(target.Parent, ExtendedPropertyTemplateItemList)

            For Each item As ExtendedPropertyTemplateItem In list
                ' Names are compared ignoring case in the current culture, so "Color" and "COLOR"
                ' clash. The item itself is skipped through the Equals check.
                If item.Name.Equals(target.Name, StringComparison.CurrentCultureIgnoreCase) Then
                    If Not item.Equals(target) Then
                        e.Description = "This name is already in use"
                        Return False
                    End If
                End If
            Next

            Return True

        End Function

        Private Shared Function TrimDecimalDefaultValue(ByVal target As ExtendedPropertyTemplateItem, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.Type = ExtendedPropertyType.Decimal AndAlso Not target.DefaultValue Is Nothing Then
                target.DefaultValue = Math.Round(Convert.ToDecimal(target.DefaultValue), target.FieldLength, MidpointRounding.AwayFromZero)
            End If
            Return True
        End Function

        Private Shared Function ValidateFieldLength(ByVal target As ExtendedPropertyTemplateItem, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Only String and Decimal lengths are range-checked; for example a String of length 0
            ' or 300 breaks the rule, while a Boolean with 0 passes.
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

        Private Shared Function ValidateEnumeration(ByVal target As ExtendedPropertyTemplateItem, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Leaving the Enumeration type empties the value list, so values from an earlier
            ' enumeration are not saved with the item. Reading EnumeratedValues here can trigger
            ' its lazy fetch.
            If target.Type <> ExtendedPropertyType.Enumeration Then target.EnumeratedValues.Clear()
            Return True
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Creates a new child through the data portal, which runs Child_Create.
        ''' </summary>
        Public Shared Function NewObject() As ExtendedPropertyTemplateItem
            Return DataPortal.CreateChild(Of ExtendedPropertyTemplateItem)()
        End Function

        ''' <summary>
        ''' Builds one item from the reader's current row through Child_Fetch; the caller owns the
        ''' reader and advances it.
        ''' </summary>
        Public Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ExtendedPropertyTemplateItem
            Return DataPortal.FetchChild(Of ExtendedPropertyTemplateItem)(edr)
        End Function

        Private Sub New()

        End Sub

        Protected Overrides Sub Child_Create()
            ' The new item gets its Id from GetNextId, starts active, and has OldType set to
            ' Integer before base initialisation runs.
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_IsActiveProperty, True)
            LoadProperty(_OldTypeProperty, ExtendedPropertyType.Integer)
            MyBase.Child_Create()
            MyBase.MarkDirty()
        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("ExtendedPropertyTemplateItemId"))
                LoadProperty(_TemplateIdProperty, .GetInteger("ExtendedPropertyTemplateId"))
                LoadProperty(_NameProperty, .GetString("Name"))
                LoadProperty(_SortOrderProperty, .GetInteger("SortOrder"))
                LoadProperty(_TypeProperty, .GetEnum(Of ExtendedPropertyType)("Type"))
                LoadProperty(_OldTypeProperty, .GetEnum(Of ExtendedPropertyType)("Type"))
                LoadProperty(_FieldLengthProperty, .GetInteger("FieldLength"))
                LoadProperty(_TabDescriptionProperty, .GetString("TabDescription"))
                LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))

                ' The default is stored as text and converted according to the already loaded
                ' Type. A null or empty value leaves DefaultValue unset.
                Dim storedDefault = .GetString("DefaultValue")
                If Not String.IsNullOrEmpty(storedDefault) Then
                    Dim propertyType = GetProperty(_TypeProperty)
                    Select Case propertyType
                        ' Boolean accepts "True" or "False" in any case, or "1" for True; any
                        ' other text becomes False.
                        Case ExtendedPropertyType.Boolean
                            Dim value As Boolean
                            If Boolean.TryParse(storedDefault, value) Then
                                LoadProperty(_DefaultValueProperty, value)
                            ElseIf storedDefault.Equals("1") Then
                                LoadProperty(_DefaultValueProperty, True)
                            Else
                                LoadProperty(_DefaultValueProperty, False)
                            End If
                        ' For Date, Decimal and Integer, text that does not parse for that type
                        ' leaves DefaultValue unset.
                        Case ExtendedPropertyType.Date
                            Dim value As Date
                            If Date.TryParse(storedDefault, value) Then LoadProperty(_DefaultValueProperty, value)
                        Case ExtendedPropertyType.Decimal
                            Dim value As Decimal
                            If Decimal.TryParse(storedDefault, value) Then LoadProperty(_DefaultValueProperty, value)
                        Case ExtendedPropertyType.Integer
                            Dim value As Integer
                            If Integer.TryParse(storedDefault, value) Then LoadProperty(_DefaultValueProperty, value)
                        ' String, Enumeration and Memo keep the stored text unchanged.
                        Case ExtendedPropertyType.String
                            LoadProperty(_DefaultValueProperty, storedDefault)
                        Case ExtendedPropertyType.Enumeration
                            LoadProperty(_DefaultValueProperty, storedDefault)
                        Case ExtendedPropertyType.Memo
                            LoadProperty(_DefaultValueProperty, storedDefault)
                    End Select
                End If

                MarkDirty()
            End With
        End Sub

        ''' <summary>
        ''' Insert and update share the same merge procedure, so both go through DoInsertUpdate.
        ''' </summary>
        Private Sub Child_Update(ByVal parent As ExtendedPropertyTemplate)
            DoInsertUpdate(parent)
        End Sub

        Private Sub Child_Insert(ByVal parent As ExtendedPropertyTemplate)
            DoInsertUpdate(parent)
        End Sub

        Protected Overrides Sub Child_DeleteSelf()
            Using mgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = mgr.Connection.CreateCommand
                    With cmd
                        ' The delete is written to the application log before the stored procedure
                        ' runs.
                        ApplicationLog.WriteEntry(Me.Id, Me.GetType(), ApplicationLogAction.Delete)
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[admin].[deleteExtendedPropertyTemplateItem]"
                        .Parameters.AddWithValue("@ExtendedPropertyTemplateItemId", Me.Id)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate(ByVal parent As ExtendedPropertyTemplate)
            Using mgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = mgr.Connection.CreateCommand()
                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[admin].[mergeExtendedPropertyTemplateItem]"

                        ' The template id parameter is sent only when the parent Id is below 9996.
                        If parent.Id < 9996 Then
                            .Parameters.AddWithValue("@ExtendedPropertyTemplateId", parent.Id)
                        End If


                        .Parameters.AddWithValue("@Name", Name)
                        .Parameters.AddWithValue("@Type", Type)
                        ' A Nothing default is sent as DBNull so the procedure receives a SQL
                        ' NULL.
                        .Parameters.AddWithValue("@DefaultValue", (If(DefaultValue, DBNull.Value)))
                        .Parameters.AddWithValue("@SortOrder", SortOrder)
                        .Parameters.AddWithValue("@FieldLength", FieldLength)
                        .Parameters.AddWithValue("@TabDescription", TabDescription)
                        .Parameters.AddWithValue("@IsActive", IsActive)

                        ' InputOutput sends the current Id in and receives the stored row's Id
                        ' back, which replaces the Id given by GetNextId.
                        Dim idParam = .Parameters.Add("@ExtendedPropertyTemplateItemId", SqlDbType.Int)
                        idParam.Value = Id
                        idParam.Direction = ParameterDirection.InputOutput

                        .ExecuteNonQuery()
                        LoadProperty(_IdProperty, Convert.ToInt32(idParam.Value))
                        ' Children such as EnumeratedValues are saved only after the Id is
                        ' updated, so they are stored under this item's saved Id.
                        FieldManager.UpdateChildren(Me)
                        ' Logs Insert while the object still reports IsNew, otherwise Update.
                        ApplicationLog.WriteEntry(Me.Id, Me.GetType(), "Custom Fields", If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
                    End With
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
