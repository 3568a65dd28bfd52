Imports Csla
Imports Calvefen.Vision.Platform.Debtors.Transaction

Namespace Admin.Breakpoints
    Partial Public Class DebtorLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region " Sales Credit Save "

        ''' <summary>
        ''' Handlers run one after another, in the order they were attached, and all get this same
        ''' e. Whatever cancel state the last handler leaves is what the caller reads once this
        ''' returns. With no handler attached, RaiseEvent does nothing and e comes back unchanged.
        ''' </summary>
        Public Sub OnBeforeSalesCreditSave(transaction As SalesCredit, e As BreakpointCancelEventArgs)
            RaiseEvent BeforeSalesCreditSave(transaction, e)
        End Sub

        ''' <summary>
        '''  Occurs just after the SalesCredit is saved
        ''' </summary>
        <BreakpointEventCategory("SalesCredit")>
        Public Event AfterSalesCreditSave As AfterSalesCreditSaveEventHandler
        Public Delegate Sub AfterSalesCreditSaveEventHandler(transaction As SalesCredit, e As BreakpointEventArgs)
        ''' <summary>
        ''' The After raisers pass plain BreakpointEventArgs, which carries no cancel type like the
        ''' Before raisers use.
        ''' </summary>
        Public Sub OnAfterSalesCreditSave(transaction As SalesCredit, e As BreakpointEventArgs)
            RaiseEvent AfterSalesCreditSave(transaction, e)
        End Sub

#End Region

