' Exposes sales order and sales delivery hook points as public events, each paired with an On
' method that raises it, so host code calls the On method at a given stage and every subscribed
' handler receives the transaction and an arguments object. Each event carries a
' BreakpointEventCategory string, and the ribbon and grid events under the screen heading use
' SalesDelivery, the same string as the document events. Before hooks take cancel-style arguments,
' while After and change hooks take plain, open or add arguments. The class is partial, so this
' file only adds these members to it.
Option Strict On
Option Explicit On

Imports Calvefen.Vision.Platform.Debtors.Transaction

Namespace Admin.Breakpoints

    Partial Public Class DebtorLedgerBreakpoints
        Inherits BreakpointModuleBase


        'SalesOrder Breakpoints

        <BreakpointEventCategory("SalesOrder")> _
        Public Event AfterSalesOrderOpen As AfterSalesOrderOpenEventHandler
        ''' <summary>
        ''' Subscribers must accept a SalesOrder plus open-specific arguments, unlike the delivery
        ''' hooks below, which mostly take the base arguments type.
        ''' </summary>
        Public Delegate Sub AfterSalesOrderOpenEventHandler(transaction As SalesOrder, e As BreakpointOpenEventArgs)
        Public Sub OnAfterSalesOrderOpen(ByVal transaction As SalesOrder, ByVal e As BreakpointOpenEventArgs)
            ' RaiseEvent does nothing when no handler is attached; otherwise handlers run
            ' synchronously in subscription order, and any exception one throws reaches whoever
            ' called this method.
            RaiseEvent AfterSalesOrderOpen(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesOrder")> _
        Public Event AfterSalesOrderAdd As AfterSalesOrderAddEventHandler
        ''' <summary>
        ''' The add hook takes its own BreakpointAddEventArgs type rather than the open arguments
        ''' used just above.
        ''' </summary>
        Public Delegate Sub AfterSalesOrderAddEventHandler(transaction As SalesOrder, e As BreakpointAddEventArgs)
        Public Sub OnAfterSalesOrderAdd(ByVal transaction As SalesOrder, ByVal e As BreakpointAddEventArgs)
            RaiseEvent AfterSalesOrderAdd(transaction, e)
        End Sub


        'SalesDelivery Breakpoints

        <BreakpointEventCategory("SalesDelivery")> _
        Public Event AfterSalesDeliveryNew As AfterSalesDeliveryNewEventHandler
        ''' <summary>
        ''' Delivery hooks are typed to SalesDelivery, so a handler written for the SalesOrder
        ''' events cannot be attached here.
        ''' </summary>
        Public Delegate Sub AfterSalesDeliveryNewEventHandler(transaction As SalesDelivery, e As BreakpointEventArgs)
        Public Sub OnAfterSalesDeliveryNew(ByVal transaction As SalesDelivery, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterSalesDeliveryNew(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesDelivery")> _
        Public Event AfterSalesDeliveryLoaded As AfterSalesDeliveryLoadedEventHandler
        Public Delegate Sub AfterSalesDeliveryLoadedEventHandler(transaction As SalesDelivery, e As BreakpointEventArgs)
        Public Sub OnAfterSalesDeliveryLoaded(ByVal transaction As SalesDelivery, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterSalesDeliveryLoaded(transaction, e)
        End Sub

        ''' <summary>
        ''' The category literal is repeated on every delivery event, so a new event needs the same
        ''' string to be grouped with them.
        ''' </summary>
        <BreakpointEventCategory("SalesDelivery")> _
        Public Event SalesDeliveryCustomerChanged As SalesDeliveryCustomerChangedEventHandler
        Public Delegate Sub SalesDeliveryCustomerChangedEventHandler(transaction As SalesDelivery, e As BreakpointEventArgs)
        Public Sub OnSalesDeliveryCustomerChanged(ByVal transaction As SalesDelivery, ByVal e As BreakpointEventArgs)
            RaiseEvent SalesDeliveryCustomerChanged(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesDelivery")> _
        Public Event BeforeSalesDeliverySave As BeforeSalesDeliverySaveEventHandler
        ''' <summary>
        ''' Takes cancel arguments, unlike AfterSalesDeliverySave, so a handler can flag the save;
        ''' whether that flag stops anything depends on the code calling OnBeforeSalesDeliverySave.
        ''' </summary>
        Public Delegate Sub BeforeSalesDeliverySaveEventHandler(transaction As SalesDelivery, e As BreakpointCancelEventArgs)
        Public Sub OnBeforeSalesDeliverySave(ByVal transaction As SalesDelivery, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeSalesDeliverySave(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesDelivery")> _
        Public Event AfterSalesDeliverySave As AfterSalesDeliverySaveEventHandler
        Public Delegate Sub AfterSalesDeliverySaveEventHandler(transaction As SalesDelivery, e As BreakpointEventArgs)
        Public Sub OnAfterSalesDeliverySave(ByVal transaction As SalesDelivery, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterSalesDeliverySave(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesDelivery")> _
        Public Event BeforeSalesDeliveryProcess As BeforeSalesDeliveryProcessEventHandler
        ''' <summary>
        ''' Mirrors the save pair: cancel arguments before processing, plain arguments in
        ''' AfterSalesDeliveryProcess.
        ''' </summary>
        Public Delegate Sub BeforeSalesDeliveryProcessEventHandler(transaction As SalesDelivery, e As BreakpointCancelEventArgs)
        Public Sub OnBeforeSalesDeliveryProcess(ByVal transaction As SalesDelivery, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeSalesDeliveryProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesDelivery")> _
        Public Event AfterSalesDeliveryProcess As AfterSalesDeliveryProcessEventHandler
        Public Delegate Sub AfterSalesDeliveryProcessEventHandler(transaction As SalesDelivery, e As BreakpointEventArgs)
        Public Sub OnAfterSalesDeliveryProcess(ByVal transaction As SalesDelivery, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterSalesDeliveryProcess(transaction, e)
        End Sub


        'SalesDeliveryScreen Breakpoints

        <BreakpointEventCategory("SalesDelivery")> _
        Public Event SalesDeliveryCustomRibbonButtonRegister As SalesDeliveryCustomRibbonButtonRegisterEventHandler
        ''' <summary>
        ''' Unlike every other raiser here, this passes an untyped sender instead of a
        ''' SalesDelivery, so handlers have to cast it themselves to reach a transaction.
        ''' </summary>
        Public Sub OnSalesDeliveryCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent SalesDeliveryCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("SalesDelivery")> _
        Public Event SalesDeliveryCustomRibbonButtonClick As SalesDeliveryCustomRibbonButtonClickEventHandler
        ''' <summary>
        ''' The click hook goes back to a typed SalesDelivery, so button handlers get the
        ''' transaction directly even though registration used a plain sender.
        ''' </summary>
        Public Delegate Sub SalesDeliveryCustomRibbonButtonClickEventHandler(transaction As SalesDelivery, e As BreakpointCustomRibbonButtonClickEventArgs)
        Public Sub OnSalesDeliveryCustomRibbonButtonClick(ByVal transaction As SalesDelivery, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent SalesDeliveryCustomRibbonButtonClick(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesDelivery")> _
        Public Event SalesDeliveryCellValueChanged As SalesDeliveryCellValueChangedEventHandler
        ''' <summary>
        ''' The arguments type is closed over SalesDeliveryLine, so handlers work with delivery
        ''' lines and not another line type.
        ''' </summary>
        Public Delegate Sub SalesDeliveryCellValueChangedEventHandler(transaction As SalesDelivery, e As BreakpointSalesDeliveryInvoiceCellValueChangedEventArgs(Of SalesDeliveryLine))
        Public Sub OnSalesDeliveryCellValueChanged(ByVal transaction As SalesDelivery, ByVal e As BreakpointSalesDeliveryInvoiceCellValueChangedEventArgs(Of SalesDeliveryLine))
            RaiseEvent SalesDeliveryCellValueChanged(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesDelivery")> _
        Public Event SalesDeliveryDisableCustomCellRepository As SalesDeliveryDisableCustomCellRepositoryEventHandler
        ''' <summary>
        ''' The repository arguments are also closed over SalesDeliveryLine, which keeps this grid
        ''' hook consistent with SalesDeliveryCellValueChanged.
        ''' </summary>
        Public Delegate Sub SalesDeliveryDisableCustomCellRepositoryEventHandler(transaction As SalesDelivery, e As BreakpointCellRepositoryEventArgs(Of SalesDeliveryLine))
        Public Sub OnSalesDeliveryDisableCustomCellRepository(ByVal transaction As SalesDelivery, ByVal e As BreakpointCellRepositoryEventArgs(Of SalesDeliveryLine))
            ' Like every raiser in this class, it passes its arguments straight through with no
            ' checks, so a null transaction or e reaches handlers unchanged.
            RaiseEvent SalesDeliveryDisableCustomCellRepository(transaction, e)
        End Sub

    End Class

End Namespace
