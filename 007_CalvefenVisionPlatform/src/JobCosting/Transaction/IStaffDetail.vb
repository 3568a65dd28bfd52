' Exposes read-only staff details to implementing types.
Namespace JobCosting.Transaction

    Public Interface IStaffDetail
        ReadOnly Property StaffDetails() As StaffDetailInfo
    End Interface

End Namespace
