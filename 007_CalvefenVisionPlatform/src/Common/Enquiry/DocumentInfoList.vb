' Lists the files under a directory tree as read-only DocumentInfo entries built from file system
' metadata. GetList passes the folder through the CSLA data portal to DataPortal_Fetch, which
' walks each file and builds one DocumentInfo for it through GetObject and Child_Fetch. The
' self-referencing type parameter lets each concrete list type fetch and return itself.
Imports Csla
Imports System.IO

Namespace Common.Enquiry
''' <summary>
''' A snapshot of one file's name, folder and timestamps taken at the moment of the fetch.
''' </summary>
<Serializable()> _
Public Class DocumentInfo
    Inherits Core.CalvefenReadOnlyBase(Of DocumentInfo)

#Region "Properties"

    Private Shared ReadOnly FileNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FileName)
    Public ReadOnly Property FileName() As String
        Get
            Return GetProperty(FileNameProperty)
        End Get
    End Property

    Private Shared ReadOnly CreationDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.CreationDate)
    Public ReadOnly Property CreationDate() As DateTime
        Get
            Return GetProperty(CreationDateProperty)
        End Get
    End Property

    Private Shared ReadOnly LastModifiedDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.LastModifiedDate)
    Public ReadOnly Property LastModifiedDate() As DateTime
        Get
            Return GetProperty(LastModifiedDateProperty)
        End Get
    End Property

    Private Shared ReadOnly PathProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Path)
    Public ReadOnly Property Path() As String
        Get
            Return GetProperty(PathProperty)
        End Get
    End Property

    ''' <summary>
    ''' Entries have no database key, so each one reports 0.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return 0
        End Get
    End Property

#End Region

#Region "Factory Methods"

    Private Sub New()
        ' require use of factory methods
    End Sub

    Friend Shared Function GetObject(file As FileInfo) As DocumentInfo
        Return DataPortal.FetchChild(Of DocumentInfo)(file)
    End Function

    ''' <summary>
    ''' Path holds the containing folder taken from DirectoryName, not the full file path, and
    ''' FileName includes the extension. FileInfo reports the times in local time.
    ''' </summary>
    Private Sub Child_Fetch(file As FileInfo)
        LoadProperty(FileNameProperty, file.Name)
        LoadProperty(CreationDateProperty, file.CreationTime)
        LoadProperty(LastModifiedDateProperty, file.LastWriteTime)
        LoadProperty(PathProperty, file.DirectoryName)
    End Sub

#End Region

#Region "Client-side Code"

#End Region

End Class
<Serializable()> _
Public MustInherit Class DocumentInfoList(Of T As DocumentInfoList(Of T))
    Inherits Core.CalvefenReadOnlyListBase(Of T, DocumentInfo)

#Region "Factory Methods"

    Protected Sub New()
        ' require use of factory methods
    End Sub

    ''' <summary>
    ''' Each call reads the file system again; nothing is cached between calls.
    ''' </summary>
    Friend Shared Function GetList(ByVal FilePath As String) As T
        Return DataPortal.Fetch(Of T)(New SingleCriteria(Of T, String)(FilePath))
    End Function

    ''' <summary>
    ''' RunLocal keeps the fetch on the calling side, so the file system that gets read is the
    ''' caller's own.
    ''' </summary>
    <RunLocal()> _
    Protected Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, String))
        ' The list is unlocked and its change events are muted while it is filled; both are
        ' restored at the end.
        IsReadOnly = False
        RaiseListChangedEvents = False
        ' A folder that does not exist gives an empty list rather than an error.
        If Directory.Exists(criteria.Value) = True Then
            Try
                ' Searches all subfolders with the pattern *.*. An IOException ends the scan and
                ' is swallowed, and the list keeps whatever entries were already added.
                For Each SinglePath As String In Directory.GetFiles(criteria.Value, "*.*", SearchOption.AllDirectories)
                    Me.Add(DocumentInfo.GetObject(New FileInfo(SinglePath)))
                Next
            Catch ex As IOException
                ' could not find one of folders in structure, continue anyway
                ' means have a list of properties to use that are not dependant on IO file allocations
                ' just catch the exception and continue with mini disk read
            End Try
        End If
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region

#Region "Client-side Code"


#End Region

End Class
End Namespace
