' Exposes hook points around a ServiceAction transaction. Each hook is a public event paired with
' a public On method that raises it with the arguments the caller supplies. Nothing here decides
' when a hook fires or in what order: the code calling the On methods controls the sequence, and
' this class keeps no state between calls. Every event carries the same BreakpointEventCategory
' value, which groups them under one label for whatever reads that attribute.
Imports Calvefen.Vision.Platform.Service.Transaction

Namespace Admin.Breakpoints

    Partial Public Class ServiceLedgerBreakpoints
        Inherits BreakpointModuleBase

        ''' <summary>
        ''' The category attribute is applied to the event declaration itself, not to the delegate
        ''' or the On method, so anything that lists hooks by category finds the events.
        ''' </summary>
        <BreakpointEventCategory("ServiceAction")>
        Public Event AfterServiceActionNew As AfterServiceActionNewEventHandler
        Public Delegate Sub AfterServiceActionNewEventHandler(transaction As ServiceAction, e As BreakpointEventArgs)
        ''' <summary>
        ''' RaiseEvent calls each subscribed handler synchronously in subscription order and does
        ''' nothing when none are attached. If a handler throws, later handlers are skipped and the
        ''' exception reaches whoever called this method. Every On method below behaves the same
        ''' way.
        ''' </summary>
        Public Sub OnAfterServiceActionNew(transaction As ServiceAction, e As BreakpointEventArgs)
            RaiseEvent AfterServiceActionNew(transaction, e)
        End Sub

        <BreakpointEventCategory("ServiceAction")>
        Public Event AfterServiceActionLoaded As AfterServiceActionLoadedEventHandler
        Public Delegate Sub AfterServiceActionLoadedEventHandler(transaction As ServiceAction, e As BreakpointEventArgs)
        Public Sub OnAfterServiceActionLoaded(transaction As ServiceAction, e As BreakpointEventArgs)
            RaiseEvent AfterServiceActionLoaded(transaction, e)
        End Sub

        ''' <summary>
        ''' Save has a before/after pair. Only the before side takes BreakpointCancelEventArgs,
        ''' while the after side gets plain BreakpointEventArgs.
        ''' </summary>
        <BreakpointEventCategory("ServiceAction")>
        Public Event BeforeServiceActionSave As BeforeServiceActionSaveEventHandler
        Public Delegate Sub BeforeServiceActionSaveEventHandler(transaction As ServiceAction, e As BreakpointCancelEventArgs)
        Public Sub OnBeforeServiceActionSave(transaction As ServiceAction, e As BreakpointCancelEventArgs)
            RaiseEvent BeforeServiceActionSave(transaction, e)
        End Sub

        <BreakpointEventCategory("ServiceAction")>
        Public Event AfterServiceActionSave As AfterServiceActionSaveEventHandler
        Public Delegate Sub AfterServiceActionSaveEventHandler(transaction As ServiceAction, e As BreakpointEventArgs)
        Public Sub OnAfterServiceActionSave(transaction As ServiceAction, e As BreakpointEventArgs)
            RaiseEvent AfterServiceActionSave(transaction, e)
        End Sub

        ''' <summary>
        ''' Process follows the same shape as save: the before event takes cancel-style args and the
        ''' after event takes plain args.
        ''' </summary>
        <BreakpointEventCategory("ServiceAction")>
        Public Event BeforeServiceActionProcess As BeforeServiceActionProcessEventHandler
        Public Delegate Sub BeforeServiceActionProcessEventHandler(transaction As ServiceAction, e As BreakpointCancelEventArgs)
        Public Sub OnBeforeServiceActionProcess(transaction As ServiceAction, e As BreakpointCancelEventArgs)
            RaiseEvent BeforeServiceActionProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("ServiceAction")>
        Public Event AfterServiceActionProcess As AfterServiceActionProcessEventHandler
        Public Delegate Sub AfterServiceActionProcessEventHandler(transaction As ServiceAction, e As BreakpointEventArgs)
        Public Sub OnAfterServiceActionProcess(transaction As ServiceAction, e As BreakpointEventArgs)
            RaiseEvent AfterServiceActionProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("ServiceAction")>
        Public Event ServiceActionServiceRequestChanged As ServiceActionServiceRequestChangedEventHandler
        ''' <summary>
        ''' This change hook takes the same plain args as the after events, so a handler method
        ''' written for one of them also fits this delegate's signature.
        ''' </summary>
        Public Delegate Sub ServiceActionServiceRequestChangedEventHandler(transaction As ServiceAction, e As BreakpointEventArgs)
        Public Sub OnServiceActionServiceRequestChanged(transaction As ServiceAction, e As BreakpointEventArgs)
            RaiseEvent ServiceActionServiceRequestChanged(transaction, e)
        End Sub

        <BreakpointEventCategory("ServiceAction")>
        Public Event ServiceActionCustomRibbonButtonRegister As ServiceActionCustomRibbonButtonRegisterEventHandler
        ''' <summary>
        ''' Unlike its neighbours, this hook passes its sender as a plain Object rather than a
        ''' ServiceAction, so a handler that needs the transaction has to cast it.
        ''' </summary>
        Public Sub OnServiceActionCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent ServiceActionCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("ServiceAction")>
        Public Event ServiceActionCustomRibbonButtonClick As ServiceActionCustomRibbonButtonClickEventHandler
        ''' <summary>
        ''' The click hook, unlike the register hook above it, passes the ServiceAction directly,
        ''' typed the same way as the other hooks in this class.
        ''' </summary>
        Public Delegate Sub ServiceActionCustomRibbonButtonClickEventHandler(transaction As ServiceAction, e As BreakpointCustomRibbonButtonClickEventArgs)
        Public Sub OnServiceActionCustomRibbonButtonClick(transaction As ServiceAction, e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent ServiceActionCustomRibbonButtonClick(transaction, e)
        End Sub

        <BreakpointEventCategory("ServiceAction")>
        Public Event ServiceActionCellValueChanged As ServiceActionCellValueChangedEventHandler
        ''' <summary>
        ''' The cell-level hooks use args that are generic over ServiceActionLine, so handlers
        ''' receive line-typed data rather than untyped rows.
        ''' </summary>
        Public Delegate Sub ServiceActionCellValueChangedEventHandler(transaction As ServiceAction, e As BreakpointCellValueChangedEventArgs(Of ServiceActionLine))
        Public Sub OnServiceActionCellValueChanged(transaction As ServiceAction, e As BreakpointCellValueChangedEventArgs(Of ServiceActionLine))
            RaiseEvent ServiceActionCellValueChanged(transaction, e)
        End Sub

        <BreakpointEventCategory("ServiceAction")>
        Public Event ServiceActionDisableCustomCellRepository As ServiceActionDisableCustomCellRepositoryEventHandler
        ''' <summary>
        ''' The disable and use cell-repository hooks share one args type,
        ''' BreakpointCellRepositoryEventArgs(Of ServiceActionLine). Because their delegates have
        ''' identical signatures, a single handler method can be attached to both.
        ''' </summary>
        Public Delegate Sub ServiceActionDisableCustomCellRepositoryEventHandler(transaction As ServiceAction, e As BreakpointCellRepositoryEventArgs(Of ServiceActionLine))
        Public Sub OnServiceActionDisableCustomCellRepository(transaction As ServiceAction, e As BreakpointCellRepositoryEventArgs(Of ServiceActionLine))
            RaiseEvent ServiceActionDisableCustomCellRepository(transaction, e)
        End Sub

        <BreakpointEventCategory("ServiceAction")>
        Public Event ServiceActionUseCustomCellRepository As ServiceActionUseCustomCellRepositoryEventHandler
        Public Delegate Sub ServiceActionUseCustomCellRepositoryEventHandler(transaction As ServiceAction, e As BreakpointCellRepositoryEventArgs(Of ServiceActionLine))
        Public Sub OnServiceActionUseCustomCellRepository(transaction As ServiceAction, e As BreakpointCellRepositoryEventArgs(Of ServiceActionLine))
            RaiseEvent ServiceActionUseCustomCellRepository(transaction, e)
        End Sub

        <BreakpointEventCategory("ServiceAction")>
        Public Event ServiceActionUseCustomRepositoryButtonClick As ServiceActionUseCustomRepositoryButtonClickEventHandler
        ''' <summary>
        ''' The repository button click takes its own click args type, distinct from the repository
        ''' args used by the two hooks above.
        ''' </summary>
        Public Delegate Sub ServiceActionUseCustomRepositoryButtonClickEventHandler(transaction As ServiceAction, e As BreakpointCellRepositoryClickEventArgs(Of ServiceActionLine))
        Public Sub OnServiceActionUseCustomRepositoryButtonClick(transaction As ServiceAction, e As BreakpointCellRepositoryClickEventArgs(Of ServiceActionLine))
            RaiseEvent ServiceActionUseCustomRepositoryButtonClick(transaction, e)
        End Sub

        <BreakpointEventCategory("ServiceAction")>
        Public Event AfterServiceActionOpen As AfterServiceActionOpenEventHandler
        ''' <summary>
        ''' Open carries its own BreakpointOpenEventArgs and is a separate hook from
        ''' AfterServiceActionLoaded, which takes plain BreakpointEventArgs.
        ''' </summary>
        Public Delegate Sub AfterServiceActionOpenEventHandler(transaction As ServiceAction, e As BreakpointOpenEventArgs)
        Public Sub OnAfterServiceActionOpen(transaction As ServiceAction, e As BreakpointOpenEventArgs)
            RaiseEvent AfterServiceActionOpen(transaction, e)
        End Sub
    End Class

End Namespace
