' Exposes customer journal breakpoints as public events so outside handlers can run at each stage
' of a journal's life: loaded, opened, added, before and after save, before and after process, and
' custom ribbon button register and click. The part of the class shown first declares public
' delegate signatures for customer, sales template and sales document hooks. Each event has a
' matching On method that host code calls to raise it. Every handler runs synchronously on the
' caller's thread and receives the same event args object.
Namespace Admin.Breakpoints
Partial Public Class DebtorLedgerBreakpoints
    Inherits BreakpointModuleBase

    ''' <summary>
    ''' The customer and sales template delegates take the business object first and a breakpoint
    ''' args object second. The events that use them can then follow the same calling convention as
    ''' the journal events below.
    ''' </summary>
    Public Delegate Sub AfterCustomerLoadedEventHandler(customer As Debtors.Customer, e As BreakpointEventArgs)
    Public Delegate Sub AfterCustomerNewEventHandler(customer As Debtors.Customer, e As BreakpointEventArgs)
    Public Delegate Sub AfterCustomerSaveEventHandler(customer As Debtors.Customer, e As BreakpointEventArgs)
    Public Delegate Sub AfterSalesTemplateLoadedEventHandler(template As Debtors.SalesTemplate, e As BreakpointEventArgs)
    Public Delegate Sub AfterSalesTemplateNewEventHandler(template As Debtors.SalesTemplate, e As BreakpointEventArgs)
    Public Delegate Sub AfterSalesTemplateSaveEventHandler(template As Debtors.SalesTemplate, e As BreakpointEventArgs)
    ''' <summary>
    ''' The two Before...Save signatures take BreakpointCancelEventArgs instead of
    ''' BreakpointEventArgs. Their handlers receive a cancel-capable args object, and the raising
    ''' code can read it after every handler has returned.
    ''' </summary>
    Public Delegate Sub BeforeCustomerSaveEventHandler(customer As Debtors.Customer, e As BreakpointCancelEventArgs)
    Public Delegate Sub BeforeSalesTemplateSaveEventHandler(template As Debtors.SalesTemplate, e As BreakpointCancelEventArgs)
    Public Delegate Sub CustomerCustomRibbonButtonClickEventHandler(customer As Debtors.Customer, e As BreakpointCustomRibbonButtonClickEventArgs)
    ''' <summary>
    ''' The ribbon button register delegates pass the sender as Object instead of a business object.
    ''' Registration therefore does not depend on a loaded customer, template or document.
    ''' </summary>
    Public Delegate Sub CustomerCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub CustomerEnquiryCustomRibbonButtonClickEventHandler(customer As Debtors.Enquiry.Customer, e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Delegate Sub CustomerEnquiryCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub CustomerJournalCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub PeriodicBillCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub QuickReceiptCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub SalesCreditCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub SalesDeliveryCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub SalesInvoiceCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub SalesOrderCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub SalesPickCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub SalesQuoteCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub SalesReturnCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub SalesTemplateCustomerChangedEventHandler(template As Debtors.SalesTemplate, e As BreakpointEventArgs)
    Public Delegate Sub SalesTemplateCustomRibbonButtonClickEventHandler(transaction As Debtors.SalesTemplate, e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Delegate Sub SalesTemplateCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)

#Region " Customer Journal "

    ''' <summary>
    ''' Every event in this region carries the same "CustomerJournal" category string. An event
    ''' added here needs the attribute too, or it will not be grouped with its siblings.
    ''' </summary>
    <BreakpointEventCategory("CustomerJournal")> _
    Public Event AfterCustomerJournalLoaded(transaction As Debtors.Transaction.CustomerJournal, e As BreakpointEventArgs)
    ''' <summary>
    ''' VB does nothing when RaiseEvent runs with no handlers attached, so callers need no null
    ''' check. If a handler throws, the exception reaches this caller and any later handlers are
    ''' skipped.
    ''' </summary>
    Public Sub OnAfterCustomerJournalLoaded(transaction As Debtors.Transaction.CustomerJournal, e As BreakpointEventArgs)
        RaiseEvent AfterCustomerJournalLoaded(transaction, e)
    End Sub

    <BreakpointEventCategory("CustomerJournal")> _
    Public Event BeforeCustomerJournalSave(transaction As Debtors.Transaction.CustomerJournal, e As BreakpointCancelEventArgs)
    ''' <summary>
    ''' The args object passed here is the one every handler sees. A caller that gives its own
    ''' BreakpointCancelEventArgs can inspect it once this method returns and decide whether to go
    ''' on with the save.
    ''' </summary>
    Public Sub OnBeforeCustomerJournalSave(transaction As Debtors.Transaction.CustomerJournal, e As BreakpointCancelEventArgs)
        RaiseEvent BeforeCustomerJournalSave(transaction, e)
    End Sub

    <BreakpointEventCategory("CustomerJournal")> _
    Public Event AfterCustomerJournalSave(transaction As Debtors.Transaction.CustomerJournal, e As BreakpointEventArgs)
    Public Sub OnAfterCustomerJournalSave(transaction As Debtors.Transaction.CustomerJournal, e As BreakpointEventArgs)
        RaiseEvent AfterCustomerJournalSave(transaction, e)
    End Sub

    <BreakpointEventCategory("CustomerJournal")> _
    Public Event BeforeCustomerJournalProcess(transaction As Debtors.Transaction.CustomerJournal, e As BreakpointCancelEventArgs)
    ''' <summary>
    ''' Works like the before-save hook, but it is raised ahead of processing instead of saving, so
    ''' the caller can check the shared cancel args after all handlers run.
    ''' </summary>
    Public Sub OnBeforeCustomerJournalProcess(transaction As Debtors.Transaction.CustomerJournal, e As BreakpointCancelEventArgs)
        RaiseEvent BeforeCustomerJournalProcess(transaction, e)
    End Sub

    <BreakpointEventCategory("CustomerJournal")> _
    Public Event AfterCustomerJournalProcess(transaction As Debtors.Transaction.CustomerJournal, e As BreakpointEventArgs)
    Public Sub OnAfterCustomerJournalProcess(transaction As Debtors.Transaction.CustomerJournal, e As BreakpointEventArgs)
        RaiseEvent AfterCustomerJournalProcess(transaction, e)
    End Sub

    ''' <summary>
    ''' Unlike its siblings, this event is typed with the explicit delegate declared above instead
    ''' of an inline parameter list. Handlers must match
    ''' CustomerJournalCustomRibbonButtonRegisterEventHandler exactly.
    ''' </summary>
    <BreakpointEventCategory("CustomerJournal")> _
    Public Event CustomerJournalCustomRibbonButtonRegister As CustomerJournalCustomRibbonButtonRegisterEventHandler
    Public Sub OnCustomerJournalCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
        RaiseEvent CustomerJournalCustomRibbonButtonRegister(sender, e)
    End Sub

    ''' <summary>
    ''' VB's implicit line continuation lets this attribute go without the trailing underscore the
    ''' other attributes use, and it still applies to the next event.
    ''' </summary>
    <BreakpointEventCategory("CustomerJournal")>
    Public Event CustomerJournalCustomRibbonButtonClick(transaction As Debtors.Transaction.CustomerJournal, e As BreakpointCustomRibbonButtonClickEventArgs)
    ''' <summary>
    ''' Handlers receive the journal the button belongs to, together with the click args produced by
    ''' the ribbon.
    ''' </summary>
    Public Sub OnCustomerJournalCustomRibbonButtonClick(transaction As Debtors.Transaction.CustomerJournal, e As BreakpointCustomRibbonButtonClickEventArgs)
        RaiseEvent CustomerJournalCustomRibbonButtonClick(transaction, e)
    End Sub

    ''' <summary>
    ''' Open and add each have their own args type, BreakpointOpenEventArgs and
    ''' BreakpointAddEventArgs. Handlers for these two stages therefore get a different payload from
    ''' the loaded and save hooks.
    ''' </summary>
    <BreakpointEventCategory("CustomerJournal")> _
    Public Event AfterCustomerJournalOpen(transaction As Debtors.Transaction.CustomerJournal, e As BreakpointOpenEventArgs)
    Public Sub OnAfterCustomerJournalOpen(transaction As Debtors.Transaction.CustomerJournal, e As BreakpointOpenEventArgs)
        RaiseEvent AfterCustomerJournalOpen(transaction, e)
    End Sub

    ''' <summary>
    ''' For an inline event declaration such as this one, VB creates a nested delegate named
    ''' AfterCustomerJournalAddEventHandler. Handlers attached with AddHandler must match that
    ''' signature.
    ''' </summary>
    <BreakpointEventCategory("CustomerJournal")> _
    Public Event AfterCustomerJournalAdd(transaction As Debtors.Transaction.CustomerJournal, e As BreakpointAddEventArgs)
    Public Sub OnAfterCustomerJournalAdd(transaction As Debtors.Transaction.CustomerJournal, e As BreakpointAddEventArgs)
        RaiseEvent AfterCustomerJournalAdd(transaction, e)
    End Sub

#End Region

End Class
End Namespace
