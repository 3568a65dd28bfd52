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
                                Select Case mapping.ImportClassProperty
                                    Case "SortCode"
                                        value = ImportBase.MapValue(sortCodes, value, addInvalidValue, mapping.ImportClassProperty)
                                        If String.IsNullOrWhiteSpace(value) Then Continue For
                                    Case "AnalysisCode"
                                        value = ImportBase.MapValue(analysisCodes, value, addInvalidValue, mapping.ImportClassProperty)
                                        If String.IsNullOrWhiteSpace(value) Then Continue For
                                    Case "PriorityCode"
                                        value = ImportBase.MapValue(priorities, value, addInvalidValue, mapping.ImportClassProperty)
                                        If String.IsNullOrWhiteSpace(value) Then Continue For
                                    Case "StatusCode"
                                        value = ImportBase.MapValue(statuses, value, addInvalidValue, mapping.ImportClassProperty)
                                        If String.IsNullOrWhiteSpace(value) Then Continue For
                                    Case "TaxCode"
                                        value = ImportBase.MapValue(taxCodes, value, addInvalidValue, mapping.ImportClassProperty)
                                        If String.IsNullOrWhiteSpace(value) Then Continue For
                                    Case "JobGroupCode"
                                        value = ImportBase.MapValue(groups, value, addInvalidValue, mapping.ImportClassProperty)
                                        If String.IsNullOrWhiteSpace(value) Then Continue For
                                    Case "CostCentre"
                                        value = ImportBase.MapValue(costCentres, value, addInvalidValue, mapping.ImportClassProperty)
                                        If String.IsNullOrWhiteSpace(value) Then Continue For
                                    Case "JobStage"
                                        value = ImportBase.MapValue(stages, value, addInvalidValue, mapping.ImportClassProperty)
                                        If String.IsNullOrWhiteSpace(value) Then Continue For
                                    Case "RetentionPolicyCode"
                                        value = ImportBase.MapValue(retentionPolicies, value, addInvalidValue, mapping.ImportClassProperty)
                                        If String.IsNullOrWhiteSpace(value) Then Continue For
                                    Case "CustomerCode"
                                        value = ImportBase.MapValue(customers, value, addInvalidValue, mapping.ImportClassProperty)
                                        If String.IsNullOrWhiteSpace(value) Then Continue For
                                    Case "SalesRepresentative"
                                        value = ImportBase.MapValue(salesRepresentatives, value, addInvalidValue, mapping.ImportClassProperty)
                                        If String.IsNullOrWhiteSpace(value) Then Continue For
                                    Case "ProjectCode"
                                        value = ImportBase.MapValue(projects, value, addInvalidValue, mapping.ImportClassProperty)
                                        If String.IsNullOrWhiteSpace(value) Then Continue For
                                End Select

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
