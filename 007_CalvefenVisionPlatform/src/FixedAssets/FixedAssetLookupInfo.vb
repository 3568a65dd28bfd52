' Supplies a minimal read-only view of a fixed asset for lookups. Id, code and description serve
' both ILookupInfo and IWebLookupInfo, while Active is exposed only through IWebLookupInfo.
' GetObject reads the reader's current row through the data portal's Child_Fetch without advancing
' it, so the caller drives Read.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports data = Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.Extensions

Namespace FixedAssets

  <Serializable()> _
Public NotInheritable Class FixedAssetLookupInfo
    Inherits CalvefenReadOnlyBase(Of FixedAssetLookupInfo)
        Implements ILookupInfo
  Implements IWebLookupInfo

  #Region " Business Methods "

#Region " Properties "

    Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id, IWebLookupInfo.Id
  Public ReadOnly Property Code As String Implements ILookupInfo.Code, IWebLookupInfo.Code
  Public ReadOnly Property Description As String Implements ILookupInfo.Description, IWebLookupInfo.Description
  Public ReadOnly Property Active As Boolean Implements IWebLookupInfo.Active
  
#End Region

#End Region

#Region " Factory Methods "

    Private Sub New()

    End Sub

    Friend Shared Function GetObject(ByVal dr As data.ExtendedSafeDataReader) As FixedAssetLookupInfo

        Return DataPortal.FetchChild(Of FixedAssetLookupInfo)(dr)

    End Function


#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal edr As data.ExtendedSafeDataReader)

        With edr
            ' Only these four columns are read, into the auto-property backing fields; no lookup
            ' names or custom fields are loaded here, unlike FixedAssetInfo.
            _Id = .GetInteger("FixedAssetId")
            _Code = .GetString("Code")
            _Description = .GetString("Description")
            _Active = .GetBoolean("IsActive")
        End With


    End Sub

#End Region

End Class

End Namespace
