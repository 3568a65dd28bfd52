' Passes an ICustomRibbonButtonRegister to handlers; unlike the other breakpoint args, it carries
' no parent window.
Namespace Admin.Breakpoints
Public Class BreakpointCustomRibbonButtonRegisterEventArgs
    Inherits EventArgs

    Public ReadOnly Property Register As ICustomRibbonButtonRegister

    Public Sub New(register As ICustomRibbonButtonRegister)
        Me.Register = register
    End Sub

End Class
End Namespace
