' Expression value with id, code, expression text, initial and current values; SetValue takes a
' new Decimal.
Namespace ExpressionSet

    Public Interface IExpressionValue

        ReadOnly Property Id() As Integer
        ReadOnly Property Code() As String
        ReadOnly Property Expression() As String
        ReadOnly Property InitialValue() As Decimal
        ReadOnly Property Value() As Decimal
        Sub SetValue(value As Decimal)

    End Interface

End Namespace
