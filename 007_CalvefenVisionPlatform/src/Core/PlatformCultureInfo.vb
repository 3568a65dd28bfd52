Imports System.Globalization

Namespace Core

    ''' <summary>
    ''' The formats the platform shows dates and times in, taken from the current culture.
    ''' </summary>
    Public NotInheritable Class PlatformCultureInfo

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The current culture's short time pattern, e.g. "h:mm tt" or "HH:mm".
        ''' </summary>
        Public Shared ReadOnly Property CurrentTimeFormat As String
            Get
                Return CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern
            End Get
        End Property

    End Class

End Namespace
