''' <summary>
''' Adds OKolik going forward and subtracts it going back, with both results narrowed to Integer.
''' </summary>
Public Class ConvPlus
    Inherits ConvFunction

    Public Property OKolik As Decimal = 1

    Sub New()
        MyBase.New(Nothing)
        Funct = New Func(Of Object, Object)(AddressOf Plus)
        FunctBack = New Func(Of Object, Object)(AddressOf Minus)
    End Sub

    Private Function Plus(x As Decimal) As Integer
        ' The Decimal sum rounds to even when it becomes an Integer, so OKolik 0.5 and x 2 give
        ' 2.5, shown as 2.
        Return x + OKolik
    End Function

    Private Function Minus(x As Decimal) As Integer
        Return x - OKolik
    End Function
End Class
