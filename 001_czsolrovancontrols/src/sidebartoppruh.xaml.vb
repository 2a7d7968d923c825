Imports System.Windows
Imports System.Windows.Controls

Partial Public Class SideBarTopPruh

    ''' <summary>
    ''' The UserControl base comes from the XAML root. InitializeComponent builds that content.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class
