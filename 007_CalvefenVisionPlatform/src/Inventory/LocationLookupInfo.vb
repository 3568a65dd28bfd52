' Read-only location entry for lookup lists, exposing id, code, description and active flag
' through ILookupInfo and IWebLookupInfo. Instances come either from a reader row through the
' child data portal, which is how LocationLookupinfoList builds them, or from
' GetElsewhereLocation. GetElsewhereLocation creates a fixed in-memory entry without any database
' call.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Inventory.Interfaces


Namespace Inventory

    <Serializable()> _
    Public NotInheritable Class LocationLookupInfo
        Inherits CalvefenReadOnlyBase(Of LocationLookupInfo)
        Implements ILookupInfo, IWebLookupInfo

#Region "   Constructor"

        Private Sub New()
            ' no direct creation
        End Sub
#End Region

#Region "   Properties & Methods"

        Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id, IWebLookupInfo.Id
            Get
                Return _Id
            End Get
        End Property
        Private _Id As Integer


        Public ReadOnly Property Code() As String Implements ILookupInfo.Code, IWebLookupInfo.Code
            Get
                Return _Code
            End Get
        End Property
        Private _Code As String

        Public ReadOnly Property Description() As String Implements ILookupInfo.Description, IWebLookupInfo.Description
            Get
                Return _Description
            End Get
        End Property
        Private _Description As String

        Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
            Get
                Return _Active
            End Get
        End Property
        Private _Active As Boolean

        ''' <summary>
        ''' Kept for older callers; it returns the same value as Active.
        ''' </summary>
        <Obsolete("Use Active property instead")>
        Public ReadOnly Property IsActive As Boolean
            Get
                Return Me.Active
            End Get
        End Property
#End Region

#Region "   Factory Methods..."

        ''' <summary>
        ''' Fills from the caller's current reader row; the reader must supply LocationId, Code,
        ''' Description and IsActive.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As LocationLookupInfo
            Return DataPortal.FetchChild(Of LocationLookupInfo)(dr)
        End Function

        ''' <summary>
        ''' Get the 0-Elsewhere location
        ''' </summary>
        Public Shared Function GetElsewhereLocation() As LocationLookupInfo
            ' CreateChild runs Child_Create, so the result has Id 0, Code "0" and Description
            ' "Elsewhere", and is active; no query is made.
            Return DataPortal.CreateChild(Of LocationLookupInfo)()
        End Function

#End Region

#Region "   Data Access Methods..."

#Region "   Child Methods"

        ''' <summary>
        ''' Builds the Elsewhere entry in code rather than reading it from [ic].[Location].
        ''' </summary>
        Private Sub Child_Create()
            _Id = 0
            _Code = "0"
            _Description = "Elsewhere"
            _Active = True
        End Sub

        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("LocationId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

#End Region

    End Class

End Namespace
