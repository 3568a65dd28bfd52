' Holds one activity category row as a read-only object. A parent list's fetch hands a reader
' already positioned on a row to GetObject, the data portal passes it to Child_Fetch, and
' Child_Fetch copies the id, code, description and four Boolean flags into private fields. There
' are no setters, so the values stay as loaded.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Namespace ContactManagement
<Serializable()> _
Public NotInheritable Class ActivityCategoryInfo
    Inherits CalvefenReadOnlyBase(Of ActivityCategoryInfo)


#Region "Business Properties"
    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return _Id
        End Get
    End Property

    Private _Code As String
    Public ReadOnly Property Code() As String
        Get
            Return _Code
        End Get
    End Property

    Private _Description As String
    Public ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property

    Private _RemarkActive As Boolean
    Public ReadOnly Property RemarkActive() As Boolean
        Get
            Return _RemarkActive
        End Get
    End Property


    Private _EmailActive As Boolean
    Public ReadOnly Property EmailActive() As Boolean
        Get
            Return _EmailActive
        End Get
    End Property


    Private _TaskActive As Boolean
    Public ReadOnly Property TaskActive() As Boolean
        Get
            Return _TaskActive
        End Get
    End Property

    Private _PhoneCallActive As Boolean
    Public ReadOnly Property PhoneCallActive() As Boolean
        Get
            Return _PhoneCallActive
        End Get
    End Property
#End Region

#Region "Factory Methods"

    Private Sub New()
        ' prevent direct creation
    End Sub

    ''' <summary>
    ''' Friend, so only code in this assembly, such as the list's fetch loop, can build one. The
    ''' reader must already be on a row, because FetchChild hands it straight to Child_Fetch, which
    ''' reads the current row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ActivityCategoryInfo
        Return DataPortal.FetchChild(Of ActivityCategoryInfo)(dr)
    End Function

#End Region

#Region "Data Access"

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            ' Id is filled from the ActivityCategoryId column, while every other field reads a
            ' column with its own name.
            _Id = .GetInteger("ActivityCategoryId")
            _Code = .GetString("Code")
            _Description = .GetString("Description")
            _RemarkActive = .GetBoolean("RemarkActive")
            _EmailActive = .GetBoolean("EmailActive")
            _TaskActive = .GetBoolean("TaskActive")
            _PhoneCallActive = .GetBoolean("PhoneCallActive")
        End With
    End Sub

#End Region


End Class
End Namespace
