' Exposes hook points in the manufacture issue and manufacture return transaction screens so
' outside code can respond to ribbon clicks, grid cell edits, cell editor setup and the open, add
' and new steps of a transaction. Each hook is built from three pieces: a delegate with a strongly
' typed transaction parameter, an event tagged with a category attribute, and a public On method
' that raises it. The host screen calls the On method at the matching moment, and every subscribed
' handler runs synchronously before that call returns.
Imports Calvefen.Vision.Platform.Inventory.Transaction

Namespace Admin.Breakpoints

  Partial Public Class InventoryLedgerBreakpoints
    Inherits BreakpointModuleBase

#Region " Manufacture Issue Transaction "

    ''' <summary>
    ''' A custom delegate is used instead of a generic event handler so handlers receive the
    ''' ManufactureIssue itself rather than an Object they would have to cast.
    ''' </summary>
    Public Delegate Sub ManufactureIssueCustomRibbonButtonClickEventHandler(transaction As ManufactureIssue, e As BreakpointCustomRibbonButtonClickEventArgs)
    ''' <summary>
    ''' Every event in this region carries the same "ManufactureIssue" category string, and a new
    ''' event added here should use the same value as its siblings.
    ''' </summary>
    <BreakpointEventCategory("ManufactureIssue")> _
    Public Event ManufactureIssueCustomRibbonButtonClick As ManufactureIssueCustomRibbonButtonClickEventHandler
    ''' <summary>
    ''' Visual Basic allows RaiseEvent only inside the declaring class, so this public wrapper is
    ''' how other code fires the event. With no subscribers RaiseEvent does nothing, and an
    ''' exception from a handler propagates to the caller and skips any handlers after it.
    ''' </summary>
    Public Sub OnManufactureIssueCustomRibbonButtonClick(transaction As ManufactureIssue, e As BreakpointCustomRibbonButtonClickEventArgs)
      RaiseEvent ManufactureIssueCustomRibbonButtonClick(transaction, e)
    End Sub

    ''' <summary>
    ''' This event covers the issue line grid and is typed on ManufactureIssueLine. The material
    ''' grid has its own set of events further down.
    ''' </summary>
    Public Delegate Sub ManufactureIssueCellValueChangedEventHandler(transaction As ManufactureIssue, e As BreakpointCellValueChangedEventArgs(Of ManufactureIssueLine))
    <BreakpointEventCategory("ManufactureIssue")> _
    Public Event ManufactureIssueCellValueChanged As ManufactureIssueCellValueChangedEventHandler
    Public Sub OnManufactureIssueCellValueChanged(transaction As ManufactureIssue, e As BreakpointCellValueChangedEventArgs(Of ManufactureIssueLine))
      RaiseEvent ManufactureIssueCellValueChanged(transaction, e)
    End Sub

    ''' <summary>
    ''' The disable and use repository events share one argument type, so the event that is raised,
    ''' not the argument type, tells the handler which request it is serving.
    ''' </summary>
    Public Delegate Sub ManufactureIssueDisableCustomCellRepositoryEventHandler(transaction As ManufactureIssue, e As BreakpointCellRepositoryEventArgs(Of ManufactureIssueLine))
    <BreakpointEventCategory("ManufactureIssue")> _
    Public Event ManufactureIssueDisableCustomCellRepository As ManufactureIssueDisableCustomCellRepositoryEventHandler
    Public Sub OnManufactureIssueDisableCustomCellRepository(transaction As ManufactureIssue, e As BreakpointCellRepositoryEventArgs(Of ManufactureIssueLine))
      RaiseEvent ManufactureIssueDisableCustomCellRepository(transaction, e)
    End Sub

    Public Delegate Sub ManufactureIssueUseCustomCellRepositoryEventHandler(transaction As ManufactureIssue, e As BreakpointCellRepositoryEventArgs(Of ManufactureIssueLine))
    <BreakpointEventCategory("ManufactureIssue")> _
    Public Event ManufactureIssueUseCustomCellRepository As ManufactureIssueUseCustomCellRepositoryEventHandler
    Public Sub OnManufactureIssueUseCustomCellRepository(transaction As ManufactureIssue, e As BreakpointCellRepositoryEventArgs(Of ManufactureIssueLine))
      RaiseEvent ManufactureIssueUseCustomCellRepository(transaction, e)
    End Sub

    ''' <summary>
    ''' Its arguments use the click variant of the repository arguments, which is separate from the
    ''' type used to set up the cell editor.
    ''' </summary>
    Public Delegate Sub ManufactureIssueUseCustomRepositoryButtonClickEventHandler(transaction As ManufactureIssue, e As BreakpointCellRepositoryClickEventArgs(Of ManufactureIssueLine))
    <BreakpointEventCategory("ManufactureIssue")> _
    Public Event ManufactureIssueUseCustomRepositoryButtonClick As ManufactureIssueUseCustomRepositoryButtonClickEventHandler
    Public Sub OnManufactureIssueUseCustomRepositoryButtonClick(transaction As ManufactureIssue, e As BreakpointCellRepositoryClickEventArgs(Of ManufactureIssueLine))
      RaiseEvent ManufactureIssueUseCustomRepositoryButtonClick(transaction, e)
    End Sub

    ''' <summary>
    ''' The Materials events mirror the four line grid events above. They are typed on
    ''' ManufactureMaterialLine, so a handler written for issue lines cannot be attached to them.
    ''' </summary>
    Public Delegate Sub ManufactureIssueMaterialsCellValueChangedEventHandler(transaction As ManufactureIssue, e As BreakpointCellValueChangedEventArgs(Of ManufactureMaterialLine))
    <BreakpointEventCategory("ManufactureIssue")> _
    Public Event ManufactureIssueMaterialsCellValueChanged As ManufactureIssueMaterialsCellValueChangedEventHandler
    Public Sub OnManufactureIssueMaterialsCellValueChanged(transaction As ManufactureIssue, e As BreakpointCellValueChangedEventArgs(Of ManufactureMaterialLine))
      RaiseEvent ManufactureIssueMaterialsCellValueChanged(transaction, e)
    End Sub

    ''' <summary>
    ''' This is paired with the materials use repository event below and takes the same argument
    ''' type as it.
    ''' </summary>
    Public Delegate Sub ManufactureIssueMaterialsDisableCustomCellRepositoryEventHandler(transaction As ManufactureIssue, e As BreakpointCellRepositoryEventArgs(Of ManufactureMaterialLine))
    <BreakpointEventCategory("ManufactureIssue")> _
    Public Event ManufactureIssueMaterialsDisableCustomCellRepository As ManufactureIssueMaterialsDisableCustomCellRepositoryEventHandler
    Public Sub OnManufactureIssueMaterialsDisableCustomCellRepository(transaction As ManufactureIssue, e As BreakpointCellRepositoryEventArgs(Of ManufactureMaterialLine))
      RaiseEvent ManufactureIssueMaterialsDisableCustomCellRepository(transaction, e)
    End Sub

    Public Delegate Sub ManufactureIssueMaterialsUseCustomCellRepositoryEventHandler(transaction As ManufactureIssue, e As BreakpointCellRepositoryEventArgs(Of ManufactureMaterialLine))
    <BreakpointEventCategory("ManufactureIssue")> _
    Public Event ManufactureIssueMaterialsUseCustomCellRepository As ManufactureIssueMaterialsUseCustomCellRepositoryEventHandler
    Public Sub OnManufactureIssueMaterialsUseCustomCellRepository(transaction As ManufactureIssue, e As BreakpointCellRepositoryEventArgs(Of ManufactureMaterialLine))
      RaiseEvent ManufactureIssueMaterialsUseCustomCellRepository(transaction, e)
    End Sub

    ''' <summary>
    ''' This is the click counterpart for material rows. Raise it only for the materials grid,
    ''' because the issue line grid has its own click event.
    ''' </summary>
    Public Delegate Sub ManufactureIssueMaterialsUseCustomRepositoryButtonClickEventHandler(transaction As ManufactureIssue, e As BreakpointCellRepositoryClickEventArgs(Of ManufactureMaterialLine))
    <BreakpointEventCategory("ManufactureIssue")> _
    Public Event ManufactureIssueMaterialsUseCustomRepositoryButtonClick As ManufactureIssueMaterialsUseCustomRepositoryButtonClickEventHandler
    Public Sub OnManufactureIssueMaterialsUseCustomRepositoryButtonClick(transaction As ManufactureIssue, e As BreakpointCellRepositoryClickEventArgs(Of ManufactureMaterialLine))
      RaiseEvent ManufactureIssueMaterialsUseCustomRepositoryButtonClick(transaction, e)
    End Sub

    ''' <summary>
    ''' This is raised after an existing issue is opened, and its open arguments are separate from
    ''' the add arguments used for a newly added issue.
    ''' </summary>
    Public Delegate Sub AfterManufactureIssueOpenEventHandler(transaction As ManufactureIssue, e As BreakpointOpenEventArgs)
    <BreakpointEventCategory("ManufactureIssue")> _
    Public Event AfterManufactureIssueOpen As AfterManufactureIssueOpenEventHandler
    Public Sub OnAfterManufactureIssueOpen(transaction As ManufactureIssue, e As BreakpointOpenEventArgs)
      RaiseEvent AfterManufactureIssueOpen(transaction, e)
    End Sub

    ''' <summary>
    ''' Handlers here receive BreakpointAddEventArgs, which keeps the add step apart from the open
    ''' step above.
    ''' </summary>
    Public Delegate Sub AfterManufactureIssueAddEventHandler(transaction As ManufactureIssue, e As BreakpointAddEventArgs)
    <BreakpointEventCategory("ManufactureIssue")> _
    Public Event AfterManufactureIssueAdd As AfterManufactureIssueAddEventHandler
    Public Sub OnAfterManufactureIssueAdd(transaction As ManufactureIssue, e As BreakpointAddEventArgs)
      RaiseEvent AfterManufactureIssueAdd(transaction, e)
    End Sub

#End Region

#Region " Manufacture Return Transaction "

    ''' <summary>
    ''' The return region has only this hook, and its arguments use the plain BreakpointEventArgs
    ''' type. The "ManufactureReturn" category separates it from the issue events.
    ''' </summary>
    Public Delegate Sub AfterManufactureReturnNewEventHandler(transaction As ManufactureReturn, e As BreakpointEventArgs)
    <BreakpointEventCategory("ManufactureReturn")> _
    Public Event AfterManufactureReturnNew As AfterManufactureReturnNewEventHandler
    ''' <summary>
    ''' This follows the same raising rules as the issue wrappers: it does nothing without
    ''' subscribers, and handlers run in turn on the calling thread.
    ''' </summary>
    Public Sub OnAfterManufactureReturnNew(transaction As ManufactureReturn, e As BreakpointEventArgs)
      RaiseEvent AfterManufactureReturnNew(transaction, e)
    End Sub

#End Region

  End Class

End Namespace
