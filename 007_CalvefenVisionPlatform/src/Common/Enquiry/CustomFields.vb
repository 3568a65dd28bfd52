' Caches the custom field definitions for one object type in shared dictionaries and holds one
' object's overrides of their values. Definitions come from the [admin].[getExtendedProperties]
' procedure as ExtendedPropertyInfo items. InitFields builds fresh dictionaries and swaps them in
' only when Matches reports a change. An instance is fetched either by its own query, through
' GetObject, whose reader carries definitions and then one row of values, or as a child from a
' reader row, which needs InitFields to have run first. LoadFields keeps only values that differ
' from each definition's ObjectValue, and GetCustomField falls back to that value.
Imports Csla
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common.Enquiry
Public Class CustomFields(Of T)
    Inherits Core.CalvefenReadOnlyBase(Of CustomFields(Of T))
    Implements ICustomFields

#Region "Static Shared Info With Locking Cache"

    ''' <summary>
    ''' Shared members of a generic class exist once per closed type, so each CustomFields(Of T)
    ''' keeps its own definitions. Both dictionaries are keyed by field name and are replaced
    ''' together.
    ''' </summary>
    Private Shared SharedPropertyInfo As Dictionary(Of String, ExtendedPropertyInfo)
    Private Shared SharedPropertyTypes As Dictionary(Of String, Core.ExtendedProperties.ExtendedPropertyType)

    Private _Id As Integer

    ''' <summary>
    ''' Comes from the fetch criteria or the child fetch argument, and is 0 for a blank child.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return _Id
        End Get
    End Property
#End Region
#Region "Factory Methods"

    ''' <summary>
    ''' This seperate loading of PropertyInfo
    ''' cache rather than having it on the instance
    ''' has an implication to the setting of user values
    ''' 
    ''' E.g. setting Cust no on customers ar and contact etc
    ''' which is the only common propert so far. 
    ''' 
    ''' Should expect the setting methods in the dialogs
    ''' of each to set the cust as required. Even if optimistically
    ''' a list of customer. IClosed
    ''' </summary>
    ''' <param name="ObjectType"></param>
    ''' <remarks></remarks>
    Public Shared Sub InitFields(ObjectType As String)
        ' Passing ObjectId 0 asks for definitions only; only the first result set is read here.
        Using cm = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand()

                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[admin].[getExtendedProperties]"
                cmd.Parameters.AddWithValue("@ObjectType", ObjectType)
                cmd.Parameters.AddWithValue("@ObjectId", 0)

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    InitFields(ObjectType, dr)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads each remaining row of the reader's current result set as a definition and keeps only
    ''' the active ones. If an active name appears twice, Dictionary.Add throws and the shared cache
    ''' is left as it was.
    ''' </summary>
    Public Shared Sub InitFields(ObjectType As String, edr As ExtendedSafeDataReader)

        Dim FieldInfoDict As New Dictionary(Of String, ExtendedPropertyInfo)
        Dim FieldTypeDict As New Dictionary(Of String, Core.ExtendedProperties.ExtendedPropertyType)

        While edr.Read
            Dim item = Csla.DataPortal.FetchChild(Of ExtendedPropertyInfo)(ObjectType, edr)
            If item.Active Then
                FieldInfoDict.Add(item.Name, item)
                FieldTypeDict.Add(item.Name, item.Type)
            End If
        End While

        ' Check against new definitions to see if they are now different
        If Not Matches(SharedPropertyInfo, FieldInfoDict) Then
            ' New dictionaries are swapped in only on a change, so the existing instances stay in
            ' place when the definitions read are the same. The type map is replaced together with
            ' the info map so the two stay in step.
            SharedPropertyInfo = FieldInfoDict
            SharedPropertyTypes = FieldTypeDict
        End If

    End Sub

    ''' <summary>
    ''' Two Nothing dictionaries are equal, and exactly one Nothing means different. Otherwise the
    ''' counts must agree, and each item of the first must be found by name in the second and pass
    ''' ExtendedPropertyInfo.Equals. For example, three cached fields against three freshly read
    ''' ones where one TabName changed gives False.
    ''' </summary>
    Private Shared Function Matches(one As Dictionary(Of String, ExtendedPropertyInfo), two As Dictionary(Of String, ExtendedPropertyInfo)) As Boolean

        If (one Is Nothing And two Is Nothing) Then Return True
        If (one Is Nothing Or two Is Nothing) Then Return False

        If one.Count <> two.Count Then Return False

        For Each item In one.Values
            If Not two.ContainsKey(item.Name) Then Return False
            If Not item.Equals(two(item.Name)) Then Return False
        Next

        Return True
    End Function

