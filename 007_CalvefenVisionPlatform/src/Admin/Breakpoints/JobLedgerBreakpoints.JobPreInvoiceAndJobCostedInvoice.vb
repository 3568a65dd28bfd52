' Exposes hook points for job pre-invoice and job-costed invoice transactions as public events,
' each with a delegate type and a public On method that raises it. Code driving a transaction
' calls the matching On method at that point in its lifecycle. Every subscribed handler then runs
' synchronously on the caller's thread with the same transaction and argument object. Each event
' carries a BreakpointEventCategory attribute naming its transaction type. The Before events pass
' BreakpointCancelEventArgs, which the caller can inspect after the On method returns.
Imports Calvefen.Vision.Platform.JobCosting.Transaction

Namespace Admin.Breakpoints

    Partial Public Class JobLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region "JobPreInvoice"

        ''' <summary>
        ''' Carries the same JobPreInvoice category string as the other events in this region, so
        ''' keep the spelling identical when adding events here.
        ''' </summary>
        <BreakpointEventCategory("JobPreInvoice")>
        Public Event JobPreInvoiceCustomRibbonButtonClick As JobPreInvoiceCustomRibbonButtonClickEventHandler
        Public Delegate Sub JobPreInvoiceCustomRibbonButtonClickEventHandler(transaction As JobPreInvoice, e As BreakpointCustomRibbonButtonClickEventArgs)

        ''' <summary>
        ''' RaiseEvent is a no-op when nothing is subscribed. A handler that throws sends the
        ''' exception back to this caller, and any handlers after it in subscription order are
        ''' skipped.
        ''' </summary>
        Public Sub OnJobPreInvoiceCustomRibbonButtonClick(ByVal transaction As JobPreInvoice, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent JobPreInvoiceCustomRibbonButtonClick(transaction, e)
        End Sub

        <BreakpointEventCategory("JobPreInvoice")>
        Public Event JobPreInvoiceCellValueChanged As JobPreInvoiceCellValueChangedEventHandler
        ''' <summary>
        ''' The args are generic over JobPreInvoiceLine, so handlers get line-typed arguments, while
        ''' transaction still gives them the whole JobPreInvoice.
        ''' </summary>
        Public Delegate Sub JobPreInvoiceCellValueChangedEventHandler(transaction As JobPreInvoice, e As BreakpointCellValueChangedEventArgs(Of JobPreInvoiceLine))

        Public Sub OnJobPreInvoiceCellValueChanged(ByVal transaction As JobPreInvoice, ByVal e As BreakpointCellValueChangedEventArgs(Of JobPreInvoiceLine))
            RaiseEvent JobPreInvoiceCellValueChanged(transaction, e)
        End Sub

        <BreakpointEventCategory("JobPreInvoice")>
        Public Event AfterJobPreInvoiceOpen As AfterJobPreInvoiceOpenEventHandler
        ''' <summary>
        ''' Open uses BreakpointOpenEventArgs rather than the plain BreakpointEventArgs used by the
        ''' JobCostedInvoice After events.
        ''' </summary>
        Public Delegate Sub AfterJobPreInvoiceOpenEventHandler(transaction As JobPreInvoice, e As BreakpointOpenEventArgs)

        Public Sub OnAfterJobPreInvoiceOpen(ByVal transaction As JobPreInvoice, ByVal e As BreakpointOpenEventArgs)
            RaiseEvent AfterJobPreInvoiceOpen(transaction, e)
        End Sub

#End Region

#Region "JobCostedInvoice"

        <BreakpointEventCategory("JobCostedInvoice")>
        Public Event AfterJobCostedInvoiceNew As AfterJobCostedInvoiceNewEventHandler
        ''' <summary>
        ''' Uses only the base args, so handlers must take everything they need from the transaction
        ''' itself.
        ''' </summary>
        Public Delegate Sub AfterJobCostedInvoiceNewEventHandler(transaction As JobCostedInvoice, e As BreakpointEventArgs)

        Public Sub OnAfterJobCostedInvoiceNew(ByVal transaction As JobCostedInvoice, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterJobCostedInvoiceNew(transaction, e)
        End Sub

        <BreakpointEventCategory("JobCostedInvoice")>
        Public Event AfterJobCostedInvoiceLoaded As AfterJobCostedInvoiceLoadedEventHandler
        Public Delegate Sub AfterJobCostedInvoiceLoadedEventHandler(transaction As JobCostedInvoice, e As BreakpointEventArgs)

        Public Sub OnAfterJobCostedInvoiceLoaded(ByVal transaction As JobCostedInvoice, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterJobCostedInvoiceLoaded(transaction, e)
        End Sub

        <BreakpointEventCategory("JobCostedInvoice")>
        Public Event BeforeJobCostedInvoiceSave As BeforeJobCostedInvoiceSaveEventHandler
        ''' <summary>
        ''' Handlers share one BreakpointCancelEventArgs instance and run in turn. A later handler
        ''' therefore sees, and can overwrite, whatever an earlier one recorded on it.
        ''' </summary>
        Public Delegate Sub BeforeJobCostedInvoiceSaveEventHandler(transaction As JobCostedInvoice, e As BreakpointCancelEventArgs)

        ''' <summary>
        ''' This method only raises the event and never checks e. Stopping the save is up to the
        ''' caller, which must read e after this returns.
        ''' </summary>
        Public Sub OnBeforeJobCostedInvoiceSave(ByVal transaction As JobCostedInvoice, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeJobCostedInvoiceSave(transaction, e)
        End Sub

        <BreakpointEventCategory("JobCostedInvoice")>
        Public Event AfterJobCostedInvoiceSave As AfterJobCostedInvoiceSaveEventHandler
        Public Delegate Sub AfterJobCostedInvoiceSaveEventHandler(transaction As JobCostedInvoice, e As BreakpointEventArgs)

        Public Sub OnAfterJobCostedInvoiceSave(ByVal transaction As JobCostedInvoice, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterJobCostedInvoiceSave(transaction, e)
        End Sub

        <BreakpointEventCategory("JobCostedInvoice")>
        Public Event BeforeJobCostedInvoiceProcess As BeforeJobCostedInvoiceProcessEventHandler
        ''' <summary>
        ''' Follows the same Before pattern as the save hook: the caller must check e after the
        ''' raise to decide whether processing goes ahead.
        ''' </summary>
        Public Delegate Sub BeforeJobCostedInvoiceProcessEventHandler(transaction As JobCostedInvoice, e As BreakpointCancelEventArgs)

        Public Sub OnBeforeJobCostedInvoiceProcess(ByVal transaction As JobCostedInvoice, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeJobCostedInvoiceProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("JobCostedInvoice")>
        Public Event AfterJobCostedInvoiceProcess As AfterJobCostedInvoiceProcessEventHandler
        Public Delegate Sub AfterJobCostedInvoiceProcessEventHandler(transaction As JobCostedInvoice, e As BreakpointEventArgs)

        Public Sub OnAfterJobCostedInvoiceProcess(ByVal transaction As JobCostedInvoice, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterJobCostedInvoiceProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("JobCostedInvoice")>
        Public Event JobCostedInvoiceJobChanged As JobCostedInvoiceJobChangedEventHandler
        ''' <summary>
        ''' Carries no data beyond the base args, so handlers work from the transaction's current
        ''' state.
        ''' </summary>
        Public Delegate Sub JobCostedInvoiceJobChangedEventHandler(transaction As JobCostedInvoice, e As BreakpointEventArgs)

        Public Sub OnJobCostedInvoiceJobChanged(ByVal transaction As JobCostedInvoice, ByVal e As BreakpointEventArgs)
            RaiseEvent JobCostedInvoiceJobChanged(transaction, e)
        End Sub

        <BreakpointEventCategory("JobCostedInvoice")>
        Public Event BeforeJobCostedInvoicePayAndProcess As BeforeJobCostedInvoicePayAndProcessEventHandler
        Public Delegate Sub BeforeJobCostedInvoicePayAndProcessEventHandler(transaction As JobCostedInvoice, e As BreakpointCancelEventArgs)

        ''' <summary>
        ''' Same cancel-args pattern as the other Before hooks, so it only has effect if the caller
        ''' inspects e afterwards.
        ''' </summary>
        Public Sub OnBeforeJobCostedInvoicePayAndProcess(ByVal transaction As JobCostedInvoice, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeJobCostedInvoicePayAndProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("JobCostedInvoice")>
        Public Event JobCostedInvoiceCustomRibbonButtonRegister As JobCostedInvoiceCustomRibbonButtonRegisterEventHandler

        ''' <summary>
        ''' Unlike every other raiser in this file, this one takes sender As Object instead of a
        ''' JobCostedInvoice. Handlers therefore get no typed transaction and must cast sender if
        ''' they need one.
        ''' </summary>
        Public Sub OnJobCostedInvoiceCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent JobCostedInvoiceCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("JobCostedInvoice")>
        Public Event JobCostedInvoiceCustomRibbonButtonClick As JobCostedInvoiceCustomRibbonButtonClickEventHandler
        Public Delegate Sub JobCostedInvoiceCustomRibbonButtonClickEventHandler(transaction As JobCostedInvoice, e As BreakpointCustomRibbonButtonClickEventArgs)

        ''' <summary>
        ''' Handlers receive the typed JobCostedInvoice along with the click args, unlike the
        ''' register hook above, which only gets an untyped sender.
        ''' </summary>
        Public Sub OnJobCostedInvoiceCustomRibbonButtonClick(ByVal transaction As JobCostedInvoice, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent JobCostedInvoiceCustomRibbonButtonClick(transaction, e)
        End Sub

#End Region

    End Class

End Namespace
