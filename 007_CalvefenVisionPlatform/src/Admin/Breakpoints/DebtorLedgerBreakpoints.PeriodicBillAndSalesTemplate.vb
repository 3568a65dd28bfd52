' Declares the extension events that a breakpoint module exposes for periodic bills and sales
' templates. Each event has a public On method that simply calls RaiseEvent, so whoever calls
' these methods decides when and in what order the events fire. Each event carries a
' BreakpointEventCategory attribute whose string, PeriodicBill or SalesTemplate, groups it with
' its neighbours. The class keeps no state of its own in this part, so calls can come in any
' order.
Imports Calvefen.Vision.Platform.Debtors.Transaction

Namespace Admin.Breakpoints

    Partial Public Class DebtorLedgerBreakpoints
        Inherits BreakpointModuleBase

        ''' <summary>
        ''' As with every On method in this file, when no handler is attached RaiseEvent does
        ''' nothing and returns. Otherwise each attached handler runs in turn before the call comes
        ''' back.
        ''' </summary>
        <BreakpointEventCategory("PeriodicBill")>
        Public Event AfterPeriodicBillSave As AfterPeriodicBillSaveEventHandler
        Public Delegate Sub AfterPeriodicBillSaveEventHandler(bill As PeriodicBill, e As BreakpointEventArgs)
        Public Sub OnAfterPeriodicBillSave(bill As PeriodicBill, e As BreakpointEventArgs)
            RaiseEvent AfterPeriodicBillSave(bill, e)
        End Sub

        ''' <summary>
        ''' The bill is handed to handlers as is. Whatever customer change prompted the call is not
        ''' in the arguments, so handlers must read it from the bill itself.
        ''' </summary>
        <BreakpointEventCategory("PeriodicBill")>
        Public Event PeriodicBillCustomerChanged As PeriodicBillCustomerChangedEventHandler
        Public Delegate Sub PeriodicBillCustomerChangedEventHandler(bill As PeriodicBill, e As BreakpointEventArgs)
        Public Sub OnPeriodicBillCustomerChanged(bill As PeriodicBill, e As BreakpointEventArgs)
            RaiseEvent PeriodicBillCustomerChanged(bill, e)
        End Sub

        <BreakpointEventCategory("PeriodicBill")>
        Public Event PeriodicBillCustomRibbonButtonRegister As PeriodicBillCustomRibbonButtonRegisterEventHandler
        ''' <summary>
        ''' Unlike the other periodic bill events, this one passes a plain Object sender instead of
        ''' a PeriodicBill. A handler therefore cannot assume it receives a bill here.
        ''' </summary>
        Public Sub OnPeriodicBillCustomRibbonButtonRegister(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent PeriodicBillCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("PeriodicBill")>
        Public Event PeriodicBillCustomRibbonButtonClick As PeriodicBillCustomRibbonButtonClickEventHandler
        Public Delegate Sub PeriodicBillCustomRibbonButtonClickEventHandler(transaction As PeriodicBill, e As BreakpointCustomRibbonButtonClickEventArgs)
        ''' <summary>
        ''' The click event takes its own argument type, separate from the register event above, and
        ''' it does receive the PeriodicBill itself.
        ''' </summary>
        Public Sub OnPeriodicBillCustomRibbonButtonClick(transaction As PeriodicBill, e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent PeriodicBillCustomRibbonButtonClick(transaction, e)
        End Sub

        <BreakpointEventCategory("PeriodicBill")>
        Public Event PeriodicBillCellValueChanged As PeriodicBillCellValueChangedEventHandler
        Public Delegate Sub PeriodicBillCellValueChangedEventHandler(transaction As PeriodicBill, e As BreakpointSalesCellValueChangedEventArgs(Of PeriodicBillLine))
        ''' <summary>
        ''' The change arguments are generic over PeriodicBillLine, which ties the event to the
        ''' bill's line type rather than to the bill as a whole.
        ''' </summary>
        Public Sub OnPeriodicBillCellValueChanged(transaction As PeriodicBill, e As BreakpointSalesCellValueChangedEventArgs(Of PeriodicBillLine))
            RaiseEvent PeriodicBillCellValueChanged(transaction, e)
        End Sub

        <BreakpointEventCategory("PeriodicBill")>
        Public Event PeriodicBillDisableCustomCellRepository As PeriodicBillDisableCustomCellRepositoryEventHandler
        Public Delegate Sub PeriodicBillDisableCustomCellRepositoryEventHandler(transaction As PeriodicBill, e As BreakpointCellRepositoryEventArgs(Of PeriodicBillLine))
        ''' <summary>
        ''' The disable and use events share one argument type, so a single handler signature fits
        ''' both. Which of the two fires depends only on which On method the caller invokes.
        ''' </summary>
        Public Sub OnPeriodicBillDisableCustomCellRepository(transaction As PeriodicBill, e As BreakpointCellRepositoryEventArgs(Of PeriodicBillLine))
            RaiseEvent PeriodicBillDisableCustomCellRepository(transaction, e)
        End Sub

        <BreakpointEventCategory("PeriodicBill")>
        Public Event PeriodicBillUseCustomCellRepository As PeriodicBillUseCustomCellRepositoryEventHandler
        Public Delegate Sub PeriodicBillUseCustomCellRepositoryEventHandler(transaction As PeriodicBill, e As BreakpointCellRepositoryEventArgs(Of PeriodicBillLine))
        Public Sub OnPeriodicBillUseCustomCellRepository(transaction As PeriodicBill, e As BreakpointCellRepositoryEventArgs(Of PeriodicBillLine))
            RaiseEvent PeriodicBillUseCustomCellRepository(transaction, e)
        End Sub

        <BreakpointEventCategory("PeriodicBill")>
        Public Event PeriodicBillUseCustomRepositoryButtonClick As PeriodicBillUseCustomRepositoryButtonClickEventHandler
        Public Delegate Sub PeriodicBillUseCustomRepositoryButtonClickEventHandler(transaction As PeriodicBill, e As BreakpointCellRepositoryClickEventArgs(Of PeriodicBillLine))
        ''' <summary>
        ''' The repository button click uses a separate click argument type, still generic over
        ''' PeriodicBillLine.
        ''' </summary>
        Public Sub OnPeriodicBillUseCustomRepositoryButtonClick(transaction As PeriodicBill, e As BreakpointCellRepositoryClickEventArgs(Of PeriodicBillLine))
            RaiseEvent PeriodicBillUseCustomRepositoryButtonClick(transaction, e)
        End Sub

        <BreakpointEventCategory("SalesTemplate")>
        Public Event AfterSalesTemplateNew As AfterSalesTemplateNewEventHandler
        ''' <summary>
        ''' The sales template events take the template as Debtors.SalesTemplate, and four of the
        ''' five pass only BreakpointEventArgs.
        ''' </summary>
        Public Sub OnAfterSalesTemplateNew(template As Debtors.SalesTemplate, e As BreakpointEventArgs)
            RaiseEvent AfterSalesTemplateNew(template, e)
        End Sub

        <BreakpointEventCategory("SalesTemplate")>
        Public Event AfterSalesTemplateLoaded As AfterSalesTemplateLoadedEventHandler
        Public Sub OnAfterSalesTemplateLoaded(template As Debtors.SalesTemplate, e As BreakpointEventArgs)
            RaiseEvent AfterSalesTemplateLoaded(template, e)
        End Sub

        ''' <summary>
        ''' This is the only event in the file that receives BreakpointCancelEventArgs. Its handlers
        ''' run before the save, so a caller that wants to honour a cancel has to check e after this
        ''' method returns and before saving.
        ''' </summary>
        <BreakpointEventCategory("SalesTemplate")>
        Public Event BeforeSalesTemplateSave As BeforeSalesTemplateSaveEventHandler
        Public Sub OnBeforeSalesTemplateSave(template As Debtors.SalesTemplate, e As BreakpointCancelEventArgs)
            RaiseEvent BeforeSalesTemplateSave(template, e)
        End Sub

        <BreakpointEventCategory("SalesTemplate")>
        Public Event AfterSalesTemplateSave As AfterSalesTemplateSaveEventHandler
        ''' <summary>
        ''' This event is the after-save counterpart to BeforeSalesTemplateSave. It cannot cancel
        ''' anything because its arguments are plain BreakpointEventArgs.
        ''' </summary>
        Public Sub OnAfterSalesTemplateSave(template As Debtors.SalesTemplate, e As BreakpointEventArgs)
            RaiseEvent AfterSalesTemplateSave(template, e)
        End Sub

        <BreakpointEventCategory("SalesTemplate")>
        Public Event SalesTemplateCustomerChanged As SalesTemplateCustomerChangedEventHandler
        ''' <summary>
        ''' This mirrors OnPeriodicBillCustomerChanged, but it raises a separate event, so handlers
        ''' for one kind of document never see changes on the other.
        ''' </summary>
        Public Sub OnSalesTemplateCustomerChanged(template As Debtors.SalesTemplate, e As BreakpointEventArgs)
            RaiseEvent SalesTemplateCustomerChanged(template, e)
        End Sub
    End Class
End Namespace
