' Builds the list of product-associate import rows from an imported data table and counts how
' often each product/associate pair appears. DataPortal_Fetch maps the two code columns to product
' ids through lookup dictionaries, then loads an import object for each pair. It copies the other
' mapped columns onto that object, working through rows in parallel. Every resolved pair is
' counted through AddDuplicate before the update-only filter applies. IsDuplicate can therefore
' flag pairs repeated anywhere in the file.
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Inventory

Namespace Import

    <Serializable()> Public Class ProductAssociateImportList
        Inherits CalvefenBusinessListBase(Of ProductAssociateImportList, ProductAssociateImport)

        ''' <summary>
        ''' Maps a "productId.associateId" key to the number of rows that resolved to that pair;
        ''' parallel workers share it, so writes are made under SyncLock.
        ''' </summary>
        Private duplicateList As New Dictionary(Of String, Integer)

        Private Sub AddDuplicate(ProductCode As Integer, ProductAssociateCode As Integer)
            SyncLock duplicateList
                ' For example, product id 5 with associate id 31 gives the key "5.31".
                Dim key As String = String.Format("{0}.{1}", ProductCode, ProductAssociateCode)
                If duplicateList.ContainsKey(key) Then
                    duplicateList.Item(key) += 1
                Else
                    duplicateList.Add(key, 1)
                End If
            End SyncLock
        End Sub

        Friend Function IsDuplicate(ProductCode As Integer, ProductAssociateCode As Integer) As Boolean
            Dim key As String = String.Format("{0}.{1}", ProductCode, ProductAssociateCode)
            SyncLock duplicateList
                If Not duplicateList.ContainsKey(key) Then Return False
            End SyncLock
            ' Each row adds 1 for its own pair, so True needs at least two rows with the same
            ' pair.
            Return duplicateList.Item(key) > 1
        End Function

#Region " Data Access "

        Private Sub DataPortal_Fetch(criteria As ImportBase.Criteria)
            Me.RaiseListChangedEvents = False
            Dim productCodeColumn, associateProductColumn As String
            ' First throws when no mapping targets ProductCode or AssociateProduct, so both
            ' mappings are required before fetching.
            productCodeColumn = (From o As ImportColumnMapping In criteria.Mappings Where o.ImportClassProperty.Equals("ProductCode")).First.FileColumn
            associateProductColumn = (From o As ImportColumnMapping In criteria.Mappings Where o.ImportClassProperty.Equals("AssociateProduct")).First.FileColumn

            ' Both dictionaries are keyed on Code from the same product list, so associates
            ' resolve against ordinary product codes; a repeated Code makes ToDictionary throw.
            Dim productLookup As Dictionary(Of String, ProductLookupInfo) = ProductLookupInfoList.GetList().ToDictionary(Function(obj) obj.Code)
            Dim associateLookup As Dictionary(Of String, ProductLookupInfo) = ProductLookupInfoList.GetList().ToDictionary(Function(obj) obj.Code)

            ' Rows are processed concurrently, up to MaxParallelDup at once, so items join the
            ' list in no fixed order.
            Parallel.ForEach(criteria.Data.AsEnumerable(), New ParallelOptions() With
                                                            {
                                                                .MaxDegreeOfParallelism = DefaultManager.GetManager().CM.MaxParallelDup
                                                            }, Sub(item As DataRow)
                                                                   Dim productCodeValue, associateProductValue As String
                                                                   productCodeValue = Convert.ToString(item(productCodeColumn))
                                                                   associateProductValue = Convert.ToString(item(associateProductColumn))
                                                                   ' A row with a blank code, or with a code missing
                                                                   ' from either lookup, is skipped; the Return below
                                                                   ' exits only this row's lambda.
                                                                   If Not String.IsNullOrWhiteSpace(productCodeValue) AndAlso Not String.IsNullOrWhiteSpace(associateProductValue) Then
                                                                       Dim product As ProductLookupInfo = Nothing
                                                                       productLookup.TryGetValue(productCodeValue, product)
                                                                       Dim associate As ProductLookupInfo = Nothing
                                                                       associateLookup.TryGetValue(associateProductValue, associate)
                                                                       If product Is Nothing OrElse associate Is Nothing Then Return
                                                                       AddDuplicate(product.Id, associate.Id)
                                                                       Dim importData As ProductAssociateImport = ProductAssociateImport.GetAssociate(product.Id, associate.Id, Not criteria.UpdateOnly)
                                                                       ' In update-only mode, a pair with no stored record
                                                                       ' (Id of zero or less, or a new object) is dropped.
                                                                       ' For example, UpdateOnly True with IsNew True skips
                                                                       ' the row, while UpdateOnly False lets every pair
                                                                       ' through.
                                                                       If Not (criteria.UpdateOnly = True And importData.Id <= 0) AndAlso Not (criteria.UpdateOnly = True And importData.IsNew = True) Then
                                                                           ' Routes conversion problems reported by SetValue
                                                                           ' into this row's InvalidValues.
                                                                           Dim invalidValues As Action(Of String, String) = New Action(Of String, String)(
                                                        AddressOf importData.InvalidValues.Add)
                                                                           AddAsync(importData)
                                                                           For Each col As ImportColumnMapping In criteria.Mappings.SelectedMappings

                                                                               ' Only non-empty mapped columns other than the two
                                                                               ' key columns are copied, because the key columns
                                                                               ' have already picked the object.
                                                                               If Not String.IsNullOrWhiteSpace(col.FileColumn) AndAlso
                                                                  Not item(col.FileColumn) Is Nothing AndAlso
                                                                  Not (col.FileColumn.Equals(productCodeColumn) Or col.FileColumn.Equals(associateProductColumn)) Then

                                                                                   Dim textValue As String = Convert.ToString(item(col.FileColumn))
                                                                                   Dim oldVal As String = textValue

                                                                                   Try

                                                                                       col.SetValue(importData, textValue, oldVal, invalidValues, col.ImportClassProperty)

                                                                                   Catch ex As System.Exception
                                                                                       ' A setter that throws is recorded as an invalid
                                                                                       ' value for its property instead of aborting, so the
                                                                                       ' remaining columns and rows still load.
                                                                                       importData.InvalidValues.Add(col.ImportClassProperty, ex.Message)
                                                                                   End Try

                                                                               End If
                                                                           Next
                                                                       End If
                                                                   End If
                                                               End Sub)

            ' Parallel.ForEach blocks until every row is done, so events resume only once the list
            ' is complete.
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
