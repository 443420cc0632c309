Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts stored passwords with a pass phrase, in place: Encrypt turns plain text into Base64
''' cipher text and Decrypt turns it back. The key and IV are drawn from the pass phrase, so the
''' same phrase always gives the same text and any instance with that phrase can read it. An empty
''' string stays empty both ways.
''' </summary>
Public Class Encryption
    Public Const DefaultPassPhrase As String = "CommonLibrary.Encryption"

    Private ReadOnly _bytKey As Byte()
    Private ReadOnly _bytIV As Byte()

    Public Sub New()
        Me.New(DefaultPassPhrase)
    End Sub

    Public Sub New(ByVal sPassPhrase As String)
        Using sha As SHA256 = SHA256.Create()
            _bytKey = sha.ComputeHash(Encoding.UTF8.GetBytes(sPassPhrase))
        End Using
        Using md5 As MD5 = MD5.Create()
            _bytIV = md5.ComputeHash(Encoding.UTF8.GetBytes(sPassPhrase))
        End Using
    End Sub

    Public Sub Encrypt(ByRef sText As String)
        If String.IsNullOrEmpty(sText) Then sText = "" : Exit Sub
        Using aes As Aes = Aes.Create()
            Using enc As ICryptoTransform = aes.CreateEncryptor(_bytKey, _bytIV)
                Dim bytPlain As Byte() = Encoding.UTF8.GetBytes(sText)
                sText = Convert.ToBase64String(enc.TransformFinalBlock(bytPlain, 0, bytPlain.Length))
            End Using
        End Using
    End Sub

    ''' <summary>Throws when sText is not text that Encrypt made with this pass phrase.</summary>
    Public Sub Decrypt(ByRef sText As String)
        If String.IsNullOrEmpty(sText) Then sText = "" : Exit Sub
        Using aes As Aes = Aes.Create()
            Using dec As ICryptoTransform = aes.CreateDecryptor(_bytKey, _bytIV)
                Dim bytCipher As Byte() = Convert.FromBase64String(sText)
                sText = Encoding.UTF8.GetString(dec.TransformFinalBlock(bytCipher, 0, bytCipher.Length))
            End Using
        End Using
    End Sub
End Class
