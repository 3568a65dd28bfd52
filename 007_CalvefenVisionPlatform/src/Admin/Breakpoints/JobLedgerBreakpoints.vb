' Exposes one shared object through which job-costing code announces lifecycle and ribbon-button
' moments to any subscribed handlers. Each event has a matching On method that raises it. Code
' that owns a job or template calls the On method, and handlers attached through GetBreakpoint
' receive the object and its argument instance. Events are grouped into Job, JobEnquiry and
' JobEstimateTemplate categories by attribute.
Imports System

Namespace Admin.Breakpoints
    Partial Public Class JobLedgerBreakpoints
        Inherits BreakpointModuleBase

        ''' <summary>
        ''' A private constructor means only this class can create instances, so subscribers and
        ''' raisers all meet on the object returned by GetBreakpoint.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Holds the shared instance; it stays Nothing until the first GetBreakpoint call creates
        ''' it.
        ''' </summary>
        Private Shared instance As JobLedgerBreakpoints = Nothing

        ''' <summary>
        ''' Creates the instance lazily on the first call and returns that same object on every
        ''' later call, so a handler attached once hears events raised from anywhere that uses this
        ''' accessor.
        ''' </summary>
        Public Shared Function GetBreakpoint() As JobLedgerBreakpoints

            If instance Is Nothing Then instance = New JobLedgerBreakpoints()

            Return instance

        End Function

        ''' <summary>
        ''' The name given to the base class is "JobCosting", not the class name.
        ''' </summary>
        Public Overrides ReadOnly Property ModuleName As String
            Get
                Return "JobCosting"
            End Get
        End Property

#Region " Job "

        ''' <summary>
        ''' The category string groups this event with the others tagged "Job" and must match
        ''' exactly to land in the same group.
        ''' </summary>
        <Breakpoints.BreakpointEventCategory("Job")>
        Public Event AfterJobNew As AfterJobNewEventHandler

        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached, so callers need no null check;
        ''' attached handlers run synchronously in the order they were added, before this returns.
        ''' </summary>
        Public Sub OnAfterJobNew(job As Calvefen.Vision.Platform.JobCosting.Job, e As BreakpointEventArgs)

            RaiseEvent AfterJobNew(job, e)

        End Sub

        <Breakpoints.BreakpointEventCategory("Job")>
        Public Event AfterJobLoaded As AfterJobLoadedEventHandler

        Public Sub OnAfterJobLoaded(job As Calvefen.Vision.Platform.JobCosting.Job, e As BreakpointEventArgs)

            RaiseEvent AfterJobLoaded(job, e)

        End Sub

        <Breakpoints.BreakpointEventCategory("Job")>
        Public Event BeforeJobSave As BeforeJobSaveEventHandler

        ''' <summary>
        ''' Unlike the After events, this passes BreakpointCancelEventArgs, so it is the hook where
        ''' a handler can signal back before the save; the effect depends on the caller reading e
        ''' after this returns.
        ''' </summary>
        Public Sub OnBeforeJobSave(job As Calvefen.Vision.Platform.JobCosting.Job, e As BreakpointCancelEventArgs)

            RaiseEvent BeforeJobSave(job, e)

        End Sub

        <Breakpoints.BreakpointEventCategory("Job")>
        Public Event AfterJobSave As AfterJobSaveEventHandler

        Public Sub OnAfterJobSave(job As Calvefen.Vision.Platform.JobCosting.Job, e As BreakpointEventArgs)

            RaiseEvent AfterJobSave(job, e)

        End Sub

        <Breakpoints.BreakpointEventCategory("Job")>
        Public Event JobCustomRibbonButtonRegister As JobCustomRibbonButtonRegisterEventHandler

        ''' <summary>
        ''' Registration passes an untyped sender rather than a Job, so handlers cannot assume any
        ''' particular job is loaded at this point.
        ''' </summary>
        Public Sub OnJobCustomRibbonButtonRegister(ByVal sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)

            RaiseEvent JobCustomRibbonButtonRegister(sender, e)

        End Sub

        <Breakpoints.BreakpointEventCategory("Job")>
        Public Event JobCustomRibbonButtonClick As JobCustomRibbonButtonClickEventHandler

        Public Sub OnJobCustomRibbonButtonClick(job As Calvefen.Vision.Platform.JobCosting.Job, e As BreakpointCustomRibbonButtonClickEventArgs)

            RaiseEvent JobCustomRibbonButtonClick(job, e)

        End Sub

#End Region


#Region " Job Enquiry "

        <Breakpoints.BreakpointEventCategory("JobEnquiry")>
        Public Event JobEnquiryCustomRibbonButtonRegister As JobEnquiryCustomRibbonButtonRegisterEventHandler

        Public Sub OnJobEnquiryCustomRibbonButtonRegister(ByVal sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)

            RaiseEvent JobEnquiryCustomRibbonButtonRegister(sender, e)

        End Sub

        <Breakpoints.BreakpointEventCategory("JobEnquiry")>
        Public Event JobEnquiryCustomRibbonButtonClick As JobEnquiryCustomRibbonButtonClickEventHandler

        ''' <summary>
        ''' Takes the Enquiry Job type, which is a different type from the JobCosting.Job used by
        ''' the Job region's click event.
        ''' </summary>
        Public Sub OnJobEnquiryCustomRibbonButtonClick(job As Calvefen.Vision.Platform.JobCosting.Enquiry.Job, e As BreakpointCustomRibbonButtonClickEventArgs)

            RaiseEvent JobEnquiryCustomRibbonButtonClick(job, e)

        End Sub

#End Region

#Region " JobEstimateTemplate "

        <Breakpoints.BreakpointEventCategory("JobEstimateTemplate")>
        Public Event AfterJobEstimateTemplateNew As AfterJobEstimateTemplateNewEventHandler

        Public Sub OnAfterJobEstimateTemplateNew(template As Calvefen.Vision.Platform.JobCosting.JobEstimateTemplate, e As BreakpointEventArgs)

            RaiseEvent AfterJobEstimateTemplateNew(template, e)

        End Sub

        <Breakpoints.BreakpointEventCategory("JobEstimateTemplate")>
        Public Event AfterJobEstimateTemplateLoaded As AfterJobEstimateTemplateLoadedEventHandler

        Public Sub OnAfterJobEstimateTemplateLoaded(template As Calvefen.Vision.Platform.JobCosting.JobEstimateTemplate, e As BreakpointEventArgs)

            RaiseEvent AfterJobEstimateTemplateLoaded(template, e)

        End Sub

        <Breakpoints.BreakpointEventCategory("JobEstimateTemplate")>
        Public Event BeforeJobEstimateTemplateSave As BeforeJobEstimateTemplateSaveEventHandler

        ''' <summary>
        ''' Follows the same cancel-style pattern as the job save, so template handlers can respond
        ''' before the template is saved.
        ''' </summary>
        Public Sub OnBeforeJobEstimateTemplateSave(template As Calvefen.Vision.Platform.JobCosting.JobEstimateTemplate, e As BreakpointCancelEventArgs)

            RaiseEvent BeforeJobEstimateTemplateSave(template, e)

        End Sub

        <Breakpoints.BreakpointEventCategory("JobEstimateTemplate")>
        Public Event AfterJobEstimateTemplateSave As AfterJobEstimateTemplateSaveEventHandler

        Public Sub OnAfterJobEstimateTemplateSave(template As Calvefen.Vision.Platform.JobCosting.JobEstimateTemplate, e As BreakpointEventArgs)

            RaiseEvent AfterJobEstimateTemplateSave(template, e)

        End Sub

#End Region

    End Class

End Namespace
