' Multi-value converter, also usable as a markup extension, that shows an element only while
' values(0) is Visibility.Collapsed and values(1) is True; Hidden or Visible in values(0) gives
' Collapsed.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Markup


Public Class MultiConvZobrazeniPrehledu
    Inherits MarkupExtension
    Implements IMultiValueConverter

    Sub New()

    End Sub
    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return New MultiConvZobrazeniPrehledu()
    End Function
    Sub New(ByVal Funct As Func(Of Object, Object))
    End Sub
    Sub New(ByVal Funct As Func(Of Object, Object), ByVal FunctBack As Func(Of Object, Object))
    End Sub

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Try
            Dim ZobrazitSeznamDokladu As Visibility = values(0)
            Dim NalezenaKarta As Boolean = values(1)
            ' MultiConvZobrazeniPrehledu2 tests the same first value with the flag negated, so
            ' with values(0) Collapsed exactly one of the two shows.
            If (ZobrazitSeznamDokladu = Visibility.Collapsed) And (NalezenaKarta) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        Catch ex As Exception
            ' Fewer than two values, or values that cannot be converted such as
            ' DependencyProperty.UnsetValue, also give Collapsed.
            Return Visibility.Collapsed
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
