' Friend padding choices, valued 1 to 5 like BankAlignment.
Namespace BusinessActivity.Transaction
  Friend Enum TextAlignment
    [None] = 1
    LeftAlignFillWithSpaces = 2
    LeftAlignFillWithZeroes = 3
    RightAlignFillWithSpaces = 4
    RightAlignFillWithZeroes = 5
  End Enum
End Namespace
