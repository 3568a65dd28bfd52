' Builds a service action history enquiry for products by fixing the object type filter to Product
' in its constructor; all other behaviour comes from ServiceActionHistory.
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace Inventory.Enquiry

    Public Class ProductServiceActionHistory
        Inherits ServiceActionHistory(Of ProductServiceActionHistory)

        Public Sub New()
            Me.ObjectTypeId = Core.Enumerations.ObjectType.Product
        End Sub

        Public Overrides Property ObjectTypeId As Core.Enumerations.ObjectType

    End Class


End Namespace
