' Exposes the fixed-assets module's breakpoints as one shared object. It carries a public event
' for each lifecycle point of fixed assets, fixed-asset enquiry, insurance records, fixed-asset
' journals and depreciation runs, each paired with an On method that raises it. Code that owns an
' entity calls the matching On method at that point, and every handler attached to that event on
' the shared instance runs synchronously, in attachment order, before the On method returns.
' Attaching and raising both go through GetBreakpoint, so they meet on the same single instance.
' Ribbon-button events come as a register/click pair: registration passes an untyped sender, and
' the click passes the entity.
Imports Calvefen.Vision.Platform.FixedAssets
Imports Calvefen.Vision.Platform.FixedAssets.Transaction
Imports Calvefen.Vision.Platform.Admin.Breakpoints.Events.CustomRibbonButtons

Namespace Admin.Breakpoints

    ''' <summary>
    ''' Inherits BreakpointModuleBase and overrides only ModuleName. Everything else declared here
    ''' is events and their raisers, and the only state is the shared instance.
    ''' </summary>
    Public Class FixedAssetsLedgerBreakpoints

        Inherits BreakpointModuleBase

#Region " Singleton "

        ''' <summary>
        ''' Private and empty, so outside code cannot construct a second instance, and GetBreakpoint
        ''' is the only path to an object.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Holds the single instance once it has been created. Being Shared, it lives for the life
        ''' of the application domain, so handlers attached to it stay attached between calls.
        ''' </summary>
        Private Shared instance As FixedAssetsLedgerBreakpoints = Nothing

        ''' <summary>
        ''' Creates the instance on the first call and returns that same object on every later call.
        ''' For example, a handler added through GetBreakpoint() during startup is invoked when a
        ''' save routine later calls GetBreakpoint().OnBeforeFixedAssetSave, because both calls
        ''' return the one object.
        ''' </summary>
        Public Shared Function GetBreakpoint() As FixedAssetsLedgerBreakpoints

            ' The field is Nothing only before the first call; after that this test fails and no
            ' further object is built.
            If instance Is Nothing Then
                instance = New FixedAssetsLedgerBreakpoints
            End If
            Return instance
        End Function

#End Region

#Region " Module Name "

        Public Overrides ReadOnly Property ModuleName() As String

            Get
                ' A fixed identifier for the whole module, separate from the category strings
                ' placed on the individual events below.
                Return "FixedAssets"
            End Get
        End Property

#End Region

#Region " Events "

#Region " Fixed Asset "

        ''' <summary>
        ''' Every event carries a BreakpointEventCategory string naming its section, here
        ''' FixedAsset. The events further down use FixedAssetEnquiry, Insurance, FixedAssetJournal
        ''' and DepreciationRun.
        ''' </summary>
        <BreakpointEventCategory("FixedAsset")>
        Public Event AfterFixedAssetNew(ByVal asset As FixedAsset, ByVal e As BreakpointEventArgs)

        ''' <summary>
        ''' Each On method is a one-line pass-through to RaiseEvent. With no handlers attached it
        ''' does nothing; otherwise the handlers run one after another on the calling thread, and an
        ''' exception thrown by one stops the rest and propagates to the caller.
        ''' </summary>
        Public Sub OnAfterFixedAssetNew(ByVal asset As FixedAsset, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterFixedAssetNew(asset, e)
        End Sub

        <BreakpointEventCategory("FixedAsset")>
        Public Event AfterFixedAssetLoaded(ByVal asset As FixedAsset, ByVal e As BreakpointEventArgs)

        Public Sub OnAfterFixedAssetLoaded(ByVal asset As FixedAsset, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterFixedAssetLoaded(asset, e)
        End Sub

        ''' <summary>
        ''' Before events take BreakpointCancelEventArgs instead of the BreakpointEventArgs used by
        ''' After events. Acting on what handlers do with that argument is left to the code that
        ''' calls OnBeforeFixedAssetSave.
        ''' </summary>
        <BreakpointEventCategory("FixedAsset")>
        Public Event BeforeFixedAssetSave(ByVal asset As FixedAsset, ByVal e As BreakpointCancelEventArgs)

        Public Sub OnBeforeFixedAssetSave(ByVal asset As FixedAsset, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeFixedAssetSave(asset, e)
        End Sub

        <BreakpointEventCategory("FixedAsset")>
        Public Event AfterFixedAssetSave(ByVal asset As FixedAsset, ByVal e As BreakpointEventArgs)

        Public Sub OnAfterFixedAssetSave(ByVal asset As FixedAsset, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterFixedAssetSave(asset, e)
        End Sub

        ''' <summary>
        ''' Registration passes a plain Object sender rather than a FixedAsset, so handlers of this
        ''' event receive no entity. The entity arrives only with the matching click event below.
        ''' </summary>
        <BreakpointEventCategory("FixedAsset")>
        Public Event FixedAssetCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)

        Public Sub OnFixedAssetCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent FixedAssetCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' Click handlers receive a FixedAsset together with
        ''' BreakpointCustomRibbonButtonClickEventArgs, unlike the register event just above.
        ''' </summary>
        <BreakpointEventCategory("FixedAsset")>
        Public Event FixedAssetCustomRibbonButtonClick(ByVal asset As FixedAsset, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)

        Public Sub OnFixedAssetCustomRibbonButtonClick(ByVal asset As FixedAsset, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent FixedAssetCustomRibbonButtonClick(asset, e)
        End Sub

#End Region

#Region " Fixed Asset Enquiry "

        ''' <summary>
        ''' The enquiry section has only the ribbon-button pair, with no New, Loaded or Save events.
        ''' </summary>
        <BreakpointEventCategory("FixedAssetEnquiry")>
        Public Event FixedAssetEnquiryCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)

        Public Sub OnFixedAssetEnquiryCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent FixedAssetEnquiryCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' The asset type is qualified as FixedAssets.Enquiry.FixedAsset so it is kept apart from
        ''' the FixedAsset reached through the imports that the other sections use.
        ''' </summary>
        <BreakpointEventCategory("FixedAssetEnquiry")>
        Public Event FixedAssetEnquiryCustomRibbonButtonClick(ByVal asset As FixedAssets.Enquiry.FixedAsset, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)

        Public Sub OnFixedAssetEnquiryCustomRibbonButtonClick(ByVal asset As FixedAssets.Enquiry.FixedAsset, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent FixedAssetEnquiryCustomRibbonButtonClick(asset, e)
        End Sub

#End Region

#Region " Insurance "

        ''' <summary>
        ''' Insurance events mirror the fixed-asset set: New, Loaded, Before and After Save, and the
        ''' ribbon-button pair.
        ''' </summary>
        <BreakpointEventCategory("Insurance")>
        Public Event AfterInsuranceNew(ByVal insurance As Insurance, ByVal e As BreakpointEventArgs)

        Public Sub OnAfterInsuranceNew(ByVal insurance As Insurance, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterInsuranceNew(insurance, e)
        End Sub

        <BreakpointEventCategory("Insurance")>
        Public Event AfterInsuranceLoaded(ByVal insurance As Insurance, ByVal e As BreakpointEventArgs)

        Public Sub OnAfterInsuranceLoaded(ByVal insurance As Insurance, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterInsuranceLoaded(insurance, e)
        End Sub

        <BreakpointEventCategory("Insurance")>
        Public Event BeforeInsuranceSave(ByVal insurance As Insurance, ByVal e As BreakpointCancelEventArgs)

        Public Sub OnBeforeInsuranceSave(ByVal insurance As Insurance, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeInsuranceSave(insurance, e)
        End Sub

        <BreakpointEventCategory("Insurance")>
        Public Event AfterInsuranceSave(ByVal insurance As Insurance, ByVal e As BreakpointEventArgs)

        Public Sub OnAfterInsuranceSave(ByVal insurance As Insurance, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterInsuranceSave(insurance, e)
        End Sub

        <BreakpointEventCategory("Insurance")>
        Public Event InsuranceCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)

        Public Sub OnInsuranceCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent InsuranceCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("Insurance")>
        Public Event InsuranceCustomRibbonButtonClick(ByVal insurance As Insurance, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)

        Public Sub OnInsuranceCustomRibbonButtonClick(ByVal insurance As Insurance, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent InsuranceCustomRibbonButtonClick(insurance, e)
        End Sub

#End Region

#Region " Fixed Asset Journal "

        ''' <summary>
        ''' Journal events extend that pattern with Process, Open and Add points, and the parameter
        ''' is named transaction throughout.
        ''' </summary>
        <BreakpointEventCategory("FixedAssetJournal")>
        Public Event AfterFixedAssetJournalNew(ByVal transaction As FixedAssetJournal, ByVal e As BreakpointEventArgs)

        Public Sub OnAfterFixedAssetJournalNew(ByVal transaction As FixedAssetJournal, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterFixedAssetJournalNew(transaction, e)
        End Sub

        <BreakpointEventCategory("FixedAssetJournal")>
        Public Event AfterFixedAssetJournalLoaded(ByVal transaction As FixedAssetJournal, ByVal e As BreakpointEventArgs)

        Public Sub OnAfterFixedAssetJournalLoaded(ByVal transaction As FixedAssetJournal, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterFixedAssetJournalLoaded(transaction, e)
        End Sub

        <BreakpointEventCategory("FixedAssetJournal")>
        Public Event BeforeFixedAssetJournalSave(ByVal transaction As FixedAssetJournal, ByVal e As BreakpointCancelEventArgs)

        Public Sub OnBeforeFixedAssetJournalSave(ByVal transaction As FixedAssetJournal, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeFixedAssetJournalSave(transaction, e)
        End Sub

        <BreakpointEventCategory("FixedAssetJournal")>
        Public Event AfterFixedAssetJournalSave(ByVal transaction As FixedAssetJournal, ByVal e As BreakpointEventArgs)

        Public Sub OnAfterFixedAssetJournalSave(ByVal transaction As FixedAssetJournal, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterFixedAssetJournalSave(transaction, e)
        End Sub

        ''' <summary>
        ''' Process has its own Before/After pair, separate from Save, so a handler attached only to
        ''' the save events is not called when OnBeforeFixedAssetJournalProcess or
        ''' OnAfterFixedAssetJournalProcess is raised.
        ''' </summary>
        <BreakpointEventCategory("FixedAssetJournal")>
        Public Event BeforeFixedAssetJournalProcess(ByVal transaction As FixedAssetJournal, ByVal e As BreakpointCancelEventArgs)

        Public Sub OnBeforeFixedAssetJournalProcess(ByVal transaction As FixedAssetJournal, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeFixedAssetJournalProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("FixedAssetJournal")>
        Public Event AfterFixedAssetJournalProcess(ByVal transaction As FixedAssetJournal, ByVal e As BreakpointEventArgs)

        Public Sub OnAfterFixedAssetJournalProcess(ByVal transaction As FixedAssetJournal, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterFixedAssetJournalProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("FixedAssetJournal")>
        Public Event FixedAssetJournalCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)

        Public Sub OnFixedAssetJournalCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent FixedAssetJournalCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("FixedAssetJournal")>
        Public Event FixedAssetJournalCustomRibbonButtonClick(ByVal transaction As FixedAssetJournal, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)

        Public Sub OnFixedAssetJournalCustomRibbonButtonClick(ByVal transaction As FixedAssetJournal, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent FixedAssetJournalCustomRibbonButtonClick(transaction, e)
        End Sub

        ''' <summary>
        ''' Open and Add use their own argument types, BreakpointOpenEventArgs and
        ''' BreakpointAddEventArgs, and have no Before counterpart.
        ''' </summary>
        <BreakpointEventCategory("FixedAssetJournal")>
        Public Event AfterFixedAssetJournalOpen(ByVal transaction As FixedAssetJournal, ByVal e As BreakpointOpenEventArgs)

        Public Sub OnAfterFixedAssetJournalOpen(ByVal transaction As FixedAssetJournal, ByVal e As BreakpointOpenEventArgs)
            RaiseEvent AfterFixedAssetJournalOpen(transaction, e)
        End Sub

        ''' <summary>
        ''' Add exists only for journals; the depreciation-run section below has Open but no Add.
        ''' </summary>
        <BreakpointEventCategory("FixedAssetJournal")>
        Public Event AfterFixedAssetJournalAdd(ByVal transaction As FixedAssetJournal, ByVal e As BreakpointAddEventArgs)

        Public Sub OnAfterFixedAssetJournalAdd(ByVal transaction As FixedAssetJournal, ByVal e As BreakpointAddEventArgs)
            RaiseEvent AfterFixedAssetJournalAdd(transaction, e)
        End Sub

#End Region

#Region " Depreciation Run "

        ''' <summary>
        ''' Depreciation-run events repeat the journal layout with DepreciationRun in place of
        ''' FixedAssetJournal, under the DepreciationRun category.
        ''' </summary>
        <BreakpointEventCategory("DepreciationRun")>
        Public Event AfterDepreciationRunNew(ByVal transaction As DepreciationRun, ByVal e As BreakpointEventArgs)

        Public Sub OnAfterDepreciationRunNew(ByVal transaction As DepreciationRun, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterDepreciationRunNew(transaction, e)
        End Sub

        <BreakpointEventCategory("DepreciationRun")>
        Public Event AfterDepreciationRunLoaded(ByVal transaction As DepreciationRun, ByVal e As BreakpointEventArgs)

        Public Sub OnAfterDepreciationRunLoaded(ByVal transaction As DepreciationRun, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterDepreciationRunLoaded(transaction, e)
        End Sub

        <BreakpointEventCategory("DepreciationRun")>
        Public Event BeforeDepreciationRunSave(ByVal transaction As DepreciationRun, ByVal e As BreakpointCancelEventArgs)

        Public Sub OnBeforeDepreciationRunSave(ByVal transaction As DepreciationRun, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeDepreciationRunSave(transaction, e)
        End Sub

        <BreakpointEventCategory("DepreciationRun")>
        Public Event AfterDepreciationRunSave(ByVal transaction As DepreciationRun, ByVal e As BreakpointEventArgs)

        Public Sub OnAfterDepreciationRunSave(ByVal transaction As DepreciationRun, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterDepreciationRunSave(transaction, e)
        End Sub

        ''' <summary>
        ''' As with journals, process and save are raised from separate On methods, so callers must
        ''' invoke each one at its own point for both sets of handlers to run.
        ''' </summary>
        <BreakpointEventCategory("DepreciationRun")>
        Public Event BeforeDepreciationRunProcess(ByVal transaction As DepreciationRun, ByVal e As BreakpointCancelEventArgs)

        Public Sub OnBeforeDepreciationRunProcess(ByVal transaction As DepreciationRun, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeDepreciationRunProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("DepreciationRun")>
        Public Event AfterDepreciationRunProcess(ByVal transaction As DepreciationRun, ByVal e As BreakpointEventArgs)

        Public Sub OnAfterDepreciationRunProcess(ByVal transaction As DepreciationRun, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterDepreciationRunProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("DepreciationRun")>
        Public Event DepreciationRunCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)

        Public Sub OnDepreciationRunCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent DepreciationRunCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("DepreciationRun")>
        Public Event DepreciationRunCustomRibbonButtonClick(ByVal transaction As DepreciationRun, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)

        Public Sub OnDepreciationRunCustomRibbonButtonClick(ByVal transaction As DepreciationRun, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent DepreciationRunCustomRibbonButtonClick(transaction, e)
        End Sub

        <BreakpointEventCategory("DepreciationRun")>
        Public Event AfterDepreciationRunOpen(ByVal transaction As DepreciationRun, ByVal e As BreakpointOpenEventArgs)

        Public Sub OnAfterDepreciationRunOpen(ByVal transaction As DepreciationRun, ByVal e As BreakpointOpenEventArgs)
            ' The last raiser in the class. Like the others it returns nothing, so anything a
            ' handler reports back must travel through e.
            RaiseEvent AfterDepreciationRunOpen(transaction, e)
        End Sub

#End Region

#End Region

    End Class

End Namespace
