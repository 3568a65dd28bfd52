Imports System.Security.Cryptography
Imports System.Text

Namespace Security

  ''' <summary>
  ''' Salted SHA1 hashes of passwords and of licence data. A hash is the Base64 text of an 8 byte
  ''' random salt followed by SHA1(salt + UTF8 text), so the same text never hashes the same twice
  ''' and compareHash reads the salt back from the stored hash.
  ''' </summary>
  Public Module PasswordHash

    Private Const SALT_LENGTH As Integer = 8

    Public Function createHash(ByVal password As String) As String
      Return createSaltedSHA1Hash(password)
    End Function

    Public Function createSaltedSHA1Hash(ByVal text As String) As String
      Dim salt(SALT_LENGTH - 1) As Byte
      Using rng As New RNGCryptoServiceProvider
        rng.GetBytes(salt)
      End Using
      Return Convert.ToBase64String(salt.Concat(SaltedSHA1(salt, text)).ToArray)
    End Function

    ''' <summary>
    ''' True when hash was made from text by createHash or createSaltedSHA1Hash.
    ''' </summary>
    Public Function compareHash(ByVal text As String, ByVal hash As String) As Boolean
      Dim stored As Byte()
      Try
        stored = Convert.FromBase64String(hash)
      Catch ex As FormatException
        Return False
      End Try
      If stored.Length <= SALT_LENGTH Then Return False
      Dim salt As Byte() = stored.Take(SALT_LENGTH).ToArray
      Return SaltedSHA1(salt, text).SequenceEqual(stored.Skip(SALT_LENGTH))
    End Function

    Private Function SaltedSHA1(ByVal salt As Byte(), ByVal text As String) As Byte()
      Using sha As SHA1 = SHA1.Create()
        Return sha.ComputeHash(salt.Concat(Encoding.UTF8.GetBytes(If(text, String.Empty))).ToArray)
      End Using
    End Function

  End Module

End Namespace
