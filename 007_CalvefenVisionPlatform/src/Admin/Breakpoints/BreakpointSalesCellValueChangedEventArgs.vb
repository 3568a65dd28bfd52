Namespace Admin.Breakpoints
''' <summary>
''' Extends <see cref="BreakpointCellValueChangedEventArgs(Of T)">BreakpointCellValueChangedEventArgs</see>
''' </summary>
Public Class BreakpointSalesCellValueChangedEventArgs(Of T)
    Inherits BreakpointCellValueChangedEventArgs(Of T)

    ''' <summary>
    ''' Gets or sets indicating whether to show alternates when product changed
    ''' </summary>
    Public Property ShowAlternates As Boolean
    ''' <summary>
    ''' Gets or sets indicating whether to show associates when product changed
    ''' </summary>
    Public Property ShowAssociates As Boolean

    ''' <summary>
    ''' Property indicating whether to skip the prompt for replacement product
    ''' </summary>
    Public Property PromptForReplacementProduct As Boolean

    ''' <summary>
    ''' Instantiates a new instance of event args
    ''' </summary>
    ''' <param name="form">Parent form</param>
    ''' <param name="line">Modified Line</param>
    ''' <param name="fieldName">Name of modified field</param>
    Public Sub New(form As System.Windows.Forms.IWin32Window, line As T, fieldName As String)
        ' ShowAlternates, ShowAssociates and PromptForReplacementProduct all start False; nothing
        ' here sets them.
        MyBase.New(form, line, fieldName)
    End Sub

End Class

''' <summary>
''' Adds ShowSourceFrom to the sales cell args; every other member is inherited.
''' </summary>
Public Class BreakpointSalesDeliveryInvoiceCellValueChangedEventArgs(Of T)
    Inherits BreakpointSalesCellValueChangedEventArgs(Of T)

    ''' <summary>
    ''' Gets or sets indicating whether to show the source 
    ''' </summary>
    Public Property ShowSourceFrom As Boolean

    ''' <summary>
    ''' Instantiates a new instance of event args
    ''' </summary>
    ''' <param name="form">Parent form</param>
    ''' <param name="line">Modified Line</param>
    ''' <param name="fieldName">Name of modified field</param>
    Public Sub New(form As System.Windows.Forms.IWin32Window, line As T, fieldName As String)
        ' Passes straight through; ShowSourceFrom starts False like the inherited flags.
        MyBase.New(form, line, fieldName)
    End Sub

End Class
End Namespace
