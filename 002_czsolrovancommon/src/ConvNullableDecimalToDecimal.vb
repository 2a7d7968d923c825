''' <summary>
''' Shows a nullable Decimal as a plain one, 0 when it is missing, and going back treats zero as no
''' value.
''' </summary>
Public Class ConvNullableDecimalToDecimal
    Inherits ConvFunction

    Sub New()
        MyBase.New(New Func(Of Object, Object)(AddressOf ConvNullableDecimalToDecimal), New Func(Of Object, Object)(AddressOf ConvDecimalToNullableDecimal))
    End Sub

    Private Shared Function ConvNullableDecimalToDecimal(Value As Object) As Decimal
        If Value IsNot Nothing Then
            Dim val As Decimal? = Value
            If val.HasValue Then Return val.Value
        End If
        Return 0
    End Function

    Private Shared Function ConvDecimalToNullableDecimal(Value As Object) As Decimal?
        If Value IsNot Nothing Then
            Try
                Dim d As Decimal = Value
                ' Zero becomes an empty Decimal?, so "0" goes back as Nothing while "12.5" stays
                ' 12.5.
                If d = 0 Then Return Nothing
                Return d
            Catch ex As Exception

            End Try
        End If
        ' Nothing and values that fail the Decimal conversion both end here and go back as 0, not
        ' as an empty value.
        Return 0
    End Function
End Class
