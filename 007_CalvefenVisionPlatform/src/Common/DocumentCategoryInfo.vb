' Lightweight read-only view of one document category row, built while DocumentCategoryInfoList
' walks its reader. GetObject passes the reader to the data portal's child fetch. The child fetch
' creates the object and lets Child_Fetch copy four columns into plain fields; nothing here reads
' the database itself.
Imports Calvefen.Vision.Platform.Core

Namespace Common
  <Serializable()> _
  Public NotInheritable Class DocumentCategoryInfo
    Inherits Core.CalvefenReadOnlyBase(Of DocumentCategoryInfo)

#Region "Properties "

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

#End Region

#Region "Constructors"
    Private Sub New()
      'Required for CSLA
    End Sub
#End Region

#Region "Methods"

    ''' <summary>
    ''' Friend, so only code in this assembly, such as the list, can build items from a reader.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As DocumentCategoryInfo
      Return Csla.DataPortal.FetchChild(Of DocumentCategoryInfo)(dr)
    End Function

#End Region

#Region "DataAccess - for the DataPortal"

    ''' <summary>
    ''' Populates the current object from a datareader
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
      With edr
        _Id = .GetInteger("DocumentCategoryId")
        _Code = .GetString("Code")
        _Description = .GetString("Description")
        ' Active is read from the IsActive column.
        _Active = .GetBoolean("IsActive")
      End With
    End Sub
#End Region

  End Class
End Namespace
