' Shows an element when the bound value equals the converter parameter by string form. Both
' Nothing counts as equal, exactly one Nothing does not, and otherwise the ToString results are
' compared.
Imports System.Windows

Public Class ConvVisibilityEqual
    Inherits ConvFunctionWithParam

    Private Shared Function porovnej(value As Object, param As Object) As Visibility
        If value Is Nothing And param Is Nothing Then
            Return Visibility.Visible
        ElseIf (value Is Nothing) Xor (param Is Nothing) Then
            Return Visibility.Collapsed
        Else
            ' Comparing strings makes types irrelevant: Integer 5 with parameter "5" gives
            ' Visible.
            If value.ToString = param.ToString Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End If
    End Function

    Public Sub New()
        MyBase.New(AddressOf porovnej)
    End Sub
End Class
