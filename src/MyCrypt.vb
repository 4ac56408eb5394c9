Imports System.Security.Cryptography

''' <summary>
''' Encrypts the user and password kept in ConfigBosch.cfg (DES, Base64 text). The key is the one
''' frmConfigBosch passes to Decrypt.
''' </summary>
Public Class MyCrypt
    Public Function Encrypt(ByVal s As String, Optional ByVal key As String = "lanvavia") As String
        Using des As New DESCryptoServiceProvider, enc As ICryptoTransform = des.CreateEncryptor(KeyBytes(key), KeyBytes(key))
            Dim b As Byte() = System.Text.Encoding.UTF8.GetBytes(s)
            Return Convert.ToBase64String(enc.TransformFinalBlock(b, 0, b.Length))
        End Using
    End Function

    Public Function Decrypt(ByVal s As String, ByVal key As String) As String
        Using des As New DESCryptoServiceProvider, dec As ICryptoTransform = des.CreateDecryptor(KeyBytes(key), KeyBytes(key))
            Dim b As Byte() = Convert.FromBase64String(s)
            Return System.Text.Encoding.UTF8.GetString(dec.TransformFinalBlock(b, 0, b.Length))
        End Using
    End Function

    ''' <summary>
    ''' DES takes 8 bytes: the key is cut or padded with zeros to that length.
    ''' </summary>
    Private Function KeyBytes(ByVal key As String) As Byte()
        Dim b(7) As Byte
        Dim k As Byte() = System.Text.Encoding.UTF8.GetBytes(key)
        Array.Copy(k, b, Math.Min(8, k.Length))
        Return b
    End Function
End Class
