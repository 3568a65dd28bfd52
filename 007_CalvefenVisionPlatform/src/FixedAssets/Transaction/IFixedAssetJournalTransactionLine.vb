Imports Calvefen.Vision.Platform.Core.Transaction

Namespace FixedAssets.Transaction

    ''' <summary>
    ''' A line of a fixed asset journal.
    ''' </summary>
    Public Interface IFixedAssetJournalTransactionLine
        Inherits ITransactionLine

    End Interface

End Namespace
