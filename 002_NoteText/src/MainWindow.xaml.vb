Imports System.Windows.Markup
Imports System.Console

''' <summary>
''' The body is empty, so this block adds no fields, methods or handlers.
''' </summary>
Public Class MainWindow

End Class
