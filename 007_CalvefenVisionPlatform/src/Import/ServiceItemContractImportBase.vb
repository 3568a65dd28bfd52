Imports System.Text
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data.Interfaces
Imports Calvefen.Vision.Platform.Service

Namespace Import
''' <summary>
''' Import definition for service item contracts: access, the object types named in scripts, and the
''' SQL scripts run on save.
''' </summary>
<Serializable()>
Public Class ServiceItemContractImportBase
    Inherits CalvefenImportBase(Of ServiceItemContractImportList, ServiceItemContractImport)

#Region "Properties"

    ''' <summary>
    ''' Should the addin import functions be visible for this class
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property CanAccessView As Boolean
        Get
            Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(ServiceItemImportBase).FullName)
        End Get
    End Property

    ''' <summary>
    ''' Defines the type of object that will represent "this" in scripts
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property UpdateObjectType As String
        Get
            Return "ServiceItemContract"
        End Get
    End Property

    ''' <summary>
    ''' Defines the type of object that is used to update the cache
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property RefreshCacheObjectType As String
        Get
            ' The cache refresh targets ServiceItem, the parent of the contracts, not
            ' ServiceItemContract.
            Return "ServiceItem"
        End Get
    End Property

#End Region

#Region "Overrides"
    ''' <summary>
    ''' Generates the insert and update script to save the business object
    ''' </summary>
    ''' <returns>List(Of String) containing one script per valid line,
    ''' followed by the cache refresh script</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetScripts() As System.Collections.Generic.List(Of String)
        ' Builds one script per valid line, each in its own transaction, then adds one cache
        ' refresh at the end. The refresh is added even when no line is valid.
        Dim scripts As New List(Of String)

        Dim insertCommand As String = String.Format("EXEC {0} {1} = @Id, |COLUMNS| ", "[sv].[importServiceItemContract]", "@ServiceItemContractId")
        Dim updateLogScript As String = String.Format("EXEC {0} 'sv', 'ServiceItemContract', @Id, @ServiceItemId, 'U'", "[admin].[changeLogMassUpdate]")
        Dim parentUpdateLogScript As String = String.Format("EXEC {0} 'sv', 'ServiceItem', @ServiceItemId, @ServiceItemId, 'U'", "[admin].[changeLogMassUpdate]")
        Dim refreshCacheScript As String = String.Format("EXEC {0} 'ServiceItem'", "[core].[updateCache]")

        ' Tracks the service items already logged, so the parent change-log entry is written once
        ' per service item in the batch, in the first script that touches it.
        Dim idlookupkeys As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)

        For Each Line As ServiceItemContractImport In DirectCast(_previewData, ServiceItemContractImportList)
            If Line.IsValid Then

                Dim updateString As String
                Dim script As New StringBuilder

                script.AppendLine("BEGIN")
                script.AppendLine("BEGIN TRAN")
                script.AppendLine("DECLARE @Id AS INTEGER")
                script.AppendLine("DECLARE @ServiceItemId AS INTEGER")
                script.AppendLine(String.Format("SELECT @ServiceItemId = {0}", Line.ServiceItem))
                If idlookupkeys.ContainsKey(Line.ServiceItem) = False Then
                    idlookupkeys.Add(Line.ServiceItem, Line.ServiceItem.ToString)
                    script.AppendLine(parentUpdateLogScript)
                End If

                ' Inserts pass @Id as 0 and use all mappings. Updates use only the selected
                ' mappings and add a change-log entry for the contract.
                If Line.IsNew Then
                    script.AppendLine("SET @Id = 0")
                    updateString = insertCommand.Replace("|COLUMNS|", BuildInsertString(Mappings, Line, "", ""))
                    script.AppendLine(updateString)
                Else
                    script.AppendLine(String.Format("SELECT @Id = {0}", Line.Id))
                    script.AppendLine(BuildUpdateString(Mappings.SelectedMappings, Line, "[sv].[ServiceItemContract]", "ServiceItemContractId", "@Id", "", ""))
                    script.AppendLine(updateLogScript)
                End If
                script.AppendLine("COMMIT TRAN")
                script.AppendLine("END")

                scripts.Add(script.ToString)
            End If
            ' Called for every line, valid or not, so progress reaches the full line count.
            If (Not UIUpdateMethod Is Nothing) Then UIUpdateMethod.Invoke()
        Next

        scripts.Add(refreshCacheScript)

        Return scripts
    End Function
    ''' <summary>
    ''' Performs the rule checking for import rules for those rules marked as runatinsert 
    ''' or runonupdate = true
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub DoCheckRulesWithLocking()
        ' Re-runs the OnUpdate rules on every preview line, valid or not.
        For Each Line As ServiceItemContractImport In GetPreviewData()
            If Not UIUpdateMethod Is Nothing Then UIUpdateMethod.Invoke()
            Line.CheckRules(Validation.ValidationRuleState.OnUpdate)
        Next
    End Sub

#End Region

End Class
End Namespace
