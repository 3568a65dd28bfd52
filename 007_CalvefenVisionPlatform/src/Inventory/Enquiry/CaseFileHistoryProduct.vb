' Defines two case file history enquiries, one for products and one for structured products. Each
' differs from the shared CaseFileHistory base only in the ObjectType it reports. Only the
' structured variant offers a CanAccess check, and that check tests permission on the Product
' type's full name.
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Inventory.Enquiry
Public Class CaseFileHistoryProduct
    Inherits ContactManagement.Enquiry.CaseFileHistory(Of CaseFileHistoryProduct)

#Region " Properties "

    Public Overrides ReadOnly Property ObjectType() As Core.Enumerations.ObjectType
        Get
            Return Core.Enumerations.ObjectType.Product
        End Get
    End Property

#End Region

End Class


Public Class CaseFileHistoryStructuredProduct
    Inherits ContactManagement.Enquiry.CaseFileHistory(Of CaseFileHistoryStructuredProduct)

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
