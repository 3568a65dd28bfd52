Namespace Admin.Breakpoints
Partial Public Class InventoryLedgerBreakpoints
    Inherits Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointModuleBase

#Region " Events "

#Region " Manufacture Order "

#Region " Cells "

    ''' <summary>
    ''' Fires when the value of a cell is changed.
    ''' </summary>
    ''' <param name="sender">Sender is the transaction object.</param>
    ''' <param name="e">e is the <see cref="BreakpointCellValueChangedEventArgs(Of T)"/> object.</param>
    <BreakpointEventCategory("ManufactureOrder")>
    Public Event ManufactureOrderCellValueChanged As ManufactureOrderCellValueChangedEventHandler
    Public Delegate Sub ManufactureOrderCellValueChangedEventHandler(transaction As Inventory.Transaction.ManufactureOrder, e As BreakpointCellValueChangedEventArgs(Of Inventory.Transaction.ManufactureOrderLine))

    Public Sub OnManufactureOrderCellValueChanged(transaction As Inventory.Transaction.ManufactureOrder, e As BreakpointCellValueChangedEventArgs(Of Inventory.Transaction.ManufactureOrderLine))
        ' With no handler attached, RaiseEvent does nothing, so no check for subscribers is needed
        ' first.
        RaiseEvent ManufactureOrderCellValueChanged(transaction, e)
    End Sub

    ''' <summary>
    ''' Fires before the default cell repository is selected to disable the default cell repository.
    ''' </summary>
    ''' <param name="sender">Sender is the transaction object.</param>
    ''' <param name="e">e is the <see cref="BreakpointCellRepositoryEventArgs(Of T)"/> object.</param>
    <BreakpointEventCategory("ManufactureOrder")>
    Public Event ManufactureOrderDisableCustomCellRepository As ManufactureOrderDisableCustomCellRepositoryEventHandler
    Public Delegate Sub ManufactureOrderDisableCustomCellRepositoryEventHandler(transaction As Inventory.Transaction.ManufactureOrder, e As BreakpointCellRepositoryEventArgs(Of Inventory.Transaction.ManufactureOrderLine))

    Public Sub OnManufactureOrderDisableCustomCellRepository(transaction As Inventory.Transaction.ManufactureOrder, e As BreakpointCellRepositoryEventArgs(Of Inventory.Transaction.ManufactureOrderLine))
        ' This event and the use event below take the same args type; only which event is raised
        ' tells subscribers apart.
        RaiseEvent ManufactureOrderDisableCustomCellRepository(transaction, e)
    End Sub

    ''' <summary>
    ''' Fires before the default repository is chosen.
    ''' </summary>
    ''' <param name="sender">Sender is the transaction object.</param>
    ''' <param name="e">e is the <see cref="BreakpointCellRepositoryEventArgs(Of T)"/> object.</param>
    <BreakpointEventCategory("ManufactureOrder")>
    Public Event ManufactureOrderUseCustomCellRepository As ManufactureOrderUseCustomCellRepositoryEventHandler
    Public Delegate Sub ManufactureOrderUseCustomCellRepositoryEventHandler(transaction As Inventory.Transaction.ManufactureOrder, e As BreakpointCellRepositoryEventArgs(Of Inventory.Transaction.ManufactureOrderLine))

    Public Sub OnManufactureOrderUseCustomCellRepository(transaction As Inventory.Transaction.ManufactureOrder, e As BreakpointCellRepositoryEventArgs(Of Inventory.Transaction.ManufactureOrderLine))
        RaiseEvent ManufactureOrderUseCustomCellRepository(transaction, e)
    End Sub

    ''' <summary>
    ''' Fires when a button in a repository is clicked.
    ''' </summary>
    ''' <param name="sender">Sender is the transaction object.</param>
    ''' <param name="e">e is the <see cref="BreakpointCellRepositoryClickEventArgs(Of T)"/> object.</param>
    <BreakpointEventCategory("ManufactureOrder")>
    Public Event ManufactureOrderUseCustomRepositoryButtonClick As ManufactureOrderUseCustomRepositoryButtonClickEventHandler
    Public Delegate Sub ManufactureOrderUseCustomRepositoryButtonClickEventHandler(transaction As Inventory.Transaction.ManufactureOrder, e As BreakpointCellRepositoryClickEventArgs(Of Inventory.Transaction.ManufactureOrderLine))

    Public Sub OnManufactureOrderUseCustomRepositoryButtonClick(transaction As Inventory.Transaction.ManufactureOrder, e As BreakpointCellRepositoryClickEventArgs(Of Inventory.Transaction.ManufactureOrderLine))
        ' Handlers are called in the order they were attached with AddHandler, each with the same
        ' transaction and e.
        RaiseEvent ManufactureOrderUseCustomRepositoryButtonClick(transaction, e)
    End Sub

