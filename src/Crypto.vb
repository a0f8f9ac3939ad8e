Imports System.Security.Cryptography
Imports System.Text

Module Crypto

    ''' <summary>
    ''' Decrypts a Base64 licence key: TripleDES (ECB, PKCS7) keyed with the MD5 hash of the
    ''' passphrase, UTF-8 plain text. Returns "" where the key is empty, not Base64 or does not
    ''' decrypt.
    ''' </summary>
    Public Function Decrypt(ByVal EncryptedText As String, ByVal Passphrase As String) As String
        Try
            Using MD5 As New MD5CryptoServiceProvider, TripleDES As New TripleDESCryptoServiceProvider
                TripleDES.Key = MD5.ComputeHash(Encoding.UTF8.GetBytes(Passphrase))
                TripleDES.Mode = CipherMode.ECB
                TripleDES.Padding = PaddingMode.PKCS7
                Dim Data As Byte() = Convert.FromBase64String(EncryptedText)
                Return Encoding.UTF8.GetString(TripleDES.CreateDecryptor().TransformFinalBlock(Data, 0, Data.Length))
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Module
