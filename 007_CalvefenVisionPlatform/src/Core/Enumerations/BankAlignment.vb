' Bank field alignment and padding choices, valued 1 to 5.
Namespace Core.Enumerations
  Public Enum BankAlignment
    [None] = 1
    LeftAlignFillWithSpaces = 2
    LeftAlignFillWithZeroes = 3
    RightAlignFillWithSpaces = 4
    RightAlignFillWithZeroes = 5
  End Enum
End Namespace
