' Builds a list of account segment import rows from an imported data table. Each row is paired
' with a segment found by its code and level, and the mapped file columns are then copied onto it.
' The fetch reads the code and level column names from the criteria mappings and loads the segment
' level and account type lookups once. It then processes the table rows in parallel, with a cap on
' how many run at once. Rows with a blank code or an unknown level name are dropped. A column that
' fails to apply is recorded on that row's InvalidValues and does not stop the import.
Imports Csla
Imports System.Linq.Expressions
Imports Calvefen.Vision.Platform.Extensions

Namespace Import

    <Serializable()>
    Public Class AccountSegmentImportList
        Inherits Core.CalvefenBusinessListBase(Of AccountSegmentImportList, AccountSegmentImport)

#Region "Methods"

        ''' <summary>
        ''' The criteria must contain mappings for both SegmentCode and SegmentLevel, or First
        ''' throws before any row is read.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As ImportBase.Criteria)

            Using cm = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)

                ' List change notifications stay off while rows are added and are switched back on
                ' only after every row has been processed.
                RaiseListChangedEvents = False

                ' These hold file column names, not cell values; they are used to index each
                ' DataRow below.
                Dim segmentCode As String = criteria.Mappings.First(Function(o As ImportColumnMapping) o.ImportClassProperty.Equals("SegmentCode")).FileColumn

                Dim pSegmentLevel As String = criteria.Mappings.First(Function(o As ImportColumnMapping) o.ImportClassProperty.Equals("SegmentLevel")).FileColumn
                ' Both lookups are loaded once and only read by the parallel iterations.
                Dim levelList As Vision.Platform.GeneralLedger.SegmentLevelLookupInfoList = Vision.Platform.GeneralLedger.SegmentLevelLookupInfoList.GetList
                Dim accountTypeList As Vision.Platform.GeneralLedger.AccountTypeLookupInfoList = Vision.Platform.GeneralLedger.AccountTypeLookupInfoList.GetList

                ' The degree of parallelism comes from the common manager's MaxParallelDup
                ' setting.
                Parallel.ForEach(criteria.Data.AsEnumerable, New ParallelOptions With {.MaxDegreeOfParallelism = Calvefen.Vision.Platform.Common.DefaultManager.GetManager().CM.MaxParallelDup}, Sub(item As DataRow)

                    Dim segmentVal As String = Convert.ToString(item(segmentCode))
                    If Not String.IsNullOrWhiteSpace(segmentVal) Then

                        Dim levelName As String = Convert.ToString(item(pSegmentLevel))

                        ' The level must equal a SegmentName exactly (case-sensitive), and the
                        ' first match wins. An unmatched level name skips the row with no error
                        ' recorded.
                        Dim segmentLevel As Platform.GeneralLedger.SegmentLevelLookupInfo = levelList.FirstOrDefault(Function(c) c.SegmentName.Equals(levelName))
                        If segmentLevel IsNot Nothing Then

                            Dim newItem As AccountSegmentImport = AccountSegmentImport.GetSegment(segmentVal, segmentLevel.Id)

                            ' This delegate lets MapValue and SetValue record bad values against
                            ' this row.
                            Dim invalidAdd As Action(Of String, String) = AddressOf newItem.InvalidValues.Add
                            ' In update-only mode, a segment with Id zero or less is skipped. For
                            ' example, UpdateOnly True with Id 0 skips the row, while UpdateOnly
                            ' False adds every row that got this far.
                            If Not (criteria.UpdateOnly And newItem.Id <= 0) Then
                                ' The row is added before its columns are set, so it stays in the
                                ' list even if every column fails.
                                AddAsync(newItem)
                                For Each importMapping As ImportColumnMapping In criteria.Mappings.SelectedMappings
                                    If Not String.IsNullOrWhiteSpace(importMapping.FileColumn) AndAlso item(importMapping.FileColumn) IsNot Nothing Then
                                        Dim val As String = Convert.ToString(item(importMapping.FileColumn))
                                        Dim errorValue As String = val
                                        Try
                                            Select Case importMapping.ImportClassProperty.ToFieldName
                                                Case "SegmentLevel"
                                                    ' The level already chose the segment above, so it
                                                    ' is not set again as a value.
                                                    Continue For
                                                Case "AccountType"
                                                    ' The account type text is replaced by its mapped
                                                    ' lookup value. A blank result leaves the property
                                                    ' unset and moves on to the next column.
                                                    val = ImportBase.MapValue(accountTypeList, val, invalidAdd, importMapping.ImportClassProperty)
                                                    If String.IsNullOrWhiteSpace(val) Then
                                                        Continue For
                                                    End If
                                            End Select
                                            ' errorValue keeps the original file text even when
                                            ' val now holds the mapped account type value.
                                            importMapping.SetValue(newItem, val, errorValue, invalidAdd, importMapping.ImportClassProperty)
                                        Catch ex As Exception
                                            ' The exception message is stored against the
                                            ' property, and the loop continues with the next
                                            ' column.
                                            newItem.InvalidValues.Add(importMapping.ImportClassProperty, ex.Message)
                                        End Try
                                    End If
                                Next
                            End If
                        End If
                    End If
                End Sub)

                RaiseListChangedEvents = True

            End Using

        End Sub

#End Region

    End Class

End Namespace
