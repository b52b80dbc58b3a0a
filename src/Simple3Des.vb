Imports System.Security.Cryptography

''' <summary>
''' TripleDES (CBC, PKCS7) over UTF-16LE text. The key is the SHA1 hash of the key text, padded with
''' zeros to 24 bytes; the IV is the first 8 bytes of the SHA1 hash of the empty text.
''' </summary>
Public NotInheritable Class Simple3Des

    Private TripleDes As New TripleDESCryptoServiceProvider

    Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
        Dim sha1 As New SHA1CryptoServiceProvider
        Dim hash() As Byte = sha1.ComputeHash(System.Text.Encoding.Unicode.GetBytes(key))
        ReDim Preserve hash(length - 1)
        Return hash
    End Function

    Public Sub New(ByVal key As String)
        TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
        TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
    End Sub

    ''' <summary>
    ''' Takes the Base64 text and returns the plain text.
    ''' </summary>
    Public Function DecryptData(ByVal encryptedtext As String) As String
        Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)
        Dim ms As New System.IO.MemoryStream
        Dim decStream As New CryptoStream(ms, TripleDes.CreateDecryptor(), CryptoStreamMode.Write)
        decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
        decStream.FlushFinalBlock()
        Return System.Text.Encoding.Unicode.GetString(ms.ToArray)
    End Function

End Class

''' <summary>
''' Decrypts the password line of configuracion.ini through the module's wrapper.
''' </summary>
Public Class EncryptionHelper

    Public Shared Function Decrypt(ByVal text As String) As String
        Return wrapper.DecryptData(text)
    End Function

End Class
