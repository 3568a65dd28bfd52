' Holds one read-only sales stage row built from the current row of a data reader. The list calls
' GetObject once per row after advancing the reader. The CSLA data portal then runs Child_Fetch,
' which copies SalesStageId, Code, Description and IsActive into private fields that only the
' getters expose.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data


Namespace ContactManagement


  <Serializable()>
  Public NotInheritable Class SalesStageInfo : Inherits CalvefenReadOnlyBase(Of SalesStageInfo)


#Region " Business Methods "

    Private _Id As Integer
    Private _Code As String
    Private _Description As String
    Private _Active As Boolean


    Public Overrides ReadOnly Property Id As Integer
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


#End Region

#Region " Factory Methods "


    ''' <summary>
    ''' Prevent direct creation
    ''' </summary>
    Private Sub New()
      ' forcing use of factory methods
    End Sub

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SalesStageInfo

      Return DataPortal.FetchChild(Of SalesStageInfo)(dr)

    End Function


    ''' <summary>
    ''' Reads only the current row and never advances the reader, because the caller's loop controls
    ''' Read.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

      _Id = edr.GetInteger("SalesStageId")
      _Code = edr.GetString("Code")
      _Description = edr.GetString("Description")
      _Active = edr.GetBoolean("IsActive")

    End Sub


#End Region

  End Class

End Namespace
