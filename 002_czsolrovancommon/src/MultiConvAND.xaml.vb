' Multi-value converter and XAML markup extension that combines its bound values with AND into one
' Boolean; ProvideValue hands out a new instance for each use.
Imports System.Windows.Data
Imports System.Windows.Markup

Public Class MultiConvAND
    Inherits MarkupExtension
    Implements IMultiValueConverter

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return New MultiConvAND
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
            ' Each value goes through CBool: a Nothing value counts as False and returns False at
            ' once, and an empty array gives True.
            For Each value In values
                If Not CBool(value) Then Return False
            Next

            Return True
        Catch ex As Exception
            Return True
        End Try


    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
