' Provides a lightweight read-only structure entry that keeps its values in plain private fields
' instead of CSLA managed properties. Instances come either from a reader row, where GetObject
' routes through DataPortal.FetchChild to Child_Fetch, or from GetAllObject, which builds one
' fixed entry in memory through the private constructor.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory
    <Serializable()> _
    Public NotInheritable Class StructureLookupInfo
        Inherits CalvefenReadOnlyBase(Of StructureLookupInfo)

#Region " Business Properties and Methods"
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property StructureTypeId As Integer
            Get
                Return _StructureTypeId
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property IsActive As Boolean
            Get
                Return _isActive
            End Get
        End Property
#End Region

#Region "Factory Methods"
        ''' <summary>
        ''' The data portal creates the object through this parameterless constructor before
        ''' Child_Fetch fills the fields.
        ''' </summary>
        Private Sub New()

        End Sub

        Friend Shared Function GetObject(rdr As ExtendedSafeDataReader) As StructureLookupInfo
            Return DataPortal.FetchChild(Of StructureLookupInfo)(rdr)
        End Function

        Public Shared Function GetAllObject() As StructureLookupInfo
            ' The entry is built in memory with no query. The arguments follow the private
            ' constructor below, where StructureTypeId comes last.
            Return New StructureLookupInfo(-1, "0", "All Structures", True, 0)
        End Function

        ''' <summary>
        ''' The parameter order is id, code, description, active and then StructureTypeId. This
        ''' differs from the order in which Child_Fetch reads the columns, so callers must match it
        ''' by position.
        ''' </summary>
        Private Sub New(id As Integer, code As String, description As String, active As Boolean, StructureTypeId As Integer)
            _Id = id
            _StructureTypeId = StructureTypeId
            _code = code
            _description = description
            _isActive = active
        End Sub
#End Region

#Region " Data Access "
        ''' <summary>
        ''' Reads the reader's current row. The caller is responsible for calling Read beforehand.
        ''' </summary>
        Private Sub Child_Fetch(dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("StructureId")
                _StructureTypeId = .GetInteger("StructureTypeId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _isActive = .GetBoolean("IsActive")
            End With
        End Sub
#End Region

#Region " Common "
        Private _Id As Integer
        Private _code As String
        Private _description As String
        Private _isActive As Boolean
        Private _StructureTypeId As Integer
#End Region

    End Class
End Namespace
