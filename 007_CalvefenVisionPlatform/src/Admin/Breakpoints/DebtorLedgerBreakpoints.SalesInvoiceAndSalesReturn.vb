Imports Calvefen.Vision.Platform.Debtors.Transaction

Namespace Admin.Breakpoints

    Partial Public Class DebtorLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region "Sales Invoice"

#Region "Event Definitions"

#Region "Custom Ribbon Button (known as Button 1 on SI)"

        ''' <summary>
        ''' Event fired when SI extra button is clicked
        ''' </summary>
        <BreakpointEventCategory("SalesInvoice")>
        Public Event SalesInvoiceCustomRibbonButtonClick As SalesInvoiceCustomRibbonButtonClickEventHandler
        Public Delegate Sub SalesInvoiceCustomRibbonButtonClickEventHandler(transaction As SalesInvoice, e As BreakpointCustomRibbonButtonClickEventArgs)

        ''' <summary>
        ''' Handles firing the SI extra button click event
        ''' </summary>
        ''' <param name="transaction">The sales invoice</param>
        ''' <param name="e">Breakpoint args</param>
        Public Sub OnSalesInvoiceCustomRibbonButtonClick(transaction As SalesInvoice, e As BreakpointCustomRibbonButtonClickEventArgs)
            ' With no subscribers RaiseEvent does nothing, so callers need no null check here. A
            ' handler that throws stops the remaining handlers, and the exception reaches whoever
            ' called this method.
            RaiseEvent SalesInvoiceCustomRibbonButtonClick(transaction, e)
        End Sub

#End Region
#Region "On Sales Invoice Cell Value Changed "

        ''' <summary>
        ''' When sales Invoice cell value change event occured
        ''' </summary>
        <BreakpointEventCategory("SalesInvoice")>
        Public Event SalesInvoiceCellValueChanged As SalesInvoiceCellValueChangedEventHandler
        Public Delegate Sub SalesInvoiceCellValueChangedEventHandler(transaction As SalesInvoice, e As BreakpointSalesDeliveryInvoiceCellValueChangedEventArgs(Of SalesInvoiceLine))

        ''' <summary>
        ''' Handles firing the SI cell value changed event
        ''' </summary>
        ''' <param name="transaction">The sales invoice</param>
        ''' <param name="e">Breakpoint args</param>
        Public Sub OnSalesInvoiceCellValueChanged(transaction As SalesInvoice, e As BreakpointSalesDeliveryInvoiceCellValueChangedEventArgs(Of SalesInvoiceLine))
            ' The same e instance goes to every handler, so a value one handler writes to it is
            ' seen by the handlers subscribed after it.
            RaiseEvent SalesInvoiceCellValueChanged(transaction, e)
        End Sub

#End Region


        ''' <summary>
        ''' Event fired to disable a custom cell repository
        ''' </summary>
        <BreakpointEventCategory("SalesInvoice")>
        Public Event SalesInvoiceDisableCustomCellRepository As SalesInvoiceDisableCustomCellRepositoryEventHandler
        Public Delegate Sub SalesInvoiceDisableCustomCellRepositoryEventHandler(transaction As SalesInvoice, e As BreakpointCellRepositoryEventArgs(Of SalesInvoiceLine))

        ''' <summary>
        ''' Raises event to disable a custom cell repository
        ''' </summary>
        ''' <param name="transaction">The sales invoice</param>
        ''' <param name="e">Breakpoint args</param>
        Public Sub OnSalesInvoiceDisableCustomCellRepository(transaction As SalesInvoice, e As BreakpointCellRepositoryEventArgs(Of SalesInvoiceLine))
            ' This event and SalesInvoiceUseCustomCellRepository take the same args type but are
            ' separate events. A handler attached to one is not called for the other.
            RaiseEvent SalesInvoiceDisableCustomCellRepository(transaction, e)
        End Sub


