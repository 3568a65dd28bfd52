' Lazily creates one shared instance that publishes events for cashbook templates and cashbook
' transactions. Each event has a public On... method that raises it. Host code calls the On
' methods at points such as new, load, save, process, a bank account change, ribbon button
' registration and click, open and add. Subscribers attach to the same events on the instance that
' GetBreakpoint returns. Raising runs every attached handler synchronously before the On method
' returns. The BreakpointEventCategory attribute on each event groups them under either
' "CashbookTemplate" or "Cashbook".
Imports Calvefen.Vision.Platform.Cashbook
Imports Calvefen.Vision.Platform.Cashbook.Transaction

Namespace Admin.Breakpoints
    Public Class CashbookLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region "Singleton Breakpoint"
        ''' <summary>
        ''' Private, so code outside the class cannot construct one, and GetBreakpoint is the only
        ''' way to reach an instance.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Stays Nothing until the first GetBreakpoint call and is then reused for the life of the
        ''' process, so all handlers and raisers share one set of events.
        ''' </summary>
        Private Shared instance As CashbookLedgerBreakpoints = Nothing
        Public Shared Function GetBreakpoint() As CashbookLedgerBreakpoints
            ' Creates the instance only on the first call, and later calls return that same
            ' object.
            If instance Is Nothing Then instance = New CashbookLedgerBreakpoints()
            Return instance
        End Function
#End Region

        ''' <summary>
        ''' Identifies this module to code that works through BreakpointModuleBase.
        ''' </summary>
        Public Overrides ReadOnly Property ModuleName() As String
            Get
                Return "Cashbook"
            End Get
        End Property

#Region "Template Events"

#Region "Template New"
        ''' <summary>
        ''' Handlers receive the template that was just created, along with plain, non-cancellable
        ''' args.
        ''' </summary>
        <BreakpointEventCategory("CashbookTemplate")> Public Event AfterCashbookTemplateNew(template As Cashbook.CashbookTemplate, e As BreakpointEventArgs)
        Public Sub OnAfterCashbookTemplateNew(ByVal template As Cashbook.CashbookTemplate, ByVal e As BreakpointEventArgs)
            ' In VB, RaiseEvent with no attached handlers does nothing, so no subscriber check is
            ' needed here or in the other On methods.
            RaiseEvent AfterCashbookTemplateNew(template, e)
        End Sub
#End Region

