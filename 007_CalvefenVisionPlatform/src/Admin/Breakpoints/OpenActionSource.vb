' States an opened item can start from: New, NewFrom, Saved or Processed.
Namespace Admin.Breakpoints
  Public Enum OpenActionSource
    [New]
    NewFrom
    Saved
    Processed
  End Enum
End Namespace
