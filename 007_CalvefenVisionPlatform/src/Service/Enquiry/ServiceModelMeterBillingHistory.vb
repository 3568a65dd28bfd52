' Meter billing history fixed to service models. The constructor sets ObjectTypeId to
' ServiceModel, and the override keeps that value in this class's own field, so base-class code
' reading the virtual property sees it.
Imports Calvefen.Vision.Platform.Core

Namespace Service.Enquiry

    Public Class ServiceModelMeterBillingHistory
        Inherits MeterBillingHistory(Of ServiceModelMeterBillingHistory)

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
