' Loads price-scale import rows from a data table. Each row's product code and price-scale code
' are matched to existing records, and the other mapped columns are copied onto the fetched
' ProductPriceImport object. DataPortal_Fetch processes rows in parallel, so the shared duplicate
' counter is guarded by a lock. AddDuplicate counts each product and price-scale pair, and
' IsDuplicate reports pairs seen more than once. List-change events stay off during the load, and
' UpdatePrices then refreshes every item's price.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory

Namespace Import

  <Serializable()> _
  Public Class ProductPriceImportList
    Inherits CalvefenBusinessListBase(Of ProductPriceImportList, ProductPriceImport)


    ''' <summary>
    ''' Keys have the form "first.second" and map to how many times that pair was added; e.g.
    ''' AddDuplicate(5, 3) twice gives "5.3" mapped to 2.
    ''' </summary>
    Private duplicateList As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)()

    ''' <summary>
    ''' Called from the parallel fetch, so the contains-then-add or increment runs under the lock to
    ''' keep two threads from handling the same key at once.
    ''' </summary>
    Private Sub AddDuplicate(ProductCode As Integer, LocationCode As Integer)
      SyncLock (duplicateList)
        Dim key As String = String.Format("{0}.{1}", ProductCode, LocationCode)
        If duplicateList.ContainsKey(key) Then
          duplicateList(key) += 1
        Else
          duplicateList.Add(key, 1)
        End If
      End SyncLock
    End Sub

    ''' <summary>
    ''' True only when the pair was added at least twice; a pair never added returns False.
    ''' </summary>
    Friend Function IsDuplicate(ProductCode As Integer, LocationCode As Integer) As Boolean
      Dim key As String = String.Format("{0}.{1}", ProductCode, LocationCode)
      SyncLock (duplicateList)
        If Not duplicateList.ContainsKey(key) Then Return False
      End SyncLock
      Return duplicateList.Item(key) > 1
    End Function

    ''' <summary>
    ''' Calls RefreshPrice on each item of the list, iterating over a copy taken with ToList.
    ''' </summary>
    Friend Sub UpdatePrices()
      Dim results = ToList()
      results.ForEach(Sub(obj)
                        obj.RefreshPrice()
                      End Sub)
    End Sub


