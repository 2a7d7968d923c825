' Hides an element only when the value is numeric and rounds to zero. Nothing, non-numeric input
' and conversion failures all leave it Visible, the opposite default of the other numeric
' converters.
Imports System.Windows
Public Class ConvVisibilityIsNotZero
    Inherits ConvFunction

    Private Shared Function NotZero(value As Object) As Visibility
        Try
            If (value IsNot Nothing) And IsNumeric(value) Then
                ' CInt rounds, so 0.4 becomes 0 and collapses, while 0.6 becomes 1 and shows.
                Dim I As Integer = CInt(value)
                If I = 0 Then
                    Return Visibility.Collapsed
                Else
                    Return Visibility.Visible
                End If
            Else
                Return Visibility.Visible
            End If
        Catch ex As Exception
            Return Visibility.Visible
        End Try

    End Function

    Public Sub New()
        MyBase.New(AddressOf NotZero)

    End Sub
End Class
