' Adapts the generic service history enquiry to two product kinds. The two classes differ in the
' ObjectType they report, Product or StructuredProduct, and only the structured variant adds an
' access check.
Namespace Inventory.Enquiry

    ''' <inheritdocs />
    <Serializable()>
    Public NotInheritable Class ServiceHistoryProduct
        Inherits Service.Enquiry.ServiceHistory(Of ServiceHistoryProduct)

        Public Overrides ReadOnly Property ObjectType As Core.Enumerations.ObjectType
            Get
                Return Core.Enumerations.ObjectType.Product
            End Get
        End Property

    End Class

    ''' <inheritdocs />
    <Serializable()>
    Public NotInheritable Class ServiceHistoryStructuredProduct
        Inherits Service.Enquiry.ServiceHistory(Of ServiceHistoryStructuredProduct)

        Public Overrides ReadOnly Property ObjectType As Core.Enumerations.ObjectType
            Get
                Return Core.Enumerations.ObjectType.StructuredProduct
            End Get
        End Property

        ''' <summary>
        ''' Access to structured-product service history is decided by the permission held for the
        ''' Product type's full name, not for this class.
        ''' </summary>
        Public Shared Function CanAccess() As Boolean
            Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(Product).FullName)
        End Function

    End Class

End Namespace
