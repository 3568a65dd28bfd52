Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Service.Transaction

    ''' <summary>
    ''' A service journal line as a transaction line; the service counterpart of
    ''' ICustomerJournalTransactionLine.
    ''' </summary>
    Public Interface IServiceJournalTransactionLine
        Inherits ITransactionLine

    End Interface

End Namespace
