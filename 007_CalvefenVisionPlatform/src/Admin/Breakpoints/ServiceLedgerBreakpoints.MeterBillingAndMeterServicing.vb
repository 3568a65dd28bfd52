' Exposes hook points in the meter billing and meter servicing transaction flows as public events,
' and most of them are paired with a public On-method that other code calls to raise them. Each
' On-method only forwards its arguments through RaiseEvent. With no handler attached, the call
' returns without effect. With several attached, they run synchronously in subscription order and
' share one event-args object, so later handlers see changes made by earlier ones. The
' BreakpointEventCategory attribute files each event under MeterBilling or MeterServicing, and the
' Before-events carry cancel-capable args that the caller can inspect once the On-method returns.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Ribbon

Namespace Admin.Breakpoints

    Partial Public Class ServiceLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region "Meter Billing"

#Region "Meter Billing Line"

        ''' <summary>
        ''' The args are generic over MeterBillingLine, so a handler receives the billing line
        ''' already typed and needs no cast, alongside the owning MeterBilling transaction.
        ''' </summary>
        <BreakpointEventCategory("MeterBilling")>
        Public Event MeterBillingUseCustomCellRepository As MeterBillingUseCustomCellRepositoryEventHandler
        Public Delegate Sub MeterBillingUseCustomCellRepositoryEventHandler(transaction As Service.Transaction.MeterBilling, e As BreakpointCellRepositoryEventArgs(Of Service.Transaction.MeterBillingLine))

        ''' <summary>
        ''' Call this with the same args instance the caller will read afterwards, because handlers
        ''' report back by changing that object rather than through a return value.
        ''' </summary>
        Public Sub OnMeterBillingUseCustomCellRepository(ByVal transaction As Service.Transaction.MeterBilling, _
            ByVal e As BreakpointCellRepositoryEventArgs(Of Service.Transaction.MeterBillingLine))

            RaiseEvent MeterBillingUseCustomCellRepository(transaction, e)

        End Sub

        ''' <summary>
        ''' This uses the click variant of the repository args, so a handler for this event cannot
        ''' share a signature with the cell-repository event above, even though both work on
        ''' MeterBillingLine.
        ''' </summary>
        <BreakpointEventCategory("MeterBilling")>
        Public Event MeterBillingUseCustomRepositoryButtonClick As MeterBillingUseCustomRepositoryButtonClickEventHandler
        Public Delegate Sub MeterBillingUseCustomRepositoryButtonClickEventHandler(transaction As Service.Transaction.MeterBilling, e As BreakpointCellRepositoryClickEventArgs(Of Service.Transaction.MeterBillingLine))

        Public Sub OnMeterBillingUseCustomRepositoryButtonClick(ByVal transaction As Service.Transaction.MeterBilling,
                                                              ByVal e As BreakpointCellRepositoryClickEventArgs(Of Service.Transaction.MeterBillingLine))

            RaiseEvent MeterBillingUseCustomRepositoryButtonClick(transaction, e)

        End Sub

#End Region

        ''' <summary>
        ''' Unlike the servicing After-events, which pass plain BreakpointEventArgs, this one passes
        ''' BreakpointOpenEventArgs, so handlers must be written against that args type.
        ''' </summary>
        <BreakpointEventCategory("MeterBilling")>
        Public Event AfterMeterBillingOpen As AfterMeterBillingOpenEventHandler
        Public Delegate Sub AfterMeterBillingOpenEventHandler(transaction As Service.Transaction.MeterBilling, e As BreakpointOpenEventArgs)

        Public Sub OnAfterMeterBillingOpen(ByVal transaction As Service.Transaction.MeterBilling, ByVal e As BreakpointOpenEventArgs)

            RaiseEvent AfterMeterBillingOpen(transaction, e)

        End Sub

#End Region

#Region "Transaction Processing"

#Region "Meter Servicing - General"

        ''' <summary>
        ''' The New and Loaded events have identical signatures and differ only in which On-method
        ''' the caller invokes, so the caller alone decides which one fires.
        ''' </summary>
        <BreakpointEventCategory("MeterServicing")>
        Public Event AfterMeterServicingNew As AfterMeterServicingNewEventHandler
        Public Delegate Sub AfterMeterServicingNewEventHandler(transaction As Service.Transaction.MeterServicing, e As BreakpointEventArgs)

        Public Sub OnAfterMeterServicingNew(ByVal transaction As Service.Transaction.MeterServicing, ByVal e As BreakpointEventArgs)

            RaiseEvent AfterMeterServicingNew(transaction, e)

        End Sub

        <BreakpointEventCategory("MeterServicing")>
        Public Event AfterMeterServicingLoaded As AfterMeterServicingLoadedEventHandler
        Public Delegate Sub AfterMeterServicingLoadedEventHandler(transaction As Service.Transaction.MeterServicing, e As BreakpointEventArgs)

        Public Sub OnAfterMeterServicingLoaded(ByVal transaction As Service.Transaction.MeterServicing, ByVal e As BreakpointEventArgs)

            RaiseEvent AfterMeterServicingLoaded(transaction, e)

        End Sub

        ''' <summary>
        ''' This takes BreakpointCancelEventArgs. RaiseEvent returns only after every handler has
        ''' run, so the code that calls OnBeforeMeterServicingSave can check the args for a cancel
        ''' request before it continues.
        ''' </summary>
        <BreakpointEventCategory("MeterServicing")>
        Public Event BeforeMeterServicingSave As BeforeMeterServicingSaveEventHandler
        Public Delegate Sub BeforeMeterServicingSaveEventHandler(transaction As Service.Transaction.MeterServicing, e As BreakpointCancelEventArgs)

        Public Sub OnBeforeMeterServicingSave(ByVal transaction As Service.Transaction.MeterServicing, ByVal e As BreakpointCancelEventArgs)

            RaiseEvent BeforeMeterServicingSave(transaction, e)

        End Sub

        ''' <summary>
        ''' This pairs with the Before-save event, but its plain args offer handlers no cancel path
        ''' once it is raised.
        ''' </summary>
        <BreakpointEventCategory("MeterServicing")>
        Public Event AfterMeterServicingSave As AfterMeterServicingSaveEventHandler
        Public Delegate Sub AfterMeterServicingSaveEventHandler(transaction As Service.Transaction.MeterServicing, e As BreakpointEventArgs)

        Public Sub OnAfterMeterServicingSave(ByVal transaction As Service.Transaction.MeterServicing, ByVal e As BreakpointEventArgs)

            RaiseEvent AfterMeterServicingSave(transaction, e)

        End Sub

        ''' <summary>
        ''' This follows the same cancel pattern as the Before-save event. Any handler may set the
        ''' shared args, and the caller reads the combined result after every handler has run.
        ''' </summary>
        <BreakpointEventCategory("MeterServicing")>
        Public Event BeforeMeterServicingProcess As BeforeMeterServicingProcessEventHandler
        Public Delegate Sub BeforeMeterServicingProcessEventHandler(transaction As Service.Transaction.MeterServicing, e As BreakpointCancelEventArgs)

        Public Sub OnBeforeMeterServicingProcess(ByVal transaction As Service.Transaction.MeterServicing, ByVal e As BreakpointCancelEventArgs)

            RaiseEvent BeforeMeterServicingProcess(transaction, e)

        End Sub

        <BreakpointEventCategory("MeterServicing")>
        Public Event AfterMeterServicingProcess As AfterMeterServicingProcessEventHandler
        Public Delegate Sub AfterMeterServicingProcessEventHandler(transaction As Service.Transaction.MeterServicing, e As BreakpointEventArgs)

        Public Sub OnAfterMeterServicingProcess(ByVal transaction As Service.Transaction.MeterServicing, ByVal e As BreakpointEventArgs)

            RaiseEvent AfterMeterServicingProcess(transaction, e)

        End Sub

