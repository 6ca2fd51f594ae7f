Imports System.Security.Cryptography
Imports System.Text

Namespace SyvoNia
''' <summary>
''' AES-256 (CBC, PKCS7) with a key derived from a pass phrase. The random IV is written in front
''' of the cipher text.
''' </summary>
Public Class AES

    Private ReadOnly mKey() As Byte

    Public Sub New(ByVal passphrase As String)
        Using sha As SHA256 = SHA256.Create()
            mKey = sha.ComputeHash(Encoding.UTF8.GetBytes(If(passphrase, "")))
        End Using
    End Sub

    Public Function Encrypt(ByVal data() As Byte) As Byte()
        Using alg As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
            alg.Key = mKey
            alg.GenerateIV()
            Using enc As ICryptoTransform = alg.CreateEncryptor()
                Dim body() As Byte = enc.TransformFinalBlock(data, 0, data.Length)
                Dim res(alg.IV.Length + body.Length - 1) As Byte
                Buffer.BlockCopy(alg.IV, 0, res, 0, alg.IV.Length)
                Buffer.BlockCopy(body, 0, res, alg.IV.Length, body.Length)
                Return res
            End Using
        End Using
    End Function

    Public Function DecryptToBytes(ByVal data() As Byte) As Byte()
        Using alg As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
            alg.Key = mKey
            Dim iv(alg.BlockSize \ 8 - 1) As Byte
            Buffer.BlockCopy(data, 0, iv, 0, iv.Length)
            alg.IV = iv
            Using dec As ICryptoTransform = alg.CreateDecryptor()
                Return dec.TransformFinalBlock(data, iv.Length, data.Length - iv.Length)
            End Using
        End Using
    End Function

    Public Function DecryptFromBase64(ByVal data As String) As String
        Return Encoding.UTF8.GetString(DecryptToBytes(Convert.FromBase64String(data)))
    End Function

End Class
End Namespace
