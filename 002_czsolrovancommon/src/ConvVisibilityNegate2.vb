' Inverts a Visibility. Hidden or Collapsed gives Visible and Visible gives Collapsed. Nothing
' gives Collapsed, so an unset value stays hidden rather than being inverted.
Imports System.Windows
Public Class ConvVisibilityNegate2
    Inherits ConvFunction

    Private Function NegateVisibility(value As Object) As Visibility
        If value IsNot Nothing Then
            ' CByte yields the enum's number (Visible 0, Hidden 1, Collapsed 2) before casting
            ' back.
            Dim vis As Visibility = DirectCast(CByte(value), Visibility)
            If vis = Windows.Visibility.Collapsed Or vis = Windows.Visibility.Hidden Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        Else
            Return Windows.Visibility.Collapsed
        End If

    End Function

    Public Sub New()
        MyBase.New(Nothing)
        Funct = AddressOf NegateVisibility
    End Sub
End Class
