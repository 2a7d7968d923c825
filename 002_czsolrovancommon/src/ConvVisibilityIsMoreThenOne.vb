' Shows an element only for numeric values greater than one after CInt rounding. Nothing,
' non-numeric input and conversion failures give Collapsed.
Imports System.Windows

Public Class ConvVisibilityIsMoreThenOne
    Inherits ConvFunction

    Private Shared Function MoreThenOne(value As Object) As Visibility
        Try
            If (value IsNot Nothing) And IsNumeric(value) Then
                ' 1.4 rounds to 1 and collapses, while 1.6 rounds to 2 and shows; values beyond
                ' Integer range throw and collapse.
                If CInt(value) > 1 Then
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
        MyBase.New(AddressOf MoreThenOne)
    End Sub
End Class
