' Multi-value converter that shows an element when the first value is True and the second,
' converted to Integer, is above zero. It is not a markup extension, so XAML needs an instance of
' it, for example declared as a resource.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.Globalization
Imports System.Windows

Public Class MultiConvVisibilityUkoly
    Implements IMultiValueConverter


    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Try
            Dim dnes As Boolean = values(0)
            Dim pocet = CInt(values(1))
            ' And evaluates both sides, so (True, 3) gives Visible, while (True, 0) and (False, 3)
            ' give Collapsed.
            If dnes And pocet > 0 Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        Catch ex As Exception
            Return Visibility.Collapsed
        End Try


    End Function


    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
