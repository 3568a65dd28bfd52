' Meter servicing history tied to service models. The constructor sets ObjectTypeId to
' ServiceModel, and the overriding property stores it in this class's field, which base-class code
' reaches through the override.
Imports Calvefen.Vision.Platform.Core

Namespace Service.Enquiry
Public Class ServiceModelMeterServicingHistory
    Inherits MeterServicingHistory(Of ServiceModelMeterServicingHistory)

    Public Sub New()
        Me.ObjectTypeId = Enumerations.ObjectType.ServiceModel
    End Sub

    Private _ObjectTypeId As Enumerations.ObjectType
    Public Overrides Property ObjectTypeId As Enumerations.ObjectType
        Get

            Return Me._ObjectTypeId

        End Get
        Set(ByVal value As Enumerations.ObjectType)

            Me._ObjectTypeId = value

        End Set
    End Property

End Class
End Namespace
