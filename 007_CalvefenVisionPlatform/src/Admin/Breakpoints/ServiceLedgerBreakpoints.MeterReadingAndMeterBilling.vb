' Exposes hook points that let other code react to, or adjust, meter reading and meter billing
' transactions. Each hook is a public event, a delegate that fixes the handler signature, and a
' public On method that raises it. Calling an On method runs every subscribed handler
' synchronously, in subscription order, before it returns. Handlers get the transaction and one
' shared argument object, so any change they make to that object is visible to the caller once the
' On method returns. With no subscribers, RaiseEvent does nothing and the call returns at once.
Imports Calvefen.Vision.Platform.Service

Namespace Admin.Breakpoints

  Partial Public Class ServiceLedgerBreakpoints
    Inherits BreakpointModuleBase

#Region "Meter Reading"
    'Meter Reading
    '-------------
    'Overrides 
    '-----------
    'Custom Cell Repository
    '----------------------
    Public Sub OnMeterReadingDisableCustomCellRepository(ByVal transaction As Transaction.MeterReading, ByVal e As BreakpointCellRepositoryEventArgs(Of Transaction.MeterReadingLine))
      ' Passes the line-typed cell repository arguments straight through; whatever handlers set on
      ' e is what the caller reads afterwards.
      RaiseEvent MeterReadingDisableCustomCellRepository(transaction, e)
    End Sub
    ''' <summary>
    ''' Tags the event with the MeterReading category string, which each event in this region
    ''' shares.
    ''' </summary>
    <BreakpointEventCategory("MeterReading")>
    Public Event MeterReadingUseCustomCellRepository As MeterReadingUseCustomCellRepositoryEventHandler
    ''' <summary>
    ''' The generic argument ties the repository data to MeterReadingLine rows, so a handler for
    ''' this event cannot be attached to the billing version, which uses MeterBillingLine.
    ''' </summary>
    Public Delegate Sub MeterReadingUseCustomCellRepositoryEventHandler(transaction As Transaction.MeterReading, e As BreakpointCellRepositoryEventArgs(Of Transaction.MeterReadingLine))
    ''' <summary>
    ''' Handlers run one after another on the same e, so a later handler sees, and can overwrite,
    ''' what an earlier one set.
    ''' </summary>
    Public Sub OnMeterReadingUseCustomCellRepository(ByVal transaction As Transaction.MeterReading, ByVal e As BreakpointCellRepositoryEventArgs(Of Transaction.MeterReadingLine))
      RaiseEvent MeterReadingUseCustomCellRepository(transaction, e)
    End Sub

    <BreakpointEventCategory("MeterReading")>
    Public Event MeterReadingUseCustomRepositoryButtonClick As MeterReadingUseCustomRepositoryButtonClickEventHandler
    ''' <summary>
    ''' Uses the click variant of the repository arguments, separate from the repository setup event
    ''' above.
    ''' </summary>
    Public Delegate Sub MeterReadingUseCustomRepositoryButtonClickEventHandler(transaction As Transaction.MeterReading, e As BreakpointCellRepositoryClickEventArgs(Of Transaction.MeterReadingLine))
    Public Sub OnMeterReadingUseCustomRepositoryButtonClick(ByVal transaction As Transaction.MeterReading, ByVal e As BreakpointCellRepositoryClickEventArgs(Of Transaction.MeterReadingLine))
      RaiseEvent MeterReadingUseCustomRepositoryButtonClick(transaction, e)
    End Sub

    'Events
    '------
    <BreakpointEventCategory("MeterReading")>
    Public Event AfterMeterReadingOpen As AfterMeterReadingOpenEventHandler
    ''' <summary>
    ''' Takes BreakpointOpenEventArgs rather than the plain arguments used by the billing events.
    ''' </summary>
    Public Delegate Sub AfterMeterReadingOpenEventHandler(transaction As Transaction.MeterReading, e As BreakpointOpenEventArgs)
    ''' <summary>
    ''' Raised with the opened meter reading transaction; handlers share the same e.
    ''' </summary>
    Public Sub OnAfterMeterReadingOpen(ByVal transaction As Transaction.MeterReading, ByVal e As BreakpointOpenEventArgs)
      RaiseEvent AfterMeterReadingOpen(transaction, e)
    End Sub
#End Region

