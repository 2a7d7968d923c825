Imports System.Windows.Controls
Partial Public Class Results : Inherits UserControl

    ''' <summary>
    ''' Builds icVysledky; its items come from the inherited DataContext.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

End Class
