' Builds a list of product barcode import records from the rows of an imported data file, matching
' each row to an existing product by code. Before the loop it resolves which file columns hold the
' product code and the barcode, and loads the product, location and unit-of-measure lookup lists
' once. Rows are then processed in parallel: each one gets a barcode record for the matched
' product, which is added to the list and filled column by column from the remaining mappings.
' Cell values that cannot be mapped or set are collected on that record's InvalidValues instead of
' stopping the import.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Common

Namespace Import
''' <summary>
''' Holds one ProductBarcodeImport child per accepted file row, so each row's mapped values and
''' collected errors travel together through the CSLA list base.
''' </summary>
<Serializable()> _
Public Class ProductBarcodeImportList
    Inherits CalvefenBusinessListBase(Of ProductBarcodeImportList, ProductBarcodeImport)

    ''' <summary>
    ''' Called by the CSLA data portal when the list is fetched with import criteria that carry the
    ''' column mappings, the file data and the UpdateOnly switch.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As ImportBase.Criteria)

        ' Change notifications stay off while many children are added, and are switched back on
        ' only after every row has been processed.
        Me.RaiseListChangedEvents = False

        ' First throws if no mapping targets ProductCode (or Barcode on the next line), so the
        ' fetch fails before any row is read; both columns are required to identify a record.
        Dim codeCol = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("ProductCode")).FileColumn
        Dim barcodeCol = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("Barcode")).FileColumn
        ' The three lookup lists are loaded once and shared by every parallel worker, rather than
        ' being fetched again for each row.
        Dim products As ProductLookupInfoList = ProductLookupInfoList.GetList
        Dim locations As LocationLookupinfoList = LocationLookupinfoList.GetList
        Dim UnitOfMeasure As UnitOfMeasureLookupInfoList = UnitOfMeasureLookupInfoList.GetList
        ' Rows run concurrently with the parallelism limit from the manager settings, so the order
        ' in which records reach AddAsync does not follow the file order.
        Threading.Tasks.Parallel.ForEach(criteria.Data.AsEnumerable, New Threading.Tasks.ParallelOptions With {.MaxDegreeOfParallelism = DefaultManager.GetManager.CM.MaxParallelDup}, Sub(item)

                                                                                                                                                                                  ' Convert.ToString turns Nothing and DBNull cells
                                                                                                                                                                                  ' into an empty string, so a missing code or barcode
                                                                                                                                                                                  ' makes the row fail the check below and be skipped
                                                                                                                                                                                  ' silently.
                                                                                                                                                                                  Dim productCode = Convert.ToString(item(codeCol))
                                                                                                                                                                                  Dim barcode = Convert.ToString(item(barcodeCol))

                                                                                                                                                                                  If Not String.IsNullOrWhiteSpace(productCode) AndAlso _
                                                                                                                                                                                     Not String.IsNullOrWhiteSpace(barcode) Then
                                                                                                                                                                                      'look up the product
                                                                                                                                                                                      Dim p = products.FirstOrDefault(Function(o) o.Code = productCode)

                                                                                                                                                                                      'is this a valid recode?
                                                                                                                                                                                      If p IsNot Nothing Then
                                                                                                                                                                                          ' Passes the negation of UpdateOnly as the third
                                                                                                                                                                                          ' argument, and the returned record's Id and IsNew
                                                                                                                                                                                          ' then decide below whether the row is kept.
                                                                                                                                                                                          Dim nb = ProductBarcodeImport.GetBarcode(p.Id, barcode, Not criteria.UpdateOnly)

                                                                                                                                                                                          ' In update-only mode, a record with Id of zero or
                                                                                                                                                                                          ' less, or one still marked new, is left out of the
                                                                                                                                                                                          ' list. With UpdateOnly False, every matched row
                                                                                                                                                                                          ' goes to the Else branch and is added. For example,
                                                                                                                                                                                          ' UpdateOnly True with Id 12 and IsNew False is also
                                                                                                                                                                                          ' added.
                                                                                                                                                                                          If criteria.UpdateOnly And nb.Id <= 0 Then
                                                                                                                                                                                          ElseIf criteria.UpdateOnly And nb.IsNew Then
                                                                                                                                                                                              'dont add
                                                                                                                                                                                          Else
                                                                                                                                                                                              'Add it
                                                                                                                                                                                              'Setup a delegate to collect invalid values
                                                                                                                                                                                              Dim invaldVals As New Action(Of String, String)(AddressOf nb.InvalidValues.Add)

                                                                                                                                                                                              'tell this list to start listening for child erorrs.
                                                                                                                                                                                              Me.AddAsync(nb)

                                                                                                                                                                                              'get a set of columns that are being used and loop through
                                                                                                                                                                                              For Each col In criteria.Mappings.SelectedMappings
                                                                                                                                                                                                  ' Mappings with no file column chosen are ignored.
                                                                                                                                                                                                  If Not String.IsNullOrWhiteSpace(col.FileColumn) Then
                                                                                                                                                                                                      ' The code and barcode columns are excluded because
                                                                                                                                                                                                      ' they were already consumed to find or create the
                                                                                                                                                                                                      ' record. A DBNull cell is not Nothing, so it passes
                                                                                                                                                                                                      ' this check and is later handled as an empty
                                                                                                                                                                                                      ' string.
                                                                                                                                                                                                      If item(col.FileColumn) IsNot Nothing AndAlso
                                                                                                                                                                                                         Not (col.FileColumn.Equals(codeCol) Or col.FileColumn.Equals(barcodeCol)) Then

                                                                                                                                                                                                          ' The raw cell text is kept apart from val because
                                                                                                                                                                                                          ' the lookup mapping below may replace val with a
                                                                                                                                                                                                          ' different value, and SetValue receives both.
                                                                                                                                                                                                          Dim orignalValue = Convert.ToString(item(col.FileColumn))
                                                                                                                                                                                                          Dim val = orignalValue

                                                                                                                                                                                                          ' Any failure while mapping or setting one column is
                                                                                                                                                                                                          ' caught here, so only that column is affected; the
                                                                                                                                                                                                          ' rest of the row and the other rows keep going.
                                                                                                                                                                                                          Try
                                                                                                                                                                                                              ' Only Location and UnitOfMeasure need translating
                                                                                                                                                                                                              ' through a lookup list, and every other property
                                                                                                                                                                                                              ' takes the cell text unchanged.
                                                                                                                                                                                                              Select Case col.ImportClassProperty.ToFieldName
                                                                                                                                                                                                                  Case "Location"
                                                                                                                                                                                                                      ' MapValue matches the cell against the location
                                                                                                                                                                                                                      ' lookups and reports mismatches through invaldVals.
                                                                                                                                                                                                                      ' A blank result means there is nothing to set, so
                                                                                                                                                                                                                      ' Continue For moves on to the next mapped column
                                                                                                                                                                                                                      ' without calling SetValue.
                                                                                                                                                                                                                      val = ImportBase.MapValue(Of LocationLookupInfo)(locations, val, invaldVals, col.ImportClassProperty)
                                                                                                                                                                                                                      If String.IsNullOrWhiteSpace(val) Then Continue For
                                                                                                                                                                                                                  Case "UnitOfMeasure"
                                                                                                                                                                                                                      ' Works the same way as the location case, but uses
                                                                                                                                                                                                                      ' the unit-of-measure lookup list.
                                                                                                                                                                                                                      val = ImportBase.MapValue(Of UnitOfMeasureLookupInfo)(UnitOfMeasure, val, invaldVals, col.ImportClassProperty)
                                                                                                                                                                                                                      If String.IsNullOrWhiteSpace(val) Then Continue For
                                                                                                                                                                                                              End Select
                                                                                                                                                                                                              ' Writes the possibly translated value onto the
                                                                                                                                                                                                              ' record and passes the original text and the
                                                                                                                                                                                                              ' invaldVals delegate, so SetValue can report
                                                                                                                                                                                                              ' conversion problems against the same property
                                                                                                                                                                                                              ' name.
                                                                                                                                                                                                              col.SetValue(Of ProductBarcodeImport)(nb, val, orignalValue, invaldVals, col.ImportClassProperty)
                                                                                                                                                                                                          Catch ex As System.Exception
                                                                                                                                                                                                              ' The exception message is stored against the
                                                                                                                                                                                                              ' property being imported, which makes a failed cell
                                                                                                                                                                                                              ' show up as an invalid value on that row.
                                                                                                                                                                                                              nb.InvalidValues.Add(col.ImportClassProperty, ex.Message)
                                                                                                                                                                                                          End Try

                                                                                                                                                                                                      End If

                                                                                                                                                                                                  End If

                                                                                                                                                                                              Next

                                                                                                                                                                                          End If

                                                                                                                                                                                      End If

                                                                                                                                                                                  End If

                                                                                                                                                                              End Sub)


        ' Notifications are restored only after Parallel.ForEach returns, which happens after
        ' every row has been processed.
        Me.RaiseListChangedEvents = True

    End Sub

End Class
End Namespace
