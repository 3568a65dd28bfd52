Namespace Validation

  ''' <summary>
  ''' The priority a rule is added with: rules with a lower number run first, and 0 is the default.
  ''' </summary>
  Public Enum RulePriority
    AboveNormal = -1
    Normal = 0
    BelowNormal = 1
  End Enum

End Namespace
