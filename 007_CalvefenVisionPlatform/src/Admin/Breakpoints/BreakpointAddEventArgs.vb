Imports Calvefen.Vision.Platform.Admin.Breakpoints
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Calvefen.Vision.Platform.Extensions
Imports System.Windows.Forms

Namespace Admin.Breakpoints

    ''' <summary>
    ''' Event raised when a definition for a breakpoint is 
    ''' added.
    ''' </summary>
    Public Class BreakpointAddEventArgs : Inherits BreakpointCancelEventArgs

#Region " Methods "

        Public Sub New(form As IWin32Window, source As AddActionSource)
            ' The window is handed to the cancellable base class; this class adds only the origin
            ' of the add action.
            MyBase.New(form)

            _Source = source
        End Sub

#End Region


#Region " Properties "

        Private _Source As AddActionSource

        ''' <summary>
        ''' Set only in the constructor, so every handler sees the same source.
        ''' </summary>
        Public ReadOnly Property Source As AddActionSource
            Get
                Return _Source
            End Get
        End Property

#End Region


    End Class

    ''' <summary> Attribute that marks a Breakpoint 
    ''' event (EventHandler) with its corresponding 
    ''' Breakpoint Event Category which contains the 
    ''' Breakpoint Event.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Event, AllowMultiple:=False)>
    Public Class BreakpointEventCategoryAttribute : Inherits Attribute

#Region " Methods "

        ''' <summary>
        ''' Marks the current event as being (grouped) 
        ''' part of the category specified on the 
        ''' constructor.
        ''' </summary>
        Public Sub New(CategoryName As String)
            MyBase.New()

            ' The name is kept after ToFieldName, so CategoryName returns the normalised form
            ' rather than the text passed in; compare other names in that same form.
            _CategoryName = CategoryName.ToFieldName
        End Sub

#End Region

#Region " Properties "

        Private _CategoryName As String

        Public ReadOnly Property CategoryName As String
            Get
                Return _CategoryName
            End Get
        End Property

#End Region

    End Class

End Namespace