#Region " Sales Credit Process "

        ''' <summary>
        ''' Occurs just before the Sales Credit is processed.  Allows dynamic control of the processing screen.
        ''' </summary>
        <BreakpointEventCategory("SalesCredit")>
        Public Event BeforeSalesCreditProcess As BeforeSalesCreditProcessEventHandler
        Public Delegate Sub BeforeSalesCreditProcessEventHandler(transaction As SalesCredit, e As BreakpointCancelEventArgs)
        ''' <summary>
        ''' This follows the same rule as the save raiser: one shared e for every handler. A handler
        ''' that throws stops the handlers after it, and the exception reaches whoever called this
        ''' method.
        ''' </summary>
        Public Sub OnBeforeSalesCreditProcess(transaction As SalesCredit, e As BreakpointCancelEventArgs)
            RaiseEvent BeforeSalesCreditProcess(transaction, e)
        End Sub

        ''' <summary>
        '''  Occurs just after the SalesCredit is Processed.
        ''' </summary>
        <BreakpointEventCategory("SalesCredit")>
        Public Event AfterSalesCreditProcess As AfterSalesCreditProcessEventHandler
        Public Delegate Sub AfterSalesCreditProcessEventHandler(transaction As SalesCredit, e As BreakpointEventArgs)
        Public Sub OnAfterSalesCreditProcess(transaction As SalesCredit, e As BreakpointEventArgs)
            RaiseEvent AfterSalesCreditProcess(transaction, e)
        End Sub

#End Region

#Region " Sales Credit Payment "

        ''' <summary>
        ''' Occurs just before the Sales Credit is saved-and-processed.  Allows dynamic control of the Sales Credit payment.
        ''' </summary>
        <BreakpointEventCategory("SalesCredit")>
        Public Event BeforeSalesCreditPayAndProcess As BeforeSalesCreditPayAndProcessEventHandler
        Public Delegate Sub BeforeSalesCreditPayAndProcessEventHandler(transaction As SalesCredit, e As BreakpointCancelEventArgs)
        ''' <summary>
        ''' This passes a BreakpointCancelEventArgs, so any handler can change e before the caller
        ''' resumes, and later handlers see what earlier ones did.
        ''' </summary>
        Public Sub OnBeforeSalesCreditPayAndProcess(transaction As SalesCredit, e As BreakpointCancelEventArgs)
            RaiseEvent BeforeSalesCreditPayAndProcess(transaction, e)
        End Sub
        ''' <summary>
        ''' Occurs when a custom ribbon button must be registered for the SalesCredit.
        ''' </summary>
        <BreakpointEventCategory("SalesCredit")>
        Public Event SalesCreditCustomRibbonButtonRegister As SalesCreditCustomRibbonButtonRegisterEventHandler
        ''' <summary>
        ''' Unlike the other raisers here, sender is typed as Object rather than SalesCredit, so
        ''' handlers cannot assume which object they receive.
        ''' </summary>
        Public Sub OnSalesCreditCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent SalesCreditCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' Occurs on click of a button previously defined by the InfoPath Manager using the SalesCreditCustomRibbonButtonRegister event.
        ''' </summary>
        ''' <param name="transaction"></param>
        ''' <param name="e"></param>
        <BreakpointEventCategory("SalesCredit")>
        Public Event SalesCreditCustomRibbonButtonClick As SalesCreditCustomRibbonButtonClickEventHandler
        Public Delegate Sub SalesCreditCustomRibbonButtonClickEventHandler(transaction As SalesCredit, e As BreakpointCustomRibbonButtonClickEventArgs)
        Public Sub OnSalesCreditCustomRibbonButtonClick(transaction As SalesCredit, e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent SalesCreditCustomRibbonButtonClick(transaction, e)
        End Sub
        ''' <summary>
        ''' Allows to dynamically change the value of the specific inventory transaction cell (means Quantity) based on own business logic.
        ''' It's fired after the item (means SalesCreditLine) has been allocated to the transaction.
        ''' </summary>
        ''' <param name="transaction">Current transaction being processed.</param>
        ''' <param name="e">Event details.</param>
        <BreakpointEventCategory("SalesCredit")>
        Public Event SalesCreditCellValueChanged As SalesCreditCellValueChangedEventHandler
        Public Delegate Sub SalesCreditCellValueChangedEventHandler(transaction As SalesCredit, e As BreakpointCellValueChangedEventArgs(Of SalesCreditLine))

        ''' <summary>
        ''' The argument is typed to SalesCreditLine, so handlers of this event receive line-level
        ''' details through e rather than through the transaction parameter.
        ''' </summary>
        Public Sub OnSalesCreditCellValueChanged(transaction As SalesCredit, e As BreakpointCellValueChangedEventArgs(Of SalesCreditLine))
            RaiseEvent SalesCreditCellValueChanged(transaction, e)
        End Sub

        ''' <summary>
        ''' Provides support to disable the grid add new row when the transaction for a Customer or an Item has been selected.
        ''' </summary>
        ''' <param name="transaction">Current transaction being processed.</param>
        ''' <param name="e">Event details.</param>
        <BreakpointEventCategory("SalesCredit")>
        Public Event SalesCreditDisableCustomCellRepository As SalesCreditDisableCustomCellRepositoryEventHandler
        Public Delegate Sub SalesCreditDisableCustomCellRepositoryEventHandler(transaction As SalesCredit, e As BreakpointCellRepositoryEventArgs(Of SalesCreditLine))

        ''' <summary>
        ''' This takes the same argument type as OnSalesCreditUseCustomCellRepository. Only the
        ''' event raised tells the two apart, so attaching a handler to the wrong one still
        ''' compiles.
        ''' </summary>
        Public Sub OnSalesCreditDisableCustomCellRepository(transaction As SalesCredit, e As BreakpointCellRepositoryEventArgs(Of SalesCreditLine))
            RaiseEvent SalesCreditDisableCustomCellRepository(transaction, e)
        End Sub

        ''' <summary>
        ''' Occurs when a custom cell repository must be defined for a Item.
        ''' </summary>
        ''' <param name="transaction">Current transaction being processed.</param>
        ''' <param name="e">Event details.</param>
        <BreakpointEventCategory("SalesCredit")>
        Public Event SalesCreditUseCustomCellRepository As SalesCreditUseCustomCellRepositoryEventHandler
        Public Delegate Sub SalesCreditUseCustomCellRepositoryEventHandler(transaction As SalesCredit, e As BreakpointCellRepositoryEventArgs(Of SalesCreditLine))

        Public Sub OnSalesCreditUseCustomCellRepository(transaction As SalesCredit, e As BreakpointCellRepositoryEventArgs(Of SalesCreditLine))
            RaiseEvent SalesCreditUseCustomCellRepository(transaction, e)
        End Sub

        ''' <summary>
        ''' Occurs on the click of a custom cell repository being used to allocate items to the Sales Credit
        ''' </summary>
        ''' <param name="transaction">Sales Credit transaction.</param>
        ''' <param name="e">Event details.</param>
        <BreakpointEventCategory("SalesCredit")>
        Public Event SalesCreditUseCustomRepositoryButtonClick As SalesCreditUseCustomRepositoryButtonClickEventHandler
        Public Delegate Sub SalesCreditUseCustomRepositoryButtonClickEventHandler(transaction As SalesCredit, e As BreakpointCellRepositoryClickEventArgs(Of SalesCreditLine))
        Public Sub OnSalesCreditUseCustomRepositoryButtonClick(transaction As SalesCredit, e As BreakpointCellRepositoryClickEventArgs(Of SalesCreditLine))
            RaiseEvent SalesCreditUseCustomRepositoryButtonClick(transaction, e)
        End Sub

        ''' <summary>
        '''  Occurs just after the Sales Credit is Opens.
        ''' </summary>
        <BreakpointEventCategory("SalesCredit")>
        Public Event AfterSalesCreditOpen As AfterSalesCreditOpenEventHandler
        Public Delegate Sub AfterSalesCreditOpenEventHandler(transaction As SalesCredit, e As BreakpointOpenEventArgs)

        Public Sub OnAfterSalesCreditOpen(transaction As SalesCredit, e As BreakpointOpenEventArgs)
            RaiseEvent AfterSalesCreditOpen(transaction, e)
        End Sub

        ''' <summary>
        '''  Occurs just after the SalesCredit is Added.
        ''' </summary>
        <BreakpointEventCategory("SalesCredit")>
        Public Event AfterSalesCreditAdd As AfterSalesCreditAddEventHandler
        Public Delegate Sub AfterSalesCreditAddEventHandler(transaction As SalesCredit, e As BreakpointAddEventArgs)

        Public Sub OnAfterSalesCreditAdd(transaction As SalesCredit, e As BreakpointAddEventArgs)
            RaiseEvent AfterSalesCreditAdd(transaction, e)
        End Sub

#End Region

#Region " Customer Journal "

        ''' <summary>
        '''  Occurs just after the Customer Journal is New/Saved.
        ''' </summary>
        <BreakpointEventCategory("CustomerJournal")>
        Public Event AfterCustomerJournalNew As AfterCustomerJournalNewEventHandler
        Public Delegate Sub AfterCustomerJournalNewEventHandler(transaction As CustomerJournal, e As BreakpointEventArgs)
        ''' <summary>
        ''' This is the only raiser here that takes a CustomerJournal. Its handler type,
        ''' AfterCustomerJournalNewEventHandler, is separate from every SalesCredit handler.
        ''' </summary>
        Public Sub OnAfterCustomerJournalNew(transaction As CustomerJournal, e As BreakpointEventArgs)
            RaiseEvent AfterCustomerJournalNew(transaction, e)
        End Sub

#End Region

    End Class

End Namespace
