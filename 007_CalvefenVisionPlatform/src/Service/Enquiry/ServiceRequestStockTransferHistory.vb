' Stock transfer history that is fixed to service requests. The constructor sets ObjectTypeId to
' ServiceRequest, and the overriding property keeps that value in its own field.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace Service.Enquiry

    Public Class ServiceRequestStockTransferHistory
        Inherits StockTransferHistory(Of ServiceRequestStockTransferHistory)

        Public Sub New()
            ObjectTypeId = ObjectType.ServiceRequest
        End Sub


        Private _ObjectTypeId As ObjectType
        Public Overrides Property ObjectTypeId() As ObjectType
            Get
                Return _ObjectTypeId
            End Get
            Set(ByVal value As ObjectType)
                _ObjectTypeId = value
            End Set
        End Property

    End Class

End Namespace
