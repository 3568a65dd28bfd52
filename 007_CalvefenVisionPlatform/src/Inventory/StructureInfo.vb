' Holds a read-only snapshot of one structure row, copied from whatever row a data reader is
' currently on. The private constructor means instances come only from GetObject. GetObject passes
' the reader to the CSLA data portal's FetchChild, which runs Child_Fetch to copy the columns into
' private fields. StructureType combines the joined type code and description, so the reader must
' supply StructureTypeCode and StructureTypeDescription as well as the structure's own columns.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory

    ''' <summary>
    ''' Provides read-only description of a structure.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class StructureInfo
        Inherits CalvefenReadOnlyBase(Of StructureInfo)

#Region " Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property
        Private _Id As Integer

        Public ReadOnly Property StructureTypeId() As Integer
            Get
                Return _structureTypeId
            End Get
        End Property
        Private _structureTypeId As Integer

        Public ReadOnly Property StructureType() As String
            Get
                Return _structureType
            End Get
        End Property
        Private _structureType As String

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

        Public ReadOnly Property ExtendedDescription() As String
            Get
                Return _extendedDescription
            End Get
        End Property
        Private _extendedDescription As String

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
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As StructureInfo
            ' FetchChild reads the reader's current row and never calls Read itself, so the caller
            ' must already have advanced the reader onto a row.
            Return DataPortal.FetchChild(Of StructureInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The data portal finds this method by its name and its ExtendedSafeDataReader parameter,
        ''' so it can stay private.
        ''' </summary>
        Private Shadows Sub Child_Fetch(dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("StructureId")
                _structureTypeId = .GetInteger("StructureTypeId")
                ' Combines the two joined type columns for display: code "BIN" and description
                ' "Storage bin" produce "BIN (Storage bin)".
                _structureType = String.Format("{0} ({1})", .GetString("StructureTypeCode"), .GetString("StructureTypeDescription"))
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _extendedDescription = .GetString("ExtendedDescription")
                ' Every column name read here must appear in the SELECT of whatever query built
                ' the reader, including the aliased type columns.
                _isActive = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

End Namespace
