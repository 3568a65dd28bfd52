' Exposes a set of hook events for service models and service requests, plus their enquiry
' counterparts, so other code can attach handlers at fixed points. Each event is paired with a
' public On method that raises it with the caller's arguments unchanged. Since RaiseEvent runs
' every attached handler before returning, the caller can read back anything a handler wrote into
' the event arguments. When no handler is attached, the On methods do nothing.
Imports Csla
Imports Calvefen.Vision.Platform.Service
Imports System.Windows.Forms

Namespace Admin.Breakpoints

    Partial Public Class ServiceLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region "Service Model"

        ''' <summary>
        ''' The attribute tags this event with the category string "ServiceModel". Events in this
        ''' region for the enquiry screens carry "ServiceModelEnquiry" instead.
        ''' </summary>
        <BreakpointEventCategory("ServiceModel")>
        Public Event AfterServiceModelSave As AfterServiceModelSaveEventHandler

        ''' <summary>
        ''' Passes the saved model and arguments straight to every handler, in the order the
        ''' handlers were attached.
        ''' </summary>
        Public Sub OnAfterServiceModelSave(ByVal serviceModel As ServiceModel, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterServiceModelSave(serviceModel, e)
        End Sub

        <BreakpointEventCategory("ServiceModel")>
        Public Event ServiceModelCustomRibbonButtonRegister As ServiceModelCustomRibbonButtonRegisterEventHandler

        ''' <summary>
        ''' Register hooks take the sender as a plain Object rather than a typed model. Handlers
        ''' receive the button-registration arguments, which they can use to add ribbon buttons
        ''' before control returns to the caller.
        ''' </summary>
        Public Sub OnServiceModelCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent ServiceModelCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("ServiceModel")>
        Public Event ServiceModelCustomRibbonButtonClick As ServiceModelCustomRibbonButtonClickEventHandler

        ''' <summary>
        ''' Click hooks hand the typed model to handlers together with the click arguments.
        ''' </summary>
        Public Sub OnServiceModelCustomRibbonButtonClick(ByVal serviceModel As ServiceModel, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent ServiceModelCustomRibbonButtonClick(serviceModel, e)
        End Sub

        <BreakpointEventCategory("ServiceModelEnquiry")>
        Public Event ServiceModelEnquiryCustomRibbonButtonRegister As ServiceModelEnquiryCustomRibbonButtonRegisterEventHandler

        Public Sub OnServiceModelEnquiryCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent ServiceModelEnquiryCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("ServiceModelEnquiry")>
        Public Event ServiceModelEnquiryCustomRibbonButtonClick As ServiceModelEnquiryCustomRibbonButtonClickEventHandler

        ''' <summary>
        ''' The parameter type is written with Global because the imported Service namespace also
        ''' has a ServiceModel. A short name here would resolve to that class instead of the enquiry
        ''' one.
        ''' </summary>
        Public Sub OnServiceModelEnquiryCustomRibbonButtonClick(ByVal model As Global.Calvefen.Vision.Platform.Service.Enquiry.ServiceModel, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent ServiceModelEnquiryCustomRibbonButtonClick(model, e)
        End Sub

#End Region

#Region "Service Request"

        ''' <summary>
        ''' Request events use the "ServiceRequest" category. The enquiry ones further down use
        ''' "ServiceRequestEnquiry".
        ''' </summary>
        <BreakpointEventCategory("ServiceRequest")>
        Public Event AfterServiceRequestNew As AfterServiceRequestNewEventHandler

        ''' <summary>
        ''' Raised with a freshly created request, as the event name says.
        ''' </summary>
        Public Sub OnAfterServiceRequestNew(ByVal serviceRequest As ServiceRequest, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterServiceRequestNew(serviceRequest, e)
        End Sub

        <BreakpointEventCategory("ServiceRequest")>
        Public Event AfterServiceRequestLoaded As AfterServiceRequestLoadedEventHandler

        Public Sub OnAfterServiceRequestLoaded(ByVal serviceRequest As ServiceRequest, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterServiceRequestLoaded(serviceRequest, e)
        End Sub

        <BreakpointEventCategory("ServiceRequest")>
        Public Event BeforeServiceRequestSave As BeforeServiceRequestSaveEventHandler

        ''' <summary>
        ''' Unlike the other hooks, this one takes cancel-style arguments. Nothing here reads them
        ''' back, so the caller has to inspect e once this method returns to see whether a handler
        ''' asked to cancel the save.
        ''' </summary>
        Public Sub OnBeforeServiceRequestSave(ByVal serviceRequest As ServiceRequest, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeServiceRequestSave(serviceRequest, e)
        End Sub

        <BreakpointEventCategory("ServiceRequest")>
        Public Event AfterServiceRequestSave As AfterServiceRequestSaveEventHandler

        Public Sub OnAfterServiceRequestSave(ByVal serviceRequest As ServiceRequest, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterServiceRequestSave(serviceRequest, e)
        End Sub

        <BreakpointEventCategory("ServiceRequest")>
        Public Event ServiceRequestCustomRibbonButtonRegister As ServiceRequestCustomRibbonButtonRegisterEventHandler

        ''' <summary>
        ''' Same pattern as the service model register hook: an untyped sender and the registration
        ''' arguments.
        ''' </summary>
        Public Sub OnServiceRequestCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent ServiceRequestCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("ServiceRequest")>
        Public Event ServiceRequestCustomRibbonButtonClick As ServiceRequestCustomRibbonButtonClickEventHandler

        Public Sub OnServiceRequestCustomRibbonButtonClick(ByVal serviceRequest As ServiceRequest, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent ServiceRequestCustomRibbonButtonClick(serviceRequest, e)
        End Sub

        <BreakpointEventCategory("ServiceRequestEnquiry")>
        Public Event ServiceRequestEnquiryCustomRibbonButtonRegister As ServiceRequestEnquiryCustomRibbonButtonRegisterEventHandler

        Public Sub OnServiceRequestEnquiryCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent ServiceRequestEnquiryCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("ServiceRequestEnquiry")>
        Public Event ServiceRequestEnquiryCustomRibbonButtonClick As ServiceRequestEnquiryCustomRibbonButtonClickEventHandler

        ''' <summary>
        ''' The request type is qualified with Global for the same reason as the enquiry service
        ''' model: the imported Service namespace has its own ServiceRequest.
        ''' </summary>
        Public Sub OnServiceRequestEnquiryCustomRibbonButtonClick(ByVal request As Global.Calvefen.Vision.Platform.Service.Enquiry.ServiceRequest, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent ServiceRequestEnquiryCustomRibbonButtonClick(request, e)
        End Sub

#End Region

    End Class

End Namespace
