' Exposes points in the assembly and manufacture-order lifecycle as public events, each with a
' public On method that fires it. Each On method passes its arguments unchanged to RaiseEvent.
' Handlers therefore run synchronously, in subscription order, on the caller's thread, and all
' receive the same event-args object. Before events carry a cancel-capable args type, so whatever
' a handler records on it is what the caller finds when the On method returns. This part of the
' partial class declares no fields; the only state is the subscriber list behind each event.
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction

Namespace Admin.Breakpoints

    Partial Public Class InventoryLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region " Assembly Events "

        ''' <summary>
        ''' The category attribute tags the event with the string "Assembly"; the manufacture-order
        ''' events below use "ManufactureOrder", so a new event should carry the tag of the region
        ''' it joins.
        ''' </summary>
        <BreakpointEventCategory("Assembly")>
        Public Event AfterAssemblyNew As AfterAssemblyNewEventHandler
        ''' <summary>
        ''' With no subscribers, RaiseEvent does nothing and returns normally. If a handler throws,
        ''' the exception reaches the caller of this method and later handlers for the event are
        ''' skipped.
        ''' </summary>
        Public Sub OnAfterAssemblyNew(ByVal assembly As Calvefen.Vision.Platform.Inventory.Assembly, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterAssemblyNew(assembly, e)
        End Sub

        <BreakpointEventCategory("Assembly")>
        Public Event AfterAssemblyLoaded As AfterAssemblyLoadedEventHandler
        Public Sub OnAfterAssemblyLoaded(ByVal assembly As Calvefen.Vision.Platform.Inventory.Assembly, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterAssemblyLoaded(assembly, e)
        End Sub

        <BreakpointEventCategory("Assembly")>
        Public Event BeforeAssemblySave As BeforeAssemblySaveEventHandler
        ''' <summary>
        ''' Takes BreakpointCancelEventArgs rather than BreakpointEventArgs. Because every handler
        ''' gets the same e, a later handler sees what an earlier one set on it, and its final state
        ''' is only complete after this method returns.
        ''' </summary>
        Public Sub OnBeforeAssemblySave(ByVal assembly As Calvefen.Vision.Platform.Inventory.Assembly, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeAssemblySave(assembly, e)
        End Sub

        <BreakpointEventCategory("Assembly")>
        Public Event AfterAssemblySave As AfterAssemblySaveEventHandler
        Public Sub OnAfterAssemblySave(ByVal assembly As Calvefen.Vision.Platform.Inventory.Assembly, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterAssemblySave(assembly, e)
        End Sub

        <BreakpointEventCategory("Assembly")>
        Public Event AssemblyCustomRibbonButtonRegister As AssemblyCustomRibbonButtonRegisterEventHandler
        ''' <summary>
        ''' Unlike the other assembly events, registration passes sender typed as Object instead of
        ''' an Assembly, so handlers receive no typed assembly and work from sender and e alone.
        ''' </summary>
        Public Sub OnAssemblyCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent AssemblyCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("Assembly")>
        Public Event AssemblyCustomRibbonButtonClick As AssemblyCustomRibbonButtonClickEventHandler
        ''' <summary>
        ''' The click event, by contrast, hands handlers the Assembly itself together with the click
        ''' args.
        ''' </summary>
        Public Sub OnAssemblyCustomRibbonButtonClick(ByVal assembly As Calvefen.Vision.Platform.Inventory.Assembly, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent AssemblyCustomRibbonButtonClick(assembly, e)
        End Sub

#End Region

#Region " Manufacture Order Events "

        <BreakpointEventCategory("ManufactureOrder")>
        Public Event AfterManufactureOrderNew As AfterManufactureOrderNewEventHandler
        ''' <summary>
        ''' Manufacture-order delegates are declared beside their events. Each takes the order as
        ''' transaction plus the args type its event uses, and the RaiseEvent call in the matching
        ''' On method must fit this signature exactly.
        ''' </summary>
        Public Delegate Sub AfterManufactureOrderNewEventHandler(transaction As Calvefen.Vision.Platform.Inventory.Transaction.ManufactureOrder, e As BreakpointEventArgs)
        Public Sub OnAfterManufactureOrderNew(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.ManufactureOrder, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterManufactureOrderNew(transaction, e)
        End Sub

        <BreakpointEventCategory("ManufactureOrder")>
        Public Event AfterManufactureOrderLoaded As AfterManufactureOrderLoadedEventHandler
        Public Delegate Sub AfterManufactureOrderLoadedEventHandler(transaction As Calvefen.Vision.Platform.Inventory.Transaction.ManufactureOrder, e As BreakpointEventArgs)
        Public Sub OnAfterManufactureOrderLoaded(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.ManufactureOrder, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterManufactureOrderLoaded(transaction, e)
        End Sub

        <BreakpointEventCategory("ManufactureOrder")>
        Public Event BeforeManufactureOrderSave As BeforeManufactureOrderSaveEventHandler
        Public Delegate Sub BeforeManufactureOrderSaveEventHandler(transaction As Calvefen.Vision.Platform.Inventory.Transaction.ManufactureOrder, e As BreakpointCancelEventArgs)
        Public Sub OnBeforeManufactureOrderSave(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.ManufactureOrder, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeManufactureOrderSave(transaction, e)
        End Sub

        <BreakpointEventCategory("ManufactureOrder")>
        Public Event AfterManufactureOrderSave As AfterManufactureOrderSaveEventHandler
        Public Delegate Sub AfterManufactureOrderSaveEventHandler(transaction As Calvefen.Vision.Platform.Inventory.Transaction.ManufactureOrder, e As BreakpointEventArgs)
        Public Sub OnAfterManufactureOrderSave(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.ManufactureOrder, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterManufactureOrderSave(transaction, e)
        End Sub

        ''' <summary>
        ''' Processing has its own Before/After pair, separate from the save pair, so a subscriber
        ''' to the save events is not called for processing, and the reverse.
        ''' </summary>
        <BreakpointEventCategory("ManufactureOrder")>
        Public Event BeforeManufactureOrderProcess As BeforeManufactureOrderProcessEventHandler
        Public Delegate Sub BeforeManufactureOrderProcessEventHandler(transaction As Calvefen.Vision.Platform.Inventory.Transaction.ManufactureOrder, e As BreakpointCancelEventArgs)
        ''' <summary>
        ''' e is not examined here; after return, its state reflects every handler that ran, in
        ''' subscription order.
        ''' </summary>
        Public Sub OnBeforeManufactureOrderProcess(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.ManufactureOrder, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeManufactureOrderProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("ManufactureOrder")>
        Public Event AfterManufactureOrderProcess As AfterManufactureOrderProcessEventHandler
        Public Delegate Sub AfterManufactureOrderProcessEventHandler(transaction As Calvefen.Vision.Platform.Inventory.Transaction.ManufactureOrder, e As BreakpointEventArgs)
        Public Sub OnAfterManufactureOrderProcess(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.ManufactureOrder, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterManufactureOrderProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("ManufactureOrder")>
        Public Event ManufactureOrderCustomRibbonButtonRegister As ManufactureOrderCustomRibbonButtonRegisterEventHandler
        ''' <summary>
        ''' Like assembly registration, this passes an untyped sender rather than a
        ''' ManufactureOrder, so handlers get no typed order at registration time.
        ''' </summary>
        Public Sub OnManufactureOrderCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent ManufactureOrderCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("ManufactureOrder")>
        Public Event ManufactureOrderCustomRibbonButtonClick As ManufactureOrderCustomRibbonButtonClickEventHandler
        Public Delegate Sub ManufactureOrderCustomRibbonButtonClickEventHandler(transaction As Calvefen.Vision.Platform.Inventory.Transaction.ManufactureOrder, e As BreakpointCustomRibbonButtonClickEventArgs)
        ''' <summary>
        ''' The delegate on the preceding line fixes the handler parameters as the order first and
        ''' the click args second, matching the arguments forwarded here.
        ''' </summary>
        Public Sub OnManufactureOrderCustomRibbonButtonClick(ByVal transaction As Calvefen.Vision.Platform.Inventory.Transaction.ManufactureOrder, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent ManufactureOrderCustomRibbonButtonClick(transaction, e)
        End Sub

#End Region

    End Class

End Namespace
