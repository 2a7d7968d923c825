' Maps Visible to the settable Kolik, 1 by default, and maps any other Visibility to 0.
Imports System.Windows

Public Class ConvVisibilityToInt
    Inherits ConvFunction

    Public Property Kolik As Integer = 1

    Private Function VisibilityInt(Value As Visibility) As Integer
        Try
            If Value = Visibility.Visible Then
                ' With Kolik = 3, Visible gives 3, while Hidden and Collapsed both give 0.
                Return Kolik
            ElseIf Value = Visibility.Collapsed Then
                Return 0
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Sub New()
        MyBase.New(Nothing)
        ' Set after the base constructor because the instance method reads Kolik.
        Funct = AddressOf VisibilityInt
    End Sub
End Class
