Imports Calvefen.Vision.Platform.DataAccess.PersistenceModels
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Inventory.Validation
Imports Calvefen.Vision.Platform.Layout
Imports Csla

Namespace Admin.Breakpoints
    Partial Public Class InventoryLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region "ManufactureReturn"

        ''' <summary>
        ''' Called after Manufacture Return is loaded
        ''' </summary>
        <BreakpointEventCategory("ManufactureReturn")>
        Public Event AfterManufactureReturnLoaded As AfterManufactureReturnLoadedEventHandler
        Public Delegate Sub AfterManufactureReturnLoadedEventHandler(transaction As ManufactureReturn, e As BreakpointEventArgs)
        ''' <summary>
        ''' With no handler attached, RaiseEvent does nothing, so the load path must not rely on any
        ''' add-in being present.
        ''' </summary>
        Public Sub OnAfterManufactureReturnLoaded(transaction As ManufactureReturn, e As BreakpointEventArgs)
            RaiseEvent AfterManufactureReturnLoaded(transaction, e)
        End Sub

        ''' <summary>
        ''' Called before Manufacture Return is Save
        ''' </summary>
        <BreakpointEventCategory("ManufactureReturn")>
        Public Event BeforeManufactureReturnSave As BeforeManufactureReturnSaveEventHandler
        Public Delegate Sub BeforeManufactureReturnSaveEventHandler(transaction As ManufactureReturn, e As BreakpointCancelEventArgs)
        ''' <summary>
        ''' Handlers run one after another, in the order they were attached, before this call
        ''' returns. A handler that throws stops any later handlers and passes the exception up to
        ''' the code doing the save.
        ''' </summary>
        Public Sub OnBeforeManufactureReturnSave(transaction As ManufactureReturn, e As BreakpointCancelEventArgs)
            ' Whatever a handler records in e is only there to read after RaiseEvent returns, so
            ' the caller must check e before it goes on with the save.
            RaiseEvent BeforeManufactureReturnSave(transaction, e)
        End Sub

        ''' <summary>
        ''' Called after Manufacture Return is saved
        ''' </summary>
        <BreakpointEventCategory("ManufactureReturn")>
        Public Event AfterManufactureReturnSave As AfterManufactureReturnSaveEventHandler
        Public Delegate Sub AfterManufactureReturnSaveEventHandler(transaction As ManufactureReturn, e As BreakpointEventArgs)
        Public Sub OnAfterManufactureReturnSave(transaction As ManufactureReturn, e As BreakpointEventArgs)
            RaiseEvent AfterManufactureReturnSave(transaction, e)
        End Sub

        ''' <summary>
        ''' Called before Manufacture Return is processed
        ''' </summary>
        <BreakpointEventCategory("ManufactureReturn")>
        Public Event BeforeManufactureReturnProcess As BeforeManufactureReturnProcessEventHandler
        Public Delegate Sub BeforeManufactureReturnProcessEventHandler(transaction As ManufactureReturn, e As BreakpointCancelEventArgs)
        ''' <summary>
        ''' This works like the save hook. The caller has to check e after this returns and before
        ''' it processes the return.
        ''' </summary>
        Public Sub OnBeforeManufactureReturnProcess(transaction As ManufactureReturn, e As BreakpointCancelEventArgs)
            RaiseEvent BeforeManufactureReturnProcess(transaction, e)
        End Sub

        ''' <summary>
        ''' Called after Manufacture Return is processed
        ''' </summary>
        <BreakpointEventCategory("ManufactureReturn")>
        Public Event AfterManufactureReturnProcess As AfterManufactureReturnProcessEventHandler
        Public Delegate Sub AfterManufactureReturnProcessEventHandler(transaction As ManufactureReturn, e As BreakpointEventArgs)
        ''' <summary>
        ''' This runs only after processing, so a handler cannot stop it here. It can only react to
        ''' the result.
        ''' </summary>
        Public Sub OnAfterManufactureReturnProcess(transaction As ManufactureReturn, e As BreakpointEventArgs)
            RaiseEvent AfterManufactureReturnProcess(transaction, e)
        End Sub


        ''' <summary>
        ''' Event to add buttons or custom checkboxes for the module toolbar.
        ''' </summary>
        <BreakpointEventCategory("ManufactureReturn")>
        Public Event ManufactureReturnCustomRibbonButtonRegister As ManufactureReturnCustomRibbonButtonRegisterEventHandler
        ''' <summary>
        ''' Unlike the other hooks, this one passes sender and not a ManufactureReturn. Registration
        ''' therefore should not assume that a transaction exists yet.
        ''' </summary>
        Public Sub OnManufactureReturnCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent ManufactureReturnCustomRibbonButtonRegister(sender, e)
        End Sub

        ''' <summary>
        ''' Event to view or change the custom checkbox value.
        ''' </summary>
        <BreakpointEventCategory("ManufactureReturn")>
        Public Event ManufactureReturnCustomRibbonButtonClick As ManufactureReturnCustomRibbonButtonClickEventHandler
        Public Delegate Sub ManufactureReturnCustomRibbonButtonClickEventHandler(transaction As ManufactureReturn, e As BreakpointCustomRibbonButtonClickEventArgs)
        ''' <summary>
        ''' Event to view or change the custom checkbox value.
        ''' </summary>
        Public Sub OnManufactureReturnCustomRibbonButtonClick(transaction As ManufactureReturn, e As BreakpointCustomRibbonButtonClickEventArgs)
            ' This takes the transaction, not the sender, so a click handler can act on the return
            ' it belongs to.
            RaiseEvent ManufactureReturnCustomRibbonButtonClick(transaction, e)
        End Sub

        ''' <summary>
        ''' Event to view or change the value of the field.
        ''' </summary>
        <BreakpointEventCategory("ManufactureReturn")>
        Public Event ManufactureReturnCellValueChanged As ManufactureReturnCellValueChangedEventHandler
        Public Delegate Sub ManufactureReturnCellValueChangedEventHandler(transaction As ManufactureReturn, e As BreakpointCellValueChangedEventArgs(Of ManufactureReturnLine))
        ''' <summary>
        ''' Event to view or change the value of the field.
        ''' </summary>
        Public Sub OnManufactureReturnCellValueChanged(transaction As ManufactureReturn, e As BreakpointCellValueChangedEventArgs(Of ManufactureReturnLine))
            ' This hook is for ManufactureReturnLine rows only. Edits to material rows go through
            ' OnManufactureReturnMaterialsCellValueChanged, which has its own event and handler
            ' type.
            RaiseEvent ManufactureReturnCellValueChanged(transaction, e)
        End Sub

        ''' <summary>
        ''' Event to prevent a custom cell / button on a custom cell.
        ''' </summary>
        <BreakpointEventCategory("ManufactureReturn")>
        Public Event ManufactureReturnDisableCustomCellRepository As ManufactureReturnDisableCustomCellRepositoryEventHandler
        Public Delegate Sub ManufactureReturnDisableCustomCellRepositoryEventHandler(transaction As ManufactureReturn, e As BreakpointCellRepositoryEventArgs(Of ManufactureReturnLine))
        ''' <summary>
        ''' Event to prevent a custom cell / button on a custom cell.
        ''' </summary>
        Public Sub OnManufactureReturnDisableCustomCellRepository(transaction As ManufactureReturn, e As BreakpointCellRepositoryEventArgs(Of ManufactureReturnLine))
            ' This uses the same argument type as OnManufactureReturnUseCustomCellRepository but
            ' raises a separate event. A handler attached to one is never called for the other.
            RaiseEvent ManufactureReturnDisableCustomCellRepository(transaction, e)
        End Sub

        ''' <summary>
        ''' Event to use a custom cell / button on a custom cell.
        ''' </summary>
        <BreakpointEventCategory("ManufactureReturn")>
        Public Event ManufactureReturnUseCustomCellRepository As ManufactureReturnUseCustomCellRepositoryEventHandler
        Public Delegate Sub ManufactureReturnUseCustomCellRepositoryEventHandler(transaction As ManufactureReturn, e As BreakpointCellRepositoryEventArgs(Of ManufactureReturnLine))
        ''' <summary>
        ''' Event to use a custom cell / button on a custom cell.
        ''' </summary>
        Public Sub OnManufactureReturnUseCustomCellRepository(transaction As ManufactureReturn, e As BreakpointCellRepositoryEventArgs(Of ManufactureReturnLine))
            RaiseEvent ManufactureReturnUseCustomCellRepository(transaction, e)
        End Sub

        ''' <summary>
        ''' Called when an inline button is pressed (within the same window)
        ''' </summary>
        <BreakpointEventCategory("ManufactureReturn")>
        Public Event ManufactureReturnUseCustomRepositoryButtonClick As ManufactureReturnUseCustomRepositoryButtonClickEventHandler
        Public Delegate Sub ManufactureReturnUseCustomRepositoryButtonClickEventHandler(transaction As ManufactureReturn, e As BreakpointCellRepositoryClickEventArgs(Of ManufactureReturnLine))
        ''' <summary>
        ''' Called when an inline button is pressed (within the same window)
        ''' </summary>
        Public Sub OnManufactureReturnUseCustomRepositoryButtonClick(transaction As ManufactureReturn, e As BreakpointCellRepositoryClickEventArgs(Of ManufactureReturnLine))
            ' The args are typed to ManufactureReturnLine, so this covers buttons on return lines
            ' only, not material lines.
            RaiseEvent ManufactureReturnUseCustomRepositoryButtonClick(transaction, e)
        End Sub


        ''' <summary>
        ''' Event to view or change the value of the field.
        ''' </summary>
        <BreakpointEventCategory("ManufactureReturn")>
        Public Event ManufactureReturnMaterialsCellValueChanged As ManufactureReturnMaterialsCellValueChangedEventHandler
        Public Delegate Sub ManufactureReturnMaterialsCellValueChangedEventHandler(transaction As ManufactureReturn, e As BreakpointCellValueChangedEventArgs(Of ManufactureMaterialLine))
        ''' <summary>
        ''' Event to view or change the value of the field.
        ''' </summary>
        Public Sub OnManufactureReturnMaterialsCellValueChanged(transaction As ManufactureReturn, e As BreakpointCellValueChangedEventArgs(Of ManufactureMaterialLine))
            ' This mirrors OnManufactureReturnCellValueChanged, but its args carry
            ' ManufactureMaterialLine rows.
            RaiseEvent ManufactureReturnMaterialsCellValueChanged(transaction, e)
        End Sub

        ''' <summary>
        ''' Event to prevent a custom cell / button on a custom cell.
        ''' </summary>
        <BreakpointEventCategory("ManufactureReturn")>
        Public Event ManufactureReturnMaterialsDisableCustomCellRepository As ManufactureReturnMaterialsDisableCustomCellRepositoryEventHandler
        Public Delegate Sub ManufactureReturnMaterialsDisableCustomCellRepositoryEventHandler(transaction As Inventory.Transaction.ManufactureReturn, e As BreakpointCellRepositoryEventArgs(Of Inventory.Transaction.ManufactureMaterialLine))
#End Region

    End Class
End Namespace

' ReSharper restore CheckNamespace
