' Shows an element only when a numeric value rounds to zero via CInt. Nothing, non-numeric input
' and conversion failures give Collapsed.
Imports System.Windows

Public Class ConvVisibilityIsZero
    Inherits ConvFunction

    Private Shared Function Zero(value As Object) As Visibility
        Try
            If (value IsNot Nothing) And IsNumeric(value) Then
                ' Both 0.4 and -0.5 round to 0 and show, while 0.6 becomes 1 and collapses.
                Dim I As Integer = CInt(value)
                If I = 0 Then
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
        MyBase.New(AddressOf Zero)

    End Sub
End Class
