' Exposes extension points in the debtor ledger for sales return and sales credit transactions as
' public events that outside handlers can subscribe to. Each event pairs with a delegate giving
' its handler signature, and most also have an On method that the transaction code calls to raise
' it with the transaction and an arguments object. Raising an event with no subscribers does
' nothing, so callers need not check for handlers first. Handlers run one after another on the
' caller's thread, and the caller continues only after all of them return.
Imports Calvefen.Vision.Platform.Debtors.Transaction

Namespace Admin.Breakpoints

    Partial Public Class DebtorLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region "SalesReturn"

        ''' <summary>
        ''' The category attribute tags this event with "SalesReturn", the same string used on every
        ''' event in this region, so events can be grouped by transaction type.
        ''' </summary>
        <BreakpointEventCategory("SalesReturn")>
        Public Event BeforeSalesReturnProcess As BeforeSalesReturnProcessEventHandler
        ''' <summary>
        ''' Takes cancel-style arguments, unlike the plain arguments of the After variant below,
        ''' which gives handlers a way to report back to the code that raises it.
        ''' </summary>
        Public Delegate Sub BeforeSalesReturnProcessEventHandler(transaction As SalesReturn, e As BreakpointCancelEventArgs)

        ''' <summary>
        ''' Overloads hides only a base-class member with this exact name and parameter list and
        ''' leaves other base overloads callable; the body forwards both arguments unchanged to the
        ''' event.
        ''' </summary>
        Public Overloads Sub OnBeforeSalesReturnProcess(transaction As SalesReturn, e As BreakpointCancelEventArgs)
            RaiseEvent BeforeSalesReturnProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesReturn")>
        Public Event AfterSalesReturnProcess As AfterSalesReturnProcessEventHandler
        Public Delegate Sub AfterSalesReturnProcessEventHandler(transaction As SalesReturn, e As BreakpointEventArgs)

        ''' <summary>
        ''' Raised with plain BreakpointEventArgs, so handlers here receive the transaction but no
        ''' cancel-style arguments.
        ''' </summary>
        Public Overloads Sub OnAfterSalesReturnProcess(transaction As SalesReturn, e As BreakpointEventArgs)
            RaiseEvent AfterSalesReturnProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesReturn")>
        Public Event SalesReturnCustomRibbonButtonRegister As SalesReturnCustomRibbonButtonRegisterEventHandler

        ''' <summary>
        ''' Unlike the other raise methods, sender is typed Object rather than SalesReturn, so
        ''' handlers cannot rely on receiving the return transaction here.
        ''' </summary>
        Public Overloads Sub OnSalesReturnCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent SalesReturnCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("SalesReturn")>
        Public Event SalesReturnCustomRibbonButtonClick As SalesReturnCustomRibbonButtonClickEventHandler
        ''' <summary>
        ''' Handlers get the return being edited alongside the click arguments, so a button action
        ''' can act on that transaction directly.
        ''' </summary>
        Public Delegate Sub SalesReturnCustomRibbonButtonClickEventHandler(transaction As SalesReturn, e As BreakpointCustomRibbonButtonClickEventArgs)

        Public Overloads Sub OnSalesReturnCustomRibbonButtonClick(transaction As SalesReturn, e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent SalesReturnCustomRibbonButtonClick(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesReturn")>
        Public Event SalesReturnCellValueChanged As SalesReturnCellValueChangedEventHandler
        ''' <summary>
        ''' The change arguments are generic over SalesReturnLine, which ties each reported cell
        ''' change to the return's line row type.
        ''' </summary>
        Public Delegate Sub SalesReturnCellValueChangedEventHandler(transaction As SalesReturn, e As BreakpointCellValueChangedEventArgs(Of SalesReturnLine))

        Public Overloads Sub OnSalesReturnCellValueChanged(transaction As SalesReturn, e As BreakpointCellValueChangedEventArgs(Of SalesReturnLine))
            RaiseEvent SalesReturnCellValueChanged(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesReturn")>
        Public Event SalesReturnDisableCustomCellRepository As SalesReturnDisableCustomCellRepositoryEventHandler
        ''' <summary>
        ''' Disable and Use share the argument type BreakpointCellRepositoryEventArgs(Of
        ''' SalesReturnLine), so only the event a handler subscribes to tells it which case was
        ''' raised.
        ''' </summary>
        Public Delegate Sub SalesReturnDisableCustomCellRepositoryEventHandler(transaction As SalesReturn, e As BreakpointCellRepositoryEventArgs(Of SalesReturnLine))

        Public Overloads Sub OnSalesReturnDisableCustomCellRepository(transaction As SalesReturn, e As BreakpointCellRepositoryEventArgs(Of SalesReturnLine))
            RaiseEvent SalesReturnDisableCustomCellRepository(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesReturn")>
        Public Event SalesReturnUseCustomCellRepository As SalesReturnUseCustomCellRepositoryEventHandler
        Public Delegate Sub SalesReturnUseCustomCellRepositoryEventHandler(transaction As SalesReturn, e As BreakpointCellRepositoryEventArgs(Of SalesReturnLine))

        Public Overloads Sub OnSalesReturnUseCustomCellRepository(transaction As SalesReturn, e As BreakpointCellRepositoryEventArgs(Of SalesReturnLine))
            RaiseEvent SalesReturnUseCustomCellRepository(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesReturn")>
        Public Event SalesReturnUseCustomRepositoryButtonClick As SalesReturnUseCustomRepositoryButtonClickEventHandler
        ''' <summary>
        ''' Uses the click-specific repository arguments rather than the plain repository arguments
        ''' of the two events above.
        ''' </summary>
        Public Delegate Sub SalesReturnUseCustomRepositoryButtonClickEventHandler(transaction As SalesReturn, e As BreakpointCellRepositoryClickEventArgs(Of SalesReturnLine))

        Public Overloads Sub OnSalesReturnUseCustomRepositoryButtonClick(transaction As SalesReturn, e As BreakpointCellRepositoryClickEventArgs(Of SalesReturnLine))
            RaiseEvent SalesReturnUseCustomRepositoryButtonClick(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesReturn")>
        Public Event AfterSalesReturnOpen As AfterSalesReturnOpenEventHandler
        ''' <summary>
        ''' Open and Add below each have their own argument type, so handlers for one cannot be
        ''' attached to the other.
        ''' </summary>
        Public Delegate Sub AfterSalesReturnOpenEventHandler(transaction As SalesReturn, e As BreakpointOpenEventArgs)

        Public Overloads Sub OnAfterSalesReturnOpen(transaction As SalesReturn, e As BreakpointOpenEventArgs)
            RaiseEvent AfterSalesReturnOpen(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesReturn")>
        Public Event AfterSalesReturnAdd As AfterSalesReturnAddEventHandler
        Public Delegate Sub AfterSalesReturnAddEventHandler(transaction As SalesReturn, e As BreakpointAddEventArgs)

        Public Overloads Sub OnAfterSalesReturnAdd(transaction As SalesReturn, e As BreakpointAddEventArgs)
            RaiseEvent AfterSalesReturnAdd(transaction, e)
        End Sub

#End Region

#Region "SalesCredit"

        ''' <summary>
        ''' "SalesCredit" groups these events separately from the return events above.
        ''' </summary>
        <BreakpointEventCategory("SalesCredit")>
        Public Event AfterSalesCreditNew As AfterSalesCreditNewEventHandler
        ''' <summary>
        ''' New, Loaded and CustomerChanged all use plain BreakpointEventArgs, so their handler
        ''' signatures match and they differ only by event name.
        ''' </summary>
        Public Delegate Sub AfterSalesCreditNewEventHandler(transaction As SalesCredit, e As BreakpointEventArgs)

        Public Overloads Sub OnAfterSalesCreditNew(transaction As SalesCredit, e As BreakpointEventArgs)
            RaiseEvent AfterSalesCreditNew(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesCredit")>
        Public Event AfterSalesCreditLoaded As AfterSalesCreditLoadedEventHandler
        Public Delegate Sub AfterSalesCreditLoadedEventHandler(transaction As SalesCredit, e As BreakpointEventArgs)

        ''' <summary>
        ''' Forwards both arguments unchanged; with no subscribers the call returns without effect.
        ''' </summary>
        Public Overloads Sub OnAfterSalesCreditLoaded(transaction As SalesCredit, e As BreakpointEventArgs)
            RaiseEvent AfterSalesCreditLoaded(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesCredit")>
        Public Event SalesCreditCustomerChanged As SalesCreditCustomerChangedEventHandler
        Public Delegate Sub SalesCreditCustomerChangedEventHandler(transaction As SalesCredit, e As BreakpointEventArgs)

        ''' <summary>
        ''' Raised by the credit's own code, which passes the transaction itself as the first
        ''' argument.
        ''' </summary>
        Public Overloads Sub OnSalesCreditCustomerChanged(transaction As SalesCredit, e As BreakpointEventArgs)
            RaiseEvent SalesCreditCustomerChanged(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesCredit")>
        Public Event BeforeSalesCreditSave As BeforeSalesCreditSaveEventHandler
        ''' <summary>
        ''' Shares the cancel-style argument type of BeforeSalesReturnProcess, so handlers follow
        ''' the same pattern for both transaction types.
        ''' </summary>
        Public Delegate Sub BeforeSalesCreditSaveEventHandler(transaction As SalesCredit, e As BreakpointCancelEventArgs)

#End Region

    End Class

End Namespace
