' Represents one read-only lookup entry for an assembly, filled from the current row of a data
' reader. Its Active flag combines three boolean columns into one value.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory
    <Serializable()> _
    Public NotInheritable Class AssemblyLookupInfo
        Inherits CalvefenReadOnlyBase(Of AssemblyLookupInfo)

        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _Active As Boolean
        Private _ProductId As Integer

#Region " Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return _Code
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property

        Public ReadOnly Property Active As Boolean
            Get
                Return _Active
            End Get
        End Property

        Public ReadOnly Property ProductId As Integer
            Get
                Return _ProductId
            End Get
        End Property

#End Region

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods"

        ''' <summary>
        ''' FetchChild calls Child_Fetch with this reader, so the reader must already be positioned
        ''' on a row. That row must carry the columns read there.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As AssemblyLookupInfo

            Return Csla.DataPortal.FetchChild(Of AssemblyLookupInfo)(dr)

        End Function

        ''' <summary>
        ''' Fills the same fields directly from values, without a reader.
        ''' </summary>
        Private Sub New(id As Integer, productId As Integer, code As String, description As String, active As Boolean)
            _Id = id
            _Code = code
            _Description = description
            _Active = active
            _ProductId = productId
        End Sub

#End Region

#Region " Child Data Access "

        ''' <summary>
        ''' Reads AssemblyId, Code, Description, the three flag columns and ProductId from the
        ''' current reader row into the private fields.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

            With dr
                _Id = .GetInteger("AssemblyId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                ' Active is True only when all three columns are True. For example, an active,
                ' inventory-allowed product that cannot be manufactured gives False.
                _Active = .GetBoolean("IsActive") AndAlso .GetBoolean("CanManufacture") AndAlso .GetBoolean("AllowInventory")
                _ProductId = .GetInteger("ProductId")
            End With
        End Sub

#End Region

    End Class
End Namespace
