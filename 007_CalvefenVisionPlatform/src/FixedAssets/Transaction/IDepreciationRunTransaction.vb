' Depreciation run header on top of ITransaction: a depreciation book chosen by integer id,
' read-only details for that book, and the date to depreciate to.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace FixedAssets.Transaction

    Public Interface IDepreciationRunTransaction

        Inherits ITransaction

        Property DepreciationBook As Integer
        ReadOnly Property DepreciationBookDetails As DepreciationBookDetailInfo

        Property DepreciationTo As DateTime

    End Interface

End Namespace
