' Lightweight read-only item for one asset condition row, built only by a list that holds an open
' reader. The Friend GetObject passes the reader to the data portal child fetch. Child_Fetch then
' copies four columns from the reader's current row into plain fields.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace FixedAssets

  <Serializable()> _
  Public NotInheritable Class AssetConditionInfo
    Inherits CalvefenReadOnlyBase(Of AssetConditionInfo)

#Region " Business Methods "

    Public Overrides ReadOnly Property Id As Integer
      Get
        Return _Id
      End Get
    End Property
    Private _Id As Integer

    Public Overloads ReadOnly Property Code() As String
      Get
        Return _code
      End Get
    End Property
    Private _code As String

    Public ReadOnly Property Description() As String
      Get
        Return _description
      End Get
    End Property
    Private _description As String

    Public ReadOnly Property Active() As Boolean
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

    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As AssetConditionInfo
      Return DataPortal.FetchChild(Of AssetConditionInfo)(dr)
    End Function
#End Region

#Region " Data Access "

    ''' <summary>
    ''' The reader must already be positioned on a row, because this method never calls Read. The
    ''' IsActive column feeds Active.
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
