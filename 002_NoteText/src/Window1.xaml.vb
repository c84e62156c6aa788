Imports System.Windows.Markup

''' <summary>
''' The body is empty, so this block adds no fields, methods or handlers.
''' </summary>
Public Class Window1

End Class
