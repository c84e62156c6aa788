' Runs a single-window text editor. Buttons open, create, save-as and overwrite text files shown
' in the Text box, and the font size follows a slider that is kept in application settings. Files
' pass through the Module1 Encrypt and Decrypt helpers whenever My.Settings.Key is 16 characters
' long: loading then tries to decrypt, and saving encrypts only when My.Settings.inf2 is set. The
' fields filepath and filesave are shared by the handlers. filepath names the file an overwrite
' save targets, and filesave records whether the text matches what was last loaded or saved.
' Closing the window checks filesave and may cancel the close.
Imports System.ComponentModel
Imports System.IO
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls

Public Class MainWindow : Inherits Window

    Private currentFilePath As String = ""
    ''' <summary>
    ''' Path used by the overwrite save and by the closing prompt. An empty string means the text
    ''' has no file yet, so those paths ask for a name.
    ''' </summary>
    Private filepath As String = ""
    ''' <summary>
    ''' True while the text matches the last load, save or reset, and Text_TextChanged clears it. It
    ''' is declared without a type, so the field is an Object holding a Boolean.
    ''' </summary>
    Private filesave = True

    'ボタンの機能
    '===============================================================================
    'ファイル読込'
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Dim openDialog As New OpenFileDialog()
        openDialog.Filter = "テキスト ファイル (*.txt)|*.txt|すべてのファイル (*.*)|*.*"
        Dim dialogResult As Boolean? = openDialog.ShowDialog()

        ' ShowDialog returns a nullable Boolean. Comparing it with True succeeds only for OK, so
        ' Cancel or Nothing skip the load.
        If dialogResult = True Then
            LoadTextFromFile(openDialog.FileName)
            ' Set after loading because assigning Text.Text raises TextChanged, which would
            ' otherwise leave the freshly loaded file marked unsaved.
            filesave = True
        End If
        filepath = openDialog.FileName
        Dim filename = System.IO.Path.GetFileName(filepath)

        Label2.Content = "Load File: " & filename
    End Sub

    '新規作成'
    Private Sub open_Click(sender As Object, e As RoutedEventArgs) Handles open.Click
        Label2.Content = "Load File: New File"
        ' Clearing the box raises TextChanged, so filesave is reset below it to mark the empty
        ' document as saved.
        Text.Text = ""
        currentFilePath = ""
        filepath = ""
        filesave = True
    End Sub

    'コード'
    Private Sub LoadTextFromFile(loadPath As String)
        Try
            ' ReadToEnd takes the whole file as one string. StreamReader honours a byte-order mark
            ' and otherwise reads UTF-8.
            Using reader As New StreamReader(loadPath)
                Text.Text = reader.ReadToEnd()
            End Using


        Catch ex As Exception
            MessageBox.Show($"テキストの読み込みエラー: {ex.Message}")
        End Try

        ' A 16-character key turns on decryption. Any other length, including the 4-character
        ' "None", leaves the loaded text as it is. Decrypt returns its input unchanged when the
        ' text is not Base64, so plain files still open.
        Dim key As String = My.Settings.Key
        Select Case key.Length
            Case 16
                Text.Text = Decrypt(Text.Text, key)
        End Select

    End Sub

    '名前を付けて保存'
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        ' SaveData starts as the plain text and is replaced only when the key is 16 characters and
        ' inf2 is on. For example, an 8-character key matches no Case, so the file is written as
        ' plain text.
        Dim SaveData = Text.Text
        If My.Settings.Key = "None" Then
            SaveData = Text.Text
        Else
            Dim key As String = My.Settings.Key
            Select Case key.Length
                Case 16
                    If My.Settings.inf2 Then
                        SaveData = Encrypt(Text.Text, key)
                    Else
                        SaveData = Text.Text
                    End If
            End Select
        End If
        Dim saveDialog As New SaveFileDialog()
        saveDialog.Filter = "テキスト ファイル (*.txt)|*.txt|すべてのファイル (*.*)|*.*"
        Dim dialogResult As Boolean? = saveDialog.ShowDialog()

        ' AndAlso skips the write when the dialog is cancelled. filesave becomes True only when
        ' SaveTextToFile reports success.
        If dialogResult = True AndAlso SaveTextToFile(saveDialog.FileName, SaveData) Then
            filesave = True
        End If
    End Sub

    ''' <summary>
    ''' Writes the string to the path, replacing any existing file, and returns True on success. Any
    ''' exception is shown in a message box and reported as False, so callers can keep the document
    ''' marked unsaved or cancel closing.
    ''' </summary>
    Private Function SaveTextToFile(savePath As String, textToSave As String) As Boolean
        Try
            Using writer As New StreamWriter(savePath)
                writer.Write(textToSave)
            End Using
            Return True
        Catch ex As Exception
            MessageBox.Show($"テキストの保存エラー: {ex.Message}")
            Return False
        End Try
    End Function

    '実行時に呼び出し'
    Private Sub Grid_Initialized(sender As Object, e As EventArgs)
        ' 改行を有効にする
        Text.AcceptsReturn = True
    End Sub

    'スライダーの設定'
    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        ' The slider value is applied only when this button is pressed; moving the slider alone
        ' leaves the font unchanged.
        Text.FontSize = slider.Value
    End Sub

    'オプション画面に遷移'
    Private Sub conf_Click(sender As Object, e As RoutedEventArgs) Handles conf.Click
        Dim optionWindow As New Window1
        optionWindow.Show()
    End Sub

    'スライダーの値をアプリケーション設定に保持'
    Private Sub Window_Closed(sender As Object, e As EventArgs)
        ' Stored on close and read back in Window_Loaded, so the chosen size carries over to the
        ' next run.
        My.Settings.Fontsize = slider.Value
        My.Settings.Save()
    End Sub

    '実行時に呼ばれデータをロード'
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Text.Text = ""
        ' Assigning Text.Text just above raises TextChanged, so filesave is set back to True after
        ' it.
        filesave = True
        slider.Value = My.Settings.Fontsize
        Text.FontSize = slider.Value
    End Sub

    '文字が入力された時に実行'
    Private Sub Text_TextChanged(sender As Object, e As TextChangedEventArgs) Handles Text.TextChanged
        'ファイルを保存済みか判断'
        filesave = False
    End Sub

    'ファイルが未保存なら保存を促す'
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        ' Only an unsaved document triggers the prompt. Answering No matches no Case, so e.Cancel
        ' stays False and the window closes, discarding the text.
        If filesave <> True Then
            Dim result As MessageBoxResult = MessageBox.Show("ファイルが保存されていません" & Environment.NewLine & "ファイルを保存しますか？" & Environment.NewLine & "保存しない場合、入力した内容は破棄されます", "確認", MessageBoxButton.YesNo, MessageBoxImage.Question)
            Select Case result
                Case MessageBoxResult.Yes
                    '名前を付けて保存'
                    Dim key As String = My.Settings.Key


                    ' With no known file the user picks a name. Cancelling that dialog, or a
                    ' failed write, sets e.Cancel and keeps the window open.
                    If filepath = "" Then
                        Dim SaveData = Text.Text
                        If My.Settings.Key = "None" Then
                            SaveData = Text.Text
                        Else
                            Select Case key.Length
                                Case 16
                                    If My.Settings.inf2 Then
                                        SaveData = Encrypt(Text.Text, key)
                                    Else
                                        SaveData = Text.Text
                                    End If
                            End Select
                        End If
                        Dim saveDialog As New SaveFileDialog()
                        saveDialog.Filter = "テキスト ファイル (*.txt)|*.txt|すべてのファイル (*.*)|*.*"
                        Dim dialogResult As Boolean? = saveDialog.ShowDialog()

                        If dialogResult = True Then
                            e.Cancel = Not SaveTextToFile(saveDialog.FileName, SaveData)
                        Else
                            e.Cancel = True
                        End If
                    Else
                        Dim SaveData = Text.Text
                        If My.Settings.Key = "None" Then
                            SaveData = Text.Text
                        Else
                            Select Case key.Length
                                Case 16
                                    If My.Settings.inf2 Then
                                        SaveData = Encrypt(Text.Text, key)
                                    Else
                                        SaveData = Text.Text
                                    End If
                            End Select
                        End If
                        ' With a known file the text is overwritten in place, and a failed write
                        ' cancels the close.
                        e.Cancel = Not SaveTextToFile(filepath, SaveData)
                        If Not e.Cancel Then MessageBox.Show("ファイルが保存されました。")
                    End If

                    ' Records the outcome, so a cancelled close leaves the document marked
                    ' unsaved.
                    filesave = Not e.Cancel
            End Select
        End If

    End Sub

    '上書き保存用ボタン'
    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
        Dim key As String = My.Settings.Key
        ' Starts False, so filesave changes only after a write that succeeds.
        Dim saved As Boolean
        If filepath = "" Then
            Dim SaveData = Text.Text
            If My.Settings.Key = "None" Then
                SaveData = Text.Text
            Else
                Select Case key.Length
                    Case 16
                        If My.Settings.inf2 Then
                            SaveData = Encrypt(Text.Text, key)
                        Else
                            SaveData = Text.Text
                        End If
                End Select
            End If
            Dim saveDialog As New SaveFileDialog()
            saveDialog.Filter = "テキスト ファイル (*.txt)|*.txt|すべてのファイル (*.*)|*.*"
            Dim dialogResult As Boolean? = saveDialog.ShowDialog()

            If dialogResult = True Then
                saved = SaveTextToFile(saveDialog.FileName, SaveData)
            End If

            ' FileName is empty after a cancelled dialog, so filepath stays empty and the next
            ' overwrite asks again. Once a name is chosen, later overwrites go straight to that
            ' file.
            filepath = saveDialog.FileName
            Dim filename = System.IO.Path.GetFileName(filepath)
            Label2.Content = "Load File: " & filename
        Else
            Dim SaveData = Text.Text
            If My.Settings.Key = "None" Then
                SaveData = Text.Text
            Else
                Select Case key.Length
                    Case 16
                        If My.Settings.inf2 Then
                            SaveData = Encrypt(Text.Text, key)
                        Else
                            SaveData = Text.Text
                        End If
                End Select
            End If
            saved = SaveTextToFile(filepath, SaveData)
            If saved Then MessageBox.Show("ファイルが保存されました。")
        End If

        If saved Then filesave = True
    End Sub
End Class
