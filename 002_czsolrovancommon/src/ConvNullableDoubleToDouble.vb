''' <summary>
''' Unwraps a nullable Double in the forward direction only, returning 0 when the value is Nothing
''' or empty.
''' </summary>
Public Class ConvNullableDoubleToDouble
    Inherits ConvFunction

    Sub New()
        MyBase.New(New Func(Of Object, Object)(AddressOf ConvNullableDoubleToDouble))
    End Sub

    Private Shared Function ConvNullableDoubleToDouble(Value As Object) As Double
        If Value IsNot Nothing Then
            Dim val As Double? = Value
            If val.HasValue Then Return val.Value
        End If
        Return 0
    End Function
End Class
