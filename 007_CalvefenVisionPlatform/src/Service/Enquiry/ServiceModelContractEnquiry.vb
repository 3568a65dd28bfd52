' Contract enquiry for service models: the only change from the shared ContractEnquiry base is
' that ObjectType always returns ServiceModel, which drives what the base queries.
Namespace Service.Enquiry

    <Serializable()> _
    Public Class ServiceModelContractEnquiry
        Inherits Common.Enquiry.ContractEnquiry(Of ServiceModelContractEnquiry)

        Private _ObjectType As Core.Enumerations.ObjectType = Core.Enumerations.ObjectType.ServiceModel

        Public Overrides ReadOnly Property ObjectType As Core.Enumerations.ObjectType
            Get
                Return _ObjectType
            End Get
        End Property

    End Class

End Namespace
