' Activity history enquiry for structured products. It reports the StructuredProduct object type
' to the shared ActivityHistory base, and its access check tests permission on the Product type
' rather than on its own type.
Imports Calvefen.Vision.Platform.Core.Enumerations
Namespace Inventory.Enquiry
<Serializable()> _
Public Class ActivityHistoryStructuredProduct
    Inherits ContactManagement.Enquiry.ActivityHistory(Of ActivityHistoryStructuredProduct)

#Region " Methods "

    Public Shared Function CanAccess() As Boolean
        Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(Product).FullName)
    End Function

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property ObjectType() As Core.Enumerations.ObjectType
        Get
            Return Core.Enumerations.ObjectType.StructuredProduct
        End Get
    End Property

#End Region

End Class
End Namespace
