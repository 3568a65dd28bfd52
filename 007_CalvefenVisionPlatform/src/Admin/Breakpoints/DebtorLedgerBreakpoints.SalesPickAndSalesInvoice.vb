' Exposes Sales Pick and Sales Invoice hook points as public events, each paired with a delegate
' type and a public On method that does nothing but raise it. Transaction forms call the On
' methods at fixed moments, passing the transaction object and an args instance. Subscribed
' handlers run synchronously, in subscription order, before the On method returns. The caller can
' then read back anything handlers changed on the shared args object. With no handlers subscribed,
' an On method has no effect.
Namespace Admin.Breakpoints

  Partial Public Class DebtorLedgerBreakpoints
    Inherits BreakpointModuleBase

#Region "Sales Pick"

    ''' <summary>
    ''' Forwards the cell change to every subscriber with the same SalesPick and args objects.
    ''' Because RaiseEvent is synchronous, the caller sees any edits handlers made to e as soon as
    ''' this returns.
    ''' </summary>
    Public Sub OnSalesPickCellValueChanged(transaction As Debtors.Transaction.SalesPick,
                                                  e As BreakpointCellValueChangedEventArgs(Of Debtors.Transaction.SalesPickLine))
      RaiseEvent SalesPickCellValueChanged(transaction, e)
    End Sub

    ''' <summary>
    ''' Occurs when the transaction form needs to determine whether the Sales Pick cell repository
    ''' should be enabled/disabled.
    ''' </summary>
    <BreakpointEventCategory("SalesPick")>
    Public Event SalesPickDisableCustomCellRepository As SalesPickDisableCustomCellRepositoryEventHandler
    ''' <summary>
    ''' Uses the same SalesPickLine-typed repository args as SalesPickUseCustomCellRepository, so
    ''' one handler can drive both the enabling decision and the repository choice from the same
    ''' kind of data.
    ''' </summary>
    Public Delegate Sub SalesPickDisableCustomCellRepositoryEventHandler(transaction As Debtors.Transaction.SalesPick, e As BreakpointCellRepositoryEventArgs(Of Debtors.Transaction.SalesPickLine))

    ''' <summary>
    ''' Returns nothing itself, so whatever the form needs from handlers must come back through e
    ''' once the raise completes.
    ''' </summary>
    Public Sub OnSalesPickDisableCustomCellRepository(transaction As Debtors.Transaction.SalesPick,
                                                  e As BreakpointCellRepositoryEventArgs(Of Debtors.Transaction.SalesPickLine))
      RaiseEvent SalesPickDisableCustomCellRepository(transaction, e)
    End Sub

    ''' <summary>
    ''' Occurs when the transaction form registers the cell repository, this determines whether a
    ''' custom cell repository is used as opposed to the default text and edit.
    ''' </summary>
    <BreakpointEventCategory("SalesPick")>
    Public Event SalesPickUseCustomCellRepository As SalesPickUseCustomCellRepositoryEventHandler
    ''' <summary>
    ''' The delegate fixes the handler signature. A subscriber must accept exactly a SalesPick and a
    ''' BreakpointCellRepositoryEventArgs of SalesPickLine.
    ''' </summary>
    Public Delegate Sub SalesPickUseCustomCellRepositoryEventHandler(transaction As Debtors.Transaction.SalesPick, e As BreakpointCellRepositoryEventArgs(Of Debtors.Transaction.SalesPickLine))

    ''' <summary>
    ''' Each subscribed handler sees the args left by the previous one. If several handlers set the
    ''' same value on e, the last to run decides.
    ''' </summary>
    Public Sub OnSalesPickUseCustomCellRepository(transaction As Debtors.Transaction.SalesPick,
                                                  e As BreakpointCellRepositoryEventArgs(Of Debtors.Transaction.SalesPickLine))
      RaiseEvent SalesPickUseCustomCellRepository(transaction, e)
    End Sub

    ''' <summary>
    ''' Occurs when the transaction form needs to display the custom cell form on a button click.
    ''' </summary>
    <BreakpointEventCategory("SalesPick")>
    Public Event SalesPickUseCustomRepositoryButtonClick As SalesPickUseCustomRepositoryButtonClickEventHandler
    ''' <summary>
    ''' Takes a click-specific args type, BreakpointCellRepositoryClickEventArgs, rather than the
    ''' repository args used by the two events above.
    ''' </summary>
    Public Delegate Sub SalesPickUseCustomRepositoryButtonClickEventHandler(transaction As Debtors.Transaction.SalesPick, e As BreakpointCellRepositoryClickEventArgs(Of Debtors.Transaction.SalesPickLine))

    ''' <summary>
    ''' Raised once per call, with no filtering or state kept between clicks in this class.
    ''' </summary>
    Public Sub OnSalesPickUseCustomRepositoryButtonClick(transaction As Debtors.Transaction.SalesPick,
                                                  e As BreakpointCellRepositoryClickEventArgs(Of Debtors.Transaction.SalesPickLine))
      RaiseEvent SalesPickUseCustomRepositoryButtonClick(transaction, e)
    End Sub
    <BreakpointEventCategory("SalesPick")>
    Public Event AfterSalesPickOpen As AfterSalesPickOpenEventHandler
    ''' <summary>
    ''' Unlike the cell events, the open event carries no line type, only the SalesPick and a
    ''' BreakpointOpenEventArgs.
    ''' </summary>
    Public Delegate Sub AfterSalesPickOpenEventHandler(transaction As Debtors.Transaction.SalesPick, e As BreakpointOpenEventArgs)

    Public Sub OnAfterSalesPickOpen(transaction As Debtors.Transaction.SalesPick,
                                           e As BreakpointOpenEventArgs)
      RaiseEvent AfterSalesPickOpen(transaction, e)
    End Sub

