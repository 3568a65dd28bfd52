' Loads supplier rows from an import file into a list of SupplierImport objects and tracks head
' office to branch links between suppliers. DataPortal_Fetch loads each lookup list once and
' passes them to PopulateObject. PopulateObject seeds the link set from existing suppliers, then
' fetches a supplier for each row with a non-blank code, adds it to the list unless update-only
' finds no match, and sets each mapped property, translating lookup columns first. The link set
' holds "HeadOfficeId.SupplierId" strings guarded by _lockObject; two methods change it and two
' query it, optionally checking the database as well.
Imports System.Linq.Expressions
Imports System.IO
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Import
<Serializable()> _
Partial Public Class SupplierImportList
    Inherits Calvefen.Vision.Platform.Core.CalvefenBusinessListBase(Of SupplierImportList, SupplierImport)

#Region " Extended member collections "

    ''' <summary>
    ''' Each entry joins a head office id and a branch id with a dot, e.g. head office 12 with
    ''' branch 34 is stored as "12.34"; the set keeps one copy of each pair.
    ''' </summary>
    Private HeadOfficeList As New HashSet(Of String)

#End Region

#Region " Additional Synchonized Access "

    ''' <summary>
    ''' One lock object guards every read and write of HeadOfficeList.
    ''' </summary>
    Private _lockObject As Object = New Object()

#End Region

#Region " Constructor "

    ''' <summary>
    ''' The constructor is private, so instances can only be created by code within the class.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Fills the list from the file rows. The lookups are loaded once, limited to the entries
    ''' active for suppliers, and shared by every row.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As ImportBase.Criteria)
        ' List-changed events are suppressed while rows are added in bulk and are turned back on
        ' once population ends.
        RaiseListChangedEvents = False
        ' The connection scope covers loading all the lookups as well as populating the rows.
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            PopulateObject(criteria,
                           Common.SortCodeLookupInfoList.GetList.Where(Function(o) o.SupplierActive).ToList(),
                           Common.AnalysisCodeLookupInfoList.GetList.Where(Function(o) o.SuppliersActive).ToList(),
                           Inventory.LocationLookupInfoList.GetList.ToList(),
                           Creditors.SupplierGroupLookupInfoList.GetList,
                           Common.TradingTermLookupInfoList.GetList.Where(Function(o) o.SuppliersActive).ToList(),
                           Common.TaxCodeLookupInfoList.GetList.ToList(),
                           Creditors.SupplierLookupInfoList.GetList.ToList())
        End Using
        RaiseListChangedEvents = True
    End Sub

#End Region

