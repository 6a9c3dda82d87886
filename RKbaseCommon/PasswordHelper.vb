Imports System.Security.Cryptography
Imports System.Text

''' <summary>Salted one-way password hashes (Base64 of SHA-256 over the password and the salt).</summary>
Public Class PasswordHelper
    Private Const SaltChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"

    ''' <summary>
    ''' Each random byte picks a character by its value mod 62: byte 200 gives index 14, "O". A
    ''' length of 0 gives "".
    ''' </summary>
    Public Shared Function CreateSalt(ByVal length As Integer) As String
        Dim bytes(length - 1) As Byte
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(bytes)
        End Using
        Return New String(bytes.Select(Function(b) SaltChars(b Mod SaltChars.Length)).ToArray())
    End Function

    Public Shared Function CreatePassword(ByVal password As String, ByVal salt As String) As String
        Using sha As SHA256 = SHA256.Create()
            ' The salt is appended to the password before UTF-8 encoding; a Nothing part adds
            ' nothing to the text.
            Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(password & salt)))
        End Using
    End Function

    Public Shared Function CheckPassword(ByVal storedHash As String, ByVal salt As String, ByVal entered As String) As Boolean
        ' The computed hash is always 44 Base64 characters, so a Nothing or empty stored hash
        ' never matches.
        Return storedHash = CreatePassword(If(entered, ""), If(salt, ""))
    End Function
End Class
