''' <summary>
''' Převádí číslo na výraz v závorkách, kde při čísle >50 je vrácen řetězec "(>50)", jinak běžný převod do tvaru "(n)".
''' </summary>
Public Class ConvZavorky
    Inherits common.ConvFunction
    Sub New()
        ' For example, 50 gives "(50)", 51 gives "(>50)", and -3 gives "(-3)".
        MyBase.New(Function(z As Integer) If(z > 50, "(>50)", "(" & z & ")"))
    End Sub

End Class
