Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Security
Imports Csla
Imports Csla.Data

Namespace RENBEVIK

  ''' <summary>
  ''' <para>Contains the store related segment values in a lookup format used for RENBEVIK import and export process
  ''' purposes.  Codes in imports of this data will be checked initially at the segment level.  Every segment code is
  ''' stored per device site as the segment code is global throughout the system there may or may not be true 
  ''' differentiation per device site.</para>
  ''' <para>Realise that the segment numbers for the renbevik stores are truncated to 5 characters, therefore the device location
  ''' named code (segment code) will also be truncated accordingly.</para>
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class StoreMapLookupInfo
    Inherits CalvefenReadOnlyBase(Of StoreMapLookupInfo)
    Implements IComboCheckedList

#Region " Properties "

    Private _Id As Integer
    Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
      Get
        Return Me._Id
      End Get
    End Property

    Private _StoreNumber As String
    Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
      Get
        Return Me._StoreNumber
      End Get
    End Property

    Private _StoreName As String
    Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
      Get
        Return Me._StoreName
      End Get
    End Property

    Private _Active As Boolean
    Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
      Get
        ' Always reports True whatever was read, so every store is offered as selectable.
        Return True
      End Get
    End Property

#End Region

#Region " Constructors "

    Private Sub New()
      'prevents direct instantiation this way
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Builds one lookup item from the reader's current row; the caller advances the reader.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As StoreMapLookupInfo

      Return DataPortal.FetchChild(Of StoreMapLookupInfo)(dr)

    End Function

    Private Overloads Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

      With dr
        ' Because of the outer join, these columns come from a null store-map side for a segment
        ' with no store row; such segments still produce an item.
        Me._Id = .GetInteger("StoreMapId")
        Me._StoreNumber = .GetString("StoreNumber")
        Me._StoreName = .GetString("SegmentDescription")
        Me._Active = True 'not active check needed here
      End With

    End Sub

#End Region

  End Class


  <Serializable()> _
  Public NotInheritable Class StoreMapLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of StoreMapLookupInfoList, StoreMapLookupInfo)

    Private Sub New()
      'prevents direct instantiation this way
    End Sub

#Region " Data access "

    Private Overloads Sub DataPortal_Fetch()

      Me.IsReadOnly = False
      Me.RaiseListChangedEvents = False

      Using CommandMgr As ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

        Using Cmd As SqlCommand = CommandMgr.Connection.CreateCommand
          With Cmd
            .CommandType = CommandType.Text
            ' Lists every level 2 segment joined to the stores whose SegmentId2 points at it. An
            ' unmapped segment appears once with no store, and a segment used by two stores
            ' appears twice. Level 2 is used because store rows hold only the highest-level
            ' segment.
            .CommandText = String.Format("SELECT {0}, {1}, {2} " & vbCrLf & _
                                          "                              FROM {3} AS SG LEFT OUTER JOIN {4} AS SM ON SM.{5} = SG.{6}" & vbCrLf & _
                                          "                              WHERE SG.{7} = 2", _
                              "StoreMapId", "StoreNumber", "SegmentDescription", _
                              "[gl].[Segment]", "[renbevik].[StoreMap]", "SegmentId2", "SegmentId", _
                              "SegmentLevelId")
          End With
          Using EDR As New ExtendedSafeDataReader(Cmd.ExecuteReader)
            While EDR.Read
              Me.Add(StoreMapLookupInfo.GetObject(EDR))
            End While
          End Using
        End Using
      End Using

      Me.IsReadOnly = True
      Me.RaiseListChangedEvents = True
    End Sub

    ''' <summary>
    ''' The date criterion is ignored; the result is identical to the fetch without criteria.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of StoreMapLookupInfoList, Date?))
      'Override so that the calling code (ie: GridSearchControl can supply an active date flexibility as well) here 
      'although the search control passes the date along the overloaded call to list by code etc.
      'it is never used
      Me.DataPortal_Fetch()
    End Sub


#End Region

  End Class

End Namespace
