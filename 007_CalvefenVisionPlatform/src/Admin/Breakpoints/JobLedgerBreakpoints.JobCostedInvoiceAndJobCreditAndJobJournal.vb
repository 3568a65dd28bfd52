Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.Shared.Breakpoints
Imports Calvefen.Vision.Platform.Core

Namespace Admin.Breakpoints
    Partial Public Class JobLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region "JobCostedInvoice"

        ''' <summary>
        ''' Raised just after the J8 form is opened
        ''' </summary>
        <BreakpointEventCategory("JobCostedInvoice")>
        Public Event AfterJobCostedInvoiceOpen As AfterJobCostedInvoiceOpenEventHandler
        Public Delegate Sub AfterJobCostedInvoiceOpenEventHandler(transaction As JobCostedInvoice, e As BreakpointOpenEventArgs)

        ''' <summary>
        ''' Raised just after the J8 form is opened
        ''' </summary>
        Public Sub OnAfterJobCostedInvoiceOpen(ByVal transaction As JobCostedInvoice, ByVal e As BreakpointOpenEventArgs)

            ' RaiseEvent does nothing when no add-in has subscribed, so no null check is needed
            ' here or in the other raisers.
            RaiseEvent AfterJobCostedInvoiceOpen(transaction, e)

        End Sub

#End Region

