' Keeps a 16-character key in application settings, restores it into the password box on startup,
' and can generate a random key or export it to a text file. The Initialized handler loads Key,
' inf and inf2 into the controls, and the save button and the Closing handler write them back. The
' Key value "None" means no key is stored.
Imports System.IO
Imports System.Security
Imports System.Runtime.InteropServices
Imports System.Windows

' Window1.xaml に対するインタラクション ロジック
Partial Public Class Window1
    ''' <summary>
    ''' inf is assigned before any check, but it is only persisted when Save runs. An empty box
    ''' saves it with Key reset to "None" and leaves inf2 unwritten.
    ''' </summary>
    Private Sub btn01_Click(sender As Object, e As RoutedEventArgs) Handles btn01.Click
        Dim lengths As Integer = key.Password.Length
        My.Settings.inf = Check.IsChecked.Value
        If lengths = 0 Then
            My.Settings.Key = "None"
            My.Settings.Save()
            Exit Sub
        End If
        ' Together the two conditions accept only exactly 16 characters. For example, 15 or 17
        ' shows the count and stores nothing.
        If lengths > 16 Or lengths < 16 Then
            MsgBox("鍵データは16文字の英数字のみ指定可能です現在の文字数は" & lengths.ToString & "文字です。")
            Exit Sub
        End If
        My.Settings.Key = ConvertSecureStringToString(key.SecurePassword)
        My.Settings.inf2 = check1.IsChecked.Value
        My.Settings.Save()
        MsgBox("鍵データを保存しました" & Environment.NewLine &
               "鍵データをクリアする場合はテキストボックスを空白にしてください")
    End Sub

    Private Sub Window_Initialized(sender As Object, e As EventArgs)
        ' Skipping "None" leaves the box empty, and the empty-box rule turns it back into "None"
        ' on save.
        If My.Settings.Key <> "None" Then
            key.Password = My.Settings.Key
        End If
        Check.IsChecked = My.Settings.inf
        check1.IsChecked = My.Settings.inf2
    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        ' This follows the same length rules as the save button. inf and inf2 are written only
        ' when a 16-character key is stored.
        Dim lengths As Integer = key.Password.Length
        If lengths = 0 Then
            My.Settings.Key = "None"
            My.Settings.Save()
            Exit Sub
        End If
        If lengths > 16 Or lengths < 16 Then
            MsgBox("鍵データは16文字の英数字のみ指定可能です現在の文字数は" & lengths.ToString & "文字です。")
            Exit Sub
        End If
        My.Settings.Key = ConvertSecureStringToString(key.SecurePassword)
        My.Settings.inf = Check.IsChecked.Value
        My.Settings.inf2 = check1.IsChecked.Value
        My.Settings.Save()
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.SaveFileDialog()

        dialog.Filter = "テキストファイル (*.txt)|*.txt|すべてのファイル (*.*)|*.*"
        dialog.Title = "ファイルに保存"

        If dialog.ShowDialog() = True Then
            ' ユーザーがファイルを選択した場合の処理
            Dim filePath As String = dialog.FileName

            Try
                ' ファイルに文字列を書き込む
                File.WriteAllText(filePath, ConvertSecureStringToString(key.SecurePassword))
                MessageBox.Show("ファイルに保存しました。", "保存完了", MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                MessageBox.Show("ファイルの保存中にエラーが発生しました: " & ex.Message, "エラー", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        Dim lengths As Integer = key.Password.Length
        Dim lresult As MessageBoxResult
        ' An empty box needs no confirmation, so it is treated as Yes.
        If lengths <> 0 Then
            lresult = MessageBox.Show("既に暗号化鍵が登録されています。" & Environment.NewLine &
                                      "この処理を実行すると、現在の暗号鍵の登録は解除されます。" & Environment.NewLine &
                                      "よろしいですか?",
                                      "確認",
                                      MessageBoxButton.YesNo,
                                      MessageBoxImage.Question)
        Else
            lresult = MessageBoxResult.Yes
        End If
        If lresult = MessageBoxResult.Yes Then

            ' 16文字のランダムな英数字の文字列を生成
            Dim generatedPassword As String = GenerateRandomPassword(16)
            ' The new key is saved before the box shows it, so it persists even if nothing else is
            ' changed.
            My.Settings.Key = generatedPassword
            My.Settings.Save()
            ' 生成した文字列をSecureStringに変換してkeyに設定
            Dim securePassword As New SecureString()
            For Each c As Char In generatedPassword
                securePassword.AppendChar(c)
            Next
            ' The key goes through a SecureString and back to a plain string because
            ' PasswordBox.Password takes a string.
            key.Password = ConvertToUnsecureString(securePassword)
            MsgBox("暗号鍵を自動で生成しました" & Environment.NewLine &
             "念のため暗号鍵のエクスポートは必ず行ってください")
        ElseIf lresult = MessageBoxResult.No Then
            MessageBox.Show("処理をキャンセルしました")
        End If
    End Sub
    ''' <summary>
    ''' Copies the SecureString into unmanaged UTF-16 memory and reads it into a managed string.
    ''' Finally zeroes and frees that buffer even if reading fails.
    ''' </summary>
    Private Function ConvertToUnsecureString(securePassword As SecureString) As String
        Dim unsecureString As String
        Dim stringPointer As IntPtr = IntPtr.Zero

        Try
            stringPointer = Marshal.SecureStringToGlobalAllocUnicode(securePassword)
            unsecureString = Marshal.PtrToStringUni(stringPointer)
        Finally
            Marshal.ZeroFreeGlobalAllocUnicode(stringPointer)
        End Try

        Return unsecureString
    End Function

End Class
