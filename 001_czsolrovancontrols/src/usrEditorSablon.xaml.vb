Imports System.Windows.Controls

''' <summary>
''' Hlavní okno editoru šablon.
''' </summary>
Partial Public Class usrEditorSablon : Inherits UserControl

    ''' <summary>
    ''' InitializeComponent must run first; trvStruktura and rtbTest are Nothing before it.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

End Class
