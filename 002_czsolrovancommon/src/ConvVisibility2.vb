' Normalizes a Visibility to two states. Hidden and Collapsed both become Collapsed, Visible stays
' Visible, and Nothing gives Collapsed.
Imports System.Windows

Public Class ConvVisibility2
    Inherits ConvFunction

    Private Function Visibility(value As Object) As Visibility
        If value IsNot Nothing Then
            ' CByte turns the boxed enum into its number (Visible 0, Hidden 1, Collapsed 2) before
            ' casting back, so plain numbers in that range are accepted too.
            Dim vis As Visibility = DirectCast(CByte(value), Visibility)
            If vis = Windows.Visibility.Collapsed Or vis = Windows.Visibility.Hidden Then
                Return Windows.Visibility.Collapsed
            Else
                Return Windows.Visibility.Visible
            End If
        Else
            Return Windows.Visibility.Collapsed
        End If

    End Function

    Public Sub New()
        MyBase.New(Nothing)
        Funct = AddressOf Visibility
    End Sub
End Class
