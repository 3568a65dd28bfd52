Namespace Admin.Breakpoints
''' <summary>
''' Event args for Form Opening breakpoint module
''' </summary>
Public Class BreakpointOpenEventArgs
    Inherits BreakpointCancelEventArgs

    ''' <summary>
    ''' Gets the source of the form open call
    ''' </summary>
    Public ReadOnly Property Source As OpenActionSource

    ''' <summary>
    ''' Instantiates a new instance of event args
    ''' </summary>
    ''' <param name="form">Parent form</param>
    ''' <param name="source"></param>
    Public Sub New(form As System.Windows.Forms.IWin32Window, source As OpenActionSource)
        ' Cancel is inherited and starts False; Source is fixed at construction.
        MyBase.New(form)
        Me.Source = source
    End Sub

End Class
End Namespace
