' Checks whether the current principal may access the secured object named by this class's full
' name plus "CanCorrectJournal", and exposes the answer as a shared Boolean.
Imports Calvefen.Vision.Platform.Security

Namespace GeneralLedger.Transaction
Public Class GeneralLedgerTransactionExtendedSecurity

    Private Sub New()

    End Sub

    Public Shared Function CanCorrectJournal() As Boolean
        Return Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", GetType(GeneralLedgerTransactionExtendedSecurity).FullName, "CanCorrectJournal"))
    End Function

End Class
End Namespace