#Region "Meter Billing"
    'Meter Billing
    '-------------
    'Events
    '------

    <BreakpointEventCategory("MeterBilling")>
    Public Event AfterMeterBillingNew As AfterMeterBillingNewEventHandler
    Public Delegate Sub AfterMeterBillingNewEventHandler(transaction As Transaction.MeterBilling, e As BreakpointEventArgs)
    Public Sub OnAfterMeterBillingNew(ByVal transaction As Transaction.MeterBilling, ByVal e As BreakpointEventArgs)
      RaiseEvent AfterMeterBillingNew(transaction, e)
    End Sub

    <BreakpointEventCategory("MeterBilling")>
    Public Event AfterMeterBillingLoaded As AfterMeterBillingLoadedEventHandler
    Public Delegate Sub AfterMeterBillingLoadedEventHandler(transaction As Transaction.MeterBilling, e As BreakpointEventArgs)
    Public Sub OnAfterMeterBillingLoaded(ByVal transaction As Transaction.MeterBilling, ByVal e As BreakpointEventArgs)
      RaiseEvent AfterMeterBillingLoaded(transaction, e)
    End Sub

    <BreakpointEventCategory("MeterBilling")>
    Public Event BeforeMeterBillingSave As BeforeMeterBillingSaveEventHandler
    ''' <summary>
    ''' The cancel-style arguments let handlers signal that the save should not go ahead; the caller
    ''' has to read e after this call to act on it.
    ''' </summary>
    Public Delegate Sub BeforeMeterBillingSaveEventHandler(transaction As Transaction.MeterBilling, e As BreakpointCancelEventArgs)
    ''' <summary>
    ''' Every handler runs even after an earlier one has set e, so the final state of e is the one
    ''' left by the last handler.
    ''' </summary>
    Public Sub OnBeforeMeterBillingSave(ByVal transaction As Transaction.MeterBilling, ByVal e As BreakpointCancelEventArgs)
      RaiseEvent BeforeMeterBillingSave(transaction, e)
    End Sub
    <BreakpointEventCategory("MeterBilling")>
    Public Event AfterMeterBillingSave As AfterMeterBillingSaveEventHandler
    ''' <summary>
    ''' Takes plain BreakpointEventArgs, so handlers at this point have no cancel-style arguments to
    ''' set.
    ''' </summary>
    Public Delegate Sub AfterMeterBillingSaveEventHandler(transaction As Transaction.MeterBilling, e As BreakpointEventArgs)
    Public Sub OnAfterMeterBillingSave(ByVal transaction As Transaction.MeterBilling, ByVal e As BreakpointEventArgs)
      RaiseEvent AfterMeterBillingSave(transaction, e)
    End Sub

    <BreakpointEventCategory("MeterBilling")>
    Public Event BeforeMeterBillingProcess As BeforeMeterBillingProcessEventHandler
    ''' <summary>
    ''' Like the save hook, this gives handlers a cancel-style argument to veto processing before it
    ''' starts.
    ''' </summary>
    Public Delegate Sub BeforeMeterBillingProcessEventHandler(transaction As Transaction.MeterBilling, e As BreakpointCancelEventArgs)
    Public Sub OnBeforeMeterBillingProcess(ByVal transaction As Transaction.MeterBilling, ByVal e As BreakpointCancelEventArgs)
      RaiseEvent BeforeMeterBillingProcess(transaction, e)
    End Sub
    <BreakpointEventCategory("MeterBilling")>
    Public Event AfterMeterBillingProcess As AfterMeterBillingProcessEventHandler
    Public Delegate Sub AfterMeterBillingProcessEventHandler(transaction As Transaction.MeterBilling, e As BreakpointEventArgs)
    Public Sub OnAfterMeterBillingProcess(ByVal transaction As Transaction.MeterBilling, ByVal e As BreakpointEventArgs)
      RaiseEvent AfterMeterBillingProcess(transaction, e)
    End Sub

    'Overrides 
    '---------
    'Custom Ribbon
    '-------------
    <BreakpointEventCategory("MeterBilling")>
    Public Event MeterBillingCustomRibbonButtonRegister As MeterBillingCustomRibbonButtonRegisterEventHandler
    ''' <summary>
    ''' Unlike the other meter billing hooks, this one is raised with an untyped sender instead of a
    ''' MeterBilling transaction.
    ''' </summary>
    Public Sub OnMeterBillingCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
      RaiseEvent MeterBillingCustomRibbonButtonRegister(sender, e)
    End Sub
    <BreakpointEventCategory("MeterBilling")>
    Public Event MeterBillingCustomRibbonButtonClick As MeterBillingCustomRibbonButtonClickEventHandler
    Public Delegate Sub MeterBillingCustomRibbonButtonClickEventHandler(transaction As Transaction.MeterBilling, e As BreakpointCustomRibbonButtonClickEventArgs)
    ''' <summary>
    ''' Receives the transaction together with the click arguments, so handlers can act on the
    ''' current billing.
    ''' </summary>
    Public Sub OnMeterBillingCustomRibbonButtonClick(ByVal transaction As Transaction.MeterBilling, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
      RaiseEvent MeterBillingCustomRibbonButtonClick(transaction, e)
    End Sub

    'Custom Cell Repository
    '----------------------
    <BreakpointEventCategory("MeterBilling")>
    Public Event MeterBillingCellValueChanged As MeterBillingCellValueChangedEventHandler
    ''' <summary>
    ''' Carries MeterBillingLine-typed arguments, so handlers get the billing line whose cell value
    ''' changed.
    ''' </summary>
    Public Delegate Sub MeterBillingCellValueChangedEventHandler(transaction As Transaction.MeterBilling, e As BreakpointCellValueChangedEventArgs(Of Transaction.MeterBillingLine))
    Public Sub OnMeterBillingCellValueChanged(ByVal transaction As Transaction.MeterBilling, ByVal e As BreakpointCellValueChangedEventArgs(Of Transaction.MeterBillingLine))
      RaiseEvent MeterBillingCellValueChanged(transaction, e)
    End Sub
    <BreakpointEventCategory("MeterBilling")>
    Public Event MeterBillingDisableCustomCellRepository As MeterBillingDisableCustomCellRepositoryEventHandler
    Public Delegate Sub MeterBillingDisableCustomCellRepositoryEventHandler(transaction As Transaction.MeterBilling, e As BreakpointCellRepositoryEventArgs(Of Transaction.MeterBillingLine))
    ''' <summary>
    ''' Same pass-through pattern as the meter reading version, but typed to MeterBillingLine rows.
    ''' </summary>
    Public Sub OnMeterBillingDisableCustomCellRepository(ByVal transaction As Transaction.MeterBilling, ByVal e As BreakpointCellRepositoryEventArgs(Of Transaction.MeterBillingLine))
      RaiseEvent MeterBillingDisableCustomCellRepository(transaction, e)
    End Sub
#End Region

  End Class

End Namespace
