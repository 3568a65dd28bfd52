' Holds one segment level (id, name, mask and required flag) in plain fields that are never
' changed after creation. The list fetch creates most instances by passing its reader, positioned
' on a row, through DataPortal.FetchChild into Child_Fetch. GetAllObject instead builds a
' placeholder entry directly, without touching the database.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Component
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger
<Serializable()> _
Public NotInheritable Class SegmentLevelLookupInfo
    Inherits CalvefenReadOnlyBase(Of SegmentLevelLookupInfo)


    ''' <summary>
    ''' These fields are set only by Child_Fetch or by the private four-argument constructor.
    ''' </summary>
    Private _Id As Integer
    Private _SegmentName As String
    Private _SegmentMask As String
    Private _SegmentRequired As Boolean

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return _Id
        End Get
    End Property

    Public ReadOnly Property SegmentName() As String
        Get
            Return _SegmentName
        End Get
    End Property
    Public ReadOnly Property SegmentMask() As String
        Get
            Return _SegmentMask
        End Get
    End Property
    Public ReadOnly Property SegmentRequired() As Boolean
        Get
            Return _SegmentRequired
        End Get
    End Property


#Region " Constructor "

    Private Sub New()

    End Sub

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SegmentLevelLookupInfo
        ' The reader must already be on a row; FetchChild hands the same reader to Child_Fetch,
        ' which CSLA picks by argument type.
        Return DataPortal.FetchChild(Of SegmentLevelLookupInfo)(dr)

    End Function

    Public Shared Function GetAllObject() As SegmentLevelLookupInfo
        ' This placeholder has id -1 and mask "0" and is not read from the database, so the list
        ' fetch never includes it.
        Return (New SegmentLevelLookupInfo(-1, "All Segment Levels", "0", False))
    End Function

    Private Sub New(ByVal id As Integer, ByVal SegmentName As String, ByVal SegmentMask As String, ByVal Segmentrequired As Boolean)
        _Id = id
        _SegmentName = SegmentName
        _SegmentMask = SegmentMask
        _SegmentRequired = Segmentrequired
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reads only the current row and does not advance the reader; the caller controls iteration.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            Me._Id = .GetInteger("SegmentLevelId")
            Me._SegmentName = .GetString("SegmentName")
            Me._SegmentMask = .GetString("SegmentMask")
            Me._SegmentRequired = .GetBoolean("SegmentRequired")
        End With
    End Sub

#End Region

End Class


End Namespace
