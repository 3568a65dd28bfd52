Namespace Admin.Breakpoints
''' <summary>
''' Base class for breakpoint modules event args
''' </summary>
Public Class BreakpointEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Gets reference to parent form
    ''' </summary>
    Public ReadOnly Property Form As System.Windows.Forms.IWin32Window

    ''' <summary>
    ''' Instantiates a new instance of event args
    ''' </summary>
    ''' <param name="form"></param>
    Public Sub New(form As System.Windows.Forms.IWin32Window)
        ' Form is fixed at construction; every subclass passes it through MyBase.New.
        Me.Form = form
    End Sub

End Class
''' <summary>
''' Base class for breakpoint modules event args
''' </summary>
Public Class BreakpointCancelEventArgs
    Inherits BreakpointEventArgs

    ''' <summary>
    ''' Gets or sets a flag indicating if action is to be cancelled
    ''' </summary>
    Public Property Cancel As Boolean = False

    ''' <summary>
    ''' Instantiates a new instance of event args
    ''' </summary>
    ''' <param name="form"></param>
    Public Sub New(form As System.Windows.Forms.IWin32Window)
        ' Cancel starts False, so the action goes ahead unless a handler sets it.
        MyBase.New(form)
    End Sub

End Class
End Namespace
