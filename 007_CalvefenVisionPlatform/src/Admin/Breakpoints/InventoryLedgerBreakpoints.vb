' Provides one shared point through which inventory code announces product events: creation,
' loading, saving, searching, custom ribbon buttons, enquiries and quick-product creation. Callers
' get the object from GetBreakpoint and call an On method, which raises the matching event to
' every handler attached to that same object. Each event carries a category attribute that groups
' it as Product, ProductEnquiry or QuickProduct. The private constructor means handlers must
' attach to the object that GetBreakpoint returns.
Namespace Admin.Breakpoints

Partial Public Class InventoryLedgerBreakpoints
	Inherits BreakpointModuleBase

	Private Sub New()

	End Sub

	''' <summary>
	''' Holds the one shared object and stays Nothing until GetBreakpoint is first called.
	''' </summary>
	Private Shared instance As InventoryLedgerBreakpoints = Nothing

	Public Shared Function GetBreakpoint() As InventoryLedgerBreakpoints

		' The first call creates the object and later calls return it again, so handlers attached
		' earlier stay attached.
		If instance Is Nothing Then
			instance = New InventoryLedgerBreakpoints()
		End If

		Return instance

	End Function

	Public Overrides ReadOnly Property ModuleName As String
		Get
			Return "Inventory"
		End Get
	End Property

#Region "Events"

	<BreakpointEventCategory("Product")>
	Public Event AfterProductNew As AfterProductNewEventHandler
	Public Sub OnAfterProductNew(product As Inventory.Product, e As BreakpointEventArgs)
		' RaiseEvent does nothing when no handler is attached, so calling this without subscribers
		' is harmless.
		RaiseEvent AfterProductNew(product, e)
	End Sub

	<BreakpointEventCategory("Product")>
	Public Event AfterProductLoaded As AfterProductLoadedEventHandler
	Public Sub OnAfterProductLoaded(product As Inventory.Product, e As BreakpointEventArgs)
		RaiseEvent AfterProductLoaded(product, e)
	End Sub

	<BreakpointEventCategory("Product")>
	Public Event BeforeProductSave As BeforeProductSaveEventHandler
	''' <summary>
	''' Unlike the After events, this passes cancel-style arguments, so handlers can set a result on
	''' e that the caller reads once this synchronous raise returns.
	''' </summary>
	Public Sub OnBeforeProductSave(product As Inventory.Product, e As BreakpointCancelEventArgs)
		RaiseEvent BeforeProductSave(product, e)
	End Sub

	<BreakpointEventCategory("Product")>
	Public Event AfterProductSave As AfterProductSaveEventHandler
	Public Sub OnAfterProductSave(product As Inventory.Product, e As BreakpointEventArgs)
		RaiseEvent AfterProductSave(product, e)
	End Sub

	<BreakpointEventCategory("Product")>
	Public Event ProductCustomRibbonButtonRegister As ProductCustomRibbonButtonRegisterEventHandler
	''' <summary>
	''' Takes a general sender rather than a product, unlike most raisers here.
	''' </summary>
	Public Sub OnProductCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
		RaiseEvent ProductCustomRibbonButtonRegister(sender, e)
	End Sub

	<BreakpointEventCategory("Product")>
	Public Event ProductCustomRibbonButtonClick As ProductCustomRibbonButtonClickEventHandler
	Public Sub OnProductCustomRibbonButtonClick(product As Inventory.Product, e As BreakpointCustomRibbonButtonClickEventArgs)
		RaiseEvent ProductCustomRibbonButtonClick(product, e)
	End Sub

	<BreakpointEventCategory("Product")>
	Public Event BeforeProductSearch As BeforeProductSearchEventHandler
	''' <summary>
	''' The search events pass only their event arguments, with no product.
	''' </summary>
	Public Sub OnBeforeProductSearch(e As BeforeProductSearchEventArgs)
		RaiseEvent BeforeProductSearch(e)
	End Sub

	<BreakpointEventCategory("Product")>
	Public Event NoResultProductSearch As NoResultProductSearchEventHandler
	Public Sub OnNoResultProductSearch(e As NoResultProductSearchEventArgs)
		RaiseEvent NoResultProductSearch(e)
	End Sub

	<BreakpointEventCategory("ProductEnquiry")>
	Public Event ProductEnquiryCustomRibbonButtonRegister As ProductEnquiryCustomRibbonButtonRegisterEventHandler
	Public Sub OnProductEnquiryCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
		RaiseEvent ProductEnquiryCustomRibbonButtonRegister(sender, e)
	End Sub

	<BreakpointEventCategory("ProductEnquiry")>
	Public Event ProductEnquiryCustomRibbonButtonClick As ProductEnquiryCustomRibbonButtonClickEventHandler
	''' <summary>
	''' Takes Inventory.Enquiry.Product, a different type from the Inventory.Product used by the
	''' Product events.
	''' </summary>
	Public Sub OnProductEnquiryCustomRibbonButtonClick(product As Inventory.Enquiry.Product, e As BreakpointCustomRibbonButtonClickEventArgs)
		RaiseEvent ProductEnquiryCustomRibbonButtonClick(product, e)
	End Sub

	<BreakpointEventCategory("QuickProduct")>
	Public Event AfterQuickProductNew As AfterQuickProductNewEventHandler
	''' <summary>
	''' Is a separate event from AfterProductNew, so a handler on one is not called for the other.
	''' </summary>
	Public Sub OnAfterQuickProductNew(product As Inventory.Product, e As BreakpointEventArgs)
		RaiseEvent AfterQuickProductNew(product, e)
	End Sub

#End Region

End Class

End Namespace
