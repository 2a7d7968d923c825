''' <summary>
''' Converts the value to Double and boxes it again, in the forward direction only.
''' </summary>
Public Class ConvPotlacPrehledoveZobrazeniDouble
    Inherits ConvFunction

    Sub New()
        MyBase.New(New Func(Of Object, Object)(Function(x As Double) CObj(x)))
    End Sub

End Class
