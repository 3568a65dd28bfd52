' Ties three generic meter history views (readings, billing and servicing) to service items. Each
' subclass sets ObjectTypeId to ObjectType.ServiceItem in its constructor, so the inherited
' history logic works against that object type.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Service.Enquiry

    Public Class ServiceItemMeterReadingHistory
        Inherits MeterReadingHistory(Of ServiceItemMeterReadingHistory)

        Public Sub New()
            ObjectTypeId = ObjectType.ServiceItem
        End Sub

        ''' <summary>
        ''' This auto-implemented override gives each class its own stored value, which the
        ''' constructor above assigns.
        ''' </summary>
        Public Overrides Property ObjectTypeId As Enumerations.ObjectType
    End Class


    Public Class ServiceItemMeterBillingHistory
        Inherits MeterBillingHistory(Of ServiceItemMeterBillingHistory)

        Public Sub New()
            ObjectTypeId = ObjectType.ServiceItem
        End Sub

        Public Overrides Property ObjectTypeId As Enumerations.ObjectType
    End Class

    Public Class ServiceItemMeterServicingHistory
        Inherits MeterServicingHistory(Of ServiceItemMeterServicingHistory)

        Public Sub New()
            ObjectTypeId = ObjectType.ServiceItem
        End Sub

        Public Overrides Property ObjectTypeId As Enumerations.ObjectType
    End Class

End Namespace
