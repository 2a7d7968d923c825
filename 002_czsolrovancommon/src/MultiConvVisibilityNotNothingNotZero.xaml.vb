' Multi-value converter and markup extension that shows an element when the first bound value is
' present and the second is a positive number.
Imports System.Windows.Markup
Imports System.Windows.Data
Imports System.Windows

Public Class MultiConvVisibilityNotNothingNotZero
    Inherits MarkupExtension
    Implements IMultiValueConverter

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return New MultiConvVisibilityNotNothingNotZero
    End Function
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal Funct As System.Func(Of Object, Object))
        MyBase.New()
    End Sub
    Public Sub New(ByVal Funct As System.Func(Of Object, Object), ByVal FunctBack As System.Func(Of Object, Object))
        MyBase.New()
    End Sub

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Try
            ' A Nothing first value returns Collapsed without reading the second; an unset binding
            ' value is not Nothing and passes this test.
            If values(0) IsNot Nothing Then
                ' CDec turns Nothing into 0 and accepts numeric strings, so 2.5 gives Visible
                ' while 0 or -1 gives Collapsed.
                Dim value1 As Decimal = CDec(values(1))
                If value1 > 0 Then
                    Return Visibility.Visible
                End If
            End If
            Return Visibility.Collapsed
        Catch ex As Exception
            Return Visibility.Visible
        End Try


    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
