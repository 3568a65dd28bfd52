' Combinable button styles; All is 7, the bitwise Or of 1, 2 and 4.
Namespace Admin.Breakpoints
  <Flags()> _
  Public Enum CustomRibbonButtonStyle
    [Default] = 0
    Large = 1
    SmallWithText = 2
    SmallWithoutText = 4
    All = 7
  End Enum
End Namespace
