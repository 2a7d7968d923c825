Imports System.Windows.Controls

''' <summary>
''' Pozadí pro pruhy, záhlaví a zápatí oken, která mohou nést logo.
''' Typicky se vkládá do <see cref="Windows.DataTemplate"/> pod logo.
''' </summary>
Partial Public Class NadpisOknaPozadi : Inherits UserControl

End Class
