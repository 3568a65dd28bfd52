Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace ContactManagement

    ' <summary>
    ' This is a read-only object representing a SalesCategoryInfo.
    ' </summary>
    <Serializable()> Public NotInheritable Class SalesCategoryInfo
        Inherits CalvefenReadOnlyBase(Of SalesCategoryInfo)

#Region " Business Properties / Methods "

        ' <summary> Gets the Id property value. </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return Me._Id
            End Get
        End Property
        Private _Id As Integer

        ' <summary> Gets the Code property value. </summary>
        Public ReadOnly Property Code() As String
            Get
                Return Me._Code
            End Get
        End Property
        Private _Code As String

        ' <summary> Gets the Description property value. </summary>
        Public ReadOnly Property Description() As String
            Get
                Return Me._Description
            End Get
        End Property
        Private _Description As String

        ' <summary> Gets the Active property value. </summary>
        Public ReadOnly Property Active() As Boolean
            Get
                Return Me._Active
            End Get
        End Property
        Private _Active As Boolean

#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Reads the reader's current row. The caller must already have called Read and must not
        ''' advance the reader until this returns.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SalesCategoryInfo
            Return DataPortal.FetchChild(Of SalesCategoryInfo)(dr)
        End Function

#End Region

#Region " Data Access "

#Region " Data Access - Fetch "

        ' <summary>Loads a SalesCategoryInfo object from the database.</summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            ' Column names must match those returned by the list's procedure; IsActive maps to
            ' Active. This object never advances the reader.
            Me._Id = edr.GetInteger("SalesCategoryId")
            Me._Code = edr.GetString("Code")
            Me._Description = edr.GetString("Description")
            Me._Active = edr.GetBoolean("IsActive")
        End Sub

#End Region

#End Region

    End Class

End Namespace
