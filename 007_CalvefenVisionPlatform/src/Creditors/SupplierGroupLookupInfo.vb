' Small supplier group record for lookups, exposed through ILookupInfo and IWebLookupInfo.
' SupplierGroupLookupInfoList fills it from a reader row through Child_Fetch. The public
' constructor fills it directly, without a database read.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Namespace Creditors
<Serializable()> _
Public NotInheritable Class SupplierGroupLookupInfo : Inherits CalvefenReadOnlyBase(Of SupplierGroupLookupInfo)
    Implements ILookupInfo, IWebLookupInfo

#Region " Properties "

    Private _Id As Integer
    Private _code As String
    Private _description As String
    Private _active As Boolean

    ''' <summary>
    ''' Id, Code and Description serve both interfaces; Active maps only to IWebLookupInfo.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, IWebLookupInfo.Id
        Get
            Return _Id
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements ILookupInfo.Code, IWebLookupInfo.Code
        Get
            Return _code
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements ILookupInfo.Description, IWebLookupInfo.Description
        Get
            Return _description
        End Get
    End Property

    Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
        Get
            Return _active
        End Get
    End Property

#End Region

#Region " Factory Methods "

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Friend factory for the list fetch; the data portal creates the instance and passes the
    ''' reader to Child_Fetch.
    ''' </summary>
    Friend Overloads Shared Function GetObject(dr As ExtendedSafeDataReader) As SupplierGroupLookupInfo
        Return Csla.DataPortal.FetchChild(Of SupplierGroupLookupInfo)(dr)
    End Function

    ''' <summary>
    ''' Lets callers build an entry from values they already hold. It sets the same four fields that
    ''' Child_Fetch sets.
    ''' </summary>
    Public Sub New(id As Integer, code As String, description As String, active As Boolean)
        _Id = id
        _code = code
        _description = description
        _active = active
    End Sub

    ''' <summary>
    ''' Reads only the four columns that the lookup list query selects, from the row the caller's
    ''' loop is on.
    ''' </summary>
    Private Sub Child_Fetch(dr As ExtendedSafeDataReader)
        With dr
            _Id = .GetInteger("SupplierGroupId")
            _code = .GetString("Code")
            _description = .GetString("Description")
            _active = .GetBoolean("IsActive")
        End With
    End Sub

#End Region

End Class
End Namespace
