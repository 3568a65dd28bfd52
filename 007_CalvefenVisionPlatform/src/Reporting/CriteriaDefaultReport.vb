Namespace Reporting

    ''' <summary>
    ''' Criteria object to define a new report
    ''' </summary>
    <Serializable()> _
    Public Class CriteriaDefaultReport

        ''' <summary>
        ''' Stores the arguments as given with no checks, so passing Nothing overwrites the
        ''' String.Empty initializer and the matching property then returns Nothing.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal template As String)
            _name = name
            _template = template
        End Sub

        Private _name As String = String.Empty
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>
        ''' Both fields are set only by the constructor, so an instance never changes after it is
        ''' created.
        ''' </summary>
        Private _template As String = String.Empty
        Public ReadOnly Property Template As String
            Get
                Return _template
            End Get
        End Property

    End Class

End Namespace
