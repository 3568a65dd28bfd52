Namespace Admin.Breakpoints
''' <summary>
''' Abstract base class for breakpoint modules
''' </summary>
Public MustInherit Class BreakpointModuleBase

    ''' <summary>
    ''' Gets the module name
    ''' </summary>
    Public MustOverride ReadOnly Property ModuleName As String

End Class
End Namespace
