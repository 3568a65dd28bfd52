Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Reporting

Namespace Core.Transaction

    ''' <summary>
    ''' Marked Serializable and derived from the CSLA CommandBase, yet every member that does work
    ''' is Shared and the only constructor is private and empty, so no instance state is carried;
    ''' each public entry point walks a template list, builds report arguments and hands the output
    ''' to delegates supplied by the caller.
    ''' </summary>
    <Serializable()>
    Public Class TransactionDocumentEngine
        Inherits CommandBase

        ''' <summary>
        ''' Forwards every argument unchanged to ProduceDocuments. The result is the
        ''' newline-separated archive and error messages, which is an empty string when every
        ''' template succeeds. An empty Subject is replaced with one built from the type and
        ''' reference, and a Nothing AlternateEmailAddress means each template's own addresses are
        ''' used.
        ''' </summary>
        Public Shared Function ProduceTransactionDocument(ByVal source As ITransactionDocument, ByVal companyTemplates As Boolean, ByVal userTemplates As Boolean, ByVal printHandler As Action(Of PrintingEventArgs), ByVal previewHandler As Action(Of PrintingEventArgs), ByVal generateHandler As Func(Of PrintingEventArgs, Byte()), ByVal emailHandler As Action(Of String, String, String, Byte(), String), ByVal emailPreviewHandler As Action(Of String, String, String, Byte(), String), Optional Subject As String = "", Optional Body As String = "", Optional AlternateAccountId As Integer? = Nothing, Optional AlternateEmailAddress As String = Nothing) As String
            Return ProduceDocuments(source, companyTemplates, userTemplates, printHandler, previewHandler, generateHandler, emailHandler, emailPreviewHandler, Subject, Body, AlternateAccountId, AlternateEmailAddress)
        End Function

        ''' <summary>
        ''' Forwards to ProduceSavedDocuments, which only previews and hands documents to the email
        ''' preview delegate, and only for templates whose Description equals templateName.
        ''' </summary>
        Public Shared Function ProduceSavedTransactionDocument(ByVal source As ITransactionDocument, ByVal companyTemplates As Boolean, ByVal userTemplates As Boolean, ByVal previewHandler As Action(Of PrintingEventArgs), ByVal generateHandler As Func(Of PrintingEventArgs, Byte()), ByVal emailPreviewHandler As Action(Of String, String, String, Byte(), String), ByVal LedgerType As LedgerType, ByVal templateName As String, ByVal transactionType As Calvefen.Vision.Platform.Core.Enumerations.TransactionType, Optional Subject As String = "", Optional Body As String = "", Optional AlternateAccountId As Integer? = Nothing, Optional AlternateEmailAddress As String = Nothing) As String
            Return ProduceSavedDocuments(source, companyTemplates, userTemplates, previewHandler, generateHandler, emailPreviewHandler, LedgerType, templateName, transactionType, Subject, Body, AlternateAccountId, AlternateEmailAddress)
        End Function

        ''' <summary>
        ''' Forwards to ArchiveNonArchivedDocuments, which regenerates and stores a document for
        ''' each archiving template of the given transaction, and returns the collected messages.
        ''' </summary>
        Public Shared Function ArchiveNonArchivedTransactionDocument(ByVal transactionId As Integer, ByVal transactionType As Calvefen.Vision.Platform.Core.Enumerations.TransactionType, ByVal generateHandler As Func(Of PrintingEventArgs, Byte())) As String
            Return ArchiveNonArchivedDocuments(transactionId, transactionType, generateHandler)
        End Function

        ''' <summary>
        ''' Forwards to GenerateNonArchivedDocuments, which returns generated bytes for the chosen
        ''' template ids without archiving, printing or emailing anything.
        ''' </summary>
        Public Shared Function GenerateNonArchivedTransactionDocument(ByVal transactionId As Integer, ByVal transactionType As TransactionType, ByVal generateHandler As Func(Of PrintingEventArgs, Byte()), ByVal listOfTemplates As List(Of Integer)) As List(Of Byte())
            Return GenerateNonArchivedDocuments(transactionId, transactionType, generateHandler, listOfTemplates)
        End Function

        ''' <summary>
        ''' Returns False when the type has no templates at all, because Any over an empty list is
        ''' False.
        ''' </summary>
        Public Shared Function HasArchiveFlag(ByVal TransactionType As Core.Enumerations.TransactionType) As Boolean
            ' Transaction id 0 with both company and user templates included checks the templates
            ' available for the type as a whole, not for one transaction.
            Dim items = TransactionTemplateInfoList.GetList(0, TransactionType, True, True, Nothing, Nothing)
            Return items.Any(Function(obj) obj.ArchiveDocument <> Enumerations.TransactionPrintArchiveDocument.None)
        End Function

        ''' <summary>
        ''' Uses the same type-wide query as HasArchiveFlag, so both answers describe the same set
        ''' of templates.
        ''' </summary>
        Public Shared Function HasActiveTemplate(ByVal TransactionType As Core.Enumerations.TransactionType) As Boolean
            Dim items = TransactionTemplateInfoList.GetList(0, TransactionType, True, True, Nothing, Nothing)
            ' Any template returned by the list counts as active.
            Return items.Count > 0
        End Function

        ''' <summary>
        ''' Routes each template by its OutputMethod. Print goes to printHandler and PrintPreview to
        ''' previewHandler. Email, EmailPreview, or any archive setting other than None leads to
        ''' generated bytes, which are archived and then offered for email. A delegate that is
        ''' Nothing makes its step a silent no-op. The result is the archive and error text gathered
        ''' across all items.
        ''' </summary>
        Private Shared Function ProduceDocuments(ByVal source As ITransactionDocument, ByVal companyTemplates As Boolean, ByVal userTemplates As Boolean, ByVal printHandler As Action(Of PrintingEventArgs), ByVal previewHandler As Action(Of PrintingEventArgs), ByVal generateHandler As Func(Of PrintingEventArgs, Byte()), ByVal emailHandler As Action(Of String, String, String, Byte(), String), ByVal emailPreviewHandler As Action(Of String, String, String, Byte(), String), ByVal Subject As String, ByVal Body As String, Optional AlternateAccountId As Integer? = Nothing, Optional AlternateEmailAddress As String = Nothing) As String
            Dim archiveMessages As New System.Text.StringBuilder
            ' The list is requested by the source's SourceTransactionType, with its
            ' TransactionType and AlternateAccountId passed as further arguments. Report data
            ' below is loaded by TransactionType, not SourceTransactionType.
            Dim list As TransactionTemplateInfoList = TransactionTemplateInfoList.GetList(source.TransactionId, source.SourceTransactionType, companyTemplates, userTemplates, source.TransactionType, AlternateAccountId)
            ' These locals outlive each iteration and are filled ByRef by GetReportData. That is
            ' how the platform object, the resolved types and the DataSet are reused from one
            ' template to the next.
            Dim transactionPlatform As ITransactionReporting = Nothing
            Dim generatedDocument As Byte() = Nothing
            Dim reportType As Type = Nothing
            Dim platformType As Type = Nothing
            Dim reportData As DataSet = Nothing
            Dim reportDesign As Object = Nothing
            ' Items are handled in list order; an empty list skips the loop and returns an empty
            ' string.
            For Each item As TransactionTemplateInfo In list
                Try
                    ' Throws InvalidProgramException when a template's type names do not resolve;
                    ' the Catch below records the message and the loop moves on to the next
                    ' template.
                    GetReportData(source.TransactionId, source.TransactionType, transactionPlatform, reportType, platformType, reportDesign, item, reportData)
                    ' Every item gets the same shared DataSet, so disposing this args object would
                    ' dispose the data that later items receive; the loop disposes it once after
                    ' the last item.
                    Dim e As New PrintingEventArgs(reportDesign, item.ReportTemplate, reportData, transactionPlatform.GetParameters, item.Printer, item.PaperBin, item.Copies, item.ExportFormat)
                    'Print or Show Preview
                    If item.OutputMethod = Enumerations.TransactionPrintOutputMethod.Print AndAlso printHandler IsNot Nothing Then
                        printHandler.Invoke(e)
                    End If
                    ' OutputMethod holds a single value, so an item is either printed or
                    ' previewed, never both. Neither branch stops the archive and email steps that
                    ' follow from using the same arguments object.
                    If item.OutputMethod = Enumerations.TransactionPrintOutputMethod.PrintPreview AndAlso previewHandler IsNot Nothing Then
                        previewHandler.Invoke(e)
                    End If
                    'Generate archive version
                    If generateHandler IsNot Nothing AndAlso (item.OutputMethod = Enumerations.TransactionPrintOutputMethod.Email OrElse item.OutputMethod = Enumerations.TransactionPrintOutputMethod.EmailPreview OrElse item.ArchiveDocument <> Enumerations.TransactionPrintArchiveDocument.None) Then
                        ' For example, an item with OutputMethod Print and ArchiveDocument
                        ' ArchiveLatest is printed first, then generated here and archived, even
                        ' though it is not an email item.
                        generatedDocument = generateHandler.Invoke(e)
                        ' The source overload archives under source.TransactionId and
                        ' source.TransactionType. A successful store returns an empty string, so
                        ' only failures add a line to the result.
                        Dim archiveMessage = ArchiveTransactionDocument(source, generatedDocument, item)
                        If Not String.IsNullOrWhiteSpace(archiveMessage) Then
                            archiveMessages.AppendLine(archiveMessage)
                        End If
                    End If
                    'Generate email
                    If generatedDocument IsNot Nothing Then
                        ' Only Nothing falls back to the template addresses; an empty alternate
                        ' address still overrides them and then fails validation.
                        Dim emailAddress = If(AlternateEmailAddress Is Nothing, item.EmailAddresses, AlternateEmailAddress)
                        Dim validEmailAddress = IsValidEmail(item, emailAddress)
                        ' For example, reference "INV-1001" with a format member named Pdf gives
                        ' "INV-1001.pdf".
                        Dim attachmentName = String.Format("{0}.{1}", source.TransactionReference, item.ExportFormat.ToString.ToLower)
                        ' Subject is reassigned here, so the first item's default subject is kept
                        ' for all later items in this loop.
                        If String.IsNullOrEmpty(Subject) Then Subject = String.Format("{0} - {1}", source.TransactionType.ToString("g").ToFriendlyName, source.TransactionReference)
                        ' Direct sending needs all three conditions: a valid address list, the
                        ' Email output method and a non-Nothing emailHandler.
                        If validEmailAddress AndAlso item.OutputMethod = Enumerations.TransactionPrintOutputMethod.Email AndAlso emailHandler IsNot Nothing Then
                            emailHandler.Invoke(emailAddress, Subject, attachmentName, generatedDocument, Body)
                        End If
                        ' An invalid address list bypasses the email handler above and goes to the
                        ' preview handler whatever the output method is.
                        If (Not validEmailAddress OrElse item.OutputMethod = Enumerations.TransactionPrintOutputMethod.EmailPreview) AndAlso emailPreviewHandler IsNot Nothing Then
                            emailPreviewHandler.Invoke(emailAddress, Subject, attachmentName, generatedDocument, Body)
                        End If
                    End If
                Catch ex As System.Exception
                    ' Failures are collected per item so that one bad template does not stop the
                    ' rest; GetBaseException reports the innermost cause.
                    archiveMessages.AppendLine(String.Format("The following error occurred: {0}", ex.GetBaseException.Message))
                End Try
            Next
            ' Runs only after the loop, so the handlers for every item have finished with the
            ' shared DataSet before it is released.
            If reportData IsNot Nothing Then
                reportData.Dispose()
                reportData = Nothing
            End If
            ' These are ByVal parameters and locals, so assigning Nothing clears only this
            ' method's copies; the caller's delegates and objects are not affected.
            reportDesign = Nothing
            reportType = Nothing
            generateHandler = Nothing
            emailHandler = Nothing
            printHandler = Nothing
            previewHandler = Nothing
            'Return the archiving messages
            Return archiveMessages.ToString
        End Function

        ''' <summary>
        ''' Previews every template matching templateName, then passes the generated bytes to
        ''' emailPreviewHandler. The template's OutputMethod and ArchiveDocument are not consulted,
        ''' nothing is archived, and addresses are not validated. The result holds only exception
        ''' messages.
        ''' </summary>
        Private Shared Function ProduceSavedDocuments(ByVal source As ITransactionDocument, ByVal companyTemplates As Boolean, ByVal userTemplates As Boolean, ByVal previewHandler As Action(Of PrintingEventArgs), ByVal generateHandler As Func(Of PrintingEventArgs, Byte()), ByVal emailPreviewHandler As Action(Of String, String, String, Byte(), String), ByVal LedgerType As LedgerType, ByVal templateName As String, ByVal transactionType As Core.Enumerations.TransactionType, ByVal Subject As String, ByVal Body As String, Optional AlternateAccountId As Integer? = Nothing, Optional AlternateEmailAddress As String = Nothing) As String
            ' Unlike ProduceDocuments, the list is requested with the transactionType argument and
            ' Nothing as the further type argument.
            Dim list As TransactionTemplateInfoList = TransactionTemplateInfoList.GetList(source.TransactionId, transactionType, companyTemplates, userTemplates, Nothing, AlternateAccountId)
            Dim transactionPlatform As ITransactionReporting = Nothing
            Dim generatedDocument As Byte() = Nothing
            Dim reportType As Type = Nothing
            Dim platformType As Type = Nothing
            Dim reportData As DataSet = Nothing
            Dim reportDesign As Object = Nothing
            ' Collects exception text only, since this path never archives and so produces no
            ' archive messages.
            Dim Errors As New System.Text.StringBuilder
            ' Templates are matched by an exact, case-sensitive Description comparison, and all
            ' matches are processed.
            For Each item As TransactionTemplateInfo In list.Where(Function(obj) obj.Description = templateName)
                Try
                    ' Data is loaded with the source's own transaction type, while the template
                    ' list and default subject use the transactionType argument.
                    GetReportData(source.TransactionId, source.TransactionType, transactionPlatform, reportType, platformType, reportDesign, item, reportData)
                    Dim e As New PrintingEventArgs(reportDesign, item.ReportTemplate, reportData, transactionPlatform.GetParameters, item.Printer, item.PaperBin, item.Copies, item.ExportFormat)
                    'Show Preview
                    If previewHandler IsNot Nothing Then
                        ' The preview is shown for every matching template, whatever its
                        ' OutputMethod says.
                        previewHandler.Invoke(e)
                    End If
                    'Generate email
                    If generateHandler IsNot Nothing Then generatedDocument = generateHandler.Invoke(e)
                    If generatedDocument IsNot Nothing Then
                        Dim attachmentName = String.Format("{0}.{1}", source.TransactionReference, item.ExportFormat.ToString.ToLower)
                        Dim emailAddress = If(AlternateEmailAddress Is Nothing, item.EmailAddresses, AlternateEmailAddress)
                        If String.IsNullOrEmpty(Subject) Then Subject = String.Format("{0} - {1}", transactionType.ToString("g").ToFriendlyName, source.TransactionReference)
                        ' The address is passed as is, which can be empty or Nothing, because no
                        ' IsValidEmail check is made on this path.
                        If emailPreviewHandler IsNot Nothing Then emailPreviewHandler.Invoke(emailAddress, Subject, attachmentName, generatedDocument, Body)
                    End If
                Catch ex As System.Exception
                    ' Uses the same message format as the other loops, and the innermost
                    ' exception's message, so callers see one style of error line.
                    Errors.AppendLine(String.Format("The following error occurred: {0}", ex.GetBaseException.Message))
                End Try
            Next
            If reportData IsNot Nothing Then
                reportData.Dispose()
                reportData = Nothing
            End If
            generateHandler = Nothing
            previewHandler = Nothing
            reportDesign = Nothing
            reportType = Nothing
            Return Errors.ToString
        End Function

        ''' <summary>
        ''' Regenerates documents for the given template ids. Exceptions are swallowed without any
        ''' message, so an item that throws simply adds no entry. For example, with ids {3, 7, 9}
        ''' where templates 3 and 7 exist and 7 throws, the result has one entry.
        ''' </summary>
        Private Shared Function GenerateNonArchivedDocuments(ByVal transactionId As Integer, ByVal transactionType As Core.Enumerations.TransactionType, ByVal generateHandler As Func(Of PrintingEventArgs, Byte()), ByVal listOfTemplates As List(Of Integer)) As List(Of Byte())
            ' Both company and user templates are included, with no further type and no alternate
            ' account.
            Dim list As TransactionTemplateInfoList = TransactionTemplateInfoList.GetList(transactionId, transactionType, True, True, Nothing, Nothing)
            Dim transactionPlatform As ITransactionReporting = Nothing
            Dim reportType As Type = Nothing
            Dim platformType As Type = Nothing
            Dim reportData As DataSet = Nothing
            Dim reportDesign As Object = Nothing

            ' listOfTemplates must not be Nothing: the Contains filter runs during the For Each
            ' enumeration, outside the Try, so its NullReferenceException would reach the caller.
            Dim lstOfGeneratedDocuments As List(Of Byte()) = New List(Of Byte())
            Dim GeneratedDocument As Byte() = Nothing
            ' Output order follows the template list, not the order of listOfTemplates, and ids
            ' with no matching template are ignored.
            For Each item As TransactionTemplateInfo In list.Where(Function(obj) listOfTemplates.Contains(obj.Id))
                ' The Catch for this Try is empty, so failures leave no trace in the returned list
                ' other than a missing entry.
                Try
                    GetReportData(transactionId, transactionType, transactionPlatform, reportType, platformType, reportDesign, item, reportData)
                    Dim e As New PrintingEventArgs(reportDesign, item.ReportTemplate, reportData, transactionPlatform.GetParameters, item.Printer, item.PaperBin, item.Copies, item.ExportFormat)
                    If generateHandler IsNot Nothing Then
                        GeneratedDocument = generateHandler.Invoke(e)
                        ' A Nothing result from the handler is still added, which keeps one entry
                        ' per template that did not throw.
                        lstOfGeneratedDocuments.Add(GeneratedDocument)
                    End If
                Catch ex As System.Exception
                End Try
            Next
            If reportData IsNot Nothing Then
                reportData.Dispose()
                reportData = Nothing
            End If
            reportType = Nothing
            reportDesign = Nothing
            generateHandler = Nothing
            ' The caller gets a new list rather than the one built here.
            Return New List(Of Byte())(lstOfGeneratedDocuments)
        End Function

        ''' <summary>
        ''' Regenerates the document for each template whose archive setting is not None, and stores
        ''' it under the given id and type. The result lists storage failures and exceptions; an
        ''' empty string means every store succeeded.
        ''' </summary>
        Private Shared Function ArchiveNonArchivedDocuments(ByVal transactionId As Integer, ByVal transactionType As Core.Enumerations.TransactionType, ByVal generateHandler As Func(Of PrintingEventArgs, Byte())) As String
            Dim list As TransactionTemplateInfoList = TransactionTemplateInfoList.GetList(transactionId, transactionType, True, True, Nothing, Nothing)
            Dim transactionPlatform As ITransactionReporting = Nothing
            Dim generatedDocument As Byte() = Nothing
            Dim reportType As Type = Nothing
            Dim platformType As Type = Nothing
            Dim reportData As DataSet = Nothing
            Dim reportDesign As Object = Nothing
            Dim archiveMessages As New System.Text.StringBuilder
            ' Only templates that request archiving are regenerated.
            For Each item As TransactionTemplateInfo In list.Where(Function(obj) obj.ArchiveDocument <> Enumerations.TransactionPrintArchiveDocument.None)
                Try
                    ' The first call always resolves types, because reportType starts as Nothing;
                    ' later items reuse them as GetReportData describes.
                    GetReportData(transactionId, transactionType, transactionPlatform, reportType, platformType, reportDesign, item, reportData)
                    Dim e As New PrintingEventArgs(reportDesign, item.ReportTemplate, reportData, transactionPlatform.GetParameters, item.Printer, item.PaperBin, item.Copies, item.ExportFormat)
                    If generateHandler IsNot Nothing Then
                        generatedDocument = generateHandler.Invoke(e)
                        ' Uses the id and type overload directly, since no ITransactionDocument is
                        ' available here.
                        Dim archiveMessage = ArchiveTransactionDocument(transactionId, transactionType, generatedDocument, item)
                        If Not String.IsNullOrWhiteSpace(archiveMessage) Then
                            archiveMessages.AppendLine(archiveMessage)
                        End If
                    End If
                Catch ex As System.Exception
                    archiveMessages.AppendLine(String.Format("The following error occurred: {0}", ex.GetBaseException.Message))
                End Try
            Next
            If reportData IsNot Nothing Then
                reportData.Dispose()
                reportData = Nothing
            End If
            generateHandler = Nothing
            reportDesign = Nothing
            reportType = Nothing
            Return archiveMessages.ToString
        End Function

        Private Shared Function IsValidEmail(ByVal item As TransactionTemplateInfo, ByVal emailAddress As String) As Boolean
            Dim validEmailAddress As Boolean = True
            If item.OutputMethod = Enumerations.TransactionPrintOutputMethod.Email OrElse item.OutputMethod = Enumerations.TransactionPrintOutputMethod.EmailPreview Then
                Dim emails() As String = emailAddress.Split(";"c)
                validEmailAddress = Not emails.Any(Function(v) String.IsNullOrWhiteSpace(v))
            End If
            Return validEmailAddress
        End Function

        ''' <summary>
        ''' Callers pass their loop locals ByRef. On return, reportPlatform and both types are set,
        ''' reportDesign is a fresh instance, and reportData is replaced only when the requested id
        ''' or type differs from the platform's. Throws InvalidProgramException when either type
        ''' name cannot be resolved.
        ''' </summary>
        Private Shared Sub GetReportData(ByVal transactionId As Integer, ByVal transactionType As Core.Enumerations.TransactionType, ByRef reportPlatform As ITransactionReporting, ByRef reportType As Type, ByRef platformType As Type, ByRef reportDesign As Object, ByVal item As TransactionTemplateInfo, ByRef reportData As DataSet)
            ' Types are resolved from the item only when nothing is cached yet or the cached
            ' platform's transaction type differs, so later items in the same loop reuse the first
            ' item's report and platform types.
            If (reportType Is Nothing OrElse reportPlatform?.TransactionType <> transactionType) Then
                'This should always work as the TransactionTypeInfoList object requests only based on transactionType value.  No need to get type here.
                reportType = Type.GetType(item.ReportTypeFullName)
                ' Type.GetType with this overload returns Nothing rather than throwing when a name
                ' is not found, which is what the check below relies on.
                platformType = Type.GetType(item.PlatformTypeFullName)
                If reportType Is Nothing OrElse platformType Is Nothing Then
                    Throw New InvalidProgramException("Unable to create supporting transaction report objects")
                Else
                    'This should also always work assuming the above doesn't;
                    reportPlatform = TryCast(Activator.CreateInstance(platformType, True), ITransactionReporting)
                End If
            End If
            ' A new report design instance is created for every item, even when the types are
            ' reused.
            reportDesign = Activator.CreateInstance(reportType, True)
            ' Data is fetched only when the transaction id or type changes, so every item in one
            ' loop shares the same DataSet instance.
            If (reportPlatform.TransactionId <> transactionId OrElse reportPlatform.TransactionType <> transactionType) Then
                ' Recording the id and type before fetching is what makes the comparison match on
                ' the next call. For example, three templates for transaction 42 fetch data on the
                ' first item and reuse that DataSet for the second and third.
                reportPlatform.TransactionId = transactionId
                reportPlatform.TransactionType = transactionType
                reportData = reportPlatform.GetReportData
            End If
        End Sub

        ''' <summary>
        ''' Pulls the id and type from the source so that ProduceDocuments can archive with only the
        ''' document and the template.
        ''' </summary>
        Private Shared Function ArchiveTransactionDocument(ByVal source As ITransactionDocument, ArchiveDocument As Byte(), ByVal item As TransactionTemplateInfo) As String
            Return ArchiveTransactionDocument(source.TransactionId, source.TransactionType, ArchiveDocument, item)
        End Function

        Private Shared Function ArchiveTransactionDocument(ByVal transactionId As Integer, ByVal tt As Core.Enumerations.TransactionType, ArchiveDocument As Byte(), ByVal item As TransactionTemplateInfo) As String
            ' Nothing is stored when the template does not archive or the handler returned no
            ' bytes, and an empty string is returned.
            If item.ArchiveDocument <> Enumerations.TransactionPrintArchiveDocument.None AndAlso ArchiveDocument IsNot Nothing Then
                Try
                    ' The final False argument and the dictionary are passed straight to
                    ' ScalarCommand.ExecuteNonQuery. @TransactionTypeId is the enum's integer
                    ' value, obtained through Convert.ToInt32.
                    ScalarCommand.ExecuteNonQuery("[trn].[mergeDocumentArchive]",
                       New Dictionary(Of String, Object) From {
                           {"@TransactionTypeId", Convert.ToInt32(tt)},
                           {"@TransactionId", transactionId},
                           {"@Description", item.Description},
                           {"@FileData", ArchiveDocument},
                           {"@UpdateExisting", (item.ArchiveDocument = Enumerations.TransactionPrintArchiveDocument.ArchiveLatest)},
                           {"@TransactionDate", UserDefaultManager.GetManager.CM.SystemDate}
                           }, False)
                Catch ex As DataPortalException
                    ' Only DataPortalException is turned into a message here; any other exception
                    ' propagates to the caller's per-item Catch, which reports it as "The
                    ' following error occurred".
                    Return String.Format("Unable To store document {0} In database due To {1}", item.Description, ex.GetBaseException.Message)
                End Try
            End If
            Return String.Empty
        End Function

        ''' <summary>
        ''' Private so the class is used only through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

    End Class

    ''' <summary>
    ''' Carries everything a handler needs to render one template: the design instance, layout,
    ''' data, parameters, printer, paper bin, copies and export format. The read-only auto
    ''' properties are set through their underscore-prefixed backing fields in the constructor.
    ''' </summary>
    Public Class PrintingEventArgs
        Inherits EventArgs
        Implements IDisposable

        Public ReadOnly Property Parameters As Dictionary(Of String, Object)
        Public ReadOnly Property Data As DataSet
        Public ReadOnly Property Design As Object
        Public ReadOnly Property Layout As String
        Public ReadOnly Property PrinterName As String
        Public ReadOnly Property PaperBin As String
        Public ReadOnly Property Copies As Integer
        Public ReadOnly Property ExportFormat As Enumerations.TransactionPrintExportFormat

        ''' <summary>
        ''' Stores the references it is given without copying them, so Data is the same DataSet
        ''' object that the engine holds.
        ''' </summary>
        Public Sub New(ByVal design As Object, ByVal layout As String, ByVal reportData As DataSet, ByVal reportParameters As Dictionary(Of String, Object), ByVal printerName As String, ByVal paperBin As String, ByVal copies As Integer, ByVal format As TransactionPrintExportFormat)
            _Design = design
            _Layout = layout
            _Data = reportData
            _PrinterName = printerName
            _PaperBin = paperBin
            _Copies = copies
            _Parameters = reportParameters
            _ExportFormat = format
        End Sub

        ''' <summary>
        ''' Disposes the DataSet that was passed in, which the engine shares across items and
        ''' disposes itself.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Clearing the reference after disposal makes a second Dispose call do nothing
            ' further.
            If _Data IsNot Nothing Then
                _Data.Dispose()
                _Data = Nothing
            End If
        End Sub
    End Class

End Namespace
