Imports System.Windows.Controls

''' <summary>
''' Záhlaví okna v Dokumentech (s logem).
''' </summary>
Partial Public Class NadpisOkna : Inherits UserControl

End Class
