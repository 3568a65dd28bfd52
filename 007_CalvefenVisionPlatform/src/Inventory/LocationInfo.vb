' Lightweight read-only view of a location, holding its id, code, description and active flag; it
' is created only as a child from a reader row that the caller has positioned, as LocationInfoList
' does while walking its query results.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory

    <Serializable()> _
    Public NotInheritable Class LocationInfo
        Inherits CalvefenReadOnlyBase(Of LocationInfo)

#Region "   Properties..."

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property
        Private _Id As Integer


        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property
        Private _Code As String


        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property
        Private _Description As String

        Public ReadOnly Property IsActive() As Boolean
            Get
                Return _isActive
            End Get
        End Property
        Private _isActive As Boolean
#End Region

#Region "   Constructors"
        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region "       Factory Methods..."

        ''' <summary>
        ''' Friend factory that passes the caller's reader to Child_Fetch through the child data
        ''' portal; it does not advance or close the reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As LocationInfo
            Return DataPortal.FetchChild(Of LocationInfo)(dr)
        End Function
#End Region

#Region "   Data Access..."

#Region "       Child Methods"

        ''' <summary>
        ''' Reads only the current row; the caller's query must return the LocationId, Code,
        ''' Description and IsActive columns.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("LocationId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _isActive = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

#End Region

    End Class

End Namespace
