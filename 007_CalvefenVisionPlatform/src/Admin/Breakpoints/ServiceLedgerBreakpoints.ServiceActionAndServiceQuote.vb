Imports System.ComponentModel
Imports Csla
Imports Csla.Configuration
Imports Calvefen.Vision.Platform.Service.Transaction
Imports Calvefen.Vision.Platform.Service

Namespace Admin.Breakpoints

    Partial Public Class ServiceLedgerBreakpoints
        Inherits BreakpointModuleBase

#Region "Events"

#Region "Service Action"
        Public Delegate Sub AfterServiceActionAddEventHandler(ByVal transaction As ServiceAction, ByVal e As BreakpointAddEventArgs)

        ''' <summary>
        ''' Event raised after new service action added to collection.
        ''' </summary>
        ''' <param name="transaction">ServiceAction transaction added.</param>
        ''' <param name="e">Add event args.</param>
        ''' <remarks>Not cancellable.</remarks>
        <BreakpointEventCategory("ServiceAction")>
        Public Event AfterServiceActionAdd As AfterServiceActionAddEventHandler
        ''' <summary>
        ''' RaiseEvent works only inside the declaring class, so this public method is how document
        ''' code elsewhere fires the event. With no handlers attached, RaiseEvent does nothing, so
        ''' no null check is needed here or in the other On methods.
        ''' </summary>
        Public Sub OnAfterServiceActionAdd(ByVal transaction As ServiceAction, ByVal e As BreakpointAddEventArgs)
            ' Handlers run synchronously on the calling thread in turn. An exception from one
            ' handler stops the rest and surfaces to whoever called this method.
            RaiseEvent AfterServiceActionAdd(transaction, e)
        End Sub
#End Region

#Region "Service Quote"
        Public Delegate Sub AfterServiceQuoteNewEventHandler(ByVal transaction As ServiceQuote, ByVal e As BreakpointEventArgs)

        ''' <summary>
        ''' Event raised after new service quote created from workflow and data is initialised.
        ''' Changes can be applied to the object here since it hasn't been saved.
        ''' </summary>
        ''' <param name="transaction">Quote created.</param>
        ''' <param name="e">Event args.</param>
        <BreakpointEventCategory("ServiceQuote")>
        Public Event AfterServiceQuoteNew As AfterServiceQuoteNewEventHandler
        ''' <summary>
        ''' The quote has not been saved yet, so values a handler sets become part of the first
        ''' save.
        ''' </summary>
        Public Sub OnAfterServiceQuoteNew(ByVal transaction As ServiceQuote, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterServiceQuoteNew(transaction, e)
        End Sub


        Public Delegate Sub AfterServiceQuoteLoadedEventHandler(ByVal transaction As ServiceQuote, ByVal e As BreakpointEventArgs)

        ''' <summary>
        ''' Event raised after service quote retrieved and data is loaded from database.
        ''' </summary>
        ''' <param name="transaction">Service quote retrieved.</param>
        ''' <param name="e">Event args.</param>
        <BreakpointEventCategory("ServiceQuote")>
        Public Event AfterServiceQuoteLoaded As AfterServiceQuoteLoadedEventHandler
        Public Sub OnAfterServiceQuoteLoaded(ByVal transaction As ServiceQuote, ByVal e As BreakpointEventArgs)
            ' Loading fills the quote from stored data. Edits made here mark it changed as if the
            ' user made them.
            RaiseEvent AfterServiceQuoteLoaded(transaction, e)
        End Sub


        Public Delegate Sub BeforeServiceQuoteSaveEventHandler(ByVal transaction As ServiceQuote, ByVal e As BreakpointCancelEventArgs)

        ''' <summary>
        ''' Event raised before service quote is saved. Can be used to change values and display
        ''' validation messages.
        ''' </summary>
        ''' <param name="transaction">Service quote being saved.</param>
        ''' <param name="e">Event args.</param>
        <BreakpointEventCategory("ServiceQuote")>
        Public Event BeforeServiceQuoteSave As BeforeServiceQuoteSaveEventHandler
        ''' <summary>
        ''' All handlers get the same args instance, so a later handler can override what an earlier
        ''' one set. The caller sees only the state left after the last handler returns.
        ''' </summary>
        Public Sub OnBeforeServiceQuoteSave(ByVal transaction As ServiceQuote, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeServiceQuoteSave(transaction, e)
        End Sub


        Public Delegate Sub AfterServiceQuoteSaveEventHandler(ByVal transaction As ServiceQuote, ByVal e As BreakpointEventArgs)

        ''' <summary>
        ''' Event raised after service quote saved. Values shouldn't be changed at this point since
        ''' the object is no longer dirty and thus won't be committed to the database.
        ''' </summary>
        ''' <param name="transaction">Service quote that is saved.</param>
        ''' <param name="e">Event args.</param>
        <BreakpointEventCategory("ServiceQuote")>
        Public Event AfterServiceQuoteSave As AfterServiceQuoteSaveEventHandler
        Public Sub OnAfterServiceQuoteSave(ByVal transaction As ServiceQuote, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterServiceQuoteSave(transaction, e)
        End Sub


        Public Delegate Sub BeforeServiceQuoteProcessEventHandler(ByVal transaction As ServiceQuote, ByVal e As BreakpointCancelEventArgs)

        ''' <summary>
        ''' Event raised before service quote is processed. Can be used to change values and display
        ''' validation messages.
        ''' </summary>
        ''' <param name="transaction">Service quote being processed.</param>
        ''' <param name="e">Event args.</param>
        <BreakpointEventCategory("ServiceQuote")>
        Public Event BeforeServiceQuoteProcess As BeforeServiceQuoteProcessEventHandler
        ''' <summary>
        ''' Same shared-args rule as the save hook: the last handler to touch e decides what the
        ''' caller reads.
        ''' </summary>
        Public Sub OnBeforeServiceQuoteProcess(ByVal transaction As ServiceQuote, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeServiceQuoteProcess(transaction, e)
        End Sub


        Public Delegate Sub AfterServiceQuoteProcessEventHandler(ByVal transaction As ServiceQuote, ByVal e As BreakpointEventArgs)

        ''' <summary>
        ''' Event raised after service quote processed. Values shouldn't be changed at this point since
        ''' the object is no longer dirty and thus won't be committed to the database.
        ''' </summary>
        ''' <param name="transaction">Service quote that is processed.</param>
        ''' <param name="e">Event args.</param>
        <BreakpointEventCategory("ServiceQuote")>
        Public Event AfterServiceQuoteProcess As AfterServiceQuoteProcessEventHandler
        Public Sub OnAfterServiceQuoteProcess(ByVal transaction As ServiceQuote, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterServiceQuoteProcess(transaction, e)
        End Sub


        Public Delegate Sub ServiceQuoteServiceRequestChangedEventHandler(ByVal transaction As ServiceQuote, ByVal e As BreakpointEventArgs)

        ''' <summary>
        ''' Event raised after service request on service quote has changed.
        ''' </summary>
        ''' <param name="transaction">Transaction which has its service request changed.</param>
        ''' <param name="e">Event args.</param>
        <BreakpointEventCategory("ServiceQuote")>
        Public Event ServiceQuoteServiceRequestChanged As ServiceQuoteServiceRequestChangedEventHandler
        ''' <summary>
        ''' Raised after the request has already changed, so handlers see the new request on the
        ''' transaction.
        ''' </summary>
        Public Sub OnServiceQuoteServiceRequestChanged(ByVal transaction As ServiceQuote, ByVal e As BreakpointEventArgs)
            RaiseEvent ServiceQuoteServiceRequestChanged(transaction, e)
        End Sub

        Public Delegate Sub ServiceQuoteCustomerChangedEventHandler(ByVal transaction As ServiceQuote, ByVal e As BreakpointEventArgs)

        ''' <summary>
        ''' Event raised after customer on service quote has changed.
        ''' </summary>
        ''' <param name="transaction">Transaction which has its customer changed.</param>
        ''' <param name="e">Event args.</param>
        <BreakpointEventCategory("ServiceQuote")>
        Public Event ServiceQuoteCustomerChanged As ServiceQuoteCustomerChangedEventHandler
        ''' <summary>
        ''' Raised after the customer has already changed, so handlers see the new customer on the
        ''' transaction.
        ''' </summary>
        Public Sub OnServiceQuoteCustomerChanged(ByVal transaction As ServiceQuote, ByVal e As BreakpointEventArgs)
            RaiseEvent ServiceQuoteCustomerChanged(transaction, e)
        End Sub


        Public Delegate Sub ServiceQuoteCustomRibbonButtonRegisterEventHandler(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)

        ''' <summary>
        ''' Event raised to register custom ribbonbar buttons in the service quote view.
        ''' </summary>
        <BreakpointEventCategory("ServiceQuote")>
        Public Event ServiceQuoteCustomRibbonButtonRegister As ServiceQuoteCustomRibbonButtonRegisterEventHandler
        ''' <summary>
        ''' Unlike the other quote events, this passes an untyped sender rather than a ServiceQuote,
        ''' so handlers cannot assume a transaction is available when registering buttons.
        ''' </summary>
        Public Sub OnServiceQuoteCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent ServiceQuoteCustomRibbonButtonRegister(sender, e)
        End Sub

        Public Delegate Sub ServiceQuoteCustomRibbonButtonClickEventHandler(ByVal transaction As ServiceQuote, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)

        ''' <summary>
        ''' Event raised when a custom ribbonbar button is clicked
        ''' </summary>
        ''' <remarks>It will be raised only when a custom ribbonbar button is clicked on service quote view</remarks>
        <BreakpointEventCategory("ServiceQuote")>
        Public Event ServiceQuoteCustomRibbonButtonClick As ServiceQuoteCustomRibbonButtonClickEventHandler
        ''' <summary>
        ''' One event serves every custom button registered through
        ''' ServiceQuoteCustomRibbonButtonRegister, so handlers for different buttons all receive
        ''' it.
        ''' </summary>
        Public Sub OnServiceQuoteCustomRibbonButtonClick(ByVal transaction As ServiceQuote, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent ServiceQuoteCustomRibbonButtonClick(transaction, e)
        End Sub

        Public Delegate Sub ServiceQuoteCellValueChangedEventHandler(ByVal transaction As ServiceQuote, ByVal e As BreakpointCellValueChangedEventArgs(Of ServiceQuoteLine))

        ''' <summary>
        ''' Event raised after any service quote line field has changed. Allows transactions layout customisation manually based on the value from changed field.
        ''' </summary>
        ''' <param name="transaction">Service quote being edited.</param>
        ''' <param name="e">Event args.</param>
        <BreakpointEventCategory("ServiceQuote")>
        Public Event ServiceQuoteCellValueChanged As ServiceQuoteCellValueChangedEventHandler
        ''' <summary>
        ''' Raised for every line field change, so handlers run repeatedly while a user edits and
        ''' should stay cheap.
        ''' </summary>
        Public Sub OnServiceQuoteCellValueChanged(ByVal transaction As ServiceQuote, ByVal e As BreakpointCellValueChangedEventArgs(Of ServiceQuoteLine))
            RaiseEvent ServiceQuoteCellValueChanged(transaction, e)
        End Sub

        Public Delegate Sub ServiceQuoteDisableCustomCellRepositoryEventHandler(ByVal transaction As ServiceQuote, ByVal e As BreakpointCellRepositoryEventArgs(Of ServiceQuoteLine))

        ''' <summary>
        ''' Event raised before Repository Item retrieval for Column. Allows customising the editor type defined for the column by overriding repository item
        ''' </summary>
        ''' <param name="transaction">service quote currently in view</param>
        ''' <param name="e">has Column, dataType and cell value as properties apart from others</param>
        ''' <remarks>Repository Item should only be set/overridden when the existing repository should not be used in the view and new repository should be used</remarks>
        <BreakpointEventCategory("ServiceQuote")>
        Public Event ServiceQuoteDisableCustomCellRepository As ServiceQuoteDisableCustomCellRepositoryEventHandler
        ''' <summary>
        ''' Handlers share one args instance. If several set a repository item, the one that runs
        ''' last takes effect.
        ''' </summary>
        Public Sub OnServiceQuoteDisableCustomCellRepository(ByVal transaction As ServiceQuote, ByVal e As BreakpointCellRepositoryEventArgs(Of ServiceQuoteLine))
            RaiseEvent ServiceQuoteDisableCustomCellRepository(transaction, e)
        End Sub

#End Region


#End Region

    End Class

End Namespace
