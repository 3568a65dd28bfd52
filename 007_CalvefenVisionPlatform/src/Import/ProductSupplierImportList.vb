' Fetch builds the import list from file rows. It loads the product, supplier and unit-of-measure
' lookups once and resolves each row's product and supplier codes against them. It then fetches or
' creates the matching product-supplier record and copies each selected mapped column onto it.
' Mapping failures are recorded in the item's InvalidValues instead of stopping the import. Rows
' are processed in parallel, and list-change events are switched off until all rows are done.
Imports System.Threading.Tasks
Imports Csla
Imports Csla.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory

Namespace Import

  Public Class ProductSupplierImportList : Inherits CalvefenBusinessListBase(Of ProductSupplierImportList, ProductSupplierImport)


#Region " Data Access "

    Private Sub DataPortal_Fetch(criteria As ImportBase.Criteria)

      RaiseListChangedEvents = False

      ' Mappings for ProductCode, SupplierCode and UnitOfMeasureCode must all exist, since First
      ' throws when none matches.
      Dim skuColumn = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("ProductCode")).FileColumn
      Dim supplierColumn = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("SupplierCode")).FileColumn
      Dim unitOfMeasureColumn = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("UnitOfMeasureCode")).FileColumn

      ' Loaded once before the loop and then only read by all parallel workers.
      Dim products = ProductLookupInfoList.GetList()
      Dim suppliers = SupplierLookupInfoList.GetList()
      Dim unitOfMesaures = UnitOfMeasureInfoList.GetList()

      Parallel.ForEach(criteria.Data.AsEnumerable(),
                       New ParallelOptions With {.MaxDegreeOfParallelism = DefaultManager.GetManager().CM.MaxParallelDup},
                          Sub(item)

                            'retrieve the sku 
                            Dim productCode = Convert.ToString(item(skuColumn))
                            Dim supplierCode = Convert.ToString(item(supplierColumn))

                            ' Rows missing either key are dropped with no invalid-value entry.
                            If String.IsNullOrWhiteSpace(productCode) OrElse
                               String.IsNullOrWhiteSpace(supplierCode) Then Return


                            ' Codes must match exactly, so a code with other casing or padding
                            ' finds nothing and the row is skipped.
                            Dim supplier = suppliers.FirstOrDefault(Function(o) o.Code = supplierCode)
                            Dim product = products.FirstOrDefault(Function(o) o.Code = productCode)

                            If product Is Nothing OrElse supplier Is Nothing Then Return

                            ' A new record may be created only when the import is not update-only.
                            Dim newItem = ProductSupplierImport.GetSupplier(product.Id, supplier.Id, Not criteria.UpdateOnly)

                            ' In update-only mode a pair that does not already exist is skipped
                            ' and never added to the list.
                            If criteria.UpdateOnly And newItem.Id <= 0 Then Return

                            If criteria.UpdateOnly And newItem.IsNew Then Return


                            ' Passed to MapValue and SetValue so their errors land in this item's
                            ' InvalidValues.
                            Dim addInvalidValue As Action(Of String, String) = AddressOf newItem.InvalidValues.Add

                            ' Added before any field is set, so the item stays in the list even if
                            ' every later mapping fails.
                            AddAsync(newItem)

                            'Iterate list of selected mapping's and insert into business object
                            For Each mapping In criteria.Mappings.SelectedMappings

                              If Not String.IsNullOrWhiteSpace(mapping.FileColumn) AndAlso item(mapping.FileColumn) IsNot Nothing Then

                                ' The key columns were already used for the lookup and are not set
                                ' again.
                                If mapping.FileColumn.Equals(skuColumn) Or mapping.FileColumn.Equals(supplierColumn) Then
                                  Continue For
                                End If


                                Dim value = Convert.ToString(item(mapping.FileColumn))
                                Dim oldValue = value
                                Try
                                  Select Case mapping.ImportClassProperty.ToFieldName
                                    Case "UnitOfMeasureCode"
                                      'Do a lookup of the corresponding UnitOfMeasure.
                                      value = ImportBase.MapValue(Of UnitOfMeasureInfo)(unitOfMesaures, value, addInvalidValue, mapping.ImportClassProperty)
                                      ' An empty lookup result leaves the field unset and moves on
                                      ' to the next mapping.
                                      If String.IsNullOrWhiteSpace(value) Then Continue For
                                  End Select

                                  ' oldValue keeps the raw file text, so for a unit of measure
                                  ' SetValue gets both the mapped value and what the file held.
                                  mapping.SetValue(newItem, value, oldValue, addInvalidValue, mapping.ImportClassProperty)

                                Catch ex As System.Exception
                                  ' An exception is stored against the property, so one bad cell
                                  ' does not stop the row or the import.
                                  newItem.InvalidValues.Add(mapping.ImportClassProperty, ex.Message)
                                End Try
                              End If
                            Next

                          End Sub)

      ' Switched back on only after Parallel.ForEach returns, that is, after every row has been
      ' processed.
      RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

End Namespace
