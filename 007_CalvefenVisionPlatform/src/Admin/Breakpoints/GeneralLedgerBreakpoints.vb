' Exposes the general-ledger extension points as events on one shared object. Entity code calls an
' On… method at a stage of its work, and that method raises the matching event to whatever
' handlers are attached to the object. The single instance comes from GetBreakpoint, so code that
' attaches handlers and code that raises events must both go through it to reach each other. Each
' event carries a BreakpointEventCategory attribute whose string matches its region, and
' ModuleName labels the whole set "GeneralLedger". Each On… method only forwards its arguments, so
' any outcome, such as a cancel request or a registered ribbon button, must come back through the
' event-args object.
Namespace Admin.Breakpoints
    ''' <summary>
    ''' Derives from BreakpointModuleBase, which receives this module's name through the ModuleName
    ''' override.
    ''' </summary>
    Public Class GeneralLedgerBreakpoints
        Inherits BreakpointModuleBase

        ''' <summary>
        ''' Holds the one instance, created on first request and never reset. Handlers attached to
        ''' it therefore stay attached until they are removed, and no code in this class assigns the
        ''' field anywhere except GetBreakpoint.
        ''' </summary>
        Private Shared instance As GeneralLedgerBreakpoints = Nothing

        ''' <summary>
        ''' Private so outside code cannot build a second instance whose events the raisers would
        ''' never fire. It only passes through to the base constructor.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Creates the instance on the first call and returns that same object on every later call.
        ''' For example, if one caller attaches to AfterAccountSave and another calls
        ''' OnAfterAccountSave, both got the object from here, so the handler runs.
        ''' </summary>
        Public Shared Function GetBreakpoint() As GeneralLedgerBreakpoints
            ' This check is the only place the field is assigned, so once it is set the same
            ' object is returned unchanged for the rest of the process.
            If instance Is Nothing Then
                instance = New GeneralLedgerBreakpoints()
            End If
            Return instance
        End Function

        ''' <summary>
        ''' Identifies this module to the base class as "GeneralLedger". It is a fixed literal, so
        ''' any comparison against the name needs this exact spelling and case.
        ''' </summary>
        Public Overrides ReadOnly Property ModuleName() As String
            Get
                Return "GeneralLedger"
            End Get
        End Property

#Region " Account "

        ''' <summary>
        ''' The attribute puts this event in the "Account" category, as it does for every event in
        ''' this region. A new Account event needs the same attribute string, or it falls outside
        ''' that group.
        ''' </summary>
        <BreakpointEventCategory("Account")>
        Public Event AfterAccountNew(ByVal account As Calvefen.Vision.Platform.GeneralLedger.Account, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
        ''' <summary>
        ''' Like every On… method here, this raises the event synchronously. Handlers run on the
        ''' caller's thread in the order they were attached, all receive the same account and e, and
        ''' the call returns only after they finish. With no handlers attached, RaiseEvent does
        ''' nothing. An exception from one handler stops the later handlers and reaches the caller.
        ''' </summary>
        Public Sub OnAfterAccountNew(ByVal account As Calvefen.Vision.Platform.GeneralLedger.Account, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
            RaiseEvent AfterAccountNew(account, e)
        End Sub

        <BreakpointEventCategory("Account")>
        Public Event AfterAccountLoaded(ByVal account As Calvefen.Vision.Platform.GeneralLedger.Account, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
        Public Sub OnAfterAccountLoaded(ByVal account As Calvefen.Vision.Platform.GeneralLedger.Account, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
            RaiseEvent AfterAccountLoaded(account, e)
        End Sub

        ''' <summary>
        ''' Takes BreakpointCancelEventArgs instead of the plain args used by the After… events,
        ''' which gives handlers a place to record a cancel request before the account is saved.
        ''' </summary>
        <BreakpointEventCategory("Account")>
        Public Event BeforeAccountSave(ByVal account As Calvefen.Vision.Platform.GeneralLedger.Account, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCancelEventArgs)
        ''' <summary>
        ''' Returns nothing itself, so the caller can learn of a cancel request only by inspecting e
        ''' after this call. Several handlers all see the same e, so a later handler can see or
        ''' overwrite what an earlier one set.
        ''' </summary>
        Public Sub OnBeforeAccountSave(ByVal account As Calvefen.Vision.Platform.GeneralLedger.Account, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCancelEventArgs)
            RaiseEvent BeforeAccountSave(account, e)
        End Sub

        <BreakpointEventCategory("Account")>
        Public Event AfterAccountSave(ByVal account As Calvefen.Vision.Platform.GeneralLedger.Account, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
        Public Sub OnAfterAccountSave(ByVal account As Calvefen.Vision.Platform.GeneralLedger.Account, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
            RaiseEvent AfterAccountSave(account, e)
        End Sub

        ''' <summary>
        ''' Unlike the other Account events, this one carries no Account. Handlers get only an
        ''' untyped sender and the registration args, so they cannot rely on a record being present.
        ''' </summary>
        <BreakpointEventCategory("Account")>
        Public Event AccountCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonRegisterEventArgs)
        ''' <summary>
        ''' Handlers add their buttons through e. The raiser has to call this before it reads e to
        ''' build its ribbon, or buttons added by handlers are missed.
        ''' </summary>
        Public Sub OnAccountCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent AccountCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' Counterpart of the register event above. Unlike that event, it passes the Account in
        ''' question, so the handler can act on that record.
        ''' </summary>
        <BreakpointEventCategory("Account")>
        Public Event AccountCustomRibbonButtonClick(ByVal account As Calvefen.Vision.Platform.GeneralLedger.Account, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonClickEventArgs)
        Public Sub OnAccountCustomRibbonButtonClick(ByVal account As Calvefen.Vision.Platform.GeneralLedger.Account, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent AccountCustomRibbonButtonClick(account, e)
        End Sub

#End Region

#Region " AccountEnquiry "

        ''' <summary>
        ''' Mirrors the Account ribbon pair under its own "AccountEnquiry" category. A handler
        ''' attached to the Account ribbon events is not called for these.
        ''' </summary>
        <BreakpointEventCategory("AccountEnquiry")>
        Public Event AccountEnquiryCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonRegisterEventArgs)
        Public Sub OnAccountEnquiryCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent AccountEnquiryCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' Handlers here receive GeneralLedger.Enquiry.Account, a different type from the
        ''' GeneralLedger.Account passed by the Account region's events.
        ''' </summary>
        <BreakpointEventCategory("AccountEnquiry")>
        Public Event AccountEnquiryCustomRibbonButtonClick(ByVal account As Calvefen.Vision.Platform.GeneralLedger.Enquiry.Account, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonClickEventArgs)
        Public Sub OnAccountEnquiryCustomRibbonButtonClick(ByVal account As Calvefen.Vision.Platform.GeneralLedger.Enquiry.Account, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent AccountEnquiryCustomRibbonButtonClick(account, e)
        End Sub

#End Region

#Region " Project "

        ''' <summary>
        ''' Project repeats the Account set (New, Loaded, Before/After Save and the ribbon pair)
        ''' with a Project payload and the "Project" category.
        ''' </summary>
        <BreakpointEventCategory("Project")>
        Public Event AfterProjectNew(ByVal project As Calvefen.Vision.Platform.GeneralLedger.Project, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
        Public Sub OnAfterProjectNew(ByVal project As Calvefen.Vision.Platform.GeneralLedger.Project, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
            RaiseEvent AfterProjectNew(project, e)
        End Sub

        <BreakpointEventCategory("Project")>
        Public Event AfterProjectLoaded(ByVal project As Calvefen.Vision.Platform.GeneralLedger.Project, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
        Public Sub OnAfterProjectLoaded(ByVal project As Calvefen.Vision.Platform.GeneralLedger.Project, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
            RaiseEvent AfterProjectLoaded(project, e)
        End Sub

        ''' <summary>
        ''' Cancelable like BeforeAccountSave. Any cancel request reaches the caller only through e,
        ''' after OnBeforeProjectSave returns.
        ''' </summary>
        <BreakpointEventCategory("Project")>
        Public Event BeforeProjectSave(ByVal project As Calvefen.Vision.Platform.GeneralLedger.Project, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCancelEventArgs)
        Public Sub OnBeforeProjectSave(ByVal project As Calvefen.Vision.Platform.GeneralLedger.Project, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCancelEventArgs)
            RaiseEvent BeforeProjectSave(project, e)
        End Sub

        <BreakpointEventCategory("Project")>
        Public Event AfterProjectSave(ByVal project As Calvefen.Vision.Platform.GeneralLedger.Project, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
        Public Sub OnAfterProjectSave(ByVal project As Calvefen.Vision.Platform.GeneralLedger.Project, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
            RaiseEvent AfterProjectSave(project, e)
        End Sub

        ''' <summary>
        ''' Uses the same sender-only signature as the other register events, so no Project is
        ''' passed.
        ''' </summary>
        <BreakpointEventCategory("Project")>
        Public Event ProjectCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonRegisterEventArgs)
        Public Sub OnProjectCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent ProjectCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("Project")>
        Public Event ProjectCustomRibbonButtonClick(ByVal project As Calvefen.Vision.Platform.GeneralLedger.Project, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonClickEventArgs)
        Public Sub OnProjectCustomRibbonButtonClick(ByVal project As Calvefen.Vision.Platform.GeneralLedger.Project, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent ProjectCustomRibbonButtonClick(project, e)
        End Sub

#End Region

#Region " ProjectEnquiry "

        ''' <summary>
        ''' ProjectEnquiry has only the ribbon pair, with no lifecycle events, under its own
        ''' category.
        ''' </summary>
        <BreakpointEventCategory("ProjectEnquiry")>
        Public Event ProjectEnquiryCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonRegisterEventArgs)
        Public Sub OnProjectEnquiryCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent ProjectEnquiryCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' Passes GeneralLedger.Enquiry.Project, which is distinct from the GeneralLedger.Project
        ''' used in the Project region.
        ''' </summary>
        <BreakpointEventCategory("ProjectEnquiry")>
        Public Event ProjectEnquiryCustomRibbonButtonClick(ByVal project As Calvefen.Vision.Platform.GeneralLedger.Enquiry.Project, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonClickEventArgs)
        Public Sub OnProjectEnquiryCustomRibbonButtonClick(ByVal project As Calvefen.Vision.Platform.GeneralLedger.Enquiry.Project, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent ProjectEnquiryCustomRibbonButtonClick(project, e)
        End Sub

#End Region

#Region " Journal "

        ''' <summary>
        ''' Journal has the largest set: the lifecycle events, a Before/After pair around
        ''' processing, the ribbon pair, grid cell hooks typed over JournalLine, and open/add
        ''' notices. Its payload parameter is named transaction throughout.
        ''' </summary>
        <BreakpointEventCategory("Journal")>
        Public Event AfterJournalNew(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
        Public Sub OnAfterJournalNew(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
            RaiseEvent AfterJournalNew(transaction, e)
        End Sub

        <BreakpointEventCategory("Journal")>
        Public Event AfterJournalLoaded(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
        Public Sub OnAfterJournalLoaded(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
            RaiseEvent AfterJournalLoaded(transaction, e)
        End Sub

        ''' <summary>
        ''' One of two cancelable Journal events. Saving and processing each have their own Before…
        ''' event, so a cancel set for one gives no signal to the other.
        ''' </summary>
        <BreakpointEventCategory("Journal")>
        Public Event BeforeJournalSave(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCancelEventArgs)
        Public Sub OnBeforeJournalSave(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCancelEventArgs)
            RaiseEvent BeforeJournalSave(transaction, e)
        End Sub

        <BreakpointEventCategory("Journal")>
        Public Event AfterJournalSave(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
        Public Sub OnAfterJournalSave(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
            RaiseEvent AfterJournalSave(transaction, e)
        End Sub

        ''' <summary>
        ''' Cancelable hook before a journal is processed, separate from BeforeJournalSave. A
        ''' handler that wants to block both steps must handle both events.
        ''' </summary>
        <BreakpointEventCategory("Journal")>
        Public Event BeforeJournalProcess(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCancelEventArgs)
        ''' <summary>
        ''' As with the other Before… methods, the result comes back only through e. The caller must
        ''' therefore raise this before processing and check e afterwards.
        ''' </summary>
        Public Sub OnBeforeJournalProcess(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCancelEventArgs)
            RaiseEvent BeforeJournalProcess(transaction, e)
        End Sub

        ''' <summary>
        ''' Takes plain args, so handlers are told that processing has finished but have no cancel
        ''' field to set.
        ''' </summary>
        <BreakpointEventCategory("Journal")>
        Public Event AfterJournalProcess(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
        Public Sub OnAfterJournalProcess(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
            RaiseEvent AfterJournalProcess(transaction, e)
        End Sub

        ''' <summary>
        ''' Sender-only like the other register events, under the "Journal" category.
        ''' </summary>
        <BreakpointEventCategory("Journal")>
        Public Event JournalCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonRegisterEventArgs)
        Public Sub OnJournalCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent JournalCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("Journal")>
        Public Event JournalCustomRibbonButtonClick(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonClickEventArgs)
        Public Sub OnJournalCustomRibbonButtonClick(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent JournalCustomRibbonButtonClick(transaction, e)
        End Sub

        ''' <summary>
        ''' The args are generic over JournalLine, so handlers get line-typed cell data in e
        ''' alongside the Journal passed as transaction.
        ''' </summary>
        <BreakpointEventCategory("Journal")>
        Public Event JournalCellValueChanged(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCellValueChangedEventArgs(Of Calvefen.Vision.Platform.GeneralLedger.Transaction.JournalLine))
        ''' <summary>
        ''' Runs synchronously for each cell change the caller reports, so a slow handler delays the
        ''' caller until it returns.
        ''' </summary>
        Public Sub OnJournalCellValueChanged(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCellValueChangedEventArgs(Of Calvefen.Vision.Platform.GeneralLedger.Transaction.JournalLine))
            RaiseEvent JournalCellValueChanged(transaction, e)
        End Sub

        ''' <summary>
        ''' Disable and Use share BreakpointCellRepositoryEventArgs(Of JournalLine) but are separate
        ''' events. A handler attached to one is not called for the other.
        ''' </summary>
        <BreakpointEventCategory("Journal")>
        Public Event JournalDisableCustomCellRepository(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCellRepositoryEventArgs(Of Calvefen.Vision.Platform.GeneralLedger.Transaction.JournalLine))
        Public Sub OnJournalDisableCustomCellRepository(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCellRepositoryEventArgs(Of Calvefen.Vision.Platform.GeneralLedger.Transaction.JournalLine))
            RaiseEvent JournalDisableCustomCellRepository(transaction, e)
        End Sub

        ''' <summary>
        ''' Uses the same args type as JournalDisableCustomCellRepository. Which of the two events
        ''' the caller raises decides which handlers run.
        ''' </summary>
        <BreakpointEventCategory("Journal")>
        Public Event JournalUseCustomCellRepository(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCellRepositoryEventArgs(Of Calvefen.Vision.Platform.GeneralLedger.Transaction.JournalLine))
        Public Sub OnJournalUseCustomCellRepository(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCellRepositoryEventArgs(Of Calvefen.Vision.Platform.GeneralLedger.Transaction.JournalLine))
            RaiseEvent JournalUseCustomCellRepository(transaction, e)
        End Sub

        ''' <summary>
        ''' Takes the click variant of the repository args, which keeps button clicks apart from the
        ''' Use and Disable repository events above.
        ''' </summary>
        <BreakpointEventCategory("Journal")>
        Public Event JournalUseCustomRepositoryButtonClick(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCellRepositoryClickEventArgs(Of Calvefen.Vision.Platform.GeneralLedger.Transaction.JournalLine))
        Public Sub OnJournalUseCustomRepositoryButtonClick(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCellRepositoryClickEventArgs(Of Calvefen.Vision.Platform.GeneralLedger.Transaction.JournalLine))
            RaiseEvent JournalUseCustomRepositoryButtonClick(transaction, e)
        End Sub

        ''' <summary>
        ''' Open and Add each use their own args type, BreakpointOpenEventArgs and
        ''' BreakpointAddEventArgs, instead of the BreakpointEventArgs shared by the lifecycle
        ''' events. Handlers must declare those types to attach.
        ''' </summary>
        <BreakpointEventCategory("Journal")>
        Public Event AfterJournalOpen(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointOpenEventArgs)
        Public Sub OnAfterJournalOpen(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointOpenEventArgs)
            RaiseEvent AfterJournalOpen(transaction, e)
        End Sub

        ''' <summary>
        ''' Raised through OnAfterJournalAdd. It is independent of AfterJournalNew, so a handler on
        ''' one is not called for the other.
        ''' </summary>
        <BreakpointEventCategory("Journal")>
        Public Event AfterJournalAdd(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointAddEventArgs)
        Public Sub OnAfterJournalAdd(ByVal transaction As Calvefen.Vision.Platform.GeneralLedger.Transaction.Journal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointAddEventArgs)
            RaiseEvent AfterJournalAdd(transaction, e)
        End Sub

#End Region

#Region " StandingJournal "

        ''' <summary>
        ''' StandingJournal repeats the Account-style lifecycle and ribbon set, without the process
        ''' or cell events, and names its payload parameter journal.
        ''' </summary>
        <BreakpointEventCategory("StandingJournal")>
        Public Event AfterStandingJournalNew(ByVal journal As Calvefen.Vision.Platform.GeneralLedger.Transaction.StandingJournal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
        Public Sub OnAfterStandingJournalNew(ByVal journal As Calvefen.Vision.Platform.GeneralLedger.Transaction.StandingJournal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
            RaiseEvent AfterStandingJournalNew(journal, e)
        End Sub

        <BreakpointEventCategory("StandingJournal")>
        Public Event AfterStandingJournalLoaded(ByVal journal As Calvefen.Vision.Platform.GeneralLedger.Transaction.StandingJournal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
        Public Sub OnAfterStandingJournalLoaded(ByVal journal As Calvefen.Vision.Platform.GeneralLedger.Transaction.StandingJournal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
            RaiseEvent AfterStandingJournalLoaded(journal, e)
        End Sub

        ''' <summary>
        ''' Cancelable before save. As with the other Before… events, only e carries the handlers'
        ''' answer back to the caller.
        ''' </summary>
        <BreakpointEventCategory("StandingJournal")>
        Public Event BeforeStandingJournalSave(ByVal journal As Calvefen.Vision.Platform.GeneralLedger.Transaction.StandingJournal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCancelEventArgs)
        Public Sub OnBeforeStandingJournalSave(ByVal journal As Calvefen.Vision.Platform.GeneralLedger.Transaction.StandingJournal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCancelEventArgs)
            RaiseEvent BeforeStandingJournalSave(journal, e)
        End Sub

        <BreakpointEventCategory("StandingJournal")>
        Public Event AfterStandingJournalSave(ByVal journal As Calvefen.Vision.Platform.GeneralLedger.Transaction.StandingJournal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
        Public Sub OnAfterStandingJournalSave(ByVal journal As Calvefen.Vision.Platform.GeneralLedger.Transaction.StandingJournal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointEventArgs)
            RaiseEvent AfterStandingJournalSave(journal, e)
        End Sub

        ''' <summary>
        ''' Has its own "StandingJournal" category, so a handler on
        ''' JournalCustomRibbonButtonRegister is not called for standing journals.
        ''' </summary>
        <BreakpointEventCategory("StandingJournal")>
        Public Event StandingJournalCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonRegisterEventArgs)
        Public Sub OnStandingJournalCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent StandingJournalCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' Passes the StandingJournal being shown, not a Journal, so Journal click handlers cannot
        ''' simply be reused here.
        ''' </summary>
        <BreakpointEventCategory("StandingJournal")>
        Public Event StandingJournalCustomRibbonButtonClick(ByVal journal As Calvefen.Vision.Platform.GeneralLedger.Transaction.StandingJournal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonClickEventArgs)
        Public Sub OnStandingJournalCustomRibbonButtonClick(ByVal journal As Calvefen.Vision.Platform.GeneralLedger.Transaction.StandingJournal, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent StandingJournalCustomRibbonButtonClick(journal, e)
        End Sub

#End Region

#Region " TaxManagerEnquiry "

        ''' <summary>
        ''' Sender-only register event for the tax manager enquiry, under its own category.
        ''' </summary>
        <BreakpointEventCategory("TaxManagerEnquiry")>
        Public Event TaxManagerEnquiryCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonRegisterEventArgs)
        Public Sub OnTaxManagerEnquiryCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent TaxManagerEnquiryCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' Passes BusinessActivity.Enquiry.TaxPeriod even though it is declared on the
        ''' general-ledger module. Handlers need that namespace's type, not any GeneralLedger type.
        ''' </summary>
        <BreakpointEventCategory("TaxManagerEnquiry")>
        Public Event TaxManagerEnquiryCustomRibbonButtonClick(ByVal taxManager As Calvefen.Vision.Platform.BusinessActivity.Enquiry.TaxPeriod, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonClickEventArgs)
        ''' <summary>
        ''' Forwards to handlers like every other On… method. The parameter name taxManager does not
        ''' change the payload, which is a TaxPeriod.
        ''' </summary>
        Public Sub OnTaxManagerEnquiryCustomRibbonButtonClick(ByVal taxManager As Calvefen.Vision.Platform.BusinessActivity.Enquiry.TaxPeriod, ByVal e As Calvefen.Vision.Platform.Admin.Breakpoints.BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent TaxManagerEnquiryCustomRibbonButtonClick(taxManager, e)
        End Sub

#End Region


    End Class


End Namespace
