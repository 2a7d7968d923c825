' Shows an element when a numeric value, rounded by CInt, exceeds the settable MinimalniHodnota
' threshold. Otherwise, and for Nothing or non-numeric input, it collapses.
Imports System.Windows

Public Class ConvVisibilityIsMoreThenValue
    Inherits ConvFunction

    ''' <summary>
    ''' Decimal threshold compared with the rounded integer: with 2.5 set, input 2.9 rounds to 3 and
    ''' shows, while 2.4 rounds to 2 and collapses.
    ''' </summary>
    Public Property MinimalniHodnota As Decimal = 0

    Private Function MoreThenValue(value As Object) As Visibility
        Try
            If (value IsNot Nothing) And IsNumeric(value) Then
                If CInt(value) > MinimalniHodnota Then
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
        MyBase.New(Nothing)
        ' Set after the base constructor because the instance method reads MinimalniHodnota.
        Funct = AddressOf MoreThenValue
    End Sub
End Class
