' Each function returns the principal's answer for one permission name unchanged. Nothing is
' cached, so every call asks the current principal again, and revoking a right takes effect on the
' next call.
Imports Calvefen.Vision.Platform.Security
Namespace Creditors.Transaction

  ''' <summary>
  ''' Shared permission checks. Each asks the current principal for access to a name built from this
  ''' type's full name and a suffix. For example, CanCorrectPurchaseOrder checks
  ''' "Calvefen.Vision.Platform.Creditors.Transaction.PurchaseTransactionExtendedSecurity.CanCorrectPurchaseOrder".
  ''' </summary>
  Public Class PurchaseTransactionExtendedSecurity

    ''' <summary>
    ''' The class has only shared members, and the private constructor stops it from being
    ''' instantiated outside the class.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Shared Function CanUnblockInvoicePayment() As Boolean

      ' The name is built from GetType(...).FullName at run time. Renaming this class or moving
      ' its namespace changes every permission name checked, and rights granted under the old
      ' names would stop matching.
      Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", _
                                                                      GetType(PurchaseTransactionExtendedSecurity).FullName, _
                                                                      "CanUnblockInvoicePayment"))

    End Function

    ''' <summary>
    ''' The suffix in each function is the function's own name, so the permission to grant can be
    ''' read directly from the method being called.
    ''' </summary>
    Public Shared Function CanCorrectPurchaseInvoice() As Boolean
      Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", _
                                                                      GetType(PurchaseTransactionExtendedSecurity).FullName, _
                                                                      "CanCorrectPurchaseInvoice"))
    End Function

    Public Shared Function CanCorrectPurchaseCredit() As Boolean
      Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", _
                                                                      GetType(PurchaseTransactionExtendedSecurity).FullName, _
                                                                      "CanCorrectPurchaseCredit"))
    End Function

    ''' <summary>
    ''' The name is the full type name followed by this suffix, as shown in the class summary.
    ''' </summary>
    Public Shared Function CanCorrectPurchaseOrder() As Boolean
      Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", _
                                                                      GetType(PurchaseTransactionExtendedSecurity).FullName, _
                                                                      "CanCorrectPurchaseOrder"))
    End Function

    Public Shared Function CanCorrectPurchaseDelivery() As Boolean
      Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", _
                                                                      GetType(PurchaseTransactionExtendedSecurity).FullName, _
                                                                      "CanCorrectPurchaseDelivery"))
    End Function

    Public Shared Function CanCorrectPurchaseReturn() As Boolean
      Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", _
                                                                      GetType(PurchaseTransactionExtendedSecurity).FullName, _
                                                                      "CanCorrectPurchaseReturn"))
    End Function

    Public Shared Function CanCorrectSupplierJournal() As Boolean
      Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", _
                                                                      GetType(PurchaseTransactionExtendedSecurity).FullName, _
                                                                      "CanCorrectSupplierJournal"))
    End Function

    ''' <summary>
    ''' A new check follows the same pattern: a shared function that formats the type's full name
    ''' with its own name as the suffix.
    ''' </summary>
    Public Shared Function CanProcessBelowMinimumOrder() As Boolean
      Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", _
                                                                      GetType(PurchaseTransactionExtendedSecurity).FullName, _
                                                                      "CanProcessBelowMinimumOrder"))
    End Function

  End Class

End Namespace
