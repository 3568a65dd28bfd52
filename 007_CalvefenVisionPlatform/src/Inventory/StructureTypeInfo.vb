' Holds a read-only snapshot of one structure type row: its id, code, description and active flag.
' The private constructor means instances come only from GetObject, which uses the data portal's
' FetchChild to run Child_Fetch on the reader's current row. Unlike StructureTypeDetailInfo, it
' carries no mask and queries nothing itself, so it is meant to be filled by a list or query that
' already holds the reader.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory

    ''' <summary>
    ''' Provides read-only description of a structure type.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class StructureTypeInfo
        Inherits CalvefenReadOnlyBase(Of StructureTypeInfo)

#Region " Properties "

        Public Overrides ReadOnly Property Id() As Integer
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

#Region " Contructor "

        Private Sub New()
            ' prevent direct creation
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Factory method to load a read-only object based on the data reader used to fetch information.
        ''' </summary>
        ''' <param name="dr">Data reader used to fetch information</param>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As StructureTypeInfo
            ' FetchChild reads the reader's current row and does not advance the reader, so the
            ' caller must call Read first.
            Return DataPortal.FetchChild(Of StructureTypeInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        Private Shadows Sub Child_Fetch(dr As ExtendedSafeDataReader)
            With dr
                ' The key column is named StructureTypeId in the data but is exposed as Id.
                _Id = .GetInteger("StructureTypeId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _isActive = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

End Namespace
