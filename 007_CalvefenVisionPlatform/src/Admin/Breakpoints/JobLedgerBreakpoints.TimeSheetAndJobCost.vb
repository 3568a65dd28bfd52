' Declares hook points that let breakpoint modules observe and step into timesheet and job cost
' transactions. Each hook is an event, a delegate that fixes the handler signature, and a public
' On method that transaction code calls to raise the event. RaiseEvent calls the attached handlers
' synchronously, one after another, and does nothing when no handler is attached. The
' BreakpointEventCategory attribute tags each event as TimeSheet or JobCost. Handlers receive the
' live transaction plus one arguments object shared by all of them, so the raiser sees whatever
' handlers set on it once the On method returns.
Imports Calvefen.Vision.Platform.JobCosting.Transaction

Namespace Admin.Breakpoints
Partial Public Class JobLedgerBreakpoints
    Inherits BreakpointModuleBase

    <BreakpointEventCategory("TimeSheet")>
    Public Event TimesheetUseCustomCellRepository As TimesheetUseCustomCellRepositoryEventHandler
    ''' <summary>
    ''' The arguments are generic over TimesheetLine, so the cell repository data refers to
    ''' timesheet rows. The JobCost repository delegate uses JobCostLine instead.
    ''' </summary>
    Public Delegate Sub TimesheetUseCustomCellRepositoryEventHandler(transaction As Timesheet, e As BreakpointCellRepositoryEventArgs(Of TimesheetLine))
    Public Sub OnTimesheetUseCustomCellRepository(ByVal transaction As Timesheet, ByVal e As BreakpointCellRepositoryEventArgs(Of TimesheetLine))
        ' Handlers run in the order they subscribed. An exception thrown by one handler reaches
        ' whoever called this method, and the handlers after it do not run.
        RaiseEvent TimesheetUseCustomCellRepository(transaction, e)
    End Sub


    <BreakpointEventCategory("TimeSheet")>
    Public Event TimesheetUseCustomRepositoryButtonClick As TimesheetUseCustomRepositoryButtonClickEventHandler
    Public Delegate Sub TimesheetUseCustomRepositoryButtonClickEventHandler(transaction As Timesheet, e As BreakpointCellRepositoryClickEventArgs(Of TimesheetLine))
    Public Sub OnTimesheetUseCustomRepositoryButtonClick(ByVal transaction As Timesheet, ByVal e As BreakpointCellRepositoryClickEventArgs(Of TimesheetLine))
        RaiseEvent TimesheetUseCustomRepositoryButtonClick(transaction, e)
    End Sub

    <BreakpointEventCategory("TimeSheet")>
    Public Event AfterTimesheetOpen As AfterTimesheetOpenEventHandler
    ''' <summary>
    ''' The Open and Add hooks take their own argument types, while most job cost hooks take the
    ''' plain BreakpointEventArgs.
    ''' </summary>
    Public Delegate Sub AfterTimesheetOpenEventHandler(transaction As Timesheet, e As BreakpointOpenEventArgs)
    Public Sub OnAfterTimesheetOpen(ByVal transaction As Timesheet, ByVal e As BreakpointOpenEventArgs)
        RaiseEvent AfterTimesheetOpen(transaction, e)
    End Sub

    <BreakpointEventCategory("TimeSheet")>
    Public Event AfterTimesheetAdd As AfterTimesheetAddEventHandler
    Public Delegate Sub AfterTimesheetAddEventHandler(transaction As Timesheet, e As BreakpointAddEventArgs)
    Public Sub OnAfterTimesheetAdd(ByVal transaction As Timesheet, ByVal e As BreakpointAddEventArgs)
        RaiseEvent AfterTimesheetAdd(transaction, e)
    End Sub

    <BreakpointEventCategory("JobCost")>
    Public Event AfterJobCostNew As AfterJobCostNewEventHandler
    Public Delegate Sub AfterJobCostNewEventHandler(transaction As JobCost, e As BreakpointEventArgs)
    Public Sub OnAfterJobCostNew(ByVal transaction As JobCost, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterJobCostNew(transaction, e)
    End Sub

    <BreakpointEventCategory("JobCost")>
    Public Event AfterJobCostLoaded As AfterJobCostLoadedEventHandler
    Public Delegate Sub AfterJobCostLoadedEventHandler(transaction As JobCost, e As BreakpointEventArgs)
    Public Sub OnAfterJobCostLoaded(ByVal transaction As JobCost, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterJobCostLoaded(transaction, e)
    End Sub

    <BreakpointEventCategory("JobCost")>
    Public Event BeforeJobCostSave As BeforeJobCostSaveEventHandler
    ''' <summary>
    ''' BeforeJobCostSave and BeforeJobCostProcess are the only hooks here that take
    ''' BreakpointCancelEventArgs. The caller should inspect e after raising, because every handler
    ''' shares that one instance and a later handler sees what an earlier one set.
    ''' </summary>
    Public Delegate Sub BeforeJobCostSaveEventHandler(transaction As JobCost, e As BreakpointCancelEventArgs)
    Public Sub OnBeforeJobCostSave(ByVal transaction As JobCost, ByVal e As BreakpointCancelEventArgs)
        RaiseEvent BeforeJobCostSave(transaction, e)
    End Sub

    <BreakpointEventCategory("JobCost")>
    Public Event AfterJobCostSave As AfterJobCostSaveEventHandler
    Public Delegate Sub AfterJobCostSaveEventHandler(transaction As JobCost, e As BreakpointEventArgs)
    Public Sub OnAfterJobCostSave(ByVal transaction As JobCost, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterJobCostSave(transaction, e)
    End Sub

    <BreakpointEventCategory("JobCost")>
    Public Event BeforeJobCostProcess As BeforeJobCostProcessEventHandler
    Public Delegate Sub BeforeJobCostProcessEventHandler(transaction As JobCost, e As BreakpointCancelEventArgs)
    Public Sub OnBeforeJobCostProcess(ByVal transaction As JobCost, ByVal e As BreakpointCancelEventArgs)
        RaiseEvent BeforeJobCostProcess(transaction, e)
    End Sub

    <BreakpointEventCategory("JobCost")>
    Public Event AfterJobCostProcess As AfterJobCostProcessEventHandler
    Public Delegate Sub AfterJobCostProcessEventHandler(transaction As JobCost, e As BreakpointEventArgs)
    Public Sub OnAfterJobCostProcess(ByVal transaction As JobCost, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterJobCostProcess(transaction, e)
    End Sub

    <BreakpointEventCategory("JobCost")>
    Public Event JobCostJobChanged As JobCostJobChangedEventHandler
    Public Delegate Sub JobCostJobChangedEventHandler(transaction As JobCost, e As BreakpointEventArgs)
    Public Sub OnJobCostJobChanged(ByVal transaction As JobCost, ByVal e As BreakpointEventArgs)
        RaiseEvent JobCostJobChanged(transaction, e)
    End Sub

    <BreakpointEventCategory("JobCost")>
    Public Event JobCostCustomRibbonButtonRegister As JobCostCustomRibbonButtonRegisterEventHandler
    ''' <summary>
    ''' This raiser passes an untyped sender instead of a JobCost, unlike the other raisers.
    ''' Handlers of this event therefore cannot count on receiving the transaction as a JobCost.
    ''' </summary>
    Public Sub OnJobCostCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
        RaiseEvent JobCostCustomRibbonButtonRegister(sender, e)
    End Sub

    <BreakpointEventCategory("JobCost")>
    Public Event JobCostCustomRibbonButtonClick As JobCostCustomRibbonButtonClickEventHandler
    Public Delegate Sub JobCostCustomRibbonButtonClickEventHandler(transaction As JobCost, e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Sub OnJobCostCustomRibbonButtonClick(ByVal transaction As JobCost, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
        RaiseEvent JobCostCustomRibbonButtonClick(transaction, e)
    End Sub

    <BreakpointEventCategory("JobCost")>
    Public Event JobCostCellValueChanged As JobCostCellValueChangedEventHandler
    ''' <summary>
    ''' The arguments are typed on JobCostLine, the line type of the job cost, so handlers work with
    ''' job cost rows rather than timesheet rows.
    ''' </summary>
    Public Delegate Sub JobCostCellValueChangedEventHandler(transaction As JobCost, e As BreakpointCellValueChangedEventArgs(Of JobCostLine))
    Public Sub OnJobCostCellValueChanged(transaction As JobCost, e As BreakpointCellValueChangedEventArgs(Of JobCostLine))
        RaiseEvent JobCostCellValueChanged(transaction, e)
    End Sub

    <BreakpointEventCategory("JobCost")>
    Public Event JobCostDisableCustomCellRepository As JobCostDisableCustomCellRepositoryEventHandler
    ''' <summary>
    ''' This matches the timesheet cell repository delegate, but it works over JobCostLine and takes
    ''' a JobCost transaction.
    ''' </summary>
    Public Delegate Sub JobCostDisableCustomCellRepositoryEventHandler(transaction As JobCost, e As BreakpointCellRepositoryEventArgs(Of JobCostLine))
End Class
End Namespace
