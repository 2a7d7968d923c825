''' <summary>
''' Scales a Double by Factor going forward and divides by it going back, so with Factor 4 the value
''' 2.5 shows as 10 and 10 turns back into 2.5.
''' </summary>
Public Class ConvMultiplyDouble
    Inherits ConvFunction

    Public Property Factor As Double = 1

    Sub New()
        MyBase.New(Nothing)
        Funct = New Func(Of Object, Object)(AddressOf Mult)
        FunctBack = New Func(Of Object, Object)(AddressOf MultBack)
    End Sub

    Private Function Mult(x As Double) As Double
        ' NaN becomes 0 in both directions rather than passing through.
        If Double.IsNaN(x) Then Return 0
        Return Factor * x
    End Function

    Private Function MultBack(x As Double) As Double
        If Double.IsNaN(x) Then Return 0
        Return CDec(x) / Factor
    End Function
End Class
