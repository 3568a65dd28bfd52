' Supplier version of the contact-management activity history; the only thing it changes from the
' generic base is reporting ObjectType Supplier.
Namespace Creditors.Enquiry

    <Serializable()>
    Public Class ActivityHistory
        Inherits ContactManagement.Enquiry.ActivityHistory(Of ActivityHistory)

        Public Overrides ReadOnly Property ObjectType() As Core.Enumerations.ObjectType
            Get
                Return Core.Enumerations.ObjectType.Supplier
            End Get
        End Property

    End Class
End Namespace
