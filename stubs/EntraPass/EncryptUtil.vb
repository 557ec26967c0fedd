' Stands in for the EntraPass SDK's EntraPass.Util.EncryptUtil (019 Kantech encrypts its SmartLink login with it):
' Encrypt(text, key) = Base64 of AES-256-CBC over the UTF-8 text, key and IV taken from SHA-256 of the key.
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.EntraPass.Util

    Public Class EncryptUtil
        Public Function Encrypt(sText As String, sKey As String) As String
            Dim baHash = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(sKey))
            Using aes As Aes = Aes.Create()
                aes.Key = baHash
                aes.IV = baHash.Take(16).ToArray()
                Dim baIn = Encoding.UTF8.GetBytes(sText)
                Return Convert.ToBase64String(aes.CreateEncryptor().TransformFinalBlock(baIn, 0, baIn.Length))
            End Using
        End Function
    End Class

End Namespace
