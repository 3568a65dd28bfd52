' Exposes the purchase invoice hooks of the creditor ledger breakpoint module as events that other
' code can subscribe to. Each hook follows the same pattern: a delegate gives the handler
' signature, an event is tagged with the PurchaseInvoice category attribute, and a public On
' method raises that event when called. Paired Before and After events surround save and process.
' The Before variants take cancel-style arguments and the After variants take plain ones. Handlers
' run synchronously on the caller's thread in the order they subscribed, and raising an event that
' has no subscribers does nothing.
Imports Csla
Imports Calvefen.Vision.Platform.Creditors.Transaction

Namespace Admin.Breakpoints
	Partial Public Class CreditorLedgerBreakpoints
		Inherits BreakpointModuleBase

#Region "Purchase Invoice Events"

		''' <summary>
		''' Handlers receive the invoice itself along with cancel-capable arguments, so a subscriber
		''' can inspect the invoice before it is saved. The caller decides what to do with e after
		''' OnBeforePurchaseInvoiceSave returns.
		''' </summary>
		Public Delegate Sub BeforePurchaseInvoiceSaveEventHandler(transaction As PurchaseInvoice, e As BreakpointCancelEventArgs)
		''' <summary>
		''' Every event in this region carries the same category string. A new invoice event needs
		''' this string too if it is to be grouped with these.
		''' </summary>
		<BreakpointEventCategory("PurchaseInvoice")>
		Public Event BeforePurchaseInvoiceSave As BeforePurchaseInvoiceSaveEventHandler
		''' <summary>
		''' RaiseEvent does nothing when no handlers are attached, so callers need not check for
		''' subscribers first. An exception thrown by a handler propagates out of this method to the
		''' caller, and any handlers not yet run are skipped.
		''' </summary>
		Public Sub OnBeforePurchaseInvoiceSave(transaction As PurchaseInvoice, e As BreakpointCancelEventArgs)
			RaiseEvent BeforePurchaseInvoiceSave(transaction, e)
		End Sub

		Public Delegate Sub AfterPurchaseInvoiceSaveEventHandler(transaction As PurchaseInvoice, e As BreakpointEventArgs)
		<BreakpointEventCategory("PurchaseInvoice")>
		Public Event AfterPurchaseInvoiceSave As AfterPurchaseInvoiceSaveEventHandler
		Public Sub OnAfterPurchaseInvoiceSave(transaction As PurchaseInvoice, e As BreakpointEventArgs)
			RaiseEvent AfterPurchaseInvoiceSave(transaction, e)
		End Sub

		''' <summary>
		''' Process has its own Before and After pair, separate from save. A handler attached only
		''' to the save hooks is therefore not called when an invoice is processed.
		''' </summary>
		Public Delegate Sub BeforePurchaseInvoiceProcessEventHandler(transaction As PurchaseInvoice, e As BreakpointCancelEventArgs)
		<BreakpointEventCategory("PurchaseInvoice")>
		Public Event BeforePurchaseInvoiceProcess As BeforePurchaseInvoiceProcessEventHandler
		Public Sub OnBeforePurchaseInvoiceProcess(transaction As PurchaseInvoice, e As BreakpointCancelEventArgs)
			RaiseEvent BeforePurchaseInvoiceProcess(transaction, e)
		End Sub

		Public Delegate Sub AfterPurchaseInvoiceProcessEventHandler(transaction As PurchaseInvoice, e As BreakpointEventArgs)
		<BreakpointEventCategory("PurchaseInvoice")>
		Public Event AfterPurchaseInvoiceProcess As AfterPurchaseInvoiceProcessEventHandler
		Public Sub OnAfterPurchaseInvoiceProcess(transaction As PurchaseInvoice, e As BreakpointEventArgs)
			RaiseEvent AfterPurchaseInvoiceProcess(transaction, e)
		End Sub

		''' <summary>
		''' Unlike the other hooks, this one passes a plain Object sender instead of the invoice.
		''' Handlers that register ribbon buttons therefore cannot rely on having a PurchaseInvoice
		''' in hand.
		''' </summary>
		Delegate Sub PurchaseInvoiceCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
		<BreakpointEventCategory("PurchaseInvoice")>
		Public Event PurchaseInvoiceCustomRibbonButtonRegister As PurchaseInvoiceCustomRibbonButtonRegisterEventHandler
		Public Sub OnPurchaseInvoiceCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
			RaiseEvent PurchaseInvoiceCustomRibbonButtonRegister(sender, e)
		End Sub

		''' <summary>
		''' The click hook does pass the invoice, so a button registered through the previous event
		''' acts on the open transaction when it is clicked.
		''' </summary>
		Public Delegate Sub PurchaseInvoiceCustomRibbonButtonClickEventHandler(transaction As PurchaseInvoice, e As BreakpointCustomRibbonButtonClickEventArgs)
		<BreakpointEventCategory("PurchaseInvoice")>
		Public Event PurchaseInvoiceCustomRibbonButtonClick As PurchaseInvoiceCustomRibbonButtonClickEventHandler
		Public Sub OnPurchaseInvoiceCustomRibbonButtonClick(transaction As PurchaseInvoice, e As BreakpointCustomRibbonButtonClickEventArgs)
			RaiseEvent PurchaseInvoiceCustomRibbonButtonClick(transaction, e)
		End Sub

		''' <summary>
		''' The generic argument ties cell events to PurchaseInvoiceLine, so handlers receive the
		''' line type directly rather than a base type.
		''' </summary>
		Public Delegate Sub PurchaseInvoiceCellValueChangedEventHandler(transaction As PurchaseInvoice, e As BreakpointCellValueChangedEventArgs(Of PurchaseInvoiceLine))
		<BreakpointEventCategory("PurchaseInvoice")>
		Public Event PurchaseInvoiceCellValueChanged As PurchaseInvoiceCellValueChangedEventHandler
		Public Sub OnPurchaseInvoiceCellValueChanged(transaction As PurchaseInvoice, e As BreakpointCellValueChangedEventArgs(Of PurchaseInvoiceLine))
			RaiseEvent PurchaseInvoiceCellValueChanged(transaction, e)
		End Sub

		''' <summary>
		''' The Disable and Use cell repository events share one argument type. Which of the two is
		''' raised is chosen by whoever calls the On methods, not by anything in this class.
		''' </summary>
		Public Delegate Sub PurchaseInvoiceDisableCustomCellRepositoryEventHandler(transaction As PurchaseInvoice, e As BreakpointCellRepositoryEventArgs(Of PurchaseInvoiceLine))
		<BreakpointEventCategory("PurchaseInvoice")>
		Public Event PurchaseInvoiceDisableCustomCellRepository As PurchaseInvoiceDisableCustomCellRepositoryEventHandler
		Public Sub OnPurchaseInvoiceDisableCustomCellRepository(transaction As PurchaseInvoice, e As BreakpointCellRepositoryEventArgs(Of PurchaseInvoiceLine))
			RaiseEvent PurchaseInvoiceDisableCustomCellRepository(transaction, e)
		End Sub

		Public Delegate Sub PurchaseInvoiceUseCustomCellRepositoryEventHandler(transaction As PurchaseInvoice, e As BreakpointCellRepositoryEventArgs(Of PurchaseInvoiceLine))
		<BreakpointEventCategory("PurchaseInvoice")>
		Public Event PurchaseInvoiceUseCustomCellRepository As PurchaseInvoiceUseCustomCellRepositoryEventHandler
		Public Sub OnPurchaseInvoiceUseCustomCellRepository(transaction As PurchaseInvoice, e As BreakpointCellRepositoryEventArgs(Of PurchaseInvoiceLine))
			RaiseEvent PurchaseInvoiceUseCustomCellRepository(transaction, e)
		End Sub

		Public Delegate Sub PurchaseInvoiceUseCustomRepositoryButtonClickEventHandler(transaction As PurchaseInvoice, e As BreakpointCellRepositoryClickEventArgs(Of PurchaseInvoiceLine))
		<BreakpointEventCategory("PurchaseInvoice")>
		Public Event PurchaseInvoiceUseCustomRepositoryButtonClick As PurchaseInvoiceUseCustomRepositoryButtonClickEventHandler
		Public Sub OnPurchaseInvoiceUseCustomRepositoryButtonClick(transaction As PurchaseInvoice, e As BreakpointCellRepositoryClickEventArgs(Of PurchaseInvoiceLine))
			RaiseEvent PurchaseInvoiceUseCustomRepositoryButtonClick(transaction, e)
		End Sub

		''' <summary>
		''' Open and Add have only After events, each with its own argument type, so no hook here
		''' lets a subscriber intervene before an invoice is opened or added.
		''' </summary>
		Public Delegate Sub AfterPurchaseInvoiceOpenEventHandler(transaction As PurchaseInvoice, e As BreakpointOpenEventArgs)
		<BreakpointEventCategory("PurchaseInvoice")>
		Public Event AfterPurchaseInvoiceOpen As AfterPurchaseInvoiceOpenEventHandler
		Public Sub OnAfterPurchaseInvoiceOpen(transaction As PurchaseInvoice, e As BreakpointOpenEventArgs)
			RaiseEvent AfterPurchaseInvoiceOpen(transaction, e)
		End Sub

		Public Delegate Sub AfterPurchaseInvoiceAddEventHandler(transaction As PurchaseInvoice, e As BreakpointAddEventArgs)
		<BreakpointEventCategory("PurchaseInvoice")>
		Public Event AfterPurchaseInvoiceAdd As AfterPurchaseInvoiceAddEventHandler
		Public Sub OnAfterPurchaseInvoiceAdd(transaction As PurchaseInvoice, e As BreakpointAddEventArgs)
			RaiseEvent AfterPurchaseInvoiceAdd(transaction, e)
		End Sub

#End Region

	End Class
End Namespace
