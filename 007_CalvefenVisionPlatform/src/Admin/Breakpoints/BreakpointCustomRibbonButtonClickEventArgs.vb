' Carries the key of a clicked custom ribbon button, with the parent window, to breakpoint
' handlers.
Namespace Admin.Breakpoints
Public Class BreakpointCustomRibbonButtonClickEventArgs
    Inherits BreakpointEventArgs

    Public ReadOnly Property Key As String

    Public Sub New(form As System.Windows.Forms.IWin32Window, Key As String)
        MyBase.New(form)
        Me.Key = Key
    End Sub

End Class
End Namespace
