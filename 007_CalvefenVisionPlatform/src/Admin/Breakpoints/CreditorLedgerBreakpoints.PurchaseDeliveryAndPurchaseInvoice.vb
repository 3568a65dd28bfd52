Imports Calvefen.Vision.Platform.BackOffice.Framework
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports Calvefen.Vision.Platform.User.Security

Namespace Admin.Breakpoints

    Partial Public Class CreditorLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region "Integration Breakpoints"

        ''' <summary>
        ''' Event raised after a purchase delivery is processed for the first time as opening balance. 
        ''' </summary>
        ''' <param name="e">Arguments</param>        
        <BreakpointEventCategory("PurchaseDelivery")>
        Public Event AfterPurchaseDeliveryProcess As AfterPurchaseDeliveryProcessEventHandler
        Public Delegate Sub AfterPurchaseDeliveryProcessEventHandler(transaction As Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDelivery, e As BreakpointEventArgs)

        Public Sub OnAfterPurchaseDeliveryProcess(ByVal transaction As Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDelivery, ByVal e As BreakpointEventArgs)
            ' RaiseEvent does nothing when no add-on has subscribed, so no null check is needed
            ' here. Subscribed handlers run one after another on the calling thread before this
            ' method returns. An exception in one handler skips the remaining handlers and reaches
            ' the caller.
            RaiseEvent AfterPurchaseDeliveryProcess(transaction, e)
        End Sub

        ''' <summary>
        ''' Event raised when the custom ribbon button needs to be registered on the posting details form
        ''' </summary>
        ''' <param name="e">Event arguments</param>        
        <BreakpointEventCategory("PurchaseDelivery")>
        Public Event PurchaseDeliveryCustomRibbonButtonRegister As PurchaseDeliveryCustomRibbonButtonRegisterEventHandler

        ''' <summary>
        ''' Unlike the other raisers, this one passes an untyped sender rather than the delivery, so
        ''' handlers receive whatever object the caller supplies.
        ''' </summary>
        Public Sub OnPurchaseDeliveryCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent PurchaseDeliveryCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' Event raised when custom ribbon button on the posting details form is clicked
        ''' </summary>
        ''' <param name="e">Event arguments</param>        
        <BreakpointEventCategory("PurchaseDelivery")>
        Public Event PurchaseDeliveryCustomRibbonButtonClick As PurchaseDeliveryCustomRibbonButtonClickEventHandler
        Public Delegate Sub PurchaseDeliveryCustomRibbonButtonClickEventHandler(transaction As Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDelivery, e As BreakpointCustomRibbonButtonClickEventArgs)

        Public Sub OnPurchaseDeliveryCustomRibbonButtonClick(ByVal transaction As Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDelivery, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent PurchaseDeliveryCustomRibbonButtonClick(transaction, e)
        End Sub

        ''' <summary>
        ''' Event raised after cell value changed by user
        ''' </summary>
        ''' <param name="e">Event arguments</param>        
        <BreakpointEventCategory("PurchaseDelivery")>
        Public Event PurchaseDeliveryCellValueChanged As PurchaseDeliveryCellValueChangedEventHandler
        Public Delegate Sub PurchaseDeliveryCellValueChangedEventHandler(transaction As Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDelivery, e As BreakpointCellValueChangedEventArgs(Of Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDeliveryLine))

        Public Sub OnPurchaseDeliveryCellValueChanged(ByVal transaction As Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDelivery, ByVal e As BreakpointCellValueChangedEventArgs(Of Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDeliveryLine))
            RaiseEvent PurchaseDeliveryCellValueChanged(transaction, e)
        End Sub

        ''' <summary>
        ''' Event raised when the custom cell repository needs to be disabled on the posting details form
        ''' </summary>
        ''' <param name="e">Event arguments</param>        
        <BreakpointEventCategory("PurchaseDelivery")>
        Public Event PurchaseDeliveryDisableCustomCellRepository As PurchaseDeliveryDisableCustomCellRepositoryEventHandler
        Public Delegate Sub PurchaseDeliveryDisableCustomCellRepositoryEventHandler(transaction As Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDelivery, e As BreakpointCellRepositoryEventArgs(Of Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDeliveryLine))

        Public Sub OnPurchaseDeliveryDisableCustomCellRepository(ByVal transaction As Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDelivery, ByVal e As BreakpointCellRepositoryEventArgs(Of Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDeliveryLine))
            RaiseEvent PurchaseDeliveryDisableCustomCellRepository(transaction, e)
        End Sub

        ''' <summary>
        ''' Event raised when the custom cell repository needs to be used on the posting details form
        ''' </summary>
        ''' <param name="e">Event arguments</param>        
        <BreakpointEventCategory("PurchaseDelivery")>
        Public Event PurchaseDeliveryUseCustomCellRepository As PurchaseDeliveryUseCustomCellRepositoryEventHandler
        Public Delegate Sub PurchaseDeliveryUseCustomCellRepositoryEventHandler(transaction As Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDelivery, e As BreakpointCellRepositoryEventArgs(Of Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDeliveryLine))

        Public Sub OnPurchaseDeliveryUseCustomCellRepository(ByVal transaction As Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDelivery, ByVal e As BreakpointCellRepositoryEventArgs(Of Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDeliveryLine))
            ' This takes the same argument type as the disable event, so only which event fires
            ' tells a handler whether the custom repository is to be used or disabled.
            RaiseEvent PurchaseDeliveryUseCustomCellRepository(transaction, e)
        End Sub

        ''' <summary>
        ''' Event raised when the custom repository button on the posting details form is clicked
        ''' </summary>
        ''' <param name="e">Event arguments</param>        
        <BreakpointEventCategory("PurchaseDelivery")>
        Public Event PurchaseDeliveryUseCustomRepositoryButtonClick As PurchaseDeliveryUseCustomRepositoryButtonClickEventHandler
        Public Delegate Sub PurchaseDeliveryUseCustomRepositoryButtonClickEventHandler(transaction As Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDelivery, e As BreakpointCellRepositoryClickEventArgs(Of Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDeliveryLine))

        Public Sub OnPurchaseDeliveryUseCustomRepositoryButtonClick(ByVal transaction As Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDelivery, ByVal e As BreakpointCellRepositoryClickEventArgs(Of Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDeliveryLine))
            RaiseEvent PurchaseDeliveryUseCustomRepositoryButtonClick(transaction, e)
        End Sub

        ''' <summary>
        ''' Event raised after a purchase delivery is opened on the posting details form.
        ''' </summary>
        <BreakpointEventCategory("PurchaseDelivery")>
        Public Event AfterPurchaseDeliveryOpen As AfterPurchaseDeliveryOpenEventHandler
        Public Delegate Sub AfterPurchaseDeliveryOpenEventHandler(transaction As Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDelivery, e As BreakpointOpenEventArgs)

        Public Sub OnAfterPurchaseDeliveryOpen(ByVal transaction As Calvefen.Vision.Platform.Creditors.Transaction.PurchaseDelivery, ByVal e As BreakpointOpenEventArgs)
            RaiseEvent AfterPurchaseDeliveryOpen(transaction, e)
        End Sub

        ''' <summary>
        ''' Event raised after a new purchase delivery is added; see OnAfterPurchaseDeliveryAdd for
        ''' what is already set up when it fires.
        ''' </summary>
        <BreakpointEventCategory("PurchaseDelivery")>
        Public Event AfterPurchaseDeliveryAdd As AfterPurchaseDeliveryAddEventHandler
        Public Delegate Sub AfterPurchaseDeliveryAddEventHandler(transaction As PurchaseDelivery, e As BreakpointAddEventArgs)

        ''' <summary>
        ''' New purchase delivery object assigned to UI
        ''' </summary>        
        ''' <remarks>Triggered after new object assigned to bus UI wrapper and after NewTransaction is called.  
        ''' Opening balances and doc numbers in use are already initialised at this point.</remarks>
        Public Sub OnAfterPurchaseDeliveryAdd(ByVal transaction As PurchaseDelivery, e As BreakpointAddEventArgs)
            RaiseEvent AfterPurchaseDeliveryAdd(transaction, e)
        End Sub

        ''' <summary>
        ''' Event raised after a new transaction object is created.
        ''' </summary>
        <BreakpointEventCategory("PurchaseInvoice")>
        Public Event AfterPurchaseInvoiceNew As AfterPurchaseInvoiceNewEventHandler
        Public Delegate Sub AfterPurchaseInvoiceNewEventHandler(transaction As PurchaseInvoice, e As BreakpointEventArgs)

        ''' <summary>
        ''' Only fires for newly created invoices; a handler that must also act on existing invoices
        ''' has to subscribe to AfterPurchaseInvoiceLoaded as well.
        ''' </summary>
        Public Sub OnAfterPurchaseInvoiceNew(ByVal transaction As PurchaseInvoice, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterPurchaseInvoiceNew(transaction, e)
        End Sub

        ''' <summary>
        ''' Event raised after transaction object is loaded.
        ''' </summary>
        <BreakpointEventCategory("PurchaseInvoice")>
        Public Event AfterPurchaseInvoiceLoaded As AfterPurchaseInvoiceLoadedEventHandler
        Public Delegate Sub AfterPurchaseInvoiceLoadedEventHandler(transaction As PurchaseInvoice, e As BreakpointEventArgs)

        Public Sub OnAfterPurchaseInvoiceLoaded(ByVal transaction As PurchaseInvoice, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterPurchaseInvoiceLoaded(transaction, e)
        End Sub

        ''' <summary>
        ''' Event raised after purchase invoice supplier changed. 
        ''' </summary>
        ''' <param name="e">Event arguments</param>        
        <BreakpointEventCategory("PurchaseInvoice")>
        Public Event PurchaseInvoiceSupplierChanged As PurchaseInvoiceSupplierChangedEventHandler
        Public Delegate Sub PurchaseInvoiceSupplierChangedEventHandler(transaction As PurchaseInvoice, e As BreakpointEventArgs)

        Public Sub OnPurchaseInvoiceSupplierChanged(ByVal transaction As PurchaseInvoice, ByVal e As BreakpointEventArgs)
            ' New, Loaded and this event all pass BreakpointEventArgs, so a handler shared between
            ' them cannot tell from the argument type which one fired.
            RaiseEvent PurchaseInvoiceSupplierChanged(transaction, e)
        End Sub

#End Region


    End Class

End Namespace
