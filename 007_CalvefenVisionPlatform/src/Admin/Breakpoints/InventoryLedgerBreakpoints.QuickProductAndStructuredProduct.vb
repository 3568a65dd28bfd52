' Lets outside code hook into the quick product, structured product and structured product enquiry
' screens without changing those screens. Each public event has a matching public On method;
' screen code calls the On method at a fixed point in its work, passing the business object (or a
' sender) and an argument object. Every handler attached to the event then runs synchronously, one
' after another, before the On call returns. The BreakpointEventCategory attribute tags each event
' with a group string, so events can be listed by screen.
Imports System.Windows.Forms
Imports Csla

Namespace Admin.Breakpoints

    Partial Public Class InventoryLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region " Quick Product "

        ''' <summary>
        ''' QuickProduct
        ''' </summary>
        <BreakpointEventCategory("QuickProduct")>
        Public Event AfterQuickProductLoaded As AfterQuickProductLoadedEventHandler

        ''' <summary>
        ''' Called by the quick product screen once a product has been loaded. Handlers get the
        ''' loaded Product instance itself, so they can read or change it before the screen goes on.
        ''' </summary>
        Public Sub OnAfterQuickProductLoaded(ByVal product As Calvefen.Vision.Platform.Inventory.Product _
                                           , ByVal e As BreakpointEventArgs)
            ' RaiseEvent does nothing when no handler is attached, so calling this with no
            ' subscribers is harmless.
            RaiseEvent AfterQuickProductLoaded(product, e)
        End Sub

        ''' <summary>
        ''' QuickProduct
        ''' </summary>
        <BreakpointEventCategory("QuickProduct")>
        Public Event BeforeQuickProductSave As BeforeQuickProductSaveEventHandler

        ''' <summary>
        ''' Takes a BreakpointCancelEventArgs rather than a plain BreakpointEventArgs, so the caller
        ''' can read e after this returns to learn what handlers decided before the save goes ahead.
        ''' </summary>
        Public Sub OnBeforeQuickProductSave(ByVal product As Calvefen.Vision.Platform.Inventory.Product _
                                         , ByVal e As BreakpointCancelEventArgs)
            ' If a handler throws, the exception reaches the caller of this method, and handlers
            ' later in the list do not run.
            RaiseEvent BeforeQuickProductSave(product, e)
        End Sub

        ''' <summary>
        ''' QuickProduct
        ''' </summary>
        <BreakpointEventCategory("QuickProduct")>
        Public Event AfterQuickProductSave As AfterQuickProductSaveEventHandler

        ''' <summary>
        ''' Pairs with OnBeforeQuickProductSave. The caller raises it after the save, with the
        ''' product as it then stands.
        ''' </summary>
        Public Sub OnAfterQuickProductSave(ByVal product As Calvefen.Vision.Platform.Inventory.Product _
                                         , ByVal e As BreakpointEventArgs)
            RaiseEvent AfterQuickProductSave(product, e)
        End Sub

        ''' <summary>
        ''' allows for the custom ribbon button to be registered with the quick product ribbon
        ''' </summary>
        <BreakpointEventCategory("QuickProduct")>
        Public Event QuickProductCustomRibbonButtonRegister As QuickProductCustomRibbonButtonRegisterEventHandler

        ''' <summary>
        ''' Receives a sender object instead of a product, so handlers can add their buttons through
        ''' e when the ribbon is built, whether or not a product exists yet.
        ''' </summary>
        Public Sub OnQuickProductCustomRibbonButtonRegister(ByVal sender As Object _
                                                            , ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent QuickProductCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' allows for the user to demonstrate an action when clicking the custom ribbon button on the quick product form
        ''' </summary>
        <BreakpointEventCategory("QuickProduct")>
        Public Event QuickProductCustomRibbonButtonClick As QuickProductCustomRibbonButtonClickEventHandler

        ''' <summary>
        ''' Raised when a button added through the register event is clicked. Handlers get the
        ''' screen's current Product and use e to tell which button was clicked.
        ''' </summary>
        Public Sub OnQuickProductCustomRibbonButtonClick(ByVal product As Calvefen.Vision.Platform.Inventory.Product _
                                                         , ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent QuickProductCustomRibbonButtonClick(product, e)
        End Sub

#End Region

#Region " Structured Product "

        ''' <summary>
        ''' StructuredProduct
        ''' </summary>
        <BreakpointEventCategory("StructuredProduct")>
        Public Event AfterStructuredProductNew As AfterStructuredProductNewEventHandler

        ''' <summary>
        ''' Raised after a new StructuredProduct has been created, as distinct from one loaded from
        ''' storage (see OnAfterStructuredProductLoaded).
        ''' </summary>
        Public Sub OnAfterStructuredProductNew(ByVal StructuredProduct As Calvefen.Vision.Platform.Inventory.StructuredProduct _
                                           , ByVal e As BreakpointEventArgs)
            RaiseEvent AfterStructuredProductNew(StructuredProduct, e)
        End Sub

        ''' <summary>
        ''' StructuredProduct
        ''' </summary>
        <BreakpointEventCategory("StructuredProduct")>
        Public Event AfterStructuredProductLoaded As AfterStructuredProductLoadedEventHandler

        ''' <summary>
        ''' Same pattern as OnAfterQuickProductLoaded, but for the Inventory.StructuredProduct type.
        ''' </summary>
        Public Sub OnAfterStructuredProductLoaded(ByVal StructuredProduct As Calvefen.Vision.Platform.Inventory.StructuredProduct _
                                           , ByVal e As BreakpointEventArgs)
            RaiseEvent AfterStructuredProductLoaded(StructuredProduct, e)
        End Sub

        ''' <summary>
        ''' StructuredProduct
        ''' </summary>
        <BreakpointEventCategory("StructuredProduct")>
        Public Event BeforeStructuredProductSave As BeforeStructuredProductSaveEventHandler

        ''' <summary>
        ''' Cancel-style arguments, as with OnBeforeQuickProductSave. Any check a handler makes must
        ''' finish inside the handler, because the caller reads e as soon as this returns.
        ''' </summary>
        Public Sub OnBeforeStructuredProductSave(ByVal StructuredProduct As Calvefen.Vision.Platform.Inventory.StructuredProduct _
                                         , ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeStructuredProductSave(StructuredProduct, e)
        End Sub

        ''' <summary>
        ''' StructuredProduct
        ''' </summary>
        <BreakpointEventCategory("StructuredProduct")>
        Public Event AfterStructuredProductSave As AfterStructuredProductSaveEventHandler

        ''' <summary>
        ''' Raised after the structured product has been saved, with the same object the caller
        ''' holds.
        ''' </summary>
        Public Sub OnAfterStructuredProductSave(ByVal StructuredProduct As Calvefen.Vision.Platform.Inventory.StructuredProduct _
                                         , ByVal e As BreakpointEventArgs)
            RaiseEvent AfterStructuredProductSave(StructuredProduct, e)
        End Sub

        ''' <summary>
        ''' allows for the custom ribbon button to be registered with the StructuredProduct ribbon
        ''' </summary>
        <BreakpointEventCategory("StructuredProduct")>
        Public Event StructuredProductCustomRibbonButtonRegister As StructuredProductCustomRibbonButtonRegisterEventHandler

        ''' <summary>
        ''' Buttons registered here go on the structured product ribbon. The enquiry screen has its
        ''' own register event further down.
        ''' </summary>
        Public Sub OnStructuredProductCustomRibbonButtonRegister(ByVal sender As Object _
                                                            , ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent StructuredProductCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' allows for the user to demonstrate an action when clicking the custom ribbon button on the StructuredProduct form
        ''' </summary>
        <BreakpointEventCategory("StructuredProduct")>
        Public Event StructuredProductCustomRibbonButtonClick As StructuredProductCustomRibbonButtonClickEventHandler

        ''' <summary>
        ''' Handlers get the editable Inventory.StructuredProduct for the screen whose button was
        ''' clicked.
        ''' </summary>
        Public Sub OnStructuredProductCustomRibbonButtonClick(ByVal StructuredProduct As Calvefen.Vision.Platform.Inventory.StructuredProduct _
                                                         , ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent StructuredProductCustomRibbonButtonClick(StructuredProduct, e)
        End Sub

#End Region
#Region " Structured Product Enquiry "

        ''' <summary>
        ''' allows for the custom ribbon button to be registered with the StructuredProduct ribbon
        ''' </summary>
        <BreakpointEventCategory("StructuredProductEnquiry")>
        Public Event StructuredProductEnquiryCustomRibbonButtonRegister As StructuredProductEnquiryCustomRibbonButtonRegisterEventHandler

        ''' <summary>
        ''' Separate from OnStructuredProductCustomRibbonButtonRegister, so a handler subscribed to
        ''' one does not add buttons to the other screen's ribbon.
        ''' </summary>
        Public Sub OnStructuredProductEnquiryCustomRibbonButtonRegister(ByVal sender As Object _
                                                            , ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent StructuredProductEnquiryCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' allows for the user to demonstrate an action when clicking the custom ribbon button on the StructuredProduct form
        ''' </summary>
        <BreakpointEventCategory("StructuredProductEnquiry")>
        Public Event StructuredProductEnquiryCustomRibbonButtonClick As StructuredProductEnquiryCustomRibbonButtonClickEventHandler

        ''' <summary>
        ''' Unlike the other click methods, this passes Inventory.Enquiry.StructuredProduct, not
        ''' Inventory.StructuredProduct. Handlers must expect the enquiry type.
        ''' </summary>
        Public Sub OnStructuredProductEnquiryCustomRibbonButtonClick(ByVal StructuredProduct As Calvefen.Vision.Platform.Inventory.Enquiry.StructuredProduct _
                                                         , ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            ' Handlers run in the order they were attached.
            RaiseEvent StructuredProductEnquiryCustomRibbonButtonClick(StructuredProduct, e)
        End Sub

#End Region

    End Class

End Namespace