#Region " Populate from File "

    Private Sub PopulateObject(ByVal criteria As ImportBase.Criteria,
                               sortCodeLookup As List(Of Common.SortCodeLookupInfo),
                               analysisCodeLookup As List(Of Common.AnalysisCodeLookupInfo),
                               locationLookup As List(Of Inventory.LocationLookupInfo),
                               supplierGroupLookup As Creditors.SupplierGroupLookupInfoList,
                               tradingTermLookup As List(Of Common.TradingTermLookupInfo),
                               taxCodeLookup As List(Of Common.TaxCodeLookupInfo),
                               supplierList As List(Of Creditors.SupplierLookupInfo))

        ' Suppliers that already have a head office are put into the link set first, so branch and
        ' head office checks see existing links as well as any added during the import.
        supplierList.Where(Function(sup) sup.HeadOfficeId <> Nothing).ToList().ForEach(Sub(sup) AddHeadOffice(sup.Id, sup.HeadOfficeId))

        ' The column mapped to Code identifies each supplier.
        Dim idColumn = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("Code")).FileColumn
        ' The Code mapping lookup above throws InvalidOperationException when no mapping has
        ' ImportClassProperty "Code", so the import cannot proceed without one; rows are then
        ' processed one at a time in file order.
        criteria.Data.Rows.Cast(Of DataRow).ToList().
            ForEach(Sub(item)
                        Dim id As String = Convert.ToString(item(idColumn))
                        ' A row with a blank code is skipped entirely and never reaches the list.
                        If Not String.IsNullOrWhiteSpace(id) Then

                            Dim obj As SupplierImport = SupplierImport.GetSupplier(id)
                            ' MapValue, SetValue and the exception handler receive this callback,
                            ' so any problems they record go into this supplier's InvalidValues,
                            ' keyed by property name.
                            Dim addToInvalidMapping = Sub(propertyName As String, errorMessage As String) obj.InvalidValues.Add(propertyName, errorMessage)
                            ' For example, with UpdateOnly set and GetSupplier returning an Id of
                            ' 0, the row is dropped; without UpdateOnly the same row is added as a
                            ' new supplier.
                            If Not (criteria.UpdateOnly And obj.Id <= 0) Then
                                ' If we are updated and have not found and id whith the file id it will not be added to the list,
                                '  this is to prevent errors if trying to add duplicates that when using update the ids would be the same

                                AddAsync(obj)

                                ' Populate from Mappings
                                For Each mapping As ImportColumnMapping In criteria.Mappings.SelectedMappings
                                    ' A mapping with no file column, or a cell that returns
                                    ' Nothing, leaves the property untouched; a DBNull cell passes
                                    ' this check and converts to an empty string.
                                    If Not String.IsNullOrWhiteSpace(mapping.FileColumn) _
                                        AndAlso item(mapping.FileColumn) IsNot Nothing Then
                                        Dim fileValue = Convert.ToString(item(mapping.FileColumn))
                                        ' The raw file text is kept so that SetValue receives both
                                        ' the translated value and the value as it appeared in the
                                        ' file.
                                        Dim originalValue = fileValue
                                        Try
                                            ' Lookup columns are translated through their lookup
                                            ' list first; for example, a TaxCode cell goes through
                                            ' taxCodeLookup, and a blank result jumps to the next
                                            ' mapping, leaving the property unset.
                                            Select Case mapping.ImportClassProperty.ToFieldName()
                                                Case "SortCode"
                                                    fileValue = ImportBase.MapValue(sortCodeLookup, fileValue, addToInvalidMapping, mapping.ImportClassProperty)
                                                    If String.IsNullOrWhiteSpace(fileValue) Then Continue For
                                                Case "AnalysisCode"
                                                    fileValue = ImportBase.MapValue(analysisCodeLookup, fileValue, addToInvalidMapping, mapping.ImportClassProperty)
                                                    If String.IsNullOrWhiteSpace(fileValue) Then Continue For
                                                Case "PurchaseLocation"
                                                    fileValue = ImportBase.MapValue(locationLookup, fileValue, addToInvalidMapping, mapping.ImportClassProperty)
                                                    If String.IsNullOrWhiteSpace(fileValue) Then Continue For
                                                Case "Group"
                                                    fileValue = ImportBase.MapValue(supplierGroupLookup, fileValue, addToInvalidMapping, mapping.ImportClassProperty)
                                                    If String.IsNullOrWhiteSpace(fileValue) Then Continue For
                                                Case "TradingTerm"
                                                    fileValue = ImportBase.MapValue(tradingTermLookup, fileValue, addToInvalidMapping, mapping.ImportClassProperty)
                                                    If String.IsNullOrWhiteSpace(fileValue) Then Continue For
                                                Case "TaxCode"
                                                    fileValue = ImportBase.MapValue(taxCodeLookup, fileValue, addToInvalidMapping, mapping.ImportClassProperty)
                                                    If String.IsNullOrWhiteSpace(fileValue) Then Continue For
                                                Case "HeadOfficeCode"
                                                    ' Head office codes are matched against the full
                                                    ' supplier list, which is not filtered by any active
                                                    ' flag.
                                                    fileValue = ImportBase.MapValue(supplierList, fileValue, addToInvalidMapping, mapping.ImportClassProperty)
                                                    If String.IsNullOrWhiteSpace(fileValue) Then Continue For

                                            End Select

                                            ' Non-lookup columns reach this point with fileValue
                                            ' equal to originalValue.
                                            mapping.SetValue(Of SupplierImport)(obj, fileValue, originalValue, addToInvalidMapping, mapping.ImportClassProperty)
                                        Catch ex As Exception
                                            ' An exception for one column is recorded against that
                                            ' property, so the remaining columns and rows are
                                            ' still processed.
                                            obj.InvalidValues.Add(mapping.ImportClassProperty, ex.Message)
                                        End Try
                                    End If
                                Next
                            End If
                        End If
                    End Sub)
    End Sub

