' Exposes hook points for meter-servicing and service-journal transactions. Each public event is
' paired with an On-prefixed method that raises it at one moment: open, new, load, save, process,
' or a ribbon button being registered or clicked. VB RaiseEvent runs the handlers in order before
' it returns, and does nothing when no handler is attached. So a caller can read the event args as
' soon as an On method returns. The block at the end declares handler delegate types for service
' item, model, request, meter and enquiry hooks.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Party
Imports Calvefen.Vision.Platform.Service
Imports DomainModel = Calvefen.Vision.Platform.Service.Transaction


Namespace Admin.Breakpoints

    Partial Public Class ServiceLedgerBreakpoints
        Inherits BreakpointModuleBase


#Region "Transaction.MeterServicing :: Breakpoints"

        ''' <summary>
        ''' Forwards the cell-repository request straight to the event of the same name. Handlers
        ''' finish before RaiseEvent returns, so anything a handler sets on e is visible to the
        ''' caller afterwards. The args are generic over MeterServicingLine, which ties them to the
        ''' line type rather than the whole transaction.
        ''' </summary>
        Public Sub OnMeterServicingUseCustomCellRepository(transaction As Transaction.MeterServicing, e As BreakpointCellRepositoryEventArgs(Of Transaction.MeterServicingLine))

            RaiseEvent MeterServicingUseCustomCellRepository(transaction, e)

        End Sub

        ''' <summary>
        ''' The category string tags this event with the other meter-servicing hooks, and the
        ''' journal events below use ServiceJournal. A new event should carry the matching string to
        ''' be grouped with its transaction.
        ''' </summary>
        <BreakpointEventCategory("MeterServicing")>
        Public Event MeterServicingUseCustomRepositoryButtonClick As MeterServicingUseCustomRepositoryButtonClickEventHandler
        ''' <summary>
        ''' The click args use the same line type argument as the cell-repository args, so the two
        ''' hooks stay aligned on MeterServicingLine.
        ''' </summary>
        Public Delegate Sub MeterServicingUseCustomRepositoryButtonClickEventHandler(transaction As Transaction.MeterServicing, e As BreakpointCellRepositoryClickEventArgs(Of Transaction.MeterServicingLine))

        Public Sub OnMeterServicingUseCustomRepositoryButtonClick(transaction As Transaction.MeterServicing, e As BreakpointCellRepositoryClickEventArgs(Of Transaction.MeterServicingLine))

            RaiseEvent MeterServicingUseCustomRepositoryButtonClick(transaction, e)
        End Sub


        <BreakpointEventCategory("MeterServicing")>
        Public Event AfterMeterServicingOpen As AfterMeterServicingOpenEventHandler
        Public Delegate Sub AfterMeterServicingOpenEventHandler(transaction As Transaction.MeterServicing, e As BreakpointOpenEventArgs)

        ''' <summary>
        ''' With no subscribers RaiseEvent is a no-op, so the caller never has to check for handlers
        ''' before calling this.
        ''' </summary>
        Public Sub OnAfterMeterServicingOpen(transaction As Transaction.MeterServicing, e As BreakpointOpenEventArgs)

            RaiseEvent AfterMeterServicingOpen(transaction, e)
        End Sub

#End Region

#Region "Transaction.ServiceJournal :: Breakpoints"

        ''' <summary>
        ''' Journal hooks follow one convention: After-events receive BreakpointEventArgs and only
        ''' report that a step happened.
        ''' </summary>
        <BreakpointEventCategory("ServiceJournal")>
        Public Event AfterServiceJournalNew As AfterServiceJournalNewEventHandler
        Public Delegate Sub AfterServiceJournalNewEventHandler(transaction As DomainModel.ServiceJournal, e As BreakpointEventArgs)

        Public Sub OnAfterServiceJournalNew(transaction As DomainModel.ServiceJournal, e As BreakpointEventArgs)
            RaiseEvent AfterServiceJournalNew(transaction, e)
        End Sub

        <BreakpointEventCategory("ServiceJournal")>
        Public Event AfterServiceJournalLoaded As AfterServiceJournalLoadedEventHandler
        Public Delegate Sub AfterServiceJournalLoadedEventHandler(transaction As DomainModel.ServiceJournal, e As BreakpointEventArgs)
        Public Sub OnAfterServiceJournalLoaded(transaction As DomainModel.ServiceJournal, e As BreakpointEventArgs)
            RaiseEvent AfterServiceJournalLoaded(transaction, e)
        End Sub


        <BreakpointEventCategory("ServiceJournal")>
        Public Event BeforeServiceJournalSave As BeforeServiceJournalSaveEventHandler
        ''' <summary>
        ''' Before-events take BreakpointCancelEventArgs so a handler can ask that the save not go
        ''' ahead. Raising the event stops nothing by itself, so the caller must inspect e after
        ''' OnBeforeServiceJournalSave returns and before saving.
        ''' </summary>
        Public Delegate Sub BeforeServiceJournalSaveEventHandler(transaction As DomainModel.ServiceJournal, e As BreakpointCancelEventArgs)

        Public Sub OnBeforeServiceJournalSave(transaction As DomainModel.ServiceJournal, e As BreakpointCancelEventArgs)
            RaiseEvent BeforeServiceJournalSave(transaction, e)
        End Sub

        <BreakpointEventCategory("ServiceJournal")>
        Public Event AfterServiceJournalSave As AfterServiceJournalSaveEventHandler
        Public Delegate Sub AfterServiceJournalSaveEventHandler(transaction As DomainModel.ServiceJournal, e As BreakpointEventArgs)

        Public Sub OnAfterServiceJournalSave(transaction As DomainModel.ServiceJournal, e As BreakpointEventArgs)
            RaiseEvent AfterServiceJournalSave(transaction, e)
        End Sub

        <BreakpointEventCategory("ServiceJournal")>
        Public Event BeforeServiceJournalProcess As BeforeServiceJournalProcessEventHandler
        ''' <summary>
        ''' As with the save hook, cancelling processing only works if the caller reads e after this
        ''' event is raised and acts on it.
        ''' </summary>
        Public Delegate Sub BeforeServiceJournalProcessEventHandler(transaction As DomainModel.ServiceJournal, e As BreakpointCancelEventArgs)

        Public Sub OnBeforeServiceJournalProcess(transaction As DomainModel.ServiceJournal, e As BreakpointCancelEventArgs)
            RaiseEvent BeforeServiceJournalProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("ServiceJournal")>
        Public Event AfterServiceJournalProcess As AfterServiceJournalProcessEventHandler
        Public Delegate Sub AfterServiceJournalProcessEventHandler(transaction As DomainModel.ServiceJournal, e As BreakpointEventArgs)

        Public Sub OnAfterServiceJournalProcess(transaction As DomainModel.ServiceJournal, e As BreakpointEventArgs)
            RaiseEvent AfterServiceJournalProcess(transaction, e)
        End Sub


        ''' <summary>
        ''' Unlike the click event, the register event passes a plain sender instead of the journal.
        ''' Its handler type is declared with the other delegates at the end of the class, so
        ''' handlers work from the args rather than from journal data.
        ''' </summary>
        <BreakpointEventCategory("ServiceJournal")>
        Public Event ServiceJournalCustomRibbonButtonRegister As ServiceJournalCustomRibbonButtonRegisterEventHandler

        Public Sub OnServiceJournalCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent ServiceJournalCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("ServiceJournal")>
        Public Event ServiceJournalCustomRibbonButtonClick As ServiceJournalCustomRibbonButtonClickEventHandler
        ''' <summary>
        ''' Clicks, by contrast, hand the handler the journal itself, so a button action can read or
        ''' change the transaction it was pressed on.
        ''' </summary>
        Public Delegate Sub ServiceJournalCustomRibbonButtonClickEventHandler(transaction As DomainModel.ServiceJournal, e As BreakpointCustomRibbonButtonClickEventArgs)

        Public Sub OnServiceJournalCustomRibbonButtonClick(transaction As DomainModel.ServiceJournal, e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent ServiceJournalCustomRibbonButtonClick(transaction, e)
        End Sub

        <BreakpointEventCategory("ServiceJournal")>
        Public Event AfterServiceJournalOpen As AfterServiceJournalOpenEventHandler
        ''' <summary>
        ''' Open hooks use BreakpointOpenEventArgs, like the meter-servicing open hook, rather than
        ''' the plain args used by new, load and save.
        ''' </summary>
        Public Delegate Sub AfterServiceJournalOpenEventHandler(transaction As DomainModel.ServiceJournal, e As BreakpointOpenEventArgs)
        Public Sub OnAfterServiceJournalOpen(transaction As DomainModel.ServiceJournal, e As BreakpointOpenEventArgs)
            RaiseEvent AfterServiceJournalOpen(transaction, e)
        End Sub

#End Region

        ''' <summary>
        ''' Delegate types nested in this class, so outside code names them as
        ''' ServiceLedgerBreakpoints members. After-handlers take BreakpointEventArgs and
        ''' Before-handlers take BreakpointCancelEventArgs, following the journal convention above.
        ''' </summary>
        Public Delegate Sub AfterServiceItemLoadedEventHandler(serviceItem As Calvefen.Vision.Platform.Service.ServiceItem, e As BreakpointEventArgs)
        Public Delegate Sub AfterServiceItemNewEventHandler(serviceItem As Calvefen.Vision.Platform.Service.ServiceItem, e As BreakpointEventArgs)
        Public Delegate Sub AfterServiceItemSaveEventHandler(serviceItem As Calvefen.Vision.Platform.Service.ServiceItem, e As BreakpointEventArgs)
        Public Delegate Sub AfterServiceModelLoadedEventHandler(serviceModel As Calvefen.Vision.Platform.Service.ServiceModel, e As BreakpointEventArgs)
        Public Delegate Sub AfterServiceModelNewEventHandler(serviceModel As Calvefen.Vision.Platform.Service.ServiceModel, e As BreakpointEventArgs)
        Public Delegate Sub AfterServiceModelSaveEventHandler(serviceModel As Calvefen.Vision.Platform.Service.ServiceModel, e As BreakpointEventArgs)
        Public Delegate Sub AfterServiceRequestLoadedEventHandler(serviceRequest As Calvefen.Vision.Platform.Service.ServiceRequest, e As BreakpointEventArgs)
        Public Delegate Sub AfterServiceRequestNewEventHandler(serviceRequest As Calvefen.Vision.Platform.Service.ServiceRequest, e As BreakpointEventArgs)
        Public Delegate Sub AfterServiceRequestSaveEventHandler(serviceRequest As Calvefen.Vision.Platform.Service.ServiceRequest, e As BreakpointEventArgs)
        Public Delegate Sub BeforeServiceItemSaveEventHandler(serviceItem As Calvefen.Vision.Platform.Service.ServiceItem, e As BreakpointCancelEventArgs)
        Public Delegate Sub BeforeServiceModelSaveEventHandler(serviceModel As Calvefen.Vision.Platform.Service.ServiceModel, e As BreakpointCancelEventArgs)
        Public Delegate Sub BeforeServiceRequestSaveEventHandler(serviceRequest As Calvefen.Vision.Platform.Service.ServiceRequest, e As BreakpointCancelEventArgs)
        ''' <summary>
        ''' Register handlers all take sender As Object and
        ''' BreakpointCustomRibbonButtonRegisterEventArgs, the same shape as the journal register
        ''' event.
        ''' </summary>
        Public Delegate Sub MeterBillingCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
        Public Delegate Sub MeterReadingCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
        Public Delegate Sub MeterServicingCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
        Public Delegate Sub ServiceActionCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
        Public Delegate Sub ServiceItemCustomRibbonButtonClickEventHandler(serviceItem As Calvefen.Vision.Platform.Service.ServiceItem, e As BreakpointCustomRibbonButtonClickEventArgs)
        Public Delegate Sub ServiceItemCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
        ''' <summary>
        ''' Enquiry handlers take types from Service.Enquiry, which share names with the Service
        ''' types. The namespace is written out in full to keep the two apart.
        ''' </summary>
        Public Delegate Sub ServiceItemEnquiryCustomRibbonButtonClickEventHandler(item As Calvefen.Vision.Platform.Service.Enquiry.ServiceItem, e As BreakpointCustomRibbonButtonClickEventArgs)
        Public Delegate Sub ServiceItemEnquiryCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
        ''' <summary>
        ''' ServiceJournalCustomRibbonButtonRegister is declared with this type, so changing its
        ''' signature changes what every subscriber of that event must accept.
        ''' </summary>
        Public Delegate Sub ServiceJournalCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
        Public Delegate Sub ServiceModelCustomRibbonButtonClickEventHandler(serviceModel As Calvefen.Vision.Platform.Service.ServiceModel, e As BreakpointCustomRibbonButtonClickEventArgs)
        Public Delegate Sub ServiceModelCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
        Public Delegate Sub ServiceModelEnquiryCustomRibbonButtonClickEventHandler(model As Calvefen.Vision.Platform.Service.Enquiry.ServiceModel, e As BreakpointCustomRibbonButtonClickEventArgs)
        Public Delegate Sub ServiceModelEnquiryCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
        Public Delegate Sub ServiceRequestCustomRibbonButtonClickEventHandler(serviceRequest As Calvefen.Vision.Platform.Service.ServiceRequest, e As BreakpointCustomRibbonButtonClickEventArgs)
        Public Delegate Sub ServiceRequestCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
        Public Delegate Sub ServiceRequestEnquiryCustomRibbonButtonClickEventHandler(request As Calvefen.Vision.Platform.Service.Enquiry.ServiceRequest, e As BreakpointCustomRibbonButtonClickEventArgs)
        Public Delegate Sub ServiceRequestEnquiryCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)

    End Class

End Namespace
