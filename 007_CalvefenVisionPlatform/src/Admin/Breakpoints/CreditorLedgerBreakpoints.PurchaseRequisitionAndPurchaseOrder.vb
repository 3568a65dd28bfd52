' Publishes the creditor ledger's purchase requisition and purchase order hook points as events
' that extension code can subscribe to. Each hook pairs a Public Event with a delegate that fixes
' its signature and a public On method that host code calls to raise it. The
' BreakpointEventCategory attribute groups each event under PurchaseRequisition or PurchaseOrder.
' Raising runs every subscribed handler synchronously, in subscription order, before the On method
' returns. Anything handlers write into the event args is therefore visible to the caller as soon
' as the call returns. When nothing is subscribed, the On methods do nothing.
Imports Calvefen.Vision.Platform.Creditors.Transaction

Namespace Admin.Breakpoints

    Partial Public Class CreditorLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region " Purchase Requisitions "

#Region " Grid Events "

        ''' <summary>
        ''' Tagged PurchaseRequisition like the other requisition hooks in this region and the
        ''' lifecycle region, so all five are grouped under the same category.
        ''' </summary>
        <BreakpointEventCategory("PurchaseRequisition")>
        Public Event PurchaseRequisitionCellValueChanged As PurchaseRequisitionCellValueChangedEventHandler
        ''' <summary>
        ''' Handlers get the whole requisition plus args that are generic over
        ''' PurchaseRequisitionLine, so both the header and line-level data are reachable from one
        ''' call.
        ''' </summary>
        Public Delegate Sub PurchaseRequisitionCellValueChangedEventHandler(transaction As PurchaseRequisition, e As BreakpointCellValueChangedEventArgs(Of PurchaseRequisitionLine))

        ''' <summary>
        ''' If a handler throws, the exception propagates out of this method and handlers later in
        ''' the invocation list do not run.
        ''' </summary>
        Public Sub OnPurchaseRequisitionCellValueChanged(transaction As PurchaseRequisition, e As BreakpointCellValueChangedEventArgs(Of PurchaseRequisitionLine))

            RaiseEvent PurchaseRequisitionCellValueChanged(transaction, e)

        End Sub

        ''' <summary>
        ''' Shares its args type with the next event, so one handler method with this signature can
        ''' be attached to both.
        ''' </summary>
        <BreakpointEventCategory("PurchaseRequisition")>
        Public Event PurchaseRequisitionDisableCustomCellRepository As PurchaseRequisitionDisableCustomCellRepositoryEventHandler
        Public Delegate Sub PurchaseRequisitionDisableCustomCellRepositoryEventHandler(transaction As PurchaseRequisition, e As BreakpointCellRepositoryEventArgs(Of PurchaseRequisitionLine))

        Public Sub OnPurchaseRequisitionDisableCustomCellRepository(transaction As PurchaseRequisition, e As BreakpointCellRepositoryEventArgs(Of PurchaseRequisitionLine))

            RaiseEvent PurchaseRequisitionDisableCustomCellRepository(transaction, e)

        End Sub

        ''' <summary>
        ''' Raised through its own On method and kept separate from the disable hook, so handlers
        ''' can react differently to each even though the arguments look the same.
        ''' </summary>
        <BreakpointEventCategory("PurchaseRequisition")>
        Public Event PurchaseRequisitionUseCustomCellRepository As PurchaseRequisitionUseCustomCellRepositoryEventHandler
        Public Delegate Sub PurchaseRequisitionUseCustomCellRepositoryEventHandler(transaction As PurchaseRequisition, e As BreakpointCellRepositoryEventArgs(Of PurchaseRequisitionLine))

        Public Sub OnPurchaseRequisitionUseCustomCellRepository(transaction As PurchaseRequisition, e As BreakpointCellRepositoryEventArgs(Of PurchaseRequisitionLine))

            RaiseEvent PurchaseRequisitionUseCustomCellRepository(transaction, e)

        End Sub

        ''' <summary>
        ''' Uses click-specific args instead of the plain repository args of the two events above,
        ''' so its handlers cannot be attached to those events.
        ''' </summary>
        <BreakpointEventCategory("PurchaseRequisition")>
        Public Event PurchaseRequisitionUseCustomRepositoryButtonClick As PurchaseRequisitionUseCustomRepositoryButtonClickEventHandler
        Public Delegate Sub PurchaseRequisitionUseCustomRepositoryButtonClickEventHandler(transaction As PurchaseRequisition, e As BreakpointCellRepositoryClickEventArgs(Of PurchaseRequisitionLine))

        Public Sub OnPurchaseRequisitionUseCustomRepositoryButtonClick(transaction As PurchaseRequisition, e As BreakpointCellRepositoryClickEventArgs(Of PurchaseRequisitionLine))

            RaiseEvent PurchaseRequisitionUseCustomRepositoryButtonClick(transaction, e)

        End Sub

#End Region

#Region " Item Transaction Lifecycle "

        ''' <summary>
        ''' The only requisition lifecycle hook shown, and it takes BreakpointOpenEventArgs rather
        ''' than a line-typed args object.
        ''' </summary>
        <BreakpointEventCategory("PurchaseRequisition")>
        Public Event AfterPurchaseRequisitionOpen As AfterPurchaseRequisitionOpenEventHandler
        Public Delegate Sub AfterPurchaseRequisitionOpenEventHandler(transaction As PurchaseRequisition, e As BreakpointOpenEventArgs)

        Public Sub OnAfterPurchaseRequisitionOpen(transaction As PurchaseRequisition, e As BreakpointOpenEventArgs)

            RaiseEvent AfterPurchaseRequisitionOpen(transaction, e)

        End Sub

#End Region

#End Region

#Region " Purchase Orders "


        ''' <summary>
        ''' Order hooks pass the PurchaseOrder itself and non-generic args, so none of them carries
        ''' line-level data the way the requisition grid events do.
        ''' </summary>
        <BreakpointEventCategory("PurchaseOrder")>
        Public Event AfterPurchaseOrderNew As AfterPurchaseOrderNewEventHandler
        Public Delegate Sub AfterPurchaseOrderNewEventHandler(transaction As PurchaseOrder, e As BreakpointEventArgs)

        Public Sub OnAfterPurchaseOrderNew(transaction As PurchaseOrder, e As BreakpointEventArgs)

            RaiseEvent AfterPurchaseOrderNew(transaction, e)

        End Sub

        <BreakpointEventCategory("PurchaseOrder")>
        Public Event AfterPurchaseOrderLoaded As AfterPurchaseOrderLoadedEventHandler
        Public Delegate Sub AfterPurchaseOrderLoadedEventHandler(transaction As PurchaseOrder, e As BreakpointEventArgs)

        Public Sub OnAfterPurchaseOrderLoaded(transaction As PurchaseOrder, e As BreakpointEventArgs)

            RaiseEvent AfterPurchaseOrderLoaded(transaction, e)

        End Sub

        ''' <summary>
        ''' Takes plain BreakpointEventArgs, so handlers only learn that the supplier changed and
        ''' must read the new value from the transaction.
        ''' </summary>
        <BreakpointEventCategory("PurchaseOrder")>
        Public Event PurchaseOrderSupplierChanged As PurchaseOrderSupplierChangedEventHandler
        Public Delegate Sub PurchaseOrderSupplierChangedEventHandler(transaction As PurchaseOrder, e As BreakpointEventArgs)

        Public Sub OnPurchaseOrderSupplierChanged(transaction As PurchaseOrder, e As BreakpointEventArgs)

            RaiseEvent PurchaseOrderSupplierChanged(transaction, e)

        End Sub

        ''' <summary>
        ''' Unlike the After events, it uses cancel args. Because RaiseEvent waits for every
        ''' handler, the caller can inspect the args after this returns and before it goes on to
        ''' save.
        ''' </summary>
        <BreakpointEventCategory("PurchaseOrder")>
        Public Event BeforePurchaseOrderSave As BeforePurchaseOrderSaveEventHandler
        Public Delegate Sub BeforePurchaseOrderSaveEventHandler(transaction As PurchaseOrder, e As BreakpointCancelEventArgs)

        Public Sub OnBeforePurchaseOrderSave(transaction As PurchaseOrder, e As BreakpointCancelEventArgs)

            RaiseEvent BeforePurchaseOrderSave(transaction, e)

        End Sub

        <BreakpointEventCategory("PurchaseOrder")>
        Public Event AfterPurchaseOrderSave As AfterPurchaseOrderSaveEventHandler
        Public Delegate Sub AfterPurchaseOrderSaveEventHandler(transaction As PurchaseOrder, e As BreakpointEventArgs)

        Public Sub OnAfterPurchaseOrderSave(transaction As PurchaseOrder, e As BreakpointEventArgs)

            RaiseEvent AfterPurchaseOrderSave(transaction, e)

        End Sub

        ''' <summary>
        ''' Follows the same before/after pattern as saving: cancel args here and plain args in the
        ''' matching After event below.
        ''' </summary>
        <BreakpointEventCategory("PurchaseOrder")>
        Public Event BeforePurchaseOrderProcess As BeforePurchaseOrderProcessEventHandler
        Public Delegate Sub BeforePurchaseOrderProcessEventHandler(transaction As PurchaseOrder, e As BreakpointCancelEventArgs)

        Public Sub OnBeforePurchaseOrderProcess(transaction As PurchaseOrder, e As BreakpointCancelEventArgs)

            RaiseEvent BeforePurchaseOrderProcess(transaction, e)

        End Sub

        <BreakpointEventCategory("PurchaseOrder")>
        Public Event AfterPurchaseOrderProcess As AfterPurchaseOrderProcessEventHandler
        Public Delegate Sub AfterPurchaseOrderProcessEventHandler(transaction As PurchaseOrder, e As BreakpointEventArgs)

        Public Sub OnAfterPurchaseOrderProcess(transaction As PurchaseOrder, e As BreakpointEventArgs)

            RaiseEvent AfterPurchaseOrderProcess(transaction, e)

        End Sub

        <BreakpointEventCategory("PurchaseOrder")>
        Public Event PurchaseOrderCustomRibbonButtonRegister As PurchaseOrderCustomRibbonButtonRegisterEventHandler

        ''' <summary>
        ''' Unlike every other hook here, it forwards an untyped sender instead of a transaction, so
        ''' handlers that need the order would have to cast sender themselves.
        ''' </summary>
        Public Sub OnPurchaseOrderCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)

            RaiseEvent PurchaseOrderCustomRibbonButtonRegister(sender, e)

        End Sub

#End Region

    End Class

End Namespace
