' Exposes read-only job details to implementing types.
Namespace JobCosting.Transaction

    Public Interface IJobDetail
        ReadOnly Property JobDetails As JobDetailInfo
    End Interface

End Namespace
