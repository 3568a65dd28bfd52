Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary


Namespace Admin.Customisation
''' <summary>
''' Managed Custom Search Type
''' </summary>
<Serializable()> _
Public NotInheritable Class CustomSearch
    Inherits CalvefenBusinessBase(Of CustomSearch)
    Implements ILockableObject


#Region " Business Methods "

    ''' <summary>
    ''' Managed Data Property
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    ''' <summary>
    ''' Gets the Id for the current Custom Search record
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            ' Callers can only read Id. It is set only through LoadProperty: in DataPortal_Create,
            ' in DataPortal_Fetch, and from the key the save procedure returns in DoInsertUpdate.
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' ObjectType and TransactionType are kept from both being set. CanWriteProperty lets
    ''' TransactionType be written only while ObjectType is None, and the ClearTransationType rule
    ''' empties TransactionType when ObjectType changes to any other value.
    ''' </summary>
    Private Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)

    <Required()> _
    Public Property ObjectType() As ObjectType
        Get
            Return GetProperty(_ObjectTypeProperty)
        End Get
        Set(ByVal value As ObjectType)
            SetProperty(_ObjectTypeProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' TransactionType is nullable so that "no transaction type" can be held. DoInsertUpdate sends
    ''' Nothing as DBNull, and DataPortal_Fetch leaves it unset when the TransactionTypeId column is
    ''' null.
    ''' </summary>
    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType?) = RegisterProperty(Of TransactionType?)(Function(c) c.TransactionType)

    Public Property TransactionType() As TransactionType?
        Get
            Return GetProperty(_TransactionTypeProperty)
        End Get
        Set(ByVal value As TransactionType?)
            SetProperty(_TransactionTypeProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _TitleProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Title)
    ''' <summary>
    ''' The title of the custom search item
    ''' 50 characters max
    ''' </summary>
    <Required(), StringLength(50)> _
    Public Property Title() As String
        Get
            Return GetProperty(_TitleProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_TitleProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _TooltipProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Tooltip)
    ''' <summary>
    ''' The tooltip to be displayed when hovering over the custom search item
    ''' 255 characters max
    ''' </summary>
    <Required(), StringLength(255)> _
    Public Property Tooltip() As String
        Get
            Return GetProperty(_TooltipProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_TooltipProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _SearchTermsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SearchTerms)
    ''' <summary>
    ''' The search terms
    ''' 255 characters max
    ''' </summary>
    <Required(), StringLength(255)> _
    Public Property SearchTerms() As String
        Get
            Return GetProperty(_SearchTermsProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SearchTermsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Unlike Title, Tooltip and SearchTerms, this property has no Required or StringLength
    ''' attribute.
    ''' </summary>
    Private Shared ReadOnly _SearchQueryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SearchQuery)
    ''' <summary>
    ''' The search Query
    ''' </summary>
    Public Property SearchQuery() As String
        Get
            Return GetProperty(_SearchQueryProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SearchQueryProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Callers can only read this flag. New records get False, and fetched records load it from
    ''' IsSystem. When it is True, CanWriteProperty refuses every property except Active, and
    ''' LoadFromBinaryFile throws.
    ''' </summary>
    Private Shared ReadOnly _SystemSearchProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SystemSearch)
    ''' <summary>
    ''' Called to determine if the Search is a system Search
    ''' </summary>
    Public ReadOnly Property SystemSearch() As Boolean
        Get
            Return GetProperty(_SystemSearchProperty)
        End Get
    End Property

    ''' <summary>
    ''' New records start active because DataPortal_Create loads True. Active is the one property a
    ''' system search still lets callers change.
    ''' </summary>
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    ''' <summary>
    ''' Gets or sets if the custom search item is active
    ''' </summary>
    Public Property Active() As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_ActiveProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The value is loaded from the TermSearchOnly column and passed to the merge procedure under
    ''' the same name.
    ''' </summary>
    Private Shared ReadOnly _TermSearchOnlyProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.TermSearchOnly)
    ''' <summary>
    ''' Gets or sets a value for the search only term
    ''' </summary>
    Public Property TermSearchOnly() As Boolean
        Get
            Return GetProperty(_TermSearchOnlyProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_TermSearchOnlyProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Writes the whole object graph with BinaryFormatter, in the format LoadFromBinaryFile reads
    ''' back. FileMode.Create replaces any existing file at the path. The Using block closes the
    ''' stream even if serialization throws.
    ''' </summary>
    Public Sub SaveToBinaryFile(ByVal filePath As String)

        '1) Create the file stream
        Using fs As FileStream = File.Open(filePath, FileMode.Create, FileAccess.ReadWrite)

            '2) Create the serialization formatter
            Dim formatter As New BinaryFormatter

            '3) Serialize the object to disk
            formatter.Serialize(fs, Me)

        End Using

    End Sub

    Public Sub LoadFromBinaryFile(ByVal filePath As String)

        ' The check runs before the file is opened, so a system record is left untouched and no
        ' file handle is taken.
        If SystemSearch Then Throw New NotSupportedException("Unable to import into a system record")

        '1) Create the file stream
        Using fs As FileStream = File.Open(filePath, FileMode.Open, FileAccess.Read)

            '2) Create the serialization formatter
            Dim formatter As New BinaryFormatter
            ' The formatter consults its Binder to resolve the types named in the stream. Here the
            ' binder is built around the CustomSearch type.
            formatter.Binder = New CustomisationFileBinder(GetType(CustomSearch))

            '3) Deserialize the object from disk
            Dim obj As CustomSearch = DirectCast(formatter.Deserialize(fs),  _
                              CustomSearch)


            '4) Assign resultant values to the current object
            Using BypassPropertyChecks
                'Do not assign read-only values (System)
                For Each prop As Reflection.PropertyInfo In Me.GetType.GetProperties()
                    ' Reflection's CanWrite is true only for properties with a setter, so the
                    ' read-only Id and SystemSearch keep this record's values and its identity is
                    ' not replaced. Values are copied under BypassPropertyChecks, which skips the
                    ' per-property authorization check.
                    If prop.CanWrite Then AssignValue(prop.Name, obj)
                Next
            End Using
            ' Rules did not run property by property during the copy, so they run here in one
            ' pass. This refreshes broken rules against the imported values.
            CheckRules()
            ' Marks the object changed so a later save sends the imported values, even if every
            ' value happened to match.
            MarkDirty()


        End Using

    End Sub

    ''' <summary>
    ''' Copies one property by name from source to Me, using the same reflected PropertyInfo for
    ''' both the read and the write.
    ''' </summary>
    Private Sub AssignValue(ByVal propertyName As String, ByVal source As CustomSearch)
        Try
            ' The import loop depends on this: a property that cannot be read or written keeps its
            ' current value, and the loop moves on to the next property.
            Me.GetType.GetProperty(propertyName).SetValue(Me, Me.GetType.GetProperty(propertyName).GetValue(source, Nothing), Nothing)
        Catch ex As System.Exception
            '// Swallow and continue
        End Try
    End Sub

    ''' <summary>
    ''' Determines whether a property can be written
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
        ' A system search exposes only Active for editing. Every other property name returns False
        ' here, before the base check is reached.
        If SystemSearch AndAlso Not propertyName.Equals(_ActiveProperty.Name) Then
            Return False
        End If

        ''// Override in instances where there is no related option
        If propertyName.Equals(_TransactionTypeProperty.Name) Then
            ' Example: with ObjectType None this returns True for TransactionType; with any other
            ' ObjectType it returns False. In both cases the base check is skipped for this
            ' property.
            If Not ObjectType = Core.Enumerations.ObjectType.None Then
                Return Not True
            Else
                Return Not False
            End If
        End If

        ' All other properties, and all properties of non-system searches, fall through to the
        ' base class check.
        Return MyBase.CanWriteProperty(propertyName)

    End Function

    ''' <summary>
    ''' Allows the override of Add Business Rules in this instance to include META data
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        ' Base rules are added first. NoDuplicatesAllowed is then given the Title property, the
        ' [admin].[QuickSearch] table and the Title and QuickSearchId column names, with priority
        ' 5. ClearTransationType is attached to ObjectType.
        MyBase.AddBusinessRules()

        ''// Persisting
        ValidationRules.AddRule(Of Object, NoDuplicatesAllowedArgs)( _
            AddressOf NoDuplicatesAllowed, _
            New NoDuplicatesAllowedArgs(_TitleProperty, _
                "[admin].[QuickSearch]", _
                "Title", "QuickSearchId"), _
            5)

        ''// Act On Object Type Changes (clear transaction type if not none)
        ValidationRules.AddRule(Of CustomSearch)(AddressOf ClearTransationType, _ObjectTypeProperty)

    End Sub

    ''' <summary>
    ''' This rule is used for its side effect. It always returns True, so it never reports a broken
    ''' rule, and it acts only when the property being checked is ObjectType.
    ''' </summary>
    Private Shared Function ClearTransationType(ByVal target As CustomSearch, ByVal e As RuleArgs) As Boolean

        If e.PropertyName.Equals(_ObjectTypeProperty.Name) Then

            ' Example: if ObjectType changes from None to another value while TransactionType
            ' holds a value, TransactionType becomes Nothing. Changing ObjectType back to None
            ' does not restore it.
            If Not target.ObjectType = Core.Enumerations.ObjectType.None Then

                ' The bypass is needed because CanWriteProperty now returns False for
                ' TransactionType, since ObjectType is no longer None.
                Using target.BypassPropertyChecks
                    target.TransactionType = Nothing
                End Using

            End If

        End If

        Return True

    End Function

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Private, so instances come only through the data portal methods. DisableIEditableObject
    ''' makes the object ignore BeginEdit, CancelEdit and EndEdit calls that data binding makes
    ''' through IEditableObject.
    ''' </summary>
    Private Sub New()
        DisableIEditableObject = True
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Friend, so only code in this assembly calls it. The id is wrapped in a SingleCriteria and
    ''' passed to the child data portal.
    ''' </summary>
    Friend Shared Function GetObject(ByVal id As Integer) As CustomSearch
        Return DataPortal.FetchChild(Of CustomSearch)(New SingleCriteria(Of CustomSearch, Integer)(id))
    End Function

    ''' <summary>
    ''' RunLocal keeps creation on the client. Defaults are loaded before the base create runs.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create()

        ' GetNextId supplies the starting Id. DoInsertUpdate replaces it with the key that the
        ' merge procedure returns.
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_ActiveProperty, True)
        LoadProperty(_SystemSearchProperty, False)
        LoadProperty(_ObjectTypeProperty, ObjectType.None)

        MyBase.DataPortal_Create()

    End Sub

    ''' <summary>
    ''' Loads one row by QuickSearchId. The table and column names are fixed literals formatted into
    ''' the text, while the id itself goes in as a parameter.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustomSearch, Integer))

        Using cn = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                cm.CommandType = CommandType.Text
                cm.CommandText = String.Format( _
                "SELECT * FROM {0} WHERE {1} = @QuickSearchId", _
                 "[admin].[QuickSearch]", _
                 "QuickSearchId")
                cm.Parameters.AddWithValue("@QuickSearchId", criteria.Value)

                Using edr As New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader())
                    ' If no row matches, DoesNotExistException is raised instead of an empty
                    ' object being returned.
                    If Not edr.Read Then
                        Throw New Core.Exception.DoesNotExistException(GetType(CustomSearch))
                    End If

                    LoadProperty(_IdProperty, edr.GetInteger("QuickSearchId"))
                    LoadProperty(_TitleProperty, edr.GetString("Title"))
                    LoadProperty(_TooltipProperty, edr.GetString("ToolTip"))
                    ' Column names differ from property names: StandardSearchQuery feeds
                    ' SearchQuery and StandardSearchTerm feeds SearchTerms. DoInsertUpdate uses
                    ' the same mapping.
                    LoadProperty(_SearchQueryProperty, edr.GetString("StandardSearchQuery"))
                    LoadProperty(_SearchTermsProperty, edr.GetString("StandardSearchTerm"))

                    ' A non-null TransactionTypeId wins: TransactionType is loaded and ObjectType
                    ' is set to None, matching what CanWriteProperty allows. ObjectTypeId is read
                    ' only when TransactionTypeId is null, and a null ObjectTypeId becomes None.
                    If edr.IsDBNull("TransactionTypeId") Then
                        If edr.IsDBNull("ObjectTypeId") Then
                            LoadProperty(_ObjectTypeProperty, ObjectType.None)
                        Else
                            LoadProperty(_ObjectTypeProperty, edr.GetEnum(Of ObjectType)("ObjectTypeId"))
                        End If
                    Else
                        LoadProperty(_TransactionTypeProperty, edr.GetEnum(Of TransactionType)("TransactionTypeId"))
                        LoadProperty(_ObjectTypeProperty, ObjectType.None)
                    End If

                    LoadProperty(_ActiveProperty, edr.GetInteger("IsActive"))
                    LoadProperty(_SystemSearchProperty, edr.GetInteger("IsSystem"))
                    LoadProperty(_TermSearchOnlyProperty, edr.GetBoolean("TermSearchOnly"))
                End Using
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Insert and update share DoInsertUpdate because one merge procedure handles both cases. Each
    ''' runs inside a TransactionScope.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Insert()
        DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()
        DoInsertUpdate()
    End Sub

    Private Sub DoInsertUpdate()

        Using cn = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "[admin].[mergeQuickSearch]"

                ' The parameter is InputOutput: the current Id goes in, and the key the procedure
                ' sets comes back and is loaded into Id after the command runs.
                Dim pId As SqlClient.SqlParameter = cm.Parameters.AddWithValue("@QuickSearchId", Id)
                pId.Direction = ParameterDirection.InputOutput
                cm.Parameters.AddWithValue("@Title", Title)
                cm.Parameters.AddWithValue("@ToolTip", Tooltip)
                ' A missing TransactionType is sent as DBNull.Value. IIf evaluates both branches,
                ' and GetValueOrDefault returns a default instead of throwing on an empty value.
                cm.Parameters.AddWithValue("@TransactionTypeId", IIf(TransactionType.HasValue, TransactionType.GetValueOrDefault, DBNull.Value))
                cm.Parameters.AddWithValue("@ObjectTypeId", ObjectType)
                cm.Parameters.AddWithValue("@StandardSearchQuery", SearchQuery)
                cm.Parameters.AddWithValue("@StandardSearchTerm", SearchTerms)
                cm.Parameters.AddWithValue("@IsActive", Active)
                cm.Parameters.AddWithValue("@IsSystem", SystemSearch)
                cm.Parameters.AddWithValue("@TermSearchOnly", TermSearchOnly)

                cm.ExecuteNonQuery()
                ' Replaces Id with the returned key, so a record carries its database key after
                ' saving.
                LoadProperty(_IdProperty, Convert.ToInt32(pId.Value))
                ' IsNew is still set while the insert runs, so new records are logged as Insert
                ' and existing ones as Update, against the key just returned.
                ApplicationLog.WriteEntry(Id, Me.GetType, If(Me.IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Both the log entry and the delete procedure run inside the same TransactionScope. The log
    ''' entry is written first.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of CustomSearch, Integer))

        Using cn = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
            ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

            Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "[admin].[deleteQuickSearch]"
                cm.Parameters.AddWithValue("@QuickSearchId", criteria.Value)
                cm.ExecuteNonQuery()
            End Using
        End Using

    End Sub

#End Region

#Region "ILockableObject"

    ''' <summary>
    ''' These are private implementations, reachable only through ILockableObject. Title serves as
    ''' the lock description and Id as the lock id.
    ''' </summary>
    Private ReadOnly Property Description() As String Implements Core.ILockableObject.Description
        Get
            Return Title
        End Get
    End Property

    Private ReadOnly Property LockableId() As Integer Implements Core.ILockableObject.Id
        Get
            Return Id
        End Get
    End Property

#End Region

End Class


''' <summary>
''' A read-only view of one QuickSearch row, holding only the id, title, search terms and the active
''' and system flags. It is filled from the current row of a reader the caller has already
''' positioned.
''' </summary>
<Serializable()> _
Public Class CustomSearchInfo
    Inherits CalvefenReadOnlyBase(Of CustomSearchInfo)
    Implements IDisposable


    Private _Id As Integer
    Private _Title As String
    Private _SearchTerms As String
    Private _Active As Boolean
    Private _SystemSearch As Boolean

#Region "Ctor"

    Private Sub New()
        ' //Private Cto
    End Sub

#End Region

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return _Id
        End Get
    End Property

    Public ReadOnly Property Title() As String
        Get
            Return _Title
        End Get

    End Property
    Public ReadOnly Property SearchTerms() As String
        Get
            Return _SearchTerms
        End Get

    End Property
    Public ReadOnly Property Active() As Boolean
        Get
            Return _Active
        End Get
    End Property
    Public ReadOnly Property SystemSearch() As Boolean
        Get
            Return _SystemSearch
        End Get
    End Property

#Region "Data Access"

    ''' <summary>
    ''' The caller owns the reader and advances it. Child_Fetch reads only the current row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As Data.ExtendedSafeDataReader) As CustomSearchInfo
        Return DataPortal.FetchChild(Of CustomSearchInfo)(edr)
    End Function

    Private Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader)
        With edr
            ' StandardSearchTerm feeds SearchTerms, the same column CustomSearch uses for its
            ' property of that name.
            _Id = .GetInteger("QuickSearchId")
            _Title = .GetString("Title")
            _SearchTerms = .GetString("StandardSearchTerm")
            _Active = .GetBoolean("IsActive")
            _SystemSearch = .GetBoolean("IsSystem")
        End With

    End Sub

#End Region

#Region "IDispoable Implementation"

    '''<summary>
    ''' Used to determine if this instance has been disposed of already. 
    ''' </summary>
    Private disposedValue As Boolean

    ''' <summary>
    ''' Used to actually dispose of this instance, when the dispose bool is true.
    ''' Allows the forced disposing, or the safe garbage collector disposing of the object.
    ''' </summary>
    ''' <param name="disposing">Whether to dispose of managed objects</param>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The class holds no disposable fields, so Dispose only records that it has run. Repeated
        ' calls change nothing.
        If Not disposedValue Then

            'There are no unmanaged resources, so no need to create a destructor or update this procedure.

        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Disposes of this object instance, when not already performed. 
    ''' Called usually by the user, which forces immediate disposal, 
    ''' rather than leaving to the safe garbage collection
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
    End Sub

#End Region

End Class

''' <summary>
''' The list holds one CustomSearchInfo per row of the QuickSearch table. It is filled by a single
''' query and then locked read-only.
''' </summary>
<Serializable()> _
Public Class CustomSearchInfoList
    Inherits CalvefenReadOnlyListBase(Of CustomSearchInfoList, CustomSearchInfo)


#Region " Constructors "
    Private Sub New()
        ' Only a factory can create this instance
    End Sub

#End Region

#Region " Data Access "

    Private Overloads Sub DataPortal_Fetch()

        ' The list is unlocked and change notifications are turned off while rows are added, then
        ' both are restored. An empty table leaves an empty, read-only list.
        IsReadOnly = False
        RaiseListChangedEvents = False
        Using cn = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                cm.CommandType = CommandType.Text
                ' The query has no WHERE clause, so inactive and system searches are included.
                cm.CommandText = _
                    String.Format("SELECT * " & vbCrLf & _
                        "                               FROM {0}", _
                 "[admin].[QuickSearch]")
                Using edr As New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)
                    Do While edr.Read
                        ' Each row is handed to CustomSearchInfo.GetObject while the reader is on
                        ' it. The next Read then moves to the following row.
                        Me.Add(CustomSearchInfo.GetObject(edr))
                    Loop
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region

End Class

''' <summary>
''' A read-only entry for an external application or website. It holds the launch path, parameters,
''' display text, group, sort order, and icons sized 16 and 32 pixels.
''' </summary>
<Serializable()> _
Public Class ExternalApplicationInfo
    Inherits CalvefenReadOnlyBase(Of ExternalApplicationInfo)
    Implements IDisposable

#Region "Fields"

    Private _Id As Integer
    Private _Path As String
    Private _Type As ExternalApplicationType
    Private _Title As String
    Private _GroupName As String
    Private _Tooltip As String
    Private _Image As Drawing.Image
    Private _LargeImage As Drawing.Image
    Private _Active As Boolean
    Private _Parameters As String
    Private _IncludeSystemParameters As Boolean
    Private _SortOrder As Integer

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return _Id
        End Get
    End Property

    Public ReadOnly Property Path() As String
        Get
            Return _Path
        End Get
    End Property
    Public ReadOnly Property Type() As ExternalApplicationType
        Get
            Return _Type
        End Get
    End Property
    Public ReadOnly Property Title() As String
        Get
            Return _Title
        End Get
    End Property
    Public ReadOnly Property GroupName() As String
        Get
            Return _GroupName
        End Get
    End Property


    Public ReadOnly Property Tooltip() As String
        Get
            Return _Tooltip
        End Get

    End Property
    Public ReadOnly Property Image() As Drawing.Image
        Get
            Return _Image
        End Get
    End Property

    Public ReadOnly Property LargeImage() As Drawing.Image
        Get
            Return _LargeImage
        End Get
    End Property


    Public ReadOnly Property Active() As Boolean
        Get
            Return _Active
        End Get
    End Property
    Public ReadOnly Property Parameters() As String
        Get
            Return _Parameters
        End Get
    End Property
    Public ReadOnly Property IncludeSystemParameters() As Boolean
        Get
            Return _IncludeSystemParameters
        End Get
    End Property

    Public ReadOnly Property SortOrder() As Integer
        Get
            Return _SortOrder
        End Get
    End Property

    ''' <summary>
    ''' Gets the system level parameters to pass to the external application when executing
    ''' </summary>
    Public ReadOnly Property SystemParameters() As String
        Get
            ' Builds extra command-line switches. The string starts with a space so it can be
            ' appended to other arguments: /I is the serialized current identity, /H the user
            ' settings file path, /C the company connection, /V this assembly's folder and /M the
            ' common connection. The DirectCast throws InvalidCastException if the current
            ' identity is not a Security.Identity.
            If _IncludeSystemParameters Then
                Return String.Format(" /I:{0} /H:""{1}"" /C:""{2}"" /V:""{3}"" /M:""{4}""", _
                                    DirectCast(Security.Principal.CurrentPrincipal().Identity, Security.Identity).Serialize, _
                                    Core.Data.ConnectionManager.UserSettingFilePath, _
                                    Core.Data.ConnectionManager.CompanyConnection, _
                                    System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), _
                                    Core.Data.ConnectionManager.CommonConnection _
                                    )
            Else
                ' When the flag is off, no switches are added.
                Return String.Empty
            End If
        End Get
    End Property

#End Region

#Region "Ctor"
    Private Sub New()
        'Child Constructor
    End Sub

#End Region

#Region "Data Access"

    Friend Shared Function GetObject(ByVal edr As Data.ExtendedSafeDataReader) As ExternalApplicationInfo
        Return DataPortal.FetchChild(Of ExternalApplicationInfo)(edr)
    End Function


    ''' <summary>
    ''' Reads the current row of a reader the caller has positioned. Whether the Icon column is null
    ''' decides where both images come from.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader)
        With edr
            _Id = .GetInteger("ExternalApplicationId")
            _Path = .GetString("Path")
            _Type = .GetEnum(Of ExternalApplicationType)("Type")
            _Title = .GetString("Title")
            _GroupName = .GetString("GroupName")
            _Tooltip = .GetString("Tooltip")
            _Active = .GetBoolean("IsActive")
            _Parameters = .GetString("Parameters")
            _IncludeSystemParameters = .GetBoolean("IncludeSystemParameters")
            _SortOrder = .GetInteger("SortOrder")
            If Not .IsDBNull("Icon") Then
                ' The stored bytes are decoded as an image. Each target size reuses the decoded
                ' image if it already matches, and otherwise gets a resized Bitmap copy.
                Dim image As Drawing.Image = Drawing.Image.FromStream(New IO.MemoryStream(CType(.GetValue("Icon"), Byte())))
                _LargeImage = If(image.Width = 32 AndAlso image.Height = 32, image, New Drawing.Bitmap(image, 32, 32))
                _Image = If(image.Width = 16 AndAlso image.Height = 16, image, New Drawing.Bitmap(image, 16, 16))
                ' Example: a 16×16 icon is kept as _Image, and a scaled 32×32 copy goes to
                ' _LargeImage. A 48×48 icon yields two new bitmaps, and the decoded original is
                ' disposed because neither field refers to it.
                If Not image Is _LargeImage AndAlso Not image Is _Image Then image.Dispose()
            Else
                ' With no stored icon, built-in resource icons are chosen by type. A type other
                ' than the three listed leaves both images Nothing.
                Select Case Type
                    Case ExternalApplicationType.Application, ExternalApplicationType.ApplicationX86
                        _LargeImage = My.Resources.ExternalApplications32
                        _Image = My.Resources.ExternalApplications16
                    Case ExternalApplicationType.Website
                        _LargeImage = My.Resources.ExternalApplicationsWeb32
                        _Image = My.Resources.ExternalApplicationsWeb16
                End Select
            End If
        End With


    End Sub

#End Region

#Region "IDisposable Implementation"

    ''' <summary>
    ''' Disposes both images and clears their fields, so a second call finds Nothing and does no
    ''' further work.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Image Is Nothing Then
            Image.Dispose()
            _Image = Nothing
        End If
        If Not LargeImage Is Nothing Then
            LargeImage.Dispose()
            _LargeImage = Nothing
        End If

    End Sub

#End Region

End Class

End Namespace
