' Holds one activity category row as a read-only lookup entry. Id, Code and Description back the
' ILookupInfo interface, so generic lookup code can use the entry, and four Boolean flags come
' from the same row. A list fetch passes a positioned reader to GetObject, the data portal calls
' Child_Fetch, and the fields are set once from that row.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Contact
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation

Namespace ContactManagement
<Serializable()> _
Public NotInheritable Class ActivityCategoryLookupInfo
    Inherits CalvefenReadOnlyBase(Of ActivityCategoryLookupInfo)
    Implements ILookupInfo


#Region " Business Methods "


    Private _Id As Integer
    ''' <summary>
    ''' Overrides the base Id and also serves as ILookupInfo.Id, so both views return the same
    ''' field.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id
        Get
            Return _Id
        End Get
    End Property

    Private _Code As String
    Public ReadOnly Property Code() As String Implements ILookupInfo.Code
        Get
            Return _Code
        End Get
    End Property


    Private _Description As String
    Public ReadOnly Property Description() As String Implements ILookupInfo.Description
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


    ''' <summary>
    ''' The property spells Phonecall with a lower-case c, but Child_Fetch fills it from the
    ''' PhoneCallActive column, the same column ActivityCategoryInfo reads.
    ''' </summary>
    Private _PhonecallActive As Boolean
    Public ReadOnly Property PhonecallActive() As Boolean
        Get
            Return _PhonecallActive
        End Get
    End Property


    Private _TaskActive As Boolean
    Public ReadOnly Property TaskActive() As Boolean
        Get
            Return _TaskActive
        End Get
    End Property


#End Region


#Region " Factory Methods "

    Private Sub New()
        ' prevent direct creation
    End Sub

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ActivityCategoryLookupInfo
        Return DataPortal.FetchChild(Of ActivityCategoryLookupInfo)(dr)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reads the same columns as ActivityCategoryInfo, so both types can be built from the same
    ''' select on the ActivityCategory table.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            _Id = .GetInteger("ActivityCategoryId")
            _Code = .GetString("Code")
            _Description = .GetString("Description")
            _RemarkActive = .GetBoolean("RemarkActive")
            _EmailActive = .GetBoolean("EmailActive")
            _PhonecallActive = .GetBoolean("PhoneCallActive")
            _TaskActive = .GetBoolean("TaskActive")
        End With
    End Sub

#End Region


End Class
End Namespace
