' Exposes stock transfer and stock allocation breakpoints as public events on the
' InventoryLedgerBreakpoints module, tagging most of them with a BreakpointEventCategory string of
' either "StockTransfer" or "StockAllocation". Control flows one way. Code that holds a
' transaction calls the matching On... method, which raises the event to the attached handlers on
' the calling thread and returns once they finish. No state is kept between calls. Handlers only
' receive the transaction or sender and the event-args object passed in.
Namespace Admin.Breakpoints
Partial Public Class InventoryLedgerBreakpoints
    Inherits BreakpointModuleBase

#Region " Stock Transfer "

#Region " Event: AfterStockTransferProcess "

    ''' <summary>
    ''' Handlers here get a plain BreakpointEventArgs rather than a process-specific args type. If
    ''' nothing is attached, RaiseEvent does nothing, so callers need no check for subscribers
    ''' before calling.
    ''' </summary>
    Public Sub OnAfterStockTransferProcess(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.StockTransfer, _
                                ByVal e As BreakpointEventArgs)
        ' Raise the named breakpoint into the pipeline.
        RaiseEvent AfterStockTransferProcess(transaction, e)
    End Sub

#End Region

#Region " Event: StockTransferCustomRibbonButtonRegister "
    ''' <summary>
    ''' The category string must match the one on the other stock transfer events exactly. In this
    ''' file it is the only marker that sets these events apart from the "StockAllocation" ones.
    ''' </summary>
    <BreakpointEventCategory("StockTransfer")> _
    Public Event StockTransferCustomRibbonButtonRegister As StockTransferCustomRibbonButtonRegisterEventHandler

    ''' <summary>
    ''' Passes sender as Object rather than a StockTransfer. Unless handlers of the register
    ''' breakpoint cast sender, they get no typed transaction, unlike the click breakpoint below.
    ''' </summary>
    Public Sub OnStockTransferCustomRibbonButtonRegister(ByVal sender As Object, _
                                          ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
        ' Raise the named breakpoint into the pipeline.
        RaiseEvent StockTransferCustomRibbonButtonRegister(sender, e)
    End Sub

#End Region

#Region " Event: StockTransferCustomRibbonButtonClick "
    <BreakpointEventCategory("StockTransfer")> _
    Public Event StockTransferCustomRibbonButtonClick As StockTransferCustomRibbonButtonClickEventHandler
    ''' <summary>
    ''' The delegate puts the transaction first and the click args second. The matching On method
    ''' raises the event with its arguments in that same order.
    ''' </summary>
    Public Delegate Sub StockTransferCustomRibbonButtonClickEventHandler(transaction As Calvefen.Vision.Platform.Inventory.Transaction.StockTransfer, e As BreakpointCustomRibbonButtonClickEventArgs)

    ''' <summary>
    ''' Handlers run one after another in the order they were attached. If one throws, the later
    ''' handlers are skipped and the exception reaches whoever called this method.
    ''' </summary>
    Public Sub OnStockTransferCustomRibbonButtonClick(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.StockTransfer, _
                                ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
        ' Raise the named breakpoint into the pipeline.
        RaiseEvent StockTransferCustomRibbonButtonClick(transaction, e)
    End Sub

#End Region

#Region " Event: StockTransferCellValueChanged "
    <BreakpointEventCategory("StockTransfer")> _
    Public Event StockTransferCellValueChanged As StockTransferCellValueChangedEventHandler
    ''' <summary>
    ''' The args are generic over StockTransferLine, so handlers get the edited line's args already
    ''' typed for a transfer line, next to the whole transaction.
    ''' </summary>
    Public Delegate Sub StockTransferCellValueChangedEventHandler(transaction As Calvefen.Vision.Platform.Inventory.Transaction.StockTransfer, e As BreakpointCellValueChangedEventArgs(Of Calvefen.Vision.Platform.Inventory.Transaction.StockTransferLine))

    Public Sub OnStockTransferCellValueChanged(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.StockTransfer, _
                                ByVal e As BreakpointCellValueChangedEventArgs(Of Calvefen.Vision.Platform.Inventory.Transaction.StockTransferLine))
        ' Raise the named breakpoint into the pipeline.
        RaiseEvent StockTransferCellValueChanged(transaction, e)
    End Sub

#End Region

#Region " Event: StockTransferDisableCustomCellRepository "
    ''' <summary>
    ''' This event and the Use event below share the delegate shape and the args type
    ''' BreakpointCellRepositoryEventArgs(Of StockTransferLine). Only the event name tells them
    ''' apart, so attaching a handler to the wrong one still compiles.
    ''' </summary>
    <BreakpointEventCategory("StockTransfer")> _
    Public Event StockTransferDisableCustomCellRepository As StockTransferDisableCustomCellRepositoryEventHandler
    Public Delegate Sub StockTransferDisableCustomCellRepositoryEventHandler(transaction As Calvefen.Vision.Platform.Inventory.Transaction.StockTransfer, e As BreakpointCellRepositoryEventArgs(Of Calvefen.Vision.Platform.Inventory.Transaction.StockTransferLine))

    ''' <summary>
    ''' The caller picks which of the Disable and Use breakpoints fires by which On method it calls.
    ''' Both forward the same kind of args unchanged.
    ''' </summary>
    Public Sub OnStockTransferDisableCustomCellRepository(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.StockTransfer, _
                                ByVal e As BreakpointCellRepositoryEventArgs(Of Calvefen.Vision.Platform.Inventory.Transaction.StockTransferLine))
        ' Raise the named breakpoint into the pipeline.
        RaiseEvent StockTransferDisableCustomCellRepository(transaction, e)
    End Sub

