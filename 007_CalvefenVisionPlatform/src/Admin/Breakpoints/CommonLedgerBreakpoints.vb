' Holds the single shared breakpoint module for the "Common" module and exposes its events.
' Callers get the instance through GetBreakpoint and attach handlers to its events. The code
' reaching each point calls the matching On method, which raises that event to every attached
' handler. Each event carries a category attribute naming its group.
Imports Calvefen.Vision.Platform.Core.Breakpoint

Namespace Admin.Breakpoints

    ''' <summary>
    ''' Breakpoints relating to Common/Ledgers/Core
    ''' </summary>
    Public Class CommonLedgerBreakpoints
        Inherits BreakpointModuleBase

        ''' <summary>
        ''' Stays Nothing until the first GetBreakpoint call, then holds the one instance that every
        ''' later call returns.
        ''' </summary>
        Private Shared instance As CommonLedgerBreakpoints = Nothing

        Public Shared Function GetBreakpoint() As CommonLedgerBreakpoints
            ' The instance is created lazily on first use. Returning the same object afterwards
            ' keeps handlers attached by one caller visible to code that raises through another.
            If instance Is Nothing Then
                instance = New CommonLedgerBreakpoints()
            End If

            Return instance
        End Function

        ''' <summary>
        ''' Gives a fixed name, "Common", for this module regardless of instance state.
        ''' </summary>
        Public Overrides ReadOnly Property ModuleName As String
            Get
                Return "Common"
            End Get
        End Property

        ''' <summary>
        ''' Occurs when company is launched
        ''' </summary>
        <BreakpointEventCategory("VisionApplication")>
        Public Event VisionCompanyLaunched(e As BreakpointEventArgs)
        Public Sub OnVisionCompanyLaunched(e As BreakpointEventArgs)
            ' RaiseEvent with no attached handlers does nothing, so this is always safe to call
            ' before anyone subscribes.
            RaiseEvent VisionCompanyLaunched(e)
        End Sub


        ''' <summary>
        ''' External application custom ribbon button click
        ''' </summary>
        <BreakpointEventCategory("ExternalApplication")>
        Public Event ExternalApplicationCustomRibbonButtonClick(e As BreakpointCustomRibbonButtonClickEventArgs)
        Public Sub OnExternalApplicationCustomRibbonButtonClick(e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent ExternalApplicationCustomRibbonButtonClick(e)
        End Sub


#Region "Appointment"

        ''' <summary>
        ''' Occurs prior to adding an appointment
        ''' </summary>
        <BreakpointEventCategory("Appointment")>
        Public Event BeforeAppointmentAdded(appointment As Object, e As BreakpointAppointmentCancelEventArgs)
        ''' <summary>
        ''' The appointment is typed as Object, so handlers must cast it themselves. Every handler
        ''' receives the same appointment and args objects within one call.
        ''' </summary>
        Public Sub OnBeforeAppointmentAdded(appointment As Object, e As BreakpointAppointmentCancelEventArgs)
            RaiseEvent BeforeAppointmentAdded(appointment, e)
        End Sub

        ''' <summary>
        ''' Occurs prior to changing an appointment
        ''' </summary>
        <BreakpointEventCategory("Appointment")>
        Public Event BeforeAppointmentChanged(appointment As Object, e As BreakpointAppointmentCancelEventArgs)
        Public Sub OnBeforeAppointmentChanged(appointment As Object, e As BreakpointAppointmentCancelEventArgs)
            RaiseEvent BeforeAppointmentChanged(appointment, e)
        End Sub

        ''' <summary>
        ''' Occurs prior to deleting an appointment
        ''' </summary>
        <BreakpointEventCategory("Appointment")>
        Public Event BeforeAppointmentDeleted(appointment As Object, e As BreakpointAppointmentCancelEventArgs)
        Public Sub OnBeforeAppointmentDeleted(appointment As Object, e As BreakpointAppointmentCancelEventArgs)
            RaiseEvent BeforeAppointmentDeleted(appointment, e)
        End Sub

#End Region

#Region "User "
        <BreakpointEventCategory("User")>
        Public Event AfterUserSave(user As Admin.User, e As BreakpointEventArgs)
        ''' <summary>
        ''' Passes the user and args straight through to handlers of AfterUserSave.
        ''' </summary>
        Public Sub OnAfterUserSave(user As Admin.User, e As BreakpointEventArgs)
            RaiseEvent AfterUserSave(user, e)
        End Sub
#End Region

    End Class

End Namespace
