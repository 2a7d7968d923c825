Imports System.Windows.Controls

Partial Public Class SearchResults : Inherits UserControl

    ''' <summary>
    ''' InitializeComponent must run before the named Path element is usable.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

End Class
