' Builds the supplier contact import list from the rows of an uploaded data table. Each row with a
' non-blank code is turned into a contact record fetched by that code. Rows are processed in
' parallel, so records are added in completion order rather than file order. Each selected column
' mapping is then applied to the record, and the supplier column is first resolved against the
' supplier lookup list. Mapping failures are collected in the record's InvalidValues rather than
' stopping the load.
Imports Csla
Imports System.Data.SqlClient

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Creditors

Namespace Import
    <Serializable()> _
    Public Class SupplierContactImportList
        Inherits CalvefenBusinessListBase(Of SupplierContactImportList, SupplierContactImport)

#Region " Constructor "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a collection of SupplierContactImport objects from the database.
        ''' <param name="criteria">The Arguments</param>
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As ImportBase.Criteria)
            RaiseListChangedEvents = False
            ' LINQ First throws if no mapping targets the Code property, so a Code mapping is
            ' required before any row is read.
            Dim codeField As String = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("Code")).FileColumn
            Dim supplierLookupList = SupplierLookupInfoList.GetList()

            ' The degree of parallelism comes from the configured MaxParallelDup value.
            Parallel.ForEach(criteria.Data.AsEnumerable,
                             New ParallelOptions With {.MaxDegreeOfParallelism = Common.DefaultManager.GetManager.CM.MaxParallelDup},
                             Sub(item As DataRow)
                                 Dim row As DataRow = item
                                 Dim code As String = Convert.ToString(row.Item(codeField))

                                 ' Rows with a blank code are skipped entirely and produce no
                                 ' record.
                                 If Not String.IsNullOrWhiteSpace(code) Then
                                     Dim record As SupplierContactImport = SupplierContactImport.GetSupplierContact(code)
                                     ' With UpdateOnly set, a code whose record has Id 0 (not
                                     ' found) is skipped; otherwise new and existing contacts are
                                     ' both kept.
                                     If Not criteria.UpdateOnly OrElse record.Id >= 1 Then
                                         ' Binds to this record's InvalidValues, so MapValue and
                                         ' SetValue report problems against the row being
                                         ' processed.
                                         Dim addInvalidValue As New Action(Of String, String)(AddressOf record.InvalidValues.Add)
                                         ' The record is added before its mappings are applied, so
                                         ' it appears in the list even if every mapping fails.
                                         AddAsync(record)

                                         For Each mapping As ImportColumnMapping In criteria.Mappings.SelectedMappings
                                             Dim importValue As String = Convert.ToString(row.Item(mapping.FileColumn))
                                             Dim originalvalue As String = importValue
                                             Try
                                                 Select Case mapping.ImportClassProperty.ToFieldName()
                                                     Case "Supplier"
                                                         ' The supplier text from the file is translated
                                                         ' through the lookup list before it is stored.
                                                         importValue = ImportBase.MapValue(Of SupplierLookupInfo)(supplierLookupList, importValue, addInvalidValue, mapping.ImportClassProperty)
                                                         If (String.IsNullOrWhiteSpace(importValue)) Then
                                                             ' A blank lookup result skips SetValue, leaving the
                                                             ' record's Supplier unset for this mapping.
                                                             Continue For
                                                         End If
                                                     Case Else
                                                 End Select

                                                 mapping.SetValue(Of SupplierContactImport)(record, importValue, originalvalue, addInvalidValue, mapping.ImportClassProperty)
                                             Catch ex As System.Exception
                                                 ' Any exception becomes an invalid value for that
                                                 ' property, and the loop moves on to the next
                                                 ' mapping.
                                                 record.InvalidValues.Add(mapping.ImportClassProperty, ex.Message)
                                             End Try

                                         Next
                                     End If
                                 End If
                             End Sub)

            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
