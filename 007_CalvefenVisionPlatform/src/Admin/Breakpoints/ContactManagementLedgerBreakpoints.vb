' A single shared object lets contact-management code announce points in the life of a
' transaction, and other code can hook those points by subscribing to events. Each transaction
' kind (remark, email, phone call, task, case file, lead, opportunity) has the same six events:
' after new, after loaded, before save, after save, custom ribbon button register and custom
' ribbon button click. Campaign enquiries have only the two ribbon events. Every event is paired
' with a public On method that raises it, so the owner of the transaction calls the On method and
' the singleton forwards the call to all subscribers. Subscribers and raisers must use the
' instance from GetBreakpoint; otherwise a handler added to one object is never reached by a raise
' on another.
Imports Calvefen.Vision.Platform.ContactManagement.Transaction
Imports Calvefen.Vision.Platform.ContactManagement

Namespace Admin.Breakpoints
''' <summary>
''' Inheriting BreakpointModuleBase means this class must supply ModuleName. Every handler list
''' lives on the one shared instance, so subscriptions last for as long as that instance does.
''' </summary>
Public Class ContactManagementLedgerBreakpoints
    Inherits BreakpointModuleBase

#Region " Breakpoint Registration "

    'Singleton - use the object's shared instance
    Private Shared instance As ContactManagementLedgerBreakpoints = Nothing
    ''' <summary>
    ''' Making the constructor private means that code outside the class cannot use New, so
    ''' GetBreakpoint is the only way to get an instance.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the same instance on every call after the first, so an event raised by one caller
    ''' reaches the handlers that any other caller attached.
    ''' </summary>
    Public Shared Function GetBreakpoint() As ContactManagementLedgerBreakpoints
        ' The instance is created lazily on the first request. Later calls find the field already
        ' set and skip straight to the return.
        If instance Is Nothing Then
            instance = New ContactManagementLedgerBreakpoints
        End If
        Return instance
    End Function

    Public Overrides ReadOnly Property ModuleName() As String
        Get
            ' A fixed literal, identical on every call, which this module supplies as its override
            ' of the base class's ModuleName.
            Return "ContactManagement"
        End Get
    End Property

#End Region

#Region "Breakpoint Events"

#Region "Remark Transaction Event Handlers"

    ''' <summary>
    ''' Events in a region share the category string, which matches the transaction kind of their
    ''' first parameter. Keep new events for a kind under the same string so they group with their
    ''' siblings.
    ''' </summary>
    <BreakpointEventCategory("Remark")> _
    Public Event AfterRemarkNew(ByVal transaction As Remark, ByVal e As BreakpointEventArgs)
    ''' <summary>
    ''' RaiseEvent runs the subscribed handlers one after another on the calling thread, and the
    ''' call returns only after all of them finish. If nothing is subscribed it does nothing. An
    ''' exception in a handler reaches the caller, and the handlers after it do not run.
    ''' </summary>
    Public Sub OnAfterRemarkNew(ByVal transaction As Remark, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterRemarkNew(transaction, e)
    End Sub

    ''' <summary>
    ''' Raised with a transaction that was read from storage, as distinct from AfterRemarkNew, which
    ''' carries a newly created one.
    ''' </summary>
    <BreakpointEventCategory("Remark")> _
    Public Event AfterRemarkLoaded(ByVal transaction As Remark, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterRemarkLoaded(ByVal transaction As Remark, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterRemarkLoaded(transaction, e)
    End Sub

    ''' <summary>
    ''' Unlike the after events, the before-save event carries BreakpointCancelEventArgs. All
    ''' handlers receive the same e argument, which is then handed back to the caller of
    ''' OnBeforeRemarkSave.
    ''' </summary>
    <BreakpointEventCategory("Remark")> _
    Public Event BeforeRemarkSave(ByVal transaction As Remark, ByVal e As BreakpointCancelEventArgs)
    Public Sub OnBeforeRemarkSave(ByVal transaction As Remark, ByVal e As BreakpointCancelEventArgs)
        RaiseEvent BeforeRemarkSave(transaction, e)
    End Sub

    ''' <summary>
    ''' Pairs with BeforeRemarkSave. The after-save event uses plain BreakpointEventArgs, so it has
    ''' no cancel-style argument.
    ''' </summary>
    <BreakpointEventCategory("Remark")> _
    Public Event AfterRemarkSave(ByVal transaction As Remark, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterRemarkSave(ByVal transaction As Remark, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterRemarkSave(transaction, e)
    End Sub

    ''' <summary>
    ''' The register events pass an Object sender instead of a typed transaction, so a handler here
    ''' has no Remark to work with, only the sender and the registration arguments.
    ''' </summary>
    <BreakpointEventCategory("Remark")> _
    Public Event RemarkCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Sub OnRemarkCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
        RaiseEvent RemarkCustomRibbonButtonRegister(sender, e)
    End Sub

    ''' <summary>
    ''' The click event goes back to a typed Remark, which gives the handler the transaction the
    ''' button acts on, together with the click arguments.
    ''' </summary>
    <BreakpointEventCategory("Remark")> _
    Public Event RemarkCustomRibbonButtonClick(ByVal transaction As Remark, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Sub OnRemarkCustomRibbonButtonClick(ByVal transaction As Remark, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
        RaiseEvent RemarkCustomRibbonButtonClick(transaction, e)
    End Sub

#End Region

#Region "Email Transaction Event Handlers"

    ''' <summary>
    ''' The email events repeat the remark pattern exactly, changing only the transaction type and
    ''' the category string.
    ''' </summary>
    <BreakpointEventCategory("Email")> _
    Public Event AfterEmailNew(ByVal transaction As Email, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterEmailNew(ByVal transaction As Email, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterEmailNew(transaction, e)
    End Sub

    <BreakpointEventCategory("Email")> _
    Public Event AfterEmailLoaded(ByVal transaction As Email, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterEmailLoaded(ByVal transaction As Email, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterEmailLoaded(transaction, e)
    End Sub

    <BreakpointEventCategory("Email")> _
    Public Event BeforeEmailSave(ByVal transaction As Email, ByVal e As BreakpointCancelEventArgs)
    ''' <summary>
    ''' As with remarks, the email before-save event is the only one in this region whose arguments
    ''' are BreakpointCancelEventArgs.
    ''' </summary>
    Public Sub OnBeforeEmailSave(ByVal transaction As Email, ByVal e As BreakpointCancelEventArgs)
        RaiseEvent BeforeEmailSave(transaction, e)
    End Sub

    <BreakpointEventCategory("Email")> _
    Public Event AfterEmailSave(ByVal transaction As Email, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterEmailSave(ByVal transaction As Email, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterEmailSave(transaction, e)
    End Sub

    ''' <summary>
    ''' Register again takes an Object sender, while the click event below takes a typed Email.
    ''' </summary>
    <BreakpointEventCategory("Email")> _
    Public Event EmailCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Sub OnEmailCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
        RaiseEvent EmailCustomRibbonButtonRegister(sender, e)
    End Sub

    <BreakpointEventCategory("Email")> _
    Public Event EmailCustomRibbonButtonClick(ByVal transaction As Email, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Sub OnEmailCustomRibbonButtonClick(ByVal transaction As Email, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
        RaiseEvent EmailCustomRibbonButtonClick(transaction, e)
    End Sub

#End Region

#Region "Phone Call Transaction Event Handlers"

    ''' <summary>
    ''' The category is written "PhoneCall" with no space, matching the type name rather than the
    ''' region title. Any code that compares against this string must use the same spelling.
    ''' </summary>
    <BreakpointEventCategory("PhoneCall")> _
    Public Event AfterPhoneCallNew(ByVal transaction As PhoneCall, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterPhoneCallNew(ByVal transaction As PhoneCall, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterPhoneCallNew(transaction, e)
    End Sub

    <BreakpointEventCategory("PhoneCall")> _
    Public Event AfterPhoneCallLoaded(ByVal transaction As PhoneCall, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterPhoneCallLoaded(ByVal transaction As PhoneCall, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterPhoneCallLoaded(transaction, e)
    End Sub

    <BreakpointEventCategory("PhoneCall")> _
    Public Event BeforePhoneCallSave(ByVal transaction As PhoneCall, ByVal e As BreakpointCancelEventArgs)
    ''' <summary>
    ''' The caller passes BreakpointCancelEventArgs to OnBeforePhoneCallSave, and every subscribed
    ''' handler sees that one argument object in turn.
    ''' </summary>
    Public Sub OnBeforePhoneCallSave(ByVal transaction As PhoneCall, ByVal e As BreakpointCancelEventArgs)
        RaiseEvent BeforePhoneCallSave(transaction, e)
    End Sub

    <BreakpointEventCategory("PhoneCall")> _
    Public Event AfterPhoneCallSave(ByVal transaction As PhoneCall, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterPhoneCallSave(ByVal transaction As PhoneCall, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterPhoneCallSave(transaction, e)
    End Sub

    ''' <summary>
    ''' The PhoneCall ribbon events follow the same split as the other kinds: an untyped sender for
    ''' register and a typed PhoneCall for click.
    ''' </summary>
    <BreakpointEventCategory("PhoneCall")> _
    Public Event PhoneCallCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Sub OnPhoneCallCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
        RaiseEvent PhoneCallCustomRibbonButtonRegister(sender, e)
    End Sub

    <BreakpointEventCategory("PhoneCall")> _
    Public Event PhoneCallCustomRibbonButtonClick(ByVal transaction As PhoneCall, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Sub OnPhoneCallCustomRibbonButtonClick(ByVal transaction As PhoneCall, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
        RaiseEvent PhoneCallCustomRibbonButtonClick(transaction, e)
    End Sub

#End Region

#Region "Task Transaction Event Handlers"

    ''' <summary>
    ''' Task here is the type resolved through the imports at the top of this file, and the category
    ''' string "Task" matches it.
    ''' </summary>
    <BreakpointEventCategory("Task")> _
    Public Event AfterTaskNew(ByVal transaction As Task, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterTaskNew(ByVal transaction As Task, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterTaskNew(transaction, e)
    End Sub

    <BreakpointEventCategory("Task")> _
    Public Event AfterTaskLoaded(ByVal transaction As Task, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterTaskLoaded(ByVal transaction As Task, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterTaskLoaded(transaction, e)
    End Sub

    <BreakpointEventCategory("Task")> _
    Public Event BeforeTaskSave(ByVal transaction As Task, ByVal e As BreakpointCancelEventArgs)
    ''' <summary>
    ''' The task before-save event keeps the same signature shape as every other before-save event
    ''' in this class.
    ''' </summary>
    Public Sub OnBeforeTaskSave(ByVal transaction As Task, ByVal e As BreakpointCancelEventArgs)
        RaiseEvent BeforeTaskSave(transaction, e)
    End Sub

    <BreakpointEventCategory("Task")> _
    Public Event AfterTaskSave(ByVal transaction As Task, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterTaskSave(ByVal transaction As Task, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterTaskSave(transaction, e)
    End Sub

    ''' <summary>
    ''' The register event for tasks takes an Object sender, the same as in every other region.
    ''' </summary>
    <BreakpointEventCategory("Task")> _
    Public Event TaskCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Sub OnTaskCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
        RaiseEvent TaskCustomRibbonButtonRegister(sender, e)
    End Sub

    <BreakpointEventCategory("Task")> _
    Public Event TaskCustomRibbonButtonClick(ByVal transaction As Task, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Sub OnTaskCustomRibbonButtonClick(ByVal transaction As Task, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
        RaiseEvent TaskCustomRibbonButtonClick(transaction, e)
    End Sub

#End Region

#Region "Case File Transaction Event Handlers"

    ''' <summary>
    ''' The case-file events reuse the six-event pattern, with the category string "CaseFile" and no
    ''' space.
    ''' </summary>
    <BreakpointEventCategory("CaseFile")> _
    Public Event AfterCaseFileNew(ByVal transaction As CaseFile, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterCaseFileNew(ByVal transaction As CaseFile, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterCaseFileNew(transaction, e)
    End Sub

    <BreakpointEventCategory("CaseFile")> _
    Public Event AfterCaseFileLoaded(ByVal transaction As CaseFile, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterCaseFileLoaded(ByVal transaction As CaseFile, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterCaseFileLoaded(transaction, e)
    End Sub

    <BreakpointEventCategory("CaseFile")> _
    Public Event BeforeCaseFileSave(ByVal transaction As CaseFile, ByVal e As BreakpointCancelEventArgs)
    ''' <summary>
    ''' Handlers of BeforeCaseFileSave run in the order they subscribed, all against the same
    ''' argument object.
    ''' </summary>
    Public Sub OnBeforeCaseFileSave(ByVal transaction As CaseFile, ByVal e As BreakpointCancelEventArgs)
        RaiseEvent BeforeCaseFileSave(transaction, e)
    End Sub

    <BreakpointEventCategory("CaseFile")> _
    Public Event AfterCaseFileSave(ByVal transaction As CaseFile, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterCaseFileSave(ByVal transaction As CaseFile, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterCaseFileSave(transaction, e)
    End Sub

    ''' <summary>
    ''' As elsewhere, the ribbon register event passes no CaseFile, while the click event below
    ''' does.
    ''' </summary>
    <BreakpointEventCategory("CaseFile")> _
    Public Event CaseFileCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Sub OnCaseFileCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
        RaiseEvent CaseFileCustomRibbonButtonRegister(sender, e)
    End Sub

    <BreakpointEventCategory("CaseFile")> _
    Public Event CaseFileCustomRibbonButtonClick(ByVal transaction As CaseFile, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Sub OnCaseFileCustomRibbonButtonClick(ByVal transaction As CaseFile, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
        RaiseEvent CaseFileCustomRibbonButtonClick(transaction, e)
    End Sub

#End Region

#Region "Lead Transaction Event Handlers"

    ''' <summary>
    ''' The lead region keeps the same six events. Adding or removing one here would make leads
    ''' differ from the other transaction kinds.
    ''' </summary>
    <BreakpointEventCategory("Lead")> _
    Public Event AfterLeadNew(ByVal transaction As Lead, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterLeadNew(ByVal transaction As Lead, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterLeadNew(transaction, e)
    End Sub

    <BreakpointEventCategory("Lead")> _
    Public Event AfterLeadLoaded(ByVal transaction As Lead, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterLeadLoaded(ByVal transaction As Lead, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterLeadLoaded(transaction, e)
    End Sub

    <BreakpointEventCategory("Lead")> _
    Public Event BeforeLeadSave(ByVal transaction As Lead, ByVal e As BreakpointCancelEventArgs)
    ''' <summary>
    ''' Leads follow the same before-save convention, which uses BreakpointCancelEventArgs.
    ''' </summary>
    Public Sub OnBeforeLeadSave(ByVal transaction As Lead, ByVal e As BreakpointCancelEventArgs)
        RaiseEvent BeforeLeadSave(transaction, e)
    End Sub

    <BreakpointEventCategory("Lead")> _
    Public Event AfterLeadSave(ByVal transaction As Lead, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterLeadSave(ByVal transaction As Lead, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterLeadSave(transaction, e)
    End Sub

    ''' <summary>
    ''' Ribbon register for leads is untyped, like the other kinds.
    ''' </summary>
    <BreakpointEventCategory("Lead")> _
    Public Event LeadCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Sub OnLeadCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
        RaiseEvent LeadCustomRibbonButtonRegister(sender, e)
    End Sub

    <BreakpointEventCategory("Lead")> _
    Public Event LeadCustomRibbonButtonClick(ByVal transaction As Lead, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Sub OnLeadCustomRibbonButtonClick(ByVal transaction As Lead, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
        RaiseEvent LeadCustomRibbonButtonClick(transaction, e)
    End Sub

#End Region

#Region "Contact Opportunity Transaction Event Handlers"

    ''' <summary>
    ''' The region title says Contact Opportunity, but the category string and the event names use
    ''' plain "Opportunity", matching the parameter type.
    ''' </summary>
    <BreakpointEventCategory("Opportunity")> _
    Public Event AfterOpportunityNew(ByVal transaction As Opportunity, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterOpportunityNew(ByVal transaction As Opportunity, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterOpportunityNew(transaction, e)
    End Sub

    <BreakpointEventCategory("Opportunity")> _
    Public Event AfterOpportunityLoaded(ByVal transaction As Opportunity, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterOpportunityLoaded(ByVal transaction As Opportunity, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterOpportunityLoaded(transaction, e)
    End Sub

    <BreakpointEventCategory("Opportunity")> _
    Public Event BeforeOpportunitySave(ByVal transaction As Opportunity, ByVal e As BreakpointCancelEventArgs)
    ''' <summary>
    ''' Opportunities follow the same before-save convention, with every handler receiving the same
    ''' BreakpointCancelEventArgs.
    ''' </summary>
    Public Sub OnBeforeOpportunitySave(ByVal transaction As Opportunity, ByVal e As BreakpointCancelEventArgs)
        RaiseEvent BeforeOpportunitySave(transaction, e)
    End Sub

    <BreakpointEventCategory("Opportunity")> _
    Public Event AfterOpportunitySave(ByVal transaction As Opportunity, ByVal e As BreakpointEventArgs)
    Public Sub OnAfterOpportunitySave(ByVal transaction As Opportunity, ByVal e As BreakpointEventArgs)
        RaiseEvent AfterOpportunitySave(transaction, e)
    End Sub

    ''' <summary>
    ''' Opportunity ribbon register passes an Object sender, while the click event below passes a
    ''' typed Opportunity.
    ''' </summary>
    <BreakpointEventCategory("Opportunity")> _
    Public Event OpportunityCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Sub OnOpportunityCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
        RaiseEvent OpportunityCustomRibbonButtonRegister(sender, e)
    End Sub

    <BreakpointEventCategory("Opportunity")> _
    Public Event OpportunityCustomRibbonButtonClick(ByVal transaction As Opportunity, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Sub OnOpportunityCustomRibbonButtonClick(ByVal transaction As Opportunity, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
        RaiseEvent OpportunityCustomRibbonButtonClick(transaction, e)
    End Sub

#End Region

#Region "Campaign Enquiry Event Handlers"

    ''' <summary>
    ''' Campaign enquiries expose only the two ribbon events. There are no new, loaded or save
    ''' events for this category.
    ''' </summary>
    <BreakpointEventCategory("CampaignEnquiry")> _
    Public Event CampaignEnquiryCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Sub OnCampaignEnquiryCustomRibbonButtonRegister(ByVal sender As Object, ByVal e As BreakpointCustomRibbonButtonRegisterEventArgs)
        RaiseEvent CampaignEnquiryCustomRibbonButtonRegister(sender, e)
    End Sub

    ''' <summary>
    ''' The click event names its parameter campaign and uses the Campaign type from the Enquiry
    ''' namespace, not a Transaction type. A handler therefore receives a campaign object rather
    ''' than a transaction.
    ''' </summary>
    <BreakpointEventCategory("CampaignEnquiry")> _
    Public Event CampaignEnquiryCustomRibbonButtonClick(ByVal campaign As ContactManagement.Enquiry.Campaign, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
    ''' <summary>
    ''' The On method forwards the campaign and its arguments unchanged, in the same synchronous,
    ''' in-order way as every other On method in this class.
    ''' </summary>
    Public Sub OnCampaignEnquiryCustomRibbonButtonClick(ByVal campaign As ContactManagement.Enquiry.Campaign, ByVal e As BreakpointCustomRibbonButtonClickEventArgs)
        RaiseEvent CampaignEnquiryCustomRibbonButtonClick(campaign, e)
    End Sub

#End Region

#End Region

End Class
End Namespace
