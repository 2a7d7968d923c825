''' <summary>
''' Multiplies by a Decimal Factor going forward and divides by it going back, with the forward
''' product narrowed to Integer.
''' </summary>
Public Class ConvMultiplyInt
    Inherits ConvFunction

    Public Property Factor As Decimal = 1

    Sub New()
        MyBase.New(Nothing)
        Funct = New Func(Of Object, Object)(AddressOf Mult)
        FunctBack = New Func(Of Object, Object)(AddressOf MultBack)
    End Sub

    Private Function Mult(x As Decimal) As Integer
        ' The Decimal product rounds to even when it becomes an Integer: Factor 1.5 and x 3 give
        ' 4.5, shown as 4.
        Return Factor * x
    End Function

    Private Function MultBack(x As Integer) As Decimal
        Return x / Factor
    End Function
End Class
