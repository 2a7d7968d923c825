' Shows an element when value and parameter differ after CInt conversion. A conversion failure
' gives Collapsed, so unconvertible input hides the element rather than counting as different.
Imports System.Windows

''' <summary>
''' Porovnava se pomoci ToInteger
''' </summary>
Public Class ConvVisibilityNotEqualInt
    Inherits ConvFunctionWithParam

    Private Shared Function porovnej(value As Object, param As Object) As Visibility
        Try
            ' CInt(Nothing) is 0, so Nothing against "0" counts as equal and collapses.
            If CInt(value) <> CInt(param) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        Catch ex As Exception
            Return Visibility.Collapsed
        End Try
    End Function

    Public Sub New()
        MyBase.New(AddressOf porovnej)
    End Sub

End Class
