' Holds the supplier rows of one product as a read-only child list, loaded through the CSLA data
' portal by GetList, which runs Child_Fetch to select every [ic].[ProductSupplier] row with the
' given product id and turn each one into a ProductSupplierDetailInfo. GetSupplierPartNumber then
' searches the loaded items in memory.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory

  <Serializable()> Public NotInheritable Class ProductSupplierDetailInfoList
        Inherits CalvefenReadOnlyListBase(Of ProductSupplierDetailInfoList, ProductSupplierDetailInfo)

#Region " Factory Methods "

    Friend Shared Function GetList(ByVal ProductId As Integer) As ProductSupplierDetailInfoList
      Return DataPortal.FetchChild(Of ProductSupplierDetailInfoList)(ProductId)
    End Function

#End Region

    Public Function GetSupplierPartNumber(ByVal SupplierId As Integer) As String
      ' Takes the first item whose supplier id matches, so later entries for the same supplier are
      ' ignored; with no match it returns String.Empty rather than Nothing.
      Dim Supplier = Me.FirstOrDefault(Function(obj) obj.Supplier.Id = SupplierId)
      If Supplier Is Nothing Then
        Return String.Empty
      Else
        Return Supplier.Code
      End If
    End Function


#Region " Data Methods "

    Private Sub Child_Fetch(ByVal ProductId As Integer)

      ' The list is unlocked only while rows are added, and change events are muted so the bulk
      ' load raises no per-item notifications; both are restored after the reader closes.
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = CM.Connection.CreateCommand
          With cmd
            .CommandType = CommandType.Text
            .CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductId",
                                          "[ic].[ProductSupplier]",
                                          "ProductId")
            .Parameters.AddWithValue("@ProductId", ProductId)
            Using dr As New Core.Data.ExtendedSafeDataReader(.ExecuteReader)
              While dr.Read()
                Me.Add(ProductSupplierDetailInfo.GetObject(dr))
              End While
            End Using
          End With
        End Using
      End Using

      IsReadOnly = True
      RaiseListChangedEvents = True

    End Sub

#End Region

  End Class

End Namespace
