' Fixed asset journal header that adds four Boolean settings to ITransaction, named for copying
' the previous line's description, reference and date and for incrementing the reference.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace FixedAssets.Transaction

    Public Interface IFixedAssetJournalTransaction
        Inherits ITransaction
        Property CopyPreviousLinesDescription As Boolean
        Property CopyPreviousLinesReference As Boolean
        Property IncrementReference As Boolean
        Property CopyPreviousLinesDate As Boolean
    End Interface

End Namespace
