Namespace Licensing
Friend Class Constants

    Private Const DEFAULT_LEASE_TIME As Integer = 20
    Friend Const IndentChar As Char = " "c

    ' No public construtors
    ' we dont want client code to be able to create instances of this class
    Private Sub New()

    End Sub

    ''' <summary>
    ''' A missing OnlineLeaseTime setting converts to 0 and falls back to DEFAULT_LEASE_TIME. A
    ''' non-numeric value throws FormatException.
    ''' </summary>
    Public Shared ReadOnly Property OnlineLeaseTimeInMinutes() As Integer
        Get

            Dim timeInMinutes As Integer = Convert.ToInt32(System.Configuration.ConfigurationManager.AppSettings("OnlineLeaseTime"))
            If timeInMinutes <= 0 Then
                timeInMinutes = DEFAULT_LEASE_TIME
            End If
            Return timeInMinutes

        End Get
    End Property

End Class
End Namespace
