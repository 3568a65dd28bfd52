Imports System.Reflection
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions

Namespace Import
    ''' <summary>
    ''' Base class for all import classes.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class ImportBase

#Region " Friend class or restricted access"

        ''' <summary>
        ''' Criteria for the object fetching data.
        ''' </summary>
        ''' <remarks></remarks>
        <Serializable()> _
        Friend Class Criteria

            ''' <summary>
            ''' Carries the source table, the column mappings and the update-only flag together as
            ''' one fetch argument.
            ''' </summary>
            Private _data As DataTable
            Private _mappings As ImportColumnMappingList
            Private _updateOnly As Boolean

            Public Sub New(ByRef data As DataTable, _
                           ByRef mappings As ImportColumnMappingList, _
                           ByVal isUpdateOnly As Boolean)
                _data = data
                _mappings = mappings
                _updateOnly = isUpdateOnly
            End Sub

            Public Property Data() As DataTable
                Get
                    Return _data
                End Get
                Set(ByVal value As DataTable)
                    _data = value
                End Set
            End Property

            Public Property Mappings() As ImportColumnMappingList
                Get
                    Return _mappings
                End Get
                Set(ByVal value As ImportColumnMappingList)
                    _mappings = value
                End Set
            End Property

            Public Property UpdateOnly() As Boolean
                Get
                    Return _updateOnly
                End Get
                Set(ByVal value As Boolean)
                    _updateOnly = value
                End Set
            End Property

        End Class

#End Region

#Region " Declarations "

        Private _sourceData As DataTable
        Private _mappings As ImportColumnMappingList
        Private _isUpdateOnly As Boolean
        Protected _previewData As IList
        Private _UIUpdateMethod As Action
#End Region

