Namespace Admin.Breakpoints
''' <summary>
''' Base class for Data Grid View Cell Value Changed breakpoint modules event args
''' </summary>
Public Class BreakpointCellValueChangedEventArgs(Of T)
    Inherits BreakpointEventArgs

    ''' <summary>
    ''' Gets the modified line
    ''' </summary>
    Public ReadOnly Property Line As T
    ''' <summary>
    ''' Gets the name of the modified field
    ''' </summary>
    Public ReadOnly Property FieldName As String

    ''' <summary>
    ''' Instantiates a new instance of event args
    ''' </summary>
    ''' <param name="form">Parent window</param>
    ''' <param name="line">Modified Line</param>
    ''' <param name="fieldName">Name of modified field</param>
    Public Sub New(form As System.Windows.Forms.IWin32Window, line As T, fieldName As String)
        ' Line and FieldName are set only here and cannot be reassigned by handlers.
        MyBase.New(form)
        Me.FieldName = fieldName
        Me.Line = line
    End Sub

End Class
End Namespace
