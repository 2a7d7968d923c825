' Shows an element when the bound string contains the substring held in Co, and collapses it
' otherwise.
Imports System.Windows

Public Class ConvVisibilityStringContains
    Inherits ConvFunction

    Public Property Co As String

    Private Function Contains(retezec As String) As Object
        ' Co must be set before use, since String.Contains rejects a Nothing argument.
        Return IIf(retezec.Contains(Co), Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Sub New()
        MyBase.New(Nothing)
        Funct = AddressOf Contains
    End Sub
End Class
