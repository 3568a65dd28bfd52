' Currency exchange rate transaction whose only added member is a settable transaction date.
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace GeneralLedger.Transaction

    Public Interface ICurrencyExchangeRateTransaction
        Inherits ITransaction

        Property TransactionDate() As Date

    End Interface

End Namespace
