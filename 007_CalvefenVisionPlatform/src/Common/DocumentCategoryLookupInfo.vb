' Represents one document category row in the shape IWebLookupInfo expects: id, code, description
' and active flag, each stored in a plain field. Instances come only from GetObject. GetObject
' routes a reader already positioned on a row through the data portal's child fetch to
' Child_Fetch.
Imports Calvefen.Vision.Platform.Core

Namespace Common

  <Serializable()> _
  Public NotInheritable Class DocumentCategoryLookupInfo
    Inherits Core.CalvefenReadOnlyBase(Of DocumentCategoryLookupInfo)
    Implements Core.IWebLookupInfo

#Region "Properties "

    Private _Id As Integer
    Public Overloads Overrides ReadOnly Property Id() As Integer Implements Core.IWebLookupInfo.Id
      Get
        Return _Id
      End Get
    End Property

    Private _code As String
    Public ReadOnly Property Code() As String Implements Core.IWebLookupInfo.Code
      Get
        Return _code
      End Get
    End Property

    Private _description As String
    Public ReadOnly Property Description() As String Implements Core.IWebLookupInfo.Description
      Get
        Return _description
      End Get
    End Property

    Private _active As Boolean
    Public ReadOnly Property Active() As Boolean Implements Core.IWebLookupInfo.Active
      Get
        Return _active
      End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Private, so the data portal is the only way to build one.
    ''' </summary>
    Private Sub New()
      'Prevents direct creation
    End Sub

#End Region

#Region "Methods "

    ''' <summary>
    ''' Friend, so only code inside this assembly can call it, and it must pass a reader already on
    ''' a row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As DocumentCategoryLookupInfo
      Return Csla.DataPortal.FetchChild(Of DocumentCategoryLookupInfo)(dr)
    End Function

#End Region

#Region "DataAccess - for the DataPortal"

    ''' <summary>
    ''' Loads Document Category from a datareader
    ''' </summary>
    ''' <param name="edr">Datareader</param>
    Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)

      With edr
        _Id = .GetInteger("DocumentCategoryId")
        _code = .GetString("Code")
        _description = .GetString("Description")
        ' The active flag is read from the IsActive column, as in the other document category
        ' types.
        _active = .GetBoolean("IsActive")
      End With

    End Sub

#End Region

  End Class
End Namespace
