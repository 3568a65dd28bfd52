' Exposes read-only structured product details to implementing types.
Namespace Inventory.Transaction

    Public Interface IStructuredProductDetail
        ReadOnly Property StructuredProductDetails() As StructuredProductDetailInfo
    End Interface

End Namespace
