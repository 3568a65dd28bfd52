' Line list whose RootParent returns the owning currency exchange rate transaction.
Namespace GeneralLedger.Transaction

    Public Interface ICurrencyExchangeRateTransactionLineList
        ReadOnly Property RootParent() As ICurrencyExchangeRateTransaction

    End Interface

End Namespace
