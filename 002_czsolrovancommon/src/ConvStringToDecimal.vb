''' <summary>
''' Converts text to a Decimal going forward and a Decimal to whole-number text going back, falling
''' back to 0 or "0" on missing or bad input.
''' </summary>
Public Class ConvStringToDecimal
    Inherits ConvFunction

    Sub New()
        MyBase.New(New Func(Of Object, Object)(AddressOf StringToDecimal), New Func(Of Object, Object)(AddressOf DecimalToString))
    End Sub

    Private Shared Function StringToDecimal(Value As Object) As Decimal
        If Value Is Nothing Then
            Return 0
        Else
            Try
                ' The value goes through ToString first, so any object whose text parses becomes a
                ' Decimal, while "abc" throws and yields 0.
                Dim d As Decimal = Value.ToString
                Return d
            Catch ex As Exception
                Return 0
            End Try
        End If
    End Function

    Public Shared Function DecimalToString(Value As Object) As String
        Try
            If Value IsNot Nothing Then
                ' Format "0" rounds away the fraction, so 12.7 becomes "13"; the method is Public
                ' Shared, so other code can call it directly.
                Return CDec(Value).ToString("0")
            Else
                Return ("0")
            End If
        Catch ex As Exception
            Return ("0")
        End Try
    End Function
End Class
