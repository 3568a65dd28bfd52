' Turns previewed fixed-asset depreciation-book rows into SQL batches and re-validates them before
' saving. GetScripts builds one BEGIN/COMMIT batch for each savable row. Each batch sets
' @FixedAssetId and runs the fa import procedure with columns built from the mappings. A
' change-log call is added only in the first batch for each asset code. A cache refresh is
' appended as the final script. DoCheckRulesWithLocking re-runs update-time rules on the same
' savable rows, and both loops call the UI callback to report progress.
Namespace Import

  <Serializable()>
  Public Class FixedAssetDepreciationBookImportBase
    Inherits CalvefenImportBase(Of FixedAssetDepreciationBookImportList, FixedAssetDepreciationBookImport)

#Region " Overriden Properties "

    Public Overrides ReadOnly Property UpdateObjectType As String
      Get
        Return "FixedAssetDepreciationBook"
      End Get
    End Property

    ''' <summary>
    ''' This matches the 'FixedAsset' argument that the refresh script in GetScripts passes to
    ''' updateCache.
    ''' </summary>
    Public Overrides ReadOnly Property RefreshCacheObjectType As String
      Get
        Return "FixedAsset"
      End Get
    End Property

#End Region

#Region " Overriden Methods "

    Public Overrides Function GetScripts() As System.Collections.Generic.List(Of String)

      Dim list As New Generic.List(Of String)

      ' The |COLUMNS| placeholder is replaced for each item with the column list built from the
      ' mappings.
      Dim sqlscript As String = String.Format("EXEC {0} |COLUMNS| ", "[fa].[importFixedAssetDepreciationBook]")
      Dim refreshscript As String = String.Format("EXEC {0} 'FixedAsset'", "[core].[updateCache]")
      ' This relies on @FixedAssetId, which each batch declares and sets first, so it must be
      ' appended after that SELECT.
      Dim changeLogScript As String = String.Format("EXEC {0} 'FA', 'FixedAsset', @FixedAssetId, @FixedAssetId, 'U'", "[admin].[changeLogMassUpdate]")

      ' This is keyed by asset code so that a code gets only one change-log entry. For example,
      ' three savable rows for asset 12 add the changeLogMassUpdate call only to the first of
      ' their three batches.
      Dim items As New Dictionary(Of Integer, String)
      For Each importItem As FixedAssetDepreciationBookImport In Me._previewData

        If importItem.IsSavable Then
          Dim script As New Text.StringBuilder
          script.AppendLine("BEGIN")
          script.AppendLine("BEGIN TRAN")

          script.AppendLine("DECLARE @FixedAssetId AS INTEGER")
          script.AppendLine(String.Format("SELECT @FixedAssetId = {0}", importItem.FixedAssetCode))

          If Not items.ContainsKey(importItem.FixedAssetCode) Then
            items.Add(importItem.FixedAssetCode, importItem.FixedAssetCode.ToString)
            script.AppendLine(changeLogScript)
          End If

          Dim insertQuery As String =
        sqlscript.Replace("|COLUMNS|", BuildInsertString(Me.Mappings, importItem, "@LastModifiedBy", "@ApplicationKey"))
          script.AppendLine(insertQuery)
          script.AppendLine("COMMIT TRAN")
          script.AppendLine("END")
          list.Add(script.ToString)
        End If
        ' The callback runs for every preview row, savable or not.
        If UIUpdateMethod IsNot Nothing Then
          UIUpdateMethod.Invoke()
        End If
      Next
      ' The cache refresh is added once, after all item batches, so it is always the last script
      ' in the list.
      list.Add(refreshscript)
      Return list

    End Function

    Public Overrides Sub DoCheckRulesWithLocking()
      ' Only savable rows are validated, the same filter GetScripts uses.
      For Each item As FixedAssetDepreciationBookImport In From obj As FixedAssetDepreciationBookImport In GetPreviewData() Where obj.IsSavable
        If UIUpdateMethod IsNot Nothing Then
          UIUpdateMethod.Invoke()
        End If
        item.CheckRules(Validation.ValidationRuleState.OnUpdate)
      Next
    End Sub

#End Region
  End Class

End Namespace
