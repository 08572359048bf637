Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts the database user and password that sam.ini keeps under [database] evlavel and tdf.
''' AES with a key derived from a fixed phrase; each value gets its own IV, written in front of the
''' cipher text, and the whole is Base64. Decrypt returns "" for text that is not Encrypt's output.
''' </summary>
Public Class KDEncryption

    Private Shared Function CreateAes() As Aes
        Dim oKey As New Rfc2898DeriveBytes("GalvoNix.KHData", Encoding.UTF8.GetBytes("KDEncryption"), 1000)
        Dim oAes As Aes = Aes.Create()
        oAes.Key = oKey.GetBytes(32)
        Return oAes
    End Function

    Public Shared Function Encrypt(ByVal sText As String) As String
        If sText Is Nothing Then sText = ""
        Using oAes As Aes = CreateAes()
            oAes.GenerateIV()
            Dim vPlain As Byte() = Encoding.UTF8.GetBytes(sText)
            Dim vCipher As Byte() = oAes.CreateEncryptor().TransformFinalBlock(vPlain, 0, vPlain.Length)
            Return Convert.ToBase64String(oAes.IV.Concat(vCipher).ToArray())
        End Using
    End Function

    Public Shared Function Decrypt(ByVal sText As String) As String
        Try
            Dim vData As Byte() = Convert.FromBase64String(sText)
            Using oAes As Aes = CreateAes()
                oAes.IV = vData.Take(16).ToArray()
                Dim vPlain As Byte() = oAes.CreateDecryptor().TransformFinalBlock(vData, 16, vData.Length - 16)
                Return Encoding.UTF8.GetString(vPlain)
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
