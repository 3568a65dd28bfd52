' Builds the list of customer contacts to import from file rows, in parallel. Each row is matched
' by its Code column to an existing or new contact, then every selected mapping's value is applied
' to it. Customer values are first resolved through the customer lookup list, and failures are
' stored on the contact as invalid values instead of stopping the load. List-changed events are
' off while rows are added.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Extensions

Namespace Import

    <Serializable()>
    Public Class CustomerContactImportList
        Inherits Core.CalvefenBusinessListBase(Of CustomerContactImportList, CustomerContactImport)

        Private Sub New()
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As ImportBase.Criteria)

            ' Stops list-change notifications for each row added from the parallel loop, and turns
            ' them back on at the end.
            RaiseListChangedEvents = False
            ' First throws if there is no mapping for Code, so a Code mapping is required.
            Dim FileColumn = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("Code")).FileColumn
            ' Fetched once and shared by every parallel iteration.
            Dim LookupList = CustomerLookupInfoList.GetList

            System.Threading.Tasks.Parallel.ForEach(criteria.Data.AsEnumerable(), New System.Threading.Tasks.ParallelOptions With {.MaxDegreeOfParallelism = Common.DefaultManager.GetManager.CM.MaxParallelDup},
            Sub(item)

                Dim Code = Convert.ToString(item(FileColumn))
                If Not String.IsNullOrWhiteSpace(Code) Then
                    Dim CustomerContact = CustomerContactImport.GetCustomerContact(Code)
                    ' In update-only mode, a contact with no existing Id is skipped before it is
                    ' added to the list.
                    If criteria.UpdateOnly AndAlso CustomerContact.Id < 1 Then Exit Sub

                    ' Lets mapping helpers record a bad value against this contact.
                    Dim AddInvalidValueAction As Action(Of String, String) = AddressOf CustomerContact.InvalidValues.Add
                    AddAsync(CustomerContact)

                    For Each Mapping In criteria.Mappings.SelectedMappings
                        Dim FileValue = Convert.ToString(item(Mapping.FileColumn))
                        Dim OriginalValue = FileValue

                        Try
                            Select Case Mapping.ImportClassProperty.ToFieldName
                                Case "Customer"
                                    FileValue = ImportBase.MapValue(LookupList, FileValue, AddInvalidValueAction, Mapping.ImportClassProperty)
                                    ' An empty lookup result leaves the Customer property unset
                                    ' for this row.
                                    If String.IsNullOrWhiteSpace(FileValue) Then Continue For
                                Case Else
                            End Select

                            Mapping.SetValue(CustomerContact, FileValue, OriginalValue, AddInvalidValueAction, Mapping.ImportClassProperty)
                        Catch ex As System.Exception
                            ' Stores the exception message against the property, so the remaining
                            ' mappings for the row are still tried.
                            CustomerContact.InvalidValues.Add(Mapping.ImportClassProperty, ex.Message)
                        End Try
                    Next
                End If
            End Sub)

            RaiseListChangedEvents = True
        End Sub

    End Class
End Namespace
