' Holds a fixed asset's editable depreciation books as a child list. GetList either creates a new
' list seeded with the company book or fetches existing rows through a stored procedure, turning
' each row into a child book. Removal is refused for books that report they cannot be removed, and
' saving passes the parent fixed asset's id to the base update.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla.Data
Imports System.Data.SqlClient

Namespace FixedAssets

  ''' <summary>
  ''' Represents the fixed asset entity's child list of depreciation books
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class FixedAssetDepreciationBookList
    Inherits CalvefenBusinessListBase(Of FixedAssetDepreciationBookList, FixedAssetDepreciationBook)

#Region " Properities "
    ''' <summary>
    ''' Gets a reference to the root parent
    ''' </summary>    
    Friend ReadOnly Property RootParent() As FixedAsset
      Get
        Return TryCast(Me.Parent, FixedAsset)
      End Get
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Rows added through data binding are built by FixedAssetDepreciationBook.GetObject and added
    ''' to the list before being returned.
    ''' </summary>
    Protected Overloads Overrides Function AddNewCore() As Object
      Dim result = FixedAssetDepreciationBook.GetObject()
      Me.Add(result)

      Return result
    End Function

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
      ' The Count check lets an out-of-range index fall through to the base removal, so only an
      ' existing book with CanRemove False is rejected here.
      If Me.Count > index AndAlso Me.Item(index).CanRemove = False Then
        Throw New InvalidOperationException("This depreciation book cannot be removed as it has been used for this fixed asset")
      End If

      MyBase.RemoveItem(index)
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As FixedAssetDepreciationBook)
      MyBase.InsertItem(index, item)

    End Sub

    Private Sub New()
      ' Do nothing
    End Sub

#End Region

#Region " Data Access "

    Friend Overloads Shared Function GetList(ByVal FixedAssetId As Integer) As FixedAssetDepreciationBookList
      ' An id below 1, such as 0 for an asset not yet saved, has no stored rows, so a new list is
      ' created instead of queried.
      If FixedAssetId < 1 Then
        Return DataPortal.CreateChild(Of FixedAssetDepreciationBookList)()
      Else
        Return DataPortal.FetchChild(Of FixedAssetDepreciationBookList)(New Object() {FixedAssetId})
      End If

    End Function

    Private Overloads Sub Child_Create()
      MyBase.Child_Create()

      ' A newly created list starts with one company book rather than being empty.
      Me.Add(FixedAssetDepreciationBook.NewCompanyBook())
    End Sub

    Private Overloads Sub Child_Fetch(ByVal FixedAssetId As Integer)

      Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using command = mgr.Connection.CreateCommand
          command.CommandType = CommandType.StoredProcedure
          command.CommandText = "[fa].[getFixedAssetDepreciationBooks]"
          command.Parameters.AddWithValue("@FixedAssetId", FixedAssetId)

          Using reader As New ExtendedSafeDataReader(command.ExecuteReader)
            While reader.Read
              Me.Add(FixedAssetDepreciationBook.GetObject(reader))
            End While
          End Using
        End Using
      End Using

    End Sub

    Protected Overrides Sub Child_Update(ParamArray parameters() As Object)
      ' The incoming parameters are ignored, and the root parent's id is passed instead so each
      ' child book is saved under its fixed asset.
      MyBase.Child_Update(Me.RootParent.Id)
    End Sub

#End Region

  End Class

End Namespace
