Namespace Admin.Breakpoints
''' <summary>
''' Exception thrown from breakpoint events are wrapped into this class
''' </summary>
Public Class BreakpointException
    Inherits Exception

    ''' <summary>
    ''' The caught exception is kept as InnerException; Message only names the breakpoint.
    ''' </summary>
    Public Sub New(Breakpoint As String, ex As Exception)
        MyBase.New($"Error thrown in breakpoint: {Breakpoint}.", ex)
    End Sub

End Class
End Namespace