#End Region

    ''' <summary>
    ''' Fires when a user opens a manufacture order.
    ''' </summary>
    ''' <param name="sender">Sender is the transaction object.</param>
    ''' <param name="e">e is the <see cref="BreakpointOpenEventArgs"/> object.</param>
    <BreakpointEventCategory("ManufactureOrder")>
    Public Event AfterManufactureOrderOpen As AfterManufactureOrderOpenEventHandler
    Public Delegate Sub AfterManufactureOrderOpenEventHandler(transaction As Inventory.Transaction.ManufactureOrder, e As BreakpointOpenEventArgs)

    Public Sub OnAfterManufactureOrderOpen(transaction As Inventory.Transaction.ManufactureOrder, e As BreakpointOpenEventArgs)
        RaiseEvent AfterManufactureOrderOpen(transaction, e)
    End Sub

    ''' <summary>
    ''' Fires when the manufacture order is added (but not saved).
    ''' </summary>
    ''' <param name="sender">Sender is the transaction object.</param>
    ''' <param name="e">e is the <see cref="BreakpointAddEventArgs"/> object.</param>
    <BreakpointEventCategory("ManufactureOrder")>
    Public Event AfterManufactureOrderAdd As AfterManufactureOrderAddEventHandler
    Public Delegate Sub AfterManufactureOrderAddEventHandler(transaction As Inventory.Transaction.ManufactureOrder, e As BreakpointAddEventArgs)

    Public Sub OnAfterManufactureOrderAdd(transaction As Inventory.Transaction.ManufactureOrder, e As BreakpointAddEventArgs)
        ' Callers raise this before the order is saved, so handlers must not assume it has been
        ' saved.
        RaiseEvent AfterManufactureOrderAdd(transaction, e)
    End Sub

#End Region