#End Region

#Region " Event: StockTransferUseCustomCellRepository "
    <BreakpointEventCategory("StockTransfer")> _
    Public Event StockTransferUseCustomCellRepository As StockTransferUseCustomCellRepositoryEventHandler
    Public Delegate Sub StockTransferUseCustomCellRepositoryEventHandler(transaction As Calvefen.Vision.Platform.Inventory.Transaction.StockTransfer, e As BreakpointCellRepositoryEventArgs(Of Calvefen.Vision.Platform.Inventory.Transaction.StockTransferLine))

    Public Sub OnStockTransferUseCustomCellRepository(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.StockTransfer, _
                                ByVal e As BreakpointCellRepositoryEventArgs(Of Calvefen.Vision.Platform.Inventory.Transaction.StockTransferLine))
        ' Raise the named breakpoint into the pipeline.
        RaiseEvent StockTransferUseCustomCellRepository(transaction, e)
    End Sub

#End Region

#Region " Event: StockTransferUseCustomRepositoryButtonClick "
    <BreakpointEventCategory("StockTransfer")> _
    Public Event StockTransferUseCustomRepositoryButtonClick As StockTransferUseCustomRepositoryButtonClickEventHandler
    ''' <summary>
    ''' The click breakpoint uses BreakpointCellRepositoryClickEventArgs rather than the plain
    ''' repository args. A handler written for the Disable or Use events therefore cannot be
    ''' attached here as is.
    ''' </summary>
    Public Delegate Sub StockTransferUseCustomRepositoryButtonClickEventHandler(transaction As Calvefen.Vision.Platform.Inventory.Transaction.StockTransfer, e As BreakpointCellRepositoryClickEventArgs(Of Calvefen.Vision.Platform.Inventory.Transaction.StockTransferLine))

    Public Sub OnStockTransferUseCustomRepositoryButtonClick(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.StockTransfer, _
                                ByVal e As BreakpointCellRepositoryClickEventArgs(Of Calvefen.Vision.Platform.Inventory.Transaction.StockTransferLine))
        ' Raise the named breakpoint into the pipeline.
        RaiseEvent StockTransferUseCustomRepositoryButtonClick(transaction, e)
    End Sub

#End Region

#Region " Event: AfterStockTransferOpen "
    <BreakpointEventCategory("StockTransfer")> _
    Public Event AfterStockTransferOpen As AfterStockTransferOpenEventHandler
    ''' <summary>
    ''' BreakpointOpenEventArgs is specific to this breakpoint, so open handlers have a signature
    ''' unlike the add handlers below.
    ''' </summary>
    Public Delegate Sub AfterStockTransferOpenEventHandler(transaction As Calvefen.Vision.Platform.Inventory.Transaction.StockTransfer, e As BreakpointOpenEventArgs)

    Public Sub OnAfterStockTransferOpen(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.StockTransfer, _
                                ByVal e As BreakpointOpenEventArgs)
        ' Raise the named breakpoint into the pipeline.
        RaiseEvent AfterStockTransferOpen(transaction, e)
    End Sub

#End Region

#Region " Event: AfterStockTransferAdd "
    <BreakpointEventCategory("StockTransfer")> _
    Public Event AfterStockTransferAdd As AfterStockTransferAddEventHandler
    Public Delegate Sub AfterStockTransferAddEventHandler(transaction As Calvefen.Vision.Platform.Inventory.Transaction.StockTransfer, e As BreakpointAddEventArgs)

    ''' <summary>
    ''' Like every On method here, this one adds no logic of its own. Any work happens in the
    ''' handlers, and the transaction reaches them exactly as the caller passed it in.
    ''' </summary>
    Public Sub OnAfterStockTransferAdd(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.StockTransfer, _
                                ByVal e As BreakpointAddEventArgs)
        ' Raise the named breakpoint into the pipeline.
        RaiseEvent AfterStockTransferAdd(transaction, e)
    End Sub

#End Region

#End Region

#Region " Stock Allocation "

#Region " Event: AfterStockAllocationLoaded "
    ''' <summary>
    ''' From here on, the events carry an AllocateStock transaction instead of a StockTransfer,
    ''' under the "StockAllocation" category.
    ''' </summary>
    <BreakpointEventCategory("StockAllocation")> _
    Public Event AfterStockAllocationLoaded As AfterStockAllocationLoadedEventHandler

    Public Sub OnAfterStockAllocationLoaded(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.AllocateStock, _
                                ByVal e As BreakpointEventArgs)
        ' Raise the named breakpoint into the pipeline.
        RaiseEvent AfterStockAllocationLoaded(transaction, e)
    End Sub

#End Region

#Region " Event: BeforeStockAllocationSave "
    <BreakpointEventCategory("StockAllocation")> _
    Public Event BeforeStockAllocationSave As BeforeStockAllocationSaveEventHandler

    ''' <summary>
    ''' Only this breakpoint uses BreakpointCancelEventArgs, while its After counterpart uses plain
    ''' BreakpointEventArgs. Callers raise it ahead of the save so handlers act on e before the save
    ''' happens.
    ''' </summary>
    Public Sub OnBeforeStockAllocationSave(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.AllocateStock, _
                                ByVal e As BreakpointCancelEventArgs)
        ' Raise the named breakpoint into the pipeline.
        RaiseEvent BeforeStockAllocationSave(transaction, e)
    End Sub

