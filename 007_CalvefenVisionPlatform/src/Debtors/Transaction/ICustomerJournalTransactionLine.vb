' Journal line that adds, on top of ITransactionLine, a way to obtain a cloned ForeignExchange
' object.
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Debtors.Transaction

    Public Interface ICustomerJournalTransactionLine
        Inherits ITransactionLine

#Region " Methods "

        Function GetClonedForeignExchangeObject() As ForeignExchange

#End Region

    End Interface

End Namespace
