' Exposes job-cost and job pre-invoice hook points as public events, each paired with a public On
' method that only raises it. Transaction code calls these methods at fixed moments such as open,
' add, load, save, process and job change. The transaction and an event-args object pass unchanged
' to every handler, synchronously and in subscription order. The On method returns only after all
' handlers finish. With no subscribers, RaiseEvent does nothing, so each call is then a no-op.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.General.Accounting
Imports Calvefen.Vision.Platform.JobCosting.Library
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.JobTypes.Library
Imports Calvefen.Vision.Platform.Workflow.Transaction

Namespace Admin.Breakpoints

    Partial Public Class JobLedgerBreakpoints
        Inherits BreakpointModuleBase

        ''' <summary>
        ''' Forwards both arguments untouched. Every handler receives the same e, so whatever a
        ''' handler sets on it is what the caller reads once this method returns.
        ''' </summary>
        Public Sub OnJobCostDisableCustomCellRepository(transaction As JobCost, e As BreakpointCellRepositoryEventArgs(Of JobCostLine))
            RaiseEvent JobCostDisableCustomCellRepository(transaction, e)
        End Sub

        ''' <summary>
        ''' Each event has its own delegate typed to JobCost and JobCostLine, so only handlers with
        ''' the matching job-cost signature can be attached. The category attribute tags the event
        ''' as belonging to the job-cost group.
        ''' </summary>
        <BreakpointEventCategory("JobCost")>
        Public Event JobCostUseCustomCellRepository As JobCostUseCustomCellRepositoryEventHandler
        Public Delegate Sub JobCostUseCustomCellRepositoryEventHandler(transaction As JobCost, e As BreakpointCellRepositoryEventArgs(Of JobCostLine))

        Public Sub OnJobCostUseCustomCellRepository(transaction As JobCost, e As BreakpointCellRepositoryEventArgs(Of JobCostLine))
            RaiseEvent JobCostUseCustomCellRepository(transaction, e)
        End Sub

        ''' <summary>
        ''' Button clicks use the click-specific args type rather than the plain cell-repository
        ''' args, so click handlers and cell-repository handlers are not interchangeable.
        ''' </summary>
        <BreakpointEventCategory("JobCost")>
        Public Event JobCostUseCustomRepositoryButtonClick As JobCostUseCustomRepositoryButtonClickEventHandler
        Public Delegate Sub JobCostUseCustomRepositoryButtonClickEventHandler(transaction As JobCost, e As BreakpointCellRepositoryClickEventArgs(Of JobCostLine))

        Public Sub OnJobCostUseCustomRepositoryButtonClick(transaction As JobCost, e As BreakpointCellRepositoryClickEventArgs(Of JobCostLine))
            RaiseEvent JobCostUseCustomRepositoryButtonClick(transaction, e)
        End Sub

        ''' <summary>
        ''' Open and add carry different args types, so one handler method cannot be wired to both
        ''' without matching each signature separately.
        ''' </summary>
        <BreakpointEventCategory("JobCost")>
        Public Event AfterJobCostOpen As AfterJobCostOpenEventHandler
        Public Delegate Sub AfterJobCostOpenEventHandler(transaction As JobCost, e As BreakpointOpenEventArgs)

        Public Sub OnAfterJobCostOpen(transaction As JobCost, e As BreakpointOpenEventArgs)
            RaiseEvent AfterJobCostOpen(transaction, e)
        End Sub

        <BreakpointEventCategory("JobCost")>
        Public Event AfterJobCostAdd As AfterJobCostAddEventHandler
        Public Delegate Sub AfterJobCostAddEventHandler(transaction As JobCost, e As BreakpointAddEventArgs)

        Public Sub OnAfterJobCostAdd(transaction As JobCost, e As BreakpointAddEventArgs)
            RaiseEvent AfterJobCostAdd(transaction, e)
        End Sub

        ''' <summary>
        ''' Pre-invoice notifications that cannot be vetoed take plain BreakpointEventArgs. Only the
        ''' Before hooks below use cancel args.
        ''' </summary>
        <BreakpointEventCategory("JobPreInvoice")>
        Public Event AfterJobPreInvoiceNew As AfterJobPreInvoiceNewEventHandler
        Public Delegate Sub AfterJobPreInvoiceNewEventHandler(transaction As JobPreInvoice, e As BreakpointEventArgs)

        Public Sub OnAfterJobPreInvoiceNew(transaction As JobPreInvoice, e As BreakpointEventArgs)
            RaiseEvent AfterJobPreInvoiceNew(transaction, e)
        End Sub

        <BreakpointEventCategory("JobPreInvoice")>
        Public Event AfterJobPreInvoiceLoaded As AfterJobPreInvoiceLoadedEventHandler
        Public Delegate Sub AfterJobPreInvoiceLoadedEventHandler(transaction As JobPreInvoice, e As BreakpointEventArgs)

        Public Sub OnAfterJobPreInvoiceLoaded(transaction As JobPreInvoice, e As BreakpointEventArgs)
            RaiseEvent AfterJobPreInvoiceLoaded(transaction, e)
        End Sub

        ''' <summary>
        ''' Handlers get cancel args before the save. This method does not inspect e itself, so
        ''' acting on anything a handler set is up to the caller after this returns.
        ''' </summary>
        <BreakpointEventCategory("JobPreInvoice")>
        Public Event BeforeJobPreInvoiceSave As BeforeJobPreInvoiceSaveEventHandler
        Public Delegate Sub BeforeJobPreInvoiceSaveEventHandler(transaction As JobPreInvoice, e As BreakpointCancelEventArgs)

        Public Sub OnBeforeJobPreInvoiceSave(transaction As JobPreInvoice, e As BreakpointCancelEventArgs)
            RaiseEvent BeforeJobPreInvoiceSave(transaction, e)
        End Sub

        <BreakpointEventCategory("JobPreInvoice")>
        Public Event AfterJobPreInvoiceSave As AfterJobPreInvoiceSaveEventHandler
        Public Delegate Sub AfterJobPreInvoiceSaveEventHandler(transaction As JobPreInvoice, e As BreakpointEventArgs)

        Public Sub OnAfterJobPreInvoiceSave(transaction As JobPreInvoice, e As BreakpointEventArgs)
            RaiseEvent AfterJobPreInvoiceSave(transaction, e)
        End Sub

        ''' <summary>
        ''' Mirrors the save pair: the Before hook gets cancel args and the After hook gets plain
        ''' args.
        ''' </summary>
        <BreakpointEventCategory("JobPreInvoice")>
        Public Event BeforeJobPreInvoiceProcess As BeforeJobPreInvoiceProcessEventHandler
        Public Delegate Sub BeforeJobPreInvoiceProcessEventHandler(transaction As JobPreInvoice, e As BreakpointCancelEventArgs)

        Public Sub OnBeforeJobPreInvoiceProcess(transaction As JobPreInvoice, e As BreakpointCancelEventArgs)
            RaiseEvent BeforeJobPreInvoiceProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("JobPreInvoice")>
        Public Event AfterJobPreInvoiceProcess As AfterJobPreInvoiceProcessEventHandler
        Public Delegate Sub AfterJobPreInvoiceProcessEventHandler(transaction As JobPreInvoice, e As BreakpointEventArgs)

        Public Sub OnAfterJobPreInvoiceProcess(transaction As JobPreInvoice, e As BreakpointEventArgs)
            RaiseEvent AfterJobPreInvoiceProcess(transaction, e)
        End Sub

        ''' <summary>
        ''' Raised with plain args, so handlers are told about the job change but receive no cancel
        ''' args here.
        ''' </summary>
        <BreakpointEventCategory("JobPreInvoice")>
        Public Event JobPreInvoiceJobChanged As JobPreInvoiceJobChangedEventHandler
        Public Delegate Sub JobPreInvoiceJobChangedEventHandler(transaction As JobPreInvoice, e As BreakpointEventArgs)

        Public Sub OnJobPreInvoiceJobChanged(transaction As JobPreInvoice, e As BreakpointEventArgs)
            RaiseEvent JobPreInvoiceJobChanged(transaction, e)
        End Sub

        ''' <summary>
        ''' This is separate from BeforeJobPreInvoiceProcess, so handlers attached to one do not run
        ''' when the other is raised.
        ''' </summary>
        <BreakpointEventCategory("JobPreInvoice")>
        Public Event BeforeJobPreInvoicePayAndProcess As BeforeJobPreInvoicePayAndProcessEventHandler
        Public Delegate Sub BeforeJobPreInvoicePayAndProcessEventHandler(transaction As JobPreInvoice, e As BreakpointCancelEventArgs)

        Public Sub OnBeforeJobPreInvoicePayAndProcess(transaction As JobPreInvoice, e As BreakpointCancelEventArgs)
            RaiseEvent BeforeJobPreInvoicePayAndProcess(transaction, e)
        End Sub

        ''' <summary>
        ''' Unlike every other event here, this one passes a sender typed as Object instead of a
        ''' JobPreInvoice. Handlers must cast the sender themselves to reach the transaction.
        ''' </summary>
        <BreakpointEventCategory("JobPreInvoice")>
        Public Event JobPreInvoiceCustomRibbonButtonRegister As JobPreInvoiceCustomRibbonButtonRegisterEventHandler

        Public Sub OnJobPreInvoiceCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent JobPreInvoiceCustomRibbonButtonRegister(sender, e)
        End Sub

    End Class

End Namespace
