Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace Admin.Customisation
    ''' <summary>
    ''' Holds one configurable pivot definition as an editable business object: its ribbon page,
    ''' caption, tooltip, icon, query XML, default pivot and grid layouts, and the field names that
    ''' link result rows to objects and transactions. Each property is registered once as a shared
    ''' PropertyInfo and read or written through GetProperty and SetProperty, so attribute rules and
    ''' the duplicate-title rule from AddBusinessRules apply. Fetch loads a row through
    ''' LoadProperty, insert and update both run one merge procedure that writes the stored id back,
    ''' and delete removes by id; inserts, updates and deletes each write an application log entry.
    ''' SaveToBinaryFile and LoadFromBinaryFile carry the whole object through binary serialization,
    ''' and loading copies each writable property onto the existing instance and leaves it dirty so
    ''' a later save persists the import. Id and Description are also exposed through explicit
    ''' ILockableObject members.
    ''' </summary>
    <Serializable()> _
    Public Class CustomPivot
        Inherits CalvefenBusinessBase(Of CustomPivot)
        Implements ILockableObject

#Region "Business Properties & Methods"
#Region "Property Registration"

        ''' <summary>
        ''' Registered property metadata used by GetProperty, SetProperty and LoadProperty; the data
        ''' portal methods use LoadProperty so loaded values do not run setter rules.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As CustomPivot) c.Id)
        Private Shared ReadOnly _RibbonPage As PropertyInfo(Of ApplicationRibbonPage) = RegisterProperty(Function(c As CustomPivot) c.RibbonPage)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As CustomPivot) c.Description)
        Private Shared ReadOnly _CaptionProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As CustomPivot) c.Caption)
        Private Shared ReadOnly _TooltipProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As CustomPivot) c.Tooltip)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Function(c As CustomPivot) c.Active)
        Private Shared ReadOnly _AllowExportProperty As PropertyInfo(Of Boolean) = RegisterProperty(Function(c As CustomPivot) c.AllowExport)
        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c As CustomPivot) c.SortOrder)
        Private Shared ReadOnly _IconProperty As PropertyInfo(Of Byte()) = RegisterProperty(Function(c As CustomPivot) c.Icon)
        ''' <summary>
        ''' Holds the query definition, which is stored in the QueryXML column.
        ''' </summary>
        Private Shared ReadOnly _DataSourceXMLProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As CustomPivot) c.DataSourceXML)
        ''' <summary>
        ''' Default pivot and grid layouts are kept as raw bytes and are written as VarBinary or
        ''' DBNull on save.
        ''' </summary>
        Private Shared ReadOnly _DefaultPivotLayout As PropertyInfo(Of Byte()) = RegisterProperty(Function(c As CustomPivot) c.DefaultPivotLayout)
        Private Shared ReadOnly _ObjectTypeFieldNameProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As CustomPivot) c.ObjectTypeFieldName)
        Private Shared ReadOnly _ObjectIdFieldNameProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As CustomPivot) c.ObjectIdFieldName)
        Private Shared ReadOnly _TransactionTypeFieldNameProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As CustomPivot) c.TransactionTypeFieldName)
        Private Shared ReadOnly _TransactionIdFieldNameProperty As PropertyInfo(Of String) = RegisterProperty(Function(c As CustomPivot) c.TransactionIdFieldName)
        Private Shared ReadOnly _DefaultGridLayout As PropertyInfo(Of Byte()) = RegisterProperty(Function(c As CustomPivot) c.DefaultGridLayout)

#End Region

#Region "Properties"

        ''' <summary>
        ''' Read-only to callers; the value is set only by LoadProperty in DataPortal_Create,
        ''' DataPortal_Fetch and after the merge in DoInsertUpdate.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        <Required()> _
        Public Property RibbonPage() As ApplicationRibbonPage
            Get
                Return GetProperty(_RibbonPage)
            End Get
            Set(ByVal value As ApplicationRibbonPage)
                SetProperty(_RibbonPage, value)
            End Set
        End Property

        ''' <summary>
        ''' Stored in the Title column, and it is the property checked by the duplicate rule in
        ''' AddBusinessRules.
        ''' </summary>
        <Required()> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        <Required()>
        Public Property Caption() As String
            Get
                Return GetProperty(_CaptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CaptionProperty, value)
            End Set
        End Property

        Public Property Tooltip() As String
            Get
                Return GetProperty(_TooltipProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TooltipProperty, value)
            End Set
        End Property

        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        Public Property AllowExport() As Boolean
            Get
                Return GetProperty(_AllowExportProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowExportProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' New objects start at 1 from DataPortal_Create, so they pass both attribute rules without
        ''' edits.
        ''' </summary>
        <Required(), PositiveRange()> _
        Public Property SortOrder() As Integer
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SortOrderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' May be Nothing; DoInsertUpdate sends DBNull in that case, and fetch turns a non-binary
        ''' column value back into Nothing.
        ''' </summary>
        Public Property Icon() As Byte()
            Get
                Return GetProperty(_IconProperty)
            End Get
            Set(ByVal value As Byte())
                SetProperty(_IconProperty, value)
            End Set
        End Property

        Public Property DataSourceXML As String
            Get
                Return GetProperty(_DataSourceXMLProperty)
            End Get
            Set(value As String)
                SetProperty(_DataSourceXMLProperty, value)
            End Set
        End Property

        Public Property DefaultPivotLayout As Byte()
            Get
                Return GetProperty(_DefaultPivotLayout)
            End Get
            Set(value As Byte())
                SetProperty(_DefaultPivotLayout, value)
            End Set
        End Property

        ''' <summary>
        ''' Each of the four link field names is limited to 255 characters by its attribute.
        ''' </summary>
        <StringLength(255)>
        Public Property ObjectTypeFieldName As String
            Get
                Return GetProperty(_ObjectTypeFieldNameProperty)
            End Get
            Set(value As String)
                SetProperty(_ObjectTypeFieldNameProperty, value)
            End Set
        End Property

        <StringLength(255)>
        Public Property ObjectIdFieldName As String
            Get
                Return GetProperty(_ObjectIdFieldNameProperty)
            End Get
            Set(value As String)
                SetProperty(_ObjectIdFieldNameProperty, value)
            End Set
        End Property

        <StringLength(255)>
        Public Property TransactionTypeFieldName As String
            Get
                Return GetProperty(_TransactionTypeFieldNameProperty)
            End Get
            Set(value As String)
                SetProperty(_TransactionTypeFieldNameProperty, value)
            End Set
        End Property

        <StringLength(255)>
        Public Property TransactionIdFieldName As String
            Get
                Return GetProperty(_TransactionIdFieldNameProperty)
            End Get
            Set(value As String)
                SetProperty(_TransactionIdFieldNameProperty, value)
            End Set
        End Property

        Public Property DefaultGridLayout As Byte()
            Get
                Return GetProperty(_DefaultGridLayout)
            End Get
            Set(value As Byte())
                SetProperty(_DefaultGridLayout, value)
            End Set
        End Property

#End Region

#Region "Import/Export"

        ''' <summary>
        ''' Save Custom Pivot into a binary format
        ''' to allow import export between vision 1 and 2
        ''' </summary>
        ''' <param name="filePath">File path to save file</param>
        Public Sub SaveToBinaryFile(ByVal filePath As String)
            ' FileMode.Create replaces any existing file at the path instead of appending to it.
            Using stream As Stream = File.Open(filePath, FileMode.Create, FileAccess.ReadWrite)
                Dim serializer As New BinaryFormatter
                ' Serializes this whole object graph, which depends on the Serializable attribute
                ' on the class.
                serializer.Serialize(stream, Me)
            End Using
        End Sub

        ''' <summary>
        ''' Load custom pivot from a file
        ''' to allow import export between vision 1 and 2
        ''' </summary>
        ''' <param name="filePath">File path to read file</param>
        Public Sub LoadFromBinaryFile(ByVal filePath As String)
            Using stream As Stream = File.Open(filePath, FileMode.Open, FileAccess.Read)
                Dim deserializer As New BinaryFormatter
                ' The binder is built for CustomPivot, so type names read from the file are
                ' resolved through it rather than directly.
                deserializer.Binder = New CustomisationFileBinder(GetType(CustomPivot))
                ' The cast throws if the file's root object is not a CustomPivot, and nothing on
                ' this instance has changed at that point.
                Dim newCustomPivot As CustomPivot = DirectCast(deserializer.Deserialize(stream), CustomPivot)
                ' Suspends per-property checks while values are copied, so rules run once
                ' afterwards instead of on every assignment.
                Using BypassPropertyChecks
                    ' Only writable properties are copied, so the read-only Id keeps its current
                    ' value; for example, importing a file saved from pivot 12 into pivot 5 leaves
                    ' Id at 5.
                    For Each propInfo As PropertyInfo In Me.GetType().GetProperties
                        If propInfo.CanWrite Then
                            AssignValue(propInfo.Name, newCustomPivot)
                        End If
                    Next
                End Using
                ' Rules were bypassed during the copy, so they are evaluated here; an imported
                ' Description that matches another pivot's title is flagged by the duplicate rule.
                CheckRules()
                ' Forces the object dirty so a save after import writes to the database even if
                ' every value matched.
                MarkDirty()
            End Using
        End Sub

        ''' <summary>
        ''' Copies one property by reflection, reading it from the source and setting it on this
        ''' instance; a property whose get or set throws keeps its current value and the copy loop
        ''' continues.
        ''' </summary>
        Private Sub AssignValue(propertyName As String, source As CustomPivot)
            Try
                Me.GetType().GetProperty(propertyName).SetValue(Me, Me.GetType().GetProperty(propertyName).GetValue(source, Nothing), Nothing)
            Catch ex As System.Exception
                'Swallow exceptions
            End Try
        End Sub

#End Region

#End Region

#Region "Business Rules"

        ''' <summary>
        ''' Adds the base rules first, then a duplicate check on Description; the arguments name the
        ''' [admin].[CustomPivot] table, its Title column and its CustomPivotId key column.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            With ValidationRules
                .AddRule(Of NoDuplicatesAllowedArgs)(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_DescriptionProperty, _
                                                            "[admin].[CustomPivot]", _
                                                            "Title", _
                                                            "CustomPivotId"))
            End With
        End Sub

#End Region

#Region "Common Factory Methods"

        ''' <summary>
        ''' Private, so instances are created only through the data portal methods below or by
        ''' deserialization.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Sets defaults for a new pivot: an id from GetNextId, sort order 1, active, and export
        ''' off. The base call then runs the default rule processing.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_SortOrderProperty, 1)
            LoadProperty(_ActiveProperty, True)
            LoadProperty(_AllowExportProperty, False)

            'Do default rule processing on creation
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Loads one pivot by id through the getCustomPivot procedure; if no row comes back, it
        ''' throws DoesNotExistException.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustomPivot, Integer))
            Using mgr As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlCommand = mgr.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[admin].[getCustomPivot]"
                    command.Parameters.AddWithValue("@CustomPivotId", criteria.Value)

                    Using reader As New ExtendedSafeDataReader(command.ExecuteReader)
                        If Not reader.Read Then
                            Throw New DoesNotExistException(GetType(CustomPivot))
                        End If

                        ' Column names differ from several property names: Title maps to
                        ' Description, IsActive to Active and QueryXML to DataSourceXML.
                        LoadProperty(_IdProperty, reader.GetInteger("CustomPivotId"))
                        ' The RibbonPageId column is read as the ApplicationRibbonPage enum.
                        LoadProperty(_RibbonPage, reader.GetEnum(Of ApplicationRibbonPage)("RibbonPageId"))
                        LoadProperty(_DescriptionProperty, reader.GetString("Title"))
                        LoadProperty(_CaptionProperty, reader.GetString("Caption"))
                        LoadProperty(_TooltipProperty, reader.GetString("Tooltip"))
                        LoadProperty(_ActiveProperty, reader.GetBoolean("IsActive"))
                        LoadProperty(_AllowExportProperty, reader.GetBoolean("AllowExport"))
                        LoadProperty(_SortOrderProperty, reader.GetInteger("SortOrder"))
                        ' TryCast yields Nothing when the column value is not a Byte() (for
                        ' example DBNull), so an empty icon loads as Nothing rather than throwing.
                        LoadProperty(_IconProperty, TryCast(reader.GetValue("Icon"), Byte()))
                        LoadProperty(_ObjectIdFieldNameProperty, reader.GetString("ObjectIdFieldName"))
                        LoadProperty(_ObjectTypeFieldNameProperty, reader.GetString("ObjectTypeFieldName"))
                        LoadProperty(_TransactionIdFieldNameProperty, reader.GetString("TransactionIdFieldName"))
                        LoadProperty(_TransactionTypeFieldNameProperty, reader.GetString("TransactionTypeFieldName"))
                        LoadProperty(_DataSourceXMLProperty, reader.GetString("QueryXML"))
                        ' The layouts use the same TryCast handling as the icon.
                        LoadProperty(_DefaultPivotLayout, TryCast(reader.GetValue("DefaultPivotLayout"), Byte()))
                        LoadProperty(_DefaultGridLayout, TryCast(reader.GetValue("DefaultGridLayout"), Byte()))
                    End Using
                End Using
            End Using
            ' Leaves a fetched object dirty, so a Save runs DataPortal_Update even when nothing
            ' was edited.
            MarkDirty()
        End Sub

        ''' <summary>
        ''' Insert and update run the same merge inside a transaction scope; the stored procedure
        ''' decides from the id whether to add or change the row.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of CustomPivot, Integer))
            Using mgr As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

                Using command As SqlCommand = mgr.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[admin].[deleteCustomPivot]"
                    command.Parameters.AddWithValue("@CustomPivotId", criteria.Value)
                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Sends every property to mergeCustomPivot, reads back the stored id and logs the change
        ''' as an insert or an update.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using mgr As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlCommand = mgr.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[admin].[mergeCustomPivot]"
                    ' InputOutput sends the current id and receives the id the procedure stored,
                    ' which is loaded into Id after the command runs.
                    Dim objectId As SqlParameter = command.Parameters.AddWithValue("@CustomPivotId", Me.Id)
                    objectId.Direction = ParameterDirection.InputOutput
                    command.Parameters.AddWithValue("@RibbonPageId", Me.RibbonPage)
                    command.Parameters.AddWithValue("@Title", Me.Description)
                    command.Parameters.AddWithValue("@Caption", Me.Caption)
                    command.Parameters.AddWithValue("@Tooltip", Me.Tooltip)
                    ' IIf returns Object, so a missing icon becomes DBNull. The type is set to
                    ' VarBinary explicitly because it cannot be inferred from DBNull.
                    command.Parameters.AddWithValue("@Icon", IIf(Icon Is Nothing, DBNull.Value, Icon)).SqlDbType = SqlDbType.VarBinary
                    command.Parameters.AddWithValue("@IsActive", Me.Active)
                    command.Parameters.AddWithValue("@AllowExport", Me.AllowExport)
                    command.Parameters.AddWithValue("@SortOrder", Me.SortOrder)
                    command.Parameters.AddWithValue("@ObjectTypeFieldName", Me.ObjectTypeFieldName)
                    command.Parameters.AddWithValue("@ObjectIdFieldName", Me.ObjectIdFieldName)
                    command.Parameters.AddWithValue("@TransactionTypeFieldName", Me.TransactionTypeFieldName)
                    command.Parameters.AddWithValue("@TransactionIdFieldName", Me.TransactionIdFieldName)
                    command.Parameters.AddWithValue("@QueryXML", Me.DataSourceXML)
                    ' The layouts get the same DBNull substitution and explicit VarBinary type as
                    ' the icon.
                    command.Parameters.AddWithValue("@DefaultPivotLayout", IIf(Me.DefaultPivotLayout Is Nothing, DBNull.Value, Me.DefaultPivotLayout)).SqlDbType = SqlDbType.VarBinary
                    command.Parameters.AddWithValue("@DefaultGridLayout", IIf(Me.DefaultGridLayout Is Nothing, DBNull.Value, Me.DefaultGridLayout)).SqlDbType = SqlDbType.VarBinary

                    command.ExecuteNonQuery()

                    ' Replaces the provisional id from DataPortal_Create with the value returned
                    ' by the procedure.
                    LoadProperty(_IdProperty, Convert.ToInt32(objectId.Value))

                    ' IsNew is still true while DataPortal_Insert is running, so new objects are
                    ' logged as Insert and existing ones as Update.
                    ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
                End Using
            End Using

        End Sub

#End Region

#Region "ILockable"

        ''' <summary>
        ''' Explicit interface member that exposes Description to locking code without adding a
        ''' second public property.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
            Get
                Return Me.Description
            End Get
        End Property

        ''' <summary>
        ''' Explicit interface member that returns the same Id as the public property.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
            Get
                Return Me.Id
            End Get
        End Property

#End Region

    End Class

End Namespace
