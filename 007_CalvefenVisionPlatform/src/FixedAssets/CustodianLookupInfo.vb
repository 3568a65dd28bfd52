Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets
''' <summary>
''' A lookup item for one custodian. Id, Code and Description serve both ILookupInfo and
''' IWebLookupInfo, while Active is exposed only through IWebLookupInfo. The values are plain fields
''' set once in Child_Fetch.
''' </summary>
<Serializable()> _
Public NotInheritable Class CustodianLookupInfo
    Inherits CalvefenReadOnlyBase(Of CustodianLookupInfo)
    Implements ILookupInfo, IWebLookupInfo

#Region "Properties"

    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, IWebLookupInfo.Id
        Get
            Return _Id
        End Get
    End Property

    Private _Code As String
    Public ReadOnly Property Code() As String Implements ILookupInfo.Code, IWebLookupInfo.Code
        Get
            Return _Code
        End Get
    End Property

    Private _Description As String
    Public ReadOnly Property Description() As String Implements ILookupInfo.Description, IWebLookupInfo.Description
        Get
            Return _Description
        End Get
    End Property

    Private _Active As Boolean
    Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
        Get
            Return _Active
        End Get
    End Property

#End Region

#Region "Factory Methods"

    Private Sub New()
        'Use factory methods and do not use direct creation
    End Sub

    ''' <summary>
    ''' Friend factory used by CustodianLookupInfoList. FetchChild passes the reader, already
    ''' positioned on a row, to Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CustodianLookupInfo
        Return DataPortal.FetchChild(Of CustodianLookupInfo)(dr)
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Reads the same four columns as CustodianInfo from the current row and maps IsActive to
    ''' Active. It never moves the reader, leaving that to the list's loop.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            _Id = .GetInteger("CustodianId")
            _Code = .GetString("Code")
            _Description = .GetString("Description")
            _Active = .GetBoolean("IsActive")
        End With
    End Sub

#End Region

End Class
End Namespace
