''' <summary>
''' Konvertuje číslo na posazení prvků v UI.
''' </summary>
Public Class ConvOffset
    Inherits common.ConvFunction
    Sub New()
        ' Value 5 gives offset 0, 7 gives 52, and 3 gives -52.
        MyBase.New(Function(x As Integer) (x - 5) * 26)
    End Sub
End Class
