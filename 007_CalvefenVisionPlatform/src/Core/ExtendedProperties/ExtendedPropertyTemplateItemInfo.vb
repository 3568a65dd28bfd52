' Loads the extended-property template for an object type from the platform database and exposes
' it as read-only metadata. ExtendedPropertyTemplateItemInfoList.GetList runs the
' [admin].[getExtendedProperties] procedure and turns each row of its first result set into an
' ExtendedPropertyTemplateItemInfo child. As each row loads, ParseValue converts the item's
' default value according to the item's Type. The list records its object type only after loading.
' Each item's EnumerationValues reads that object type through Parent on first access, then
' fetches the allowed values and their default flags as an ExtendedPropertyValues list.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data

Namespace Core.ExtendedProperties

    ''' <summary>
    ''' Supplies metadata to extended property values
    ''' </summary>
    <Serializable()> _
    Public Class ExtendedPropertyTemplateItemInfo
        Inherits CalvefenGeneralBusinessBase(Of ExtendedPropertyTemplateItemInfo)

#Region " BusinessBase Overrides "

        ''' <summary>
        ''' Always -1. Items are told apart by Name, as the list's Item lookup shows, not by a
        ''' numeric key.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return -1
            End Get
        End Property

#End Region

#Region " Properties "

        ''' <summary>
        ''' Registered under the literal name "Name". ReadProperty skips the authorization checks
        ''' that the GetProperty calls used by the later fields perform.
        ''' </summary>
        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Name"))
        Public ReadOnly Property Name() As String
            Get
                Return ReadProperty(_NameProperty)
            End Get
        End Property

        Public ReadOnly Property IsActive() As Boolean
            Get
                Return ReadProperty(_IsActive)
            End Get
        End Property

        ''' <summary>
        ''' Holds the parsed default value, so its runtime type follows Type: Boolean, Integer,
        ''' Decimal, Date or String, or Nothing when the stored default is null or does not parse.
        ''' </summary>
        Private Shared ReadOnly _ValueProperty As PropertyInfo(Of Object) = RegisterProperty(Of Object)(New PropertyInfo(Of Object)("ObjectValue"))
        Public ReadOnly Property ObjectValue() As Object
            Get
                Return ReadProperty(_ValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _TypeProperty As PropertyInfo(Of ExtendedPropertyType) = RegisterProperty(Of ExtendedPropertyType)(New PropertyInfo(Of ExtendedPropertyType)("Type"))
        Public ReadOnly Property Type() As ExtendedPropertyType
            Get
                Return ReadProperty(_TypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Child_Fetch does not load this field; the getter below fills it on demand.
        ''' </summary>
        Private Shared ReadOnly _EnumerationProperty As PropertyInfo(Of ExtendedPropertyValues) = RegisterProperty(Of ExtendedPropertyValues)(New PropertyInfo(Of ExtendedPropertyValues)("EnumerationValues"))
        Public ReadOnly Property EnumerationValues() As ExtendedPropertyValues
            Get
                ' The first read queries the database through ExtendedPropertyValues.GetList, and
                ' later reads reuse the loaded field. The cast of Parent needs the item to belong
                ' to an ExtendedPropertyTemplateItemInfoList whose fetch has finished, because
                ' ObjectType is only set at the end of that fetch.
                If Not FieldManager.FieldExists(_EnumerationProperty) Then
                    LoadProperty(Of ExtendedPropertyValues)(_EnumerationProperty, ExtendedPropertyValues.GetList(CType(Me.Parent, ExtendedPropertyTemplateItemInfoList).ObjectType, Me.Name))
                End If
                Return GetProperty(Of ExtendedPropertyValues)(_EnumerationProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsActive As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("IsActive"))

        ''' <summary>
        ''' This and the next two fields use the lambda form of RegisterProperty, which takes the
        ''' property name from the expression rather than from a literal string.
        ''' </summary>
        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortOrder)
        Public ReadOnly Property SortOrder() As Integer
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
        End Property

        Private Shared ReadOnly _FieldLengthProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.FieldLength)
        Public ReadOnly Property FieldLength() As Integer
            Get
                Return GetProperty(_FieldLengthProperty)
            End Get
        End Property

        Private Shared ReadOnly _TabNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TabName)


        Public ReadOnly Property TabName() As String
            Get
                Return GetProperty(_TabNameProperty)
            End Get
        End Property


#End Region

#Region " Construction And Initialisation "

        ''' <summary>
        ''' Converts a raw DefaultValue column value to the type named by Me.Type, so Type must
        ''' already be loaded. For Boolean, Integer, Decimal and Date, a value that cannot be
        ''' converted yields Nothing rather than an exception.
        ''' </summary>
        Private Function ParseValue(Value As Object) As Object
            Dim returnValue As Object = Nothing

            ' A Nothing input skips every branch and returns Nothing, whatever the Type.
            If Value IsNot Nothing Then

                Select Case Me.Type

                    Case ExtendedPropertyType.Boolean
                        Dim candidateBooleanValue As String = Convert.ToString(Value)
                        Dim outputValue As Boolean = False
                        Dim validBoolean As Boolean = Boolean.TryParse(candidateBooleanValue, outputValue)

                        ' Boolean.TryParse accepts only "True" or "False" in any letter case. "1"
                        ' and "0" are handled here instead, but Value.Equals compares against
                        ' strings, so the fallback applies only when the column value is a String.
                        ' Any other unparseable value leaves the result Nothing.
                        If Not validBoolean Then

                            If Value.Equals("1") Then
                                returnValue = True

                            ElseIf Value.Equals("0") Then
                                returnValue = False

                            End If

                        Else
                            ' Parses a second time rather than reusing outputValue; both give the
                            ' same result because TryParse has just succeeded.
                            returnValue = Boolean.Parse(Convert.ToString(Value))

                        End If

                    Case ExtendedPropertyType.Integer
                        Dim candidateIntegerValue As String = Convert.ToString(Value)
                        Dim outputValue As Integer = Nothing
                        Dim validInteger As Boolean = Integer.TryParse(candidateIntegerValue, outputValue)

                        If validInteger Then
                            returnValue = outputValue
                        Else
                            returnValue = Nothing
                        End If

                    Case ExtendedPropertyType.Decimal
                        Dim candidateDecimalValue As String = Convert.ToString(Value)
                        Dim outputValue As Decimal = Nothing
                        ' Decimal.TryParse and Date.TryParse use the current culture. For example,
                        ' "1,5" gives 1.5 where the comma is the decimal separator, but 15 where
                        ' it is the group separator.
                        Dim validDecimal As Boolean = Decimal.TryParse(candidateDecimalValue, outputValue)

                        If validDecimal Then
                            returnValue = outputValue
                        Else
                            returnValue = Nothing
                        End If

                    Case ExtendedPropertyType.Date
                        Dim candidateDateValue As String = Convert.ToString(Value)
                        Dim outputValue As Date = Nothing
                        Dim validDate As Boolean = Date.TryParse(candidateDateValue, outputValue)

                        If validDate Then
                            returnValue = outputValue
                        Else
                            returnValue = Nothing
                        End If


                    ' Any other Type keeps the value as its ToString form.
                    Case Else
                        returnValue = Value.ToString

                End Select

            End If

            Return returnValue

        End Function

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Maps one row of the procedure's first result set onto the item.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)


            With dr

                LoadProperty(Of String)(_NameProperty, .GetString("Name"))
                ' The Type column is read as a byte and cast to ExtendedPropertyType, so the
                ' stored codes must match the enum's underlying values.
                LoadProperty(Of ExtendedPropertyType)(_TypeProperty, CType(.GetByte("Type"), ExtendedPropertyType))
                ' Must come after the Type load, because ParseValue switches on Me.Type. Loaded
                ' earlier, every default would be parsed against the enum's default value instead.
                LoadProperty(Of Object)(_ValueProperty, ParseValue(.GetValue("DefaultValue")))
                ' TabName is filled from the TabDescription column.
                LoadProperty(Of String)(_TabNameProperty, .GetString("TabDescription"))
                LoadProperty(Of Integer)(_SortOrderProperty, .GetInteger("SortOrder"))
                LoadProperty(Of Boolean)(_IsActive, .GetBoolean("IsActive"))
                LoadProperty(Of Integer)(_FieldLengthProperty, .GetInteger("FieldLength"))

            End With

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Defines the extended properties for a specified object type
    ''' </summary>
    <Serializable()> _
    Public Class ExtendedPropertyTemplateItemInfoList
        Inherits CalvefenBusinessListBase(Of ExtendedPropertyTemplateItemInfoList, ExtendedPropertyTemplateItemInfo)

#Region " Authorisation "
#End Region

#Region " Properties "

        Private _ObjectType As String = String.Empty

        ''' <summary>
        ''' Case-insensitive lookup by name using current-culture rules. Returns the first match in
        ''' list order, or Nothing when no item has that name; the scan is linear over the list.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Name As String) As ExtendedPropertyTemplateItemInfo
            Get
                For Each Prop As ExtendedPropertyTemplateItemInfo In Me
                    If Prop.Name.Equals(Name, StringComparison.CurrentCultureIgnoreCase) Then
                        Return Prop
                    End If
                Next
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Set only at the end of Child_Fetch. Each item's EnumerationValues getter reads it to
        ''' build its value query.
        ''' </summary>
        Friend ReadOnly Property ObjectType() As String
            Get
                Return _ObjectType
            End Get
        End Property

#End Region

#Region " Construction And Initialisation "

        ''' <summary>
        ''' Fetches as a child through the data portal, so Child_Fetch runs in the caller's context.
        ''' </summary>
        Public Shared Function GetList(ByVal ObjectType As String, ByVal ObjectId As Integer) As ExtendedPropertyTemplateItemInfoList
            Return DataPortal.FetchChild(Of ExtendedPropertyTemplateItemInfoList)(ObjectType, ObjectId)
        End Function

        Private Sub New()
        End Sub

        Private Sub Child_Fetch(ByVal ObjectType As String, ByVal ObjectId As Integer)

            Using manager As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlClient.SqlCommand = manager.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure

                    command.CommandText = "[admin].[getExtendedProperties]"
                    command.Parameters.AddWithValue("@ObjectType", ObjectType)
                    command.Parameters.AddWithValue("@ObjectId", ObjectId)

                    Using DR As New ExtendedSafeDataReader(command.ExecuteReader)

                        While DR.Read
                            ' Each row is handed to ExtendedPropertyTemplateItemInfo.Child_Fetch,
                            ' and items keep the procedure's row order.
                            Add(DataPortal.FetchChild(Of ExtendedPropertyTemplateItemInfo)(DR))
                        End While

                        ' Advances to the procedure's second result set; the first loop has
                        ' already exhausted the first one.
                        DR.NextResult()

                        While DR.Read

                            For Each Info As ExtendedPropertyTemplateItemInfo In Me
                                Dim Cand = DR.GetValue(Info.Name)
                            Next

                        End While
                    End Using

                End Using
            End Using

            ' Assigned only after the reader closes, so ObjectType is still empty while items are
            ' being added.
            _ObjectType = ObjectType
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only list of the allowed text values for one property, each paired with a flag saying
    ''' whether it is the default.
    ''' </summary>
    <Serializable()>
    Public Class ExtendedPropertyValues
        Inherits NameValueListBase(Of String, Boolean)

#Region " Authorisation "
#End Region

#Region " Properties "

        ''' <summary>
        ''' Returns the key of the first pair flagged as default, in query order. Returns
        ''' String.Empty when the list is empty or no value is flagged.
        ''' </summary>
        Public Function [GetDefaultValue]() As String

            For Each choice In Me
                If choice.Value Then
                    Return choice.Key
                End If
            Next

            Return String.Empty
        End Function

#End Region

#Region " Construction And Initialisation "

        ''' <summary>
        ''' Uses a full data portal fetch keyed by object type and property name, so each call
        ''' queries the database.
        ''' </summary>
        Public Shared Function GetList(ByVal ObjectType As String, ByVal PropertyName As String) As ExtendedPropertyValues
            Return DataPortal.Fetch(Of ExtendedPropertyValues)(New FilterCriteria(ObjectType, PropertyName))
        End Function

        Private Sub New()
        End Sub

        Protected Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

            ' NameValueListBase is read-only after creation, so the flag is lifted and
            ' list-changed events are muted while rows are added. Both are restored at the end.
            Me.RaiseListChangedEvents = False
            Me.IsReadOnly = False

            Using manager As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlClient.SqlCommand = manager.Connection.CreateCommand
                    command.CommandType = CommandType.Text

                    ' Joins each value to its template item and that item's template. It keeps
                    ' rows for the item with the given name on the template for the given object
                    ' type. Only table and column names are formatted in; the filter values go in
                    ' as parameters.
                    command.CommandText = String.Format("SELECT {0}.{3}, {0}.{4} " + _
                                                         "  FROM {0} " + _
                                                         "  JOIN {1} " + _
                                                         "    ON {1}.{5} = {0}.{6} " + _
                                                         "  JOIN {2} " + _
                                                         "    ON {2}.{7} = {1}.{8} " + _
                                                         " WHERE {1}.{9} = @Name " + _
                                                         "   AND {2}.{10} = @ObjectType" _
                                                        , "[admin].[ExtendedPropertyValue]" _
                                                        , "[admin].[ExtendedPropertyTemplateItem]" _
                                                        , "[admin].[ExtendedPropertyTemplate]" _
                                                        , "Value" _
                                                        , "IsDefault" _
                                                        , "ExtendedPropertyTemplateItemId" _
                                                        , "ExtendedPropertyTemplateItemId" _
                                                        , "ExtendedPropertyTemplateId" _
                                                        , "ExtendedPropertyTemplateId" _
                                                        , "Name" _
                                                        , "ObjectType")

                    command.Parameters.AddWithValue("@Name", criteria.PropertyName)
                    command.Parameters.AddWithValue("@ObjectType", criteria.ObjectType)

                    Using dr As New ExtendedSafeDataReader(command.ExecuteReader)

                        With dr
                            While .Read
                                ' The Value column becomes the key and IsDefault the Boolean
                                ' value; duplicate values in the table give duplicate keys here.
                                Me.Add(New NameValuePair(.GetString("Value"), .GetBoolean("IsDefault")))
                            End While
                        End With

                    End Using

                End Using

            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

#Region " Criteria "

        <Serializable()> _
        Protected Class FilterCriteria

            ''' <summary>
            ''' Read-only auto-properties. The constructor sets them through their implicit backing
            ''' fields _PropertyName and _ObjectType.
            ''' </summary>
            Public ReadOnly Property PropertyName() As String
            Public ReadOnly Property ObjectType() As String

            Public Sub New(ByVal ObjectType As String, ByVal PropertyName As String)
                _ObjectType = ObjectType
                _PropertyName = PropertyName
            End Sub

        End Class

#End Region

    End Class

End Namespace
