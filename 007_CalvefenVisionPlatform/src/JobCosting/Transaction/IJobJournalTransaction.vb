' Job journal header adding an OffsetMethod and four Boolean settings named for copying the
' previous line's description, reference and date and for incrementing the reference.
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace JobCosting.Transaction

    Public Interface IJobJournalTransaction
        Inherits ITransaction

        Property OffsetMethod As OffsetMethod

        Property CopyPreviousLinesDescription As Boolean
        Property CopyPreviousLinesReference As Boolean
        Property IncrementReference As Boolean
        Property CopyPreviousLinesDate As Boolean

    End Interface

End Namespace
