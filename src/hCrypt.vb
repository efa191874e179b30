Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Shared encryption helpers. Texts are encrypted with AES under a key derived from a password,
''' a salt and an iteration count (PBKDF2), and carry an HMAC, so a wrong password fails.
''' </summary>
Public Class hCrypt

    Private Const KeyLength As Integer = 32
    Private Const IVLength As Integer = 16
    Private Const MacLength As Integer = 32

    ''' <summary>
    ''' Returns Base64 of IV, cipher text and HMAC-SHA256 over both.
    ''' </summary>
    Public Shared Function EncryptStringToBase64(Text As String, Password As String, Salt As String, Iterations As Integer) As String
        Dim CryptKey() As Byte = Nothing, MacKey() As Byte = Nothing
        DeriveKeys(Password, Salt, Iterations, CryptKey, MacKey)
        Using Aes As Aes = Aes.Create
            Aes.Key = CryptKey
            Aes.GenerateIV()
            Dim Plain() As Byte = Encoding.UTF8.GetBytes(Text)
            Dim Cipher() As Byte
            Using Encryptor = Aes.CreateEncryptor
                Cipher = Encryptor.TransformFinalBlock(Plain, 0, Plain.Length)
            End Using
            Dim Data() As Byte = Aes.IV.Concat(Cipher).ToArray
            Using HMAC As New HMACSHA256(MacKey)
                Return Convert.ToBase64String(Data.Concat(HMAC.ComputeHash(Data)).ToArray)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Throws CryptographicException when the password, salt or iterations differ from the ones
    ''' the text was encrypted with, or the text was changed.
    ''' </summary>
    Public Shared Function DecryptStringFromBase64(Text As String, Password As String, Salt As String, Iterations As Integer) As String
        Dim CryptKey() As Byte = Nothing, MacKey() As Byte = Nothing
        DeriveKeys(Password, Salt, Iterations, CryptKey, MacKey)
        Dim All() As Byte = Convert.FromBase64String(Text)
        If All.Length < IVLength + MacLength Then Throw New CryptographicException("Encrypted text too short.")
        Dim Data() As Byte = All.Take(All.Length - MacLength).ToArray
        Using HMAC As New HMACSHA256(MacKey)
            If Not HMAC.ComputeHash(Data).SequenceEqual(All.Skip(Data.Length)) Then Throw New CryptographicException("Wrong password or changed text.")
        End Using
        Using Aes As Aes = Aes.Create
            Aes.Key = CryptKey
            Aes.IV = Data.Take(IVLength).ToArray
            Using Decryptor = Aes.CreateDecryptor
                Return Encoding.UTF8.GetString(Decryptor.TransformFinalBlock(Data, IVLength, Data.Length - IVLength))
            End Using
        End Using
    End Function

    Private Shared Sub DeriveKeys(Password As String, Salt As String, Iterations As Integer, ByRef CryptKey() As Byte, ByRef MacKey() As Byte)
        Using Derive As New Rfc2898DeriveBytes(If(Password, String.Empty), Encoding.UTF8.GetBytes(Salt), Iterations)
            CryptKey = Derive.GetBytes(KeyLength)
            MacKey = Derive.GetBytes(KeyLength)
        End Using
    End Sub

End Class