#Region " Properties"
        ''' <summary>
        ''' Used to get update the UI during Import Fetch operations 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property UIUpdateMethod As Action
            Get
                Return _UIUpdateMethod
            End Get
            Set(value As Action)
                _UIUpdateMethod = value
            End Set
        End Property

        ''' <summary>
        ''' Name of the import type. This is the import class minus any "ImportBase" 
        ''' at the end of the name.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property DisplayName() As String
            Get
                ' Every "ImportBase" in the type name is removed, not only a trailing one, before
                ' ToFriendlyName is applied.
                Return Me.GetType.Name.Replace("ImportBase", "").ToFriendlyName()
            End Get
        End Property

        Public Overridable ReadOnly Property AllowCreateNew As Boolean
            Get
                ' New records are allowed only while automatic numbering is off for the type in
                ' UpdateObjectType; UpdateOnlyMessage gives the reason shown when they are not.
                Return Not TransactionAutoNumber.UseAutoGenerator(String.Format("{0:g}", UpdateObjectType))
            End Get
        End Property
        Public Overridable ReadOnly Property UpdateOnlyMessage As String
            Get
                Return "New records cannot be created because automatic numbering is currently turned on"
            End Get
        End Property

        Public Overrides Function ToString() As String

            Return Me.DisplayName

        End Function

        ''' <summary>
        ''' Data from the incoming file.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property SourceData() As DataTable
            Get
                Return _sourceData
            End Get
            Set(ByVal Value As DataTable)
                _sourceData = Value
            End Set
        End Property

        ''' <summary>
        ''' The list of column mappings.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Mappings() As ImportColumnMappingList
            Get
                Return _mappings
            End Get
        End Property

        ''' <summary>
        ''' Indicates whether the import only updates existing records.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property isUpdateOnly() As Boolean
            Get
                Return _isUpdateOnly
            End Get
        End Property


        ''' <summary>
        ''' Return the raw import data stored in this import class to be previewed after fetching
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property PreviewData() As IList
            Get
                ' A list that is present but empty also counts as unfetched. A fetch that yields
                ' no rows therefore runs again on every read. ClearPreviewData forces a refetch on
                ' the next read.
                If _previewData Is Nothing OrElse _previewData.Count = 0 Then
                    FetchPreviewData()
                End If
                Return _previewData
            End Get
        End Property
        Public Sub ClearPreviewData()
            _previewData = Nothing
        End Sub
        ''' <summary>
        ''' The type of object whose data collected to be updated.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride ReadOnly Property UpdateObjectType() As String

        ''' <summary>
        ''' Return the object type we should check for refreshing cache data
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property RefreshCacheObjectType() As String
            Get
                ' Defaults to the updated type; override when the cache to refresh belongs to a
                ' different type.
                Return UpdateObjectType
            End Get
        End Property

        ''' <summary>
        ''' The type of object imported as the data in the Import 
        ''' file is loaded.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride ReadOnly Property PreviewDataType() As Type

        ''' <summary>
        ''' The type of the list of objects imported as the data in the 
        ''' Import file is loaded.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride ReadOnly Property PreviewListDataType() As Type

        ''' <summary>
        ''' This can be overriden in order to limit access to view Imports on the Broker Portal
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property CanAccessView() As Boolean
            Get
                Return True
            End Get
        End Property

#End Region

#Region " Public methods "

        Public Shared Function CanAccess() As Boolean
            ' The Static local keeps the query, not its results. Select is deferred, so every
            ' enumeration creates a fresh instance of each qualifying import class. Only
            ' non-sealed subclasses with a parameterless constructor, whose name does not contain
            ' "CalvefenImportBase", qualify.
            Static importTypes As IEnumerable(Of ImportBase) = GetValidTypes(Assembly.GetExecutingAssembly).
                Where(Function(t) t.IsSubclassOf(GetType(ImportBase)) AndAlso Not t.IsSealed AndAlso Not t.Name.Contains("CalvefenImportBase") AndAlso t.GetConstructor(Type.EmptyTypes) IsNot Nothing).Select(Function(t) TryCast(Activator.CreateInstance(t), ImportBase))
            ' Stops at the first import type the user may view. Returns False when no type
            ' qualifies.
            For Each impData As ImportBase In importTypes
                If impData.CanAccessView Then
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Return a list of import types.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetImportToItems() As IEnumerable(Of ImportBase)

            ' Same filter and deferred creation as in CanAccess, so each enumeration of the result
            ' builds new instances.
            Static importTypes As IEnumerable(Of ImportBase) = GetValidTypes(Assembly.GetExecutingAssembly).
                Where(Function(t) t.IsSubclassOf(GetType(ImportBase)) AndAlso Not t.IsSealed AndAlso Not t.Name.Contains("CalvefenImportBase") AndAlso t.GetConstructor(Type.EmptyTypes) IsNot Nothing).Select(Function(t) TryCast(Activator.CreateInstance(t), ImportBase))
            ' Only viewable types are listed, ordered by their display name.
            Return importTypes.Where(Function(t) t.CanAccessView).OrderBy(Function(t) t.DisplayName)

        End Function

        ''' <summary>
        ''' map the value string according to the configured list
        ''' </summary>
        ''' <param name="list"></param>
        ''' <param name="value"></param>
        ''' <typeparam name="C"></typeparam>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function MapValue(Of C As ILookupInfo)(list As IEnumerable(Of C), value As String) As String
            ' A blank or whitespace value maps to "0" without consulting the list.
            If String.IsNullOrWhiteSpace(value) Then
                Return "0"
            End If
            ' Codes match case-insensitively in the current culture. If codes are duplicated, the
            ' first match wins. For example, with Code "GBP" and Id 3, the input "gbp" returns
            ' "3".
            Dim listValue = list.FirstOrDefault(Function(x) x.Code.Equals(value, StringComparison.CurrentCultureIgnoreCase))

            If listValue Is Nothing Then
                ' An unknown code aborts the mapping. The overload below reports the error and
                ' continues instead.
                Throw New ArgumentException(String.Format("Imported value of [{0}] does not exist! Value is not changed.", value))
            Else
                Return listValue.Id.ToString
            End If

        End Function
        ''' <summary>
        ''' map the value string according to the configured list
        ''' </summary>
        ''' <param name="list"></param>
        ''' <param name="value"></param>
        ''' <param name="ErrorRoutine"></param>
        ''' <param name="ImportClassProperty"></param>
        ''' <typeparam name="C"></typeparam>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function MapValue(Of C As ILookupInfo)(list As IEnumerable(Of C), value As String, ErrorRoutine As Action(Of String, String), ImportClassProperty As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Return "0"
            End If
            Dim listValue = list.FirstOrDefault(Function(x) x.Code.Equals(value, StringComparison.CurrentCultureIgnoreCase))

            If listValue Is Nothing Then
                ' The error is reported against ImportClassProperty, and String.Empty comes back.
                ' A blank input returns "0", so callers can tell an unknown code from a missing
                ' one.
                ErrorRoutine.Invoke(ImportClassProperty, String.Format("Imported value of [{0}] does not exist! Value is not changed.", value))
                Return String.Empty
            Else
                Return listValue.Id.ToString
            End If

        End Function

        ' Forces preview data to be populated by the importing class
        Protected MustOverride Sub FetchPreviewData()

        ''' <summary>
        ''' Generate the column mappings for importing data, based on the current class properties.
        ''' </summary>
        ''' <param name="updateOnly">
        ''' Indicates if updating or adding new objects.  If TRUE, required fields
        ''' will be less.
        ''' </param>
        ''' <param name="fileColumns">
        ''' List of column names from the target data to import.
        ''' </param>
        ''' <remarks></remarks>
        Public Sub BuildColumnMappings( _
            ByVal updateOnly As Boolean, _
            ByVal fileColumns As List(Of String))

            Dim list As ImportColumnMappingList = ImportColumnMappingList.GetList()
            ' Only properties of PreviewDataType are considered, so the preview type decides which
            ' columns can be imported.
            For Each pi As PropertyInfo In PreviewDataType.GetProperties()

                ' An ExtendedPropertyList property expands into one mapping per active extended
                ' property of this import's process. Its mappings are never marked nullable.
                If pi.PropertyType Is GetType(ExtendedPropertyList) Then
                    ' The process name is the class name with "ImportBase" removed.
                    Dim strProcess As String = Me.GetType.Name.Replace("ImportBase", "")
                    For Each ep As ExtendedProperty In ExtendedPropertyList.GetList(strProcess, 0)
                        If ep.Active Then
                            Dim colMap As ImportColumnMapping = ExtendedPropertyColumnMapping.NewMapping(ep)
                            colMap.InitCommonFields(updateOnly, fileColumns, False)
                            list.Add(colMap)
                        End If
                    Next
                Else

                    ' Other properties are mapped only when they carry ImportPropertyAttribute.
                    ' Exit For keeps it to one mapping per property even if the attribute appears
                    ' more than once.
                    For Each attrib As Object In pi.GetCustomAttributes(GetType(ImportPropertyAttribute), False)
                        Dim colMap As ImportColumnMapping = PropertyColumnMapping.NewMapping(pi)
                        ' IsNullable is True only for Nullable(Of T) properties. ConvertValue
                        ' reads it to let a blank or "(None)" clear an enum.
                        colMap.InitCommonFields(updateOnly, fileColumns, Nullable.GetUnderlyingType(pi.PropertyType) IsNot Nothing)
                        list.Add(colMap)
                        Exit For
                    Next

                End If

            Next

            ' These fields change only after every mapping is built. If building throws, the
            ' previous mappings and flag remain.
            _isUpdateOnly = updateOnly
            _mappings = list

        End Sub

        ' Gets a list of script to run to handle the imported data
        Public MustOverride Function GetScripts() As List(Of String)

        ' Gets the number of objects in the import list.
        Public MustOverride ReadOnly Property Count() As Integer

        ' Gets the number of objects in the import list which are not valid and cannot be imported.
        Public MustOverride ReadOnly Property InvalidCount() As Integer

        ' Gets the number of objects in the import list which can actually be imported.
        Public MustOverride ReadOnly Property SavableCount() As Integer

        ' Gets the number of objects in the import list which will be updating an existing real object.
        Public MustOverride ReadOnly Property UpdateCount() As Integer

        ' Gets the number of objects in the import list which have nothing to be updated.
        Public MustOverride ReadOnly Property UnchangedCount() As Integer

        ' Gets the number of objects in the import list which will be adding a new real object.
        Public MustOverride ReadOnly Property NewCount() As Integer

        ' For items to be loaded, to lock the object on save.
        Public MustOverride Sub LockRecords(ByVal lockingStoredProcedure As String, ByVal lockingStoredProcedureParameter As String)

        ' For items to be loaded, to lock the object on save.
        Public MustOverride Sub LockRecords(ByVal idFieldName As String, ByVal lockingStoredProcedure As String, ByVal lockingStoredProcedureParameter As String)

        ' For items to be loaded, to lock the object on save.
        Public MustOverride Sub LockRecords()

        ' For items to be loaded, to lock the object on save.
        Public MustOverride Sub DoCheckRulesWithLocking()

#End Region

    End Class

End Namespace
