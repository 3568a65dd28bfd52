' Meter enquiry for service models: it inherits MeterEnquiry unchanged, except that MeterType
' always reports ServiceModel.
Namespace Service.Enquiry

  <Serializable()> _
    Public Class ServiceModelMeterEnquiry
        Inherits MeterEnquiry(Of ServiceModelMeterEnquiry)

        Private _MeterType As MeterTypes = MeterTypes.ServiceModel

        Public ReadOnly Overrides Property MeterType As MeterTypes
            Get
                Return _MeterType
            End Get
        End Property

    End Class

End Namespace
