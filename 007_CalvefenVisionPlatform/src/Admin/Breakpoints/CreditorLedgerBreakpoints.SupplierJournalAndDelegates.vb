' Compiled only when the iOS symbol is not defined, this part of CreditorLedgerBreakpoints
' declares the delegate signatures for creditor-side breakpoint hooks: supplier editing and
' enquiry, purchase transaction screens, purchase templates and supplier journals. Most entries
' are delegate types only. The supplier journal add hook is the one case with both an event and a
' public method that raises it. Callers pass the journal and its add arguments into that method,
' and the method forwards them to every subscribed handler.
#If Not iOS Then
Imports System.Windows.Forms

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Creditors.Transaction

#End If

Namespace Admin.Breakpoints

  Partial Public Class CreditorLedgerBreakpoints
    Inherits BreakpointModuleBase

#If Not iOS Then

#Region " Supplier "

    Public Delegate Sub AfterSupplierLoadedEventHandler(ByVal supplier As Supplier, ByVal e As BreakpointEventArgs)
    Public Delegate Sub AfterSupplierNewEventHandler(ByVal supplier As Supplier, ByVal e As BreakpointEventArgs)
    ''' <summary>
    ''' Before-save hooks take BreakpointCancelEventArgs, while the load, new and after-save hooks
    ''' around it take BreakpointEventArgs.
    ''' </summary>
    Public Delegate Sub BeforeSupplierSaveEventHandler(ByVal supplier As Supplier, ByVal e As BreakpointCancelEventArgs)
    Public Delegate Sub AfterSupplierSaveEventHandler(ByVal supplier As Supplier, ByVal e As BreakpointEventArgs)
    ''' <summary>
    ''' Ribbon register hooks receive only an untyped sender. The matching click hooks receive the
    ''' record itself.
    ''' </summary>
    Public Delegate Sub SupplierEnquiryCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    ''' <summary>
    ''' This takes Creditors.Enquiry.Supplier, a different type from the Supplier used by the editing screen's
    ''' click handler.
    ''' </summary>
    Public Delegate Sub SupplierEnquiryCustomRibbonButtonClickEventHandler(ByVal supplier As Creditors.Enquiry.Supplier, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)

    ''' <summary>
    ''' The editing screen's click hook is typed on Supplier, unlike the enquiry click hook above.
    ''' </summary>
    Public Delegate Sub SupplierCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub SupplierCustomRibbonButtonClickEventHandler(ByVal supplier As Supplier, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)

#End Region

#Region " Transactions "

    ''' <summary>
    ''' Each of these five transaction screens has a register signature only. No click signature is
    ''' declared for them in this region.
    ''' </summary>
    Public Delegate Sub PurchaseRequisitionCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub PurchaseOrderCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub PurchaseDeliveryCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub PurchaseReturnCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub PurchaseCreditCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)

#End Region

#Region " Purchase Template "

    Public Delegate Sub AfterPurchaseTemplateNewEventHandler(ByVal template As PurchaseTemplate, ByVal e As BreakpointEventArgs)
    Public Delegate Sub AfterPurchaseTemplateLoadedEventHandler(ByVal template As PurchaseTemplate, ByVal e As BreakpointEventArgs)
    Public Delegate Sub BeforePurchaseTemplateSaveEventHandler(ByVal template As PurchaseTemplate, ByVal e As BreakpointCancelEventArgs)
    Public Delegate Sub AfterPurchaseTemplateSaveEventHandler(ByVal template As PurchaseTemplate, ByVal e As BreakpointEventArgs)
    ''' <summary>
    ''' Supplier change on a template uses the plain BreakpointEventArgs, the same as the load and
    ''' save notifications.
    ''' </summary>
    Public Delegate Sub PurchaseTemplateSupplierChangedEventHandler(ByVal template As PurchaseTemplate, ByVal e As BreakpointEventArgs)

    Public Delegate Sub PurchaseTemplateCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub PurchaseTemplateCustomRibbonButtonClickEventHandler(ByVal template As PurchaseTemplate, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)

#End Region

#Region " Supplier Journal "

    ''' <summary>
    ''' The category string groups this event under SupplierJournal wherever BreakpointEventCategory
    ''' is read.
    ''' </summary>
    <BreakpointEventCategory("SupplierJournal")>
    Public Event AfterSupplierJournalAdd As AfterSupplierJournalAddEventHandler

    ''' <summary>
    ''' Raising the event with no subscribers does nothing in VB, so callers need no null check
    ''' before calling this method.
    ''' </summary>
    Public Sub OnAfterSupplierJournalAdd(transaction As SupplierJournal, e As BreakpointAddEventArgs)

      RaiseEvent AfterSupplierJournalAdd(transaction, e)

    End Sub

    ''' <summary>
    ''' VB resolves the event's delegate type regardless of declaration order, so declaring it after
    ''' the event is valid.
    ''' </summary>
    Public Delegate Sub AfterSupplierJournalAddEventHandler(ByVal transaction As SupplierJournal, ByVal e As BreakpointAddEventArgs)

#End Region

#Region " Supplier Journal "

    ''' <summary>
    ''' This region reuses the name of the region above and holds only the journal's ribbon register
    ''' signature.
    ''' </summary>
    Public Delegate Sub SupplierJournalCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)

#End Region

#End If

  End Class

End Namespace
