' Multi-value converter and markup extension that shows an element only when the first bound
' number is strictly greater than the second.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.Globalization
Imports System.Windows

Public Class MultiConvNumberComparisionToVisibility
    Inherits MarkupExtension
    Implements IMultiValueConverter

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return New MultiConvNumberComparisionToVisibility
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
            ' Assigning to Double converts late, so numbers and numeric strings both work and
            ' Nothing becomes 0; 10 and 3 give Visible, while 3 and 3 give Collapsed.
            Dim value1 As Double = values(0)
            Dim value2 As Double = values(1)
            If value1 > value2 Then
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
