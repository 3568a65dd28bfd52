' Builds the import preview list from raw file rows. The fetch finds the file columns holding
' supplier and delivery method codes and loads both lookup lists once. It then processes rows in
' parallel: a row whose two codes both resolve fetches or creates its import object, adds it to
' the list, and applies every selected column mapping. Conversion failures are recorded on the
' item instead of stopping the load, and list change events are suppressed for the duration.
Imports System.Collections.Generic
Imports System.Linq
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision
Imports Calvefen.Vision.Platform.Money
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Creditors
Imports System.Threading.Tasks
Namespace Import
Public Class SupplierDeliveryMethodImportList
    Inherits CalvefenBusinessListBase(Of SupplierDeliveryMethodImportList, SupplierDeliveryMethodImport)
#Region " Business Methods "

    Private duplicateList As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)

#End Region

    ''' <summary>
    ''' Private so that instances come only from the data portal fetch.
    ''' </summary>
    Private Sub New()

    End Sub

#Region " Data Access "

    Private Sub DataPortal_Fetch(criteria As ImportBase.Criteria)

        Me.RaiseListChangedEvents = False

        ' Both mappings must be present, because First throws when no mapping names the property.
        Dim SupplierMapping As String = (From o In criteria.Mappings Where o.ImportClassProperty.Equals("Supplier")).First().FileColumn
        Dim DeliveryMethodMapping As String = (From o In criteria.Mappings Where o.ImportClassProperty.Equals("DeliveryMethod")).First().FileColumn

        Dim suppliers As SupplierLookupInfoList = CalvefenReadOnlyListBase(Of SupplierLookupInfoList, SupplierLookupInfo).GetList
        Dim deliveryMethods As DeliveryMethodLookupInfoList = CalvefenReadOnlyListBase(Of DeliveryMethodLookupInfoList, DeliveryMethodLookupInfo).GetList

        ' Rows run concurrently, up to the configured degree of parallelism, so items are added
        ' with AddAsync and their order in the list need not follow the file.
        Parallel.ForEach(criteria.Data.AsEnumerable(),
          New System.Threading.Tasks.ParallelOptions() With {.MaxDegreeOfParallelism = DefaultManager.GetManager.CM.MaxParallelDup},
          Sub(item As DataRow)
              Dim Supplier As String = Convert.ToString(item(SupplierMapping))
              Dim DeliveryMethod As String = Convert.ToString(item(DeliveryMethodMapping))
              ' A row is skipped only when both codes are blank; if just one is blank, it still
              ' goes through the lookups.
              If Not String.IsNullOrWhiteSpace(Supplier) OrElse Not String.IsNullOrWhiteSpace(DeliveryMethod) Then

                  Dim supplierDetails As SupplierLookupInfo = suppliers.FirstOrDefault(Function(o) o.Code = Supplier)
                  Dim deliveryMethodDetails As DeliveryMethodLookupInfo = deliveryMethods.FirstOrDefault(Function(o) o.Code = DeliveryMethod)

                  If supplierDetails IsNot Nothing AndAlso deliveryMethodDetails IsNot Nothing Then

                      Dim sdm As SupplierDeliveryMethodImport = SupplierDeliveryMethodImport.GetSupplierDeliveryMethod(supplierDetails.Id, deliveryMethodDetails.Id, Not criteria.UpdateOnly)

                      ' In update-only mode, an item that is new or has no positive id is left
                      ' out; otherwise every fetched or created item is kept.
                      If Not (criteria.UpdateOnly And sdm.Id <= 0) AndAlso Not (criteria.UpdateOnly And sdm.IsNew) Then

                          ' Lets the mapping helpers record invalid values against this particular
                          ' item.
                          Dim addDelegate As New Action(Of String, String)(AddressOf sdm.InvalidValues.Add)

                          Me.AddAsync(sdm)

                          For Each mapping As ImportColumnMapping In criteria.Mappings.SelectedMappings
                              'ensure blank corresponding excel value returned as nothing instead of empty string
                              If Not String.IsNullOrWhiteSpace(mapping.FileColumn) AndAlso item(mapping.FileColumn) IsNot Nothing Then
                                  Dim newValue As String = Convert.ToString(item(mapping.FileColumn))

                                  Dim oldValue As String = newValue
                                  Try

                                      ' Supplier and delivery method codes are translated through
                                      ' the lookup lists. A blank result skips SetValue, so the id
                                      ' already loaded by the fetch stays in place.
                                      Select Case mapping.ImportClassProperty.ToFieldName
                                          Case "Supplier"
                                              newValue = ImportBase.MapValue(suppliers, newValue, addDelegate, mapping.ImportClassProperty)

                                              If String.IsNullOrWhiteSpace(newValue) Then
                                                  Continue For
                                              End If

                                          Case "DeliveryMethod"
                                              newValue = ImportBase.MapValue(deliveryMethods, newValue, addDelegate, mapping.ImportClassProperty)

                                              If String.IsNullOrWhiteSpace(newValue) Then
                                                  Continue For
                                              End If

                                      End Select

                                      ' oldValue still holds the raw file text, while newValue may
                                      ' be the translated value.
                                      mapping.SetValue(sdm, newValue, oldValue, addDelegate, mapping.ImportClassProperty)

                                  Catch ex As System.Exception
                                      ' Any failure is stored against the property name, so one
                                      ' bad cell does not stop the other mappings or rows.
                                      sdm.InvalidValues.Add(mapping.ImportClassProperty, ex.Message)
                                  End Try

                              End If
                          Next

                      End If

                  End If

              End If

          End Sub)

        ' Turned back on only after every parallel row has finished, since Parallel.ForEach
        ' returns when all iterations are done.
        Me.RaiseListChangedEvents = True

    End Sub


#End Region

End Class
End Namespace
