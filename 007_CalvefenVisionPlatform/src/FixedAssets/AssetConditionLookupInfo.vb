' Read-only lookup item with the same row-to-field mapping as AssetConditionInfo. It implements
' ILookupInfo and IWebLookupInfo so it can be used where those lookup interfaces are expected. Id,
' Code and Description serve both interfaces, and Active serves only IWebLookupInfo. Items are
' built only through the Friend GetObject, from the reader owned by AssetConditionLookupInfoList.
Imports Csla
Imports System.Text
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Security

Namespace FixedAssets

  <Serializable()> _
  Public NotInheritable Class AssetConditionLookupInfo
    Inherits CalvefenReadOnlyBase(Of AssetConditionLookupInfo)
    Implements ILookupInfo, Core.IWebLookupInfo

#Region " Business Methods "

    Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id, Core.IWebLookupInfo.Id
      Get
        Return _Id
      End Get
    End Property
    Private _Id As Integer

    Public Overloads ReadOnly Property Code() As String Implements ILookupInfo.Code, Core.IWebLookupInfo.Code
      Get
        Return _code
      End Get
    End Property
    Private _code As String

    Public ReadOnly Property Description() As String Implements ILookupInfo.Description, Core.IWebLookupInfo.Description
      Get
        Return _description
      End Get
    End Property
    Private _description As String

    Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
      Get
        Return _active
      End Get
    End Property
    Private _active As Boolean

#End Region

#Region " Factory Methods "

    Private Sub New()
      '' prevent direct creation
    End Sub

    ''' <summary>
    ''' Hands the reader to the data portal child fetch, which runs Child_Fetch on a new instance.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As AssetConditionLookupInfo

      Return DataPortal.FetchChild(Of AssetConditionLookupInfo)(dr)

    End Function
#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reads the reader's current row without advancing it. The caller's loop moves to the next
    ''' row.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)

      With edr
        _Id = .GetInteger("AssetConditionId")
        _code = .GetString("Code")
        _description = .GetString("Description")
        _active = .GetBoolean("IsActive")
      End With


    End Sub

#End Region

  End Class

End Namespace
