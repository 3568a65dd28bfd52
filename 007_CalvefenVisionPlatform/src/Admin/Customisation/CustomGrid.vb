Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Validation

Namespace Admin.Customisation

    ''' <summary>
    ''' Holds one configurable grid definition as a CSLA business object, with every field
    ''' registered as a managed property so rules, authorization and dirty tracking apply. The data
    ''' portal methods load the grid through [admin].[getCustomGrid], save new and existing grids
    ''' through the single [admin].[mergeCustomGrid] procedure, and delete through
    ''' [admin].[deleteCustomGrid] after writing a log entry. A grid can also be serialized to a
    ''' binary file and read back; loading copies each writable property from the deserialized copy
    ''' into the current instance, then re-runs rules and marks it dirty. F6Replacement depends on
    ''' DefaultObjectType: it is not writable while that is None, and a rule on DefaultObjectType
    ''' clears it.
    ''' </summary>
    <Serializable()> _
    Public Class CustomGrid
        Inherits CalvefenBusinessBase(Of CustomGrid)
        Implements ILockableObject

        ''' <summary>
        ''' Property metadata backing the public properties below; the same fields are used by
        ''' LoadProperty in create and fetch, which bypasses setters and rule checks.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CustomGridTypeProperty As PropertyInfo(Of CustomGridType) = RegisterProperty(Of CustomGridType)(Function(c) c.CustomGridType)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _CaptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Caption)
        Private Shared ReadOnly _TooltipProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Tooltip)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortOrder)
        ''' <summary>
        ''' Icon and DefaultLayout hold raw bytes; a Nothing value is written to the database as
        ''' DBNull and read back as Nothing.
        ''' </summary>
        Private Shared ReadOnly _IconProperty As PropertyInfo(Of Byte()) = RegisterProperty(Of Byte())(Function(c) c.Icon)
        ''' <summary>
        ''' When this is ObjectType.None, F6Replacement is locked and forced to False.
        ''' </summary>
        Private Shared ReadOnly _DefaultObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.DefaultObjectType)
        Private Shared ReadOnly _F6ReplacementProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.F6Replacement)
        Private Shared ReadOnly _AllowExportProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowExport)
        Private Shared ReadOnly _ObjectTypeFieldNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ObjectTypeFieldName)
        Private Shared ReadOnly _ObjectIdFieldNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ObjectIdFieldName)
        Private Shared ReadOnly _TransactionTypeFieldNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionTypeFieldName)
        Private Shared ReadOnly _TransactionIdFieldNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionIdFieldName)
        Private Shared ReadOnly _DataSourceXMLProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DataSourceXML)
        Private Shared ReadOnly _DefaultLayoutProperty As PropertyInfo(Of Byte()) = RegisterProperty(Of Byte())(Function(c) c.DefaultLayout)


#Region " Business Methods "

        ''' <summary>
        ''' Read-only to callers; it changes only through LoadProperty in DataPortal_Create,
        ''' DataPortal_Fetch and after the merge procedure returns the stored id.
        ''' </summary>
        Public Overloads Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        <Required()> _
        Public Property CustomGridType() As CustomGridType
            Get
                Return GetProperty(_CustomGridTypeProperty)
            End Get
            Set(value As CustomGridType)
                SetProperty(_CustomGridTypeProperty, value)
            End Set
        End Property

        <Required(), StringLength(255)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        <Required(), StringLength(255)> _
        Public Property Caption() As String
            Get
                Return GetProperty(_CaptionProperty)
            End Get
            Set(value As String)
                SetProperty(_CaptionProperty, value)
            End Set
        End Property

        <StringLength(255)> _
        Public Property Tooltip() As String
            Get
                Return GetProperty(_TooltipProperty)
            End Get
            Set(value As String)
                SetProperty(_TooltipProperty, value)
            End Set
        End Property

        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        <Required(), PositiveRange()> _
        Public Property SortOrder() As Integer
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SortOrderProperty, value)
            End Set
        End Property

        Public Property Icon() As Byte()
            Get
                Return GetProperty(_IconProperty)
            End Get
            Set(value As Byte())
                SetProperty(_IconProperty, value)
            End Set
        End Property

        <Required()> _
        Public Property DefaultObjectType() As ObjectType
            Get
                Return GetProperty(_DefaultObjectTypeProperty)
            End Get
            Set(value As ObjectType)
                SetProperty(_DefaultObjectTypeProperty, value)
            End Set
        End Property

        Public Property F6Replacement() As Boolean
            Get
                Return GetProperty(_F6ReplacementProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_F6ReplacementProperty, value)
            End Set
        End Property

        Public Property AllowExport() As Boolean
            Get
                Return GetProperty(_AllowExportProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_AllowExportProperty, value)
            End Set
        End Property

        <StringLength(255)> _
        Public Property ObjectTypeFieldName() As String
            Get
                Return GetProperty(_ObjectTypeFieldNameProperty)
            End Get
            Set(value As String)
                SetProperty(_ObjectTypeFieldNameProperty, value)
            End Set
        End Property

        <StringLength(255)> _
        Public Property ObjectIdFieldName() As String
            Get
                Return GetProperty(_ObjectIdFieldNameProperty)
            End Get
            Set(value As String)
                SetProperty(_ObjectIdFieldNameProperty, value)
            End Set
        End Property

        <StringLength(255)> _
        Public Property TransactionTypeFieldName() As String
            Get
                Return GetProperty(_TransactionTypeFieldNameProperty)
            End Get
            Set(value As String)
                SetProperty(_TransactionTypeFieldNameProperty, value)
            End Set
        End Property

        <StringLength(255)> _
        Public Property TransactionIdFieldName() As String
            Get
                Return GetProperty(_TransactionIdFieldNameProperty)
            End Get
            Set(value As String)
                SetProperty(_TransactionIdFieldNameProperty, value)
            End Set
        End Property

        Public Property DataSourceXML() As String
            Get
                Return GetProperty(_DataSourceXMLProperty)
            End Get
            Set(value As String)
                SetProperty(_DataSourceXMLProperty, value)
            End Set
        End Property

        Public Property DefaultLayout() As Byte()
            Get
                Return GetProperty(_DefaultLayoutProperty)
            End Get
            Set(value As Byte())
                SetProperty(_DefaultLayoutProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Saves the custom grid to a binary file.
        ''' </summary>
        ''' <param name="filePath">The file path to save to.</param>
        Public Sub SaveToBinaryFile(filePath As [String])
            ' FileMode.Create overwrites an existing file at this path rather than appending to
            ' it.
            Using fs As FileStream = File.Open(filePath, FileMode.Create, FileAccess.ReadWrite)
                Dim bf As New BinaryFormatter()
                ' Serializes the whole object, including its CSLA state, which the Serializable
                ' attribute on the class allows.
                bf.Serialize(fs, Me)
            End Using
        End Sub


        ''' <summary>
        ''' Loads the custom grid from a binary file.
        ''' </summary>
        ''' <param name="filePath">The file path to load from.</param>
        Public Sub LoadFromBinaryFile(filePath As [String])
            Using fs As FileStream = File.Open(filePath, FileMode.Open, FileAccess.Read)
                Dim bf As New BinaryFormatter()
                ' The binder is set before Deserialize so type resolution for the stream goes
                ' through CustomisationFileBinder, built around the CustomGrid type.
                bf.Binder = New CustomisationFileBinder(GetType(CustomGrid))
                ' DirectCast raises an InvalidCastException if the stream's root object is not a
                ' CustomGrid.
                Dim grid As CustomGrid = DirectCast(bf.Deserialize(fs), CustomGrid)
                ' BypassPropertyChecks lets each setter store its value without per-property
                ' authorization and rule checks; rules run once at the end instead.
                Using BypassPropertyChecks
                    ' Copies every public writable property by reflection; Id has no setter, so it
                    ' is skipped and this instance keeps its own Id.
                    For Each prop As Reflection.PropertyInfo In Me.GetType().GetProperties()
                        If prop.CanWrite Then
                            AssignValue(prop.Name, grid)
                        End If
                    Next
                End Using
                ' Rules run after all values are in place so cross-property rules see the final
                ' state, and MarkDirty makes a later save write the loaded values.
                CheckRules()
                MarkDirty()
            End Using
        End Sub


        ''' <summary>
        ''' Assigns the value.
        ''' </summary>
        Private Sub AssignValue(propertyName As [String], source As CustomGrid)
            Try
                ' Reads the named property from the source and writes it to this instance; any
                ' exception is caught, so a property that cannot be copied keeps its current value
                ' and the loop continues.
                Me.GetType().GetProperty(propertyName).SetValue(Me, Me.GetType().GetProperty(propertyName).GetValue(source, Nothing), Nothing)
            Catch ex As System.Exception

            End Try
        End Sub


        ''' <summary>
        ''' overrides the can write property to ensure disabling
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            'F6 Replacement only enabled for DataSources
            If DefaultObjectType = ObjectType.None AndAlso propertyName.Equals(_F6ReplacementProperty.Name) Then
                ' While DefaultObjectType is None, F6Replacement reports as non-writable, which
                ' also disables it for bound controls; every other property falls through to the
                ' base check.
                Return False
            End If

            ' All other cases use the base class's authorization result.
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Adds the business rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            ' Base rules are added first so this class only extends them.
            MyBase.AddBusinessRules()

            ' Rejects a Description that already exists in the Title column of
            ' [admin].[CustomGrid], with CustomGridId as the key column.
            ValidationRules.AddRule(Of Object, CommonRules.NoDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicatesAllowed, _
                            New CommonRules.NoDuplicatesAllowedArgs(_DescriptionProperty, "[admin].[CustomGrid]", "Title", "CustomGridId", Nothing), 5)
            ' Attached to DefaultObjectType, so changing the object type re-evaluates whether
            ' F6Replacement may stay set.
            ValidationRules.AddRule(Of CustomGrid)(AddressOf CheckF6replacement, _DefaultObjectTypeProperty)
        End Sub


        ''' <summary>
        ''' Checks the f6replacement.
        ''' </summary>
        Private Shared Function CheckF6replacement(target As CustomGrid, e As Csla.Validation.RuleArgs) As Boolean
            'only validate if FATAL is not set 
            'i.e. If not failing basic business rules then don't validate soft rules
            If target.RuleState <> ValidationRuleState.All Then Return True

            ' For example, with DefaultObjectType = None and F6Replacement = True, the flag is
            ' reset to False; the bypass is needed because CanWriteProperty refuses writes to
            ' F6Replacement in exactly this state.
            If target.DefaultObjectType = ObjectType.None AndAlso target.F6Replacement Then
                Using target.BypassPropertyChecks
                    target.F6Replacement = False
                End Using
            End If

            ' This rule never reports a broken rule; it corrects the data instead of blocking the
            ' save.
            Return True
        End Function


#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Prevent direct construction
        ''' </summary>
        Private Sub New()

        End Sub

        Protected Overrides Sub DataPortal_Create()
            ' The starting Id comes from GetNextId; on save the merge procedure's output value
            ' replaces it.
            LoadProperty(_IdProperty, GetNextId())
            ' New grids default to sort order 1, active, and no object type, so F6Replacement
            ' starts out locked.
            LoadProperty(_SortOrderProperty, 1)
            LoadProperty(_ActiveProperty, True)
            LoadProperty(_DefaultObjectTypeProperty, ObjectType.None)

            ' The base create runs after the defaults are loaded.
            MyBase.DataPortal_Create()
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of CustomGrid, Integer))
            ' Every database call in this class uses the Platform connection type.
            Using cm = GetCompanyManager(ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[getCustomGrid]"
                    cmd.Parameters.AddWithValue("@CustomGridId", criteria.Value)
                    ' ExtendedSafeDataReader supplies the typed getters used below, keyed by
                    ' column name.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' A missing row raises DoesNotExistException instead of returning an empty
                        ' grid.
                        If Not dr.Read Then
                            Throw New DoesNotExistException(GetType(CustomGrid))
                        End If

                        LoadProperty(_IdProperty, dr.GetInteger("CustomGridId"))
                        LoadProperty(_CustomGridTypeProperty, dr.GetEnum(Of CustomGridType)("CustomGridType"))
                        LoadProperty(_DescriptionProperty, dr.GetString("Title"))
                        LoadProperty(_CaptionProperty, dr.GetString("Caption"))
                        LoadProperty(_TooltipProperty, dr.GetString("Tooltip"))
                        LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
                        LoadProperty(_AllowExportProperty, dr.GetBoolean("AllowExport"))
                        LoadProperty(_SortOrderProperty, dr.GetInteger("SortOrder"))
                        ' TryCast gives Nothing when the column does not hold a byte array, for
                        ' example when it is DBNull, so Icon stays Nothing.
                        LoadProperty(_IconProperty, TryCast(dr.GetValue("Icon"), Byte()))
                        ' The integer ObjectTypeId column is loaded into the ObjectType-typed
                        ' property.
                        LoadProperty(_DefaultObjectTypeProperty, dr.GetInteger("ObjectTypeId"))
                        LoadProperty(_F6ReplacementProperty, dr.GetBoolean("F6Replacement"))

                        LoadProperty(_ObjectIdFieldNameProperty, dr.GetString("ObjectIdFieldName"))
                        LoadProperty(_ObjectTypeFieldNameProperty, dr.GetString("ObjectTypeFieldName"))
                        LoadProperty(_TransactionIdFieldNameProperty, dr.GetString("TransactionIdFieldName"))
                        LoadProperty(_TransactionTypeFieldNameProperty, dr.GetString("TransactionTypeFieldName"))
                        LoadProperty(_DataSourceXMLProperty, dr.GetString("QueryXML"))

                        LoadProperty(_DefaultLayoutProperty, TryCast(dr.GetValue("DefaultLayout"), Byte()))

                    End Using
                End Using
            End Using
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            ' Insert and update share DoInsertUpdate; the merge procedure works out whether to
            ' insert or update from the id it is given.
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of CustomGrid, Integer))
            ' The log entry is written before the delete runs, and both are inside the same
            ' transaction scope, so a failed delete also rolls back the log write.
            Using cm = GetCompanyManager(ConnectionType.Platform)

                'first log the activity, before we lose it all
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)

                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[deleteCustomGrid]"
                    cmd.Parameters.AddWithValue("@CustomGridId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Sends every persisted property to the merge procedure in one call, then takes the stored
        ''' id back from the procedure.
        ''' </summary>
        Private Sub DoInsertUpdate()
            'insert/update the data
            Using cm = GetCompanyManager(ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[mergeCustomGrid]"

                    ' InputOutput sends the current Id in and receives the id the procedure
                    ' assigns or keeps, which is read after execution.
                    Dim outputIdParam As SqlParameter = cmd.Parameters.AddWithValue("@CustomGridId", Id)
                    outputIdParam.Direction = ParameterDirection.InputOutput

                    cmd.Parameters.AddWithValue("@CustomGridType", CustomGridType)
                    cmd.Parameters.AddWithValue("@Title", Description)
                    cmd.Parameters.AddWithValue("@Caption", Caption)
                    cmd.Parameters.AddWithValue("@Tooltip", Tooltip)
                    ' IIf returns Object, so a missing icon becomes DBNull; the VarBinary type is
                    ' set explicitly so the null parameter still carries a binary type.
                    cmd.Parameters.AddWithValue("@Icon", IIf(Icon Is Nothing, DBNull.Value, Icon)).SqlDbType = SqlDbType.VarBinary
                    cmd.Parameters.AddWithValue("@IsActive", Active)
                    cmd.Parameters.AddWithValue("@SortOrder", SortOrder)
                    cmd.Parameters.AddWithValue("@AllowExport", AllowExport)
                    cmd.Parameters.AddWithValue("@ObjectTypeId", DefaultObjectType)
                    cmd.Parameters.AddWithValue("@F6Replacement", F6Replacement)
                    cmd.Parameters.AddWithValue("@ObjectIdFieldName", ObjectIdFieldName)
                    cmd.Parameters.AddWithValue("@ObjectTypeFieldName", ObjectTypeFieldName)
                    cmd.Parameters.AddWithValue("@TransactionTypeFieldName", TransactionTypeFieldName)
                    cmd.Parameters.AddWithValue("@TransactionIdFieldName", TransactionIdFieldName)
                    cmd.Parameters.AddWithValue("@QueryXML", DataSourceXML)
                    ' Same null handling and VarBinary typing as Icon.
                    cmd.Parameters.AddWithValue("@DefaultLayout", IIf(DefaultLayout Is Nothing, DBNull.Value, DefaultLayout)).SqlDbType = SqlDbType.VarBinary

                    cmd.ExecuteNonQuery()

                    ' IsNew still reflects the state before the save at this point, so the log
                    ' entry written next records Insert for a new grid and Update for an existing
                    ' one.
                    LoadProperty(_IdProperty, Convert.ToInt32(outputIdParam.Value))

                    'log the activity
                    ApplicationLog.WriteEntry(Id, Me.GetType(), If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
                End Using
            End Using
        End Sub


#End Region

#Region " ILockable Implementation "

        ''' <summary>
        ''' Private interface implementations, so these members are reachable only through
        ''' ILockableObject and simply forward Id and Description.
        ''' </summary>
        Private ReadOnly Property IdValue() As Integer Implements ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property DescriptionValue() As String Implements ILockableObject.Description
            Get
                Return Description
            End Get
        End Property

#End Region

    End Class

End Namespace
