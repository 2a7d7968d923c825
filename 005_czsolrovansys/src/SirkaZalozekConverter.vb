' Multi-value converter that works out each tab's width from the tab count and the container
' width, capped at 150.
Imports System.Globalization
Public Class SirkaZalozekConverter
  Implements System.Windows.Data.IMultiValueConverter

  Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
    Try

      If values.Length = 2 Then
        Dim pocetZalozek As Integer = values(0)
        Dim sirkaObalu As Double = values(1)
        ' Computes (width - 1)/n + (n - 1)*14/n, so 4 tabs in 401 give 100 + 10.5 = 110.5. Other
        ' value counts and any exception return 150.
        Dim vysledek As Double = ((sirkaObalu - 1) / pocetZalozek) + (((pocetZalozek - 1) * 14) / pocetZalozek)
        Return IIf(vysledek > 150, 150.0, vysledek)
      Else
        Return 150.0
      End If
    Catch ex As Exception
      Return 150
    End Try

  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
    Throw New NotImplementedException

  End Function
End Class
