' Exposes purchase return and purchase credit hook points as public events that add-in code can
' subscribe to, each paired with a public On method that the transaction screens call to fire it.
' Each On method only runs RaiseEvent, so handlers run synchronously, in subscription order, on
' the caller's thread, and the call returns after every handler finishes. With no subscribers the
' call does nothing. Before events take cancel-style args that the caller can read once the On
' method returns.
Imports Calvefen.Vision.Platform.FieldAssignment
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Admin.Transaction
Imports Calvefen.Vision.Platform.Transaction
Imports Calvefen.Vision.Platform.Creditors

Namespace Admin.Breakpoints

  Partial Public Class CreditorLedgerBreakpoints
    Inherits BreakpointModuleBase

#Region " Purchase Returns "

    ''' <summary>
    ''' Tags the event with the PurchaseReturn category; every event in this region carries the same
    ''' tag, so keep it on any event added here.
    ''' </summary>
    <BreakpointEventCategory("PurchaseReturn")>
    Public Event AfterPurchaseReturnOpen As AfterPurchaseReturnOpenEventHandler
    Public Delegate Sub AfterPurchaseReturnOpenEventHandler(transaction As PurchaseReturn, e As BreakpointOpenEventArgs)

    ''' <summary>
    ''' If a handler throws, the exception propagates out of this call and handlers subscribed after
    ''' it do not run.
    ''' </summary>
    Public Sub OnAfterPurchaseReturnOpen(ByVal transaction As PurchaseReturn, e As BreakpointOpenEventArgs)
      RaiseEvent AfterPurchaseReturnOpen(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseReturn")>
    Public Event AfterPurchaseReturnAdd As AfterPurchaseReturnAddEventHandler
    Public Delegate Sub AfterPurchaseReturnAddEventHandler(transaction As PurchaseReturn, e As BreakpointAddEventArgs)

    ''' <summary>
    ''' Same pattern as the open hook, but with add-specific args.
    ''' </summary>
    Public Sub OnAfterPurchaseReturnAdd(ByVal transaction As PurchaseReturn, e As BreakpointAddEventArgs)
      RaiseEvent AfterPurchaseReturnAdd(transaction, e)
    End Sub

#End Region

#Region " Purchase Credits "

    ''' <summary>
    ''' Every event in this region is tagged PurchaseCredit.
    ''' </summary>
    <BreakpointEventCategory("PurchaseCredit")>
    Public Event AfterPurchaseCreditNew As AfterPurchaseCreditNewEventHandler
    ''' <summary>
    ''' The new and loaded hooks share the same delegate shape and plain args, so a handler cannot
    ''' tell them apart from its arguments and must subscribe to the right event.
    ''' </summary>
    Public Delegate Sub AfterPurchaseCreditNewEventHandler(transaction As PurchaseCredit, e As BreakpointEventArgs)

    Public Sub OnAfterPurchaseCreditNew(ByVal transaction As PurchaseCredit, e As BreakpointEventArgs)
      RaiseEvent AfterPurchaseCreditNew(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseCredit")>
    Public Event AfterPurchaseCreditLoaded As AfterPurchaseCreditLoadedEventHandler
    Public Delegate Sub AfterPurchaseCreditLoadedEventHandler(transaction As PurchaseCredit, e As BreakpointEventArgs)

    Public Sub OnAfterPurchaseCreditLoaded(ByVal transaction As PurchaseCredit, e As BreakpointEventArgs)
      RaiseEvent AfterPurchaseCreditLoaded(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseCredit")>
    Public Event PurchaseCreditSupplierChanged As PurchaseCreditSupplierChangedEventHandler
    Public Delegate Sub PurchaseCreditSupplierChangedEventHandler(transaction As PurchaseCredit, e As BreakpointEventArgs)

    ''' <summary>
    ''' Fires after the credit's supplier changes; handlers receive the whole transaction, not just
    ''' the supplier.
    ''' </summary>
    Public Sub OnPurchaseCreditSupplierChanged(ByVal transaction As PurchaseCredit, e As BreakpointEventArgs)
      RaiseEvent PurchaseCreditSupplierChanged(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseCredit")>
    Public Event BeforePurchaseCreditSave As BeforePurchaseCreditSaveEventHandler
    ''' <summary>
    ''' All handlers receive the same args instance, so a value set by an earlier handler is visible
    ''' to later handlers and to the caller.
    ''' </summary>
    Public Delegate Sub BeforePurchaseCreditSaveEventHandler(transaction As PurchaseCredit, e As BreakpointCancelEventArgs)

    ''' <summary>
    ''' When this returns, e reflects the changes made by every handler. For example, if the first
    ''' of two handlers marks it cancelled, the second handler and the caller both see that.
    ''' </summary>
    Public Sub OnBeforePurchaseCreditSave(ByVal transaction As PurchaseCredit, e As BreakpointCancelEventArgs)
      RaiseEvent BeforePurchaseCreditSave(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseCredit")>
    Public Event AfterPurchaseCreditSave As AfterPurchaseCreditSaveEventHandler
    Public Delegate Sub AfterPurchaseCreditSaveEventHandler(transaction As PurchaseCredit, e As BreakpointEventArgs)

    Public Sub OnAfterPurchaseCreditSave(ByVal transaction As PurchaseCredit, e As BreakpointEventArgs)
      RaiseEvent AfterPurchaseCreditSave(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseCredit")>
    Public Event BeforePurchaseCreditProcess As BeforePurchaseCreditProcessEventHandler
    Public Delegate Sub BeforePurchaseCreditProcessEventHandler(transaction As PurchaseCredit, e As BreakpointCancelEventArgs)

    ''' <summary>
    ''' Follows the same cancel-args rule as the save hook, applied before processing instead of
    ''' saving.
    ''' </summary>
    Public Sub OnBeforePurchaseCreditProcess(ByVal transaction As PurchaseCredit, e As BreakpointCancelEventArgs)
      RaiseEvent BeforePurchaseCreditProcess(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseCredit")>
    Public Event AfterPurchaseCreditProcess As AfterPurchaseCreditProcessEventHandler
    Public Delegate Sub AfterPurchaseCreditProcessEventHandler(transaction As PurchaseCredit, e As BreakpointEventArgs)

    Public Sub OnAfterPurchaseCreditProcess(ByVal transaction As PurchaseCredit, e As BreakpointEventArgs)
      RaiseEvent AfterPurchaseCreditProcess(transaction, e)
    End Sub

    ''' <summary>
    ''' The handler type for this event takes a plain sender object instead of a PurchaseCredit,
    ''' matching the On method below.
    ''' </summary>
    <BreakpointEventCategory("PurchaseCredit")>
    Public Event PurchaseCreditCustomRibbonButtonRegister As PurchaseCreditCustomRibbonButtonRegisterEventHandler

    ''' <summary>
    ''' Passes through whatever sender the caller supplies; nothing here requires it to be a
    ''' PurchaseCredit.
    ''' </summary>
    Public Sub OnPurchaseCreditCustomRibbonButtonRegister(ByVal sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
      RaiseEvent PurchaseCreditCustomRibbonButtonRegister(sender, e)
    End Sub

    <BreakpointEventCategory("PurchaseCredit")>
    Public Event PurchaseCreditCustomRibbonButtonClick As PurchaseCreditCustomRibbonButtonClickEventHandler
    ''' <summary>
    ''' Handlers get the credit plus the click args, so a single handler can serve several custom
    ''' buttons.
    ''' </summary>
    Public Delegate Sub PurchaseCreditCustomRibbonButtonClickEventHandler(transaction As PurchaseCredit, e As BreakpointCustomRibbonButtonClickEventArgs)

    Public Sub OnPurchaseCreditCustomRibbonButtonClick(ByVal transaction As PurchaseCredit, e As BreakpointCustomRibbonButtonClickEventArgs)
      RaiseEvent PurchaseCreditCustomRibbonButtonClick(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseCredit")>
    Public Event PurchaseCreditCellValueChanged As PurchaseCreditCellValueChangedEventHandler
    ''' <summary>
    ''' The args are typed on PurchaseCreditLine, so handlers get the changed line as a typed object
    ''' without casting.
    ''' </summary>
    Public Delegate Sub PurchaseCreditCellValueChangedEventHandler(transaction As PurchaseCredit, e As BreakpointCellValueChangedEventArgs(Of PurchaseCreditLine))

    Public Sub OnPurchaseCreditCellValueChanged(ByVal transaction As PurchaseCredit, e As BreakpointCellValueChangedEventArgs(Of PurchaseCreditLine))
      RaiseEvent PurchaseCreditCellValueChanged(transaction, e)
    End Sub

    <BreakpointEventCategory("PurchaseCredit")>
    Public Event PurchaseCreditDisableCustomCellRepository As PurchaseCreditDisableCustomCellRepositoryEventHandler
    Public Delegate Sub PurchaseCreditDisableCustomCellRepositoryEventHandler(transaction As PurchaseCredit, e As BreakpointCellRepositoryEventArgs(Of PurchaseCreditLine))

    ''' <summary>
    ''' Uses the same line-typed generic pattern as the cell-change hook, with cell-repository args.
    ''' </summary>
    Public Sub OnPurchaseCreditDisableCustomCellRepository(ByVal transaction As PurchaseCredit, e As BreakpointCellRepositoryEventArgs(Of PurchaseCreditLine))
      RaiseEvent PurchaseCreditDisableCustomCellRepository(transaction, e)
    End Sub

#End Region

  End Class

End Namespace
