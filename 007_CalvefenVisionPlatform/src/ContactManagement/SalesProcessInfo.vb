' Read-only sales process row, filled column by column from a shared data reader. It is created
' only through GetObject, which goes through the CSLA child data portal to Child_Fetch.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace ContactManagement

  <Serializable()>
  Public NotInheritable Class SalesProcessInfo
    Inherits CalvefenReadOnlyBase(Of SalesProcessInfo)

    Private _Id As Integer
    Private _Code As String

    Private _Description As String
    Private _Active As Boolean

    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property Code() As String
      Get
        Return _Code
      End Get
    End Property

    Public ReadOnly Property Description() As String
      Get
        Return _Description
      End Get
    End Property


    Public ReadOnly Property Active() As Boolean
      Get
        Return _Active
      End Get
    End Property

#Region " Factory Methods "

    Private Sub New()
      ' prevent direct creation
    End Sub

    ''' <summary>
    ''' Called once per row by the list loader. The reader must already sit on a row, because
    ''' Child_Fetch reads it without advancing.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SalesProcessInfo

      Return DataPortal.FetchChild(Of SalesProcessInfo)(dr)

    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

      With edr

        ' These column names must match the result set of the calling stored procedure.
        _Id = .GetInteger("SalesProcessId")
        _Code = .GetString("Code")
        _Description = .GetString("Description")
        _Active = .GetBoolean("IsActive")

      End With

    End Sub

#End Region

  End Class

End Namespace
