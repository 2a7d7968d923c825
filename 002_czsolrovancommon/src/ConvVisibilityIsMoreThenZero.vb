' Shows an element only for numeric values above zero after CInt rounding, and collapses it in
' every other case, including errors.
Imports System.Windows

Public Class ConvVisibilityIsMoreThenZero
    Inherits ConvFunction

    Private Shared Function MoreThenZero(value As Object) As Visibility
        Try
            ' And evaluates both sides, but IsNumeric(Nothing) is False, so Nothing still reaches
            ' the Collapsed branch.
            If (value IsNot Nothing) And IsNumeric(value) Then
                ' 0.4 rounds to 0 and collapses, while 0.6 rounds to 1 and shows.
                If CInt(value) > 0 Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            Else
                Return Visibility.Collapsed
            End If
        Catch ex As Exception
            Return Visibility.Collapsed
        End Try
    End Function

    Public Sub New()
        MyBase.New(AddressOf MoreThenZero)
    End Sub
End Class
