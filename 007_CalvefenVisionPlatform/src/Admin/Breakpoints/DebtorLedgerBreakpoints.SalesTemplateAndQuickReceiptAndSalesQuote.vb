Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Debtors.Transaction
Namespace Admin.Breakpoints
    'Contained are all events which can fire from the DRLG or DRTR modules.
    'You may specify an event name which begins with "Before" to create a cancelable event.
    ' The related Cancel flag will be available to your implementation as part of the e As BreakpointCancelEventArgs event arguments.
    'Any other event name will raise a notitifcation. As such, the related event arguments will Not specify a Cancel flag.
    Partial Public Class DebtorLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region "Sales Template"

        ''' <summary>
        ''' This breakpoint is called before a custom button is added to the VB-API ribbon.
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        <BreakpointEventCategory("SalesTemplate")>
        Public Event SalesTemplateCustomRibbonButtonRegister As SalesTemplateCustomRibbonButtonRegisterEventHandler
        ''' <summary>
        ''' sender is typed Object and passed through unchanged, so handlers get no type guarantee
        ''' from this signature. The click event, by contrast, receives the SalesTemplate itself.
        ''' </summary>
        Public Sub OnSalesTemplateCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent SalesTemplateCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' This breakpoint is called as part Of the VB-API ribbon marshaling
        ''' </summary>
        ''' <param name="transaction">The current data context</param>
        ''' <param name="e">The event arguments, including the button id, title of the clicked button and the cancel flag to reveal the default user interface</param>
        ''' <remarks></remarks>
        <BreakpointEventCategory("SalesTemplate")>
        Public Event SalesTemplateCustomRibbonButtonClick As SalesTemplateCustomRibbonButtonClickEventHandler
        ''' <summary>
        ''' Handlers receive the same SalesTemplate reference the caller holds, so changes made here
        ''' are visible to the caller afterwards.
        ''' </summary>
        Public Sub OnSalesTemplateCustomRibbonButtonClick(transaction As SalesTemplate, e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent SalesTemplateCustomRibbonButtonClick(transaction, e)
        End Sub


#End Region

#Region "QuickReceipt"

        ''' <summary>
        ''' This breakpoint is called when a Quick Reciept DTO is created.
        ''' </summary>
        ''' <param name="transaction">The Quick Receipt DTO created</param>
        ''' <param name="e">The event arguments</param>
        ''' <remarks></remarks>
        <BreakpointEventCategory("QuickReceipt")>
        Public Event AfterQuickReceiptNew(transaction As Transaction.QuickReceipt, e As BreakpointEventArgs)
        ''' <summary>
        ''' This notification fires after creation, and its arguments carry no Cancel flag. Handlers
        ''' can only adjust the new QuickReceipt, not prevent it.
        ''' </summary>
        Public Sub OnAfterQuickReceiptNew(transaction As Transaction.QuickReceipt, e As BreakpointEventArgs)
            RaiseEvent AfterQuickReceiptNew(transaction, e)
        End Sub

        ''' <summary>
        ''' This breakpoing is called when a the Customer value updated (only then the value was actually modified)
        ''' </summary>
        ''' <param name="transaction">The Quick Receipt DTO that has been updated</param>
        ''' <param name="e">The event arguments</param>
        ''' <remarks></remarks>
        <BreakpointEventCategory("QuickReceipt")>
        Public Event QuickReceiptCustomerChanged(transaction As Transaction.QuickReceipt, e As BreakpointEventArgs)
        ''' <summary>
        ''' This is a notification with no Cancel flag, so handlers cannot reject the customer
        ''' change.
        ''' </summary>
        Public Sub OnQuickReceiptCustomerChanged(transaction As Transaction.QuickReceipt, e As BreakpointEventArgs)
            RaiseEvent QuickReceiptCustomerChanged(transaction, e)
        End Sub

        ''' <summary>
        ''' This breakpoint is called before a Quick Receipt DTO is processed
        ''' </summary>
        ''' <param name="transaction">The Quick Receipt DTO to be processed</param>
        ''' <param name="e">The event arguments</param>
        ''' <remarks></remarks>
        <BreakpointEventCategory("QuickReceipt")>
        Public Event BeforeQuickReceiptProcess(transaction As Transaction.QuickReceipt, e As BreakpointCancelEventArgs)
        ''' <summary>
        ''' This event can be cancelled because its name begins with "Before". A handler that throws
        ''' stops the handlers after it from running, and the exception reaches the caller of this
        ''' method.
        ''' </summary>
        Public Sub OnBeforeQuickReceiptProcess(transaction As Transaction.QuickReceipt, e As BreakpointCancelEventArgs)
            ' RaiseEvent runs each subscribed handler in turn on this thread, so e.Cancel is only
            ' final once this method returns. With no subscribers nothing runs and e comes back as
            ' it was passed in.
            RaiseEvent BeforeQuickReceiptProcess(transaction, e)
        End Sub

        ''' <summary>
        ''' This breakpoint is called after a Quick Receipt DTO is processed.
        ''' </summary>
        ''' <param name="transaction">The Quick Receipt DTO that was processed</param>
        ''' <param name="e">The event arguments</param>
        ''' <remarks></remarks>
        <BreakpointEventCategory("QuickReceipt")>
        Public Event AfterQuickReceiptProcess(transaction As Transaction.QuickReceipt, e As BreakpointEventArgs)
        ''' <summary>
        ''' This is a notification only. BreakpointEventArgs has no Cancel flag, so handlers cannot
        ''' undo or stop the processing from here.
        ''' </summary>
        Public Sub OnAfterQuickReceiptProcess(transaction As Transaction.QuickReceipt, e As BreakpointEventArgs)
            RaiseEvent AfterQuickReceiptProcess(transaction, e)
        End Sub

        ''' <summary>
        ''' This breakpoint is called before a custom button is added to the VB-API ribbon.
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        <BreakpointEventCategory("QuickReceipt")>
        Public Event QuickReceiptCustomRibbonButtonRegister As QuickReceiptCustomRibbonButtonRegisterEventHandler
        ''' <summary>
        ''' As with the sales template hook, sender is passed through untyped. Buttons registered
        ''' here surface later through QuickReceiptCustomRibbonButtonClick.
        ''' </summary>
        Public Sub OnQuickReceiptCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent QuickReceiptCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' This breakpoint is called as part Of the VB-API ribbon marshaling
        ''' </summary>
        ''' <param name="transaction">The current data context</param>
        ''' <param name="e">The event arguments, including the button id, title of the clicked button and the cancel flag to reveal the default user interface</param>
        ''' <remarks></remarks>
        <BreakpointEventCategory("QuickReceipt")>
        Public Event QuickReceiptCustomRibbonButtonClick(transaction As Transaction.QuickReceipt, e As BreakpointCustomRibbonButtonClickEventArgs)
        ''' <summary>
        ''' Handlers receive the same QuickReceipt reference the caller holds. The click arguments
        ''' carry the button id, so one handler can serve several registered buttons.
        ''' </summary>
        Public Sub OnQuickReceiptCustomRibbonButtonClick(transaction As Transaction.QuickReceipt, e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent QuickReceiptCustomRibbonButtonClick(transaction, e)
        End Sub

        ''' <summary>
        ''' This breakpoint Is called after an existing Quick Receipt DTO is unpacked from cache.
        ''' </summary>
        ''' <param name="transaction">The Quick Receipt DTO that was unpacked</param>
        ''' <param name="e">The event arguments</param>
        ''' <remarks></remarks>
        <BreakpointEventCategory("QuickReceipt")>
        Public Event AfterQuickReceiptOpen(transaction As Transaction.QuickReceipt, e As BreakpointOpenEventArgs)
        ''' <summary>
        ''' The spelling of this method's name differs from the event it raises. Callers bind to
        ''' this spelling, so renaming it breaks them.
        ''' </summary>
        Public Sub OnAfterQuickRecieptOpen(transaction As Transaction.QuickReceipt, e As BreakpointOpenEventArgs)
            RaiseEvent AfterQuickReceiptOpen(transaction, e)
        End Sub

#End Region

#Region "SalesQuote"

        ''' <summary>
        ''' This breakpoint is called when a Sales Quote DTO is created.
        ''' </summary>
        ''' <param name="transaction">The Sales Quote DTO created</param>
        ''' <param name="e">The event arguments</param>
        ''' <remarks></remarks>
        <BreakpointEventCategory("SalesQuote")>
        Public Event AfterSalesQuoteNew(transaction As Transaction.SalesQuote, e As BreakpointEventArgs)
        ''' <summary>
        ''' This fires for a newly created quote. Loading an existing document raises
        ''' AfterSalesQuoteLoaded through its own method, so handlers needing both cases must
        ''' subscribe to both.
        ''' </summary>
        Public Sub OnAfterSalesQuoteNew(transaction As Transaction.SalesQuote, e As BreakpointEventArgs)
            RaiseEvent AfterSalesQuoteNew(transaction, e)
        End Sub

        ''' <summary>
        ''' This breakpoint is called when a Sales Quote DTO is created and the existing document is loaded.
        ''' </summary>
        ''' <param name="transaction">The Sales Quote DTO created</param>
        ''' <param name="e">The event arguments</param>
        ''' <remarks></remarks>
        <BreakpointEventCategory("SalesQuote")>
        Public Event AfterSalesQuoteLoaded(transaction As Transaction.SalesQuote, e As BreakpointEventArgs)
        Public Sub OnAfterSalesQuoteLoaded(transaction As Transaction.SalesQuote, e As BreakpointEventArgs)
            RaiseEvent AfterSalesQuoteLoaded(transaction, e)
        End Sub

        ''' <summary>
        ''' This breakpoing is called when a the Customer value updated (only then the value was actually modified)
        ''' </summary>
        ''' <param name="transaction">The Sales Quote DTO that has been updated</param>
        ''' <param name="e">The event arguments</param>
        ''' <remarks></remarks>
        <BreakpointEventCategory("SalesQuote")>
        Public Event SalesQuoteCustomerChanged(transaction As Transaction.SalesQuote, e As BreakpointEventArgs)
        Public Sub OnSalesQuoteCustomerChanged(transaction As Transaction.SalesQuote, e As BreakpointEventArgs)
            RaiseEvent SalesQuoteCustomerChanged(transaction, e)
        End Sub

        ''' <summary>
        ''' This breakpoint is called before a Sales Quote DTO Is saved.
        ''' </summary>
        ''' <param name="transaction">The Sales Quote DTO to be saved</param>
        ''' <param name="e">The event arguments</param>
        ''' <remarks></remarks>
        <BreakpointEventCategory("SalesQuote")>
        Public Event BeforeSalesQuoteSave(transaction As Transaction.SalesQuote, e As BreakpointCancelEventArgs)
        ''' <summary>
        ''' This event can also be cancelled because of its "Before" prefix. The caller must read
        ''' e.Cancel after this returns to decide whether the save goes ahead.
        ''' </summary>
        Public Sub OnBeforeSalesQuoteSave(transaction As Transaction.SalesQuote, e As BreakpointCancelEventArgs)
            RaiseEvent BeforeSalesQuoteSave(transaction, e)
        End Sub

        ''' <summary>
        ''' This breakpoint Is called after a Sales Quote DTO Is saved.
        ''' </summary>
        ''' <param name="transaction">The Sales Quote DTO that was saved</param>
        ''' <param name="e">The event arguments</param>
        ''' <remarks></remarks>
        <BreakpointEventCategory("SalesQuote")>
        Public Event AfterSalesQuoteSave(transaction As Transaction.SalesQuote, e As BreakpointEventArgs)

#End Region

    End Class
End Namespace
