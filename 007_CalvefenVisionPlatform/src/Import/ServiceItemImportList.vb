' Builds a list of service item import objects from tabular import rows, one object per row, keyed
' by the value in the column mapped to the Code property. The fetch loads the lookup lists once
' and then processes rows in parallel. For each row it gets the item by code and adds it to the
' list. Each selected column is then translated through its matching lookup where one applies and
' written onto the item. Errors from lookups and setters are recorded in the item's InvalidValues
' rather than stopping the import.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.FixedAssets
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Extensions

Namespace Import
<Serializable>
Public Class ServiceItemImportList
    Inherits CalvefenBusinessListBase(Of ServiceItemImportList, ServiceItemImport)

    ''' <summary>
    ''' Private, so callers cannot construct the list directly; creation goes through this class's
    ''' own code or the data portal.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Server-Side Code"

#Region "DataPortal"

    ' Loads a list of ServiceItemImport objects from the import data.
    Private Sub DataPortal_Fetch(criteria As ImportBase.Criteria)

        ' Suppresses a ListChanged notification for every item that the parallel workers add;
        ' notifications are turned back on once the loop finishes.
        RaiseListChangedEvents = False

        ' A mapping for Code is required, because First throws when none exists; that column
        ' identifies each row's item.
        Dim validateColumn = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("Code")).FileColumn

        ' All lookups are loaded once, before the loop, and are only read by the workers. Sort
        ' codes are limited to those marked ServiceActive.
        Dim lookup = SortCodeLookupInfoList.GetList.Where(Function(o) o.ServiceActive).ToList
        Dim serviceGroups = ServiceGroupLookupInfoList.GetList
        Dim products = ProductLookupInfoList.GetList
        Dim fixedAssets = FixedAssetLookupInfoList.GetList
        Dim customers = CustomerLookupInfoList.GetList
        Dim serviceModels = Service.ServiceModelLookupInfoList.GetList

        ' Rows run concurrently, up to the configured limit, so the order in which items are added
        ' does not follow the row order.
        Parallel.ForEach(criteria.Data.AsEnumerable,
                         New ParallelOptions() With {
                         .MaxDegreeOfParallelism = DefaultManager.GetManager.CM.MaxParallelDup
                            },
                         Sub(item)
                             Dim id As String = Convert.ToString(item(validateColumn))
                             ' A row with a blank code produces no item at all.
                             If String.IsNullOrWhiteSpace(id) Then Exit Sub

                             Dim obj = ServiceItemImport.GetServiceItem(id)

                             ' In update-only mode, an Id of zero or less means the item does not
                             ' yet exist, so the row is skipped and no new item is added.
                             If criteria.UpdateOnly And obj.Id <= 0 Then Exit Sub

                             ' Bound to this row's item, so lookup and setter errors are recorded
                             ' against the right object.
                             Dim Add As Action(Of String, String) = AddressOf obj.InvalidValues.Add
                             Me.AddAsync(obj)

                             For Each mapping As ImportColumnMapping In criteria.Mappings.SelectedMappings
                                 If String.IsNullOrWhiteSpace(mapping.FileColumn) Then Continue For
                                 If item(mapping.FileColumn) Is Nothing Then Continue For
                                 ' Empty or unset columns are skipped, and so is the code column,
                                 ' since it was already used to get the item.
                                 If mapping.FileColumn.Equals(validateColumn) Then Continue For
                                 Dim value As String = Convert.ToString(item(mapping.FileColumn))
                                 ' Keeps the raw cell text, which is passed to SetValue beside the
                                 ' translated value.
                                 Dim orig = value
                                 Try
                                     Select Case mapping.ImportClassProperty.ToFieldName
                                         Case "SortCode"
                                             ' Translates the file value through the lookup. A
                                             ' blank result skips this column, so the property
                                             ' keeps its current value.
                                             value = ImportBase.MapValue(Of SortCodeLookupInfo)(lookup, value, Add, mapping.ImportClassProperty)
                                             If Not String.IsNullOrWhiteSpace(value) Then Exit Select
                                             Continue For
                                         Case "ServiceGroupCode"
                                             value = ImportBase.MapValue(Of ServiceGroupLookupInfo)(serviceGroups, value, Add, mapping.ImportClassProperty)
                                             If Not String.IsNullOrWhiteSpace(value) Then Exit Select
                                             Continue For
                                         Case "ProductCode"
                                             value = ImportBase.MapValue(Of ProductLookupInfo)(products, value, Add, mapping.ImportClassProperty)
                                             If Not String.IsNullOrWhiteSpace(value) Then Exit Select
                                             Continue For
                                         Case "FixedAssetCode"
                                             value = ImportBase.MapValue(Of FixedAssetLookupInfo)(fixedAssets, value, Add, mapping.ImportClassProperty)
                                             If Not String.IsNullOrWhiteSpace(value) Then Exit Select
                                             Continue For
                                         Case "CustomerCode"
                                             value = ImportBase.MapValue(Of CustomerLookupInfo)(customers, value, Add, mapping.ImportClassProperty)
                                             If Not String.IsNullOrWhiteSpace(value) Then Exit Select
                                             Continue For
                                         ' The invoice customer is checked against the same
                                         ' customer list as CustomerCode.
                                         Case "InvoiceCustomerCode"
                                             value = ImportBase.MapValue(Of CustomerLookupInfo)(customers, value, Add, mapping.ImportClassProperty)
                                             If Not String.IsNullOrWhiteSpace(value) Then Exit Select
                                             Continue For
                                         Case "ServiceModelCode"
                                             value = ImportBase.MapValue(Of ServiceModelLookupInfo)(serviceModels, value, Add, mapping.ImportClassProperty)
                                             If String.IsNullOrWhiteSpace(value) Then Continue For
                                         ' Properties without a lookup pass the raw text straight
                                         ' to SetValue.
                                         Case Else
                                     End Select

                                     mapping.SetValue(Of ServiceItemImport)(obj, value, orig, Add, mapping.ImportClassProperty)
                                 Catch ex As System.Exception
                                     ' The failure is recorded against this property, and the row
                                     ' moves on to its next column.
                                     obj.InvalidValues.Add(mapping.ImportClassProperty, ex.Message)
                                 End Try
                             Next

                         End Sub)

        ' Parallel.ForEach returns only after every row has been processed, so every item is
        ' already in the list when notifications resume.
        RaiseListChangedEvents = True
    End Sub

#End Region

#End Region

End Class
End Namespace
