Imports System
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Security
Imports System.Runtime.InteropServices
Imports System.Windows

Module Module1
    Public Function Encrypt(text As String, key As String) As String
        ' return an encrypted string of the text
        Dim textBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(text) ' converting from text to bytes
        Dim keyDeriver As New Rfc2898DeriveBytes(key, 10) ' creating a random salt for the secret key
        Dim keyBytes() = keyDeriver.GetBytes(16) ' creating the secret key
        Dim ivBytes() = keyDeriver.GetBytes(8) ' creating the initialization vector
        Dim tdesprovider As New System.Security.Cryptography.TripleDESCryptoServiceProvider ' creating a Triple DES object

        Try
            Dim tdesencrypter As ICryptoTransform = tdesprovider.CreateEncryptor(keyBytes, ivBytes) ' creating encryptor
            Dim encryptedBytes() As Byte = tdesencrypter.TransformFinalBlock(textBytes, 0, textBytes.Length)
            Dim encryptedValue = Convert.ToBase64String(keyDeriver.Salt.Concat(encryptedBytes).ToArray())
            ' do cryptography and store it behind the salt in variable encryptedValue
            Return encryptedValue ' return cryptography

        Catch ex As ArgumentException ' if something went wrong then show the error
            MessageBox.Show(ex.Message, "Note Text ~", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Function

    Public Function Decrypt(encryptedText As String, key As String) As String
        ' return an normal string(not encrypted) of the encryptedtext
        Dim encryptedTextBytes() As Byte = Convert.FromBase64String(encryptedText) ' converting config file password encrypteble
        Dim tdesprovider As New System.Security.Cryptography.TripleDESCryptoServiceProvider() ' creating a Triple DES object

        Try
            Dim keyDeriver As New Rfc2898DeriveBytes(key, encryptedTextBytes.Take(10).ToArray()) ' reading the stored salt
            Dim keyBytes() = keyDeriver.GetBytes(16) ' creating the secret key
            Dim ivBytes() = keyDeriver.GetBytes(8) ' creating the initialization vector
            Dim tdesdecrypter As ICryptoTransform = tdesprovider.CreateDecryptor(keyBytes, ivBytes) ' creating decryptor
            Dim decryptedValue = System.Text.Encoding.UTF8.GetString(
                tdesdecrypter.TransformFinalBlock(encryptedTextBytes, 10, encryptedTextBytes.Length - 10)) ' decrypt the text
            Return decryptedValue 'return the normal text.

        Catch ex As ArgumentException ' if something went wrong then show the error
            MessageBox.Show(ex.Message, "Note Text ~", MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As CryptographicException ' if you entered the password wrong then show the error
            MessageBox.Show(ex.Message, "Note Text ~", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Function

    Public Function ConvertSecureStringToString(secureString As SecureString) As String
        ' Securly convert SecureString to String

        Dim unmanagedString As IntPtr = Nothing ' Allocate a globally fixed memory
        Try
            unmanagedString = Marshal.SecureStringToGlobalAllocUnicode(secureString) ' do my secure string global unicode
            Return Marshal.PtrToStringUni(unmanagedString) ' convert to string
        Finally
            Marshal.ZeroFreeGlobalAllocUnicode(unmanagedString) ' free the global memory function.
        End Try
    End Function

    Public Sub ClearSecureString(secureString As SecureString)
        ' Securly clear SecureString

        secureString.Clear() ' clear secure string
    End Sub

    Public Function GenerateRandomPassword(length As Integer) As String
        ' This function will return a random keystring.
        Dim validChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+-*#@" ' the characters the key is made of
        Dim sb As New StringBuilder()

        For innerCount As Integer = 0 To length - 1
            sb.Append(validChars(RandomNumberGenerator.GetInt32(0, validChars.Length)))
        Next

        Return sb.ToString()
    End Function
End Module