#Region "Template Load"
        <BreakpointEventCategory("CashbookTemplate")> Public Event AfterCashbookTemplateLoaded(ByVal template As Cashbook.CashbookTemplate, ByVal e As BreakpointEventArgs)
        Public Sub OnAfterCashbookTemplateLoaded(ByVal template As Cashbook.CashbookTemplate, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterCashbookTemplateLoaded(template, e)
        End Sub
#End Region

#Region "Template Save"
        ''' <summary>
        ''' Unlike the After event, this one carries BreakpointCancelEventArgs. The On method never
        ''' reads the args after raising, so acting on anything a handler sets is the caller's job.
        ''' </summary>
        <BreakpointEventCategory("CashbookTemplate")> Public Event BeforeCashbookTemplateSave(template As Cashbook.CashbookTemplate, e As BreakpointCancelEventArgs)
        Public Sub OnBeforeCashbookTemplateSave(ByVal template As Cashbook.CashbookTemplate, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeCashbookTemplateSave(template, e)
        End Sub

        <BreakpointEventCategory("CashbookTemplate")> Public Event AfterCashbookTemplateSave(ByVal template As Cashbook.CashbookTemplate, ByVal e As BreakpointEventArgs)
        Public Sub OnAfterCashbookTemplateSave(ByVal template As Cashbook.CashbookTemplate, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterCashbookTemplateSave(template, e)
        End Sub
#End Region

#Region "Custom Ribbon Buttons"
        ''' <summary>
        ''' The registration event passes a plain Object sender rather than a template, which
        ''' differs from the click event below. Handlers work through the registration args.
        ''' </summary>
        <BreakpointEventCategory("CashbookTemplate")> Public Event CashbookTemplateCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
        Public Sub OnCashbookTemplateCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent CashbookTemplateCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' The click event hands handlers the template the button acted on, together with click
        ''' args.
        ''' </summary>
        <BreakpointEventCategory("CashbookTemplate")> Public Event CashbookTemplateCustomRibbonButtonClick(ByVal template As Cashbook.CashbookTemplate, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
        Public Sub OnCashbookTemplateCustomRibbonButtonClick(ByVal template As Cashbook.CashbookTemplate, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent CashbookTemplateCustomRibbonButtonClick(template, e)
        End Sub
#End Region

#End Region

#Region "Cashbook Events"
#Region "Cashbook New"
        ''' <summary>
        ''' The transaction type is written as Cashbook.Transaction.Cashbook because the bare name
        ''' Cashbook also names a namespace imported above.
        ''' </summary>
        <BreakpointEventCategory("Cashbook")> Public Event AfterCashbookNew(transaction As Cashbook.Transaction.Cashbook, e As BreakpointEventArgs)
        Public Sub OnAfterCashbookNew(ByVal transaction As Cashbook.Transaction.Cashbook, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterCashbookNew(transaction, e)
        End Sub
#End Region

#Region "Cashbook load"
        <BreakpointEventCategory("Cashbook")> Public Event AfterCashbookLoaded(transaction As Cashbook.Transaction.Cashbook, e As BreakpointEventArgs)
        Public Sub OnAfterCashbookLoaded(ByVal transaction As Cashbook.Transaction.Cashbook, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterCashbookLoaded(transaction, e)
        End Sub
#End Region

#Region "Cashbook Save"
        ''' <summary>
        ''' Follows the same Before/After split as template save: the Before event takes cancel
        ''' args, and the After event takes plain args.
        ''' </summary>
        <BreakpointEventCategory("Cashbook")> Public Event BeforeCashbookSave(transaction As Cashbook.Transaction.Cashbook, e As BreakpointCancelEventArgs)
        Public Sub OnBeforeCashbookSave(ByVal transaction As Cashbook.Transaction.Cashbook, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeCashbookSave(transaction, e)
        End Sub

        <BreakpointEventCategory("Cashbook")> Public Event AfterCashbookSave(ByVal transaction As Cashbook.Transaction.Cashbook, ByVal e As BreakpointEventArgs)
        Public Sub OnAfterCashbookSave(ByVal transaction As Cashbook.Transaction.Cashbook, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterCashbookSave(transaction, e)
        End Sub
#End Region

#Region "Process Cashbook"
        ''' <summary>
        ''' Processing has its own cancellable Before event and plain After event, separate from the
        ''' save pair.
        ''' </summary>
        <BreakpointEventCategory("Cashbook")> Public Event BeforeCashbookProcess(transaction As Cashbook.Transaction.Cashbook, e As BreakpointCancelEventArgs)
        Public Sub OnBeforeCashbookProcess(ByVal transaction As Cashbook.Transaction.Cashbook, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeCashbookProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("Cashbook")> Public Event AfterCashbookProcess(ByVal transaction As Cashbook.Transaction.Cashbook, ByVal e As BreakpointEventArgs)
        Public Sub OnAfterCashbookProcess(ByVal transaction As Cashbook.Transaction.Cashbook, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterCashbookProcess(transaction, e)
        End Sub
#End Region

#Region "Cashbook On Bank Account changed"
        ''' <summary>
        ''' Raised with plain args, so handlers can react to the change but receive no
        ''' cancel-capable args.
        ''' </summary>
        <BreakpointEventCategory("Cashbook")> Public Event CashbookBankAccountChanged(ByVal transaction As Cashbook.Transaction.Cashbook, ByVal e As BreakpointEventArgs)
        Public Sub OnCashbookBankAccountChanged(ByVal transaction As Cashbook.Transaction.Cashbook, ByVal e As BreakpointEventArgs)
            RaiseEvent CashbookBankAccountChanged(transaction, e)
        End Sub
#End Region

#Region "Custom Ribbon Buttons"
        ''' <summary>
        ''' Registration for cashbook ribbon buttons, kept apart from the template registration
        ''' event so each category has its own subscribers.
        ''' </summary>
        <BreakpointEventCategory("Cashbook")> Public Event CashbookCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
        Public Sub OnCashbookCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent CashbookCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("Cashbook")> Public Event CashbookCustomRibbonButtonClick(ByVal transaction As Cashbook.Transaction.Cashbook, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
        Public Sub OnCashbookCustomRibbonButtonClick(ByVal transaction As Cashbook.Transaction.Cashbook, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent CashbookCustomRibbonButtonClick(transaction, e)
        End Sub
#End Region
#End Region

#Region "Open Cashbook"
        ''' <summary>
        ''' Uses BreakpointOpenEventArgs and sits outside the Cashbook Events region, but its
        ''' attribute still places it in the "Cashbook" category.
        ''' </summary>
        <BreakpointEventCategory("Cashbook")>
        Public Event AfterCashbookOpen(transaction As Cashbook.Transaction.Cashbook, e As BreakpointOpenEventArgs)
        Public Sub OnAfterCashbookOpen(ByVal transaction As Cashbook.Transaction.Cashbook, ByVal e As BreakpointOpenEventArgs)
            RaiseEvent AfterCashbookOpen(transaction, e)
        End Sub
#End Region

#Region "Add Cashbook"
        ''' <summary>
        ''' Uses BreakpointAddEventArgs and, like the open event, is categorized as "Cashbook".
        ''' </summary>
        <BreakpointEventCategory("Cashbook")>
        Public Event AfterCashbookAdd(transaction As Cashbook.Transaction.Cashbook, e As BreakpointAddEventArgs)
        Public Sub OnAfterCashbookAdd(ByVal transaction As Cashbook.Transaction.Cashbook, ByVal e As BreakpointAddEventArgs)
            RaiseEvent AfterCashbookAdd(transaction, e)
        End Sub
#End Region

    End Class

End Namespace
