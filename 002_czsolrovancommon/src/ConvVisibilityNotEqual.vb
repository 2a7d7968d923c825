' Inverse of the string equality check. Visible when exactly one side is Nothing or the ToString
' results differ; Collapsed when both are Nothing or the strings match.
Imports System.Windows

Public Class ConvVisibilityNotEqual
    Inherits ConvFunctionWithParam

    Private Shared Function porovnej(value As Object, param As Object) As Visibility
        If value Is Nothing And param Is Nothing Then
            Return Visibility.Collapsed
        ElseIf (value Is Nothing) Xor (param Is Nothing) Then
            Return Visibility.Visible
        Else
            ' Integer 5 with parameter "5" matches as strings, giving Collapsed.
            If value.ToString = param.ToString Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End If
    End Function

    Public Sub New()
        MyBase.New(AddressOf porovnej)
    End Sub
End Class
