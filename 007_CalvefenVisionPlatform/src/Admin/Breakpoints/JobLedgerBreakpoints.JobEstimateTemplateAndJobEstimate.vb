' Exposes job-estimate-template and job-estimate hooks as public events, one part of a breakpoint
' module built on BreakpointModuleBase. Each event is paired with a public On method that only
' raises it. Form or transaction code calls that method at the matching point, and every
' subscribed handler runs before control returns. The BreakpointEventCategory attribute on each
' event groups the events under one of two category strings. The Before pairs take cancel-capable
' arguments, and the cell events carry line-level generic arguments.
Imports Calvefen.Vision.Platform.Core.Breakpoints
Imports Calvefen.Vision.Platform.General
Imports Calvefen.Vision.Platform.JobCosting.Transaction

Namespace Admin.Breakpoints
    Partial Public Class JobLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region "JobEstimateTemplate"

        ''' <summary>
        ''' The category string groups this event with the other template hooks. The estimate events
        ''' below use "JobEstimate" instead, so a new event must use the string of the group it
        ''' belongs to.
        ''' </summary>
        <BreakpointEventCategory("JobEstimateTemplate")>
        Public Event JobEstimateTemplateJobChanged As JobEstimateTemplateJobChangedEventHandler

        ''' <summary>
        ''' RaiseEvent is a no-op when nothing is subscribed, so callers need no null check.
        ''' Handlers run synchronously in subscription order. An exception in one handler propagates
        ''' to this method's caller and stops the later handlers.
        ''' </summary>
        Public Sub OnJobEstimateTemplateJobChanged(ByVal template As Calvefen.Vision.Platform.JobCosting.JobEstimateTemplate, ByVal e As BreakpointEventArgs)
            RaiseEvent JobEstimateTemplateJobChanged(template, e)
        End Sub

        <BreakpointEventCategory("JobEstimateTemplate")>
        Public Event JobEstimateTemplateCustomRibbonButtonRegister As JobEstimateTemplateCustomRibbonButtonRegisterEventHandler

        ''' <summary>
        ''' The sender is typed Object, not a template as the other template hooks use, so handlers
        ''' must check its type before using it as an entity.
        ''' </summary>
        Public Sub OnJobEstimateTemplateCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent JobEstimateTemplateCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("JobEstimateTemplate")>
        Public Event JobEstimateTemplateCustomRibbonButtonClick As JobEstimateTemplateCustomRibbonButtonClickEventHandler

        ''' <summary>
        ''' Passes the template with the click arguments so a handler can tell which button was
        ''' pressed and act on the current template.
        ''' </summary>
        Public Sub OnJobEstimateTemplateCustomRibbonButtonClick(ByVal template As Calvefen.Vision.Platform.JobCosting.JobEstimateTemplate, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent JobEstimateTemplateCustomRibbonButtonClick(template, e)
        End Sub

#End Region

#Region "Job Estimate"

        ''' <summary>
        ''' Each estimate hook declares its own nested delegate next to the event. Changing a
        ''' delegate's signature changes the handler signature every subscriber must match.
        ''' </summary>
        <BreakpointEventCategory("JobEstimate")>
        Public Event AfterJobEstimateNew As AfterJobEstimateNewEventHandler
        Public Delegate Sub AfterJobEstimateNewEventHandler(transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, e As BreakpointEventArgs)

        Public Sub OnAfterJobEstimateNew(ByVal transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterJobEstimateNew(transaction, e)
        End Sub

        <BreakpointEventCategory("JobEstimate")>
        Public Event AfterJobEstimateLoaded As AfterJobEstimateLoadedEventHandler
        Public Delegate Sub AfterJobEstimateLoadedEventHandler(transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, e As BreakpointEventArgs)

        Public Sub OnAfterJobEstimateLoaded(ByVal transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterJobEstimateLoaded(transaction, e)
        End Sub

        ''' <summary>
        ''' Unlike the After hooks, this pair takes BreakpointCancelEventArgs. The code that calls
        ''' OnBeforeJobEstimateSave must inspect e after it returns if a handler's cancellation is
        ''' to stop the save.
        ''' </summary>
        <BreakpointEventCategory("JobEstimate")>
        Public Event BeforeJobEstimateSave As BeforeJobEstimateSaveEventHandler
        Public Delegate Sub BeforeJobEstimateSaveEventHandler(transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, e As BreakpointCancelEventArgs)

        ''' <summary>
        ''' Every handler receives the same e, so a later handler can overwrite what an earlier one
        ''' set. The value seen after the call is whatever the last writer left.
        ''' </summary>
        Public Sub OnBeforeJobEstimateSave(ByVal transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeJobEstimateSave(transaction, e)
        End Sub

        <BreakpointEventCategory("JobEstimate")>
        Public Event AfterJobEstimateSave As AfterJobEstimateSaveEventHandler
        Public Delegate Sub AfterJobEstimateSaveEventHandler(transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, e As BreakpointEventArgs)

        Public Sub OnAfterJobEstimateSave(ByVal transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterJobEstimateSave(transaction, e)
        End Sub

        ''' <summary>
        ''' The process hooks mirror the save pair: a cancel-capable Before followed by a plain
        ''' After. The After call belongs only after processing has actually run.
        ''' </summary>
        <BreakpointEventCategory("JobEstimate")>
        Public Event BeforeJobEstimateProcess As BeforeJobEstimateProcessEventHandler
        Public Delegate Sub BeforeJobEstimateProcessEventHandler(transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, e As BreakpointCancelEventArgs)

        Public Sub OnBeforeJobEstimateProcess(ByVal transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeJobEstimateProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("JobEstimate")>
        Public Event AfterJobEstimateProcess As AfterJobEstimateProcessEventHandler
        Public Delegate Sub AfterJobEstimateProcessEventHandler(transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, e As BreakpointEventArgs)

        Public Sub OnAfterJobEstimateProcess(ByVal transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterJobEstimateProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("JobEstimate")>
        Public Event JobEstimateJobChanged As JobEstimateJobChangedEventHandler
        Public Delegate Sub JobEstimateJobChangedEventHandler(transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, e As BreakpointEventArgs)

        Public Sub OnJobEstimateJobChanged(ByVal transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, ByVal e As BreakpointEventArgs)
            RaiseEvent JobEstimateJobChanged(transaction, e)
        End Sub

        ''' <summary>
        ''' Like the template register hook, this uses an Object sender rather than the estimate.
        ''' </summary>
        <BreakpointEventCategory("JobEstimate")>
        Public Event JobEstimateCustomRibbonButtonRegister As JobEstimateCustomRibbonButtonRegisterEventHandler

        Public Sub OnJobEstimateCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent JobEstimateCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' The delegate matches the template click shape, but the first argument is the estimate
        ''' transaction rather than a template.
        ''' </summary>
        <BreakpointEventCategory("JobEstimate")>
        Public Event JobEstimateCustomRibbonButtonClick As JobEstimateCustomRibbonButtonClickEventHandler
        Public Delegate Sub JobEstimateCustomRibbonButtonClickEventHandler(transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, e As BreakpointCustomRibbonButtonClickEventArgs)

        Public Sub OnJobEstimateCustomRibbonButtonClick(ByVal transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent JobEstimateCustomRibbonButtonClick(transaction, e)
        End Sub

        ''' <summary>
        ''' The arguments are generic over JobEstimateLine, so handlers receive the edited line
        ''' typed directly rather than as a plain object.
        ''' </summary>
        <BreakpointEventCategory("JobEstimate")>
        Public Event JobEstimateCellValueChanged As JobEstimateCellValueChangedEventHandler
        Public Delegate Sub JobEstimateCellValueChangedEventHandler(transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, e As BreakpointCellValueChangedEventArgs(Of JobEstimateLine))

        Public Sub OnJobEstimateCellValueChanged(ByVal transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, ByVal e As BreakpointCellValueChangedEventArgs(Of JobEstimateLine))
            RaiseEvent JobEstimateCellValueChanged(transaction, e)
        End Sub

        ''' <summary>
        ''' BreakpointCellRepositoryEventArgs is generic over the same line type, so a handler works
        ''' against the estimate's line rows when deciding on the cell repository.
        ''' </summary>
        <BreakpointEventCategory("JobEstimate")>
        Public Event JobEstimateDisableCustomCellRepository As JobEstimateDisableCustomCellRepositoryEventHandler
        Public Delegate Sub JobEstimateDisableCustomCellRepositoryEventHandler(transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, e As BreakpointCellRepositoryEventArgs(Of JobEstimateLine))

        ''' <summary>
        ''' Like the other On methods, this forwards e unchanged. Any decision a handler records on
        ''' e is left for the caller to read after this returns.
        ''' </summary>
        Public Sub OnJobEstimateDisableCustomCellRepository(ByVal transaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobEstimate, ByVal e As BreakpointCellRepositoryEventArgs(Of JobEstimateLine))
            RaiseEvent JobEstimateDisableCustomCellRepository(transaction, e)
        End Sub

#End Region


    End Class
End Namespace
