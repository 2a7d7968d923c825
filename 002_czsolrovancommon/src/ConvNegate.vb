''' <summary>
''' Converts the value with CBool and returns its opposite, in the forward direction only.
''' </summary>
Public Class ConvNegate
    Inherits ConvFunction

    Sub New()
        MyBase.New(New Func(Of Object, Object)(Function(x) Not CBool(x)))
    End Sub

End Class
