' Holds one read-only template lookup item: a numeric id, a code, a description, an HTML body and
' five flags that say which activity kinds the template applies to. Instances are built only
' through GetObject, which asks the CSLA data portal to run Child_Fetch against the reader's
' current row. The private constructor stops direct creation. The private fields are assigned only
' inside Child_Fetch, and the properties only read them.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace ContactManagement
<Serializable()>
Public NotInheritable Class TemplateLookupInfo
    Inherits CalvefenReadOnlyBase(Of TemplateLookupInfo)
    Implements ILookupInfo

#Region " Properties "

    Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id
        Get
            Return _Id
        End Get
    End Property
    Private _Id As Integer

    Public ReadOnly Property Code As String Implements ILookupInfo.Code
        Get
            Return _Code
        End Get
    End Property
    Private _Code As String

    Public ReadOnly Property Description As String Implements ILookupInfo.Description
        Get
            Return _Description
        End Get
    End Property
    Private _Description As String

    Public ReadOnly Property TextHTML As String
        Get
            Return _TextHTML
        End Get
    End Property
    Private _TextHTML As String

    Public ReadOnly Property CaseFileActive As Boolean
        Get
            Return _CaseFileActive
        End Get
    End Property
    Private _CaseFileActive As Boolean

    Public ReadOnly Property RemarkActive As Boolean
        Get
            Return _RemarkActive
        End Get
    End Property
    Private _RemarkActive As Boolean

    Public ReadOnly Property EmailActive As Boolean
        Get
            Return _EmailActive
        End Get
    End Property
    Private _EmailActive As Boolean

    Public ReadOnly Property PhoneCallActive As Boolean
        Get
            Return _PhoneCallActive
        End Get
    End Property
    Private _PhoneCallActive As Boolean

    Public ReadOnly Property TaskActive As Boolean
        Get
            Return _TaskActive
        End Get
    End Property
    Private _TaskActive As Boolean

#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' Kept private so that GetObject, going through the data portal, is the only way to obtain an
    ''' instance.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Called once per row by the template list while the reader is positioned on that row. The
    ''' reader must not be advanced until this returns, because Child_Fetch reads the current row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As TemplateLookupInfo
        Return DataPortal.FetchChild(Of TemplateLookupInfo)(dr)
    End Function

#End Region

#Region " DataAccess Methods "

    Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)

        With edr
            ' The id comes from the ContactManagementTemplateId column, not from a column named
            ' Id. Every column name here must exist in the query result, or the getter fails.
            _Id = .GetInteger("ContactManagementTemplateId")
            _Code = .GetString("Code")
            _Description = .GetString("Description")
            _TextHTML = .GetString("TextHTML")
            ' Each activity flag maps one-to-one to a column with the same name.
            _CaseFileActive = .GetBoolean("CaseFileActive")
            _RemarkActive = .GetBoolean("RemarkActive")
            _EmailActive = .GetBoolean("EmailActive")
            _PhoneCallActive = .GetBoolean("PhoneCallActive")
            _TaskActive = .GetBoolean("TaskActive")
        End With

    End Sub

#End Region

End Class

End Namespace
