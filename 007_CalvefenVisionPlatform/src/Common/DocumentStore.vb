' Editable child business object holding one stored document file with its metadata and category.
' It is saved as a child of a DocumentStoreList, against a parent identified by id and type.
' LoadFromFile fills it from disk and then reruns the size rule on every sibling, because
' CheckAdditionSize totals the whole parent list. On fetch the file bytes are not read with the
' other fields; for saved items the Document getter queries them on first access. Icons are cached
' per extension in a shared dictionary. Inserts and updates both go through one merge procedure
' that returns the stored Id and timestamp.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports System.IO
Imports System.Security.Permissions
Imports Microsoft.Win32
Imports Calvefen.Vision.Platform.Security

Namespace Common

    <Serializable()> _
    Public NotInheritable Class DocumentStore
        Inherits CalvefenBusinessBase(Of DocumentStore)
        Implements ICloneAsNew

#Region "Business Properties"
        ''' <summary>
        ''' Shared across all instances and keyed by extension with the default case-sensitive
        ''' comparer, so ".pdf" and ".PDF" get separate entries. The shown code only adds to it.
        ''' </summary>
        Private Shared IconList As New Generic.Dictionary(Of String, Drawing.Icon)

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Description)
        <Validation.StringLength(50)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_DescriptionProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _DocumentCategoryProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.DocumentCategory)
        Public Property DocumentCategory() As Integer
            Get
                Return GetProperty(_DocumentCategoryProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_DocumentCategoryProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _FileWriteTimeProperty As PropertyInfo(Of Date) = _
            RegisterProperty(Of Date)(Function(c) c.FileWriteTime)
        Public ReadOnly Property FileWriteTime() As Date
            Get
                Return GetProperty(_FileWriteTimeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Friend so that DocumentStoreList can rerun the size rule for this property after an item
        ''' is removed.
        ''' </summary>
        Friend Shared _FileSizeProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.FileSize)
        ''' <summary>
        ''' Returns the file size in KB
        ''' </summary>
        Public ReadOnly Property FileSize() As Integer
            Get
                ' The field holds bytes. CInt rounds half to even, so 1536 bytes gives 2 KB, 2560
                ' bytes also gives 2 KB, and files under 512 bytes read as 0.
                Return CInt(GetProperty(_FileSizeProperty) / 1024)
            End Get
        End Property

        Private Shared ReadOnly _FileTypeProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.FileType)
        Public ReadOnly Property FileType() As String
            Get
                Return GetProperty(_FileTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _FileNameProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.FileName)
        <Validation.StringLength(100)> _
        Public Property FileName() As String
            Get
                Return GetProperty(_FileNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_FileNameProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _FileExtensionProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.FileExtension)
        Public Overloads ReadOnly Property FileExtension() As String
            Get
                Return GetProperty(_FileExtensionProperty)
            End Get
        End Property

        Private Shared ReadOnly _IconProperty As PropertyInfo(Of Drawing.Icon) = _
            RegisterProperty(Of Drawing.Icon)(Function(c) c.Icon)
        Public ReadOnly Property Icon() As Drawing.Icon
            Get
                ' Loaded lazily from the shared cache on first read, because fetched rows carry
                ' only the extension.
                If Not FieldManager.FieldExists(_IconProperty) Then
                    LoadProperty(_IconProperty, GetIcon(FileExtension))
                End If
                Return GetProperty(_IconProperty)
            End Get
        End Property

        Private Shared ReadOnly _DocumentProperty As PropertyInfo(Of Byte()) = _
            RegisterProperty(Of Byte())(Function(c) c.Document)
        Public ReadOnly Property Document() As Byte()
            Get
                ' New items have no stored row, so their bytes come only from LoadFromFile. Saved
                ' items query their bytes once by DocumentId and then keep them in the field.
                If Not IsNew AndAlso _
                    Not FieldManager.FieldExists(_DocumentProperty) Then

                    LoadProperty(_DocumentProperty, Core.Data.ScalarCommand.Execute(Of Byte())( _
                                                 String.Format("SELECT {0} " & vbNewLine & "                                                                             FROM {1} " & vbNewLine & "                                                                             WHERE {2} = @Id", _
                                                           "Document", _
                                                           "[cm].[Document]", _
                                                           "DocumentId"), "@Id", Id))
                End If
                Return GetProperty(_DocumentProperty)
            End Get
        End Property

        Private Shared ReadOnly _DocumentCategoryDetails As PropertyInfo(Of DocumentCategoryDetailInfo) = _
            RegisterProperty(Of DocumentCategoryDetailInfo)(Function(c) c.DocumentCategoryDetails)
        Private ReadOnly Property DocumentCategoryDetails() As DocumentCategoryDetailInfo
            Get
                ' Reloaded when the cached details belong to a different category than the current
                ' DocumentCategory, so changing the category refreshes the lookup on the next
                ' read.
                If Not FieldManager.FieldExists(_DocumentCategoryDetails) OrElse _
                   ReadProperty(_DocumentCategoryDetails).Id <> DocumentCategory Then
                    LoadProperty(_DocumentCategoryDetails, DocumentCategoryDetailInfo.GetObject(DocumentCategory))
                End If
                Return GetProperty(_DocumentCategoryDetails)
            End Get
        End Property

#End Region

#Region "calculated properties"

        Public ReadOnly Property ParentList() As DocumentStoreList
            Get
                ' Nothing when the item is not held by a DocumentStoreList.
                Return TryCast(Parent, DocumentStoreList)
            End Get
        End Property

#End Region

#Region "Shared Methods"

        ''' <summary>
        ''' Returns Nothing for a blank extension. Otherwise it creates an empty file with that
        ''' extension, takes the icon the shell associates with it, caches the icon and deletes the
        ''' file.
        ''' </summary>
        Public Shared Function GetIcon(ByVal Extension As String) As Drawing.Icon
            If String.IsNullOrWhiteSpace(Extension) Then
                Return Nothing
            End If

            If Not IconList.ContainsKey(Extension) Then
                'generate an icon for our extension..

                Dim newFile As String = Commands.CommonCommands.CreateFile(New Byte() {}, Extension)
                IconList.Add(Extension, Drawing.Icon.ExtractAssociatedIcon(newFile))
                IO.File.Delete(newFile)
            End If
            Return IconList(Extension)
        End Function

        Public Sub LoadFromFile(ByVal FilePath As String)
            If IO.File.Exists(FilePath) Then

                ' Marked dirty; the new bytes set below are what CheckAdditionSize counts for this
                ' item.
                MyBase.MarkDirty()

                ' The extension is set first because the icon and file type lookups below read it.
                LoadProperty(_FileExtensionProperty, IO.Path.GetExtension(FilePath).ToLower)

                LoadProperty(_IconProperty, GetIcon(FileExtension))

                LoadProperty(_FileTypeProperty, GetFileType(FileExtension))

                Dim FI As New IO.FileInfo(FilePath)

                LoadProperty(_FileWriteTimeProperty, FI.LastWriteTimeUtc.ToLocalTime)

                ' SetProperty, unlike LoadProperty, marks the size and bytes dirty and runs their
                ' rules. This is what makes CheckAdditionSize and ValidDocument count this item.
                SetProperty(_FileSizeProperty, FI.Length)

                SetProperty(_DocumentProperty, IO.File.ReadAllBytes(FilePath))

                FileName = IO.Path.GetFileName(FilePath)

                ' The size warning depends on the total of the whole list, so every sibling
                ' reevaluates it, not only this item.
                For Each itm As DocumentStore In ParentList
                    itm.CheckRules(_FileSizeProperty)
                Next


            Else

                Throw New IO.FileNotFoundException("File not found", FilePath)

            End If
        End Sub

        ''' <summary>
        ''' Reads the default value of the extension key under HKEY_CLASSES_ROOT to get a class
        ''' name, then reads the default value of that class key as a readable type name. Any
        ''' exception, including one from a missing key, yields an empty string.
        ''' </summary>
        Public Shared Function GetFileType(ByVal Extension As String) As String

            'Determine file type based on registration data. This is not necessarily an accurate process.

            Try
                Using ClassesRoot As RegistryKey = Registry.ClassesRoot.OpenSubKey(Extension)
                    If Not ClassesRoot Is Nothing Then
                        Dim fileClass As String = CStr(ClassesRoot.GetValue(""))
                        If fileClass.Length > 0 Then
                            Using fileClassRoot As RegistryKey = Registry.ClassesRoot.OpenSubKey(fileClass)
                                Return fileClassRoot.GetValue("")
                            End Using
                        End If
                    End If
                End Using
            Catch ex As System.Exception
                'accept the default

            End Try
            Return String.Empty
        End Function

#End Region

#Region "Business Methods"

        Private Sub ICloneAsNew_CloneAsNew() Implements ICloneAsNew.CloneAsNew
            ' The bytes are read before MarkNew because the Document getter stops loading from the
            ' database once the item is new.
            Dim bytes As Byte() = Document
            MarkNew()
            ' Gives the copy a fresh Id in place of the saved one.
            SetProperty(_IdProperty, GetNextId)
            ' Cloning the array keeps the copy from sharing its byte buffer with the source.
            If bytes IsNot Nothing Then SetProperty(_DocumentProperty, CType(bytes.Clone(), Byte()))
        End Sub

        Friend Function Copy() As DocumentStore

            ' The clone is marked new and dirty, so saving the list inserts it as a new row
            ' instead of updating the source.
            Copy = MyBase.Clone
            Copy.MarkNew()
            Copy.MarkDirty()

        End Function

        Friend Sub MarkAsDirty()
            If Not IsDirty Then
                MyBase.MarkDirty()
            End If
        End Sub

#End Region

#Region "Business rules"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' The document and category rules run at priority 0, and the size rule below runs at
            ' priority 1, after them.
            ValidationRules.AddRule(Of DocumentStore)(AddressOf ValidDocument, _DocumentProperty, 0)
            ValidationRules.AddRule(Of DocumentStore)(AddressOf ValidDocumentCategory, _DocumentCategoryProperty, 0)
            ValidationRules.AddRule(Of DocumentStore)(AddressOf CheckAdditionSize, _FileSizeProperty, 1)
        End Sub

        ''' <summary>
        ''' Totals FileSize in KB over new items and items given a new file; other existing
        ''' records are ignored. For example,
        ''' two new 60 MB files give 61440 + 61440 = 122880 KB, which is over 102400, so a warning
        ''' is raised. It is a warning rather than an error.
        ''' </summary>
        Public Shared Function CheckAdditionSize(ByVal target As DocumentStore, ByVal e As Csla.Validation.RuleArgs) As Boolean
            'limit to max of 100MB

            If target.ParentList Is Nothing Then
                ' An item outside a list has no total to check.
                Return True
            End If

            ' Skipped when the item is not in the Normal rule state, as when it is being deleted.
            If Not target.RuleState = Validation.ValidationRuleState.Normal Then
                Return True
            End If

            ' Unchanged saved items neither trigger nor add to the warning, so only this save's
            ' additions are limited. Because FileSize is rounded KB, the total is approximate.
            If target.IsNew OrElse target.FieldManager.IsFieldDirty(_DocumentProperty) Then
                If target.ParentList.Sum(Function(obj) If(obj.IsNew OrElse obj.FieldManager.IsFieldDirty(_DocumentProperty), obj.FileSize, 0)) > (100 * 1024) Then
                    e.Severity = Csla.Validation.RuleSeverity.Warning
                    e.Description = "Adding more than 100MB of documents could cause storage and performance issues"
                    Return False
                End If

            End If

            Return True

        End Function

        Private Shared Function ValidDocument(ByVal target As DocumentStore, ByVal e As Csla.Validation.RuleArgs) As Boolean

            'If we're deleting the object then don't worry about its validity.
            If Not target.RuleState = Validation.ValidationRuleState.Normal Then
                Return True
            End If

            ' Only a newly supplied document is checked, so a zero-length file loaded from disk
            ' fails here. Saved items whose bytes were never replaced pass without a database
            ' read.
            If target.FieldManager.IsFieldDirty(_DocumentProperty) AndAlso target.Document.Length = 0 Then
                e.Description = "A valid document must be selected"
                Return False
            End If
            Return True

        End Function

        Private Shared Function ValidDocumentCategory(ByVal target As DocumentStore, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' A category Id of 0 or less means no category and passes. A positive Id must exist
            ' and be active.
            If target.DocumentCategoryDetails.Id > 0 Then
                If Not target.DocumentCategoryDetails.IsValid Then
                    e.Description = "Document category does not exist"
                    Return False
                ElseIf Not target.DocumentCategoryDetails.Active Then
                    e.Description = "Document category must be active"
                    Return False
                End If
            End If

            Return True

        End Function

#End Region

#Region "Constructor"

        ''' <summary>
        ''' DisableIEditableObject turns off CSLA's data-binding BeginEdit/CancelEdit handling for
        ''' this child.
        ''' </summary>
        Private Sub New()
            ' require use of factory method
            DisableIEditableObject = True
        End Sub

#End Region

#Region "Data access"

        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As DocumentStore
            Return DataPortal.FetchChild(Of DocumentStore)(dr)
        End Function

        Friend Shared Function GetObject() As DocumentStore
            Return DataPortal.CreateChild(Of DocumentStore)()
        End Function

        Protected Overrides Sub Child_Create()
            ' A new item takes an Id here, before base creation. DoInsertUpdate replaces it with
            ' the Id returned by the merge procedure.
            LoadProperty(_IdProperty, GetNextId)
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            ' The Document column is not read here; the Document property loads the bytes on
            ' demand.
            LoadProperty(_IdProperty, edr.GetInteger("DocumentId"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_FileNameProperty, edr.GetString("FileName"))
            LoadProperty(_FileExtensionProperty, edr.GetString("FileExtension"))
            LoadProperty(_DocumentCategoryProperty, edr.GetInteger("DocumentCategoryId"))
            ' DoInsertUpdate sends write times as UniversalTime, and they are shown here in local
            ' time.
            LoadProperty(_FileWriteTimeProperty, edr.GetDateTime("FileWriteTime").ToLocalTime)
            LoadProperty(_FileSizeProperty, edr.GetInteger("FileSize"))
            ' The type name comes from the local registry, not the database, so it can differ
            ' between machines.
            LoadProperty(_FileTypeProperty, GetFileType(FileExtension))

            _CreatedBy = edr.GetString("CreatedBy")
            _CreationDateTime = edr.GetDateTime("CreatedOn")
            _LastModifiedBy = edr.GetString("LastModifiedBy")
            _LastModifiedDateTime = edr.GetDateTime("LastModifiedOn")

        End Sub

        Private Sub Child_Insert(ByVal parentId As Integer, ByVal ParentType As Type)
            ' Insert and update share one merge procedure. The parent id and type tie the document
            ' to its owner.
            DoInsertUpdate(parentId, ParentType)
        End Sub

        Private Sub Child_Update(ByVal parentId As Integer, ByVal ParentType As Type)
            DoInsertUpdate(parentId, ParentType)

        End Sub

        Private Sub Child_DeleteSelf(ByVal ParentId As Integer, ByVal ParentType As Type)

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmcmd = cm.Connection.CreateCommand

                    With cmcmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[cm].[deleteDocument]"

                        ' Deletes by this item's Id only; the parent arguments are not used.
                        .Parameters.AddWithValue("@DocumentId", ReadProperty(_IdProperty))

                        .ExecuteNonQuery()
                    End With
                End Using
            End Using

        End Sub

        Private Sub DoInsertUpdate(ByVal ParentId As Integer, ByVal ParentType As Type)

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmcmd = cm.Connection.CreateCommand
                    With cmcmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[cm].[mergeDocument]"

                        ' Property reads inside this block bypass authorization checks while the
                        ' parameters are built.
                        Using BypassPropertyChecks

                            Dim pId = .Parameters.AddWithValue("@DocumentId", Id)
                            ' InputOutput lets the procedure return the Id it stored, which
                            ' replaces this item's Id after execution.
                            pId.Direction = ParameterDirection.InputOutput

                            ' Also InputOutput; the value read back after execution becomes the
                            ' last-modified audit time.
                            Dim pLastModifiedOn = .Parameters.AddWithValue("@LastModifiedOn", Now)
                            pLastModifiedOn.Direction = ParameterDirection.InputOutput

                            .Parameters.AddWithValue("@ParentId", ParentId)
                            .Parameters.AddWithValue("@ParentType", ParentType.Name)
                            .Parameters.AddWithValue("@ParentTypeFullName", ParentType.FullName)
                            .Parameters.AddWithValue("@Description", Description)
                            ' Bytes are sent only when they were replaced. Otherwise a
                            ' binary-typed null is sent, because a DBNull value alone does not
                            ' give the parameter a binary type.
                            If FieldManager.IsFieldDirty(_DocumentProperty) Then
                                .Parameters.AddWithValue("@Document", Document)
                            Else
                                .Parameters.AddWithValue("@Document", System.DBNull.Value).DbType = DbType.Binary
                            End If
                            .Parameters.AddWithValue("@FileWriteTime", FileWriteTime.ToUniversalTime)
                            .Parameters.AddWithValue("@FileName", FileName)
                            .Parameters.AddWithValue("@FileExtension", FileExtension)
                            .Parameters.AddWithValue("@DocumentCategoryId", DocumentCategory)
                            .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)

                            .ExecuteNonQuery()

                            LoadProperty(_IdProperty, DirectCast(pId.Value, Integer))
                            _LastModifiedDateTime = DirectCast(pLastModifiedOn.Value, Date)
                            _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName

                            ' IsNew is still true during an insert, so only inserts copy the
                            ' modification audit fields into the creation fields.
                            If IsNew Then
                                _CreationDateTime = _LastModifiedDateTime
                                _CreatedBy = _LastModifiedBy

                            End If
                        End Using

                    End With

                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
