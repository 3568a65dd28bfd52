Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Admin

Namespace ContactManagement.Transaction
    ''' <summary>
    ''' Base of the CRM activities (remark, email, phone call, task), all stored in [crm].[Activity]
    ''' and told apart by ActivityType.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class Activity(Of T As Activity(Of T))
        Inherits CalvefenBusinessBase(Of T)
        Implements IActivity
        Implements IDocumentStoreList
        Implements IExtendedProperty

        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Id)
        Protected Shared ReadOnly _ActivityNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.ActivityNumber)
        Protected Shared ReadOnly _SubjectProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Subject)
        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Description)
        Protected Shared ReadOnly _DescriptionHTMLProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.DescriptionHTML)
        Protected Shared ReadOnly _UserProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.User)
        Protected Shared ReadOnly _RoleProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Role)
        Protected Shared ReadOnly _CategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Category)
        Protected Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Priority)
        Protected Shared ReadOnly _StatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Status)
        Protected Shared ReadOnly _SupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Supplier)
        Protected Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Customer)
        Protected Shared ReadOnly _StartedOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(o) o.StartedOn)
        Protected Shared ReadOnly _CompletedOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(o) o.CompletedOn)
        Protected Shared ReadOnly _DueOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(o) o.DueOn)
        Protected Shared ReadOnly _ContactsProperty As PropertyInfo(Of ActivityContactList) = RegisterProperty(Of ActivityContactList)(Function(o) o.Contacts)
        Protected Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentStoreList) = RegisterProperty(Of DocumentStoreList)(Function(o) o.Documents)
        Protected Shared ReadOnly _ActivityLinksProperty As PropertyInfo(Of ActivityLinkList) = RegisterProperty(Of ActivityLinkList)(Function(o) o.ActivityLinks)
        Protected Shared ReadOnly _CaseFilesProperty As PropertyInfo(Of CaseFileStoreList) = RegisterProperty(Of CaseFileStoreList)(Function(o) o.CaseFiles)
        Protected Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(o) o.ExtendedProperties)

#Region " Properties "

        Public MustOverride ReadOnly Property ActivityType As ActivityType Implements IActivity.ActivityType

        Public Overrides ReadOnly Property Id As Integer Implements IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public Property ActivityNumber As String Implements IActivity.ActivityNumber
            Get
                Return GetProperty(_ActivityNumberProperty)
            End Get
            Set(value As String)
                SetProperty(_ActivityNumberProperty, value)
            End Set
        End Property

        Public Property Subject As String
            Get
                Return GetProperty(_SubjectProperty)
            End Get
            Set(value As String)
                SetProperty(_SubjectProperty, value)
            End Set
        End Property

        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Public Property DescriptionHTML As String
            Get
                Return GetProperty(_DescriptionHTMLProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionHTMLProperty, value)
            End Set
        End Property

        Public Property User As Integer
            Get
                Return GetProperty(_UserProperty)
            End Get
            Set(value As Integer)
                SetProperty(_UserProperty, value)
            End Set
        End Property

        Public Property Role As Integer
            Get
                Return GetProperty(_RoleProperty)
            End Get
            Set(value As Integer)
                SetProperty(_RoleProperty, value)
            End Set
        End Property

        Public Property Category As Integer
            Get
                Return GetProperty(_CategoryProperty)
            End Get
            Set(value As Integer)
                SetProperty(_CategoryProperty, value)
            End Set
        End Property

        Public Property Priority As Integer
            Get
                Return GetProperty(_PriorityProperty)
            End Get
            Set(value As Integer)
                SetProperty(_PriorityProperty, value)
            End Set
        End Property

        Public Property Status As Integer
            Get
                Return GetProperty(_StatusProperty)
            End Get
            Set(value As Integer)
                SetProperty(_StatusProperty, value)
            End Set
        End Property

        Public Property Supplier As Integer Implements IActivity.Supplier
            Get
                Return GetProperty(_SupplierProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SupplierProperty, value)
            End Set
        End Property

        Public Property Customer As Integer Implements IActivity.Customer
            Get
                Return GetProperty(_CustomerProperty)
            End Get
            Set(value As Integer)
                SetProperty(_CustomerProperty, value)
            End Set
        End Property

        Public ReadOnly Property StartedOn As Nullable(Of Date)
            Get
                Return GetProperty(_StartedOnProperty)
            End Get
        End Property

        Public ReadOnly Property CompletedOn As Nullable(Of Date)
            Get
                Return GetProperty(_CompletedOnProperty)
            End Get
        End Property

        Public Property DueOn As Nullable(Of Date)
            Get
                Return GetProperty(_DueOnProperty)
            End Get
            Set(value As Nullable(Of Date))
                SetProperty(_DueOnProperty, value)
            End Set
        End Property

        Public ReadOnly Property Contacts As ActivityContactList
            Get
                Return GetProperty(_ContactsProperty)
            End Get
        End Property

        Public ReadOnly Property Documents As DocumentStoreList Implements IDocumentStoreList.Documents
            Get
                If Not FieldManager.FieldExists(_DocumentsProperty) Then
                    LoadProperty(_DocumentsProperty, DocumentStoreList.GetList(Id, Me.GetType))
                End If
                Return GetProperty(_DocumentsProperty)
            End Get
        End Property

        Public ReadOnly Property DocumentsExist As Boolean Implements IDocumentStoreList.DocumentsExist
            Get
                If FieldManager.FieldExists(_DocumentsProperty) Then Return Documents.Any
                Return DocumentStoreList.Exists(Id, Me.GetType)
            End Get
        End Property

        Public ReadOnly Property ActivityLinks As ActivityLinkList Implements IActivity.ActivityLinks
            Get
                If Not FieldManager.FieldExists(_ActivityLinksProperty) Then
                    LoadProperty(_ActivityLinksProperty, ActivityLinkList.GetList(Id))
                End If
                Return GetProperty(_ActivityLinksProperty)
            End Get
        End Property

        Public ReadOnly Property ActivityLinksExist As Boolean Implements IActivity.ActivityLinksExist
            Get
                If FieldManager.FieldExists(_ActivityLinksProperty) Then Return ActivityLinks.Any
                Return ActivityLinkList.Exists(Id)
            End Get
        End Property

        Public ReadOnly Property CaseFiles As CaseFileStoreList Implements ICaseFileStoreList.CaseFiles
            Get
                If Not FieldManager.FieldExists(_CaseFilesProperty) Then
                    LoadProperty(_CaseFilesProperty, CaseFileStoreList.GetList(Id, Me.GetType))
                End If
                Return GetProperty(_CaseFilesProperty)
            End Get
        End Property

        Public ReadOnly Property CaseFilesExist As Boolean Implements ICaseFileStoreList.CaseFilesExist
            Get
                If FieldManager.FieldExists(_CaseFilesProperty) Then Return CaseFiles.Any
                Return CaseFileStoreList.Exists(Id, Me.GetType)
            End Get
        End Property

        Public ReadOnly Property ExtendedProperties As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        Public Sub MarkAsDirty() Implements IActivity.MarkAsDirty
            MarkDirty()
        End Sub

        Private ReadOnly Property UseAutomaticNumbering As Boolean
            Get
                Return TransactionAutoNumber.UseAutoGenerator(GetType(T))
            End Get
        End Property

#End Region

#Region " Data Access "

        ''' <summary>
        ''' A new activity belongs to the current user under role 1; subclasses load their own
        ''' category, priority and status defaults first.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_UserProperty, Principal.CurrentPrincipal.UserId)
            LoadProperty(_RoleProperty, 1)
            LoadProperty(_ContactsProperty, ActivityContactList.NewList)
            If Not FieldManager.FieldExists(_ExtendedPropertiesProperty) Then
                LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(T).Name, Id))
            End If
            If UseAutomaticNumbering Then LoadProperty(_ActivityNumberProperty, TransactionAutoNumber.GetDefaultText)
            MyBase.DataPortal_Create()
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of T, Integer))
            Using ctx As ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getActivity]"
                    cmd.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                    cmd.Parameters.AddWithValue("@ActivityId", criteria.Value)
                    cmd.Parameters.AddWithValue("@ActivityTypeId", CInt(ActivityType))
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not dr.Read Then Throw New DoesNotExistException(GetType(T))
                        LoadProperty(_IdProperty, dr.GetInteger("ActivityId"))
                        LoadProperty(_ActivityNumberProperty, dr.GetString("ActivityNumber"))
                        LoadProperty(_SubjectProperty, dr.GetString("Subject"))
                        LoadProperty(_UserProperty, dr.GetInteger("UserId"))
                        LoadProperty(_CategoryProperty, dr.GetInteger("ActivityCategoryId"))
                        LoadProperty(_PriorityProperty, dr.GetInteger("PriorityId"))
                        LoadProperty(_StatusProperty, dr.GetInteger("StatusId"))
                        LoadProperty(_RoleProperty, dr.GetInteger("RoleId"))
                        LoadProperty(_StartedOnProperty, dr.GetNullableDateTime("StartedOn"))
                        LoadProperty(_CompletedOnProperty, dr.GetNullableDateTime("CompletedOn"))
                        LoadProperty(_DueOnProperty, dr.GetNullableDateTime("DueOn"))
                        LoadProperty(_DescriptionProperty, dr.GetString("Description"))
                        LoadProperty(_DescriptionHTMLProperty, dr.GetString("DescriptionHTML"))
                        _CreatedBy = dr.GetString("CreatedBy")
                        _CreationDateTime = dr.GetDateTime("CreatedOn")
                        _LastModifiedBy = dr.GetString("LastModifiedBy")
                        _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")
                        ' The activity's contacts follow in the next result set.
                        dr.NextResult()
                        LoadProperty(_ContactsProperty, ActivityContactList.GetList(dr))
                    End Using
                End Using
            End Using
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(T).Name, Id))
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of T, Integer))
            Using ctx As ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[deleteActivity]"
                    cmd.Parameters.AddWithValue("@ActivityId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate()
            Using ctx As ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                ' A new automatically numbered activity draws its number only when first saved.
                If IsNew AndAlso UseAutomaticNumbering Then LoadProperty(_ActivityNumberProperty, TransactionAutoNumber.GetNext(GetType(T)))
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[mergeActivity]"
                    Dim idParam As SqlParameter = cmd.Parameters.AddWithValue("@ActivityId", Id)
                    idParam.Direction = ParameterDirection.InputOutput
                    Dim lastModifiedOn As SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", DateTime.Now)
                    lastModifiedOn.Direction = ParameterDirection.Output
                    cmd.Parameters.AddWithValue("@ActivityTypeId", CInt(ActivityType))
                    ' Customer and supplier are exclusive, as on case files.
                    If Customer > 0 AndAlso Supplier = 0 Then cmd.Parameters.AddWithValue("@CustomerId", Customer)
                    If Supplier > 0 AndAlso Customer = 0 Then cmd.Parameters.AddWithValue("@SupplierId", Supplier)
                    cmd.Parameters.AddWithValue("@ActivityNumber", ActivityNumber)
                    cmd.Parameters.AddWithValue("@Subject", Subject)
                    cmd.Parameters.AddWithValue("@UserId", User)
                    cmd.Parameters.AddWithValue("@ActivityCategoryId", Category)
                    cmd.Parameters.AddWithValue("@PriorityId", Priority)
                    cmd.Parameters.AddWithValue("@StatusId", Status)
                    cmd.Parameters.AddWithValue("@RoleId", Role)
                    Dim startedDate As SqlParameter = cmd.Parameters.AddWithValue("@StartedOn", If(StartedOn.HasValue, CObj(StartedOn.Value), DBNull.Value))
                    startedDate.SqlDbType = SqlDbType.DateTime
                    startedDate.Direction = ParameterDirection.InputOutput
                    Dim completedDate As SqlParameter = cmd.Parameters.AddWithValue("@CompletedOn", If(CompletedOn.HasValue, CObj(CompletedOn.Value), DBNull.Value))
                    completedDate.SqlDbType = SqlDbType.DateTime
                    completedDate.Direction = ParameterDirection.InputOutput
                    Dim dueDate As SqlParameter = cmd.Parameters.AddWithValue("@DueOn", If(DueOn.HasValue, CObj(DueOn.Value), DBNull.Value))
                    dueDate.SqlDbType = SqlDbType.DateTime
                    cmd.Parameters.AddWithValue("@AutoGenerated", False)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@DescriptionHTML", DescriptionHTML)
                    cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    cmd.ExecuteNonQuery()

                    ' The procedure decides the started and completed dates.
                    LoadProperty(_StartedOnProperty, If(IsDBNull(startedDate.Value), Nothing, CType(startedDate.Value, Date?)))
                    LoadProperty(_CompletedOnProperty, If(IsDBNull(completedDate.Value), Nothing, CType(completedDate.Value, Date?)))
                    _LastModifiedDateTime = lastModifiedOn.Value
                    If IsNew Then
                        LoadProperty(_IdProperty, idParam.Value)
                        _CreatedBy = Principal.CurrentPrincipal.UserName
                        _CreationDateTime = _LastModifiedDateTime
                    End If
                    FieldManager.UpdateChildren(Me)
                    ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Amend))
                End Using
            End Using
        End Sub

#End Region

    End Class
End Namespace
