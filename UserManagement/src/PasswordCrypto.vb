Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts a value with AES under a key text, as the picture links carry their values. The AES key
''' is the SHA-256 of the key text and the IV its MD5, so the same value and key always give the
''' same Base64 text, which the picture handler decrypts with the same key text.
''' </summary>
Public Class PasswordCrypto

    Public Shared Function Encrypt(ByVal Value As String, ByVal Key As String) As String
        Using Cipher As Aes = Aes.Create()
            Using KeyHash As SHA256 = SHA256.Create(), IVHash As MD5 = MD5.Create()
                Cipher.Key = KeyHash.ComputeHash(Encoding.UTF8.GetBytes(Key))
                Cipher.IV = IVHash.ComputeHash(Encoding.UTF8.GetBytes(Key))
            End Using
            Dim PlainBytes As Byte() = Encoding.UTF8.GetBytes(If(Value, ""))
            Using Encryptor As ICryptoTransform = Cipher.CreateEncryptor()
                Return Convert.ToBase64String(Encryptor.TransformFinalBlock(PlainBytes, 0, PlainBytes.Length))
            End Using
        End Using
    End Function

End Class
