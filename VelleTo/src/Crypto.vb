Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Converts text to Base64 TripleDES ciphertext and back, keyed by the MD5 digest of a passphrase,
''' with one shared provider and hasher reused across calls.
''' </summary>
Public Class Crypto
    Private Shared DES As New TripleDESCryptoServiceProvider
    Private Shared MD5 As New MD5CryptoServiceProvider

    Public Shared Function MD5Hash(value As String) As Byte()
        Return MD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(value))
    End Function

    Public Shared Function Encrypt(stringToEncrypt As String, key As String) As String
        ' The 16-byte MD5 digest becomes the TripleDES key, and Key and Mode are set again on
        ' every call because the provider instance is shared.
        DES.Key = MD5Hash(key)
        DES.Mode = CipherMode.ECB
        Dim Buffer As Byte() = Encoding.UTF8.GetBytes(stringToEncrypt)
        Return Convert.ToBase64String(DES.CreateEncryptor().TransformFinalBlock(Buffer, 0, Buffer.Length))
    End Function

    Public Shared Function Decrypt(encryptedString As String, key As String) As String
        Try
            DES.Key = MD5Hash(key)
            DES.Mode = CipherMode.ECB
            Dim Buffer As Byte() = Convert.FromBase64String(encryptedString)
            Return Encoding.UTF8.GetString(DES.CreateDecryptor().TransformFinalBlock(Buffer, 0, Buffer.Length))
        Catch ex As Exception
            mdlGeral.CriarLog("Não foi possível Acessar o Certificado. A Senha do Certificado ou o Certificado estão Incorretos. Verifique", "Crypto", "Decrytp", False, True, False)
            ' Any failure, such as bad Base64, a wrong key or bad padding, is logged and returns
            ' an empty string instead of throwing.
            Return ""
        End Try
    End Function

End Class
