' Builds a list of product-location import records from the rows of an import file, processing
' rows in parallel. Each row's product code and location code are resolved against lookup lists,
' and the matching record is fetched by ProductLocationImport.GetLocation and added to the list.
' The remaining mapped columns are then applied to that record. Every accepted product/location
' pair is counted in a shared dictionary, so IsDuplicate can later report pairs that appear on
' more than one row.
#Region " Usings "

Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.CalvefenCollectionExtensions
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory

#End Region

Namespace Import

    <Serializable()> _
    Partial Public Class ProductLocationImportList
        Inherits CalvefenBusinessListBase(Of ProductLocationImportList, ProductLocationImport)

        ''' <summary>
        ''' Keys are "productId.locationId". For example, product id 12 at location id 7 gives
        ''' "12.7". The value counts how many accepted rows resolved to that pair.
        ''' </summary>
        Private duplicateList As New Dictionary(Of String, Integer)

        ''' <summary>
        ''' Called from the parallel fetch body, so the lock keeps concurrent increments of the
        ''' shared dictionary consistent.
        ''' </summary>
        Private Sub AddDuplicate(ProductCode As Integer, LocationCode As Integer)

            SyncLock duplicateList

                Dim item = String.Format("{0}.{1}", ProductCode, LocationCode)

                If duplicateList.ContainsKey(item) Then
                    duplicateList(item) += 1
                Else
                    duplicateList.Add(item, 1)
                End If

            End SyncLock

        End Sub

        ''' <summary>
        ''' Takes ids, not codes, to match the keys AddDuplicate stores. A pair seen once, or never,
        ''' gives False.
        ''' </summary>
        Friend Function IsDuplicate(ProductCode As Integer, LocationCode As Integer) As Boolean

            Dim item = String.Format("{0}.{1}", ProductCode, LocationCode)

            SyncLock duplicateList

                If Not duplicateList.ContainsKey(item) Then _
                    Return False

            End SyncLock

            Return duplicateList(item) > 1

        End Function


        Private Sub DataPortal_Fetch(ByVal criteria As ImportBase.Criteria)
            Me.RaiseListChangedEvents = False

            ' First throws if no mapping targets the property, so the ProductCode and Location
            ' mappings must both be present.
            Dim ProductCodeField = criteria.Mappings.Where(Function(o) o.ImportClassProperty.Equals("ProductCode")).First.FileColumn
            Dim LocationCodeField = criteria.Mappings.Where(Function(o) o.ImportClassProperty.Equals("Location")).First.FileColumn

            ' Products are keyed by code for direct lookup, while locations are searched one by
            ' one for each row.
            Dim products = ProductLookupInfoList.GetList.ToDictionary(Function(obj) obj.Code)

            Dim locations = LocationLookupInfoList.GetList

            Parallel.ForEach(criteria.Data.AsEnumerable, New ParallelOptions With {.MaxDegreeOfParallelism = Common.DefaultManager.GetManager.CM.MaxParallelDup},
             Sub(item)
                 Dim code = Convert.ToString(item(ProductCodeField))
                 Dim loc = Convert.ToString(item(LocationCodeField))

                 ' A row missing either key is skipped without recording an error.
                 If Not String.IsNullOrWhiteSpace(code) AndAlso Not String.IsNullOrWhiteSpace(loc) Then

                     Dim prod As ProductLookupInfo = Nothing
                     products.TryGetValue(code, prod)
                     Dim location = locations.FirstOrDefault(Function(o) o.Code = loc)

                     If prod IsNot Nothing AndAlso location IsNot Nothing Then

                         Dim result = ProductLocationImport.GetLocation(prod.Id, location.Id, Not criteria.UpdateOnly)
                         ' In update-only mode, a record without a positive Id, or one that is
                         ' still new, is dropped before it is added.
                         If criteria.UpdateOnly And result.Id <= 0 Then Return
                         If criteria.UpdateOnly And result.IsNew Then Return

                         Dim invalidCallback As Action(Of String, String) = AddressOf result.InvalidValues.Add

                         ' Only add record to save list
                         ' if it has passed logic above. 
                         Me.AddAsync(result)
                         ' Counting happens only after the row passes every check above, so
                         ' rejected rows never count as duplicates.
                         AddDuplicate(prod.Id, location.Id)

                         For Each mapping In criteria.Mappings.SelectedMappings

                             If String.IsNullOrWhiteSpace(mapping.FileColumn) Then Continue For
                             If item(mapping.FileColumn) Is Nothing Then Continue For
                             ' The key columns already selected the record, so they are not set
                             ' again.
                             If mapping.FileColumn.Equals(ProductCodeField) Or mapping.FileColumn.Equals(LocationCodeField) Then Continue For

                             Dim value As String = Convert.ToString(item(mapping.FileColumn))
                             Dim original = value
                             Try

                                 ' An alternate purchase location code is converted through
                                 ' MapValue against the location list. A blank result leaves the
                                 ' property unset.
                                 If mapping.ImportClassProperty.ToFieldName = "AlternatePurchaseLocation" Then
                                     value = ImportBase.MapValue(locations, value, invalidCallback, mapping.ImportClassProperty)
                                     If String.IsNullOrWhiteSpace(value) Then Continue For
                                 End If

                                 mapping.SetValue(result,
                                                  value,
                                                  original,
                                                  invalidCallback,
                                                  mapping.ImportClassProperty)

                             Catch ex As System.Exception
                                 ' A failure is recorded against this property, and the remaining
                                 ' mappings and rows are still processed.
                                 result.InvalidValues.Add(mapping.ImportClassProperty, ex.Message)

                             End Try

                         Next
                     End If
                 End If
             End Sub)


            ' List-changed events were turned off for the whole fetch and are restored only once
            ' every row has been handled.
            Me.RaiseListChangedEvents = True
        End Sub

    End Class

End Namespace
