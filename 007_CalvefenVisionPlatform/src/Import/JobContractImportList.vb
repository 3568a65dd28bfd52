' Turns the rows of an uploaded data table into a list of job-contract import records. Each row
' with a non-blank code gets its own record, fetched by that code. The record is added to the
' list, and then each selected column mapping is applied to it. Job and Contract text is first
' translated through lookup lists that are loaded once before the loop. Rows run in parallel, so
' the criteria and the lookup lists are shared by every iteration while each row works only on its
' own record. Conversion and assignment failures are stored in the record's InvalidValues rather
' than stopping the import.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.JobCosting

Namespace Import
''' <summary>
''' Serializable so the list can travel through the CSLA data portal.
''' </summary>
<Serializable()>
Public Class JobContractImportList
    Inherits Calvefen.Vision.Platform.Core.CalvefenBusinessListBase(Of JobContractImportList, JobContractImport)

#Region "Constructors"
    ''' <summary>
    ''' Private, so instances are produced by the data portal calling DataPortal_Fetch rather than
    ''' by New.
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
        ' List-changed notifications are turned off while records are added in bulk. They are
        ' turned back on at the end, so listeners are not raised once for every added record.
        RaiseListChangedEvents = False
        ' The file column mapped to the Code property identifies each row. First throws if no
        ' mapping targets Code, so that mapping must exist before the fetch can run.
        Dim columnName = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("Code")).FileColumn

        ' Both lookup lists are loaded once here and read by every parallel iteration, instead of
        ' being reloaded for each row.
        Dim JobLookupList As JobLookupInfoList = JobLookupInfoList.GetList
        Dim contractlookupList As ContractLookupInfoList = ContractLookupInfoList.GetList

        ' Rows are processed concurrently, capped at the configured MaxParallelDup. The order in
        ' which rows are handled need not follow their order in the file.
        System.Threading.Tasks.Parallel.ForEach(criteria.Data.AsEnumerable, New System.Threading.Tasks.ParallelOptions With {.MaxDegreeOfParallelism = DefaultManager.GetManager.CM.MaxParallelDup}, Sub(item)
                                                                                                                                                                                   Dim fileCode As String = Convert.ToString(item(columnName))
                                                                                                                                                                                   ' A blank, whitespace or DBNull code cell produces
                                                                                                                                                                                   ' no record at all, because Convert.ToString turns
                                                                                                                                                                                   ' DBNull into an empty string.
                                                                                                                                                                                   If Not String.IsNullOrWhiteSpace(fileCode) Then

                                                                                                                                                                                       ' Each row fetches a separate record by its code, so
                                                                                                                                                                                       ' no record is touched by two threads.
                                                                                                                                                                                       Dim jobContract As JobContractImport = JobContractImport.GetJobContract(fileCode)

                                                                                                                                                                                       ' In update-only mode a record whose Id is below 1
                                                                                                                                                                                       ' is dropped. Exit Sub here leaves only this row's
                                                                                                                                                                                       ' lambda, so the remaining rows still run.
                                                                                                                                                                                       If (criteria.UpdateOnly) Then
                                                                                                                                                                                           If jobContract.Id < 1 Then
                                                                                                                                                                                               Exit Sub
                                                                                                                                                                                           End If
                                                                                                                                                                                       End If

                                                                                                                                                                                       ' Binds the record's InvalidValues.Add as a
                                                                                                                                                                                       ' callback, so MapValue and SetValue can attach
                                                                                                                                                                                       ' per-property messages to this record.
                                                                                                                                                                                       Dim itemException As Action(Of String, String) = AddressOf jobContract.InvalidValues.Add

                                                                                                                                                                                       ' The record is added before any field is mapped, so
                                                                                                                                                                                       ' a row whose mappings all fail still appears in the
                                                                                                                                                                                       ' list together with its InvalidValues.
                                                                                                                                                                                       AddAsync(jobContract)

                                                                                                                                                                                       ' Only the selected mappings are applied; file
                                                                                                                                                                                       ' columns without a selected mapping are ignored.
                                                                                                                                                                                       For Each fieldMapping As ImportColumnMapping In criteria.Mappings.SelectedMappings
                                                                                                                                                                                           Dim val As String
                                                                                                                                                                                           val = Convert.ToString(item(fieldMapping.FileColumn))
                                                                                                                                                                                           ' The raw cell text is kept in import, while val may
                                                                                                                                                                                           ' be replaced by a looked-up value, so SetValue
                                                                                                                                                                                           ' receives both forms.
                                                                                                                                                                                           Dim import As String = val
                                                                                                                                                                                           Try

                                                                                                                                                                                               ' Lookup-backed properties are picked out by field
                                                                                                                                                                                               ' name. Every other property falls through to
                                                                                                                                                                                               ' SetValue with its text unchanged.
                                                                                                                                                                                               Select Case fieldMapping.ImportClassProperty.ToFieldName

                                                                                                                                                                                                   Case "Job"
                                                                                                                                                                                                       ' Translates the job text from the file into the
                                                                                                                                                                                                       ' value SetValue will store, using the job list
                                                                                                                                                                                                       ' loaded before the loop.
                                                                                                                                                                                                       val = ImportBase.MapValue(Of JobLookupInfo)(JobLookupList, val, itemException, fieldMapping.ImportClassProperty)
                                                                                                                                                                                                       ' A blank lookup result skips SetValue for this
                                                                                                                                                                                                       ' mapping, so the property keeps whatever value the
                                                                                                                                                                                                       ' fetched record already had.
                                                                                                                                                                                                       If String.IsNullOrWhiteSpace(val) Then Continue For
                                                                                                                                                                                                   Case "Contract"
                                                                                                                                                                                                       ' Same translation for the contract text, using the
                                                                                                                                                                                                       ' preloaded contract list.
                                                                                                                                                                                                       val = ImportBase.MapValue(Of Platform.Common.ContractLookupInfo)(contractlookupList, val, itemException, fieldMapping.ImportClassProperty)
                                                                                                                                                                                                       ' As for Job, a blank result leaves the record's
                                                                                                                                                                                                       ' contract as fetched.
                                                                                                                                                                                                       If String.IsNullOrWhiteSpace(val) Then Continue For
                                                                                                                                                                                               End Select


                                                                                                                                                                                               ' Writes the possibly translated value onto the
                                                                                                                                                                                               ' record. The original text and the error callback
                                                                                                                                                                                               ' are passed along with it.
                                                                                                                                                                                               fieldMapping.SetValue(jobContract, val, import, itemException, fieldMapping.ImportClassProperty)
                                                                                                                                                                                           Catch ex As Exception
                                                                                                                                                                                               ' Any exception from lookup or assignment is
                                                                                                                                                                                               ' recorded against this property, and the loop moves
                                                                                                                                                                                               ' on to the next mapping. One bad cell therefore
                                                                                                                                                                                               ' does not abort the row or the import.
                                                                                                                                                                                               jobContract.InvalidValues.Add(fieldMapping.ImportClassProperty, ex.Message)
                                                                                                                                                                                           End Try
                                                                                                                                                                                       Next

                                                                                                                                                                                   End If
                                                                                                                                                                               End Sub)

        ' Notifications resume only after every row has been handled, since Parallel.ForEach
        ' returns once all iterations have completed.
        RaiseListChangedEvents = True
    End Sub
#End Region

End Class
End Namespace