#Region "On Use Custom Cell Repository for extra button click (known as Button 2 on SI)"


        ''' <summary>
        ''' Event fired to use a custom cell repository
        ''' </summary>
        <BreakpointEventCategory("SalesInvoice")>
        Public Event SalesInvoiceUseCustomCellRepository As SalesInvoiceUseCustomCellRepositoryEventHandler
        Public Delegate Sub SalesInvoiceUseCustomCellRepositoryEventHandler(transaction As SalesInvoice, e As BreakpointCellRepositoryEventArgs(Of SalesInvoiceLine))

        ''' <summary>
        ''' Raises event to use a custom cell repository
        ''' </summary>
        ''' <param name="transaction">The sales invoice</param>
        ''' <param name="e">Breakpoint args</param>
        Public Sub OnSalesInvoiceUseCustomCellRepository(transaction As SalesInvoice, e As BreakpointCellRepositoryEventArgs(Of SalesInvoiceLine))
            RaiseEvent SalesInvoiceUseCustomCellRepository(transaction, e)
        End Sub


        ''' <summary>
        ''' Event fired when a custom cell repository button is clicked
        ''' </summary>
        <BreakpointEventCategory("SalesInvoice")>
        Public Event SalesInvoiceUseCustomRepositoryButtonClick As SalesInvoiceUseCustomRepositoryButtonClickEventHandler
        Public Delegate Sub SalesInvoiceUseCustomRepositoryButtonClickEventHandler(transaction As SalesInvoice, e As BreakpointCellRepositoryClickEventArgs(Of SalesInvoiceLine))

        ''' <summary>
        ''' Raises event when a custom cell repository button is clicked
        ''' </summary>
        ''' <param name="transaction">The sales invoice</param>
        ''' <param name="e">Breakpoint args</param>
        Public Sub OnSalesInvoiceUseCustomRepositoryButtonClick(transaction As SalesInvoice, e As BreakpointCellRepositoryClickEventArgs(Of SalesInvoiceLine))
            ' This event takes the click args type rather than the args type of the two repository
            ' events above, so a handler written for those does not fit this delegate.
            RaiseEvent SalesInvoiceUseCustomRepositoryButtonClick(transaction, e)
        End Sub


#End Region

#Region "On Adjust Total Button Click"


        ''' <summary>
        ''' Event logged when request to adjust system calculated total is made
        ''' </summary>
        <BreakpointEventCategory("SalesInvoice")>
        Public Event SalesInvoiceTotalAdjustmentButtonClick As SalesInvoiceTotalAdjustmentButtonClickEventHandler
        Public Delegate Sub SalesInvoiceTotalAdjustmentButtonClickEventHandler(transaction As SalesInvoice, e As BreakpointHandleEventArgs)

        ''' <summary>
        ''' Raises event if required to adjust system calculated total is made
        ''' </summary>
        ''' <param name="transaction">The Sales Invoice being processed</param>
        ''' <param name="e">The event args</param>
        Public Sub OnSalesInvoiceTotalAdjustmentButtonClick(transaction As SalesInvoice, e As BreakpointHandleEventArgs)

            ' Handlers run synchronously on the caller's thread, so any change they make to
            ' transaction or e is already in place when this method returns.
            RaiseEvent SalesInvoiceTotalAdjustmentButtonClick(transaction, e)

        End Sub


#End Region


#Region "After Sales Invoice Open"

        ''' <summary>
        ''' Event logged after existing Sales Invoice loaded
        ''' </summary>
        <BreakpointEventCategory("SalesInvoice")>
        Public Event AfterSalesInvoiceOpen As AfterSalesInvoiceOpenEventHandler
        Public Delegate Sub AfterSalesInvoiceOpenEventHandler(transaction As SalesInvoice, e As BreakpointOpenEventArgs)

        ''' <summary>
        ''' Raises event after existing Sales Invoice loaded
        ''' </summary>
        ''' <param name="transaction">The Sales Invoice being processed</param>
        ''' <param name="e">The event args</param>
        Public Sub OnAfterSalesInvoiceOpen(transaction As SalesInvoice, e As BreakpointOpenEventArgs)

            RaiseEvent AfterSalesInvoiceOpen(transaction, e)

        End Sub

#End Region

#Region "After Sales Invoice Add"

        ''' <summary>
        ''' Event logged after new Sales Invoice created
        ''' </summary>
        <BreakpointEventCategory("SalesInvoice")>
        Public Event AfterSalesInvoiceAdd As AfterSalesInvoiceAddEventHandler
        Public Delegate Sub AfterSalesInvoiceAddEventHandler(transaction As SalesInvoice, e As BreakpointAddEventArgs)

        ''' <summary>
        ''' Raises event after new Sales Invoice created
        ''' </summary>
        ''' <param name="transaction">The Sales Invoice being processed</param>
        ''' <param name="e">The event args</param>
        Public Sub OnAfterSalesInvoiceAdd(transaction As SalesInvoice, e As BreakpointAddEventArgs)

            RaiseEvent AfterSalesInvoiceAdd(transaction, e)

        End Sub

#End Region

#End Region

#End Region

#Region "Sales Return"
#Region "Event Definitions"

