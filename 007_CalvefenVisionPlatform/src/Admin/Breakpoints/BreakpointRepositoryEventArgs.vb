Namespace Admin.Breakpoints
''' <summary>
''' Base class for Data Grid View Cell Repository Item breakpoint modules event args
''' </summary>
Public Class BreakpointCellRepositoryEventArgs(Of T)
    Inherits BreakpointEventArgs

    ''' <summary>
    ''' Gets the line modified
    ''' </summary>
    Public ReadOnly Property Line As T
    ''' <summary>
    ''' Gets the name of the modified field
    ''' </summary>
    Public ReadOnly Property FieldName As String
    ''' <summary>
    ''' Gets or sets a flag indicating if repository item has been handled, and subsequent processing is to be cancelled
    ''' </summary>
    Public Property Handled As Boolean = False

    ''' <summary>
    ''' Instantiates a new instance of event args
    ''' </summary>
    ''' <param name="form">Parent form</param>
    ''' <param name="line">Modified Line</param>
    ''' <param name="fieldName">Name of modified field</param>
    Public Sub New(form As System.Windows.Forms.IWin32Window, line As T, fieldName As String)
        ' Handled starts False, so processing continues unless a handler sets it.
        MyBase.New(form)
        Me.FieldName = fieldName
        Me.Line = line
    End Sub

End Class

''' <summary>
''' Base class for Data Grid View Cell Repository Item breakpoint modules event args
''' </summary>
Public Class BreakpointCellRepositoryClickEventArgs(Of T)
    Inherits BreakpointEventArgs

    ''' <summary>
    ''' Gets the line modified
    ''' </summary>
    Public ReadOnly Property Line As T
    ''' <summary>
    ''' Gets the name of the modified field
    ''' </summary>
    Public ReadOnly Property FieldName As String
    ''' <summary>
    ''' Gets reference to editor
    ''' </summary>
    Public ReadOnly Property Editor As Object

    ''' <summary>
    ''' Instantiates a new instance of event args
    ''' </summary>
    ''' <param name="form">Parent form</param>
    ''' <param name="line">Modified Line</param>
    ''' <param name="fieldName">Name of modified field</param>
    Public Sub New(form As System.Windows.Forms.IWin32Window, editor As Object, line As T, fieldName As String)
        ' Editor comes before line, unlike the other grid args. Editor is typed Object, so
        ' handlers must cast it. Line and FieldName are declared here, not inherited.
        MyBase.New(form)
        Me.Editor = editor
        Me.FieldName = fieldName
        Me.Line = line
    End Sub

End Class


End Namespace
