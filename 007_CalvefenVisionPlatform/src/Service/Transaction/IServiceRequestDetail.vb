' Exposes service request details as one read-only info object.
Namespace Service.Transaction

    Public Interface IServiceRequestDetail

#Region "  Properties  "

        ReadOnly Property ServiceRequestDetails As ServiceRequestDetailInfo

#End Region

    End Interface


End Namespace
