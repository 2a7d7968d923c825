''' <summary>
''' Převádí text na filtr (tj. velká písmena a zleva spojovníček, nebo pokud text není, pak prázdný řetězec).
''' </summary>
Public Class ConvFiltr
    Inherits common.ConvFunction
    Sub New()
        ' For example, "abc" gives "-ABC"; ToUpper follows the current culture.
        MyBase.New(Function(f As String) If(String.IsNullOrEmpty(f), "", "-" & f.ToUpper))
    End Sub
End Class
