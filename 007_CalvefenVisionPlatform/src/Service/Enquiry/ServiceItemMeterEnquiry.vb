' Specialises the generic meter enquiry for service items by fixing its meter type in the
' constructor and reporting it through the overridden property.
Namespace Service.Enquiry

    <Serializable>
    Public Class ServiceItemMeterEnquiry
        Inherits MeterEnquiry(Of ServiceItemMeterEnquiry)


#Region " Properties "
        Private _MeterType As MeterTypes

        Public Overrides ReadOnly Property MeterType As MeterTypes
            Get
                Return _MeterType
            End Get
        End Property

#End Region


        Public Sub New()
            _MeterType = MeterTypes.ServiceItem
        End Sub


    End Class

End Namespace