#Region " Manufacture Issue "

    ''' <summary>
    ''' Fires when a user adds a new manufacture issue from Manufacture Order.
    ''' </summary>
    ''' <param name="sender">Sender is the transaction object.</param>
    ''' <param name="e">e is the <see cref="BreakpointEventArgs"/> object.</param>
    <BreakpointEventCategory("ManufactureIssue")>
    Public Event AfterManufactureIssueNew As AfterManufactureIssueNewEventHandler
    Public Delegate Sub AfterManufactureIssueNewEventHandler(transaction As Inventory.Transaction.ManufactureIssue, e As BreakpointEventArgs)

    ''' <summary>
    ''' The sender is the new ManufactureIssue, not the ManufactureOrder it was added from.
    ''' </summary>
    Public Sub OnAfterManufactureIssueNew(transaction As Inventory.Transaction.ManufactureIssue, e As BreakpointEventArgs)
        RaiseEvent AfterManufactureIssueNew(transaction, e)
    End Sub

    ''' <summary>
    ''' Fires when a manufacture issue is loaded.
    ''' </summary>
    ''' <param name="sender">Sender is the transaction object.</param>
    ''' <param name="e">e is the <see cref="BreakpointEventArgs"/> object.</param>
    <BreakpointEventCategory("ManufactureIssue")>
    Public Event AfterManufactureIssueLoaded As AfterManufactureIssueLoadedEventHandler
    Public Delegate Sub AfterManufactureIssueLoadedEventHandler(transaction As Inventory.Transaction.ManufactureIssue, e As BreakpointEventArgs)

    Public Sub OnAfterManufactureIssueLoaded(transaction As Inventory.Transaction.ManufactureIssue, e As BreakpointEventArgs)
        RaiseEvent AfterManufactureIssueLoaded(transaction, e)
    End Sub

    ''' <summary>
    ''' Fires before saving the manufacture issue when the user selects the Save button.
    ''' </summary>
    ''' <param name="sender">Sender is the transaction object.</param>
    ''' <param name="e">e is the <see cref="BreakpointCancelEventArgs"/> object.</param>
    <BreakpointEventCategory("ManufactureIssue")>
    Public Event BeforeManufactureIssueSave As BeforeManufactureIssueSaveEventHandler
    Public Delegate Sub BeforeManufactureIssueSaveEventHandler(transaction As Inventory.Transaction.ManufactureIssue, e As BreakpointCancelEventArgs)

    Public Sub OnBeforeManufactureIssueSave(transaction As Inventory.Transaction.ManufactureIssue, e As BreakpointCancelEventArgs)
        ' This only raises the event and saves nothing. Handlers run one at a time on the calling
        ' thread and all finish before this returns, so the caller may only act on e after that.
        ' An exception in one handler skips the rest and reaches the caller.
        RaiseEvent BeforeManufactureIssueSave(transaction, e)
    End Sub

    ''' <summary>
    ''' Fires after saving the manufacture issue when the user selects the Save button.
    ''' </summary>
    ''' <param name="sender">Sender is the transaction object.</param>
    ''' <param name="e">e is the <see cref="BreakpointEventArgs"/> object.</param>
    <BreakpointEventCategory("ManufactureIssue")>
    Public Event AfterManufactureIssueSave As AfterManufactureIssueSaveEventHandler
    Public Delegate Sub AfterManufactureIssueSaveEventHandler(transaction As Inventory.Transaction.ManufactureIssue, e As BreakpointEventArgs)

    Public Sub OnAfterManufactureIssueSave(transaction As Inventory.Transaction.ManufactureIssue, e As BreakpointEventArgs)
        ' Callers raise this after the save has finished, so handlers see the transaction as
        ' saved.
        RaiseEvent AfterManufactureIssueSave(transaction, e)
    End Sub

    ''' <summary>
    ''' Fires before processing the manufacture issue when the user selects the Process button.
    ''' </summary>
    ''' <param name="sender">Sender is the transaction object.</param>
    ''' <param name="e">e is the <see cref="BreakpointCancelEventArgs"/> object.</param>
    <BreakpointEventCategory("ManufactureIssue")>
    Public Event BeforeManufactureIssueProcess As BeforeManufactureIssueProcessEventHandler
    Public Delegate Sub BeforeManufactureIssueProcessEventHandler(transaction As Inventory.Transaction.ManufactureIssue, e As BreakpointCancelEventArgs)

    Public Sub OnBeforeManufactureIssueProcess(transaction As Inventory.Transaction.ManufactureIssue, e As BreakpointCancelEventArgs)
        ' This raises the event and processes nothing. The caller must call it before processing,
        ' so that e is read only after every subscriber has run.
        RaiseEvent BeforeManufactureIssueProcess(transaction, e)
    End Sub

    ''' <summary>
    ''' Fires after processing the manufacture issue when the user selects the Process button.
    ''' </summary>
    ''' <param name="sender">Sender is the transaction object.</param>
    ''' <param name="e">e is the <see cref="BreakpointEventArgs"/> object.</param>
    <BreakpointEventCategory("ManufactureIssue")>
    Public Event AfterManufactureIssueProcess As AfterManufactureIssueProcessEventHandler
    Public Delegate Sub AfterManufactureIssueProcessEventHandler(transaction As Inventory.Transaction.ManufactureIssue, e As BreakpointEventArgs)

    Public Sub OnAfterManufactureIssueProcess(transaction As Inventory.Transaction.ManufactureIssue, e As BreakpointEventArgs)
        ' Callers raise this after processing has finished; it pairs with the before event above.
        RaiseEvent AfterManufactureIssueProcess(transaction, e)
    End Sub

    ''' <summary>
    ''' Fires when loading custom ribbon buttons.
    ''' </summary>
    ''' <param name="sender">Sender is the ribbon object.</param>
    ''' <param name="e">e is the <see cref="BreakpointCustomRibbonButtonRegisterEventArgs"/> object.</param>
    <BreakpointEventCategory("ManufactureIssue")>
    Public Event ManufactureIssueCustomRibbonButtonRegister As ManufactureIssueCustomRibbonButtonRegisterEventHandler

    Public Sub OnManufactureIssueCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
        ' Unlike the transaction events, sender is passed on as a plain Object, so handlers must
        ' cast it to the ribbon type themselves.
        RaiseEvent ManufactureIssueCustomRibbonButtonRegister(sender, e)
    End Sub

#End Region

#End Region

End Class
End Namespace
