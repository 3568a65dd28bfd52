Namespace GeneralLedger
    ''' <summary>
    ''' A general ledger bank account: the bank details every bank account has, its Id and the
    ''' layout of its bank transfer files.
    ''' </summary>
    Public Interface IBankAccount
        Inherits Core.IBankAccount, Core.IHasId

        Property FileLayout() As Integer

    End Interface
End Namespace
