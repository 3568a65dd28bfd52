Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data

Namespace RENBEVIK

  ''' <summary>
  ''' <para>Contains the store related segment values used for RENBEVIK import and export process lookups.  Imports will check 
  ''' for codes that are not in the EG file but are in this file also, if the segment value supplied is not in the general ledger 
  ''' the check is performed in this table at the segment level to see if there is a more globally named code (for all codes not 
  ''' used in this store.)</para>
  ''' <para>Only the highest segment level (2) segment value is stored in a store row.</para>
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class StoreMapInfo
    Inherits ReadOnlyBase(Of StoreMapInfo)


#Region " Business Methods "


    Private _Id As Integer
    Public ReadOnly Property Id As Integer
      Get
        Return Me._Id
      End Get
    End Property

    Private _LicenseeNumber As String
    Public ReadOnly Property LicenseeNumber As String
      Get
        Return Me._LicenseeNumber
      End Get
    End Property

    Private _StoreNumber As String
    Public ReadOnly Property StoreNumber As String
      Get
        Return Me._StoreNumber
      End Get
    End Property

    Private _Segment2 As Integer
    Public ReadOnly Property Segment2 As Integer
      Get
        Return Me._Segment2
      End Get
    End Property

    Private _Segment3 As Integer
    Public ReadOnly Property Segment3 As Integer
      Get
        Return Me._Segment3
      End Get
    End Property

    Private _Segment4 As Integer
    Public ReadOnly Property Segment4 As Integer
      Get
        Return Me._Segment4
      End Get
    End Property

    Private _Segment5 As Integer
    Public ReadOnly Property Segment5 As Integer
      Get
        Return Me._Segment5
      End Get
    End Property


    Private _BankAccount As GeneralLedger.AccountDetailInfo
    Public ReadOnly Property BankAccount As GeneralLedger.AccountDetailInfo
      Get
        Return Me._BankAccount
      End Get
    End Property

    Private _EFTAccount As GeneralLedger.AccountDetailInfo
    Public ReadOnly Property EFTAccount As GeneralLedger.AccountDetailInfo
      Get
        Return Me._EFTAccount
      End Get
    End Property

    Private _BagControlAccount As GeneralLedger.AccountDetailInfo
    Public ReadOnly Property BagControlAccount As GeneralLedger.AccountDetailInfo
      Get
        Return Me._BagControlAccount
      End Get
    End Property

    Private _LabourControlAccount As GeneralLedger.AccountDetailInfo
    Public ReadOnly Property LabourControlAccount As GeneralLedger.AccountDetailInfo
      Get
        Return Me._LabourControlAccount
      End Get
    End Property

    Private _PettyCashControlAccount As GeneralLedger.AccountDetailInfo
    Public ReadOnly Property PettyCashControlAccount As GeneralLedger.AccountDetailInfo
      Get
        Return Me._PettyCashControlAccount
      End Get
    End Property

    Private _AccountMaps As AccountMapInfo
    Public ReadOnly Property AccountMaps As AccountMapInfo
      Get
        Return Me._AccountMaps
      End Get
    End Property

#End Region

#Region " Private methods "

    Private Sub New()
      'Prevents instantiation
    End Sub

#End Region

#Region " Fetch/Criteria "

  ''' <summary>
  ''' Builds one store from the reader's current row; the caller must already have called Read.
  ''' </summary>
  Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As StoreMapInfo
    Return DataPortal.FetchChild(Of StoreMapInfo)(dr)
  End Function

    ''' <summary>
    ''' Reads only the current row and never advances the reader, so the owning list controls
    ''' iteration.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      With edr
        Me._Id = .GetInteger("StoreMapId")
        Me._LicenseeNumber = .GetString("LicenseeNumber")
        Me._StoreNumber = .GetString("StoreNumber")
        Me._Segment2 = .GetInteger("SegmentId2")
        Me._Segment3 = .GetInteger("SegmentId3")
        Me._Segment4 = .GetInteger("SegmentId4")
        Me._Segment5 = .GetInteger("SegmentId5")
        ' Each of these five account lookups runs for every store row, so loading N stores makes
        ' 5N lookup calls.
        Me._BankAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("BankAccountId"))
        Me._EFTAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("EFTAccountId"))
        Me._BagControlAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("BagControlAccountId"))
        Me._LabourControlAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("LabourControlAccountId"))
        Me._PettyCashControlAccount = GeneralLedger.AccountDetailInfo.GetObject(.GetInteger("PettyCashControlAccountId"))

        ' Kept last because it is passed this object while it is still being filled; every
        ' column-backed field is already set when it runs.
        Me._AccountMaps = AccountMapInfo.GetObject(Me)

      End With
    End Sub

#End Region

End Class


''' <summary>
''' Contains a list of store segment store records
''' </summary>
<Serializable()> _
Public NotInheritable Class StoreMapInfoList
  Inherits ReadOnlyListBase(Of StoreMapInfoList, StoreMapInfo)
  
  ''' <summary>
  ''' Allows direct access to a store record via a passed site number
  ''' </summary>
  ''' <param name="StoreNo">Site number to get a store record for</param>
  Friend Function Store(ByVal StoreNo As String) As StoreMapInfo
    ' The match is an exact string comparison with no trimming or case folding, so " 12" does not
    ' find "12". First throws InvalidOperationException when no store matches, and returns the
    ' earliest row when several do.
    Return (From obj In Me Where obj.StoreNumber = StoreNo).First
  End Function

  Friend Shared Function GetList() As StoreMapInfoList
    Return DataPortal.FetchChild(Of StoreMapInfoList)()
  End Function

  Private Shadows Sub Child_Fetch()
    ' The list is unlocked and change events are silenced only while rows are added, so bound
    ' controls are not notified once per row; both are restored after loading.
    Me.IsReadOnly = False
    Me.RaiseListChangedEvents = False

    Using CommandMgr As ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

      Using Cmd As SqlCommand = CommandMgr.Connection.CreateCommand
        With Cmd
          .CommandType = CommandType.Text
          ' Reads every row, including admin rows, unlike StoreExportList, which filters them out.
          .CommandText = String.Format("SELECT * FROM {0}", "[renbevik].[StoreMap]")
        End With

        Using EDR As New ExtendedSafeDataReader(Cmd.ExecuteReader)
          While EDR.Read
            Me.Add(StoreMapInfo.GetObject(EDR))
          End While
        End Using
      End Using
    End Using

    Me.IsReadOnly = True
    Me.RaiseListChangedEvents = True
  End Sub


  Private Sub New()
    'Prevents Public instantiation
  End Sub

End Class

End Namespace
