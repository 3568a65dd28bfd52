Imports Calvefen.Vision.Platform.JobCosting.Transaction

Namespace Admin.Breakpoints


    Partial Public Class JobLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region " Job Estimate breakpoint registrations "

        ''' <summary>
        ''' Provides a breakpoint on Transaction allowing a client to alter the list of repositories for a cell before the cell list is displayed to the user. Use
        ''' this if you want to change just the list of repositories.
        ''' </summary>
        <BreakpointEventCategory("JobEstimate")>
        Public Event JobEstimateUseCustomCellRepository As JobEstimateUseCustomCellRepositoryEventHandler
        Public Delegate Sub JobEstimateUseCustomCellRepositoryEventHandler(transaction As JobEstimate, e As BreakpointCellRepositoryEventArgs(Of JobEstimateLine))

        ''' <summary>
        ''' Provides a breakpoint on Transaction allowing a client to alter the list of repositories for a cell before the cell list is displayed to the user. Use
        ''' this if you want to change both the list of repositories and the way the repository opens.
        ''' </summary>
        <BreakpointEventCategory("JobEstimate")>
        Public Event JobEstimateUseCustomRepositoryButtonClick As JobEstimateUseCustomRepositoryButtonClickEventHandler
        Public Delegate Sub JobEstimateUseCustomRepositoryButtonClickEventHandler(transaction As JobEstimate, e As BreakpointCellRepositoryClickEventArgs(Of JobEstimateLine))

        ''' <summary>
        ''' Provides a breakpoint on Transaction allowing a client to perform actions after a transaction has been opened from the database or is displayed for a new transaction.
        ''' </summary>
        <BreakpointEventCategory("JobEstimate")>
        Public Event AfterJobEstimateOpen As AfterJobEstimateOpenEventHandler
        Public Delegate Sub AfterJobEstimateOpenEventHandler(transaction As JobEstimate, e As BreakpointOpenEventArgs)

        ''' <summary>
        ''' Provides a breakpoint on Transaction allowing a client to perform actions after a transaction has been added to the master list of transactions..
        ''' </summary>
        <BreakpointEventCategory("JobEstimate")>
        Public Event AfterJobEstimateAdd As AfterJobEstimateAddEventHandler
        Public Delegate Sub AfterJobEstimateAddEventHandler(transaction As JobEstimate, e As BreakpointAddEventArgs)

        ''' <summary>
        ''' If a handler throws, the exception reaches the caller of this method and the remaining
        ''' handlers are not run.
        ''' </summary>
        Public Sub OnJobEstimateUseCustomCellRepository(ByVal transaction As JobEstimate, ByVal e As BreakpointCellRepositoryEventArgs(Of JobEstimateLine))
            RaiseEvent JobEstimateUseCustomCellRepository(transaction, e)
        End Sub


        ''' <summary>
        ''' Handlers share one e, so changes one add-on makes to the repository list or to the click
        ''' handling are visible to the add-ons after it.
        ''' </summary>
        Public Sub OnJobEstimateUseCustomRepositoryButtonClick(ByVal transaction As JobEstimate, ByVal e As BreakpointCellRepositoryClickEventArgs(Of JobEstimateLine))
            RaiseEvent JobEstimateUseCustomRepositoryButtonClick(transaction, e)
        End Sub


        Public Sub OnAfterJobEstimateOpen(ByVal transaction As JobEstimate, ByVal e As BreakpointOpenEventArgs)
            RaiseEvent AfterJobEstimateOpen(transaction, e)
        End Sub

        Public Sub OnAfterJobEstimateAdd(ByVal transaction As JobEstimate, ByVal e As BreakpointAddEventArgs)
            RaiseEvent AfterJobEstimateAdd(transaction, e)
        End Sub

