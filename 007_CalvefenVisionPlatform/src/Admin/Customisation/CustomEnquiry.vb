#Region " Imports "

Imports System
Imports System.IO
Imports System.Text
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Compression

#End Region

Namespace Admin.Customisation

    ''' <summary>
    ''' Represents one configurable enquiry panel definition as a CSLA editable business object,
    ''' stored in the platform database through stored procedures in the admin schema. Every
    ''' property is backed by a registered PropertyInfo field and read and written through
    ''' GetProperty and SetProperty, so CSLA rules, dirty tracking and the CanWriteProperty override
    ''' apply to each public setter. DataPortal_Create seeds defaults and DataPortal_Fetch loads one
    ''' row by id. Insert and update both go through a single merge procedure that hands the id
    ''' back. A definition can also be written to a binary file and read back; reading copies the
    ''' values onto the current instance rather than replacing it, then revalidates it and marks it
    ''' dirty so a later save persists it.
    ''' </summary>
    <Serializable()>
    Public Class CustomEnquiry : Inherits CalvefenBusinessBase(Of CustomEnquiry) : Implements ILockableObject

#Region " Business Methods "

        ''' <summary>
        ''' Each value is stored as EnquiryPanelTypeId and read back through GetEnum. Transaction is
        ''' the only value under which SecondaryDefaultLayout can be written (see CanWriteProperty).
        ''' </summary>
        Public Enum EnquiryPanelType
            Grid = 1
            Transaction = 2
            Summary = 3
        End Enum

#Region " Properties & Methods "

        ' Define the mandatory Field so it can be used by others
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Read-only to callers. It is set only through LoadProperty in DataPortal_Create,
        ''' DataPortal_Fetch and after the merge in DoInsertUpdate. Having no setter, it is also
        ''' skipped by the copy loop in LoadFromBinaryFile, so an import keeps this object's own Id.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Fixed once the object has been saved: CanWriteProperty refuses writes when IsNew is
        ''' False.
        ''' </summary>
        Private Shared ReadOnly _PanelTypeProperty As PropertyInfo(Of EnquiryPanelType) = RegisterProperty(Of EnquiryPanelType)(Function(c) c.PanelType)
        <Required()>
        Public Property PanelType As EnquiryPanelType
            Get
                Return GetProperty(_PanelTypeProperty)
            End Get
            Set(ByVal value As EnquiryPanelType)
                SetProperty(_PanelTypeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)
        <Required()>
        Public Property ObjectType As ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
            Set(ByVal value As ObjectType)
                SetProperty(_ObjectTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Persisted in the Title column. Its uniqueness against that column is checked by the rule
        ''' added in AddBusinessRules.
        ''' </summary>
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <Required()>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CaptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Caption)
        <Required()>
        Public Property Caption As String
            Get
                Return GetProperty(_CaptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CaptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TooltipProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Tooltip)
        Public Property Tooltip As String
            Get
                Return GetProperty(_TooltipProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TooltipProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortOrder)
        <Required(), PositiveRange()>
        Public Property SortOrder As Integer
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SortOrderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Nothing is sent to the database as a typed VarBinary NULL and comes back as Nothing, so
        ''' an absent icon round-trips.
        ''' </summary>
        Private Shared ReadOnly _IconProperty As PropertyInfo(Of Byte()) = RegisterProperty(Of Byte())(Function(c) c.Icon)
        Public Property Icon As Byte()
            Get
                Return GetProperty(_IconProperty)
            End Get
            Set(ByVal value As Byte())
                SetProperty(_IconProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Round-trips through the QueryXML column of the procedures.
        ''' </summary>
        Private Shared ReadOnly _DataSourceXMLProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DataSourceXML)
        Public Property DataSourceXML As String
            Get
                Return GetProperty(_DataSourceXMLProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DataSourceXMLProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Stored as VarBinary. A null column is read back as Nothing through TryCast in
        ''' DataPortal_Fetch.
        ''' </summary>
        Private Shared ReadOnly _PrimaryDefaultLayout As PropertyInfo(Of Byte()) = RegisterProperty(Of Byte())(Function(c) c.PrimaryDefaultLayout)
        Public Property PrimaryDefaultLayout As Byte()
            Get
                Return GetProperty(_PrimaryDefaultLayout)
            End Get
            Set(ByVal value As Byte())
                SetProperty(_PrimaryDefaultLayout, value)
            End Set
        End Property

        ''' <summary>
        ''' Settable through this setter only while PanelType is Transaction; otherwise
        ''' CanWriteProperty denies the write.
        ''' </summary>
        Private Shared ReadOnly _SecondaryDefaultLayout As PropertyInfo(Of Byte()) = RegisterProperty(Of Byte())(Function(c) c.SecondaryDefaultLayout)
        Public Property SecondaryDefaultLayout As Byte()
            Get
                Return GetProperty(_SecondaryDefaultLayout)
            End Get
            Set(ByVal value As Byte())
                SetProperty(_SecondaryDefaultLayout, value)
            End Set
        End Property

        ''' <summary>
        ''' Capped at 255 characters, as are the other three field-name properties that follow.
        ''' </summary>
        Private Shared ReadOnly _ObjectTypeFieldNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ObjectTypeFieldName)
        <StringLength(255)>
        Public Property ObjectTypeFieldName As String
            Get
                Return GetProperty(_ObjectTypeFieldNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ObjectTypeFieldNameProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ObjectIdFieldNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ObjectIdFieldName)
        <StringLength(255)>
        Public Property ObjectIdFieldName As String
            Get
                Return GetProperty(_ObjectIdFieldNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ObjectIdFieldNameProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TransactionTypeFieldNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionTypeFieldName)
        <StringLength(255)>
        Public Property TransactionTypeFieldName As String
            Get
                Return GetProperty(_TransactionTypeFieldNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TransactionTypeFieldNameProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TransactionIdFieldNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionIdFieldName)
        <StringLength(255)>
        Public Property TransactionIdFieldName As String
            Get
                Return GetProperty(_TransactionIdFieldNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TransactionIdFieldNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Save current definitions to file in binary format
        ''' </summary>
        ''' <param name="filePath">Where to store the file</param>
        Public Sub SaveToBinaryFile(ByVal filePath As String)
            ' FileMode.Create truncates an existing file at filePath or creates a new one.
            Using fileStream As FileStream = File.Open(filePath, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite)
                Dim m_BinaryFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                ' Serialises the whole object, including state held by the base class, since the
                ' class is marked Serializable.
                m_BinaryFormatter.Serialize(fileStream, Me)
            End Using
        End Sub

        ''' <summary>
        ''' Load current definitions from file
        ''' </summary>
        ''' <param name="filePath">File to deserialise</param>
        Public Sub LoadFromBinaryFile(ByVal filePath As String)
            ' FileMode.Open throws if the file does not exist, and in that case nothing on this
            ' instance changes.
            Using fileStream As FileStream = File.Open(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim m_BinaryFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                ' Type resolution during deserialisation is handed to CustomisationFileBinder,
                ' built with this class's type. DirectCast then throws if the stream does not
                ' yield a CustomEnquiry, again before any value is copied.
                m_BinaryFormatter.Binder = New CustomisationFileBinder(GetType(CustomEnquiry))
                Dim customPanel As CustomEnquiry = DirectCast(m_BinaryFormatter.Deserialize(fileStream), CustomEnquiry)
                ' Within BypassPropertyChecks, the setters invoked by reflection skip CSLA's write
                ' checks and rules. CanWriteProperty therefore does not block PanelType or
                ' SecondaryDefaultLayout during the copy, even on a saved object.
                Using BypassPropertyChecks
                    ' Only properties with a setter are copied, including writable public ones
                    ' inherited from the base class. Read-only properties such as Id keep this
                    ' instance's values.
                    For Each prop As Reflection.PropertyInfo In Me.GetType().GetProperties()
                        If prop.CanWrite Then
                            AssignValue(prop.Name, customPanel)
                        End If
                    Next
                End Using
                ' Rules were skipped while copying, so they run once here over all the imported
                ' values. MarkDirty then makes sure a later save writes them to the database.
                CheckRules()
                MarkDirty()
            End Using
        End Sub

        ''' <summary>
        ''' Reads the named property from source by reflection and writes it to Me. Any exception is
        ''' caught and ignored, so a property that cannot be copied leaves its current value and the
        ''' loop moves on to the next one.
        ''' </summary>
        Private Sub AssignValue(ByVal propertyName As String, source As CustomEnquiry)
            Try
                Me.GetType().GetProperty(propertyName).SetValue(Me, Me.GetType().GetProperty(propertyName).GetValue(source, Nothing), Nothing)
            Catch ex As System.Exception
            End Try
        End Sub


        ''' <summary>
        ''' Adds two restrictions before deferring to the base check. For example, a fetched Summary
        ''' panel gets False for both PanelType (not new) and SecondaryDefaultLayout (not
        ''' Transaction). A new Transaction panel passes both and falls through to MyBase.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_PanelTypeProperty.Name) Then
                If Not IsNew Then
                    Return False
                End If
            End If

            If propertyName.Equals(_SecondaryDefaultLayout.Name) Then
                If Not PanelType = EnquiryPanelType.Transaction Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Registers NoDuplicatesAllowed on Description, checked against the Title column of
            ' [admin].[CustomEnquiry] and keyed by CustomEnquiryId, at priority 1.
            ValidationRules.AddRule(Of NoDuplicatesAllowedArgs)(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_DescriptionProperty, "[admin].[CustomEnquiry]", "Title", "CustomEnquiryId"), 1)
        End Sub

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so instances are created through CSLA's data portal rather than with New from
        ''' outside.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' LoadProperty sets the defaults without going through the setters, so CanWriteProperty
        ''' and rules are not triggered here. A new object starts with SortOrder 1, Active True,
        ''' ObjectType Customer, PanelType Summary and an Id from GetNextId. The merge may replace
        ''' that Id on the first save.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_SortOrderProperty, 1)
            LoadProperty(_ActiveProperty, True)
            LoadProperty(_ObjectTypeProperty, ObjectType.Customer)
            LoadProperty(_PanelTypeProperty, EnquiryPanelType.Summary)
            MyBase.DataPortal_Create()
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustomEnquiry, Integer))
            ' Opens, or shares, the Platform connection through the connection manager; the nested
            ' Using blocks dispose the reader, command and manager in reverse order.
            Using Ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = Ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[getCustomEnquiry]"
                    cmd.Parameters.AddWithValue("@CustomEnquiryId", criteria.Value)

                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Only the first row is read. If there is no row, DoesNotExistException is
                        ' raised instead of returning an empty object.
                        If dr.Read Then
                            LoadProperty(_IdProperty, dr.GetInteger("CustomEnquiryId"))
                            LoadProperty(_PanelTypeProperty, dr.GetEnum(Of EnquiryPanelType)("EnquiryPanelTypeId"))
                            LoadProperty(_ObjectTypeProperty, dr.GetEnum(Of ObjectType)("ObjectTypeId"))
                            LoadProperty(_DescriptionProperty, dr.GetString("Title"))
                            LoadProperty(_CaptionProperty, dr.GetString("Caption"))
                            LoadProperty(_TooltipProperty, dr.GetString("Tooltip"))
                            LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
                            LoadProperty(_SortOrderProperty, dr.GetInteger("SortOrder"))
                            ' TryCast yields Nothing for a DBNull column rather than throwing,
                            ' which matches how DoInsertUpdate sends Nothing as NULL.
                            LoadProperty(_IconProperty, TryCast(dr.GetValue("Icon"), Byte()))
                            LoadProperty(_ObjectIdFieldNameProperty, dr.GetString("ObjectIdFieldName"))
                            LoadProperty(_ObjectTypeFieldNameProperty, dr.GetString("ObjectTypeFieldName"))
                            LoadProperty(_TransactionIdFieldNameProperty, dr.GetString("TransactionIdFieldName"))
                            LoadProperty(_TransactionTypeFieldNameProperty, dr.GetString("TransactionTypeFieldName"))
                            LoadProperty(_DataSourceXMLProperty, dr.GetString("QueryXML"))
                            LoadProperty(_PrimaryDefaultLayout, TryCast(dr.GetValue("PrimaryDefaultLayout"), Byte()))
                            LoadProperty(_SecondaryDefaultLayout, TryCast(dr.GetValue("SecondaryDefaultLayout"), Byte()))
                        Else
                            Throw New Core.Exception.DoesNotExistException(GetType(CustomEnquiry))
                        End If
                    End Using
                End Using
            End Using
        End Sub


        ''' <summary>
        ''' Insert and Update share DoInsertUpdate because one merge procedure handles both; each
        ''' runs inside a TransactionScope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of CustomEnquiry, Integer))
            Using Ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                ' The delete is logged against the criteria id before the procedure runs.
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

                Using cmd As SqlClient.SqlCommand = Ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[deleteCustomEnquiry]"
                    cmd.Parameters.AddWithValue("@CustomEnquiryId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate()
            Using Ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = Ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[mergeCustomEnquiry]"

                    Dim idParam = cmd.Parameters.AddWithValue("@CustomEnquiryId", Id)
                    idParam.Direction = ParameterDirection.InputOutput
                    cmd.Parameters.AddWithValue("@EnquiryPanelTypeId", PanelType)
                    cmd.Parameters.AddWithValue("@ObjectTypeId", ObjectType)
                    cmd.Parameters.AddWithValue("@Title", Description)
                    cmd.Parameters.AddWithValue("@Caption", Caption)
                    cmd.Parameters.AddWithValue("@Tooltip", Tooltip)
                    ' IIf returns Object, turning a Nothing array into DBNull.Value. SqlDbType is
                    ' set explicitly because a type cannot be inferred from DBNull; the two layout
                    ' parameters below follow the same pattern.
                    cmd.Parameters.AddWithValue("@Icon", IIf(Icon Is Nothing, DBNull.Value, Icon)).SqlDbType = SqlDbType.VarBinary
                    cmd.Parameters.AddWithValue("@IsActive", Active)
                    cmd.Parameters.AddWithValue("@SortOrder", SortOrder)
                    cmd.Parameters.AddWithValue("@ObjectTypeFieldName", ObjectTypeFieldName)
                    cmd.Parameters.AddWithValue("@ObjectIdFieldName", ObjectIdFieldName)
                    cmd.Parameters.AddWithValue("@TransactionTypeFieldName", TransactionTypeFieldName)
                    cmd.Parameters.AddWithValue("@TransactionIdFieldName", TransactionIdFieldName)
                    cmd.Parameters.AddWithValue("@QueryXML", DataSourceXML)
                    cmd.Parameters.AddWithValue("@PrimaryDefaultLayout", IIf(PrimaryDefaultLayout Is Nothing, DBNull.Value, PrimaryDefaultLayout)).SqlDbType = SqlDbType.VarBinary
                    cmd.Parameters.AddWithValue("@SecondaryDefaultLayout", IIf(SecondaryDefaultLayout Is Nothing, DBNull.Value, SecondaryDefaultLayout)).SqlDbType = SqlDbType.VarBinary

                    cmd.ExecuteNonQuery()

                    ' Convert.ToInt32 reads the output value, so after an insert Id holds whatever
                    ' the procedure wrote to @CustomEnquiryId, not the value it was sent.
                    LoadProperty(_IdProperty, Convert.ToInt32(idParam.Value))
                    ' Logs Create while the object is still flagged new and Update otherwise,
                    ' using the id just returned.
                    ApplicationLog.WriteEntry(Id, Me.GetType, CType(IIf(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update), ApplicationLogAction))
                End Using
            End Using
        End Sub

#End Region

#Region "ILockableObject"

        ''' <summary>
        ''' Explicit interface implementation that forwards to Description; being Private, it is
        ''' reachable only through ILockableObject.
        ''' </summary>
        Private ReadOnly Property ILockableObjet_Description As String Implements ILockableObject.Description
            Get
                Return Me.Description
            End Get
        End Property

        ''' <summary>
        ''' Forwards to Id for lock purposes, so it reflects the id loaded after the merge.
        ''' </summary>
        Private ReadOnly Property ILockableObjet_Id As Integer Implements ILockableObject.Id
            Get
                Return Me.Id
            End Get
        End Property

#End Region

    End Class

End Namespace
