' Builds the SQL batches that apply a product price-scale import, and validates the preview rows
' in parallel before that. GetScripts turns each savable preview row into one transaction block
' that calls the price-scale import procedure with the columns produced by BuildInsertString. The
' change-log call is added only in the first block for each product code. The list always ends
' with one cache refresh for products.
Imports Calvefen.Vision.Platform.Inventory

Namespace Import

  <Serializable()> _
  Public Class ProductPriceImportBase
    Inherits CalvefenImportBase(Of ProductPriceImportList, ProductPriceImport)

    Public Overrides ReadOnly Property CanAccessView As Boolean
      Get
        ' Access is checked against the full type name of ProductImportBase, not this class.
        Return Platform.Security.Principal.CurrentPrincipal.CanAccessObject(GetType(ProductImportBase).FullName)
      End Get
    End Property

    Public Overrides ReadOnly Property UpdateObjectType As String
      Get
        Return "Product"
      End Get
    End Property

    Public Overrides Function GetScripts() As List(Of String)
      Dim scripts As New List(Of String)
      Dim ProductScript As String = String.Format("EXEC {0} |COLUMNS| ", "[ic].[importProductPriceScale]")
      Dim updateCacheScript As String = String.Format("EXEC {0} 'Product'", "[core].[updateCache]")
      ' @ProductId is declared and set inside each row's block before this text is appended, so
      ' one string serves every row.
      Dim changeLogUpdate As String = String.Format("EXEC {0} 'ic', 'Product', @ProductId, @ProductId, 'U'", "[admin].[changeLogMassUpdate]")
      Dim productCodeKnown As New Dictionary(Of Integer, String)()
      For Each item As ProductPriceImport In Me._previewData
        If item.IsSavable Then
          Dim updateScript As New System.Text.StringBuilder()
          updateScript.AppendLine("BEGIN")
          updateScript.AppendLine("BEGIN TRAN")
          updateScript.AppendLine("DECLARE @ProductId AS INTEGER")
          updateScript.AppendLine(String.Format("SELECT @ProductId = {0}", item.ProductCode))
          ' For example, three savable rows for product 42 give one change-log call, in the first
          ' of the three blocks only.
          If Not productCodeKnown.ContainsKey(item.ProductCode) Then
            productCodeKnown.Add(item.ProductCode, item.ProductCode.ToString)
            updateScript.AppendLine(changeLogUpdate)
          End If
          Dim ProductScriptFilled As String = ProductScript.Replace("|COLUMNS|", BuildInsertString(Mappings, item, "@LastModifiedBy", "@ApplicationKey"))
          updateScript.AppendLine(ProductScriptFilled)
          updateScript.AppendLine("COMMIT TRAN")
          updateScript.AppendLine("END")
          scripts.Add(updateScript.ToString)
        End If
        ' The progress callback fires once per preview row, whether the row is savable or not.
        If Not UIUpdateMethod Is Nothing Then
          Me.UIUpdateMethod.Invoke()
        End If
      Next
      ' The cache refresh comes after every row batch in the list.
      scripts.Add(updateCacheScript)
      Return scripts
    End Function

    Public Overrides Sub DoCheckRulesWithLocking()
      ' Rows are checked concurrently, so the progress callback may be invoked from several
      ' threads at once.
      Parallel.ForEach(GetPreviewData, Sub(product)
                                         If Not UIUpdateMethod Is Nothing Then
                                           Me.UIUpdateMethod.Invoke()
                                         End If
                                         product.CheckRules(Validation.ValidationRuleState.OnUpdate)
                                       End Sub)
    End Sub

  End Class



End Namespace