#Region "After Sales Return New"

        ''' <summary>
        ''' Event logged after new Sales Return created
        ''' </summary>
        <BreakpointEventCategory("SalesReturn")>
        Public Event AfterSalesReturnNew As AfterSalesReturnNewEventHandler
        Public Delegate Sub AfterSalesReturnNewEventHandler(transaction As SalesReturn, e As BreakpointEventArgs)

        ''' <summary>
        ''' Raises event after new Sales Return created
        ''' </summary>
        ''' <param name="transaction">The Sales Return being processed</param>
        ''' <param name="e">The event args</param>
        Public Sub OnAfterSalesReturnNew(transaction As SalesReturn, e As BreakpointEventArgs)

            RaiseEvent AfterSalesReturnNew(transaction, e)

        End Sub

#End Region

#Region "After Sales Return Load"

        ''' <summary>
        ''' Event logged after existing Sales Return loaded
        ''' </summary>
        <BreakpointEventCategory("SalesReturn")>
        Public Event AfterSalesReturnLoaded As AfterSalesReturnLoadedEventHandler
        Public Delegate Sub AfterSalesReturnLoadedEventHandler(transaction As SalesReturn, e As BreakpointEventArgs)

        ''' <summary>
        ''' Raises event after existing Sales Return loaded
        ''' </summary>
        ''' <param name="transaction">The Sales Return being processed</param>
        ''' <param name="e">The event args</param>
        Public Sub OnAfterSalesReturnLoaded(transaction As SalesReturn, e As BreakpointEventArgs)

            RaiseEvent AfterSalesReturnLoaded(transaction, e)

        End Sub

#End Region

#Region "Sales Return Customer Changed"

        ''' <summary>
        ''' Event logged after Sales Return customer changed
        ''' </summary>
        <BreakpointEventCategory("SalesReturn")>
        Public Event SalesReturnCustomerChanged As SalesReturnCustomerChangedEventHandler
        Public Delegate Sub SalesReturnCustomerChangedEventHandler(transaction As SalesReturn, e As BreakpointEventArgs)

        ''' <summary>
        ''' Raises event after Sales Return customer changed
        ''' </summary>
        ''' <param name="transaction">The Sales Return being processed</param>
        ''' <param name="e">The event args</param>
        Public Sub OnSalesReturnCustomerChanged(transaction As SalesReturn, e As BreakpointEventArgs)

            RaiseEvent SalesReturnCustomerChanged(transaction, e)

        End Sub

#End Region

#Region "Before Sales Return Save"

        ''' <summary>
        ''' Event logged before Sales Return saved
        ''' </summary>
        <BreakpointEventCategory("SalesReturn")>
        Public Event BeforeSalesReturnSave As BeforeSalesReturnSaveEventHandler
        Public Delegate Sub BeforeSalesReturnSaveEventHandler(transaction As SalesReturn, e As BreakpointCancelEventArgs)

        ''' <summary>
        ''' Raises event before Sales Return saved
        ''' </summary>
        ''' <param name="transaction">The Sales Return being processed</param>
        ''' <param name="e">The event args that can be cancelled</param>
        Public Sub OnBeforeSalesReturnSave(transaction As SalesReturn, e As BreakpointCancelEventArgs)

            ' RaiseEvent calls every subscriber in turn and returns nothing, so a handler's
            ' request to cancel reaches the save only through e. The caller has to inspect e after
            ' this returns. A handler later in the list still runs after an earlier one has set e
            ' and can overwrite what it set.
            RaiseEvent BeforeSalesReturnSave(transaction, e)

        End Sub

#End Region

#Region "After Sales Return Save"

        ''' <summary>
        ''' Event logged after existing Sales Return saved
        ''' </summary>
        <BreakpointEventCategory("SalesReturn")>
        Public Event AfterSalesReturnSave As AfterSalesReturnSaveEventHandler
        Public Delegate Sub AfterSalesReturnSaveEventHandler(transaction As SalesReturn, e As BreakpointEventArgs)

        ''' <summary>
        ''' Event raised after existing Sales Return saved
        ''' </summary>
        ''' <param name="transaction">The Sales Return being processed</param>
        ''' <param name="e">The event args</param>
        Public Sub OnAfterSalesReturnSave(transaction As SalesReturn, e As BreakpointEventArgs)

            ' Unlike BeforeSalesReturnSave, this passes plain BreakpointEventArgs. A handler here
            ' has no cancel args to set.
            RaiseEvent AfterSalesReturnSave(transaction, e)

        End Sub

#End Region

#End Region

#End Region

    End Class


End Namespace
