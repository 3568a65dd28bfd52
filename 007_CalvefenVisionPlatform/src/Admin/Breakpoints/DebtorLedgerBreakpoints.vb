' Keeps one shared object that exposes debtor-ledger breakpoint events for customers, customer
' enquiries and periodic bills. Other code gets it through GetBreakpoint and attaches handlers to
' its events. Ledger code then calls the matching On method at each point, which raises the event
' with the record and args it was handed. Every On method is a bare RaiseEvent, so handlers run
' synchronously in the order they were attached. Nothing happens when no handler is attached, and
' an exception from a handler reaches the On caller and skips any later handlers.
Namespace Admin.Breakpoints
    Partial Public Class DebtorLedgerBreakpoints
        Inherits BreakpointModuleBase

        ''' <summary>
        ''' The private constructor leaves GetBreakpoint as the only way for outside code to obtain
        ''' an instance.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Starts as Nothing and is filled by the first GetBreakpoint call, so every later caller
        ''' shares one object and the handlers attached through it.
        ''' </summary>
        Shared instance As DebtorLedgerBreakpoints = Nothing


        Public Shared Function GetBreakpoint() As DebtorLedgerBreakpoints

            ' Lazy creation: the first call builds the object, and later calls skip this because
            ' instance is no longer Nothing.
            If instance Is Nothing Then instance = New DebtorLedgerBreakpoints

            Return instance

        End Function



        Public Overrides ReadOnly Property ModuleName() As String
            Get
                ' The fixed module name this breakpoint set reports through the base class
                ' property.
                Return "Debtors"
            End Get
        End Property


        ''' <summary>
        ''' The category attribute groups this event with the other Customer events; this class uses
        ''' the categories Customer, CustomerEnquiry and PeriodicBill.
        ''' </summary>
        <BreakpointEventCategory("Customer")>
        Public Event AfterCustomerNew As AfterCustomerNewEventHandler ' {Customer}, params: {Customer}, {Breakpoint Event args}

        Public Sub OnAfterCustomerNew(ByVal customer As Calvefen.Vision.Platform.Debtors.Customer, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterCustomerNew(customer, e)
        End Sub

        <BreakpointEventCategory("Customer")>
        Public Event AfterCustomerLoaded As AfterCustomerLoadedEventHandler ' {Customer}, params: {Customer}, {Breakpoint Event args}

        Public Sub OnAfterCustomerLoaded(ByVal customer As Calvefen.Vision.Platform.Debtors.Customer, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterCustomerLoaded(customer, e)
        End Sub


        <BreakpointEventCategory("Customer")>
        Public Event BeforeCustomerSave As BeforeCustomerSaveEventHandler ' {Customer}, params: {Customer}, {Breakpoint Event args}

        ''' <summary>
        ''' Handlers receive the same args object the caller passed in, so the caller reads any
        ''' changes a handler makes to it once this returns.
        ''' </summary>
        Public Sub OnBeforeCustomerSave(ByVal customer As Calvefen.Vision.Platform.Debtors.Customer, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforeCustomerSave(customer, e)
        End Sub


        <BreakpointEventCategory("Customer")>
        Public Event AfterCustomerSave As AfterCustomerSaveEventHandler ' {Customer}, params: {Customer}, {Breakpoint Event args}

        Public Sub OnAfterCustomerSave(ByVal customer As Calvefen.Vision.Platform.Debtors.Customer, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterCustomerSave(customer, e)
        End Sub

        <BreakpointEventCategory("Customer")>
        Public Event CustomerCustomRibbonButtonRegister As CustomerCustomRibbonButtonRegisterEventHandler

        ''' <summary>
        ''' Unlike the other Customer events, this one carries an untyped sender rather than a
        ''' Customer record.
        ''' </summary>
        Public Sub OnCustomerCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent CustomerCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("Customer")>
        Public Event CustomerCustomRibbonButtonClick As CustomerCustomRibbonButtonClickEventHandler

        Public Sub OnCustomerCustomRibbonButtonClick(ByVal customer As Calvefen.Vision.Platform.Debtors.Customer, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent CustomerCustomRibbonButtonClick(customer, e)
        End Sub

        <BreakpointEventCategory("CustomerEnquiry")>
        Public Event CustomerEnquiryCustomRibbonButtonRegister As CustomerEnquiryCustomRibbonButtonRegisterEventHandler

        Public Sub OnCustomerEnquiryCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
            RaiseEvent CustomerEnquiryCustomRibbonButtonRegister(sender, e)
        End Sub

        <BreakpointEventCategory("CustomerEnquiry")>
        Public Event CustomerEnquiryCustomRibbonButtonClick As CustomerEnquiryCustomRibbonButtonClickEventHandler

        ''' <summary>
        ''' This takes the enquiry Customer type, a different class from the Debtors Customer used
        ''' by the Customer events above.
        ''' </summary>
        Public Sub OnCustomerEnquiryCustomRibbonButtonClick(ByVal customer As Calvefen.Vision.Platform.Debtors.Enquiry.Customer, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
            RaiseEvent CustomerEnquiryCustomRibbonButtonClick(customer, e)
        End Sub


        <BreakpointEventCategory("PeriodicBill")>
        Public Event AfterPeriodicBillNew As AfterPeriodicBillNewEventHandler
        ''' <summary>
        ''' Handler signature for this event: the periodic bill plus the common breakpoint args.
        ''' </summary>
        Public Delegate Sub AfterPeriodicBillNewEventHandler(bill As Calvefen.Vision.Platform.Debtors.Transaction.PeriodicBill, e As BreakpointEventArgs)

        Public Sub OnAfterPeriodicBillNew(ByVal bill As Calvefen.Vision.Platform.Debtors.Transaction.PeriodicBill, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterPeriodicBillNew(bill, e)
        End Sub

        <BreakpointEventCategory("PeriodicBill")>
        Public Event AfterPeriodicBillLoaded As AfterPeriodicBillLoadedEventHandler
        Public Delegate Sub AfterPeriodicBillLoadedEventHandler(bill As Calvefen.Vision.Platform.Debtors.Transaction.PeriodicBill, e As BreakpointEventArgs)

        Public Sub OnAfterPeriodicBillLoaded(ByVal bill As Calvefen.Vision.Platform.Debtors.Transaction.PeriodicBill, ByVal e As BreakpointEventArgs)
            RaiseEvent AfterPeriodicBillLoaded(bill, e)
        End Sub


        <BreakpointEventCategory("PeriodicBill")>
        Public Event BeforePeriodicBillSave As BeforePeriodicBillSaveEventHandler
        Public Delegate Sub BeforePeriodicBillSaveEventHandler(bill As Calvefen.Vision.Platform.Debtors.Transaction.PeriodicBill, e As BreakpointCancelEventArgs)

        ''' <summary>
        ''' As with the customer save, the caller passes a cancel-args object and sees whatever the
        ''' handlers set on it after this returns.
        ''' </summary>
        Public Sub OnBeforePeriodicBillSave(ByVal bill As Calvefen.Vision.Platform.Debtors.Transaction.PeriodicBill, ByVal e As BreakpointCancelEventArgs)
            RaiseEvent BeforePeriodicBillSave(bill, e)
        End Sub

    End Class
End Namespace
