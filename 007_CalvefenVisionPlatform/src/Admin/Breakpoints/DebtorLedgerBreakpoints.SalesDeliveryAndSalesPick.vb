' Declares the sales delivery and sales pick breakpoint events of the debtor ledger breakpoint
' module, so outside code can hook into those transaction screens. Most events pair with a
' delegate that fixes the handler signature and a public On method that raises the event. Screen
' code calls the On method at the matching moment, and every subscribed handler runs in
' subscription order with the transaction and an event-args object. The BreakpointEventCategory
' attribute files each event under a category string. Raising an event with no subscribers does
' nothing, so callers can call the On methods unconditionally.
Imports Calvefen.Vision.Platform.Debtors.Transaction

Namespace Admin.Breakpoints
Partial Public Class DebtorLedgerBreakpoints
    Inherits BreakpointModuleBase

#Region "Sales Delivery"

    ''' <summary>
    ''' Both repository events take generic args typed on SalesDeliveryLine, so their handlers deal
    ''' with delivery lines rather than untyped rows.
    ''' </summary>
    <BreakpointEventCategory("SalesDelivery")>
    Public Event SalesDeliveryUseCustomCellRepository As SalesDeliveryUseCustomCellRepositoryEventHandler
    Public Delegate Sub SalesDeliveryUseCustomCellRepositoryEventHandler(transaction As SalesDelivery, e As BreakpointCellRepositoryEventArgs(Of SalesDeliveryLine))

    ''' <summary>
    ''' Only forwards to RaiseEvent. Any result a handler leaves in e has to be read by the caller
    ''' after this returns.
    ''' </summary>
    Public Sub OnSalesDeliveryUseCustomCellRepository(transaction As SalesDelivery, ByVal e As BreakpointCellRepositoryEventArgs(Of SalesDeliveryLine))
        RaiseEvent SalesDeliveryUseCustomCellRepository(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesDelivery")>
    Public Event SalesDeliveryUseCustomRepositoryButtonClick As SalesDeliveryUseCustomRepositoryButtonClickEventHandler
    Public Delegate Sub SalesDeliveryUseCustomRepositoryButtonClickEventHandler(transaction As SalesDelivery, e As BreakpointCellRepositoryClickEventArgs(Of SalesDeliveryLine))

    ''' <summary>
    ''' The click variant uses BreakpointCellRepositoryClickEventArgs instead of the plain
    ''' repository args, again typed on SalesDeliveryLine.
    ''' </summary>
    Public Sub OnSalesDeliveryUseCustomRepositoryButtonClick(transaction As SalesDelivery, ByVal e As BreakpointCellRepositoryClickEventArgs(Of SalesDeliveryLine))
        RaiseEvent SalesDeliveryUseCustomRepositoryButtonClick(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesDelivery")>
    Public Event SalesDeliveryTotalAdjustmentButtonClick As SalesDeliveryTotalAdjustmentButtonClickEventHandler
    Public Delegate Sub SalesDeliveryTotalAdjustmentButtonClickEventHandler(transaction As SalesDelivery, e As BreakpointHandleEventArgs)

    ''' <summary>
    ''' The total adjustment click passes BreakpointHandleEventArgs, so unlike the two repository
    ''' events above it carries no line type.
    ''' </summary>
    Public Sub OnSalesDeliveryTotalAdjustmentButtonClick(transaction As SalesDelivery, ByVal e As BreakpointHandleEventArgs)
        RaiseEvent SalesDeliveryTotalAdjustmentButtonClick(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesDelivery")>
    Public Event AfterSalesDeliveryOpen As AfterSalesDeliveryOpenEventHandler
    Public Delegate Sub AfterSalesDeliveryOpenEventHandler(transaction As SalesDelivery, e As BreakpointOpenEventArgs)

    ''' <summary>
    ''' Open and add each have their own args type, so their handlers get different data even though
    ''' both run after the delivery is set up.
    ''' </summary>
    Public Sub OnAfterSalesDeliveryOpen(transaction As SalesDelivery, ByVal e As BreakpointOpenEventArgs)
        RaiseEvent AfterSalesDeliveryOpen(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesDelivery")>
    Public Event AfterSalesDeliveryAdd As AfterSalesDeliveryAddEventHandler
    Public Delegate Sub AfterSalesDeliveryAddEventHandler(transaction As SalesDelivery, e As BreakpointAddEventArgs)

    Public Sub OnAfterSalesDeliveryAdd(transaction As SalesDelivery, ByVal e As BreakpointAddEventArgs)
        RaiseEvent AfterSalesDeliveryAdd(transaction, e)
    End Sub

#End Region

#Region "Sales Pick"

    ''' <summary>
    ''' Pick events come in before/after pairs around save and process. The Before events pass
    ''' BreakpointCancelEventArgs, while the After events pass plain BreakpointEventArgs.
    ''' </summary>
    <BreakpointEventCategory("SalesPick")>
    Public Event AfterSalesPickNew As AfterSalesPickNewEventHandler
    Public Delegate Sub AfterSalesPickNewEventHandler(transaction As SalesPick, e As BreakpointEventArgs)

    Public Sub OnAfterSalesPickNew(transaction As SalesPick, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterSalesPickNew(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesPick")>
    Public Event AfterSalesPickLoaded As AfterSalesPickLoadedEventHandler
    Public Delegate Sub AfterSalesPickLoadedEventHandler(transaction As SalesPick, e As BreakpointEventArgs)

    Public Sub OnAfterSalesPickLoaded(transaction As SalesPick, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterSalesPickLoaded(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesPick")>
    Public Event BeforeSalesPickSave As BeforeSalesPickSaveEventHandler
    Public Delegate Sub BeforeSalesPickSaveEventHandler(transaction As SalesPick, e As BreakpointCancelEventArgs)

    ''' <summary>
    ''' The args here are the cancel variant, unlike AfterSalesPickSave, and any decision based on
    ''' them is taken by the caller once this returns.
    ''' </summary>
    Public Sub OnBeforeSalesPickSave(transaction As SalesPick, ByVal e As BreakpointCancelEventArgs)
        RaiseEvent BeforeSalesPickSave(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesPick")>
    Public Event AfterSalesPickSave As AfterSalesPickSaveEventHandler
    Public Delegate Sub AfterSalesPickSaveEventHandler(transaction As SalesPick, e As BreakpointEventArgs)

    Public Sub OnAfterSalesPickSave(transaction As SalesPick, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterSalesPickSave(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesPick")>
    Public Event BeforeSalesPickProcess As BeforeSalesPickProcessEventHandler
    Public Delegate Sub BeforeSalesPickProcessEventHandler(transaction As SalesPick, e As BreakpointCancelEventArgs)

    ''' <summary>
    ''' Processing follows the same shape as saving, with a cancel-style Before event and a plain
    ''' After event.
    ''' </summary>
    Public Sub OnBeforeSalesPickProcess(transaction As SalesPick, ByVal e As BreakpointCancelEventArgs)
        RaiseEvent BeforeSalesPickProcess(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesPick")>
    Public Event AfterSalesPickProcess As AfterSalesPickProcessEventHandler
    Public Delegate Sub AfterSalesPickProcessEventHandler(transaction As SalesPick, e As BreakpointEventArgs)

    Public Sub OnAfterSalesPickProcess(transaction As SalesPick, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterSalesPickProcess(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesPick")>
    Public Event SalesPickCustomRibbonButtonRegister As SalesPickCustomRibbonButtonRegisterEventHandler

    ''' <summary>
    ''' Unlike the other raisers in this file, the first argument is an Object sender and not the
    ''' SalesPick, so handlers receive no typed transaction here.
    ''' </summary>
    Public Sub OnSalesPickCustomRibbonButtonRegister(sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
        RaiseEvent SalesPickCustomRibbonButtonRegister(sender, e)
    End Sub

    <BreakpointEventCategory("SalesPick")>
    Public Event SalesPickCustomRibbonButtonClick As SalesPickCustomRibbonButtonClickEventHandler
    Public Delegate Sub SalesPickCustomRibbonButtonClickEventHandler(transaction As SalesPick, e As BreakpointCustomRibbonButtonClickEventArgs)

    ''' <summary>
    ''' Ribbon clicks, unlike ribbon registration, pass the SalesPick itself together with the click
    ''' args.
    ''' </summary>
    Public Sub OnSalesPickCustomRibbonButtonClick(transaction As SalesPick, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
        RaiseEvent SalesPickCustomRibbonButtonClick(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesPick")>
    Public Event SalesPickCellValueChanged As SalesPickCellValueChangedEventHandler
    ''' <summary>
    ''' The delegate names the pick and line types through the Debtors.Transaction path, which
    ''' resolves to the same types the Imports at the top brings in.
    ''' </summary>
    Public Delegate Sub SalesPickCellValueChangedEventHandler(transaction As Debtors.Transaction.SalesPick, e As BreakpointCellValueChangedEventArgs(Of Debtors.Transaction.SalesPickLine))

#End Region

End Class
End Namespace
