''' <summary>
''' Prevede Pocet ukolu na zobrazovaci  cislo. Pokud je vic jak 9 vraci vykricnik
''' </summary>
Public Class ConvPocetUkolu
  Inherits cz.solrovan.common.ConvFunction
  ''' <summary>
  ''' Counts above 9 show as "!" so the badge stays one character. Example: 12 gives "!", 7 gives
  ''' "7".
  ''' </summary>
  Public Sub New()
    MyBase.New(Function(value) CType(Function(x As Int32)
                                       If x > 9 Then
                                         ' vice jak devet ukolu
                                         Return "!"
                                       Else
                                         Return x.ToString
                                       End If
                                     End Function, Func(Of Int32, Object))(value))
  End Sub
End Class
