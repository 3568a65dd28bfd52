' An offset with read-only identifiers and a Quantity that callers can change.
Namespace Core.Transaction

    Public Interface IServiceRequestOffset

        ReadOnly Property Id() As Integer
        ReadOnly Property TransactionId() As Integer

        Property Quantity() As Decimal

    End Interface

End Namespace
