Imports System.Security.Cryptography
Imports System.Text
Imports System.IO

''' <summary>
''' Encrypts and decrypts text with AES. Both directions derive key and IV from the same password
''' and fixed salt through Rfc2898DeriveBytes, so text produced by CryptText round-trips through
''' DecryptText.
''' </summary>
Module MOD_Crypt

    Private Const Password As String = "<PASSWORD_PLACEHOLDER>"

    Public Function CryptText(PlainText As String) As String
        ' The stored constant is used reversed, via RString.
        Dim pw As String = RString(Password)
        Dim aes As New AesManaged()

        Dim salt As Byte() = {0, 0, 0, 0, 0, 0, 0, 0}

        Dim rbpwkey As New Rfc2898DeriveBytes(pw, salt)

        ' The key bytes are drawn first and the IV bytes next from one derivation stream.
        ' DecryptText must draw them in the same order.
        aes.Key = rbpwkey.GetBytes(aes.Key.Length)
        aes.IV = rbpwkey.GetBytes(aes.IV.Length)

        Dim ms As New MemoryStream()
        Dim cryptStream As New CryptoStream(ms, aes.CreateEncryptor(), CryptoStreamMode.Write)
        Dim InBytes As Byte() = Encoding.UTF8.GetBytes(PlainText)
        cryptStream.Write(InBytes, 0, InBytes.Length)
        cryptStream.Close()

        Return Convert.ToBase64String(ms.ToArray())
    End Function

    Public Function DecryptText(CryptedText As String) As String
        Dim pw As String = RString(Password)
        Dim aes As New AesManaged()

        Dim salt As Byte() = {0, 0, 0, 0, 0, 0, 0, 0}

        Dim rbpwkey As New Rfc2898DeriveBytes(pw, salt)

        aes.Key = rbpwkey.GetBytes(aes.Key.Length)
        aes.IV = rbpwkey.GetBytes(aes.IV.Length)

        Dim ms As New MemoryStream()
        Dim cryptStream As New CryptoStream(ms, aes.CreateDecryptor(), CryptoStreamMode.Write)
        Try
            Dim InBytes As Byte() = Convert.FromBase64String(CryptedText)
            cryptStream.Write(InBytes, 0, InBytes.Length)
            cryptStream.Close()
            ' The output is read only after Close has flushed the final padded block into ms.
            Return Encoding.UTF8.GetString(ms.ToArray())
        Catch
            ' Bad Base64 or a padding error returns this marker instead of throwing.
            ' ReadLicenseFile then passes it on to EvaluateLicenseString.
            Return "*****"
        End Try

    End Function

    ''' <summary>
    ''' Returns the input reversed, for example "abc" becomes "cba".
    ''' </summary>
    Private Function RString(StrIn As String) As String
        Dim x, n As Integer
        RString = ""
        n = StrIn.Length
        For x = 1 To n
            RString = RString & StrIn(n - x)
        Next
    End Function

End Module
