' Declares the breakpoint events for service quotes and meter readings, each paired with an On
' method that raises it, so transaction code can reach subscribed handlers through an ordinary
' method call. Each event carries a category attribute naming its transaction type, which groups
' the hooks under "ServiceQuote" or "MeterReading". Data flows in through the args object. The
' caller builds it, calls the On method, and reads back whatever handlers set on it once the call
' returns. Handlers run synchronously in the order they subscribed, and raising an event with no
' subscribers does nothing.
Imports Calvefen.Vision.Platform.Service.Transaction

Namespace Admin.Breakpoints
    Partial Public Class ServiceLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region " Events - Service Quote "

        ''' <summary>
        ''' The args are generic over ServiceQuoteLine, so handlers get the quote's line type
        ''' directly rather than an untyped row.
        ''' </summary>
        <BreakpointEventCategory("ServiceQuote")>
        Public Event ServiceQuoteUseCustomCellRepository As ServiceQuoteUseCustomCellRepositoryEventHandler
        Public Delegate Sub ServiceQuoteUseCustomCellRepositoryEventHandler(transaction As ServiceQuote, e As BreakpointCellRepositoryEventArgs(Of ServiceQuoteLine))

        Public Sub OnServiceQuoteUseCustomCellRepository(transaction As ServiceQuote, e As BreakpointCellRepositoryEventArgs(Of ServiceQuoteLine))
            RaiseEvent ServiceQuoteUseCustomCellRepository(transaction, e)
        End Sub

        <BreakpointEventCategory("ServiceQuote")>
        Public Event ServiceQuoteUseCustomRepositoryButtonClick As ServiceQuoteUseCustomRepositoryButtonClickEventHandler
        Public Delegate Sub ServiceQuoteUseCustomRepositoryButtonClickEventHandler(transaction As ServiceQuote, e As BreakpointCellRepositoryClickEventArgs(Of ServiceQuoteLine))

        ''' <summary>
        ''' Uses a click-specific args type, unlike the repository event above, but the args are
        ''' still typed over ServiceQuoteLine. A handler for both events can therefore share its
        ''' line-handling code.
        ''' </summary>
        Public Sub OnServiceQuoteUseCustomRepositoryButtonClick(transaction As ServiceQuote, e As BreakpointCellRepositoryClickEventArgs(Of ServiceQuoteLine))
            RaiseEvent ServiceQuoteUseCustomRepositoryButtonClick(transaction, e)
        End Sub

        ''' <summary>
        ''' Both after-open and after-add hooks pass the quote itself together with event-specific
        ''' args, so handlers can read or change the transaction after the step.
        ''' </summary>
        <BreakpointEventCategory("ServiceQuote")>
        Public Event AfterServiceQuoteOpen As AfterServiceQuoteOpenEventHandler
        Public Delegate Sub AfterServiceQuoteOpenEventHandler(transaction As ServiceQuote, e As BreakpointOpenEventArgs)

        Public Sub OnAfterServiceQuoteOpen(transaction As ServiceQuote, e As BreakpointOpenEventArgs)
            RaiseEvent AfterServiceQuoteOpen(transaction, e)
        End Sub

        <BreakpointEventCategory("ServiceQuote")>
        Public Event AfterServiceQuoteAdd As AfterServiceQuoteAddEventHandler
        Public Delegate Sub AfterServiceQuoteAddEventHandler(transaction As ServiceQuote, e As BreakpointAddEventArgs)

        Public Sub OnAfterServiceQuoteAdd(transaction As ServiceQuote, e As BreakpointAddEventArgs)
            RaiseEvent AfterServiceQuoteAdd(transaction, e)
        End Sub

#End Region

#Region " Events - Meter Reading "

        ''' <summary>
        ''' The meter reading hooks follow a before/after lifecycle for new, loaded, save and
        ''' process. Only the before hooks receive cancellable args.
        ''' </summary>
        <BreakpointEventCategory("MeterReading")>
        Public Event AfterMeterReadingNew As AfterMeterReadingNewEventHandler
        Public Delegate Sub AfterMeterReadingNewEventHandler(transaction As MeterReading, e As BreakpointEventArgs)

        Public Sub OnAfterMeterReadingNew(transaction As MeterReading, e As BreakpointEventArgs)
            RaiseEvent AfterMeterReadingNew(transaction, e)
        End Sub

        <BreakpointEventCategory("MeterReading")>
        Public Event AfterMeterReadingLoaded As AfterMeterReadingLoadedEventHandler
        Public Delegate Sub AfterMeterReadingLoadedEventHandler(transaction As MeterReading, e As BreakpointEventArgs)

        Public Sub OnAfterMeterReadingLoaded(transaction As MeterReading, e As BreakpointEventArgs)
            RaiseEvent AfterMeterReadingLoaded(transaction, e)
        End Sub

        ''' <summary>
        ''' Takes BreakpointCancelEventArgs where the after-save hook takes plain args. Every
        ''' handler receives the same args instance, so a cancel flag set by one handler is visible
        ''' to later handlers and to the caller once OnBeforeMeterReadingSave returns.
        ''' </summary>
        <BreakpointEventCategory("MeterReading")>
        Public Event BeforeMeterReadingSave As BeforeMeterReadingSaveEventHandler
        Public Delegate Sub BeforeMeterReadingSaveEventHandler(transaction As MeterReading, e As BreakpointCancelEventArgs)

        Public Sub OnBeforeMeterReadingSave(transaction As MeterReading, e As BreakpointCancelEventArgs)
            RaiseEvent BeforeMeterReadingSave(transaction, e)
        End Sub

        <BreakpointEventCategory("MeterReading")>
        Public Event AfterMeterReadingSave As AfterMeterReadingSaveEventHandler
        Public Delegate Sub AfterMeterReadingSaveEventHandler(transaction As MeterReading, e As BreakpointEventArgs)

        Public Sub OnAfterMeterReadingSave(transaction As MeterReading, e As BreakpointEventArgs)
            RaiseEvent AfterMeterReadingSave(transaction, e)
        End Sub

        ''' <summary>
        ''' Works like the before-save hook. Any cancel flag a handler sets stays on the shared args
        ''' after the raise, where the code that called OnBeforeMeterReadingProcess can read it.
        ''' </summary>
        <BreakpointEventCategory("MeterReading")>
        Public Event BeforeMeterReadingProcess As BeforeMeterReadingProcessEventHandler
        Public Delegate Sub BeforeMeterReadingProcessEventHandler(transaction As MeterReading, e As BreakpointCancelEventArgs)

        Public Sub OnBeforeMeterReadingProcess(transaction As MeterReading, e As BreakpointCancelEventArgs)
            RaiseEvent BeforeMeterReadingProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("MeterReading")>
        Public Event AfterMeterReadingProcess As AfterMeterReadingProcessEventHandler
        Public Delegate Sub AfterMeterReadingProcessEventHandler(transaction As MeterReading, e As BreakpointEventArgs)

        Public Sub OnAfterMeterReadingProcess(transaction As MeterReading, e As BreakpointEventArgs)
            RaiseEvent AfterMeterReadingProcess(transaction, e)
        End Sub

        ''' <summary>
        ''' Its On method takes the sender as Object, not as a MeterReading. Handlers for button
        ''' registration therefore cannot assume the sender is a transaction, unlike the
        ''' button-click hook below.
        ''' </summary>
        <BreakpointEventCategory("MeterReading")>
        Public Event MeterReadingCustomRibbonButtonRegister As MeterReadingCustomRibbonButtonRegisterEventHandler

        Public Sub OnMeterReadingCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent MeterReadingCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' The click args go together with the typed MeterReading, so a handler can act on the
        ''' reading that owns the clicked ribbon button.
        ''' </summary>
        <BreakpointEventCategory("MeterReading")>
        Public Event MeterReadingCustomRibbonButtonClick As MeterReadingCustomRibbonButtonClickEventHandler
        Public Delegate Sub MeterReadingCustomRibbonButtonClickEventHandler(transaction As MeterReading, e As BreakpointCustomRibbonButtonClickEventArgs)

        Public Sub OnMeterReadingCustomRibbonButtonClick(transaction As MeterReading, e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent MeterReadingCustomRibbonButtonClick(transaction, e)
        End Sub

        ''' <summary>
        ''' The args are generic over MeterReadingLine, so handlers see which meter reading line
        ''' changed as its concrete type.
        ''' </summary>
        <BreakpointEventCategory("MeterReading")>
        Public Event MeterReadingCellValueChanged As MeterReadingCellValueChangedEventHandler
        Public Delegate Sub MeterReadingCellValueChangedEventHandler(transaction As MeterReading, e As BreakpointCellValueChangedEventArgs(Of MeterReadingLine))

        Public Sub OnMeterReadingCellValueChanged(transaction As MeterReading, e As BreakpointCellValueChangedEventArgs(Of MeterReadingLine))
            RaiseEvent MeterReadingCellValueChanged(transaction, e)
        End Sub

        ''' <summary>
        ''' Its signature reuses the quote's BreakpointCellRepositoryEventArgs shape, here typed
        ''' over MeterReadingLine.
        ''' </summary>
        <BreakpointEventCategory("MeterReading")>
        Public Event MeterReadingDisableCustomCellRepository As MeterReadingDisableCustomCellRepositoryEventHandler
        Public Delegate Sub MeterReadingDisableCustomCellRepositoryEventHandler(transaction As Service.Transaction.MeterReading, e As BreakpointCellRepositoryEventArgs(Of Service.Transaction.MeterReadingLine))

#End Region

    End Class
End Namespace
