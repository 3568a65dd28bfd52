' Declares the purchase-return breakpoint events on a partial part of CreditorLedgerBreakpoints,
' which inherits BreakpointModuleBase. Each event comes with a delegate and a public On method
' that does nothing but raise it, so other code calls the On method and subscribed handlers run.
' The events fall into three groups: lifecycle points (new, loaded, supplier changed, save,
' process), custom ribbon buttons, and grid cell customisation. None of them hold state; a
' transaction and an arguments object pass straight through to the handlers.
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports Calvefen.Vision.Platform.General
Imports Calvefen.Vision.Platform.General.Transaction
Imports Calvefen.Vision.Platform.Stock.Order
Imports Calvefen.Vision.Platform.Stock.Transaction


Namespace Admin.Breakpoints

    Partial Public Class CreditorLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region " Purchase Return "

        ''' <summary>
        ''' Every event in this part carries the same "PurchaseReturn" category attribute, so a new
        ''' purchase-return event should copy it to be grouped with these.
        ''' </summary>
        <BreakpointEventCategory("PurchaseReturn")>
        Public Event AfterPurchaseReturnNew As AfterPurchaseReturnNewEventHandler
        Public Delegate Sub AfterPurchaseReturnNewEventHandler(transaction As PurchaseReturn, e As BreakpointEventArgs)
        ''' <summary>
        ''' In Visual Basic, RaiseEvent with no subscribed handlers does nothing, so this and every
        ''' other On method here is harmless to call when nobody listens.
        ''' </summary>
        Public Sub OnAfterPurchaseReturnNew(ByVal transaction As PurchaseReturn, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterPurchaseReturnNew(transaction, e)
        End Sub

        <BreakpointEventCategory("PurchaseReturn")>
        Public Event AfterPurchaseReturnLoaded As AfterPurchaseReturnLoadedEventHandler
        Public Delegate Sub AfterPurchaseReturnLoadedEventHandler(transaction As PurchaseReturn, e As BreakpointEventArgs)
        Public Sub OnAfterPurchaseReturnLoaded(ByVal transaction As PurchaseReturn, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterPurchaseReturnLoaded(transaction, e)
        End Sub

        <BreakpointEventCategory("PurchaseReturn")>
        Public Event PurchaseReturnSupplierChanged As PurchaseReturnSupplierChangedEventHandler
        Public Delegate Sub PurchaseReturnSupplierChangedEventHandler(transaction As PurchaseReturn, e As BreakpointEventArgs)
        Public Sub OnPurchaseReturnSupplierChanged(ByVal transaction As PurchaseReturn, ByVal e As BreakpointEventArgs)
            RaiseEvent PurchaseReturnSupplierChanged(transaction, e)
        End Sub

        ''' <summary>
        ''' This is one of only two events here, the other being BeforePurchaseReturnProcess, whose
        ''' delegate takes BreakpointCancelEventArgs rather than BreakpointEventArgs. That sets the
        ''' pre-save and pre-process points apart from the after-points.
        ''' </summary>
        <BreakpointEventCategory("PurchaseReturn")>
        Public Event BeforePurchaseReturnSave As BeforePurchaseReturnSaveEventHandler
        Public Delegate Sub BeforePurchaseReturnSaveEventHandler(transaction As PurchaseReturn, e As BreakpointCancelEventArgs)
        ''' <summary>
        ''' Handlers run synchronously before this method returns. The method never reads e
        ''' afterwards, so any result a handler records on it is for the caller to check after the
        ''' call.
        ''' </summary>
        Public Sub OnBeforePurchaseReturnSave(ByVal transaction As PurchaseReturn, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforePurchaseReturnSave(transaction, e)
        End Sub

        <BreakpointEventCategory("PurchaseReturn")>
        Public Event AfterPurchaseReturnSave As AfterPurchaseReturnSaveEventHandler
        Public Delegate Sub AfterPurchaseReturnSaveEventHandler(transaction As PurchaseReturn, e As BreakpointEventArgs)
        Public Sub OnAfterPurchaseReturnSave(ByVal transaction As PurchaseReturn, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterPurchaseReturnSave(transaction, e)
        End Sub

        ''' <summary>
        ''' The cancel-style arguments here match BeforePurchaseReturnSave, which lets a handler act
        ''' before processing just as it can before saving.
        ''' </summary>
        <BreakpointEventCategory("PurchaseReturn")>
        Public Event BeforePurchaseReturnProcess As BeforePurchaseReturnProcessEventHandler
        Public Delegate Sub BeforePurchaseReturnProcessEventHandler(transaction As PurchaseReturn, e As BreakpointCancelEventArgs)
        Public Sub OnBeforePurchaseReturnProcess(ByVal transaction As PurchaseReturn, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforePurchaseReturnProcess(transaction, e)
        End Sub

        <BreakpointEventCategory("PurchaseReturn")>
        Public Event AfterPurchaseReturnProcess As AfterPurchaseReturnProcessEventHandler
        Public Delegate Sub AfterPurchaseReturnProcessEventHandler(transaction As PurchaseReturn, e As BreakpointEventArgs)
        Public Sub OnAfterPurchaseReturnProcess(ByVal transaction As PurchaseReturn, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterPurchaseReturnProcess(transaction, e)
        End Sub

#End Region

#Region " Custom Ribbon "
        ''' <summary>
        ''' Unlike its neighbours, this event's handler type is not declared alongside it in this
        ''' part.
        ''' </summary>
        <BreakpointEventCategory("PurchaseReturn")>
        Public Event PurchaseReturnCustomRibbonButtonRegister As PurchaseReturnCustomRibbonButtonRegisterEventHandler
        ''' <summary>
        ''' Takes a plain sender object instead of a PurchaseReturn, so handlers of this event get
        ''' no typed transaction. Registering buttons is meant to be separate from a specific
        ''' return, whereas the click event below passes one.
        ''' </summary>
        Public Sub OnPurchaseReturnCustomRibbonButtonRegister(
                ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent PurchaseReturnCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("PurchaseReturn")>
        Public Event PurchaseReturnCustomRibbonButtonClick As PurchaseReturnCustomRibbonButtonClickEventHandler
        ''' <summary>
        ''' Passes the transaction whose ribbon button was pressed, together with click arguments. A
        ''' handler can then act on that specific return.
        ''' </summary>
        Public Delegate Sub PurchaseReturnCustomRibbonButtonClickEventHandler(transaction As PurchaseReturn, e As BreakpointCustomRibbonButtonClickEventArgs)
        Public Sub OnPurchaseReturnCustomRibbonButtonClick(
                ByVal transaction As PurchaseReturn,
                ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent PurchaseReturnCustomRibbonButtonClick(transaction, e)
        End Sub
#End Region

#Region " Custom Grid Support "

        ''' <summary>
        ''' The four grid events below are typed by PurchaseReturnLine through generic argument
        ''' classes. Handlers therefore get line-level data for the return's rows as well as the
        ''' whole transaction.
        ''' </summary>
        <BreakpointEventCategory("PurchaseReturn")>
        Public Event PurchaseReturnCellValueChanged As PurchaseReturnCellValueChangedEventHandler
        Public Delegate Sub PurchaseReturnCellValueChangedEventHandler(transaction As PurchaseReturn, e As BreakpointCellValueChangedEventArgs(Of PurchaseReturnLine))
        Public Sub OnPurchaseReturnCellValueChanged(
            ByVal transaction As PurchaseReturn,
            ByVal e As BreakpointCellValueChangedEventArgs(Of PurchaseReturnLine))
            RaiseEvent PurchaseReturnCellValueChanged(transaction, e)
        End Sub

        ''' <summary>
        ''' Shares its argument type, BreakpointCellRepositoryEventArgs(Of PurchaseReturnLine), with
        ''' PurchaseReturnUseCustomCellRepository. Only the event raised tells the two cases apart.
        ''' </summary>
        <BreakpointEventCategory("PurchaseReturn")>
        Public Event PurchaseReturnDisableCustomCellRepository As PurchaseReturnDisableCustomCellRepositoryEventHandler
        Public Delegate Sub PurchaseReturnDisableCustomCellRepositoryEventHandler(transaction As PurchaseReturn, e As BreakpointCellRepositoryEventArgs(Of PurchaseReturnLine))
        Public Sub OnPurchaseReturnDisableCustomCellRepository(
            ByVal transaction As PurchaseReturn,
            ByVal e As BreakpointCellRepositoryEventArgs(Of PurchaseReturnLine))
            RaiseEvent PurchaseReturnDisableCustomCellRepository(transaction, e)
        End Sub

        ''' <summary>
        ''' The event counterpart to PurchaseReturnDisableCustomCellRepository, with the same
        ''' delegate signature.
        ''' </summary>
        <BreakpointEventCategory("PurchaseReturn")>
        Public Event PurchaseReturnUseCustomCellRepository As PurchaseReturnUseCustomCellRepositoryEventHandler
        Public Delegate Sub PurchaseReturnUseCustomCellRepositoryEventHandler(transaction As PurchaseReturn, e As BreakpointCellRepositoryEventArgs(Of PurchaseReturnLine))
        Public Sub OnPurchaseReturnUseCustomCellRepository(
            ByVal transaction As PurchaseReturn,
            ByVal e As BreakpointCellRepositoryEventArgs(Of PurchaseReturnLine))
            RaiseEvent PurchaseReturnUseCustomCellRepository(transaction, e)
        End Sub

        ''' <summary>
        ''' Uses a click-specific argument type rather than the repository arguments of the two
        ''' events above. A custom cell button press is therefore reported separately from
        ''' repository selection.
        ''' </summary>
        <BreakpointEventCategory("PurchaseReturn")>
        Public Event PurchaseReturnUseCustomRepositoryButtonClick As PurchaseReturnUseCustomRepositoryButtonClickEventHandler
        Public Delegate Sub PurchaseReturnUseCustomRepositoryButtonClickEventHandler(transaction As PurchaseReturn, e As BreakpointCellRepositoryClickEventArgs(Of PurchaseReturnLine))
        Public Sub OnPurchaseReturnUseCustomRepositoryButtonClick(
            ByVal transaction As PurchaseReturn,
            ByVal e As BreakpointCellRepositoryClickEventArgs(Of PurchaseReturnLine))
            RaiseEvent PurchaseReturnUseCustomRepositoryButtonClick(transaction, e)
        End Sub

#End Region

    End Class

End Namespace
