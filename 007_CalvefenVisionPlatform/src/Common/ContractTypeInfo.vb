' Lightweight read-only contract type row, filled from a reader that another object has already
' positioned. ContractTypeInfoList calls GetObject for each row, and GetObject passes the reader
' to the data portal's FetchChild, which runs Child_Fetch to copy four columns into plain fields.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

  <Serializable()> _
  Public NotInheritable Class ContractTypeInfo
    Inherits CalvefenReadOnlyBase(Of ContractTypeInfo)

    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property

    Private _Code As String
    Public ReadOnly Property Code() As String
      Get
        Return _Code
      End Get
    End Property

    Private _Description As String
    Public ReadOnly Property Description() As String
      Get
        Return _Description
      End Get
    End Property

    Private _Active As Boolean
    Public ReadOnly Property Active() As Boolean
      Get
        Return _Active
      End Get
    End Property

    ''' <summary>
    ''' Business object constructor
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub New()
      'allows object creation
    End Sub

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ContractTypeInfo
      Return DataPortal.FetchChild(Of ContractTypeInfo)(dr)
    End Function

    ''' <summary>
    ''' Reads only the current row and never calls Read, so the calling list decides when the reader
    ''' advances.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      Dim dr As ExtendedSafeDataReader = edr

      _Id = dr.GetInteger("ContractTypeId")
      _Code = dr.GetString("Code")
      _Description = dr.GetString("Description")
      _Active = dr.GetBoolean("IsActive")

      ' Setting the local to Nothing only drops this reference. The reader stays open for the
      ' list's loop, and the list disposes of it.
      dr = Nothing
    End Sub

  End Class

End Namespace
