' Exposes read-only general ledger account details to implementing types.
Namespace GeneralLedger.Transaction

    Public Interface IAccountDetail
        ReadOnly Property AccountDetails As AccountDetailInfo
    End Interface

End Namespace