#End Region


        ''' <summary>
        ''' Provides a breakpoint allowing a client to perform an action after a new transaction has been displayed.
        ''' </summary>
        <BreakpointEventCategory("TimeSheet")>
        Public Event AfterTimeSheetNew As AfterTimeSheetNewEventHandler
        Public Delegate Sub AfterTimeSheetNewEventHandler(transaction As Timesheet, e As BreakpointEventArgs)

        ''' <summary>
        ''' Provides a breakpoint allowing a client to perform an action after a saved transaction has been loaded and displayed.
        ''' </summary>
        <BreakpointEventCategory("TimeSheet")>
        Public Event AfterTimeSheetLoaded As AfterTimeSheetLoadedEventHandler
        Public Delegate Sub AfterTimeSheetLoadedEventHandler(transaction As Timesheet, e As BreakpointEventArgs)

        ''' <summary>
        ''' Provides a breakpoint allowing a client to perform an action before a transaction is saved.
        ''' </summary>
        <BreakpointEventCategory("TimeSheet")>
        Public Event BeforeTimeSheetSave As BeforeTimeSheetSaveEventHandler
        Public Delegate Sub BeforeTimeSheetSaveEventHandler(transaction As Timesheet, e As BreakpointCancelEventArgs)

        ''' <summary>
        ''' Provides a breakpoint allowing a client to perform an action after a transaction is saved.
        ''' </summary>
        <BreakpointEventCategory("TimeSheet")>
        Public Event AfterTimeSheetSave As AfterTimeSheetSaveEventHandler
        Public Delegate Sub AfterTimeSheetSaveEventHandler(transaction As Timesheet, e As BreakpointEventArgs)

        ''' <summary>
        ''' Provides a breakpoint allowing a client to perform an action before a transaction is processed.
        ''' </summary>
        <BreakpointEventCategory("TimeSheet")>
        Public Event BeforeTimeSheetProcess As BeforeTimeSheetProcessEventHandler
        Public Delegate Sub BeforeTimeSheetProcessEventHandler(transaction As Timesheet, e As BreakpointCancelEventArgs)

        ''' <summary>
        ''' Provides a breakpoint allowing a client to perform an action after a transaction is processed.
        ''' </summary>
        <BreakpointEventCategory("TimeSheet")>
        Public Event AfterTimeSheetProcess As AfterTimeSheetProcessEventHandler
        Public Delegate Sub AfterTimeSheetProcessEventHandler(transaction As Timesheet, e As BreakpointEventArgs)

        ''' <summary>
        ''' Provides a breakpoint that allows clients custom ribbon buttons to be added.
        ''' </summary>
        <BreakpointEventCategory("TimeSheet")>
        Public Event TimeSheetCustomRibbonButtonRegister As TimeSheetCustomRibbonButtonRegisterEventHandler

        ''' <summary>
        ''' Provides a breakpoint that allows clients to handle the click of the custom buttons that have been registered in the breakpoint above.
        ''' </summary>
        <BreakpointEventCategory("TimeSheet")>
        Public Event TimeSheetCustomRibbonButtonClick As TimeSheetCustomRibbonButtonClickEventHandler
        Public Delegate Sub TimeSheetCustomRibbonButtonClickEventHandler(transaction As Timesheet, e As BreakpointCustomRibbonButtonClickEventArgs)

        ''' <summary>
        ''' Provides a breakpoint allowing a client to perform an action after a cell value has been modified by the user.
        ''' </summary>
        <BreakpointEventCategory("TimeSheet")>
        Public Event TimesheetCellValueChanged As TimesheetCellValueChangedEventHandler
        Public Delegate Sub TimesheetCellValueChangedEventHandler(transaction As Timesheet, e As BreakpointCellValueChangedEventArgs(Of TimesheetLine))

        ''' <summary>
        ''' Provides a breakpoint allowing a client to suppress the repositories for a controlled cell in the rapeat.
        ''' </summary>
        <BreakpointEventCategory("TimeSheet")>
        Public Event TimesheetDisableCustomCellRepository As TimesheetDisableCustomCellRepositoryEventHandler
        Public Delegate Sub TimesheetDisableCustomCellRepositoryEventHandler(transaction As Timesheet, e As BreakpointCellRepositoryEventArgs(Of TimesheetLine))

        Public Sub OnAfterTimeSheetNew(ByVal transaction As Timesheet, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterTimeSheetNew(transaction, e)
        End Sub

        Public Sub OnAfterTimeSheetLoaded(ByVal transaction As Timesheet, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterTimeSheetLoaded(transaction, e)
        End Sub

        ''' <summary>
        ''' RaiseEvent runs every subscribed handler synchronously on the calling thread, in
        ''' subscription order, and does nothing when no handler is attached. All handlers share the
        ''' same e, so a cancel set by one handler is seen by the next handler and by the caller
        ''' once this returns. A later handler can also clear it.
        ''' </summary>
        Public Sub OnBeforeTimeSheetSave(ByVal transaction As Timesheet, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeTimeSheetSave(transaction, e)
        End Sub

        Public Sub OnAfterTimeSheetSave(ByVal transaction As Timesheet, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterTimeSheetSave(transaction, e)
        End Sub

        ''' <summary>
        ''' The same shared-argument rule as the save breakpoint applies here. Whatever cancel state
        ''' the last handler leaves in e is what the caller reads after this returns.
        ''' </summary>
        Public Sub OnBeforeTimeSheetProcess(ByVal transaction As Timesheet, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeTimeSheetProcess(transaction, e)
        End Sub

        Public Sub OnAfterTimeSheetProcess(ByVal transaction As Timesheet, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterTimeSheetProcess(transaction, e)
        End Sub

        ''' <summary>
        ''' Unlike the other timesheet breakpoints, the sender is typed as Object, not Timesheet.
        ''' Handlers get whatever the caller passes and must not assume its type.
        ''' </summary>
        Public Sub OnTimeSheetCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent TimeSheetCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' Every subscribed handler receives each click, whichever add-on registered the button.
        ''' Each handler has to tell its own buttons apart using e.
        ''' </summary>
        Public Sub OnTimeSheetCustomRibbonButtonClick(ByVal transaction As Timesheet, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent TimeSheetCustomRibbonButtonClick(transaction, e)
        End Sub

        ''' <summary>
        ''' This is raised after the user has changed the value. Handlers run synchronously, so slow
        ''' work here delays the caller.
        ''' </summary>
        Public Sub OnTimesheetCellValueChanged(ByVal transaction As Timesheet, ByVal e As BreakpointCellValueChangedEventArgs(Of TimesheetLine))
            RaiseEvent TimesheetCellValueChanged(transaction, e)

        End Sub

        ''' <summary>
        ''' This uses the same argument type as the estimate repository breakpoint, typed over
        ''' TimesheetLine rows.
        ''' </summary>
        Public Sub OnTimesheetDisableCustomCellRepository(ByVal transaction As Timesheet, ByVal e As BreakpointCellRepositoryEventArgs(Of TimesheetLine))
            RaiseEvent TimesheetDisableCustomCellRepository(transaction, e)
        End Sub

    End Class
End Namespace
