' Holds shared helpers: AES encryption and decryption of the editor text under a string key,
' SecureString conversion and clearing, and random password generation. Encrypt and Decrypt work
' as a pair. Encrypt emits Base64 of a fresh IV followed by the ciphertext, and Decrypt splits
' that IV back off before decrypting. Failures raised inside Decrypt's Try are caught and answered
' by returning the input, so the caller shows the raw text.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text

Module Module1

    '暗号化'
    Public Function Encrypt(ByVal text As String, ByVal key As String) As String
        Dim aesAlg As Aes = Aes.Create()
        ' The UTF-8 bytes of the key become the AES key. A 16-character ASCII key gives 16 bytes,
        ' which selects AES-128. Byte lengths other than 16, 24 or 32 are rejected by the Aes
        ' class.
        aesAlg.Key = Encoding.UTF8.GetBytes(key)
        ' A new random IV on each call means encrypting the same text twice gives different
        ' output.
        aesAlg.GenerateIV()

        Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)

        Using memStream As New MemoryStream()
            ' Disposing the writer and the CryptoStream flushes the final padded block, so the
            ' MemoryStream is read only after both Using blocks close.
            Using cryptStream As New CryptoStream(memStream, encryptor, CryptoStreamMode.Write)
                Using writer As New StreamWriter(cryptStream)
                    writer.Write(text)
                End Using
            End Using

            ' The output holds the 16-byte IV followed by the ciphertext, in Base64. For example,
            ' "abc" pads to one 16-byte block, giving 32 bytes and a 44-character string.
            Return Convert.ToBase64String(aesAlg.IV.Concat(memStream.ToArray).ToArray())
        End Using

    End Function

    '平文に戻す'
    Public Function Decrypt(ByVal encryptedText As String, ByVal key As String) As String
        Dim aesAlg As Aes = Aes.Create()
        aesAlg.Key = Encoding.UTF8.GetBytes(key)

        ' BlockSize is 128 bits, so the IV is the first 128 \ 8 = 16 bytes of the decoded data.
        Dim ivLength As Integer = aesAlg.BlockSize \ 8
        Dim iv As Byte() = New Byte(ivLength - 1) {}

        Try

            Dim cipherText As Byte() = Convert.FromBase64String(encryptedText)

            ' If fewer than 16 bytes are decoded, Array.Copy throws an ArgumentException, which is
            ' handled below.
            Array.Copy(cipherText, 0, iv, 0, ivLength)
            aesAlg.IV = iv

            Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)

            Using memStream As New MemoryStream(cipherText, ivLength, cipherText.Length - ivLength)
                Using cryptStream As New CryptoStream(memStream, decryptor, CryptoStreamMode.Read)
                    Using reader As New StreamReader(cryptStream)
                        Return reader.ReadToEnd()
                    End Using
                End Using
            End Using

        Catch ex As FormatException
            ' Text that is not Base64 is treated as a plain file. Setting inf to True silences the
            ' notice, and both branches return the text unchanged.
            If My.Settings.inf = False Then
                MsgBox("平文のデータが読み込まれました" & Environment.NewLine & "このメッセージはオプションで出ないようにできます")
                Return encryptedText
            Else
                Return encryptedText
            End If
        Catch ex As ArgumentException
            MsgBox("エラー: cipherText 配列の長さが不足しています。" & Environment.NewLine & ex.Message)
            Return encryptedText
        Catch ex As CryptographicException
            ' A wrong key or altered data usually ends up here as a padding failure.
            MsgBox("例外:CryptographicExceptionの発生により、復号化できませんでした。" & Environment.NewLine & "暗号化されたテキストをそのまま表示します。")
            Return encryptedText
        Catch ex As Exception
            MsgBox("エラーが発生しました。" & Environment.NewLine & ex.Message)
            Return encryptedText
        End Try

    End Function

    '鍵の管理/削除関連'
    'メモリ上のパスワードをクリアする関数
    Public Function ConvertSecureStringToString(secureString As Security.SecureString) As String
        ' The secret is copied into an unmanaged BSTR and read back into a managed String. The
        ' BSTR is zeroed and freed in Finally even if reading fails, while the returned String
        ' itself stays in managed memory.
        Dim bstr = Marshal.SecureStringToBSTR(secureString)
        Try
            Return Marshal.PtrToStringBSTR(bstr)
        Finally
            Marshal.ZeroFreeBSTR(bstr)
        End Try
    End Function

    '安全の削除
    Public Sub ClearSecureString(ByVal secureString As Security.SecureString)
        ' Clear empties the SecureString in place, and the object can still be reused afterwards.
        secureString.Clear()
    End Sub

    'ランダムパスワードの生成'
    Public Function GenerateRandomPassword(ByVal length As Integer) As String
        '生成対象の文字候補
        Dim validCharacters As String =
"abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        Dim resultString As New System.Text.StringBuilder

        '文字の候補から選択し、対象数字分結果に追加
        For i As Integer = 1 To length
            ' GetInt32 uses a cryptographic generator and excludes the upper bound, so positions
            ' run from 0 to 61 over the 62 candidates. A length of zero or less skips the loop and
            ' returns an empty string.
            Dim itemPosition As Integer = RandomNumberGenerator.GetInt32(0, validCharacters.Length)
            resultString.Append(validCharacters(itemPosition))
        Next

        Return resultString.ToString()
    End Function

End Module
