' Exposes read-only fixed asset details to any type implementing it.
Namespace FixedAssets.Transaction

    Public Interface IFixedAssetDetail
        ReadOnly Property FixedAssetDetails As Platform.FixedAssets.FixedAssetDetailInfo
    End Interface

End Namespace