#End Region
#Region "Propertyinfo Domain Items"
    ''' <summary>
    ''' Per-instance overrides keyed by field name. It holds only values that differ from the
    ''' definition's ObjectValue, and it stays Nothing until LoadFields runs.
    ''' </summary>
    Private Values As Dictionary(Of String, Object)

    ''' <summary>
    ''' Returns Nothing for a name not in the shared definitions. Otherwise it returns the stored
    ''' override when there is one, and the definition's ObjectValue when there is none.
    ''' </summary>
    Public Function GetCustomField(name As String) As Object Implements ICustomFields.GetCustomField
        If SharedPropertyInfo.ContainsKey(name) Then
            Dim PropInfo = SharedPropertyInfo(name)

            If Values IsNot Nothing AndAlso Values.ContainsKey(name) Then
                Return Values(name)
            Else
                Return PropInfo.ObjectValue
            End If

        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Hands out the shared type map itself as a sequence of name and type pairs.
    ''' </summary>
    Public Function GetCustomFields() As IEnumerable(Of KeyValuePair(Of String, Core.ExtendedProperties.ExtendedPropertyType)) Implements ICustomFields.GetCustomFields
        Return SharedPropertyTypes
    End Function

    ''' <summary>
    ''' Expects the reader to be positioned on a value row whose columns are named after the fields.
    ''' Each raw value goes through its definition's ParseValue. For an Integer field whose
    ''' ObjectValue is 5, a column holding "5" parses to 5 and is skipped, while "7" is stored as an
    ''' override.
    ''' </summary>
    Public Sub LoadFields(edr As ExtendedSafeDataReader)
        Values = New Dictionary(Of String, Object)

        ' can load values with the ValueType or default value direct
        For Each item In SharedPropertyInfo.Values
            Dim val = item.ParseValue(edr.GetValue(item.Name))
            ' check with the ObjectValue in current
            If val IsNot Nothing And (item.ObjectValue Is Nothing OrElse Not item.ObjectValue.Equals(val)) Then
                Values.Add(item.Name, val)
            End If
        Next

    End Sub


#End Region

#Region "Constructors (ObjectType,..) & DataPortal"

    ''' <summary>
    ''' One procedure call returns the definitions in the first result set and this object's values
    ''' in the second.
    ''' </summary>
    Protected Overloads Sub DataPortal_Fetch(criteria As PropertyInfoCriteria)

        Using cm = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand()

                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[admin].[getExtendedProperties]"
                cmd.Parameters.AddWithValue("@ObjectType", criteria.ObjectType)
                cmd.Parameters.AddWithValue("@ObjectId", criteria.ObjectId)

                _Id = criteria.ObjectId

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                    InitFields(criteria.ObjectType, dr)
                    ' With no active definitions there is nothing to load, so the values result
                    ' set is never read and Values stays Nothing.
                    If SharedPropertyInfo.Count = 0 Then Return
                    ' Moves past the definition rows to the values result set, where only the
                    ' first row is used.
                    dr.NextResult()

                    ' load values up
                    If dr.Read Then
                        LoadFields(dr)
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Child fetch from a row of the caller's reader. It relies on the shared definitions already
    ''' built by InitFields, because LoadFields walks them.
    ''' </summary>
    Private Sub Child_Fetch(ObjectId As Integer, edr As ExtendedSafeDataReader)
        ' just need define the object to be consistent
        If SharedPropertyInfo Is Nothing Then Throw New ArgumentException("Custom fields must already be defined")
        _Id = ObjectId
        LoadFields(edr)
    End Sub

    ''' <summary>
    ''' Creates an object with no overrides, so every GetCustomField call returns the definition's
    ''' ObjectValue.
    ''' </summary>
    Private Sub Child_Fetch()
        ' just need define the object to be consistent
        If SharedPropertyInfo Is Nothing Then Throw New ArgumentException("Custom fields must already be defined")

        _Id = 0

    End Sub
#End Region

#Region "Generic Type Builder"


    ''' <summary>
    ''' Goes through the CSLA data portal, which ends in DataPortal_Fetch with these criteria.
    ''' </summary>
    Friend Shared Function GetObject(ObjectType As String, ObjectId As Integer) As CustomFields(Of T)
        Return Csla.DataPortal.Fetch(Of CustomFields(Of T))(New PropertyInfoCriteria(ObjectType, ObjectId))
    End Function

    ''' <summary>
    ''' Marked serializable so the criteria can travel through the data portal.
    ''' </summary>
    <Serializable>
    Protected Class PropertyInfoCriteria

        Private _ObjectType As String
        Public ReadOnly Property ObjectType As String
            Get
                Return _ObjectType
            End Get
        End Property

        Private _ObjectId As Integer
        Public ReadOnly Property ObjectId As Integer
            Get
                Return _ObjectId
            End Get
        End Property

        Public Sub New(objectType As String, objectId As Integer)
            _ObjectType = objectType
            _ObjectId = objectId
        End Sub
    End Class
#End Region

End Class
End Namespace
