' Decimal places: 28 is System.Decimal's maximum scale; prices, quantities and markups use 4.
Namespace Common.Transaction
  Public Module Constants
    Public Const DECIMAL_MAX_PRECISION As Integer = 28
    Public Const UNIT_PRICE_PRECISION As Integer = 4
    Public Const QUANTITY_PRECISION As Integer = 4
    Public Const MARKUP_PRECISION As Integer = 4

  End Module
End Namespace
