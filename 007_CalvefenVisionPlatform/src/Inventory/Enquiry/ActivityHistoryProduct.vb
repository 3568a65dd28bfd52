' Specialises the generic contact-management activity history for products; its only
' product-specific behaviour is that ObjectType reports Product.
Namespace Inventory.Enquiry

    ''' <inheritdocs />
    <Serializable()>
    Public Class ActivityHistoryProduct
        Inherits ContactManagement.Enquiry.ActivityHistory(Of ActivityHistoryProduct)

        Public Overrides ReadOnly Property ObjectType As Core.Enumerations.ObjectType
            Get
                Return Core.Enumerations.ObjectType.Product
            End Get
        End Property

    End Class

End Namespace
