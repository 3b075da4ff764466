Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' DES with the eight ASCII characters of the key as key and IV; the cipher text is Base64.
''' </summary>
Public NotInheritable Class DESEncrypt

    Public Shared Function Encrypt(ByVal text As String, ByVal key As String) As String
        Dim data() As Byte = Encoding.UTF8.GetBytes(text)
        Using des As New DESCryptoServiceProvider()
            Return Convert.ToBase64String(des.CreateEncryptor(Encoding.ASCII.GetBytes(key), Encoding.ASCII.GetBytes(key)).TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function

    Public Shared Function Decrypt(ByVal text As String, ByVal key As String) As String
        Dim data() As Byte = Convert.FromBase64String(text)
        Using des As New DESCryptoServiceProvider()
            Return Encoding.UTF8.GetString(des.CreateDecryptor(Encoding.ASCII.GetBytes(key), Encoding.ASCII.GetBytes(key)).TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function
End Class
