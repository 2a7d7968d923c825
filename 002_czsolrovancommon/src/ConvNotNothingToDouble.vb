Public Class ConvNotNothingToDouble
  Inherits ConvFunction

  ''' <summary>
  ''' Hodnota, která bude použita pokud ve Values NENI Nothing
  ''' </summary>
  Public Property NotNothingValue As Double

  Sub New()
    MyBase.New(Nothing, Nothing)
    Funct = New Func(Of Object, Object)(AddressOf Me.ConvNothingToDouble)
  End Sub

  ''' <summary>
  ''' Only presence matters. Nothing gives 0; any other value, even 0 or empty text, gives
  ''' NotNothingValue.
  ''' </summary>
  Private Function ConvNothingToDouble(Value As Object) As Double
    If Value Is Nothing Then Return 0
    Return Me.NotNothingValue
  End Function
End Class
