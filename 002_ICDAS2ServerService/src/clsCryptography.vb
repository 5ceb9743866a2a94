Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts and decrypts the settings and passwords that both services store: AES with a key and
''' IV derived from a fixed pass phrase, cipher text as Base64. This one file is compiled into both
''' services.
''' </summary>
Public Class clsCryptography

    Private Const strPassPhrase As String = "ICDAS2.1 Cryptography"
    Private Shared ReadOnly bytSalt As Byte() = Encoding.ASCII.GetBytes("ICDAS2.1")

    Private Shared Function CreateCipher() As Aes
        Dim objAes As Aes = Aes.Create()
        Using objKey As New Rfc2898DeriveBytes(strPassPhrase, bytSalt, 1000)
            objAes.Key = objKey.GetBytes(32)
            objAes.IV = objKey.GetBytes(16)
        End Using
        Return objAes
    End Function

    Public Shared Function Encrypt(ByVal strText As String) As String
        Dim bytText As Byte() = Encoding.UTF8.GetBytes(strText)
        Using objAes As Aes = CreateCipher(), objTransform As ICryptoTransform = objAes.CreateEncryptor()
            Return Convert.ToBase64String(objTransform.TransformFinalBlock(bytText, 0, bytText.Length))
        End Using
    End Function

    Public Shared Function Decrypt(ByVal strText As String) As String
        Dim bytText As Byte() = Convert.FromBase64String(strText)
        Using objAes As Aes = CreateCipher(), objTransform As ICryptoTransform = objAes.CreateDecryptor()
            Return Encoding.UTF8.GetString(objTransform.TransformFinalBlock(bytText, 0, bytText.Length))
        End Using
    End Function

End Class
