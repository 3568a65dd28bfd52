' Holds a lightweight product group entry (id, code, description and active flag) for lookup
' lists, implementing ILookupInfo and IWebLookupInfo over the same fields. Entries normally come
' from the parent list's reader through GetObject and Child_Fetch, while GetAllObject builds an
' in-memory entry that stands for all groups.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Inventory
    <Serializable()> _
    Public NotInheritable Class ProductGroupLookupInfo : Inherits CalvefenReadOnlyBase(Of ProductGroupLookupInfo)
        Implements ILookupInfo, IWebLookupInfo

#Region " Business Properties & Methods "

        Private _Id As Integer
        Private _code As String
        Private _description As String
        Private _isActive As Boolean

        Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id, IWebLookupInfo.Id
            Get
                Return _Id
            End Get
        End Property
        Public ReadOnly Property Code As String Implements ILookupInfo.Code, IWebLookupInfo.Code
            Get
                Return _code
            End Get
        End Property
        Public ReadOnly Property Description As String Implements ILookupInfo.Description, IWebLookupInfo.Description
            Get
                Return _description
            End Get
        End Property
        Public ReadOnly Property Active As Boolean Implements IWebLookupInfo.Active
            Get
                Return _isActive
            End Get
        End Property

#End Region

#Region " Constructors "

        Private Sub New()

        End Sub
#End Region

#Region " Factory Methods "

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductGroupLookupInfo

            Return DataPortal.FetchChild(Of ProductGroupLookupInfo)(dr)

        End Function

        ''' <summary>
        ''' Builds an entry that is not read from the database, with id -1, code "0" and the active
        ''' flag set, through the private constructor that sets the fields directly.
        ''' </summary>
        Public Shared Function GetAllObject() As ProductGroupLookupInfo

            Return New ProductGroupLookupInfo(-1, "0", "All Product Groups", True)

        End Function

        ''' <summary>
        ''' Only GetAllObject uses this constructor; rows from the database go through Child_Fetch
        ''' instead.
        ''' </summary>
        Private Sub New(ByVal id As Integer, ByVal code As String, ByVal description As String, ByVal active As Boolean)
            _Id = id
            _code = code
            _description = description
            _isActive = active
        End Sub

#End Region

#Region " Data Access "


        ''' <summary>
        ''' Called by the data portal from GetObject, it copies the current row of the reader that
        ''' the parent list is iterating and does not advance that reader itself.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

            With dr
                _Id = .GetInteger("ProductGroupId")

                _code = .GetString("Code")

                _description = .GetString("Description")

                _isActive = .GetBoolean("IsActive")
            End With

        End Sub
#End Region


    End Class
End Namespace