#End Region

#Region " Event: AfterStockAllocationSave "
    <BreakpointEventCategory("StockAllocation")> _
    Public Event AfterStockAllocationSave As AfterStockAllocationSaveEventHandler

    ''' <summary>
    ''' With plain BreakpointEventArgs, handlers of the after-save breakpoint get the same args type
    ''' as the load breakpoint. They have no cancel-typed args here.
    ''' </summary>
    Public Sub OnAfterStockAllocationSave(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.AllocateStock, _
                                ByVal e As BreakpointEventArgs)
        ' Raise the named breakpoint into the pipeline.
        RaiseEvent AfterStockAllocationSave(transaction, e)
    End Sub

#End Region

#Region " Event: StockAllocationCustomRibbonButtonRegister "
    <BreakpointEventCategory("StockAllocation")> _
    Public Event StockAllocationCustomRibbonButtonRegister As StockAllocationCustomRibbonButtonRegisterEventHandler

    ''' <summary>
    ''' As on the stock transfer side, the register breakpoint forwards an untyped sender instead of
    ''' the AllocateStock transaction.
    ''' </summary>
    Public Sub OnStockAllocationCustomRibbonButtonRegister(ByVal sender As Object, _
                                          ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
        ' Raise the named breakpoint into the pipeline.
        RaiseEvent StockAllocationCustomRibbonButtonRegister(sender, e)
    End Sub

#End Region

#Region " Event: StockAllocationCustomRibbonButtonClick "
    <BreakpointEventCategory("StockAllocation")> _
    Public Event StockAllocationCustomRibbonButtonClick As StockAllocationCustomRibbonButtonClickEventHandler

    ''' <summary>
    ''' Mirrors the stock transfer click breakpoint, with the same
    ''' BreakpointCustomRibbonButtonClickEventArgs. A handler written against that args type can
    ''' read e the same way for either transaction kind.
    ''' </summary>
    Public Sub OnStockAllocationCustomRibbonButtonClick(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.AllocateStock, _
                                ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
        ' Raise the named breakpoint into the pipeline.
        RaiseEvent StockAllocationCustomRibbonButtonClick(transaction, e)
    End Sub

#End Region

#End Region


End Class
End Namespace
