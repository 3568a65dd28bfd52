' Exposes the Creditors module's breakpoint hooks as one shared object whose events add-in code
' can handle. Each event is paired with a public On method that screen or record code calls to
' raise it, passing the supplier or purchase template and an arguments object. A category
' attribute groups the events into supplier, supplier enquiry and purchase template sets. Before
' events carry cancel arguments, After events plain ones, and ribbon events register or click
' arguments.
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Modules.Daintree
Imports Calvefen.Vision.Platform.UIBuilder

Namespace Admin.Breakpoints

	Partial Public Class CreditorLedgerBreakpoints

		Inherits BreakpointModuleBase

		#Region " CreditorLedgerBreakpoints object implementation "

		''' <summary>
		''' Stays Nothing until GetBreakpoint is first called.
		''' </summary>
		Private Shared instance As CreditorLedgerBreakpoints = Nothing

		''' <summary>
		''' Private so that outside callers can only get the object through GetBreakpoint, which
		''' keeps every handler on the same instance.
		''' </summary>
		Private Sub New()
			' Do not allow instanciation of the class other than GetBreakpoint
		End Sub

		Public Shared Function GetBreakpoint As CreditorLedgerBreakpoints
			' The first call creates the instance. Every later call returns that same object, so
			' handlers attached earlier still receive events raised later.
			If instance Is Nothing Then
				instance = New CreditorLedgerBreakpoints()
			End If
			Return instance
		End Function

		Public Overrides ReadOnly Property ModuleName As String
			Get
				' Overrides the base module name with the literal "Creditors".
				Return "Creditors"
			End Get
		End Property
		#End Region

		' Define the events that you want the assembly to trap
		#Region " Supplier Events "

		<BreakpointEventCategory("Supplier")>
		Public Event AfterSupplierNew As AfterSupplierNewEventHandler

		''' <summary>
		''' RaiseEvent does nothing when no handler is attached, so these On methods can be called
		''' whether or not any add-in has subscribed.
		''' </summary>
		Public Overloads Sub OnAfterSupplierNew(supplier As Supplier, ByVal e As BreakpointEventArgs)
			RaiseEvent AfterSupplierNew(supplier, e)
		End Sub

		<BreakpointEventCategory("Supplier")>
		Public Event AfterSupplierLoaded As AfterSupplierLoadedEventHandler

		Public Overloads Sub OnAfterSupplierLoaded(supplier As Supplier, ByVal e As BreakpointEventArgs)
			RaiseEvent AfterSupplierLoaded(supplier, e)
		End Sub

		<BreakpointEventCategory("Supplier")>
		Public Event BeforeSupplierSave As BeforeSupplierSaveEventHandler

		''' <summary>
		''' Handlers run one after another on the same arguments object, so when this returns the
		''' caller sees whatever the handlers set on it.
		''' </summary>
		Public Overloads Sub OnBeforeSupplierSave(supplier As Supplier, ByVal e As BreakpointCancelEventArgs)
			RaiseEvent BeforeSupplierSave(supplier, e)
		End Sub

		<BreakpointEventCategory("Supplier")>
		Public Event AfterSupplierSave As AfterSupplierSaveEventHandler

		Public Overloads Sub OnAfterSupplierSave(supplier As Supplier, ByVal e As BreakpointEventArgs)
			RaiseEvent AfterSupplierSave(supplier, e)
		End Sub

		<BreakpointEventCategory("Supplier")>
		Public Event SupplierCustomRibbonButtonRegister As SupplierCustomRibbonButtonRegisterEventHandler

		''' <summary>
		''' Passes the sender through untyped, unlike the click raiser below, which takes the
		''' Supplier record.
		''' </summary>
		Public Sub OnSupplierCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
			RaiseEvent SupplierCustomRibbonButtonRegister(sender, e)
		End Sub

		<BreakpointEventCategory("Supplier")>
		Public Event SupplierCustomRibbonButtonClick As SupplierCustomRibbonButtonClickEventHandler

		Public Overloads Sub OnSupplierCustomRibbonButtonClick(supplier As Supplier, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
			RaiseEvent SupplierCustomRibbonButtonClick(supplier, e)
		End Sub

		<BreakpointEventCategory("SupplierEnquiry")>
		Public Event SupplierEnquiryCustomRibbonButtonRegister As SupplierEnquiryCustomRibbonButtonRegisterEventHandler

		Public Overloads Sub OnSupplierEnquiryCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
			RaiseEvent SupplierEnquiryCustomRibbonButtonRegister(sender, e)
		End Sub

		<BreakpointEventCategory("SupplierEnquiry")>
		Public Event SupplierEnquiryCustomRibbonButtonClick As SupplierEnquiryCustomRibbonButtonClickEventHandler

		''' <summary>
		''' Takes the enquiry screen's Creditors.Enquiry.Supplier type, not the Supplier record passed to the
		''' supplier-screen button click.
		''' </summary>
		Public Overloads Sub OnSupplierEnquiryCustomRibbonButtonClick(supplier As Creditors.Enquiry.Supplier, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
			RaiseEvent SupplierEnquiryCustomRibbonButtonClick(supplier, e)
		End Sub
		#End Region

		#Region " PurchaseTemplate Events "

		<BreakpointEventCategory("PurchaseTemplate")>
		Public Event AfterPurchaseTemplateNew As AfterPurchaseTemplateNewEventHandler

		''' <summary>
		''' Repeats the supplier pattern for purchase templates, handing the template record to each
		''' handler.
		''' </summary>
		Public Overloads Sub OnAfterPurchaseTemplateNew(template As PurchaseTemplate, ByVal e As BreakpointEventArgs)
			RaiseEvent AfterPurchaseTemplateNew(template, e)
		End Sub

		<BreakpointEventCategory("PurchaseTemplate")>
		Public Event AfterPurchaseTemplateLoaded As AfterPurchaseTemplateLoadedEventHandler

		Public Overloads Sub OnAfterPurchaseTemplateLoaded(template As PurchaseTemplate, ByVal e As BreakpointEventArgs)
			RaiseEvent AfterPurchaseTemplateLoaded(template, e)
		End Sub

		<BreakpointEventCategory("PurchaseTemplate")>
		Public Event BeforePurchaseTemplateSave As BeforePurchaseTemplateSaveEventHandler

		''' <summary>
		''' As with the supplier save, every handler shares one cancel arguments object, which
		''' returns to the caller afterwards.
		''' </summary>
		Public Overloads Sub OnBeforePurchaseTemplateSave(template As PurchaseTemplate, ByVal e As BreakpointCancelEventArgs)
			RaiseEvent BeforePurchaseTemplateSave(template, e)
		End Sub
		#End Region

	End Class

End Namespace
