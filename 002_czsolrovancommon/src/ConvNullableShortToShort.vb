''' <summary>
''' Unwraps a nullable Short going forward, 0 when it is missing, and converts the value back to
''' Short? going back.
''' </summary>
Public Class ConvNullableShortToShort
    Inherits ConvFunction

    Sub New()
        MyBase.New(New Func(Of Object, Object)(AddressOf ConvNullableShortToShort), New Func(Of Object, Object)(AddressOf ConvShortToNullableShort))
    End Sub

    ''' <summary>
    ''' The Short is returned widened to Double, so 12 reaches the target as the Double 12.
    ''' </summary>
    Private Shared Function ConvNullableShortToShort(Value As Object) As Double
        If Value IsNot Nothing Then
            Dim val As Short? = Value
            If val.HasValue Then Return val.Value
        End If
        Return 0
    End Function

    Private Shared Function ConvShortToNullableShort(Value As Object) As Short?
        ' Nothing converts to an empty Short?.
        Return Value
    End Function

End Class
