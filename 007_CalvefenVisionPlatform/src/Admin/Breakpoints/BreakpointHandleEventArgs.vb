Namespace Admin.Breakpoints
''' <summary>
''' Used to handle a XTraTab right click close event in Customer Enquiry module
''' </summary>
Public Class BreakpointHandleEventArgs
    Inherits BreakpointEventArgs

    ''' <summary>
    ''' Gets or sets a flag indicating if event is to be handled, and is subsequently cancelled
    ''' </summary>
    Public Property Handled As Boolean
    ''' <summary>
    ''' Gets or sets a value used by the handle event
    ''' </summary>
    Public Property Value As Object

    ''' <summary>
    ''' Instantiates a new instance of event args
    ''' </summary>
    ''' <param name="form"></param>
    Public Sub New(form As System.Windows.Forms.IWin32Window)
        ' Handled starts False and Value Nothing until a handler sets them.
        MyBase.New(form)
    End Sub

End Class
End Namespace
