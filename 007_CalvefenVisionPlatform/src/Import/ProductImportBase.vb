' Builds a preview list of products from imported file rows and turns the savable ones into T-SQL
' batches. The list's fetch reads rows in parallel, finds each product by its code column,
' converts lookup-coded columns through read-only lookup lists, and records bad values on the
' product. GetScripts then walks the preview data and emits one transaction block per savable
' product. New products go through an insert procedure; existing ones get reconciliation
' validation, a column update, a base unit-of-measure update, extended properties, a
' reconciliation merge and a change-log entry. One cache refresh script follows all product
' blocks.
Imports Csla
Imports System.ComponentModel.DataAnnotations
Imports System.Text
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports System.Threading.Tasks

Namespace Import

  <Serializable()> _
  Public Class ProductImportBase
    Inherits CalvefenImportBase(Of ProductImportList, ProductImport)

    ''' <summary>
    ''' Override to provide a unique update object name.
    ''' </summary>
    Public Overrides ReadOnly Property UpdateObjectType() As String
      Get
        ' The same word is passed as the cache name to the cache refresh script that GetScripts
        ' builds.
        Return "Product"
      End Get
    End Property


    ''' <summary>
    ''' Returns one script per savable product, in preview order, then the cache script; with
    ''' nothing savable the list holds only the cache script.
    ''' </summary>
    Public Overrides Function GetScripts() As List(Of String)

      Dim updateStatementstoExecute = New List(Of String)

      ' The |COLUMNS| placeholder is replaced per product with the parameters from
      ' BuildInsertString, and the procedure hands the new key back through @Id OUTPUT.
      Dim sqlInsertTemplate As String = String.Format("EXEC {0} @ProductId = @Id OUTPUT, |COLUMNS| ", "[ic].[importProduct]")

      ' A fixed change-log call that passes @Id twice and "U"; it is appended only for existing
      ' products, at the end of their block.
      Dim sqlchangeLoginstertTemplate As String = String.Format("EXEC {0} {1},{2},{3},{4},{5}",
                                                                        "[admin].[changeLogMassUpdate]",
                                                                        "ic",
                                                                        "Product",
                                                                        "@Id",
                                                                        "@Id",
                                                                        "U")

      ' The validate and merge calls share the same fixed arguments and read @Id, so they work
      ' only after @Id is set earlier in the same block.
      Dim validateReconciliationLog As String = String.Format("EXEC {0} '{1}', '{2}', '{3}', @Id",
                                                              "[core].[validateReconciliationLog]",
                                                              "Vision453609U",
                                                              "[ic].[Product]",
                                                              "ProductId")

      Dim mergeReconciliationLog As String = String.Format("EXEC {0} '{1}', '{2}', '{3}', @Id",
                                                           "[core].[mergeReconciliationLog]",
                                                           "Vision453609U",
                                                           "[ic].[Product]",
                                                           "ProductId")

      Dim updateCacheScript As String = String.Format("EXEC {0} 'Product'", "[core].[updateCache]")

      ' The progress callback runs once per preview item, savable or not, so progress covers the
      ' whole list.
      For Each obj As ProductImport In Me._previewData
        If obj.IsSavable() Then
          Dim sql As String

          Dim stmt As New StringBuilder()

          stmt.AppendLine("BEGIN")
          stmt.AppendLine("BEGIN TRAN")
          ' Each block is a separate list entry, so it declares its own @Id.
          stmt.AppendLine("DECLARE @Id as INTEGER")

          If obj.IsNew Then
            sql = sqlInsertTemplate.Replace("|COLUMNS|", BuildInsertString(Me.Mappings, obj, "@CreatedBy", "@ApplicationKey"))

            stmt.AppendLine(sql)

            stmt.AppendLine(BuildExtendedPropertyUpdate(Me.Mappings, obj))

          Else

            ' For an existing product @Id comes straight from obj.Id; an Id of 42 gives "select
            ' @Id = 42".
            stmt.AppendLine(String.Format("select @Id = {0}", obj.Id))

            ' Validation runs before any row changes, and the merge further down runs only after
            ' all updates.
            stmt.AppendLine(validateReconciliationLog)

            stmt.AppendLine(BuildUpdateString(Me.Mappings.SelectedMappings, obj, "[ic].[Product]", "ProductId", "@Id", "LastModifiedBy", "LastModifiedOn"))

            'Are we updating the base UOM
            stmt.AppendLine(BuildUnitOfMeasurementUpdateStatement(obj))

            ' Extended properties are written in both branches, after the product row has been
            ' inserted or updated.
            stmt.AppendLine(BuildExtendedPropertyUpdate(Me.Mappings, obj))

            stmt.AppendLine(mergeReconciliationLog)

            stmt.AppendLine(sqlchangeLoginstertTemplate)

          End If

          stmt.AppendLine("COMMIT TRAN")
          stmt.AppendLine("END")

          updateStatementstoExecute.Add(stmt.ToString())
        End If

        If UIUpdateMethod IsNot Nothing Then UIUpdateMethod.Invoke()
      Next

      ' Added once after the loop, even when no product was savable.
      updateStatementstoExecute.Add(updateCacheScript)

      Return updateStatementstoExecute

    End Function

    ''' <summary>
    ''' Changes UnitOfMeasureId only on the product's default unit-of-measure row; BaseUOM 7 and Id
    ''' 42 give "SET UnitOfMeasureId = 7 WHERE ProductId = 42 AND IsDefault = 1", with both values
    ''' placed in the text by String.Format.
    ''' </summary>
    Protected Friend Function BuildUnitOfMeasurementUpdateStatement(obj As ProductImport) As String
      Return String.Format("UPDATE {0} 
                                     SET {1} = {2} 
                                   WHERE {3} = {4} 
                                     AND {5} = 1",
                                      "[ic].[ProductUnitOfMeasure]",
                                      "UnitOfMeasureId",
                                      obj.BaseUOM,
                                      "ProductId",
                                      obj.Id,
                                      "IsDefault")

    End Function

    ''' <summary>
    ''' Takes a snapshot of the savable items with ToList, then runs the OnUpdate rules on each one,
    ''' reporting progress before each check.
    ''' </summary>
    Public Overrides Sub DoCheckRulesWithLocking()
      For Each obj In (From item In Me.GetPreviewData
                       Where item.IsSavable()).ToList()
        If UIUpdateMethod IsNot Nothing Then UIUpdateMethod.Invoke()
        obj.CheckRules(Validation.ValidationRuleState.OnUpdate)
      Next

    End Sub

  End Class


  <Serializable()> _
  Public Class ProductImportList
    Inherits CalvefenBusinessListBase(Of ProductImportList, ProductImport)

