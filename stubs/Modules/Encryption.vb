' Stand-in for the sibling module SelviRex.Modules.Encryption, which can't be had here. It really
' encrypts: AES with a key fixed in this stub, the result as Base64 text.
Imports System.Security.Cryptography
Imports System.Text

Namespace Encryption
    Public Class EncryptionLegacy
        Private Shared ReadOnly Key As Byte() = SHA256.HashData(Encoding.UTF8.GetBytes("stubs/Modules stand-in key"))

        Public Function EncryptData(PlainText As String) As String
            Using Cipher = Aes.Create()
                Cipher.Key = Key
                Dim Encrypted = Cipher.EncryptCbc(Encoding.UTF8.GetBytes(PlainText), New Byte(15) {})
                Return Convert.ToBase64String(Encrypted)
            End Using
        End Function

        ''' <summary>
        ''' Text that is not this cipher's output, such as a plain password, comes back unchanged.
        ''' </summary>
        Public Function DecryptData(CipherText As String) As String
            Try
                Using Cipher = Aes.Create()
                    Cipher.Key = Key
                    Return Encoding.UTF8.GetString(Cipher.DecryptCbc(Convert.FromBase64String(CipherText), New Byte(15) {}))
                End Using
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is CryptographicException
                Return CipherText
            End Try
        End Function
    End Class
End Namespace
