' Checks whether the current principal may correct cashbook or bank reconciliation entries, using
' a permission key built from this class's full type name and the checking method's name.
Namespace Cashbook.Transaction
Public Class CashbookTransactionExtendedSecurity

	''' <summary>
	''' The private constructor blocks instances, so callers use only the shared checks.
	''' </summary>
	Private Sub New()
	End Sub

    Public Shared Function CanCorrectCashbook() As Boolean
        Return Security.Principal.CurrentPrincipal().CanAccessObject(String.Format("{0}.{1}", GetType(CashbookTransactionExtendedSecurity).FullName, NameOf(CanCorrectCashbook)))
    End Function

    Public Shared Function CanCorrectBankReconciliation() As Boolean
        Return Security.Principal.CurrentPrincipal().CanAccessObject(String.Format("{0}.{1}", GetType(CashbookTransactionExtendedSecurity).FullName, NameOf(CanCorrectBankReconciliation)))
    End Function

End Class
End Namespace
