' Declares the stocktake and stock transfer hook points of the inventory breakpoint module. Each
' event is paired with a public On... raiser that only forwards its arguments to RaiseEvent.
' Visual Basic allows RaiseEvent only inside the declaring class, so code that loads, saves,
' processes or opens a transaction calls these raisers to reach subscribers. Handlers receive the
' transaction and an arguments object, and Before... events use a cancel-style argument that the
' caller can inspect once the raiser returns. Raising an event with no handlers attached does
' nothing.
Namespace Admin.Breakpoints
    Partial Public Class InventoryLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region "Cross Silo Events"

#Region "Stocktake"

#Region "Events"
        ''' <summary>
        ''' Every event in this section carries the same "Stocktake" category string, and a new
        ''' stocktake event should use that identical string so it is tagged with the rest.
        ''' </summary>
        <BreakpointEventCategory("Stocktake")>
        Public Event AfterStocktakeLoaded As AfterStocktakeLoadedEventHandler
        ''' <summary>
        ''' After-events use plain BreakpointEventArgs, so their handlers get no cancel-style
        ''' argument and can only react to the loaded stocktake.
        ''' </summary>
        Public Delegate Sub AfterStocktakeLoadedEventHandler(transaction As Inventory.Transaction.Stocktake, e As BreakpointEventArgs)
        <BreakpointEventCategory("Stocktake")>
        Public Event BeforeStocktakeSave As BeforeStocktakeSaveEventHandler
        ''' <summary>
        ''' Handlers run in the order they were attached, and all of them receive the same
        ''' BreakpointCancelEventArgs instance, so a later handler sees whatever an earlier one set
        ''' on it.
        ''' </summary>
        Public Delegate Sub BeforeStocktakeSaveEventHandler(transaction As Inventory.Transaction.Stocktake, e As BreakpointCancelEventArgs)
        <BreakpointEventCategory("Stocktake")>
        Public Event AfterStocktakeSave As AfterStocktakeSaveEventHandler
        Public Delegate Sub AfterStocktakeSaveEventHandler(transaction As Inventory.Transaction.Stocktake, e As BreakpointEventArgs)
        <BreakpointEventCategory("Stocktake")>
        Public Event BeforeStocktakeProcess As BeforeStocktakeProcessEventHandler
        Public Delegate Sub BeforeStocktakeProcessEventHandler(transaction As Inventory.Transaction.Stocktake, e As BreakpointCancelEventArgs)
        <BreakpointEventCategory("Stocktake")>
        Public Event AfterStocktakeProcess As AfterStocktakeProcessEventHandler
        Public Delegate Sub AfterStocktakeProcessEventHandler(transaction As Inventory.Transaction.Stocktake, e As BreakpointEventArgs)
#End Region

#Region "Raisers"
        ''' <summary>
        ''' Each raiser is a one-line pass-through that neither checks nor changes e. Any decision
        ''' made after the event therefore belongs to the calling code.
        ''' </summary>
        Public Sub OnAfterStocktakeLoaded(ByVal transaction As Inventory.Transaction.Stocktake, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterStocktakeLoaded(transaction, e)
        End Sub

        ''' <summary>
        ''' The raiser returns nothing, so the caller must read e after this call to learn what the
        ''' handlers set, and then decide whether to go ahead with the save.
        ''' </summary>
        Public Sub OnBeforeStocktakeSave(ByVal transaction As Inventory.Transaction.Stocktake, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeStocktakeSave(transaction, e)
        End Sub

        Public Sub OnAfterStocktakeSave(ByVal transaction As Inventory.Transaction.Stocktake, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterStocktakeSave(transaction, e)
        End Sub

        ''' <summary>
        ''' This follows the same pattern as the save pair: the caller raises this, inspects e, and
        ''' only then carries out the processing and raises the After event.
        ''' </summary>
        Public Sub OnBeforeStocktakeProcess(ByVal transaction As Inventory.Transaction.Stocktake, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeStocktakeProcess(transaction, e)
        End Sub

        Public Sub OnAfterStocktakeProcess(ByVal transaction As Inventory.Transaction.Stocktake, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterStocktakeProcess(transaction, e)
        End Sub
#End Region

#Region "Ribbon Events"
#Region "Register"
        <BreakpointEventCategory("Stocktake")>
        Public Event StocktakeCustomRibbonButtonRegister As StocktakeCustomRibbonButtonRegisterEventHandler

        ''' <summary>
        ''' Unlike the other raisers, this one passes a plain Object sender instead of a stocktake;
        ''' both sender and e reach handlers unchanged.
        ''' </summary>
        Public Sub OnStocktakeCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent StocktakeCustomRibbonButtonRegister(sender, e)
        End Sub
#End Region

#Region "Click"
        <BreakpointEventCategory("Stocktake")>
        Public Event StocktakeCustomRibbonButtonClick As StocktakeCustomRibbonButtonClickEventHandler
        Public Delegate Sub StocktakeCustomRibbonButtonClickEventHandler(transaction As Inventory.Transaction.Stocktake, e As BreakpointCustomRibbonButtonClickEventArgs)

        ''' <summary>
        ''' Click handlers receive the current stocktake together with click-specific args, which is
        ''' the only extra information this raiser passes to them.
        ''' </summary>
        Public Sub OnStocktakeCustomRibbonButtonClick(ByVal transaction As Inventory.Transaction.Stocktake, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent StocktakeCustomRibbonButtonClick(transaction, e)
        End Sub
#End Region
#End Region

#Region "Open"
        <BreakpointEventCategory("Stocktake")>
        Public Event AfterStocktakeOpen As AfterStocktakeOpenEventHandler
        Public Delegate Sub AfterStocktakeOpenEventHandler(transaction As Inventory.Transaction.Stocktake, e As BreakpointOpenEventArgs)

        ''' <summary>
        ''' Open and add events each use their own args type, BreakpointOpenEventArgs and
        ''' BreakpointAddEventArgs, rather than the shared BreakpointEventArgs.
        ''' </summary>
        Public Sub OnAfterStocktakeOpen(ByVal transaction As Inventory.Transaction.Stocktake, ByVal e As BreakpointOpenEventArgs)
            RaiseEvent AfterStocktakeOpen(transaction, e)
        End Sub
#End Region

#Region "Add"
        <BreakpointEventCategory("Stocktake")>
        Public Event AfterStocktakeAdd As AfterStocktakeAddEventHandler
        Public Delegate Sub AfterStocktakeAddEventHandler(transaction As Inventory.Transaction.Stocktake, e As BreakpointAddEventArgs)

        Public Sub OnAfterStocktakeAdd(ByVal transaction As Inventory.Transaction.Stocktake, ByVal e As BreakpointAddEventArgs)
            RaiseEvent AfterStocktakeAdd(transaction, e)
        End Sub
#End Region

#End Region

#Region "StockTransfer"
#Region "Events"
        ''' <summary>
        ''' The stock transfer events follow the stocktake pattern and add AfterStockTransferNew for
        ''' a freshly created transfer. Each of them is tagged "StockTransfer".
        ''' </summary>
        <BreakpointEventCategory("StockTransfer")>
        Public Event AfterStockTransferNew As AfterStockTransferNewEventHandler
        Public Delegate Sub AfterStockTransferNewEventHandler(transaction As Inventory.Transaction.StockTransfer, e As BreakpointEventArgs)
        <BreakpointEventCategory("StockTransfer")>
        Public Event AfterStockTransferLoaded As AfterStockTransferLoadedEventHandler
        Public Delegate Sub AfterStockTransferLoadedEventHandler(transaction As Inventory.Transaction.StockTransfer, e As BreakpointEventArgs)

        <BreakpointEventCategory("StockTransfer")>
        Public Event BeforeStockTransferSave As BeforeStockTransferSaveEventHandler
        Public Delegate Sub BeforeStockTransferSaveEventHandler(transaction As Inventory.Transaction.StockTransfer, e As BreakpointCancelEventArgs)
        <BreakpointEventCategory("StockTransfer")>
        Public Event AfterStockTransferSave As AfterStockTransferSaveEventHandler
        Public Delegate Sub AfterStockTransferSaveEventHandler(transaction As Inventory.Transaction.StockTransfer, e As BreakpointEventArgs)

        <BreakpointEventCategory("StockTransfer")>
        Public Event BeforeStockTransferProcess As BeforeStockTransferProcessEventHandler
        Public Delegate Sub BeforeStockTransferProcessEventHandler(transaction As Inventory.Transaction.StockTransfer, e As BreakpointCancelEventArgs)
        <BreakpointEventCategory("StockTransfer")>
        Public Event AfterStockTransferProcess As AfterStockTransferProcessEventHandler
        ''' <summary>
        ''' This delegate names the transaction type by its fully qualified path, while the other
        ''' delegates use the shorter Inventory.Transaction form.
        ''' </summary>
        Public Delegate Sub AfterStockTransferProcessEventHandler(transaction As Calvefen.Vision.Platform.Inventory.Transaction.StockTransfer, e As BreakpointEventArgs)

#End Region

#Region "Raisers"
        ''' <summary>
        ''' This is raised for a new transfer, which is distinct from AfterStockTransferLoaded, so
        ''' handlers can tell a created transfer apart from one read back.
        ''' </summary>
        Public Sub OnAfterStockTransferNew(ByVal transaction As Inventory.Transaction.StockTransfer, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterStockTransferNew(transaction, e)
        End Sub

        Public Sub OnAfterStockTransferLoaded(ByVal transaction As Inventory.Transaction.StockTransfer, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterStockTransferLoaded(transaction, e)
        End Sub

        ''' <summary>
        ''' As with stocktakes, the caller must inspect e after this returns, because the raiser
        ''' itself never checks it before the save goes ahead.
        ''' </summary>
        Public Sub OnBeforeStockTransferSave(ByVal transaction As Inventory.Transaction.StockTransfer, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeStockTransferSave(transaction, e)
        End Sub

        Public Sub OnAfterStockTransferSave(ByVal transaction As Inventory.Transaction.StockTransfer, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterStockTransferSave(transaction, e)
        End Sub

        ''' <summary>
        ''' The same cancel-style args instance goes to every handler in turn, and the caller reads
        ''' its final state once the raise returns, before any processing.
        ''' </summary>
        Public Sub OnBeforeStockTransferProcess(ByVal transaction As Inventory.Transaction.StockTransfer, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeStockTransferProcess(transaction, e)
        End Sub
#End Region

#End Region

#End Region

    End Class
End Namespace
