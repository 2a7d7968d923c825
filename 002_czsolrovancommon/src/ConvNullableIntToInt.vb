''' <summary>
''' Unwraps a nullable Integer going forward, 0 when it is missing, and converts back to Integer? so
''' that Nothing stays empty.
''' </summary>
Public Class ConvNullableIntToInt
    Inherits ConvFunction

    Sub New()
        MyBase.New(New Func(Of Object, Object)(AddressOf ConvNullableIntToInt), New Func(Of Object, Object)(AddressOf ConvIntToNullableInt))
    End Sub

    ''' <summary>
    ''' The result is widened to Double, so 7 comes out as the Double 7 rather than an Integer.
    ''' </summary>
    Private Shared Function ConvNullableIntToInt(Value As Object) As Double
        If Value IsNot Nothing Then
            Dim val As Integer? = Value
            If val.HasValue Then Return val.Value
        End If
        Return 0
    End Function

    Private Shared Function ConvIntToNullableInt(Value As Object) As Integer?
        Return Value
    End Function


End Class