#Region "JobCredit"

        ''' <summary>
        ''' Raised just after a new credit is added
        ''' </summary>
        <BreakpointEventCategory("JobCredit")>
        Public Event AfterJobCreditNew As AfterJobCreditNewEventHandler
        Public Delegate Sub AfterJobCreditNewEventHandler(transaction As JobCredit, e As BreakpointEventArgs)

        ''' <summary>
        ''' Raised just after a new credit is added
        ''' </summary>
        Public Sub OnAfterJobCreditNew(ByVal transaction As JobCredit, ByVal e As BreakpointEventArgs)

            ' This and AfterJobCreditAdd share a description but are separate events with
            ' different argument types; a handler on one never receives the other.
            RaiseEvent AfterJobCreditNew(transaction, e)

        End Sub

        ''' <summary>
        ''' Raised just after a new credit is loaded
        ''' </summary>
        <BreakpointEventCategory("JobCredit")>
        Public Event AfterJobCreditLoaded As AfterJobCreditLoadedEventHandler
        Public Delegate Sub AfterJobCreditLoadedEventHandler(transaction As JobCredit, e As BreakpointEventArgs)

        ''' <summary>
        ''' Raised just after a new credit is loaded
        ''' </summary>
        Public Sub OnAfterJobCreditLoaded(ByVal transaction As JobCredit, ByVal e As BreakpointEventArgs)

            RaiseEvent AfterJobCreditLoaded(transaction, e)

        End Sub

        ''' <summary>
        ''' Raised just before a credit is saved
        ''' </summary>
        <BreakpointEventCategory("JobCredit")>
        Public Event BeforeJobCreditSave As BeforeJobCreditSaveEventHandler
        Public Delegate Sub BeforeJobCreditSaveEventHandler(transaction As JobCredit, e As BreakpointCancelEventArgs)

        ''' <summary>
        ''' Raised just before a credit is saved
        ''' </summary>
        Public Sub OnBeforeJobCreditSave(ByVal transaction As JobCredit, ByVal e As BreakpointCancelEventArgs)

            ' Every subscribed handler is called in turn, even after an earlier one has written to
            ' e; RaiseEvent has no early exit, so all handlers run before this returns.
            RaiseEvent BeforeJobCreditSave(transaction, e)

        End Sub

        ''' <summary>
        ''' Raised just after a credit is saved
        ''' </summary>
        <BreakpointEventCategory("JobCredit")>
        Public Event AfterJobCreditSave As AfterJobCreditSaveEventHandler
        Public Delegate Sub AfterJobCreditSaveEventHandler(transaction As JobCredit, e As BreakpointEventArgs)

        ''' <summary>
        ''' Raised just after a credit is saved
        ''' </summary>
        Public Sub OnAfterJobCreditSave(ByVal transaction As JobCredit, ByVal e As BreakpointEventArgs)

            RaiseEvent AfterJobCreditSave(transaction, e)

        End Sub

        ''' <summary>
        ''' Raised just before a credit is processed
        ''' </summary>
        <BreakpointEventCategory("JobCredit")>
        Public Event BeforeJobCreditProcess As BeforeJobCreditProcessEventHandler
        Public Delegate Sub BeforeJobCreditProcessEventHandler(transaction As JobCredit, e As BreakpointCancelEventArgs)

        ''' <summary>
        ''' Raised just before a credit is processed
        ''' </summary>
        Public Sub OnBeforeJobCreditProcess(ByVal transaction As JobCredit, ByVal e As BreakpointCancelEventArgs)

            ' As with the save event, all handlers run synchronously on the calling thread, in
            ' subscription order, whatever earlier handlers put in e.
            RaiseEvent BeforeJobCreditProcess(transaction, e)

        End Sub

        ''' <summary>
        ''' Raised just after a credit is processed
        ''' </summary>
        <BreakpointEventCategory("JobCredit")>
        Public Event AfterJobCreditProcess As AfterJobCreditProcessEventHandler
        Public Delegate Sub AfterJobCreditProcessEventHandler(transaction As JobCredit, e As BreakpointEventArgs)

        ''' <summary>
        ''' Raised just after a credit is processed
        ''' </summary>
        Public Sub OnAfterJobCreditProcess(ByVal transaction As JobCredit, ByVal e As BreakpointEventArgs)

            RaiseEvent AfterJobCreditProcess(transaction, e)

        End Sub

        ''' <summary>
        ''' Raised when the menu is created
        ''' </summary>
        <BreakpointEventCategory("JobCredit")>
        Public Event JobCreditCustomRibbonButtonRegister As JobCreditCustomRibbonButtonRegisterEventHandler

        ''' <summary>
        ''' Raised when the menu is created
        ''' </summary>
        Public Sub OnJobCreditCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            ' Unlike the other raisers, this forwards an untyped sender instead of a transaction,
            ' so handlers must not assume it is a JobCredit.
            RaiseEvent JobCreditCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' Raised when the menu item is clicked
        ''' </summary>
        <BreakpointEventCategory("JobCredit")>
        Public Event JobCreditCustomRibbonButtonClick As JobCreditCustomRibbonButtonClickEventHandler
        Public Delegate Sub JobCreditCustomRibbonButtonClickEventHandler(transaction As JobCredit, e As BreakpointCustomRibbonButtonClickEventArgs)

        ''' <summary>
        ''' Raised when the menu item is clicked
        ''' </summary>
        Public Sub OnJobCreditCustomRibbonButtonClick(ByVal transaction As JobCredit, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            ' A handler that throws stops the remaining handlers and the exception reaches the
            ' caller of this method; nothing here catches it.
            RaiseEvent JobCreditCustomRibbonButtonClick(transaction, e)
        End Sub

        ''' <summary>
        ''' Raised just after the J9 form is opened
        ''' </summary>
        <BreakpointEventCategory("JobCredit")>
        Public Event AfterJobCreditOpen As AfterJobCreditOpenEventHandler
        Public Delegate Sub AfterJobCreditOpenEventHandler(transaction As JobCredit, e As BreakpointOpenEventArgs)

        ''' <summary>
        ''' Raised just after the J9 form is opened
        ''' </summary>
        Public Sub OnAfterJobCreditOpen(ByVal transaction As JobCredit, ByVal e As BreakpointOpenEventArgs)

            RaiseEvent AfterJobCreditOpen(transaction, e)

        End Sub

        ''' <summary>
        ''' Raised just after a new credit is added
        ''' </summary>
        <BreakpointEventCategory("JobCredit")>
        Public Event AfterJobCreditAdd As AfterJobCreditAddEventHandler
        Public Delegate Sub AfterJobCreditAddEventHandler(transaction As JobCredit, e As BreakpointAddEventArgs)

        ''' <summary>
        ''' Raised just after a new credit is added
        ''' </summary>
        Public Sub OnAfterJobCreditAdd(ByVal transaction As JobCredit, ByVal e As BreakpointAddEventArgs)

            ' Raised separately from AfterJobCreditNew, so code that needs both moments must
            ' subscribe to both.
            RaiseEvent AfterJobCreditAdd(transaction, e)

        End Sub

#End Region

#Region "JobJournal"

        ''' <summary>
        ''' Raised just after a new journal is added
        ''' </summary>
        <BreakpointEventCategory("JobJournal")>
        Public Event AfterJobJournalNew As AfterJobJournalNewEventHandler
        Public Delegate Sub AfterJobJournalNewEventHandler(transaction As JobJournal, e As BreakpointEventArgs)

        ''' <summary>
        ''' Raised just after a new journal is added
        ''' </summary>
        Public Sub OnAfterJobJournalNew(ByVal transaction As JobJournal, ByVal e As BreakpointEventArgs)

            RaiseEvent AfterJobJournalNew(transaction, e)

        End Sub

        ''' <summary>
        ''' Raised just after a journal is loaded
        ''' </summary>
        <BreakpointEventCategory("JobJournal")>
        Public Event AfterJobJournalLoaded As AfterJobJournalLoadedEventHandler
        Public Delegate Sub AfterJobJournalLoadedEventHandler(transaction As JobJournal, e As BreakpointEventArgs)

        ''' <summary>
        ''' Raised just after a journal is loaded
        ''' </summary>
        Public Sub OnAfterJobJournalLoaded(ByVal transaction As JobJournal, ByVal e As BreakpointEventArgs)

            RaiseEvent AfterJobJournalLoaded(transaction, e)

        End Sub

        ''' <summary>
        ''' Raised just before a journal is saved
        ''' </summary>
        <BreakpointEventCategory("JobJournal")>
        Public Event BeforeJobJournalSave As BeforeJobJournalSaveEventHandler
        Public Delegate Sub BeforeJobJournalSaveEventHandler(transaction As JobJournal, e As BreakpointCancelEventArgs)

        ''' <summary>
        ''' Raised just before a journal is saved
        ''' </summary>
        Public Sub OnBeforeJobJournalSave(ByVal transaction As JobJournal, ByVal e As BreakpointCancelEventArgs)

            ' Same rule as the credit save: every journal save handler runs, in subscription
            ' order, regardless of what an earlier one did to e.
            RaiseEvent BeforeJobJournalSave(transaction, e)

        End Sub

        ''' <summary>
        ''' Raised just after a journal is saved
        ''' </summary>
        <BreakpointEventCategory("JobJournal")>
        Public Event AfterJobJournalSave As AfterJobJournalSaveEventHandler
        Public Delegate Sub AfterJobJournalSaveEventHandler(transaction As JobJournal, e As BreakpointEventArgs)

        ''' <summary>
        ''' Raised just after a journal is saved
        ''' </summary>
        Public Sub OnAfterJobJournalSave(ByVal transaction As JobJournal, ByVal e As BreakpointEventArgs)

            RaiseEvent AfterJobJournalSave(transaction, e)

        End Sub

#End Region


    End Class
End Namespace
