Namespace Reporting

    ''' <summary>
    ''' Marks a report parameter property as chosen by a selection of the named kind (for example
    ''' "Transaction") rather than by a parameter control.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)> _
    Public Class ReportSelectionAttribute
        Inherits Attribute

        Public Sub New(ByVal selectionType As String)
            _selectionType = selectionType
        End Sub

        Private _selectionType As String

        Public ReadOnly Property SelectionType() As String
            Get
                Return _selectionType
            End Get
        End Property

    End Class

End Namespace
