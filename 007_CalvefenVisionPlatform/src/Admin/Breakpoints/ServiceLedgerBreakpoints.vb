' Provides one shared hub through which the Service area's extension events are raised and
' subscribed. Events cover the lifecycle of service items and service models, and custom ribbon
' buttons for service items and enquiry items. Calling code invokes an On... method at the
' matching point, and that method raises the event with the item and argument object it was given.
' Each event is tagged with a BreakpointEventCategory naming its group. All parties must obtain
' the object through GetBreakpoint, so subscribers and raisers reach the same event lists.
Option Strict On
Option Explicit On
Option Infer Off

Imports Calvefen.Vision.Platform.Service

Namespace Admin.Breakpoints

    Partial Public Class ServiceLedgerBreakpoints

        Inherits BreakpointModuleBase


#Region " Constructors "

        ''' <summary>
        ''' The constructor is private so that no code outside the class can make a second instance,
        ''' whose events would have their own separate subscriber lists.
        ''' </summary>
        Private Sub New()
        End Sub

        ' Break Point Module must implement singleton pattern
        Shared Function GetBreakpoint() As ServiceLedgerBreakpoints
            ' The first call creates the object and keeps it in the shared instance field. Every
            ' later call returns that same object.
            If instance Is Nothing Then instance = New ServiceLedgerBreakpoints
            Return instance
        End Function

#End Region


#Region " Name "

        Public Overrides ReadOnly Property ModuleName() As String
            Get
                ' A fixed module name that overrides the one declared by BreakpointModuleBase.
                Return "Service"
            End Get
        End Property

#End Region


#Region " ServiceItem "

        ''' <summary>
        ''' Each event in this region carries the same "ServiceItem" category tag. Events in the
        ''' other regions carry their own region's tag.
        ''' </summary>
        <BreakpointEventCategory("ServiceItem")> _
        Public Event AfterServiceItemNew As AfterServiceItemNewEventHandler

        Public Sub OnAfterServiceItemNew(ByVal serviceItem As ServiceItem, ByVal e As BreakpointEventArgs)
            ' RaiseEvent does nothing when no handler is attached, so callers can invoke any On...
            ' method without checking for subscribers first.
            RaiseEvent AfterServiceItemNew(serviceItem, e)
        End Sub


        <BreakpointEventCategory("ServiceItem")> _
        Public Event AfterServiceItemLoaded As AfterServiceItemLoadedEventHandler

        Public Sub OnAfterServiceItemLoaded(ByVal serviceItem As ServiceItem, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterServiceItemLoaded(serviceItem, e)
        End Sub


        <BreakpointEventCategory("ServiceItem")> _
        Public Event BeforeServiceItemSave As BeforeServiceItemSaveEventHandler

        ''' <summary>
        ''' Handlers receive the caller's BreakpointCancelEventArgs object itself, so a change made
        ''' by one handler is seen by later handlers and by the caller once this method returns.
        ''' </summary>
        Public Sub OnBeforeServiceItemSave(ByVal serviceItem As ServiceItem, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeServiceItemSave(serviceItem, e)
        End Sub

        <BreakpointEventCategory("ServiceItem")> _
        Public Event AfterServiceItemSave As AfterServiceItemSaveEventHandler

        Public Sub OnAfterServiceItemSave(ByVal serviceItem As ServiceItem, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterServiceItemSave(serviceItem, e)
        End Sub


        <BreakpointEventCategory("ServiceItem")> _
        Public Event ServiceItemCustomRibbonButtonRegister As ServiceItemCustomRibbonButtonRegisterEventHandler

        ''' <summary>
        ''' The sender is typed as Object rather than ServiceItem, because registration passes
        ''' whatever sender the caller supplies instead of a specific item.
        ''' </summary>
        Public Sub OnServiceItemCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent ServiceItemCustomRibbonButtonRegister(sender, e)
        End Sub


        <BreakpointEventCategory("ServiceItem")> _
        Public Event ServiceItemCustomRibbonButtonClick As ServiceItemCustomRibbonButtonClickEventHandler

        Public Sub OnServiceItemCustomRibbonButtonClick(ByVal serviceItem As ServiceItem, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent ServiceItemCustomRibbonButtonClick(serviceItem, e)
        End Sub

#End Region

#Region " ServiceItemEnquiry "

        ''' <summary>
        ''' The enquiry area offers only ribbon-button register and click events, with no new, load
        ''' or save events.
        ''' </summary>
        <BreakpointEventCategory("ServiceItemEnquiry")> _
        Public Event ServiceItemEnquiryCustomRibbonButtonRegister As ServiceItemEnquiryCustomRibbonButtonRegisterEventHandler

        Public Sub OnServiceItemEnquiryCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent ServiceItemEnquiryCustomRibbonButtonRegister(sender, e)
        End Sub


        <BreakpointEventCategory("ServiceItemEnquiry")> _
        Public Event ServiceItemEnquiryCustomRibbonButtonClick As ServiceItemEnquiryCustomRibbonButtonClickEventHandler

        ''' <summary>
        ''' This takes Service.Enquiry.ServiceItem, which is a different type from the ServiceItem used by
        ''' the ServiceItem region events.
        ''' </summary>
        Public Sub OnServiceItemEnquiryCustomRibbonButtonClick(ByVal item As Service.Enquiry.ServiceItem, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent ServiceItemEnquiryCustomRibbonButtonClick(item, e)
        End Sub

#End Region

#Region " ServiceModel "

        <BreakpointEventCategory("ServiceModel")> _
        Public Event AfterServiceModelNew As AfterServiceModelNewEventHandler

        Public Sub OnAfterServiceModelNew(ByVal serviceModel As ServiceModel, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterServiceModelNew(serviceModel, e)
        End Sub


        <BreakpointEventCategory("ServiceModel")> _
        Public Event AfterServiceModelLoaded As AfterServiceModelLoadedEventHandler

        Public Sub OnAfterServiceModelLoaded(ByVal serviceModel As ServiceModel, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterServiceModelLoaded(serviceModel, e)
        End Sub


        ''' <summary>
        ''' Unlike ServiceItem, ServiceModel has a before-save event here but no after-save event.
        ''' </summary>
        <BreakpointEventCategory("ServiceModel")> _
        Public Event BeforeServiceModelSave As BeforeServiceModelSaveEventHandler

        Public Sub OnBeforeServiceModelSave(ByVal serviceModel As ServiceModel, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeServiceModelSave(serviceModel, e)
        End Sub

#End Region

#Region " Breakpoints "

        ' Breakpoint module, singleton instance
        Private Shared instance As ServiceLedgerBreakpoints = Nothing

#End Region

    End Class

End Namespace
