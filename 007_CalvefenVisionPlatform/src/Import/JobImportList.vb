Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core

Namespace Import
    ''' <summary>
    ''' A list of JobImport rows, one per row of the import file.
    ''' </summary>
    <Serializable()>
    Public Class JobImportList
        Inherits CalvefenBusinessListBase(Of JobImportList, JobImport)

        ''' <summary>
        ''' Builds one JobImport per file row that has a code. The lookups are loaded once, limited
        ''' to the entries active for jobs, and shared by every row; lookup-backed columns are
        ''' converted to their ids before being set, and each row's errors are collected in its
        ''' InvalidValues. Rows are processed in parallel, so the list need not follow file order.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As ImportBase.Criteria)
            RaiseListChangedEvents = False
            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Dim idColumn = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("Code")).FileColumn
                Dim sortCodes = SortCodeLookupInfoList.GetList.Where(Function(o) o.JobActive).ToList()
                Dim analysisCodes = AnalysisCodeLookupInfoList.GetList.Where(Function(o) o.CustomersActive).ToList()
                Dim priorities = PriorityLookupInfoList.GetList.Where(Function(o) o.JobActive).ToList()
                Dim statuses = StatusLookupInfoList.GetList.Where(Function(o) o.JobActive).ToList()
                Dim taxCodes = Common.TaxCodeLookupInfoList.GetList
                Dim groups = JobCosting.JobGroupLookupInfoList.GetList
                Dim costCentres = JobCosting.CostCentreLookupInfoList.GetList
                Dim stages = JobCosting.StageLookupInfoList.GetList
                Dim retentionPolicies = JobCosting.RetentionPolicyInfoList.GetList
                Dim customers = Debtors.CustomerLookupInfoList.GetList
                Dim salesRepresentatives = Debtors.SalesRepresentativeLookupInfoList.GetList
                Dim projects = GeneralLedger.ProjectLookupInfoList.GetList

                ' Each lookup-backed property, with the list its codes are converted through.
                Dim lookups As New Dictionary(Of String, IEnumerable(Of ILookupInfo)) From {
                    {"SortCode", sortCodes},
                    {"AnalysisCode", analysisCodes},
                    {"PriorityCode", priorities},
                    {"StatusCode", statuses},
                    {"TaxCode", taxCodes},
                    {"JobGroupCode", groups},
                    {"CostCentre", costCentres},
                    {"JobStage", stages},
                    {"RetentionPolicyCode", retentionPolicies},
                    {"CustomerCode", customers},
                    {"SalesRepresentative", salesRepresentatives},
                    {"ProjectCode", projects}}

                Parallel.ForEach(criteria.Data.AsEnumerable(), New ParallelOptions() With {.MaxDegreeOfParallelism = DefaultManager.GetManager.CM.MaxParallelDup},
                    Sub(row As DataRow)
                        Dim code As String = Convert.ToString(row(idColumn))
                        ' A row with a blank code is ignored.
                        If String.IsNullOrWhiteSpace(code) Then Exit Sub

                        Dim obj As JobImport = JobImport.GetJob(code)
                        ' With UpdateOnly, a code that no stored job has is dropped.
                        If criteria.UpdateOnly AndAlso obj.Id <= 0 Then Exit Sub

                        Dim addInvalidValue As Action(Of String, String) = AddressOf obj.InvalidValues.Add
                        AddAsync(obj)

                        For Each mapping As ImportColumnMapping In criteria.Mappings.SelectedMappings
                            If String.IsNullOrWhiteSpace(mapping.FileColumn) OrElse row(mapping.FileColumn) Is Nothing Then Continue For
                            Dim value = Convert.ToString(row(mapping.FileColumn))
                            Dim original = value
                            Try
                                ' A blank lookup result moves to the next mapping, so the property
                                ' keeps its current value.
                                Dim lookup As IEnumerable(Of ILookupInfo) = Nothing
                                If lookups.TryGetValue(mapping.ImportClassProperty, lookup) Then
                                    value = ImportBase.MapValue(lookup, value, addInvalidValue, mapping.ImportClassProperty)
                                    If String.IsNullOrWhiteSpace(value) Then Continue For
                                End If

                                mapping.SetValue(Of JobImport)(obj, value, original, addInvalidValue, mapping.ImportClassProperty)
                            Catch ex As System.Exception
                                ' A failure on one mapping is recorded against that property; the
                                ' remaining mappings and rows are still processed.
                                obj.InvalidValues.Add(mapping.ImportClassProperty, ex.Message)
                            End Try
                        Next
                    End Sub)
            End Using
            RaiseListChangedEvents = True
        End Sub

    End Class

End Namespace
