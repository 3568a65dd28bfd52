Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla.Data
Imports System.Data.SqlClient

Namespace FixedAssets
  ''' <summary>
  ''' Represents a read only list of the depreciation book details of a fixed asset
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class FixedAssetDepreciationBookDetailInfoList
    Inherits CalvefenReadOnlyListBase(Of FixedAssetDepreciationBookDetailInfoList, FixedAssetDepreciationBookDetailInfo)

#Region " Constructors "

    Public Sub New()
      ' Do nothing
    End Sub
#End Region

#Region " Business Methods "

    Public Function HasDepreciationBook(ByVal DepreciationBookId As Integer) As Boolean
      ' True when any detail's book id matches; an empty list always gives False.
      Return Me.Any(Function(obj) obj.DepreciationBook.Id = DepreciationBookId)
    End Function

    Public Function DepreciationBook(ByVal DepreciationBookId As Integer) As FixedAssetDepreciationBookDetailInfo
      ' Returns Nothing when no detail has this book id, and the first match if several do.
      Return Me.FirstOrDefault(Function(obj) obj.DepreciationBook.Id = DepreciationBookId)
    End Function
#End Region

#Region " Data Access "

    ''' <summary>
    ''' Retrieves read only list of depreciation book details for a fixed asset
    ''' </summary>
    ''' <param name="FixedAssetId">The parent fixed asset id</param>
    Friend Overloads Shared Function GetList(ByVal FixedAssetId As Integer) As FixedAssetDepreciationBookDetailInfoList
      ' Runs Child_Fetch below as a child load, within the parent's data access.
      Return DataPortal.FetchChild(Of FixedAssetDepreciationBookDetailInfoList)(New Object() {FixedAssetId})
    End Function

    ''' <summary>
    ''' Fetches the depreciation book details of a fixed asset
    ''' </summary>
    ''' <param name="FixedAssetId">The parent fixed asset id</param>
    Private Overloads Sub Child_Fetch(ByVal FixedAssetId As Integer)
      ' Loading adds items, so the list is made writable and change events are held back until
      ' every row is read.
      Me.IsReadOnly = False
      Me.RaiseListChangedEvents = False

      Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using command = mgr.Connection.CreateCommand
          command.CommandType = CommandType.StoredProcedure
          command.CommandText = "[fa].[getFixedAssetDepreciationBooks]"
          command.Parameters.AddWithValue("@FixedAssetId", FixedAssetId)

          Using reader As New ExtendedSafeDataReader(command.ExecuteReader)
            While reader.Read()
              Me.Add(FixedAssetDepreciationBookDetailInfo.GetObject(reader))
            End While
          End Using
        End Using
      End Using

      ' Restores read-only and change events only after all rows are added.
      Me.IsReadOnly = True
      Me.RaiseListChangedEvents = True
    End Sub

#End Region


  End Class
End Namespace
