' Provides shared yes/no checks for extra sales-transaction rights, such as seeing margins, going
' over credit limits or trading terms, and correcting posted documents. Each check passes a right
' name to the current principal's CanAccessObject and returns its answer unchanged.
Imports Calvefen.Vision.Platform.Security

Namespace Debtors.Transaction
''' <summary>
''' Each check asks the current principal for a right named by this type's full name plus a literal
''' method name. For example, the first check uses
''' "Calvefen.Vision.Platform.Debtors.Transaction.SalesTransactionExtendedSecurity.CanAccessMarginAndMarkup".
''' </summary>
Public Class SalesTransactionExtendedSecurity
    ''' <summary>
    ''' Private so the type is used only through its shared checks and never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function CanAccessMarginAndMarkup() As Boolean

        ' The method part of the name is a literal, so renaming a function leaves its right name
        ' unchanged, while renaming or moving the class changes every right name at once.
        Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", GetType(SalesTransactionExtendedSecurity).FullName, "CanAccessMarginAndMarkup"))

    End Function

    Public Shared Function CanProcessOverTradingTerms() As Boolean

        Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", GetType(SalesTransactionExtendedSecurity).FullName, "CanProcessOverTradingTerms"))

    End Function

    Public Shared Function CanProcessOverCreditLimit() As Boolean

        Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", GetType(SalesTransactionExtendedSecurity).FullName, "CanProcessOverCreditLimit"))

    End Function

    ''' <summary>
    ''' The correction checks follow one pattern per document kind: invoice, return, order,
    ''' delivery, customer journal and credit each have a separate right, so granting one does not
    ''' grant another.
    ''' </summary>
    Public Shared Function CanCorrectSalesInvoice() As Boolean

        Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", GetType(SalesTransactionExtendedSecurity).FullName, "CanCorrectSalesInvoice"))

    End Function

    Public Shared Function CanCorrectSalesReturn() As Boolean

        Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", GetType(SalesTransactionExtendedSecurity).FullName, "CanCorrectSalesReturn"))

    End Function

    Public Shared Function CanCorrectSalesOrder() As Boolean

        Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", GetType(SalesTransactionExtendedSecurity).FullName, "CanCorrectSalesOrder"))

    End Function

    Public Shared Function CanCorrectSalesDelivery() As Boolean

        Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", GetType(SalesTransactionExtendedSecurity).FullName, "CanCorrectSalesDelivery"))

    End Function

    Public Shared Function CanCorrectCustomerJournal() As Boolean

        Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", GetType(SalesTransactionExtendedSecurity).FullName, "CanCorrectCustomerJournal"))

    End Function

    Public Shared Function CanCorrectSalesCredit() As Boolean

        Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", GetType(SalesTransactionExtendedSecurity).FullName, "CanCorrectSalesCredit"))

    End Function

    ''' <summary>
    ''' A separate right from CanAccessMarginAndMarkup; holding one does not imply the other.
    ''' </summary>
    Public Shared Function CanOverrideMinimumMarkupPrice() As Boolean

        Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", GetType(SalesTransactionExtendedSecurity).FullName, "CanOverrideMinimumMarkupPrice"))

    End Function

    ''' <summary>
    ''' Also distinct from CanAccessMarginAndMarkup, since the literal names differ.
    ''' </summary>
    Public Shared Function CanAccessGrossMargin() As Boolean

        Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", GetType(SalesTransactionExtendedSecurity).FullName, "CanAccessGrossMargin"))

    End Function

End Class
End Namespace