#End Region

#Region " Head Office "

    ''' <summary>
    ''' Add HeadOffice.ImportId and SupplierId to the List
    ''' </summary>
    ''' <param name="SupplierId"></param>
    ''' <param name="HeadOfficeId"></param>
    ''' <remarks></remarks>
    Public Sub AddHeadOffice(ByVal SupplierId As Integer, ByVal HeadOfficeId As Integer)

        SyncLock _lockObject

            ' The key must follow the same "HeadOfficeId.SupplierId" order that IsBranchAccount
            ' and IsHeadOfficeAccount match on.
            If Not HeadOfficeList.Contains(String.Format("{0}.{1}", HeadOfficeId, SupplierId)) Then
                HeadOfficeList.Add(String.Format("{0}.{1}", HeadOfficeId, SupplierId))
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Remove HeadOffice.ImportId and SupplierId from the List
    ''' </summary>
    ''' <param name="SupplierId"></param>
    ''' <param name="HeadOfficeId"></param>
    ''' <remarks></remarks>
    Public Sub RemoveHeadOffice(ByVal SupplierId As Integer, ByVal HeadOfficeId As Integer)

        SyncLock _lockObject
            ' Removing a pair that is not in the set does nothing.
            HeadOfficeList.Remove(String.Format("{0}.{1}", HeadOfficeId, SupplierId))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Does the list contain a Branch record for the SupplierId
    ''' </summary>
    ''' <param name="SupplierId"></param>
    ''' <returns>True = yes, False = No</returns>
    ''' <remarks></remarks>
    Friend Function IsBranchAccount(ByVal SupplierId As Integer,
                                        ByVal validateDatabase As Boolean) As Boolean

        Dim linked As Boolean
        SyncLock _lockObject
            ' The leading dot makes the match exact on the branch id: for supplier 34, "12.34"
            ' matches but "12.134" does not.
            linked = HeadOfficeList.Any(Function(o) o.EndsWith(String.Format(".{0}", SupplierId)))
        End SyncLock
        ' The database is only queried when the set has no match and validateDatabase is True; it
        ' looks for this supplier with a non-null HeadOfficeId.
        Return linked OrElse
            (validateDatabase AndAlso ScalarCommand.RecordExists("SELECT NULL FROM [cr].[Supplier] WHERE SupplierId = @SupplierId AND HeadOfficeId IS NOT NULL", "@SupplierId", SupplierId))
    End Function

    ''' <summary>
    ''' Does the list contain a HeadOffice record for the SupplierId
    ''' </summary>
    ''' <param name="SupplierId"></param>
    ''' <returns>True = yes, False = No</returns>
    ''' <remarks></remarks>
    Friend Function IsHeadOfficeAccount(ByVal SupplierId As Integer,
                                        ByVal validateDatabase As Boolean) As Boolean
        Dim linked As Boolean
        SyncLock _lockObject
            ' The trailing dot makes the match exact on the head office id: for supplier 34,
            ' "34.5" matches but "134.5" does not.
            linked = HeadOfficeList.Any(Function(o) o.StartsWith(String.Format("{0}.", SupplierId)))
        End SyncLock
        ' When the database is checked, any supplier row naming this id as its HeadOfficeId counts
        ' as a head office link.
        Return linked OrElse
            (validateDatabase AndAlso ScalarCommand.RecordExists("SELECT NULL FROM [cr].[Supplier] WHERE HeadOfficeId = @SupplierId", "@SupplierId", SupplierId))
    End Function

#End Region

End Class
End Namespace
