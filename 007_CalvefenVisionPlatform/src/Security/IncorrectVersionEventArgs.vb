Namespace Security

  ''' <summary>
  ''' Raised by Principal.LogIn when the database or application version does not match the one
  ''' this assembly was built for.
  ''' </summary>
  Public Class IncorrectVersionEventArgs
    Inherits EventArgs

    Public Sub New(ByVal OldDatabaseVersion As Integer, ByVal NewDatabaseVersion As Integer, _
                   ByVal OldApplicationVersion As String, ByVal NewApplicationVersion As String, _
                   ByVal IsAdministrator As Boolean, ByVal Principal As Principal)
      _OldDatabaseVersion = OldDatabaseVersion
      _NewDatabaseVersion = NewDatabaseVersion
      _OldApplicationVersion = OldApplicationVersion
      _NewApplicationVersion = NewApplicationVersion
      _IsAdministrator = IsAdministrator
      _Principal = Principal
    End Sub

    Public ReadOnly Property OldDatabaseVersion As Integer
    Public ReadOnly Property NewDatabaseVersion As Integer
    Public ReadOnly Property OldApplicationVersion As String
    Public ReadOnly Property NewApplicationVersion As String
    Public ReadOnly Property IsAdministrator As Boolean
    Public ReadOnly Property Principal As Principal

  End Class

End Namespace
