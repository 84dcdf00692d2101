Imports System.Text
Imports System.IO
Imports System.Security.Cryptography

Public Class CryptoHelper
    Private Const Iterations As Int32 = 100000
    Private Const KeySize As Int32 = 16 ' in bytes (128 bits)
    ' In a production scenario, a random unique salt would be used per encryption. Here it is hardcoded.
    Private Shared ReadOnly Salt As Byte() = Encoding.UTF8.GetBytes("YourUniqueSalt123")

    ''' <summary>
    ''' Expects "&lt;base64 IV&gt;:&lt;base64 ciphertext&gt;". The passphrase, salt, iteration count
    ''' and key size must match those used to encrypt.
    ''' </summary>
    Public Shared Function DecryptString(cipherText As String, passphrase As String) As String
        ' Split the combined cipher text into IV and the encrypted portion.
        Dim parts = cipherText.Split(":"c)
        ' Base64 never contains ':', so a valid input splits into exactly two parts.
        If parts.Length <> 2 Then
            Throw New FormatException("Invalid cipher text format. Expected '<IV>:<Ciphertext>'.")
        End If
        Dim ivBase64 As String = parts(0)
        Dim encryptedBase64 As String = parts(1)

        Dim iv As Byte() = Convert.FromBase64String(ivBase64)
        Dim cipherBytes As Byte() = Convert.FromBase64String(encryptedBase64)

        ' Re-derive the key from the passphrase and salt.
        Dim keyDerivation As New Rfc2898DeriveBytes(passphrase, Salt, Iterations)
        ' PBKDF2 with 100000 iterations yields a 16-byte key, which means AES-128.
        Dim key As Byte() = keyDerivation.GetBytes(KeySize)

        Dim aesAlg As Aes = Aes.Create()
        aesAlg.Mode = CipherMode.CBC
        aesAlg.Padding = PaddingMode.PKCS7
        aesAlg.Key = key
        ' The IV must be 16 bytes, the AES block size.
        aesAlg.IV = iv

        Using decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)
            Using msDecrypt As New MemoryStream(cipherBytes)
                Using csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
                    Using srDecrypt As New StreamReader(csDecrypt, Encoding.UTF8)
                        ' A wrong passphrase usually surfaces here as a CryptographicException
                        ' from the padding check.
                        Return srDecrypt.ReadToEnd()
                    End Using
                End Using
            End Using
        End Using
    End Function

End Class