#End Region

#Region "Sales Invoice"

    ''' <summary>
    ''' Each invoice event below follows one pattern: a category-tagged event, its delegate, and an
    ''' On method that raises it with its arguments passed through unchanged.
    ''' </summary>
    <BreakpointEventCategory("SalesInvoice")>
    Public Event AfterSalesInvoiceNew As AfterSalesInvoiceNewEventHandler
    Public Delegate Sub AfterSalesInvoiceNewEventHandler(transaction As Debtors.Transaction.SalesInvoice, e As BreakpointEventArgs)

    ''' <summary>
    ''' Takes BreakpointEventArgs rather than BreakpointCancelEventArgs, the type used by the Before
    ''' events further down.
    ''' </summary>
    Public Sub OnAfterSalesInvoiceNew(transaction As Debtors.Transaction.SalesInvoice,
                                           e As BreakpointEventArgs)
      RaiseEvent AfterSalesInvoiceNew(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesInvoice")>
    Public Event AfterSalesInvoiceLoaded As AfterSalesInvoiceLoadedEventHandler
    Public Delegate Sub AfterSalesInvoiceLoadedEventHandler(transaction As Debtors.Transaction.SalesInvoice, e As BreakpointEventArgs)

    ''' <summary>
    ''' Handlers receive the same SalesInvoice instance the caller holds, so changes they make to it
    ''' are visible to the caller afterwards.
    ''' </summary>
    Public Sub OnAfterSalesInvoiceLoaded(transaction As Debtors.Transaction.SalesInvoice,
                                           e As BreakpointEventArgs)
      RaiseEvent AfterSalesInvoiceLoaded(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesInvoice")>
    Public Event SalesInvoiceCustomerChanged As SalesInvoiceCustomerChangedEventHandler
    Public Delegate Sub SalesInvoiceCustomerChangedEventHandler(transaction As Debtors.Transaction.SalesInvoice, e As BreakpointEventArgs)

    ''' <summary>
    ''' Shares the exact signature of the After events. Only the event it raises tells a subscriber
    ''' the customer changed.
    ''' </summary>
    Public Sub OnSalesInvoiceCustomerChanged(transaction As Debtors.Transaction.SalesInvoice,
                                           e As BreakpointEventArgs)
      RaiseEvent SalesInvoiceCustomerChanged(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesInvoice")>
    Public Event BeforeSalesInvoiceSave As BeforeSalesInvoiceSaveEventHandler
    ''' <summary>
    ''' The Before events take BreakpointCancelEventArgs. The args object is the only thing the
    ''' caller can read back from handlers after the raise.
    ''' </summary>
    Public Delegate Sub BeforeSalesInvoiceSaveEventHandler(transaction As Debtors.Transaction.SalesInvoice, e As BreakpointCancelEventArgs)

    Public Sub OnBeforeSalesInvoiceSave(transaction As Debtors.Transaction.SalesInvoice,
                                           e As BreakpointCancelEventArgs)
      ' Handlers finish before this returns, so the caller can check e before carrying on with the
      ' save.
      RaiseEvent BeforeSalesInvoiceSave(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesInvoice")>
    Public Event AfterSalesInvoiceSave As AfterSalesInvoiceSaveEventHandler
    Public Delegate Sub AfterSalesInvoiceSaveEventHandler(transaction As Debtors.Transaction.SalesInvoice, e As BreakpointEventArgs)

    Public Sub OnAfterSalesInvoiceSave(transaction As Debtors.Transaction.SalesInvoice,
                                           e As BreakpointEventArgs)
      RaiseEvent AfterSalesInvoiceSave(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesInvoice")>
    Public Event BeforeSalesInvoiceProcess As BeforeSalesInvoiceProcessEventHandler
    ''' <summary>
    ''' Uses the same cancel args type as BeforeSalesInvoiceSave, giving processing the same
    ''' read-back point before it continues.
    ''' </summary>
    Public Delegate Sub BeforeSalesInvoiceProcessEventHandler(transaction As Debtors.Transaction.SalesInvoice, e As BreakpointCancelEventArgs)

    Public Sub OnBeforeSalesInvoiceProcess(transaction As Debtors.Transaction.SalesInvoice,
                                           e As BreakpointCancelEventArgs)
      RaiseEvent BeforeSalesInvoiceProcess(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesInvoice")>
    Public Event AfterSalesInvoiceProcess As AfterSalesInvoiceProcessEventHandler
    Public Delegate Sub AfterSalesInvoiceProcessEventHandler(transaction As Debtors.Transaction.SalesInvoice, e As BreakpointEventArgs)

    Public Sub OnAfterSalesInvoiceProcess(transaction As Debtors.Transaction.SalesInvoice,
                                           e As BreakpointEventArgs)
      ' Raised with plain BreakpointEventArgs, matching the other After events.
      RaiseEvent AfterSalesInvoiceProcess(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesInvoice")>
    Public Event BeforeSalesInvoicePayAndProcess As BeforeSalesInvoicePayAndProcessEventHandler
    Public Delegate Sub BeforeSalesInvoicePayAndProcessEventHandler(transaction As Debtors.Transaction.SalesInvoice, e As BreakpointCancelEventArgs)

    Public Sub OnBeforeSalesInvoicePayAndProcess(transaction As Debtors.Transaction.SalesInvoice,
                                           e As BreakpointCancelEventArgs)
      ' Kept separate from BeforeSalesInvoiceProcess, so a handler subscribed to one is not run
      ' when the other is raised.
      RaiseEvent BeforeSalesInvoicePayAndProcess(transaction, e)
    End Sub

    <BreakpointEventCategory("SalesInvoice")>
    Public Event SalesInvoiceCustomRibbonButtonRegister As SalesInvoiceCustomRibbonButtonRegisterEventHandler

    ''' <summary>
    ''' Unlike every other method here, this takes a plain Object sender instead of a transaction,
    ''' and it passes that sender through unchanged.
    ''' </summary>
    Public Sub OnSalesInvoiceCustomRibbonButtonRegister(sender As Object,
                                                        e As BreakpointCustomRibbonButtonRegisterEventArgs)

      ' Handlers receive the BreakpointCustomRibbonButtonRegisterEventArgs instance given by the
      ' caller, so anything they add to it is visible to the caller afterwards.
      RaiseEvent SalesInvoiceCustomRibbonButtonRegister(sender, e)

    End Sub

#End Region

  End Class

End Namespace
