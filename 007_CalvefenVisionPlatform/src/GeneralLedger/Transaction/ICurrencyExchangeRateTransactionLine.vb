Imports Calvefen.Vision.Platform.Core.Transaction

Namespace GeneralLedger.Transaction

    ''' <summary>
    ''' A line of a currency exchange rate transaction.
    ''' </summary>
    Public Interface ICurrencyExchangeRateTransactionLine
        Inherits ITransactionLine

    End Interface
End Namespace
