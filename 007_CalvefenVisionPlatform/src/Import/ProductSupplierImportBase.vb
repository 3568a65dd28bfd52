' Turns the valid preview rows of a product-supplier import into SQL batches, one per row. Each
' batch runs in its own transaction and calls the importProductSupplier procedure, preceded by a
' change-log call the first time a product appears. A cache refresh for products is appended after
' all row batches. Viewing is allowed by the product import's permission, and
' DoCheckRulesWithLocking re-checks savable rows with the update rules, calling the UI callback
' for each row.
Imports System.ComponentModel
Imports System.Text
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation

Namespace Import

  Public Class ProductSupplierImportBase
    Inherits CalvefenImportBase(Of ProductSupplierImportList, ProductSupplierImport)

    Public Overrides ReadOnly Property CanAccessView As Boolean
      Get
        Dim cp = Principal.CurrentPrincipal()
        ' Permission is checked against the product import's type name, so anyone who may open
        ' product imports may open this one too.
        Return cp.CanAccessObject(GetType(ProductImportBase).FullName)
      End Get
    End Property

    Public Overrides ReadOnly Property UpdateObjectType As String
      Get
        Return "Product"
      End Get
    End Property

    Public Overrides Function GetScripts() As List(Of String)

      Dim scripts = New List(Of String)

      'Generate sql from specific mapping's into a string
      Dim sqlInsert = String.Format("EXEC {0} |COLUMNS| ", "[ic].[importProductSupplier]")

      ' this script is executed at the end to avoid deadlocking between updatecache and the imports themselves
      Dim sqlCommandUpdateCache = String.Format("EXEC {0} 'Product'", "[core].[updateCache]")
      ' @ProductId is declared inside each batch, so this change-log call logs that row's own
      ' product code.
      Dim changeLogScript = String.Format("EXEC {0,0} 'ic', 'Product', @ProductId, @ProductId, 'U'",
                                            "[admin].[changeLogMassUpdate]")

      ' Tracks product codes that already have a change-log call; a product in two rows, e.g. with
      ' two suppliers, is logged only in the first valid row's batch.
      Dim unique = New Dictionary(Of Integer, String)

      For Each obj In _previewData
        If obj.IsValid Then
          Dim script = New StringBuilder
          script.AppendLine("BEGIN")
          script.AppendLine("BEGIN TRAN")
          script.AppendLine(String.Format("DECLARE @ProductId AS INTEGER = {0}", obj.ProductCode))
          If Not unique.ContainsKey(obj.ProductCode) Then
            unique.Add(obj.ProductCode, obj.ProductCode.ToString)
            script.AppendLine(changeLogScript)
          End If
          ' BuildInsertString fills the placeholder with the mapped values, and @LastModifiedBy
          ' and @ApplicationKey are passed as parameter names for the executor to bind.
          Dim strSqlInsert = sqlInsert.Replace("|COLUMNS|", BuildInsertString(Mappings, obj, "@LastModifiedBy", "@ApplicationKey"))
          script.AppendLine(strSqlInsert)
          script.AppendLine("COMMIT TRAN")
          script.AppendLine("END")
          scripts.Add(script.ToString)
        End If
        'support for updating 
        If UIUpdateMethod IsNot Nothing Then
          ' Called for every preview row, valid or not, so progress advances once per row.
          UIUpdateMethod.Invoke()
        End If
      Next

      ' Added after every row batch so the cache is refreshed only once, at the end.
      scripts.Add(sqlCommandUpdateCache)
      Return scripts

    End Function

    Public Overrides Sub DoCheckRulesWithLocking()
      For Each obj In GetPreviewData().Where(Function(b) b.IsSavable).ToList()
        If UIUpdateMethod IsNot Nothing Then
          UIUpdateMethod.Invoke()
        End If
        ' Only savable rows are checked again, with the update rule state.
        obj.CheckRules(ValidationRuleState.OnUpdate)
      Next
    End Sub

  End Class

End Namespace
