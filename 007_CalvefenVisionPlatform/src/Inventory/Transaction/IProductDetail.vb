' Exposes read-only product details to implementing types.
Namespace Inventory.Transaction

    Public Interface IProductDetail
        ReadOnly Property ProductDetails As ProductDetailInfo
    End Interface

End Namespace
