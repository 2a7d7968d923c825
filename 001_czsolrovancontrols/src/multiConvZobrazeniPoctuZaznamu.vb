' Multi-value converter, also usable as a markup extension, that gives Visible only when values(0)
' is True and values(1) is Visibility.Visible, and Collapsed in every other case.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Markup
Public Class MultiConvZobrazeniPoctuZaznamu
    Inherits MarkupExtension
    Implements IMultiValueConverter

    Sub New()

    End Sub
    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return New MultiConvZobrazeniPoctuZaznamu()
    End Function
    Sub New(ByVal Funct As Func(Of Object, Object))
    End Sub
    Sub New(ByVal Funct As Func(Of Object, Object), ByVal FunctBack As Func(Of Object, Object))
    End Sub

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Try
            Dim NalezenaKarta As Boolean = values(0)
            Dim ZobrazitSeznamDokladu As Visibility = values(1)
            ' values(2) must still be present and convertible to Boolean, although the result
            ' depends only on the first two values; a binding with two values always ends in the
            ' Catch and gives Collapsed.
            Dim zvetsit As Boolean = values(2)

            If NalezenaKarta And ZobrazitSeznamDokladu = Visibility.Visible Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        Catch ex As Exception
            Return Visibility.Collapsed
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
