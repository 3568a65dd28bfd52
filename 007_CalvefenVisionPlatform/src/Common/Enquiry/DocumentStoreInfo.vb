Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Drawing
Imports Calvefen.Vision.Platform.Core

Namespace Common.Enquiry

    ''' <summary>
    ''' Provides a read only view of the document store data 
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class DocumentStoreInfo
        Inherits CalvefenReadOnlyBase(Of DocumentStoreInfo)

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Gets a unique identifier for this object
        ''' </summary>
        ''' <value>The primary key</value>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id())

        ''' <summary>
        ''' Gets a Description
        ''' </summary>
        ''' <value>The Description</value>
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description())

        ''' <summary>
        ''' Gets a DocumentCategory
        ''' </summary>
        ''' <value>The document category</value>
        Public ReadOnly Property DocumentCategory() As String
            Get
                Return GetProperty(_DocumentCategoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _DocumentCategoryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentCategory())

        ''' <summary>
        ''' Gets the Date/Time the file was last written to
        ''' </summary>
        ''' <value>The Date/Time in local time</value>
        Public ReadOnly Property FileWriteTime() As Date
            Get
                Return GetProperty(_FileWriteTimeProperty)
            End Get
        End Property
        Private Shared ReadOnly _FileWriteTimeProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.FileWriteTime())

        ''' <summary>
        ''' Gets the File size in kb
        ''' </summary>
        ''' <value>The size of the file in kb</value>
        Public ReadOnly Property FileSize() As Integer
            Get
                ' The field holds the raw byte count. Dividing by 1024 gives a Double, and CInt
                ' rounds half to even, so 1536 bytes gives 2, 2560 bytes gives 2, and 512 bytes or
                ' fewer gives 0.
                Return CInt((GetProperty(_FileSizeProperty) / 1024))
            End Get
        End Property
        ''' <summary>
        ''' This field stores bytes, not kb. Load it with the column value unchanged, or the getter
        ''' will divide twice.
        ''' </summary>
        Private Shared ReadOnly _FileSizeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.FileSize())

        ''' <summary>
        ''' Gets the Type of file
        ''' </summary>
        ''' <value>The type of the file</value>
        Public ReadOnly Property FileType() As String
            Get
                Return GetProperty(_FileTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _FileTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FileType())

        ''' <summary>
        ''' Gets the name of the file
        ''' </summary>
        ''' <value>The name of the file</value>
        Public ReadOnly Property FileName() As String
            Get
                Return GetProperty(_FileNameProperty)
            End Get
        End Property
        Private Shared ReadOnly _FileNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FileName())

        ''' <summary>
        ''' Gets the file extension
        ''' </summary>
        ''' <value>The file extension</value>
        Public ReadOnly Property FileExtension As String
            Get
                Return GetProperty(_FileExtensionProperty)
            End Get
        End Property
        Private Shared ReadOnly _FileExtensionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FileExtension())

        ''' <summary>
        ''' Gets the icon associated with the file
        ''' </summary>
        ''' <value>File Icon</value>
        Public ReadOnly Property Icon As Icon
            Get
                ' The icon is looked up from the extension on first read and kept in the field.
                ' FileExtension must already be loaded, and later reads skip the lookup.
                If Not FieldManager.FieldExists(_IconProperty) Then
                    LoadProperty(_IconProperty, DocumentStore.GetIcon(Me.FileExtension))
                End If
                Return GetProperty(_IconProperty)
            End Get
        End Property
        Private Shared ReadOnly _IconProperty As PropertyInfo(Of Icon) = RegisterProperty(Of Icon)(Function(c) c.Icon)

        ''' <summary>
        ''' Gets the document associated with the file
        ''' </summary>
        ''' <value>File bytes</value>
        Public ReadOnly Property Document As Byte()
            Get
                ' The content is not read with the list. The first read runs one query for this Id
                ' and keeps the bytes, so each document opened costs one extra database round
                ' trip.
                If Not FieldManager.FieldExists(_DocumentProperty) Then
                    LoadProperty(_DocumentProperty, ScalarCommand.Execute(Of Byte())(
                                                        String.Format("SELECT {0} 
                                                                             FROM {1} 
                                                                             WHERE {2} = @Id",
                                                       "Document",
                                                       "[cm].[Document]",
                                                       "DocumentId"), "@Id", Me.Id))
                End If
                Return GetProperty(_DocumentProperty)
            End Get
        End Property
        Private Shared ReadOnly _DocumentProperty As PropertyInfo(Of Byte()) = RegisterProperty(Of Byte())(Function(c) c.Document)


#End Region

#Region " Constructors "

        ''' <summary>
        ''' Instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()
            'Force Factory Methods
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The reader must already be positioned on a row, because it is not advanced here.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As DocumentStoreInfo
            Return DataPortal.FetchChild(Of DocumentStoreInfo)(edr)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("DocumentId"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_FileNameProperty, .GetString("FileName"))
                LoadProperty(_FileExtensionProperty, .GetString("FileExtension"))
                ' A category id of zero or less means no category and gives an empty string.
                ' Otherwise the code and description are combined, so QA and Quality give "QA
                ' (Quality)".
                LoadProperty(_DocumentCategoryProperty, If(.GetInteger("DocumentCategoryId") <= 0, String.Empty, String.Format("{0} ({1})", .GetString("CategoryCode"), .GetString("CategoryDescription"))))
                ' ToLocalTime treats a value of unspecified kind as UTC, so the stored time is
                ' taken as UTC and shown in the machine's local zone.
                LoadProperty(_FileWriteTimeProperty, .GetDateTime("FileWriteTime").ToLocalTime)
                LoadProperty(_FileSizeProperty, .GetInteger("FileSize"))
                ' This must follow the FileExtension load above, because the type is derived from
                ' Me.FileExtension.
                LoadProperty(_FileTypeProperty, DocumentStore.GetFileType(Me.FileExtension))
            End With
        End Sub

#End Region

#End Region

    End Class

End Namespace
