' Builds the list of depreciation-book import items from the file data. The fetch finds which file
' columns hold the asset code and book code, then loads the fixed asset, depreciation book and
' depreciation method lookups once. It then processes rows in parallel. A row whose asset and book
' codes both match a lookup becomes an item, fetched by their ids and filled from each selected
' mapping. Mapping errors are recorded in the item's InvalidValues instead of aborting the import.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.FixedAssets
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions

Namespace Import

  <Serializable()>
  Public Class FixedAssetDepreciationBookImportList
    Inherits CalvefenBusinessListBase(Of FixedAssetDepreciationBookImportList, FixedAssetDepreciationBookImport)

#Region " Authorization Rules "

#End Region

#Region " Business Methods "

#End Region

#Region " Factory Methods "

#Region " Constructor "

    ''' <summary>
    ''' The constructor is private, so instances come only through the data portal fetch.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region " Child Data Access "

    ''' <summary>
    ''' The criteria supplies the column Mappings, the Data table of file rows and the UpdateOnly
    ''' flag.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As ImportBase.Criteria)

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        ' List-changed events are turned off while many items are added, and are turned back on
        ' after the parallel loop.
        Me.RaiseListChangedEvents = False

        'Swopped Depreciation book mappings are not applied if i pass the filecolumn not the property looking in .
        Dim fileCodeProperty As String = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("FixedAssetCode")).FileColumn
        ' Both lookups use First, so a mapping set without a FixedAssetCode or DepreciationBook
        ' property throws before any row is read.
        Dim fileDepreciationBookProperty As String = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("DepreciationBook")).FileColumn

        ' The lookups are loaded once here and only read by the parallel workers.
        Dim fixedAssetList As FixedAssetLookupInfoList = FixedAssetLookupInfoList.GetList()
        Dim depreciationBookList As DepreciationBookLookupInfoList = DepreciationBookLookupInfoList.GetList()
        Dim depreciationMethodList As DepreciationMethodLookupInfoList = DepreciationMethodLookupInfoList.GetList()

        ' Rows are processed concurrently, so they are not handled in file order.
        Parallel.ForEach(criteria.Data.AsEnumerable(),
                       New ParallelOptions With {.MaxDegreeOfParallelism = DefaultManager.GetManager.CM.MaxParallelDup},
                       Sub(item As DataRow)

                         Dim fixedAssetItem As String = Convert.ToString(item(fileCodeProperty))
                         Dim fileDepreciationBookItem As String = Convert.ToString(item(fileDepreciationBookProperty))
                         If Not String.IsNullOrWhiteSpace(fixedAssetItem) AndAlso Not String.IsNullOrWhiteSpace(fixedAssetItem) Then
                           ' A row whose asset code matches no lookup Code is skipped without
                           ' creating an item, and so is an unknown book code.
                           Dim fixedAssetinfo As FixedAssetLookupInfo = fixedAssetList.FirstOrDefault(Function(o) o.Code = fixedAssetItem)
                           If fixedAssetinfo IsNot Nothing Then
                             Dim depreciationBookInfo As DepreciationBookLookupInfo = depreciationBookList.FirstOrDefault(Function(o) o.Code = fileDepreciationBookItem)
                             If depreciationBookInfo IsNot Nothing Then
                               ' The third argument is True unless the import is update-only.
                               Dim newItem As FixedAssetDepreciationBookImport =
FixedAssetDepreciationBookImport.GetDepreciationBook(fixedAssetinfo.Id, depreciationBookInfo.Id, Not criteria.UpdateOnly)
                               ' This delegate is handed to MapValue and SetValue so they can
                               ' record invalid values against this item.
                               Dim addInvalidValue As Action(Of String, String) = AddressOf newItem.InvalidValues.Add
                               ' In update-only mode an item with Id 0 or below is dropped. For
                               ' example, UpdateOnly True with Id 0 is skipped, while UpdateOnly
                               ' False adds the item whatever its Id.
                               If Not (criteria.UpdateOnly And newItem.Id <= 0) Then
                                 AddAsync(newItem)
                                 For Each mapping As ImportColumnMapping In criteria.Mappings.SelectedMappings
                                   If Not String.IsNullOrWhiteSpace(mapping.FileColumn) AndAlso Not (item(mapping.FileColumn) Is Nothing) Then
                                     Dim key As String = Convert.ToString(item(mapping.FileColumn))
                                     ' value keeps the raw file text, while key may be replaced by
                                     ' the mapped lookup result.
                                     Dim value As String = key
                                     Try
                                       Select Case (mapping.ImportClassProperty.ToFieldName)
                                         Case "FixedAssetCode", "DepreciationBook" 'Done before - not nedded here.
                                           Continue For
                                         Case "DepreciationMethod"
                                           ' A blank result from the method lookup leaves the
                                           ' property unset, and the loop moves on to the next
                                           ' mapping.
                                           key = ImportBase.MapValue(Of DepreciationMethodLookupInfo)(depreciationMethodList, key, addInvalidValue, mapping.ImportClassProperty)
                                           If String.IsNullOrWhiteSpace(key) Then
                                             Continue For
                                           End If
                                       End Select
                                       mapping.SetValue(Of FixedAssetDepreciationBookImport)(newItem, key, value, addInvalidValue, mapping.ImportClassProperty)
                                     Catch ex As System.Exception
                                       ' The exception message is stored under the property name,
                                       ' and processing continues with the next mapping.
                                       newItem.InvalidValues.Add(mapping.ImportClassProperty, ex.Message)
                                     End Try
                                   End If
                                 Next
                               End If
                             End If
                           End If
                         End If

                       End Sub)

        Me.RaiseListChangedEvents = True
      End Using

    End Sub

#End Region

#End Region

  End Class

End Namespace
