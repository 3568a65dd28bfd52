' Exposes the job-journal breakpoint hooks of JobLedgerBreakpoints and declares the delegate
' signatures for other job-costing hooks. Each public event is paired with an On method that
' raises it with the arguments it is given. Other code fires a hook by calling that On method, and
' subscribers attach handlers to the event. All five events here carry the BreakpointEventCategory
' "JobJournal". Before hooks hand handlers a BreakpointCancelEventArgs and after hooks a plain
' BreakpointEventArgs, while ribbon register hooks receive a sender Object instead of the
' transaction.
Imports Calvefen.Vision.Platform.Admin.Breakpoints

Namespace Admin.Breakpoints
Partial Public Class JobLedgerBreakpoints

    Inherits BreakpointModuleBase


    ''' <summary>
    ''' The category string groups this event with the other JobJournal hooks; every event in this
    ''' file uses the same value.
    ''' </summary>
    <BreakpointEventCategory("JobJournal")> _
    Public Event BeforeJobJournalProcess As BeforeJobJournalProcessEventHandler
    Public Delegate Sub BeforeJobJournalProcessEventHandler(transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobJournal, e As BreakpointCancelEventArgs)
    ''' <summary>
    ''' RaiseEvent calls each attached handler in turn on the caller's thread and does nothing when
    ''' none is attached, so once this returns the caller can read whatever the handlers set on e.
    ''' </summary>
    Public Sub OnBeforeJobJournalProcess(ByVal transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobJournal, ByVal e As BreakpointCancelEventArgs)
        RaiseEvent BeforeJobJournalProcess(transaction, e)
    End Sub


    <BreakpointEventCategory("JobJournal")> _
    Public Event AfterJobJournalProcess As AfterJobJournalProcessEventHandler
    Public Delegate Sub AfterJobJournalProcessEventHandler(transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobJournal, e As BreakpointEventArgs)
    ''' <summary>
    ''' Raised after processing with plain BreakpointEventArgs, so handlers here get no cancel-style
    ''' argument; the transaction and args pass through unchanged, as in every On method here.
    ''' </summary>
    Public Sub OnAfterJobJournalProcess(transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobJournal, e As BreakpointEventArgs)
        RaiseEvent AfterJobJournalProcess(transaction, e)
    End Sub

    <BreakpointEventCategory("JobJournal")> _
    Public Event JobJournalCustomRibbonButtonRegister As JobJournalCustomRibbonButtonRegisterEventHandler
    Public Sub OnJobJournalCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
        RaiseEvent JobJournalCustomRibbonButtonRegister(sender, e)
    End Sub

    <BreakpointEventCategory("JobJournal")> _
    Public Event JobJournalCustomRibbonButtonClick As JobJournalCustomRibbonButtonClickEventHandler
    ''' <summary>
    ''' Click handlers receive the JobJournal itself, whereas the register event above only receives
    ''' a sender, so button registration and button handling see different context.
    ''' </summary>
    Public Delegate Sub JobJournalCustomRibbonButtonClickEventHandler(transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobJournal, e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Sub OnJobJournalCustomRibbonButtonClick(ByVal transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobJournal, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
        RaiseEvent JobJournalCustomRibbonButtonClick(transaction, e)
    End Sub

    ''' <summary>
    ''' Breakpoint Event 
    ''' 
    ''' </summary>
    ''' <param name="transaction">Transaction object</param>
    ''' <param name="e">Event Args</param>
    <BreakpointEventCategory("JobJournal")>
    Public Event AfterJobJournalOpen As AfterJobJournalOpenEventHandler
    ''' <summary>
    ''' Opening hands handlers a BreakpointOpenEventArgs, the only event in this file that uses that
    ''' argument type.
    ''' </summary>
    Public Delegate Sub AfterJobJournalOpenEventHandler(transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobJournal, e As BreakpointOpenEventArgs)

    Public Sub OnAfterJobJournalOpen(ByVal transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobJournal, ByVal e As BreakpointOpenEventArgs)
        RaiseEvent AfterJobJournalOpen(transaction, e)
    End Sub

    ''' <summary>
    ''' These delegates cover job, estimate template, enquiry, invoice, credit, pre-invoice and
    ''' timesheet hooks, and in this file only JobJournalCustomRibbonButtonRegisterEventHandler is
    ''' bound to an event. They follow the journal pattern: Before delegates take
    ''' BreakpointCancelEventArgs, After delegates take BreakpointEventArgs, register delegates take
    ''' a sender Object, and click delegates take the entity being edited.
    ''' </summary>
    Public Delegate Sub AfterJobEstimateTemplateLoadedEventHandler(ByVal template As Calvefen.Vision.Platform.JobCosting.JobEstimateTemplate, ByVal e As BreakpointEventArgs)
    Public Delegate Sub AfterJobEstimateTemplateNewEventHandler(ByVal template As Calvefen.Vision.Platform.JobCosting.JobEstimateTemplate, ByVal e As BreakpointEventArgs)
    Public Delegate Sub AfterJobEstimateTemplateSaveEventHandler(ByVal template As Calvefen.Vision.Platform.JobCosting.JobEstimateTemplate, ByVal e As BreakpointEventArgs)
    Public Delegate Sub AfterJobLoadedEventHandler(ByVal job As Calvefen.Vision.Platform.JobCosting.Job, ByVal e As BreakpointEventArgs)
    Public Delegate Sub AfterJobNewEventHandler(ByVal job As Calvefen.Vision.Platform.JobCosting.Job, ByVal e As BreakpointEventArgs)
    Public Delegate Sub AfterJobSaveEventHandler(ByVal job As Calvefen.Vision.Platform.JobCosting.Job, ByVal e As BreakpointEventArgs)
    Public Delegate Sub BeforeJobEstimateTemplateSaveEventHandler(ByVal template As Calvefen.Vision.Platform.JobCosting.JobEstimateTemplate, ByVal e As BreakpointCancelEventArgs)
    Public Delegate Sub BeforeJobSaveEventHandler(ByVal job As Calvefen.Vision.Platform.JobCosting.Job, ByVal e As BreakpointCancelEventArgs)
    Public Delegate Sub JobCostCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub JobCostedInvoiceCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub JobCreditCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub JobCustomRibbonButtonClickEventHandler(ByVal job As Calvefen.Vision.Platform.JobCosting.Job, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Delegate Sub JobCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    ''' <summary>
    ''' This click delegate takes the Job type from JobCosting.Enquiry, not the JobCosting.Job used
    ''' by JobCustomRibbonButtonClickEventHandler.
    ''' </summary>
    Public Delegate Sub JobEnquiryCustomRibbonButtonClickEventHandler(ByVal job As Calvefen.Vision.Platform.JobCosting.Enquiry.Job, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Delegate Sub JobEnquiryCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub JobEstimateCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub JobEstimateTemplateCustomRibbonButtonClickEventHandler(ByVal template As Calvefen.Vision.Platform.JobCosting.JobEstimateTemplate, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Delegate Sub JobEstimateTemplateCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub JobEstimateTemplateJobChangedEventHandler(ByVal template As Calvefen.Vision.Platform.JobCosting.JobEstimateTemplate, ByVal e As BreakpointEventArgs)
    ''' <summary>
    ''' Handler type of the JobJournalCustomRibbonButtonRegister event declared above.
    ''' </summary>
    Public Delegate Sub JobJournalCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub JobPreInvoiceCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub TimeSheetCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
End Class
End Namespace
