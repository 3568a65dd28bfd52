' Describes one custom field of an object type: its name, data type, default and current value,
' tab, sort order, active flag and length, all loaded from a definition row. Child_Fetch fills it
' from the reader and passes raw values through ParseValue, which converts them to the field's
' declared type. InitialValue uses the same conversion to set a value loaded later. Child_Update
' writes the current value for one object through a merge procedure, and Equals compares
' definitions so that cached sets can be checked for changes.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.ExtendedProperties

Namespace Common.Enquiry
<Serializable()> _
Public Class ExtendedPropertyInfo
    Inherits Core.CalvefenReadOnlyBase(Of ExtendedPropertyInfo)
    Implements Platform.Core.ExtendedProperties.IExtendedPropertyItem

    ''' <summary>
    ''' Set only in Child_Fetch. It is used for the lazy enumeration load and is compared in Equals.
    ''' </summary>
    Private _ObjectType As String

#Region "Business Methods"

#Region "Properties"

    ''' <summary>
    ''' The value is the same for every item, so the Id test in Equals never tells two items apart.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return -1
        End Get
    End Property

    Private Shared ReadOnly NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
    Public ReadOnly Property Name() As String Implements IExtendedPropertyItem.Name
        Get
            Return GetProperty(NameProperty)
        End Get
    End Property

    ''' <summary>
    ''' Starts as the parsed default and is replaced when InitialValue sets a loaded value.
    ''' </summary>
    Private Shared ReadOnly ValueProperty As PropertyInfo(Of Object) = RegisterProperty(Of Object)(Function(c) c.ObjectValue)
    Public ReadOnly Property ObjectValue() As Object Implements IExtendedPropertyItem.ObjectValue
        Get
            Return GetProperty(ValueProperty)
        End Get
    End Property

    Private Shared ReadOnly DefaultValueProperty As PropertyInfo(Of Object) = RegisterProperty(Of Object)(Function(c) c.DefaultValue)
    Public ReadOnly Property DefaultValue() As Object Implements IExtendedPropertyItem.DefaultValue
        Get
            Return GetProperty(DefaultValueProperty)
        End Get
    End Property

    Private Shared ReadOnly IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public ReadOnly Property Active() As Boolean Implements IExtendedPropertyItem.Active
        Get
            Return GetProperty(IsActiveProperty)
        End Get
    End Property

    Private Shared ReadOnly TypeProperty As PropertyInfo(Of Core.ExtendedProperties.ExtendedPropertyType) = RegisterProperty(Of Core.ExtendedProperties.ExtendedPropertyType)(Function(c) c.Type)
    Public ReadOnly Property Type() As Core.ExtendedProperties.ExtendedPropertyType Implements IExtendedPropertyItem.Type
        Get
            Return GetProperty(TypeProperty)
        End Get
    End Property

    Private Shared ReadOnly SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortOrder)
    Public ReadOnly Property SortOrder() As Integer Implements IExtendedPropertyItem.SortOrder
        Get
            Return GetProperty(SortOrderProperty)
        End Get
    End Property

    Private Shared ReadOnly TabNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TabName)
    Public ReadOnly Property TabName() As String Implements IExtendedPropertyItem.TabName
        Get
            Return GetProperty(TabNameProperty)
        End Get
    End Property

    ''' <summary>
    ''' Write-only entry point for values read from storage. The raw value goes through ParseValue
    ''' before it is stored as ObjectValue.
    ''' </summary>
    Friend WriteOnly Property InitialValue() As Object
        Set(ByVal value As Object)
            LoadProperty(ValueProperty, ParseValue(value))
        End Set
    End Property

    Private Shared ReadOnly EnumerationProperty As PropertyInfo(Of Core.ExtendedProperties.ExtendedPropertyValues) = RegisterProperty(Of Core.ExtendedProperties.ExtendedPropertyValues)(Function(c) c.EnumerationValues)
    Public ReadOnly Property EnumerationValues() As Core.ExtendedProperties.ExtendedPropertyValues Implements IExtendedPropertyItem.EnumerationValues
        Get
            ' Loaded from the store on first read, using the kept object type and this field's
            ' name, and served from the field manager after that.
            If Not FieldManager.FieldExists(EnumerationProperty) Then
                LoadProperty(EnumerationProperty, Core.ExtendedProperties.ExtendedPropertyValues.GetList(_ObjectType, Me.Name))
            End If
            Return GetProperty(EnumerationProperty)
        End Get
    End Property

    Private Shared ReadOnly FieldLengthProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.FieldLength)
    Public ReadOnly Property FieldLength() As Integer Implements IExtendedPropertyItem.FieldLength
        Get
            Return GetProperty(FieldLengthProperty)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' used for database return of object value and storage into object
    ''' </summary>
    ''' <param name="Value"></param>
    ''' <returns></returns>
    Friend Function ParseValue(Value As Object) As Object
        ' A Nothing input gives Nothing back; any other value is converted according to the
        ' field's Type.
        Dim result As Object = Nothing
        If Value IsNot Nothing Then

            Select Case Me.Type
                Case Core.ExtendedProperties.ExtendedPropertyType.Boolean
                    If TypeOf Value Is Boolean Then
                        result = Value
                    ElseIf Value Is Nothing Then
                        result = False
                    Else
                        Dim boolval As Boolean
                        ' Text such as "True" or "false" parses directly, and the strings "1" and
                        ' "0" are also accepted. Any other text leaves result as Nothing.
                        If Boolean.TryParse(Value, boolval) Then
                            result = boolval
                        ElseIf Value.Equals("1") Then
                            result = True
                        ElseIf Value.Equals("0") Then
                            result = False
                        End If

                    End If
                Case Core.ExtendedProperties.ExtendedPropertyType.Integer
                    Dim intval As Integer
                    ' The TryParse result is ignored, so text that does not parse gives 0: "12"
                    ' gives 12, and "abc" gives 0.
                    Integer.TryParse(Convert.ToString(Value), intval)
                    result = intval

                Case Core.ExtendedProperties.ExtendedPropertyType.Decimal
                    Dim decval As Decimal
                    ' Same fallback as the Integer case: text that does not parse becomes 0D.
                    Decimal.TryParse(Convert.ToString(Value), decval)
                    result = decval

                Case Core.ExtendedProperties.ExtendedPropertyType.Date
                    Dim dateval As DateTime
                    ' Unlike the numeric cases, a date that does not parse gives Nothing rather
                    ' than a default value.
                    If DateTime.TryParse(Convert.ToString(Value), dateval) Then
                        result = dateval
                    Else
                        result = Nothing
                    End If

                Case Else
                    ' Any other type, text included, is stored as its string form.
                    result = Value.ToString

            End Select

        End If
        Return result
    End Function


#End Region

#Region "Factory Methods"

    Private Sub New()
        ' require use of factory methods
    End Sub

    ''' <summary>
    ''' Expects a row with Name, Type, DefaultValue, TabDescription, SortOrder, IsActive and
    ''' FieldLength columns.
    ''' </summary>
    Private Sub Child_Fetch(ObjectType As String, edr As ExtendedSafeDataReader)
        With edr
            LoadProperty(NameProperty, .GetString("Name"))
            ' Type is stored as a byte and cast to the enumeration. It has to be loaded before the
            ' ParseValue calls below, because they switch on it.
            LoadProperty(TypeProperty, CType(.GetByte("Type"), Core.ExtendedProperties.ExtendedPropertyType))
            ' Both the current value and the default come from the DefaultValue column, so a
            ' freshly fetched item's ObjectValue equals its DefaultValue.
            LoadProperty(ValueProperty, ParseValue(.GetValue("DefaultValue")))
            LoadProperty(DefaultValueProperty, ParseValue(.GetValue("DefaultValue")))
            LoadProperty(TabNameProperty, .GetString("TabDescription"))
            LoadProperty(SortOrderProperty, .GetInteger("SortOrder"))
            LoadProperty(IsActiveProperty, .GetBoolean("IsActive"))

            LoadProperty(FieldLengthProperty, .GetInteger("FieldLength"))
            ' Kept for later lazy loads and for the equality check.
            _ObjectType = ObjectType
        End With
    End Sub

    ' can use merge to update values
    Private Sub Child_Update(ObjectType As String, ObjectId As Integer)

        ' Merges this field's current value for the given object through a stored procedure; a
        ' Nothing value is sent as DBNull.
        Using cm = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand

                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[admin].[mergeExtendedProperty]"
                With cmd
                    .Parameters.AddWithValue("@PropertyName", Name)
                    .Parameters.AddWithValue("@Value", If(ObjectValue Is Nothing, DBNull.Value, ObjectValue))
                    .Parameters.AddWithValue("@ObjectId", ObjectId)
                    .Parameters.AddWithValue("@ObjectType", ObjectType)

                    .ExecuteNonQuery()
                End With
            End Using
        End Using

    End Sub

#End Region

#Region "Client-side Code"

    ''' <summary>
    ''' Override default to deal with type
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Equals(obj As Object) As Boolean

        ' Only another ExtendedPropertyInfo can be equal, and the same reference returns True
        ' before any field is compared.
        Dim item = TryCast(obj, ExtendedPropertyInfo)

        If item Is Nothing Then Return False
        If Me Is obj Then Return True

        ' check type and name specific to                
        If Active <> item.Active _
            Or Me._ObjectType <> item._ObjectType _
            Or Id <> item.Id _
            Or SortOrder <> item.SortOrder _
            Or Type <> item.Type _
            Or Name <> item.Name _
            Or TabName <> item.TabName Then Return False

        ' check values either null or equal
        If ObjectValue Is Nothing And item.ObjectValue Is Nothing Then
            ' do nothing both null
        ElseIf ObjectValue Is Nothing Or item.ObjectValue Is Nothing Then
            ' Two values count as equal when both are Nothing or when Equals on the first agrees;
            ' exactly one Nothing means different.
            Return False
        ElseIf Not ObjectValue.Equals(item.ObjectValue) Then
            Return False
        End If

        If DefaultValue Is Nothing And item.DefaultValue Is Nothing Then
            ' do nothing both null
        ElseIf DefaultValue Is Nothing Or item.DefaultValue Is Nothing Then
            ' Default values follow the same rule. FieldLength and EnumerationValues are not part
            ' of the comparison.
            Return False
        ElseIf Not DefaultValue.Equals(item.DefaultValue) Then
            Return False
        End If

        Return True
    End Function
#End Region

End Class
End Namespace
