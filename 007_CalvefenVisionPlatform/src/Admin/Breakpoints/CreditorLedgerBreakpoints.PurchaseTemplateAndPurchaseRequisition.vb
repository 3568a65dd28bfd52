Namespace Admin.Breakpoints
Partial Public Class CreditorLedgerBreakpoints
    Inherits BreakpointModuleBase

    ''' <summary>
    ''' Raised after a purchase order template has been saved.
    ''' </summary>
    ''' <param name="template">The purchase template.</param>
    ''' <param name="e">The breakpoint event args.</param>
    <BreakpointEventCategory("PurchaseTemplate")>
    Public Event AfterPurchaseTemplateSave As AfterPurchaseTemplateSaveEventHandler
    Public Sub OnAfterPurchaseTemplateSave(template As Creditors.PurchaseTemplate, e As BreakpointEventArgs)
        ' With no subscribers RaiseEvent does nothing, so no null check is needed. Handlers run
        ' synchronously on the caller's thread in subscription order. An exception from one
        ' handler skips the remaining handlers and propagates to the caller. This holds for every
        ' On method in this class.
        RaiseEvent AfterPurchaseTemplateSave(template, e)
    End Sub

    ''' <summary>
    ''' Raised after the supplier of the template has been changed.
    ''' </summary>
    ''' <param name="template">The purchase template.</param>
    ''' <param name="e">The breakpoint event args.</param>
    <BreakpointEventCategory("PurchaseTemplate")>
    Public Event PurchaseTemplateSupplierChanged As PurchaseTemplateSupplierChangedEventHandler
    Public Sub OnPurchaseTemplateSupplierChanged(template As Creditors.PurchaseTemplate, e As BreakpointEventArgs)
        RaiseEvent PurchaseTemplateSupplierChanged(template, e)
    End Sub

    ''' <summary>
    ''' Raised when a custom ribbon button is registered to the ribbon.
    ''' </summary>
    ''' <param name="sender">The ribbon calling the event.</param>
    ''' <param name="e">The breakpoint ribbon args.</param>
    <BreakpointEventCategory("PurchaseTemplate")>
    Public Event PurchaseTemplateCustomRibbonButtonRegister As PurchaseTemplateCustomRibbonButtonRegisterEventHandler
    Public Sub OnPurchaseTemplateCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
        ' Handlers receive the ribbon as sender, not a template. Only sender and e reach them, so
        ' a handler that needs the template cannot get it through this event.
        RaiseEvent PurchaseTemplateCustomRibbonButtonRegister(sender, e)
    End Sub

    ''' <summary>
    ''' Raised after a custom ribbon button has been clicked on the ribbon.
    ''' </summary>
    ''' <param name="template">The purchase template.</param>
    ''' <param name="e">The breakpoint custom ribbon button click event args.</param>
    <BreakpointEventCategory("PurchaseTemplate")>
    Public Event PurchaseTemplateCustomRibbonButtonClick As PurchaseTemplateCustomRibbonButtonClickEventHandler
    Public Sub OnPurchaseTemplateCustomRibbonButtonClick(template As Creditors.PurchaseTemplate, e As BreakpointCustomRibbonButtonClickEventArgs)
        ' Unlike registration, click handlers receive the template itself, so they can act on the
        ' open document.
        RaiseEvent PurchaseTemplateCustomRibbonButtonClick(template, e)
    End Sub

    ''' <summary>
    ''' Raised after a new purchase requisition has been created (before screen shows).
    ''' </summary>
    ''' <param name="transaction">The purchase requisition.</param>
    ''' <param name="e">The breakpoint args.</param>
    <BreakpointEventCategory("PurchaseRequisition")>
    Public Event AfterPurchaseRequisitionNew As AfterPurchaseRequisitionNewEventHandler
    Public Delegate Sub AfterPurchaseRequisitionNewEventHandler(transaction As Creditors.Transaction.PurchaseRequisition, e As BreakpointEventArgs)
    Public Sub OnAfterPurchaseRequisitionNew(transaction As Creditors.Transaction.PurchaseRequisition, e As BreakpointEventArgs)
        RaiseEvent AfterPurchaseRequisitionNew(transaction, e)
    End Sub

    ''' <summary>
    ''' Raised after a purchase requisition has been loaded (before screen shows).
    ''' </summary>
    ''' <param name="transaction">The purchase requisition.</param>
    ''' <param name="e">The breakpoint args.</param>
    <BreakpointEventCategory("PurchaseRequisition")>
    Public Event AfterPurchaseRequisitionLoaded As AfterPurchaseRequisitionLoadedEventHandler
    Public Delegate Sub AfterPurchaseRequisitionLoadedEventHandler(transaction As Creditors.Transaction.PurchaseRequisition, e As BreakpointEventArgs)
    Public Sub OnAfterPurchaseRequisitionLoaded(transaction As Creditors.Transaction.PurchaseRequisition, e As BreakpointEventArgs)
        RaiseEvent AfterPurchaseRequisitionLoaded(transaction, e)
    End Sub

    ''' <summary>
    ''' Raised before a purchase requisition is saved.
    ''' </summary>
    ''' <param name="transaction">The purchase requisition.</param>
    ''' <param name="e">The breakpoint args.</param>
    <BreakpointEventCategory("PurchaseRequisition")>
    Public Event BeforePurchaseRequisitionSave As BeforePurchaseRequisitionSaveEventHandler
    Public Delegate Sub BeforePurchaseRequisitionSaveEventHandler(transaction As Creditors.Transaction.PurchaseRequisition, e As BreakpointCancelEventArgs)
    Public Sub OnBeforePurchaseRequisitionSave(transaction As Creditors.Transaction.PurchaseRequisition, e As BreakpointCancelEventArgs)
        ' RaiseEvent returns only after every handler has run, and all handlers share this one e.
        ' Nothing here reads e, so a handler's cancel request takes effect only if the caller
        ' checks e once this returns and then skips the save.
        RaiseEvent BeforePurchaseRequisitionSave(transaction, e)
    End Sub

    ''' <summary>
    ''' Raised after a purchase requisition has been saved.
    ''' </summary>
    ''' <param name="transaction">The purchase requisition.</param>
    ''' <param name="e">The breakpoint args.</param>
    <BreakpointEventCategory("PurchaseRequisition")>
    Public Event AfterPurchaseRequisitionSave As AfterPurchaseRequisitionSaveEventHandler
    Public Delegate Sub AfterPurchaseRequisitionSaveEventHandler(transaction As Creditors.Transaction.PurchaseRequisition, e As BreakpointEventArgs)
    Public Sub OnAfterPurchaseRequisitionSave(transaction As Creditors.Transaction.PurchaseRequisition, e As BreakpointEventArgs)
        ' This pairs with BeforePurchaseRequisitionSave. Whether it fires after a cancelled save
        ' depends on the caller, not on this method.
        RaiseEvent AfterPurchaseRequisitionSave(transaction, e)
    End Sub

    ''' <summary>
    ''' Raised before a purchase requisition is processed (i.e. purchase order requisition is converted
    ''' to a purchase order).
    ''' </summary>
    ''' <param name="transaction">The purchase requisition.</param>
    ''' <param name="e">The breakpoint args.</param>
    <BreakpointEventCategory("PurchaseRequisition")>
    Public Event BeforePurchaseRequisitionProcess As BeforePurchaseRequisitionProcessEventHandler
    Public Delegate Sub BeforePurchaseRequisitionProcessEventHandler(transaction As Creditors.Transaction.PurchaseRequisition, e As BreakpointCancelEventArgs)
    Public Sub OnBeforePurchaseRequisitionProcess(transaction As Creditors.Transaction.PurchaseRequisition, e As BreakpointCancelEventArgs)
        ' Same contract as the save check: the caller must check e after this returns and hold
        ' back the conversion to a purchase order. This method itself never stops it.
        RaiseEvent BeforePurchaseRequisitionProcess(transaction, e)
    End Sub

    ''' <summary>
    ''' Raised after a purchase requisition is processed (i.e. purchase order requisition is converted
    ''' to a purchase order).
    ''' </summary>
    ''' <param name="transaction">The purchase requisition.</param>
    ''' <param name="e">The breakpoint args.</param>
    <BreakpointEventCategory("PurchaseRequisition")>
    Public Event AfterPurchaseRequisitionProcess As AfterPurchaseRequisitionProcessEventHandler
    Public Delegate Sub AfterPurchaseRequisitionProcessEventHandler(transaction As Creditors.Transaction.PurchaseRequisition, e As BreakpointEventArgs)
    Public Sub OnAfterPurchaseRequisitionProcess(transaction As Creditors.Transaction.PurchaseRequisition, e As BreakpointEventArgs)
        ' This takes plain BreakpointEventArgs rather than the cancel args used before processing.
        ' Handlers therefore run after the conversion and have no cancel argument to set.
        RaiseEvent AfterPurchaseRequisitionProcess(transaction, e)
    End Sub

    ''' <summary>
    ''' Raised after the supplier of the requisition has been changed.
    ''' </summary>
    ''' <param name="transaction">The purchase requisition.</param>
    ''' <param name="e">The breakpoint event args.</param>
    <BreakpointEventCategory("PurchaseRequisition")>
    Public Event PurchaseRequisitionSupplierChanged As PurchaseRequisitionSupplierChangedEventHandler
    Public Delegate Sub PurchaseRequisitionSupplierChangedEventHandler(transaction As Creditors.Transaction.PurchaseRequisition, e As BreakpointEventArgs)
    Public Sub OnPurchaseRequisitionSupplierChanged(transaction As Creditors.Transaction.PurchaseRequisition, e As BreakpointEventArgs)
        RaiseEvent PurchaseRequisitionSupplierChanged(transaction, e)
    End Sub

    ''' <summary>
    ''' Raised when a custom ribbon button is registered to the ribbon.
    ''' </summary>
    ''' <param name="sender">The ribbon calling the event.</param>
    ''' <param name="e">The breakpoint ribbon args.</param>
    <BreakpointEventCategory("PurchaseRequisition")>
    Public Event PurchaseRequisitionCustomRibbonButtonRegister As PurchaseRequisitionCustomRibbonButtonRegisterEventHandler
    Public Sub OnPurchaseRequisitionCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
        ' As with the template ribbon, only the ribbon and e are passed here, not the requisition.
        RaiseEvent PurchaseRequisitionCustomRibbonButtonRegister(sender, e)
    End Sub

    ''' <summary>
    ''' Raised after a custom ribbon button has been clicked on the ribbon.
    ''' </summary>
    ''' <param name="transaction">The purchase requisition</param>
    ''' <param name="e">The breakpoint custom ribbon button click event args.</param>
    <BreakpointEventCategory("PurchaseRequisition")>
    Public Event PurchaseRequisitionCustomRibbonButtonClick As PurchaseRequisitionCustomRibbonButtonClickEventHandler
    Public Delegate Sub PurchaseRequisitionCustomRibbonButtonClickEventHandler(transaction As Creditors.Transaction.PurchaseRequisition, e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Sub OnPurchaseRequisitionCustomRibbonButtonClick(transaction As Creditors.Transaction.PurchaseRequisition, e As BreakpointCustomRibbonButtonClickEventArgs)
        ' Click handlers receive the requisition itself, unlike the register event above.
        RaiseEvent PurchaseRequisitionCustomRibbonButtonClick(transaction, e)
    End Sub

End Class
End Namespace
