' Product search modes: an exact match, or a wildcard suffix or prefix.
Namespace Admin.Breakpoints
  Public Enum ProductSearchType
    ExactMatch
    SuffixWildCard
    PrefixWildCard
  End Enum
End Namespace
