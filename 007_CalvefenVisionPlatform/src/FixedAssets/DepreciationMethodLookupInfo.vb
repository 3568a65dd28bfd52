' Provides a slim depreciation method item for lookups, exposing its key, code, description and
' active flag through the ILookupInfo and IWebLookupInfo contracts. Its list creates one item per
' reader row through GetObject, and the child data portal fills the private fields in Child_Fetch.
Namespace FixedAssets

<Serializable()> _
Public NotInheritable Class DepreciationMethodLookupInfo
    Inherits Core.CalvefenReadOnlyBase(Of DepreciationMethodLookupInfo)
    Implements ILookupInfo
    Implements Core.IWebLookupInfo

#Region " Business Methods "

    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, Core.IWebLookupInfo.Id
        Get
            Return _Id
        End Get
    End Property

    Private _code As String
    Public ReadOnly Property Code() As String Implements ILookupInfo.Code, Core.IWebLookupInfo.Code
        Get
            Return _code
        End Get
    End Property

    Private _description As String
    Public ReadOnly Property Description() As String Implements ILookupInfo.Description, Core.IWebLookupInfo.Description
        Get
            Return _description
        End Get
    End Property

    Private _active As Boolean
    ''' <summary>
    ''' Only the web lookup contract includes the active flag; ILookupInfo callers see just Id, Code
    ''' and Description.
    ''' </summary>
    Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
        Get
            Return _active
        End Get
    End Property

#End Region

#Region " Shared Methods "

    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As DepreciationMethodLookupInfo
        Return Csla.DataPortal.FetchChild(Of DepreciationMethodLookupInfo)(dr)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Copies the reader's current row without advancing it; the caller must call Read before each
    ''' item is built.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
        With edr
            _Id = .GetInteger("DepreciationMethodId")
            _code = .GetString("Code")
            _description = .GetString("Description")
            _active = .GetBoolean("IsActive")
        End With
    End Sub

#End Region

#Region " Guard Property Values "


#End Region

    Private Sub New()
    End Sub

End Class

End Namespace
