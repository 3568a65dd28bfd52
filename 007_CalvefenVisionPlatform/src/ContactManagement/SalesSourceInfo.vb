' Holds one read-only sales source row with its id, code, description and active flag, loaded from
' the current row of a data reader. The list class calls GetObject once for each row after
' advancing the reader. GetObject goes through the CSLA data portal, which runs Child_Fetch to
' copy the four columns into private fields. Only the getters expose those fields, so values stay
' as loaded.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data


Namespace ContactManagement


  <Serializable()>
  Public NotInheritable Class SalesSourceInfo : Inherits CalvefenReadOnlyBase(Of SalesSourceInfo)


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

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SalesSourceInfo

      Return DataPortal.FetchChild(Of SalesSourceInfo)(dr)

    End Function


    ''' <summary>
    ''' Reads the row the caller has already moved to and never calls Read itself; the SalesSourceId
    ''' column becomes Id.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

      _Id = edr.GetInteger("SalesSourceId")
      _Code = edr.GetString("Code")
      _Description = edr.GetString("Description")
      _Active = edr.GetBoolean("IsActive")

    End Sub


#End Region

  End Class

End Namespace
