Imports System.Threading.Tasks.Parallel
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.FixedAssets

Namespace Import
''' <summary>
''' Marked serializable so the list and the FixedAssetImport items it holds can be written out by
''' .NET serialization.
''' </summary>
<Serializable()>
Public Class FixedAssetImportList
    Inherits CalvefenBusinessListBase(Of FixedAssetImportList, FixedAssetImport)

    ''' <summary>
    ''' The private constructor stops code outside the class from creating the list with New, so
    ''' only members of this class can create an instance.
    ''' </summary>
    Private Sub New()
    End Sub

#Region " Methods "

    ''' <summary>
    ''' The column mapped to the Code property identifies each asset. First throws if no mapping
    ''' targets Code.
    ''' </summary>
    Private Sub DataPortal_Fetch(criteria As ImportBase.Criteria)
        ' The connection stays open for the whole fetch. Parallel.ForEach returns only after every
        ' row has finished, so End Using disposes it after all row work is done.
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ' List-change notifications are switched off while rows are added from several
            ' threads. They are switched back on only after the loop has returned.
            RaiseListChangedEvents = False
            ' String.Equals here is ordinal and case-sensitive, so a mapping targeting "code"
            ' would not match. If several mappings target Code, the first in Mappings order
            ' supplies the column. The search covers all Mappings, not just SelectedMappings.
            Dim idColumn = (From o As ImportColumnMapping In criteria.Mappings
                               Where o.ImportClassProperty.Equals("Code")).First.FileColumn
            ' Lookup lists are loaded once, before the parallel loop, so rows share them instead
            ' of fetching per row.
            Dim sortCodes = SortCodeLookupInfoList.GetList
            Dim anaCodes = AnalysisCodeLookupInfoList.GetList
            Dim groups = FixedAssetGroupLookupInfoList.GetList
            Dim custodians = CustodianLookupInfoList.GetList
            Dim assetTypes = AssetTypeLookupInfoList.GetList
            Dim assetConditions = AssetConditionLookupInfoList.GetList
            Dim propertiesType = PropertyTypeLookupInfoList.GetList
            Dim locations = LocationLookupInfoList.GetList
            ' The supplier list is the one used to translate the MaintenanceSupplier column.
            Dim suppliers = SupplierLookupInfoList.GetList
            ' Rows are processed concurrently up to the configured degree, so the order of entries
            ' does not follow file order.
            ForEach(Of DataRow)(criteria.Data.AsEnumerable, New ParallelOptions() With {.MaxDegreeOfParallelism = DefaultManager.GetManager.CM.MaxParallelDup},
                                Sub(item As DataRow)
                                    ' Convert.ToString turns DBNull or Nothing into an empty
                                    ' string, so an empty code cell ends up skipped by the blank
                                    ' check. If idColumn is not a column of the table, the DataRow
                                    ' indexer throws, and Parallel.ForEach passes that out wrapped
                                    ' in an AggregateException.
                                    Dim fixedAssetCode As String = Convert.ToString(item(idColumn))
                                    ' Rows with a blank code are skipped entirely.
                                    If Not String.IsNullOrWhiteSpace(fixedAssetCode) Then
                                        ' Id <= 0 means the asset is not stored yet. In
                                        ' update-only mode such rows are dropped.
                                        Dim imp As FixedAssetImport = FixedAssetImport.GetFixedAsset(fixedAssetCode)
                                        ' Worked cases: UpdateOnly True with Id 0 drops the row.
                                        ' UpdateOnly False with Id 0 keeps it as a new asset.
                                        ' UpdateOnly True with Id 5 keeps it as an update.
                                        If Not (criteria.UpdateOnly AndAlso imp.Id <= 0) Then
                                            ' Mapping problems are recorded against the row's
                                            ' InvalidValues, keyed by property, instead of thrown.
                                            Dim action = New Action(Of String, String)(AddressOf imp.InvalidValues.Add)
                                            ' This repeats the outer test with And instead of
                                            ' AndAlso. Both operands are always evaluated, but for
                                            ' Boolean values the result is the same as the outer
                                            ' test.
                                            If Not (criteria.UpdateOnly And imp.Id <= 0) Then
                                                ' The row is added before its values are mapped, so
                                                ' a row whose columns fail still shows with its
                                                ' errors.
                                                Me.AddAsync(imp)
                                                ' Only selected mappings are applied. A selected
                                                ' mapping on the Code column is applied like any
                                                ' other property.
                                                For Each map As ImportColumnMapping In criteria.Mappings.SelectedMappings
                                                    ' A null cell comes back from the DataRow indexer as
                                                    ' DBNull rather than Nothing, so it passes this
                                                    ' check and reaches mapping as an empty string. A
                                                    ' mapping with no file column is skipped.
                                                    If Not String.IsNullOrWhiteSpace(map.FileColumn) AndAlso item(map.FileColumn) IsNot Nothing Then
                                                        Dim value = Convert.ToString(item(map.FileColumn))
                                                        ' The raw text is kept here because the Select Case
                                                        ' below may replace value with a looked-up code.
                                                        Dim oldValue = value
                                                        Try
                                                            ' For lookup properties, the file text is translated
                                                            ' to a code through its lookup list. A blank result
                                                            ' leaves the property unset and moves on to the next
                                                            ' mapping.
                                                            Select Case map.ImportClassProperty.ToFieldName
                                                                Case "SortCode"
                                                                    ' For example, if MapValue cannot match the sort
                                                                    ' code text, any problem goes through action. When
                                                                    ' the result is blank, the property is left unset.
                                                                    value = ImportBase.MapValue(Of SortCodeLookupInfo)(sortCodes, value, action, map.ImportClassProperty)
                                                                    If String.IsNullOrWhiteSpace(value) Then
                                                                        ' Continue For moves to the next mapping in the
                                                                        ' inner For Each. The row itself has already been
                                                                        ' added, and later columns are still processed.
                                                                        Continue For
                                                                    End If
                                                                Case "AnalysisCode"
                                                                    ' The analysis code text is looked up in the list
                                                                    ' loaded once before the loop.
                                                                    value = ImportBase.MapValue(Of AnalysisCodeLookupInfo)(anaCodes, value, action, map.ImportClassProperty)
                                                                    If String.IsNullOrWhiteSpace(value) Then
                                                                        Continue For
                                                                    End If
                                                                Case "Group"
                                                                    ' The group text is translated through the fixed
                                                                    ' asset group lookup list.
                                                                    value = ImportBase.MapValue(Of FixedAssetGroupLookupInfo)(groups, value, action, map.ImportClassProperty)
                                                                    If String.IsNullOrWhiteSpace(value) Then
                                                                        Continue For
                                                                    End If
                                                                Case "Custodian"
                                                                    ' The custodian text is translated through the
                                                                    ' custodian lookup list.
                                                                    value = ImportBase.MapValue(Of CustodianLookupInfo)(custodians, value, action, map.ImportClassProperty)
                                                                    If String.IsNullOrWhiteSpace(value) Then
                                                                        Continue For
                                                                    End If
                                                                Case "AssetType"
                                                                    ' The asset type text is translated through the
                                                                    ' asset type lookup list.
                                                                    value = ImportBase.MapValue(Of AssetTypeLookupInfo)(assetTypes, value, action, map.ImportClassProperty)
                                                                    If String.IsNullOrWhiteSpace(value) Then
                                                                        Continue For
                                                                    End If
                                                                Case "AssetCondition"
                                                                    ' The asset condition text is translated through the
                                                                    ' asset condition lookup list.
                                                                    value = ImportBase.MapValue(Of AssetConditionLookupInfo)(assetConditions, value, action, map.ImportClassProperty)
                                                                    If String.IsNullOrWhiteSpace(value) Then
                                                                        Continue For
                                                                    End If
                                                                Case "PropertyType"
                                                                    ' The property type text is translated through the
                                                                    ' property type lookup list.
                                                                    value = ImportBase.MapValue(Of PropertyTypeLookupInfo)(propertiesType, value, action, map.ImportClassProperty)
                                                                    If String.IsNullOrWhiteSpace(value) Then
                                                                        Continue For
                                                                    End If
                                                                Case "Location"
                                                                    ' The location text is translated through the
                                                                    ' location lookup list.
                                                                    value = ImportBase.MapValue(Of LocationLookupInfo)(locations, value, action, map.ImportClassProperty)
                                                                    If String.IsNullOrWhiteSpace(value) Then
                                                                        Continue For
                                                                    End If
                                                                Case "MaintenanceSupplier"
                                                                    ' The maintenance supplier text is looked up among
                                                                    ' suppliers, not among any fixed-asset list.
                                                                    value = ImportBase.MapValue(Of SupplierLookupInfo)(suppliers, value, action, map.ImportClassProperty)
                                                                    If String.IsNullOrWhiteSpace(value) Then
                                                                        Continue For
                                                                    End If
                                                            End Select
                                                            ' oldValue still holds the raw file text, so
                                                            ' SetValue gets both the translated value and what
                                                            ' the file supplied.
                                                            map.SetValue(imp, value, oldValue, action, map.ImportClassProperty)
                                                        Catch ex As System.Exception
                                                            ' Any exception from mapping or setting one column
                                                            ' is recorded against that property. The rest of the
                                                            ' row and the import continue.
                                                            imp.InvalidValues.Add(map.ImportClassProperty, ex.Message)
                                                        End Try
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                End Sub)
            ' Notifications resume once every row has been added, so listeners see the finished
            ' list rather than each concurrent addition.
            RaiseListChangedEvents = True
        End Using
    End Sub

#End Region

End Class
End Namespace