#Region " Factory Methods "

    ''' <summary>
    ''' Private, so instances come only through the data portal fetch.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' criteria.Mappings must hold entries for both ProductCode and PriceScaleCode; First throws if
    ''' either is missing.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(criteria As ImportBase.Criteria)
      ' Events stay off while items are added from many threads, and are switched back on before
      ' prices are refreshed.
      Me.RaiseListChangedEvents = False
      Dim ProductCodeColumn   As String = criteria.Mappings.Where(Function(o) o.ImportClassProperty.Equals("ProductCode")).First.FileColumn
      Dim priceScaleCodeColumn As String = criteria.Mappings.Where(Function(o) o.ImportClassProperty.Equals("PriceScaleCode")).First.FileColumn
      ' Products are keyed by Code so each row finds its product in one lookup; ToDictionary
      ' throws if two products share a code. Price scales and tax codes are searched as lists.
      Dim productLookup = CalvefenReadOnlyListBase(Of ProductLookupInfoList, ProductLookupInfo).GetList.ToDictionary(Function(obj) obj.Code)
      Dim priceScaleLookup = PriceScaleLookupInfoList.GetList
      Dim taxCodeLookup = Common.TaxCodeLookupInfoList.GetList
      ' The degree of parallelism comes from the manager's MaxParallelDup setting.
      Parallel.ForEach(criteria.Data.AsEnumerable, New ParallelOptions With {.MaxDegreeOfParallelism = Common.DefaultManager.GetManager.CM.MaxParallelDup}, Sub(item As DataRow)
                                                                                                                                                 Dim productCode As String = Convert.ToString(item.Item(ProductCodeColumn))
                                                                                                                                                 Dim scaleCode = Convert.ToString(item.Item(priceScaleCodeColumn))
                                                                                                                                                 ' Rows with a blank product or scale code are
                                                                                                                                                 ' skipped without any error, and so are codes with
                                                                                                                                                 ' no matching product or price scale.
                                                                                                                                                 If Not String.IsNullOrWhiteSpace(productCode) AndAlso Not String.IsNullOrWhiteSpace(scaleCode) Then
                                                                                                                                                   Dim ProductValue As ProductLookupInfo = Nothing
                                                                                                                                                   productLookup.TryGetValue(productCode, ProductValue)
                                                                                                                                                   Dim priceScaleValue = priceScaleLookup.FirstOrDefault(Function(o) o.Code = scaleCode)
                                                                                                                                                   If Not ProductValue Is Nothing AndAlso Not priceScaleValue Is Nothing Then
                                                                                                                                                     ' In update-only mode the third argument is False,
                                                                                                                                                     ' and the check below drops objects that come back
                                                                                                                                                     ' new or with an Id of zero or less. As a result,
                                                                                                                                                     ' only existing price scales are updated in that
                                                                                                                                                     ' mode.
                                                                                                                                                     Dim ProductPriceScale = ProductPriceImport.GetPriceScale(ProductValue.Id, priceScaleValue.Id, Not criteria.UpdateOnly)
                                                                                                                                                     ' Uses the non-short-circuit And. When UpdateOnly is
                                                                                                                                                     ' False, both parts are False and every fetched
                                                                                                                                                     ' object is kept.
                                                                                                                                                     If Not (criteria.UpdateOnly And ProductPriceScale.Id <= 0) AndAlso Not (criteria.UpdateOnly And ProductPriceScale.IsNew) Then
                                                                                                                                                       ' Wraps InvalidValues.Add of this object so that the
                                                                                                                                                       ' mapping helpers can record a bad value against a
                                                                                                                                                       ' property name.
                                                                                                                                                       Dim AddInvalidValue As New System.Action(Of String, String)(AddressOf ProductPriceScale.InvalidValues.Add)
                                                                                                                                                       'UPDATE PRODUCT WITH COLUMN VALUES IN FILE
                                                                                                                                                       Me.AddAsync(ProductPriceScale)
                                                                                                                                                       ' The pair is counted by product Id and price-scale
                                                                                                                                                       ' Id, not by the codes in the file.
                                                                                                                                                       AddDuplicate(ProductValue.Id, priceScaleValue.Id)
                                                                                                                                                       For Each column In criteria.Mappings.SelectedMappings
                                                                                                                                                         ' Skips unmapped columns, null cells and the two key
                                                                                                                                                         ' columns, which were already used to fetch the
                                                                                                                                                         ' object.
                                                                                                                                                         If Not String.IsNullOrWhiteSpace(column.FileColumn) AndAlso Not item.Item(column.FileColumn) Is Nothing AndAlso Not (column.FileColumn.Equals(ProductCodeColumn) Or column.FileColumn.Equals(priceScaleCodeColumn)) Then
                                                                                                                                                           Dim columnValue As String = Convert.ToString(item.Item(column.FileColumn))
                                                                                                                                                           ' The raw file text is kept and passed to SetValue
                                                                                                                                                           ' alongside the possibly rewritten value.
                                                                                                                                                           Dim fileColumnValue As String = columnValue
                                                                                                                                                           Try
                                                                                                                                                             Select Case column.ImportClassProperty.ToFieldName
                                                                                                                                                               ' A blank costing method becomes the literal
                                                                                                                                                               ' "(None)".
                                                                                                                                                               Case "MarkupCostingMethod"
                                                                                                                                                                 If String.IsNullOrWhiteSpace(columnValue) Then
                                                                                                                                                                   columnValue = "(None)"
                                                                                                                                                                 End If
                                                                                                                                                               Case "TaxCode"
                                                                                                                                                                 ' Maps the file text through the tax-code lookup.
                                                                                                                                                                 ' Mapping problems go through AddInvalidValue. A
                                                                                                                                                                 ' blank result skips the column and leaves the tax
                                                                                                                                                                 ' code unchanged.
                                                                                                                                                                 columnValue = ImportBase.MapValue(Of Common.TaxCodeLookupInfo)(taxCodeLookup, columnValue, AddInvalidValue, column.ImportClassProperty)
                                                                                                                                                                 If String.IsNullOrWhiteSpace(columnValue) Then Continue For
                                                                                                                                                               ' Blank percentages become Nothing instead of an
                                                                                                                                                               ' empty string.
                                                                                                                                                               Case "MarkupPercentage", "MinimumMarkupPercentage", "MaximumMarkupPercentage"
                                                                                                                                                                 If String.IsNullOrWhiteSpace(columnValue) Then
                                                                                                                                                                   columnValue = Nothing
                                                                                                                                                                 End If
                                                                                                                                                             End Select
                                                                                                                                                             column.SetValue(ProductPriceScale, columnValue, fileColumnValue, AddInvalidValue, column.ImportClassProperty)
                                                                                                                                                           Catch ex As System.Exception
                                                                                                                                                             ' Any exception is recorded as an invalid value for
                                                                                                                                                             ' that property, so one bad column does not stop the
                                                                                                                                                             ' row or the load.
                                                                                                                                                             ProductPriceScale.InvalidValues.Add(column.ImportClassProperty, ex.Message)
                                                                                                                                                           End Try
                                                                                                                                                         End If
                                                                                                                                                       Next
                                                                                                                                                     End If
                                                                                                                                                   End If
                                                                                                                                                 End If
                                                                                                                                               End Sub)
      Me.RaiseListChangedEvents = True
      ' Runs once all rows have been added, over the loaded items.
      UpdatePrices()

    End Sub

#End Region

  End Class


End Namespace
