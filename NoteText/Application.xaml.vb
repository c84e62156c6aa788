''' <summary>
''' The startup window is set by StartupUri in Application.xaml.
''' </summary>
Public Class Application

    ' Application レベルのイベント (例: Startup、Exit、DispatcherUnhandledException)
    ' は、このファイルで処理できます。

End Class
