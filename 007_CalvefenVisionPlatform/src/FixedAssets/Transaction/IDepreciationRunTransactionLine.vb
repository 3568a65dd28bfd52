Imports Calvefen.Vision.Platform.Core.Transaction

Namespace FixedAssets.Transaction

    ''' <summary>
    ''' A line of a depreciation run.
    ''' </summary>
    Public Interface IDepreciationRunTransactionLine
        Inherits ITransactionLine

    End Interface

End Namespace
