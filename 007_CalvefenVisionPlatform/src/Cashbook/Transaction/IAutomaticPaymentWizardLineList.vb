' Lets an automatic payment wizard line list reach its owning wizard.
Namespace Cashbook.Transaction
  Public Interface IAutomaticPaymentWizardLineList

    ReadOnly Property RootParent As AutomaticPaymentWizard

  End Interface
End Namespace
