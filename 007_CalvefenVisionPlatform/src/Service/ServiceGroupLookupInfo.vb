' Holds one service group row (id, code, description and active flag) as a read-only item for
' combo, checked-list and web lookups. Instances are built only through GetObject, which passes
' the reader's current row to the CSLA data portal child fetch, and Child_Fetch then copies the
' four columns into private fields. GetObject never advances the reader, so the caller must
' position it on a row first, as ServiceGroupLookupInfoList does once per Read.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service


  <Serializable()> _
  Public NotInheritable Class ServiceGroupLookupInfo
    Inherits CalvefenReadOnlyBase(Of ServiceGroupLookupInfo)
    Implements ILookupInfo, IComboCheckedList, IWebLookupInfo

#Region " Server-Side Code "

    Private _Id As Integer
    Private _code As String
    Private _description As String
    Private _isActive As Boolean

#End Region

#Region " Business Properties "

    Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, IComboCheckedList.Id, IWebLookupInfo.Id
      Get
        Return _Id
      End Get
    End Property

    ''' <summary>
    ''' The property is named IsActive but satisfies the interfaces' Active member, so callers
    ''' through those interfaces see Active.
    ''' </summary>
    Public ReadOnly Property IsActive() As Boolean Implements IComboCheckedList.Active, IWebLookupInfo.Active
      Get
        Return _isActive
      End Get
    End Property
    Public ReadOnly Property Code() As String Implements ILookupInfo.Code, IComboCheckedList.Code, IWebLookupInfo.Code
      Get
        Return _code
      End Get
    End Property

    Public ReadOnly Property Description() As String Implements ILookupInfo.Description, IComboCheckedList.Description, IWebLookupInfo.Description
      Get
        Return _description
      End Get
    End Property
#End Region


#Region " Factory Methods "

    Private Sub New()
      ' require use of factory methods
    End Sub

    ''' <summary>
    ''' Friend, so only code in this assembly, such as the list fetch, can create items; each call
    ''' reads exactly the current row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ServiceGroupLookupInfo
      Return DataPortal.FetchChild(Of ServiceGroupLookupInfo)(dr)

    End Function
#End Region

#Region " Data Access "


    ''' <summary>
    ''' Each column read here must appear in the SELECT of ServiceGroupLookupInfoList, which selects
    ''' exactly these four.
    ''' </summary>
    Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
      With dr
        _Id = .GetInteger("ServiceGroupId")
        _code = .GetString("Code")
        _description = .GetString("Description")
        _isActive = .GetBoolean("IsActive")

      End With
    End Sub
#End Region


  End Class


End Namespace
