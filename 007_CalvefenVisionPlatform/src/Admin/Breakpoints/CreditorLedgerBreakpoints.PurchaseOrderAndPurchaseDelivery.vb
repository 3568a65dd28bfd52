' Exposes hook points in the life of purchase orders and purchase deliveries as events on the
' creditor ledger breakpoint module. Each hook is a trio: an event tagged with a
' BreakpointEventCategory attribute, its delegate type, and a public On method that raises it.
' Host code calls an On method at the matching moment, passing the transaction and an argument
' object, and subscribed handlers run synchronously before the call returns. The class stores no
' state of its own here beyond the event subscriptions.
#Region "Imports"

Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Controls
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports Calvefen.Vision.Platform.Creditors

#End Region

Namespace Admin.Breakpoints

  Partial Public Class CreditorLedgerBreakpoints
    Inherits BreakpointModuleBase

#Region " Purchase Order "

    ''' <summary>
    ''' The attribute, joined to the next line by the continuation character, applies to the event
    ''' rather than the delegate. Declaring the delegate after the event that uses it is legal in
    ''' Visual Basic.
    ''' </summary>
    <BreakpointEventCategory("PurchaseOrder")> _
    Public Event PurchaseOrderCustomRibbonButtonClick As PurchaseOrderCustomRibbonButtonClickEventHandler
    Public Delegate Sub PurchaseOrderCustomRibbonButtonClickEventHandler(transaction As PurchaseOrder, e As BreakpointCustomRibbonButtonClickEventArgs)

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is subscribed, so callers can raise it
    ''' unconditionally. With several handlers, each runs in subscription order, and an exception
    ''' from one skips the rest and reaches the caller.
    ''' </summary>
    Public Sub OnPurchaseOrderCustomRibbonButtonClick(ByVal transaction As PurchaseOrder, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
      RaiseEvent PurchaseOrderCustomRibbonButtonClick(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseOrder")> _
    Public Event PurchaseOrderCellValueChanged As PurchaseOrderCellValueChangedEventHandler
    ''' <summary>
    ''' The generic argument ties the event data to PurchaseOrderLine, so handlers receive the order
    ''' line that changed with its type already known.
    ''' </summary>
    Public Delegate Sub PurchaseOrderCellValueChangedEventHandler(transaction As PurchaseOrder, e As BreakpointCellValueChangedEventArgs(Of PurchaseOrderLine))

    Public Sub OnPurchaseOrderCellValueChanged(transaction As PurchaseOrder, e As BreakpointCellValueChangedEventArgs(Of PurchaseOrderLine))
      RaiseEvent PurchaseOrderCellValueChanged(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseOrder")> _
    Public Event PurchaseOrderDisableCustomCellRepository As PurchaseOrderDisableCustomCellRepositoryEventHandler
    ''' <summary>
    ''' This delegate has the same signature as the Use variant below, so a handler tells disable
    ''' requests from use requests only by which event it subscribed to.
    ''' </summary>
    Public Delegate Sub PurchaseOrderDisableCustomCellRepositoryEventHandler(transaction As PurchaseOrder, e As BreakpointCellRepositoryEventArgs(Of PurchaseOrderLine))

    Public Sub OnPurchaseOrderDisableCustomCellRepository(transaction As PurchaseOrder, e As BreakpointCellRepositoryEventArgs(Of PurchaseOrderLine))
      RaiseEvent PurchaseOrderDisableCustomCellRepository(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseOrder")> _
    Public Event PurchaseOrderUseCustomCellRepository As PurchaseOrderUseCustomCellRepositoryEventHandler
    Public Delegate Sub PurchaseOrderUseCustomCellRepositoryEventHandler(transaction As PurchaseOrder, e As BreakpointCellRepositoryEventArgs(Of PurchaseOrderLine))

    Public Sub OnPurchaseOrderUseCustomCellRepository(transaction As PurchaseOrder, e As BreakpointCellRepositoryEventArgs(Of PurchaseOrderLine))
      RaiseEvent PurchaseOrderUseCustomCellRepository(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseOrder")> _
    Public Event PurchaseOrderUseCustomRepositoryButtonClick As PurchaseOrderUseCustomRepositoryButtonClickEventHandler
    ''' <summary>
    ''' Button clicks get their own argument type, BreakpointCellRepositoryClickEventArgs, which is
    ''' different from the one used by the two cell repository events above.
    ''' </summary>
    Public Delegate Sub PurchaseOrderUseCustomRepositoryButtonClickEventHandler(transaction As PurchaseOrder, e As BreakpointCellRepositoryClickEventArgs(Of PurchaseOrderLine))

    Public Sub OnPurchaseOrderUseCustomRepositoryButtonClick(transaction As PurchaseOrder, e As BreakpointCellRepositoryClickEventArgs(Of PurchaseOrderLine))
      RaiseEvent PurchaseOrderUseCustomRepositoryButtonClick(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseOrder")> _
    Public Event AfterPurchaseOrderOpen As AfterPurchaseOrderOpenEventHandler
    ''' <summary>
    ''' The two After events that follow use different argument types for open and add, so one
    ''' handler method cannot serve both.
    ''' </summary>
    Public Delegate Sub AfterPurchaseOrderOpenEventHandler(transaction As PurchaseOrder, e As BreakpointOpenEventArgs)

    Public Sub OnAfterPurchaseOrderOpen(transaction As PurchaseOrder, e As BreakpointOpenEventArgs)
      RaiseEvent AfterPurchaseOrderOpen(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseOrder")> _
    Public Event AfterPurchaseOrderAdd As AfterPurchaseOrderAddEventHandler
    Public Delegate Sub AfterPurchaseOrderAddEventHandler(transaction As PurchaseOrder, e As BreakpointAddEventArgs)

    Public Sub OnAfterPurchaseOrderAdd(transaction As PurchaseOrder, e As BreakpointAddEventArgs)
      RaiseEvent AfterPurchaseOrderAdd(transaction, e)
    End Sub

#End Region

#Region " Delivery "

    <BreakpointEventCategory("PurchaseDelivery")> _
    Public Event AfterPurchaseDeliveryNew As AfterPurchaseDeliveryNewEventHandler
    ''' <summary>
    ''' In the delivery region, the New, Loaded, SupplierChanged and AfterSave events pass plain
    ''' BreakpointEventArgs. Only the two Before events pass BreakpointCancelEventArgs.
    ''' </summary>
    Public Delegate Sub AfterPurchaseDeliveryNewEventHandler(transaction As PurchaseDelivery, e As BreakpointEventArgs)

    Public Sub OnAfterPurchaseDeliveryNew(transaction As PurchaseDelivery, e As BreakpointEventArgs)
      RaiseEvent AfterPurchaseDeliveryNew(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseDelivery")> _
    Public Event AfterPurchaseDeliveryLoaded As AfterPurchaseDeliveryLoadedEventHandler
    Public Delegate Sub AfterPurchaseDeliveryLoadedEventHandler(transaction As PurchaseDelivery, e As BreakpointEventArgs)

    Public Sub OnAfterPurchaseDeliveryLoaded(transaction As PurchaseDelivery, e As BreakpointEventArgs)
      RaiseEvent AfterPurchaseDeliveryLoaded(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseDelivery")> _
    Public Event PurchaseDeliverySupplierChanged As PurchaseDeliverySupplierChangedEventHandler
    Public Delegate Sub PurchaseDeliverySupplierChangedEventHandler(transaction As PurchaseDelivery, e As BreakpointEventArgs)

    Public Sub OnPurchaseDeliverySupplierChanged(transaction As PurchaseDelivery, e As BreakpointEventArgs)
      RaiseEvent PurchaseDeliverySupplierChanged(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseDelivery")> _
    Public Event BeforePurchaseDeliverySave As BeforePurchaseDeliverySaveEventHandler
    ''' <summary>
    ''' Save is the only delivery stage raised both before and after: BeforePurchaseDeliverySave
    ''' with cancel arguments and AfterPurchaseDeliverySave with plain ones.
    ''' </summary>
    Public Delegate Sub BeforePurchaseDeliverySaveEventHandler(transaction As PurchaseDelivery, e As BreakpointCancelEventArgs)

    ''' <summary>
    ''' This method only raises the event and never reads e afterwards. Acting on anything handlers
    ''' record in the cancel arguments is left to the code that calls it, once the call returns.
    ''' </summary>
    Public Sub OnBeforePurchaseDeliverySave(transaction As PurchaseDelivery, e As BreakpointCancelEventArgs)
      RaiseEvent BeforePurchaseDeliverySave(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseDelivery")> _
    Public Event AfterPurchaseDeliverySave As AfterPurchaseDeliverySaveEventHandler
    Public Delegate Sub AfterPurchaseDeliverySaveEventHandler(transaction As PurchaseDelivery, e As BreakpointEventArgs)

    Public Sub OnAfterPurchaseDeliverySave(transaction As PurchaseDelivery, e As BreakpointEventArgs)
      RaiseEvent AfterPurchaseDeliverySave(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseDelivery")> _
    Public Event BeforePurchaseDeliveryProcess As BeforePurchaseDeliveryProcessEventHandler
    Public Delegate Sub BeforePurchaseDeliveryProcessEventHandler(transaction As PurchaseDelivery, e As BreakpointCancelEventArgs)

    ''' <summary>
    ''' Like the save hook, this raiser gives handlers the cancel arguments and returns without
    ''' looking at them. Processing a delivery has no matching After event in this class.
    ''' </summary>
    Public Sub OnBeforePurchaseDeliveryProcess(transaction As PurchaseDelivery, e As BreakpointCancelEventArgs)
      RaiseEvent BeforePurchaseDeliveryProcess(transaction, e)
    End Sub

#End Region

  End Class

End Namespace
