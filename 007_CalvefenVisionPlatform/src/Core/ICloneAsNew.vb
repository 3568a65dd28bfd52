Namespace Core
  ''' <summary>
  ''' Used to indicate that all object ids need to be cleared and sub objects must be cloned as new.
  ''' </summary>
  Public Interface ICloneAsNew
    ''' <summary>
    ''' Acts on the current instance. As a Sub it returns no new copy.
    ''' </summary>
    Sub CloneAsNew()
  End Interface
End Namespace