#End Region

#Region "Meter Servicing - Custom Ribbon Button"

        ''' <summary>
        ''' Unlike every other raiser here, this one passes an Object sender instead of a
        ''' MeterServicing transaction, so registration handlers get no typed transaction argument.
        ''' </summary>
        <BreakpointEventCategory("MeterServicing")>
        Public Event MeterServicingCustomRibbonButtonRegister As MeterServicingCustomRibbonButtonRegisterEventHandler

        Public Sub OnMeterServicingCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)

            RaiseEvent MeterServicingCustomRibbonButtonRegister(sender, e)

        End Sub

        <BreakpointEventCategory("MeterServicing")>
        Public Event MeterServicingCustomRibbonButtonClick As MeterServicingCustomRibbonButtonClickEventHandler
        ''' <summary>
        ''' The click event does carry the MeterServicing transaction, so a handler can act on the
        ''' document whose ribbon button was pressed.
        ''' </summary>
        Public Delegate Sub MeterServicingCustomRibbonButtonClickEventHandler(transaction As Service.Transaction.MeterServicing, e As BreakpointCustomRibbonButtonClickEventArgs)

        Public Sub OnMeterServicingCustomRibbonButtonClick(ByVal transaction As Service.Transaction.MeterServicing, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)

            RaiseEvent MeterServicingCustomRibbonButtonClick(transaction, e)

        End Sub

