' Exposes extension hooks for purchase credits and supplier journals. Each hook is a public event,
' a delegate that fixes its signature, and a public On method that raises it with the transaction
' and an arguments object. Callers invoke the On methods at points in a transaction's life, such
' as open, add, new, load, save and process. Subscribed handlers run synchronously, one after
' another, before the On method returns. Handlers are Subs and return nothing, so any result
' reaches the caller only through the arguments object.
Namespace Admin.Breakpoints
	Partial Public Class CreditorLedgerBreakpoints
		Inherits BreakpointModuleBase

#Region "Purchase Credit"

		''' <summary>
		''' The category string groups this event with the other purchase credit hooks. Every event
		''' in this file carries one of two values, PurchaseCredit or SupplierJournal, so a new hook
		''' should reuse the matching string.
		''' </summary>
		<BreakpointEventCategory("PurchaseCredit")>
		Public Event PurchaseCreditUseCustomCellRepository As PurchaseCreditUseCustomCellRepositoryEventHandler
		''' <summary>
		''' The arguments type is generic over PurchaseCreditLine, so handlers deal with individual
		''' credit lines while the first parameter carries the whole credit they belong to.
		''' </summary>
		Public Delegate Sub PurchaseCreditUseCustomCellRepositoryEventHandler(transaction As Creditors.Transaction.PurchaseCredit, e As BreakpointCellRepositoryEventArgs(Of Creditors.Transaction.PurchaseCreditLine))
		Public Sub OnPurchaseCreditUseCustomCellRepository(transaction As Creditors.Transaction.PurchaseCredit, e As BreakpointCellRepositoryEventArgs(Of Creditors.Transaction.PurchaseCreditLine))
			' RaiseEvent does nothing when no handler is subscribed, so callers need no null check
			' before calling this.
			RaiseEvent PurchaseCreditUseCustomCellRepository(transaction, e)
		End Sub

		<BreakpointEventCategory("PurchaseCredit")>
		Public Event PurchaseCreditUseCustomRepositoryButtonClick As PurchaseCreditUseCustomRepositoryButtonClickEventHandler
		''' <summary>
		''' This is the click counterpart of the cell repository hook; it is typed on the same line
		''' class but uses a click-specific arguments type.
		''' </summary>
		Public Delegate Sub PurchaseCreditUseCustomRepositoryButtonClickEventHandler(transaction As Creditors.Transaction.PurchaseCredit, e As BreakpointCellRepositoryClickEventArgs(Of Creditors.Transaction.PurchaseCreditLine))
		Public Sub OnPurchaseCreditUseCustomRepositoryButtonClick(transaction As Creditors.Transaction.PurchaseCredit, e As BreakpointCellRepositoryClickEventArgs(Of Creditors.Transaction.PurchaseCreditLine))
			RaiseEvent PurchaseCreditUseCustomRepositoryButtonClick(transaction, e)
		End Sub

		<BreakpointEventCategory("PurchaseCredit")>
		Public Event AfterPurchaseCreditOpen As AfterPurchaseCreditOpenEventHandler
		''' <summary>
		''' This shares BreakpointOpenEventArgs with AfterSupplierJournalOpen, so one handler body
		''' can serve both open hooks apart from the transaction parameter.
		''' </summary>
		Public Delegate Sub AfterPurchaseCreditOpenEventHandler(transaction As Creditors.Transaction.PurchaseCredit, e As BreakpointOpenEventArgs)
		Public Sub OnAfterPurchaseCreditOpen(transaction As Creditors.Transaction.PurchaseCredit, e As BreakpointOpenEventArgs)
			RaiseEvent AfterPurchaseCreditOpen(transaction, e)
		End Sub

		<BreakpointEventCategory("PurchaseCredit")>
		Public Event AfterPurchaseCreditAdd As AfterPurchaseCreditAddEventHandler
		Public Delegate Sub AfterPurchaseCreditAddEventHandler(transaction As Creditors.Transaction.PurchaseCredit, e As BreakpointAddEventArgs)
		Public Sub OnAfterPurchaseCreditAdd(transaction As Creditors.Transaction.PurchaseCredit, e As BreakpointAddEventArgs)
			RaiseEvent AfterPurchaseCreditAdd(transaction, e)
		End Sub

#End Region

#Region "Supplier Journal"

		''' <summary>
		''' The supplier journal hooks cover new, loaded, save, process, open and ribbon buttons.
		''' Save and process each come as a Before and After pair.
		''' </summary>
		<BreakpointEventCategory("SupplierJournal")>
		Public Event AfterSupplierJournalNew As AfterSupplierJournalNewEventHandler
		Public Delegate Sub AfterSupplierJournalNewEventHandler(transaction As Creditors.Transaction.SupplierJournal, e As BreakpointEventArgs)
		Public Sub OnAfterSupplierJournalNew(transaction As Creditors.Transaction.SupplierJournal, e As BreakpointEventArgs)
			RaiseEvent AfterSupplierJournalNew(transaction, e)
		End Sub

		<BreakpointEventCategory("SupplierJournal")>
		Public Event AfterSupplierJournalLoaded As AfterSupplierJournalLoadedEventHandler
		Public Delegate Sub AfterSupplierJournalLoadedEventHandler(transaction As Creditors.Transaction.SupplierJournal, e As BreakpointEventArgs)
		Public Sub OnAfterSupplierJournalLoaded(transaction As Creditors.Transaction.SupplierJournal, e As BreakpointEventArgs)
			RaiseEvent AfterSupplierJournalLoaded(transaction, e)
		End Sub

		<BreakpointEventCategory("SupplierJournal")>
		Public Event BeforeSupplierJournalSave As BeforeSupplierJournalSaveEventHandler
		''' <summary>
		''' Only the Before hooks take BreakpointCancelEventArgs, while their After partners take
		''' plain BreakpointEventArgs. Anything a handler wants to stop must therefore be signalled
		''' here rather than in AfterSupplierJournalSave.
		''' </summary>
		Public Delegate Sub BeforeSupplierJournalSaveEventHandler(transaction As Creditors.Transaction.SupplierJournal, e As BreakpointCancelEventArgs)
		''' <summary>
		''' Handlers run in subscription order and all see the same e, so a later handler can
		''' overwrite what an earlier one set. The caller reads the outcome from e once this
		''' returns.
		''' </summary>
		Public Sub OnBeforeSupplierJournalSave(transaction As Creditors.Transaction.SupplierJournal, e As BreakpointCancelEventArgs)
			RaiseEvent BeforeSupplierJournalSave(transaction, e)
		End Sub

		<BreakpointEventCategory("SupplierJournal")>
		Public Event AfterSupplierJournalSave As AfterSupplierJournalSaveEventHandler
		Public Delegate Sub AfterSupplierJournalSaveEventHandler(transaction As Creditors.Transaction.SupplierJournal, e As BreakpointEventArgs)
		Public Sub OnAfterSupplierJournalSave(transaction As Creditors.Transaction.SupplierJournal, e As BreakpointEventArgs)
			RaiseEvent AfterSupplierJournalSave(transaction, e)
		End Sub

		<BreakpointEventCategory("SupplierJournal")>
		Public Event BeforeSupplierJournalProcess As BeforeSupplierJournalProcessEventHandler
		''' <summary>
		''' Process has the same Before and After split as save: the cancel-capable arguments appear
		''' only on this Before hook.
		''' </summary>
		Public Delegate Sub BeforeSupplierJournalProcessEventHandler(transaction As Creditors.Transaction.SupplierJournal, e As BreakpointCancelEventArgs)
		Public Sub OnBeforeSupplierJournalProcess(transaction As Creditors.Transaction.SupplierJournal, e As BreakpointCancelEventArgs)
			RaiseEvent BeforeSupplierJournalProcess(transaction, e)
		End Sub

		<BreakpointEventCategory("SupplierJournal")>
		Public Event AfterSupplierJournalProcess As AfterSupplierJournalProcessEventHandler
		Public Delegate Sub AfterSupplierJournalProcessEventHandler(transaction As Creditors.Transaction.SupplierJournal, e As BreakpointEventArgs)
		Public Sub OnAfterSupplierJournalProcess(transaction As Creditors.Transaction.SupplierJournal, e As BreakpointEventArgs)
			RaiseEvent AfterSupplierJournalProcess(transaction, e)
		End Sub

		<BreakpointEventCategory("SupplierJournal")>
		Public Event SupplierJournalCustomRibbonButtonRegister As SupplierJournalCustomRibbonButtonRegisterEventHandler
		''' <summary>
		''' Unlike its neighbours, this raiser passes sender As Object instead of a SupplierJournal.
		''' Handlers therefore get no typed transaction and must cast sender if they need one.
		''' </summary>
		Public Sub OnSupplierJournalCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
			RaiseEvent SupplierJournalCustomRibbonButtonRegister(sender, e)
		End Sub

		<BreakpointEventCategory("SupplierJournal")>
		Public Event SupplierJournalCustomRibbonButtonClick As SupplierJournalCustomRibbonButtonClickEventHandler
		Public Delegate Sub SupplierJournalCustomRibbonButtonClickEventHandler(transaction As Creditors.Transaction.SupplierJournal, e As BreakpointCustomRibbonButtonClickEventArgs)
		''' <summary>
		''' Ribbon button clicks pass the journal itself, so a handler can act on the open
		''' transaction directly.
		''' </summary>
		Public Sub OnSupplierJournalCustomRibbonButtonClick(transaction As Creditors.Transaction.SupplierJournal, e As BreakpointCustomRibbonButtonClickEventArgs)
			RaiseEvent SupplierJournalCustomRibbonButtonClick(transaction, e)
		End Sub

		<BreakpointEventCategory("SupplierJournal")>
		Public Event AfterSupplierJournalOpen As AfterSupplierJournalOpenEventHandler
		Public Delegate Sub AfterSupplierJournalOpenEventHandler(transaction As Creditors.Transaction.SupplierJournal, e As BreakpointOpenEventArgs)
		Public Sub OnAfterSupplierJournalOpen(transaction As Creditors.Transaction.SupplierJournal, e As BreakpointOpenEventArgs)
			RaiseEvent AfterSupplierJournalOpen(transaction, e)
		End Sub

#End Region

	End Class

End Namespace
