' Drives a bulk product barcode import over a preview list of ProductBarcodeImport rows.
' GetScripts turns each savable row into its own transactional T-SQL batch that calls
' [ic].[importProductBarcode], and appends one final cache refresh for products.
' DoCheckRulesWithLocking re-validates the savable rows using update-state rules.
Imports Calvefen.Vision.Platform.Validation
Imports System.Text

Namespace Import
	<Serializable()> _
	Public Class ProductBarcodeImportBase
		Inherits CalvefenImportBase(Of ProductBarcodeImportList, ProductBarcodeImport)


#Region " Authorisation Rules "

		Public Overrides ReadOnly Property CanAccessView() As Boolean
			Get
				' Access is checked against the full type name of ProductImportBase, so viewing
				' this import follows the product import permission.
				Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(ProductImportBase).FullName)
			End Get
		End Property

		Public Overrides ReadOnly Property UpdateObjectType() As String
			Get
				Return "Product"
			End Get
		End Property
#End Region

#Region " Factory Methods "
		Public Overrides Function GetScripts() As List(Of String)
			Dim listResult As List(Of String) = New List(Of String)()
			Dim insertString As String = String.Format("EXEC {0} |COLUMNS| ", "[ic].[importProductBarcode]")
			Dim finaliseString As String = String.Format("EXEC {0} 'Product'", "[core].[updateCache]")

            Dim changeScript As String = String.Format("EXEC {0} 'ic', 'Product', @ProductId, @ProductId, 'U'", "[admin].[changeLogMassUpdate]")

            ' The keys record which product ids have already received a change-log call, so the
            ' first savable row for each product logs the change and later rows for that product
            ' do not.
            Dim logIdList As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
            ' For example, savable rows for products 7, 7 and 9 yield three batches, with the
            ' change-log line only in the first batch for product 7 and in the batch for product
            ' 9.
            For Each importItem As ProductBarcodeImport In DirectCast(_previewData, ProductBarcodeImportList)
                If importItem.IsSavable Then
                    Dim itemLine As String
                    Dim updateString As New StringBuilder
                    updateString.AppendLine("BEGIN")
                    updateString.AppendLine("BEGIN TRAN")
                    updateString.AppendLine(String.Format("DECLARE @ProductId AS INTEGER= {0}", importItem.ProductCode))
                    If (Not logIdList.ContainsKey(importItem.ProductCode)) Then
                        logIdList.Add(importItem.ProductCode, importItem.ProductCode.ToString())
                        updateString.AppendLine(changeScript)
                    End If

                    ' The |COLUMNS| placeholder in the EXEC template is replaced with the argument
                    ' list that BuildInsertString builds from the mappings and this row.
                    itemLine = insertString.Replace("|COLUMNS|", BuildInsertString(Mappings, importItem, "@LastModifiedBy", "@ApplicationKey"))
                    updateString.AppendLine(itemLine)
                    updateString.AppendLine("COMMIT TRAN")
                    updateString.AppendLine("END")
                    listResult.Add(updateString.ToString())
                End If
                ' The progress callback fires for every row, savable or not, so progress tracks
                ' the whole preview list.
                If Not UIUpdateMethod Is Nothing Then UIUpdateMethod.Invoke()
            Next
            ' The cache refresh is added after all row batches, so it runs once and last.
            listResult.Add(finaliseString)
            Return listResult
        End Function

#End Region

		Public Overrides Sub DoCheckRulesWithLocking()
			Dim source As ProductBarcodeImportList = GetPreviewData()
			' Only savable rows are re-checked, using the OnUpdate rule state, and the UI callback
			' fires before each check.
			For Each obj As ProductBarcodeImport In source.Where(Function(p) p.IsSavable).ToList()
				If Not UIUpdateMethod Is Nothing Then UIUpdateMethod.Invoke()
				obj.CheckRules(ValidationRuleState.OnUpdate)
			Next
		End Sub
	End Class


End Namespace
