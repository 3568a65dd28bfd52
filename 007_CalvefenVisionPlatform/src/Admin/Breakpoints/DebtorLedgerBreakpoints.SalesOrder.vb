' Declares the sales order breakpoint events of the debtor ledger breakpoint module, each tagged
' with the "SalesOrder" category, and pairs each with a public On method that does nothing but
' raise it. Other code calls these On methods at points in a sales order's life: customer or
' account changes, save, process, grid cell edits, custom cell repositories, ribbon buttons and
' total adjustment. Every subscriber gets the same transaction and the same args instance, so
' anything a handler sets on the args can be seen by later handlers and by the caller once the On
' method returns. Nothing here keeps state.
Imports Csla
Imports Calvefen.Vision.Platform.Debtors.Transaction
Imports Calvefen.Vision.Platform.Security

Namespace Admin.Breakpoints

    Partial Public Class DebtorLedgerBreakpoints
        Inherits BreakpointModuleBase
#Region " Sales Order Transaction "

        ' Accounts Receivable - Sales Order

#Region "Transaction Events"

        ' Sales Order Customer Changed
        <BreakpointEventCategory("SalesOrder")>
        Public Event SalesOrderCustomerChanged As SalesOrderCustomerChangedEventHandler
        ''' <summary>
        ''' Handlers take the SalesOrder first and the args second; a handler attached to this event
        ''' must match this delegate.
        ''' </summary>
        Public Delegate Sub SalesOrderCustomerChangedEventHandler(transaction As SalesOrder, e As BreakpointEventArgs)

        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached, so this can be called with no
        ''' subscribers. Handlers run one after another on the caller's thread. An exception thrown
        ''' by one handler goes back to the caller and stops any handlers still waiting to run.
        ''' </summary>
        Public Sub OnSalesOrderCustomerChanged(ByVal transaction As SalesOrder, ByVal e As BreakpointEventArgs)
            RaiseEvent SalesOrderCustomerChanged(transaction, e)
        End Sub

        ' Sales Order Save
        <BreakpointEventCategory("SalesOrder")>
        Public Event BeforeSalesOrderSave As BeforeSalesOrderSaveEventHandler
        Public Delegate Sub BeforeSalesOrderSaveEventHandler(transaction As SalesOrder, e As BreakpointCancelEventArgs)

        ''' <summary>
        ''' Raised before a save with cancel-capable args. All handlers share one args object, so a
        ''' later handler can see or overwrite what an earlier one set. Any effect on the save
        ''' depends on the caller reading e after this returns.
        ''' </summary>
        Public Sub OnBeforeSalesOrderSave(ByVal transaction As SalesOrder, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeSalesOrderSave(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesOrder")>
        Public Event AfterSalesOrderSave As AfterSalesOrderSaveEventHandler
        Public Delegate Sub AfterSalesOrderSaveEventHandler(transaction As SalesOrder, e As BreakpointEventArgs)

        ''' <summary>
        ''' Plain args are used here, unlike the before-save event, so handlers have no cancel field
        ''' to set.
        ''' </summary>
        Public Sub OnAfterSalesOrderSave(ByVal transaction As SalesOrder, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterSalesOrderSave(transaction, e)
        End Sub

        ' Sales Order Process
        <BreakpointEventCategory("SalesOrder")>
        Public Event BeforeSalesOrderProcess As BeforeSalesOrderProcessEventHandler
        Public Delegate Sub BeforeSalesOrderProcessEventHandler(transaction As SalesOrder, e As BreakpointCancelEventArgs)

        ''' <summary>
        ''' Works like the before-save event: the caller has to check the shared cancel args after
        ''' this returns.
        ''' </summary>
        Public Sub OnBeforeSalesOrderProcess(ByVal transaction As SalesOrder, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeSalesOrderProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesOrder")>
        Public Event AfterSalesOrderProcess As AfterSalesOrderProcessEventHandler
        Public Delegate Sub AfterSalesOrderProcessEventHandler(transaction As SalesOrder, e As BreakpointEventArgs)

        ''' <summary>
        ''' Only plain args are passed after processing.
        ''' </summary>
        Public Sub OnAfterSalesOrderProcess(ByVal transaction As SalesOrder, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterSalesOrderProcess(transaction, e)
        End Sub

        ' Sales Order Custom Ribbon Button Register
        <BreakpointEventCategory("SalesOrder")>
        Public Event SalesOrderCustomRibbonButtonRegister As SalesOrderCustomRibbonButtonRegisterEventHandler

        ''' <summary>
        ''' Unlike the other events, sender is typed As Object rather than SalesOrder. Handlers get
        ''' whatever the caller passes and must cast it themselves.
        ''' </summary>
        Public Sub OnSalesOrderCustomRibbonButtonRegister(sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent SalesOrderCustomRibbonButtonRegister(sender, e)
        End Sub

        ' Sales Order Custom Ribbon Button Click
        <BreakpointEventCategory("SalesOrder")>
        Public Event SalesOrderCustomRibbonButtonClick As SalesOrderCustomRibbonButtonClickEventHandler
        Public Delegate Sub SalesOrderCustomRibbonButtonClickEventHandler(transaction As SalesOrder, e As BreakpointCustomRibbonButtonClickEventArgs)

        ''' <summary>
        ''' Handlers receive the transaction together with click args.
        ''' </summary>
        Public Sub OnSalesOrderCustomRibbonButtonClick(ByVal transaction As SalesOrder, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent SalesOrderCustomRibbonButtonClick(transaction, e)
        End Sub

#End Region

#Region "Header Events"

        ' Sales Order Account Changed
        <BreakpointEventCategory("SalesOrder")>
        Public Event SalesOrderAccountChanged As SalesOrderAccountChangedEventHandler
        Public Delegate Sub SalesOrderAccountChangedEventHandler(transaction As SalesOrder, e As BreakpointEventArgs)

        ''' <summary>
        ''' A header-level change that is raised separately from the customer-changed event.
        ''' </summary>
        Public Sub OnSalesOrderAccountChanged(ByVal transaction As SalesOrder, ByVal e As BreakpointEventArgs)
            RaiseEvent SalesOrderAccountChanged(transaction, e)
        End Sub

#End Region

#Region "Detail Events"
        <BreakpointEventCategory("SalesOrder")>
        Public Event SalesOrderCellValueChanged As SalesOrderCellValueChangedEventHandler
        ''' <summary>
        ''' The args are generic over SalesOrderLine, so handlers get line-typed values without
        ''' casting.
        ''' </summary>
        Public Delegate Sub SalesOrderCellValueChangedEventHandler(transaction As SalesOrder, e As BreakpointSalesCellValueChangedEventArgs(Of SalesOrderLine))

        Public Sub OnSalesOrderCellValueChanged(ByVal transaction As SalesOrder, ByVal e As BreakpointSalesCellValueChangedEventArgs(Of SalesOrderLine))
            RaiseEvent SalesOrderCellValueChanged(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesOrder")>
        Public Event SalesOrderDisableCustomCellRepository As SalesOrderDisableCustomCellRepositoryEventHandler
        Public Delegate Sub SalesOrderDisableCustomCellRepositoryEventHandler(transaction As SalesOrder, e As BreakpointCellRepositoryEventArgs(Of SalesOrderLine))

        ''' <summary>
        ''' Disable and use are two separate events that share the same args type. Which one fires
        ''' is up to the caller.
        ''' </summary>
        Public Sub OnSalesOrderDisableCustomCellRepository(ByVal transaction As SalesOrder, ByVal e As BreakpointCellRepositoryEventArgs(Of SalesOrderLine))
            RaiseEvent SalesOrderDisableCustomCellRepository(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesOrder")>
        Public Event SalesOrderUseCustomCellRepository As SalesOrderUseCustomCellRepositoryEventHandler
        Public Delegate Sub SalesOrderUseCustomCellRepositoryEventHandler(transaction As SalesOrder, e As BreakpointCellRepositoryEventArgs(Of SalesOrderLine))

        Public Sub OnSalesOrderUseCustomCellRepository(ByVal transaction As SalesOrder, ByVal e As BreakpointCellRepositoryEventArgs(Of SalesOrderLine))
            RaiseEvent SalesOrderUseCustomCellRepository(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesOrder")>
        Public Event SalesOrderUseCustomRepositoryButtonClick As SalesOrderUseCustomRepositoryButtonClickEventHandler
        Public Delegate Sub SalesOrderUseCustomRepositoryButtonClickEventHandler(transaction As SalesOrder, e As BreakpointCellRepositoryClickEventArgs(Of SalesOrderLine))

        ''' <summary>
        ''' Raised when the button of a custom cell repository is clicked, with args typed to
        ''' SalesOrderLine.
        ''' </summary>
        Public Sub OnSalesOrderUseCustomRepositoryButtonClick(ByVal transaction As SalesOrder, ByVal e As BreakpointCellRepositoryClickEventArgs(Of SalesOrderLine))
            RaiseEvent SalesOrderUseCustomRepositoryButtonClick(transaction, e)
        End Sub

#End Region
        ' Sales Order Total Adjustment
        <BreakpointEventCategory("SalesOrder")>
        Public Event SalesOrderTotalAdjustmentButtonClick As SalesOrderTotalAdjustmentButtonClickEventHandler
        Public Delegate Sub SalesOrderTotalAdjustmentButtonClickEventHandler(transaction As SalesOrder, e As BreakpointHandleEventArgs)

        ''' <summary>
        ''' The handle args are shared across all handlers, like the cancel args elsewhere, so the
        ''' caller sees what the handlers set.
        ''' </summary>
        Public Sub OnSalesOrderTotalAdjustmentButtonClick(ByVal transaction As SalesOrder, ByVal e As BreakpointHandleEventArgs)
            RaiseEvent SalesOrderTotalAdjustmentButtonClick(transaction, e)
        End Sub

#End Region

    End Class

End Namespace
