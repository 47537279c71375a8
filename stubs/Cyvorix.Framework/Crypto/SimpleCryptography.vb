' Stands in for the maker's framework's SimpleCryptography (Cyvorix.Framework.Crypto): symmetric
' encryption of short texts such as stored passwords. Here AES-256 in CBC mode, Base64 text out.
Imports System.Security.Cryptography
Imports System.Text

Namespace Crypto

    Public Class SimpleCryptography
        Private ReadOnly _Key As Byte()
        Private ReadOnly _IV As Byte()

        ''' <summary>keyAndIv is "Base64(32-byte key),Base64(16-byte IV)".</summary>
        Public Sub New(keyAndIv As String)
            If String.IsNullOrEmpty(keyAndIv) Then Throw New ArgumentNullException("keyAndIv")
            Dim parts = keyAndIv.Split(","c)
            If parts.Length <> 2 Then Throw New ArgumentException("Expected ""key,iv"" in Base64.", "keyAndIv")
            _Key = Convert.FromBase64String(parts(0).Trim)
            _IV = Convert.FromBase64String(parts(1).Trim)
        End Sub

        Public Function Encrypt(plainText As String) As String
            If plainText Is Nothing Then Return Nothing
            Using aes As Aes = CreateAes()
                Return Convert.ToBase64String(aes.EncryptCbc(Encoding.UTF8.GetBytes(plainText), _IV))
            End Using
        End Function

        ''' <summary>An empty text (a value stored before any was set) decrypts to an empty text.</summary>
        Public Function Decrypt(cipherText As String) As String
            If String.IsNullOrEmpty(cipherText) Then Return cipherText
            Using aes As Aes = CreateAes()
                Return Encoding.UTF8.GetString(aes.DecryptCbc(Convert.FromBase64String(cipherText), _IV))
            End Using
        End Function

        Private Function CreateAes() As Aes
            Dim aes As Aes = Aes.Create()
            aes.Key = _Key
            Return aes
        End Function
    End Class

End Namespace
