' Holds the editable child collection of locations for one structured product, loaded through the
' CSLA data portal. A new list starts with one entry for each active location from
' LocationLookupinfoList. An existing list is read from the [ic].[StructuredProductLocation] rows
' for the product id. Items added through data binding take the parent's last cost, and removal is
' refused for items whose CanRemove is false.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory

  <Serializable()>
  Public NotInheritable Class StructuredProductLocationList
    Inherits CalvefenBusinessListBase(Of StructuredProductLocationList, StructuredProductLocation)

#Region " Properties "

    ''' <summary>
    ''' Nothing when the list's Parent is not a StructuredProduct, so AddNewCore depends on the list
    ''' being attached to one.
    ''' </summary>
    Friend ReadOnly Property RootParent() As StructuredProduct
      Get
        Return TryCast(Me.Parent, StructuredProduct)
      End Get
    End Property
#End Region


#Region " Methods "
    ''' <summary>
    ''' Called by data binding for a new row: the child is created via the data portal, seeded from
    ''' the parent, appended, then handed back to the binder.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
      Dim item As StructuredProductLocation = Csla.DataPortal.CreateChild(Of StructuredProductLocation)()

      'Update costing with last known value for display only
      item.UpdateLastPurchaseCost(RootParent.LastCost)

      Me.Add(item)
      Return item
    End Function

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
      ' CanRemove is checked only for an index below Count; an index at or past Count goes
      ' straight to the base class, which raises its own error.
      If Me.Count > index AndAlso Not Me(index).CanRemove Then
        Throw New InvalidOperationException("This location cannot be removed as it has been used for the products of this structured product")
      Else
        MyBase.RemoveItem(index)
      End If

    End Sub
#End Region

#Region " Criteria "

#End Region ' Criteria

#Region " Factory Methods "

    Private Sub New()
        ' require use of factory methods
    End Sub

    Friend Shared Function GetList(structuredProductId As Integer) As StructuredProductLocationList
      Return DataPortal.FetchChild(Of StructuredProductLocationList)(structuredProductId)
    End Function

    Friend Shared Function NewList() As StructuredProductLocationList
      Return DataPortal.CreateChild(Of StructuredProductLocationList)()
    End Function


    ''' <summary>
    ''' For example, with three company locations of which two are active, a new list starts with
    ''' two items, each carrying only its LocationId, before the base creation logic runs.
    ''' </summary>
    Private Overloads Sub Child_Create()
      ' Adding all active locations that are part of the company
      For Each lookupLocation In LocationLookupinfoList.GetList().Where(Function(obj) obj.Active)
        Dim stockcodeLocation = StructuredProductLocation.NewObject()
        stockcodeLocation.LocationId = lookupLocation.Id
        Me.Add(stockcodeLocation)
      Next
      MyBase.Child_Create()
    End Sub

    Private Overloads Sub Child_Fetch(ByVal structuredProductId As Integer)
      Using mgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlCommand = mgr.Connection.CreateCommand()
          cmd.CommandType = CommandType.Text
          ' Table and column names are fixed literals and the product id travels as a SQL
          ' parameter; each matching row becomes one child.
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @StructuredProductId", "[ic].[StructuredProductLocation]", "StructuredProductId")
          cmd.Parameters.AddWithValue("@StructuredProductId", structuredProductId)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
            While dr.Read()
              Me.Add(StructuredProductLocation.GetObject(dr))
            End While
          End Using
        End Using
      End Using
    End Sub

#End Region

  End Class

End Namespace
