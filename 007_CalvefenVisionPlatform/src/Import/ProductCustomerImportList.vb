' Builds a list of product-customer import rows from the rows of an import file. For each file row
' with a non-blank code, it loads or creates a ProductCustomerImport by that code and adds it to
' the list. It then copies each selected mapped column into the row, translating product, customer
' and unit-of-measure codes through lookup lists fetched once beforehand. Values that cannot be
' mapped or set are recorded in the row's InvalidValues instead of stopping the load. Rows are
' handled in parallel, so list order need not follow file order.
Imports Calvefen.Vision.Platform.Extensions

Namespace Import

    Public Class ProductCustomerImportList
        Inherits Platform.Core.CalvefenBusinessListBase(Of ProductCustomerImportList, ProductCustomerImport)

        Private Overloads Sub DataPortal_Fetch(criteria As ImportBase.Criteria)

            ' This stops a ListChanged event being raised for each added row; events are turned
            ' back on after the loop.
            RaiseListChangedEvents = False

            Dim codeColname As String = Nothing
            ' First throws if no mapping targets the named property. So the fetch fails before any
            ' row is read when any of Code, ProductCode, CustomerCode, CustomerProductCode or
            ' UnitOfMeasureCode is unmapped.
            codeColname = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("Code")).FileColumn

            Dim productColname As String = Nothing
            productColname = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("ProductCode")).FileColumn

            Dim customerColname As String = Nothing
            customerColname = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("CustomerCode")).FileColumn


            Dim customerProductColname As String = Nothing
            customerProductColname = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("CustomerProductCode")).FileColumn

            Dim uomColname As String = Nothing
            uomColname = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("UnitOfMeasureCode")).FileColumn

            ' Get list and details

            Dim products As Calvefen.Vision.Platform.Inventory.ProductLookupInfoList = Inventory.ProductLookupInfoList.GetList
            ' The lookup lists are fetched once and shared by all parallel workers, so no row
            ' fetches them again.
            Dim Customers As Calvefen.Vision.Platform.Debtors.CustomerLookupInfoList = Debtors.CustomerLookupInfoList.GetList
            Dim uoms As Calvefen.Vision.Platform.Inventory.UnitOfMeasureInfoList = Inventory.UnitOfMeasureInfoList.GetList()


            ' The configured MaxParallelDup caps how many file rows are processed at once.
            System.Threading.Tasks.Parallel.ForEach(criteria.Data.AsEnumerable, New ParallelOptions With {.MaxDegreeOfParallelism = Common.DefaultManager.GetManager.CM.MaxParallelDup},
                                             Sub(item)


                                                 Dim importCode As String = Convert.ToString(item.Item(codeColname))

                                                 ' Rows with a blank code are skipped entirely.
                                                 If Not String.IsNullOrWhiteSpace(importCode) Then

                                                     Dim productcustomer = ProductCustomerImport.GetProductCustomer(importCode)

                                                     ' In update-only mode, a code with no stored record
                                                     ' is dropped: the record counts as missing when Id
                                                     ' is below 1 or IsNew is set.
                                                     If criteria.UpdateOnly AndAlso productcustomer.Id < 1 Then
                                                         Return
                                                     ElseIf criteria.UpdateOnly And productcustomer.Id <= 0 Then
                                                         Return
                                                     ElseIf criteria.UpdateOnly And productcustomer.IsNew Then
                                                         Return
                                                     End If

                                                     ' Lets MapValue and SetValue record problems against
                                                     ' this row's InvalidValues, keyed by property name.
                                                     Dim addInvalid As Action(Of String, String) = AddressOf productcustomer.InvalidValues.Add

                                                     ' The row is added before its values are set, so it
                                                     ' is in the list even if every mapping fails.
                                                     Me.AddAsync(productcustomer)

                                                     For Each mapping In criteria.Mappings.SelectedMappings

                                                         ' Skip the code column
                                                         If mapping.FileColumn.Equals(codeColname) Then
                                                             ' The code already chose the record, so it is not
                                                             ' written again.
                                                             Continue For
                                                         End If

                                                         Dim importValue As String = Convert.ToString(item.Item(mapping.FileColumn))
                                                         Dim originalImportValue As String = importValue

                                                         Try


                                                             ' Code columns are translated through their lookup
                                                             ' list, and a blank result skips that mapping
                                                             ' instead of setting an empty value. Any other
                                                             ' property passes its raw file text straight to
                                                             ' SetValue.
                                                             Select Case mapping.ImportClassProperty.ToFieldName

                                                                 Case "ProductCode"
                                                                     importValue = ImportBase.MapValue(Of Calvefen.Vision.Platform.Inventory.ProductLookupInfo)(products, importValue, addInvalid, mapping.ImportClassProperty)

                                                                     If String.IsNullOrWhiteSpace(importValue) Then
                                                                         Continue For
                                                                     End If
                                                                 Case "CustomerCode"
                                                                     importValue = ImportBase.MapValue(Of Calvefen.Vision.Platform.Debtors.CustomerLookupInfo)(Customers, importValue, addInvalid, mapping.ImportClassProperty)

                                                                     If String.IsNullOrWhiteSpace(importValue) Then
                                                                         Continue For
                                                                     End If
                                                                 Case "UnitOfMeasureCode"
                                                                     importValue = ImportBase.MapValue(Of Calvefen.Vision.Platform.Inventory.UnitOfMeasureInfo)(uoms, importValue, addInvalid, mapping.ImportClassProperty)

                                                                     If String.IsNullOrWhiteSpace(importValue) Then
                                                                         Continue For
                                                                     End If

                                                             End Select

                                                             mapping.SetValue(Of ProductCustomerImport)(productcustomer, importValue, originalImportValue, addInvalid, mapping.ImportClassProperty)


                                                         Catch ex As Exception
                                                             ' An exception on one column is recorded against
                                                             ' that property and the loop moves on to the next
                                                             ' mapping, so one bad cell does not lose the row.
                                                             productcustomer.InvalidValues.Add(mapping.ImportClassProperty, ex.Message)
                                                         End Try

                                                     Next


                                                 End If

                                             End Sub)

            RaiseListChangedEvents = True

        End Sub

    End Class
End Namespace