#Region "Data Access"


    Private Sub DataPortal_Fetch(ByVal criteria As ImportBase.Criteria)

      ' Suppresses list-change notifications while rows are added; they are turned back on after
      ' the parallel loop finishes.
      RaiseListChangedEvents = False

      'set the File Column
      Dim fileColumn As String = (From o In criteria.Mappings
                                  Where o.ImportClassProperty.Equals("Code")).First().FileColumn


      ' Only sort codes marked ProductActive can be matched.
      Dim sortCodes As List(Of Platform.Common.SortCodeLookupInfo) = (From o In Core.CalvefenReadOnlyListBase(Of Common.SortCodeLookupInfoList, Common.SortCodeLookupInfo).GetList()
                                                                       Where o.ProductActive = True).ToList()

      Dim productGroupLists As Inventory.ProductGrouplookupInfoList = Core.CalvefenReadOnlyListBase(Of Inventory.ProductGrouplookupInfoList, Inventory.ProductGroupLookupInfo).GetList()
      Dim taxCodeLookupInfoList As Common.TaxCodeLookupInfoList = Core.CalvefenReadOnlyListBase(Of Common.TaxCodeLookupInfoList, Common.TaxCodeLookupInfo).GetList()
      Dim unitOfMeasureInfoList As Inventory.UnitOfMeasureInfoList = Core.CalvefenReadOnlyListBase(Of Inventory.UnitOfMeasureInfoList, Inventory.UnitOfMeasureInfo).GetList()
      Dim productLookupInfoList As Inventory.ProductLookupInfoList = Core.CalvefenReadOnlyListBase(Of Inventory.ProductLookupInfoList, Inventory.ProductLookupInfo).GetList()

      ' Fetched separately from productLookupInfoList; SourceFromProduct is matched against this
      ' list and ReplacementProductCode against the other.
      Dim existingProducts As Inventory.ProductLookupInfoList = Core.CalvefenReadOnlyListBase(Of Inventory.ProductLookupInfoList, Inventory.ProductLookupInfo).GetList()

      ' The degree of parallelism comes from the manager's configuration, so rows are handled
      ' concurrently and in no fixed order.
      Parallel.ForEach(criteria.[Data].AsEnumerable(),
                       New ParallelOptions() With {.MaxDegreeOfParallelism = Common.DefaultManager.GetManager().CM.MaxParallelDup},
                       Sub(item)

                         Dim c As String = Convert.ToString(item(fileColumn))

                         Dim obj As ProductImport

                         ' Rows whose code cell is blank are skipped entirely.
                         If Not (String.IsNullOrWhiteSpace(c)) Then

                           obj = ProductImport.GetProduct(c)

                           ' The same delegate goes to MapValue and SetValue, so every conversion
                           ' error lands in this product's InvalidValues.
                           Dim addValue As Action(Of String, String) = AddressOf obj.InvalidValues.Add
                           ' In update-only mode, products without a positive Id are never added;
                           ' Exit Sub ends only this row's lambda.
                           If criteria.UpdateOnly And obj.Id <= 0 Then Exit Sub

                           ' The product is added before its columns are filled, so the list entry
                           ' receives the values set below.
                           Me.AddAsync(obj)

                           For Each m As ImportColumnMapping In criteria.Mappings.SelectedMappings

                             ' A mapping is skipped when it has no file column or the cell is
                             ' Nothing.
                             If Not String.IsNullOrWhiteSpace(m.FileColumn) AndAlso item(m.FileColumn) IsNot Nothing Then

                               Dim value As String = Convert.ToString(item(m.FileColumn))
                               ' Keeps the raw cell text so SetValue receives both the converted
                               ' value and what the file held.
                               Dim originalValue As String = value

                               Try

                                 ' Lookup-backed properties are converted to stored values here;
                                 ' all other properties go to SetValue unchanged.
                                 Select Case m.ImportClassProperty.ToFieldName()

                                   Case "SourceFromProduct"

                                     value = ImportBase.MapValue(Of Inventory.ProductLookupInfo)(existingProducts, value, addValue, m.ImportClassProperty)
                                     ' An empty lookup result leaves this property unset and moves
                                     ' on to the next mapping.
                                     If String.IsNullOrWhiteSpace(value) Then Continue For


                                   Case "SortCode"
                                     value = ImportBase.MapValue(Of Common.SortCodeLookupInfo)(sortCodes, value, addValue, m.ImportClassProperty)
                                     If String.IsNullOrWhiteSpace(value) Then Continue For

                                   Case "GroupCode"
                                     value = ImportBase.MapValue(Of Inventory.ProductGroupLookupInfo)(productGroupLists, value, addValue, m.ImportClassProperty)
                                     If String.IsNullOrWhiteSpace(value) Then Continue For

                                   ' Both tax columns are matched against the same tax code list.
                                   Case "SalesTaxCode", "PurchasesTaxCode"
                                     value = ImportBase.MapValue(Of Common.TaxCodeLookupInfo)(taxCodeLookupInfoList, value, addValue, m.ImportClassProperty)
                                     If String.IsNullOrWhiteSpace(value) Then Continue For

                                   Case "BaseUOM"
                                     value = ImportBase.MapValue(Of Inventory.UnitOfMeasureInfo)(unitOfMeasureInfoList, value, addValue, m.ImportClassProperty)
                                     If String.IsNullOrWhiteSpace(value) Then Continue For

                                   Case "ReplacementProductCode"
                                     value = ImportBase.MapValue(Of Inventory.ProductLookupInfo)(productLookupInfoList, value, addValue, m.ImportClassProperty)
                                     If String.IsNullOrWhiteSpace(value) Then Continue For

                                 End Select

                                 m.SetValue(obj, value, originalValue, addValue, m.ImportClassProperty)

                               Catch ex As System.Exception
                                 ' Any exception is recorded against the property with its
                                 ' message, and processing continues with the next mapping.
                                 obj.InvalidValues.Add(m.ImportClassProperty, ex.Message)
                               End Try

                             End If

                           Next

                         End If

                       End Sub)

      ' Notifications resume only after every row has been processed.
      RaiseListChangedEvents = True

    End Sub

#End Region


  End Class


End Namespace
