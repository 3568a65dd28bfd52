' Exposes extension points around sales quotes and sales orders so that other code can subscribe
' to this partial debtor-ledger breakpoint class and react at fixed moments. Each breakpoint
' follows the same pattern: a Public Event tagged with a category string, a delegate that fixes
' the handler signature, and an On method that only calls RaiseEvent with the arguments it was
' given. The host code calls the On method, the runtime invokes every attached handler in turn,
' and control comes back to the host once they have all finished. No state is kept here apart from
' the handler lists that VB builds for each event.
Option Strict On
Option Explicit On


Namespace Admin.Breakpoints

    Partial Public Class DebtorLedgerBreakpoints
        Inherits BreakpointModuleBase
#Region "SalesQuote Events"

        ''' <summary>
        ''' Raises AfterSalesQuoteSave with the quote and args it was given. Like every On method
        ''' here, RaiseEvent does nothing when no handler is attached, so callers need no check
        ''' before calling.
        ''' </summary>
        Public Sub OnAfterSalesQuoteSave(transaction As Debtors.Transaction.SalesQuote, e As BreakpointEventArgs)
            RaiseEvent AfterSalesQuoteSave(transaction, e)
        End Sub

        ''' <summary>
        ''' This is the only breakpoint in this file that passes BreakpointCancelEventArgs. Because
        ''' handlers run synchronously inside OnBeforeSalesQuoteProcess, a caller that wants to
        ''' react to what the handlers did with e must read e after that call returns.
        ''' </summary>
        <BreakpointEventCategory("SalesQuote")>
        Public Event BeforeSalesQuoteProcess As BeforeSalesQuoteProcessEventHandler
        Public Delegate Sub BeforeSalesQuoteProcessEventHandler(transaction As Debtors.Transaction.SalesQuote, e As BreakpointCancelEventArgs)

        Public Sub OnBeforeSalesQuoteProcess(transaction As Debtors.Transaction.SalesQuote, e As BreakpointCancelEventArgs)
            RaiseEvent BeforeSalesQuoteProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesQuote")>
        Public Event AfterSalesQuoteProcess As AfterSalesQuoteProcessEventHandler
        Public Delegate Sub AfterSalesQuoteProcessEventHandler(transaction As Debtors.Transaction.SalesQuote, e As BreakpointEventArgs)

        Public Sub OnAfterSalesQuoteProcess(transaction As Debtors.Transaction.SalesQuote, e As BreakpointEventArgs)
            RaiseEvent AfterSalesQuoteProcess(transaction, e)
        End Sub

        ''' <summary>
        ''' Unlike the other quote events, this one hands handlers a plain sender object rather than
        ''' a SalesQuote. Handlers therefore cannot assume they receive the transaction.
        ''' </summary>
        <BreakpointEventCategory("SalesQuote")>
        Public Event SalesQuoteCustomRibbonButtonRegister As SalesQuoteCustomRibbonButtonRegisterEventHandler

        Public Sub OnSalesQuoteCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent SalesQuoteCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("SalesQuote")>
        Public Event SalesQuoteCustomRibbonButtonClick As SalesQuoteCustomRibbonButtonClickEventHandler
        Public Delegate Sub SalesQuoteCustomRibbonButtonClickEventHandler(transaction As Debtors.Transaction.SalesQuote, e As BreakpointCustomRibbonButtonClickEventArgs)

        Public Sub OnSalesQuoteCustomRibbonButtonClick(transaction As Debtors.Transaction.SalesQuote, e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent SalesQuoteCustomRibbonButtonClick(transaction, e)
        End Sub

        ''' <summary>
        ''' The cell-level events are typed on SalesQuoteLine, so their args describe quote lines. A
        ''' handler whose signature is written for another line type will not match this delegate.
        ''' </summary>
        <BreakpointEventCategory("SalesQuote")>
        Public Event SalesQuoteCellValueChanged As SalesQuoteCellValueChangedEventHandler
        Public Delegate Sub SalesQuoteCellValueChangedEventHandler(transaction As Debtors.Transaction.SalesQuote, e As BreakpointSalesCellValueChangedEventArgs(Of Debtors.Transaction.SalesQuoteLine))

        Public Sub OnSalesQuoteCellValueChanged(transaction As Debtors.Transaction.SalesQuote, e As BreakpointSalesCellValueChangedEventArgs(Of Debtors.Transaction.SalesQuoteLine))
            RaiseEvent SalesQuoteCellValueChanged(transaction, e)
        End Sub

        ''' <summary>
        ''' The Disable and Use repository events share one args type but are separate events. A
        ''' subscriber can attach to either of them, and attaching to one does not attach it to the
        ''' other.
        ''' </summary>
        <BreakpointEventCategory("SalesQuote")>
        Public Event SalesQuoteDisableCustomCellRepository As SalesQuoteDisableCustomCellRepositoryEventHandler
        Public Delegate Sub SalesQuoteDisableCustomCellRepositoryEventHandler(transaction As Debtors.Transaction.SalesQuote, e As BreakpointCellRepositoryEventArgs(Of Debtors.Transaction.SalesQuoteLine))

        Public Sub OnSalesQuoteDisableCustomCellRepository(transaction As Debtors.Transaction.SalesQuote, e As BreakpointCellRepositoryEventArgs(Of Debtors.Transaction.SalesQuoteLine))
            RaiseEvent SalesQuoteDisableCustomCellRepository(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesQuote")>
        Public Event SalesQuoteUseCustomCellRepository As SalesQuoteUseCustomCellRepositoryEventHandler
        Public Delegate Sub SalesQuoteUseCustomCellRepositoryEventHandler(transaction As Debtors.Transaction.SalesQuote, e As BreakpointCellRepositoryEventArgs(Of Debtors.Transaction.SalesQuoteLine))

        Public Sub OnSalesQuoteUseCustomCellRepository(transaction As Debtors.Transaction.SalesQuote, e As BreakpointCellRepositoryEventArgs(Of Debtors.Transaction.SalesQuoteLine))
            RaiseEvent SalesQuoteUseCustomCellRepository(transaction, e)
        End Sub

        ''' <summary>
        ''' The click args type differs from the plain repository args used just above. Handlers for
        ''' the button click therefore cannot be reused for the Use or Disable events without a
        ''' signature change.
        ''' </summary>
        <BreakpointEventCategory("SalesQuote")>
        Public Event SalesQuoteUseCustomRepositoryButtonClick As SalesQuoteUseCustomRepositoryButtonClickEventHandler
        Public Delegate Sub SalesQuoteUseCustomRepositoryButtonClickEventHandler(transaction As Debtors.Transaction.SalesQuote, e As BreakpointCellRepositoryClickEventArgs(Of Debtors.Transaction.SalesQuoteLine))

        Public Sub OnSalesQuoteUseCustomRepositoryButtonClick(transaction As Debtors.Transaction.SalesQuote, e As BreakpointCellRepositoryClickEventArgs(Of Debtors.Transaction.SalesQuoteLine))
            RaiseEvent SalesQuoteUseCustomRepositoryButtonClick(transaction, e)
        End Sub

        ''' <summary>
        ''' Passes BreakpointHandleEventArgs, a different args type from the other button events in
        ''' this region.
        ''' </summary>
        <BreakpointEventCategory("SalesQuote")>
        Public Event SalesQuoteTotalAdjustmentButtonClick As SalesQuoteTotalAdjustmentButtonClickEventHandler
        Public Delegate Sub SalesQuoteTotalAdjustmentButtonClickEventHandler(transaction As Debtors.Transaction.SalesQuote, e As BreakpointHandleEventArgs)

        Public Sub OnSalesQuoteTotalAdjustmentButtonClick(transaction As Debtors.Transaction.SalesQuote, e As BreakpointHandleEventArgs)
            RaiseEvent SalesQuoteTotalAdjustmentButtonClick(transaction, e)
        End Sub

#End Region

#Region "SalesQuote Functions"

        ''' <summary>
        ''' Open and Add each carry their own args type, BreakpointOpenEventArgs and
        ''' BreakpointAddEventArgs. They are not interchangeable with the BreakpointEventArgs used
        ''' by the save and process events.
        ''' </summary>
        <BreakpointEventCategory("SalesQuote")>
        Public Event AfterSalesQuoteOpen As AfterSalesQuoteOpenEventHandler
        Public Delegate Sub AfterSalesQuoteOpenEventHandler(transaction As Debtors.Transaction.SalesQuote, e As BreakpointOpenEventArgs)

        Public Sub OnAfterSalesQuoteOpen(transaction As Debtors.Transaction.SalesQuote, e As BreakpointOpenEventArgs)
            RaiseEvent AfterSalesQuoteOpen(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesQuote")>
        Public Event AfterSalesQuoteAdd As AfterSalesQuoteAddEventHandler
        Public Delegate Sub AfterSalesQuoteAddEventHandler(transaction As Debtors.Transaction.SalesQuote, e As BreakpointAddEventArgs)

        Public Sub OnAfterSalesQuoteAdd(transaction As Debtors.Transaction.SalesQuote, e As BreakpointAddEventArgs)
            RaiseEvent AfterSalesQuoteAdd(transaction, e)
        End Sub

#End Region

#Region "SalesOrder Functions"

        ''' <summary>
        ''' The order breakpoints are tagged "SalesOrder" instead of "SalesQuote". New and Loaded
        ''' are separate events, so a subscriber wanting both fresh and loaded orders must attach to
        ''' each one.
        ''' </summary>
        <BreakpointEventCategory("SalesOrder")>
        Public Event AfterSalesOrderNew As AfterSalesOrderNewEventHandler
        Public Delegate Sub AfterSalesOrderNewEventHandler(transaction As Debtors.Transaction.SalesOrder, e As BreakpointEventArgs)

        Public Sub OnAfterSalesOrderNew(transaction As Debtors.Transaction.SalesOrder, e As BreakpointEventArgs)
            RaiseEvent AfterSalesOrderNew(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesOrder")>
        Public Event AfterSalesOrderLoaded As AfterSalesOrderLoadedEventHandler
        Public Delegate Sub AfterSalesOrderLoadedEventHandler(transaction As Debtors.Transaction.SalesOrder, e As BreakpointEventArgs)

        Public Sub OnAfterSalesOrderLoaded(transaction As Debtors.Transaction.SalesOrder, e As BreakpointEventArgs)
            RaiseEvent AfterSalesOrderLoaded(transaction, e)
        End Sub

#End Region

    End Class

End Namespace