#End Region

#Region "Meter Servicing - Lines"

        ''' <summary>
        ''' The args are generic over MeterServicingLine, so handlers receive the changed line typed
        ''' for meter servicing rather than as a general object.
        ''' </summary>
        <BreakpointEventCategory("MeterServicing")>
        Public Event MeterServicingCellValueChanged As MeterServicingCellValueChangedEventHandler
        Public Delegate Sub MeterServicingCellValueChangedEventHandler(transaction As Service.Transaction.MeterServicing, e As BreakpointCellValueChangedEventArgs(Of Service.Transaction.MeterServicingLine))

        Public Sub OnMeterServicingCellValueChanged(ByVal transaction As Service.Transaction.MeterServicing, _
            ByVal e As BreakpointCellValueChangedEventArgs(Of Service.Transaction.MeterServicingLine))

            RaiseEvent MeterServicingCellValueChanged(transaction, e)

        End Sub

        ''' <summary>
        ''' This shares BreakpointCellRepositoryEventArgs(Of MeterServicingLine) with the Use event
        ''' below, so one handler signature can serve both.
        ''' </summary>
        <BreakpointEventCategory("MeterServicing")>
        Public Event MeterServicingDisableCustomCellRepository As MeterServicingDisableCustomCellRepositoryEventHandler
        Public Delegate Sub MeterServicingDisableCustomCellRepositoryEventHandler(transaction As Service.Transaction.MeterServicing, e As BreakpointCellRepositoryEventArgs(Of Service.Transaction.MeterServicingLine))

        ''' <summary>
        ''' This only raises the event; what a handler changes in the args is read back by whichever
        ''' caller invoked it.
        ''' </summary>
        Public Sub OnMeterServicingDisableCustomCellRepository(ByVal transaction As Service.Transaction.MeterServicing, _
            ByVal e As BreakpointCellRepositoryEventArgs(Of Service.Transaction.MeterServicingLine))

            RaiseEvent MeterServicingDisableCustomCellRepository(transaction, e)

        End Sub

#Region "Meter Type"

        <BreakpointEventCategory("MeterServicing")>
        Public Event MeterServicingUseCustomCellRepository As MeterServicingUseCustomCellRepositoryEventHandler
        Public Delegate Sub MeterServicingUseCustomCellRepositoryEventHandler(transaction As Service.Transaction.MeterServicing, e As BreakpointCellRepositoryEventArgs(Of Service.Transaction.MeterServicingLine))

#End Region

#End Region

#End Region

    End Class

End Namespace
