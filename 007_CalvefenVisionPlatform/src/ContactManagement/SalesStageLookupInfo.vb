' Holds one sales stage row for lookups and exposes id, code and description through both
' ILookupInfo and IWebLookupInfo, so callers of either interface see the same values. The lookup
' list calls GetObject once per reader row. The CSLA data portal then runs Child_Fetch, which
' copies the current row's columns into private fields that have no setters.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data


Namespace ContactManagement


  <Serializable()>
  Public NotInheritable Class SalesStageLookupInfo : Inherits CalvefenReadOnlyBase(Of SalesStageLookupInfo) : Implements ILookupInfo, IWebLookupInfo


#Region " Business Methods "

    Private _Id As Integer
    Private _Code As String
    Private _Description As String
    Private _Active As Boolean


    Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id, IWebLookupInfo.Id
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property Code As String Implements ILookupInfo.Code, IWebLookupInfo.Code
      Get
        Return _Code
      End Get
    End Property


    Public ReadOnly Property Description As String Implements ILookupInfo.Description, IWebLookupInfo.Description
      Get
        Return _Description
      End Get
    End Property


    ''' <summary>
    ''' Only IWebLookupInfo maps the active flag; Id, Code and Description are shared by both
    ''' interfaces.
    ''' </summary>
    Public ReadOnly Property Active As Boolean Implements IWebLookupInfo.Active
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

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SalesStageLookupInfo

      Return DataPortal.FetchChild(Of SalesStageLookupInfo)(dr)

    End Function


    ''' <summary>
    ''' Expects the caller to have positioned the reader on a row already; the SalesStageId column
    ''' feeds Id.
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
