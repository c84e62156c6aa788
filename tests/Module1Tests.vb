Imports System.Security
Imports Note_Text
Imports Xunit

Public Class Module1Tests

    <Fact>
    Public Sub EncryptedNoteLoadsBackWithTheSameKey()
        ' Sixteen ASCII letters or digits encode to 16 UTF-8 bytes, which is a valid AES-128 key
        ' for both Encrypt and Decrypt.
        Dim key As String = GenerateRandomPassword(16)
        Dim note As String = "一行目のメモ" & Environment.NewLine & "second line"
        Dim stored As String = Encrypt(note, key)
        Assert.NotEqual(note, stored)
        Assert.Equal(note, Decrypt(stored, key))
    End Sub

    <Fact>
    Public Sub PlainFileLoadsUnchangedWhileAKeyIsSet()
        ' With inf set to True, Decrypt returns non-Base64 input without showing a message box.
        Global.Note_Text.My.Settings.inf = True
        Dim plain As String = "暗号化されていないメモ"
        ' Japanese text is not valid Base64, so Decrypt takes its FormatException path and returns
        ' the input unchanged. The 16-byte key is set before the Try block, so it must not throw.
        Assert.Equal(plain, Decrypt(plain, "abcdefghij123456"))
    End Sub

    <Fact>
    Public Sub GeneratedKeyIsSixteenAsciiLettersOrDigits()
        Dim key As String = GenerateRandomPassword(16)
        Assert.Equal(16, key.Length)
        Assert.All(key, Sub(c) Assert.True(Char.IsAsciiLetterOrDigit(c)))
    End Sub

    <Fact>
    Public Sub TypedKeyIsReadBackFromSecureString()
        Dim secure As New SecureString()
        For Each c As Char In "Key16charsABCDEF"
            secure.AppendChar(c)
        Next
        Assert.Equal("Key16charsABCDEF", ConvertSecureStringToString(secure))
    End Sub

End Class
