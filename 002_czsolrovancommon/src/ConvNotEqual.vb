''' <summary>
''' Reports whether the value differs from the converter parameter by comparing their text.
''' </summary>
Public Class ConvNotEqual
    Inherits ConvFunctionWithParam

    Sub New()
        MyBase.New(New Func(Of Object, Object, Object)(AddressOf porovnej))
    End Sub

    ''' <summary>
    ''' Both Nothing counts as equal and exactly one Nothing as different; otherwise only the
    ''' ToString results are compared, so 5 and "5" count as equal.
    ''' </summary>
    Private Shared Function porovnej(value As Object, param As Object) As Boolean
        If value Is Nothing And param Is Nothing Then Return False
        If value Is Nothing Xor param Is Nothing Then Return True
        If value.ToString = param.ToString Then Return False
        Return True
    End Function

End Class
