Imports System.Windows
Imports System.Windows.Controls

Partial Public Class SideBar
    Inherits UserControl

    ''' <summary>
    ''' InitializeComponent must run first because it builds the content declared in sidebar.xaml.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
