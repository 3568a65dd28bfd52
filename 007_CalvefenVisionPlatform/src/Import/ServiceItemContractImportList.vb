' Builds the list of service-item contract import records from an uploaded data table. For each
' row with a code, the matching record is fetched or created by
' ServiceItemContractImport.GetServiceItemContract and added to the list. Every selected mapping
' is then applied to it. Service item and contract text is turned into stored values through two
' lookup lists loaded once up front. Rows are handled in parallel, sharing the criteria and
' lookups while each row changes only its own record. Bad cells end up in the record's
' InvalidValues instead of halting the import.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Service

Namespace Import
''' <summary>
''' Serializable so the list can pass through the CSLA data portal.
''' </summary>
<Serializable()>
Public Class ServiceItemContractImportList
    Inherits Calvefen.Vision.Platform.Core.CalvefenBusinessListBase(Of ServiceItemContractImportList, ServiceItemContractImport)

#Region "Constructors"
    ''' <summary>
    ''' Private, so the list is created only by the data portal running DataPortal_Fetch.
    ''' </summary>
    Private Sub New()
        ' prevent direct create
    End Sub
#End Region

#Region "Data Access"


    ''' <summary>
    ''' Called by CSLA. 
    ''' This will use a the data table that was uploaded by the user in the import
    ''' to "fetch" the business objects. 
    ''' </summary>
    ''' <param name="criteria"></param>
    ''' <remarks></remarks>
    Private Sub DataPortal_Fetch(ByVal criteria As ImportBase.Criteria)
        ' Suppresses list-changed events while records are added in bulk; they are enabled again
        ' after the loop.
        RaiseListChangedEvents = False
        ' Finds the file column mapped to Code. First throws when no mapping targets Code, so a
        ' Code mapping is required before the fetch can run.
        Dim columnName = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("Code")).FileColumn

        ' Loaded once and shared by all iterations rather than fetched again for every row.
        Dim serviceItemList As ServiceItemLookupInfoList = ServiceItemLookupInfoList.GetList
        Dim contractlookupList As ContractLookupInfoList = ContractLookupInfoList.GetList

        ' Rows run concurrently, up to MaxParallelDup at a time, so they are not handled in file
        ' order.
        System.Threading.Tasks.Parallel.ForEach(criteria.Data.AsEnumerable, New System.Threading.Tasks.ParallelOptions With {.MaxDegreeOfParallelism = DefaultManager.GetManager.CM.MaxParallelDup}, Sub(item)
                                                                                                                                                                                   Dim fileCode As String = Convert.ToString(item(columnName))
                                                                                                                                                                                   ' A blank or DBNull code cell is skipped, since
                                                                                                                                                                                   ' Convert.ToString maps DBNull to an empty string.
                                                                                                                                                                                   If Not String.IsNullOrWhiteSpace(fileCode) Then

                                                                                                                                                                                       ' A code with no stored row still returns a new
                                                                                                                                                                                       ' record with Id 0, so every non-blank row gets a
                                                                                                                                                                                       ' record here.
                                                                                                                                                                                       Dim serviceItemContract As ServiceItemContractImport = ServiceItemContractImport.GetServiceItemContract(fileCode)

                                                                                                                                                                                       ' With UpdateOnly set, a record with an Id below 1,
                                                                                                                                                                                       ' such as the new record created for an unknown
                                                                                                                                                                                       ' code, is not added. Exit Sub ends only this row's
                                                                                                                                                                                       ' lambda.
                                                                                                                                                                                       If (criteria.UpdateOnly) Then
                                                                                                                                                                                           If serviceItemContract.Id < 1 Then
                                                                                                                                                                                               Exit Sub
                                                                                                                                                                                           End If
                                                                                                                                                                                       End If

                                                                                                                                                                                       ' The record's InvalidValues.Add becomes the error
                                                                                                                                                                                       ' callback handed to MapValue and SetValue for this
                                                                                                                                                                                       ' row.
                                                                                                                                                                                       Dim itemException As Action(Of String, String) = AddressOf serviceItemContract.InvalidValues.Add

                                                                                                                                                                                       ' Added before mapping, so even a row whose values
                                                                                                                                                                                       ' all fail reaches the list and shows its errors.
                                                                                                                                                                                       AddAsync(serviceItemContract)

                                                                                                                                                                                       ' Unselected columns in the file are never read.
                                                                                                                                                                                       For Each fieldMapping As ImportColumnMapping In criteria.Mappings.SelectedMappings
                                                                                                                                                                                           Dim val As String
                                                                                                                                                                                           val = Convert.ToString(item(fieldMapping.FileColumn))
                                                                                                                                                                                           ' Keeps the raw text, because val may be swapped for
                                                                                                                                                                                           ' a looked-up value before SetValue receives both.
                                                                                                                                                                                           Dim import As String = val
                                                                                                                                                                                           Try

                                                                                                                                                                                               ' Only ServiceItem and Contract need a lookup; every
                                                                                                                                                                                               ' other field passes its text straight to SetValue.
                                                                                                                                                                                               Select Case fieldMapping.ImportClassProperty.ToFieldName

                                                                                                                                                                                                   Case "ServiceItem"
                                                                                                                                                                                                       ' Converts the service item text into the value to
                                                                                                                                                                                                       ' store, using the preloaded service item list.
                                                                                                                                                                                                       val = ImportBase.MapValue(Of ServiceItemLookupInfo)(serviceItemList, val, itemException, fieldMapping.ImportClassProperty)
                                                                                                                                                                                                       ' A blank result skips this mapping, leaving the
                                                                                                                                                                                                       ' fetched or default value in place.
                                                                                                                                                                                                       If String.IsNullOrWhiteSpace(val) Then Continue For
                                                                                                                                                                                                   Case "Contract"
                                                                                                                                                                                                       ' Same conversion for the contract text, using the
                                                                                                                                                                                                       ' preloaded contract list.
                                                                                                                                                                                                       val = ImportBase.MapValue(Of Platform.Common.ContractLookupInfo)(contractlookupList, val, itemException, fieldMapping.ImportClassProperty)
                                                                                                                                                                                                       ' A blank result leaves the contract as it was.
                                                                                                                                                                                                       If String.IsNullOrWhiteSpace(val) Then Continue For
                                                                                                                                                                                               End Select


                                                                                                                                                                                               ' Assigns the converted value and passes the raw
                                                                                                                                                                                               ' text and the error callback with it. On an
                                                                                                                                                                                               ' existing record, CanWriteProperty blocks
                                                                                                                                                                                               ' ServiceItem and Contract.
                                                                                                                                                                                               fieldMapping.SetValue(serviceItemContract, val, import, itemException, fieldMapping.ImportClassProperty)
                                                                                                                                                                                           Catch ex As Exception
                                                                                                                                                                                               ' Exceptions are stored against the property being
                                                                                                                                                                                               ' mapped, and the remaining mappings of the row
                                                                                                                                                                                               ' still run.
                                                                                                                                                                                               serviceItemContract.InvalidValues.Add(fieldMapping.ImportClassProperty, ex.Message)
                                                                                                                                                                                           End Try
                                                                                                                                                                                       Next

                                                                                                                                                                                   End If
                                                                                                                                                                               End Sub)

        ' Events are restored only once all rows are done, because Parallel.ForEach blocks until
        ' every iteration has finished.
        RaiseListChangedEvents = True
    End Sub
#End Region

End Class
End Namespace
