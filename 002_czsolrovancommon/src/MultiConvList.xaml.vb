' Multi-value converter and markup extension that passes all bound values on as one List(Of
' Object), in binding order. Each conversion builds a new list by copying the array, so the target
' receives a fresh object every time any source changes.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Windows.Markup
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows

Public Class MultiConvList
    Inherits MarkupExtension
    Implements IMultiValueConverter

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return New MultiConvList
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
        Return New List(Of Object)(values)
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
