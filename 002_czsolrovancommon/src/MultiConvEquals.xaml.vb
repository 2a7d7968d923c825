' Multi-value converter and markup extension that returns True only when there are exactly two
' bound values, both non-null, and the first one's Equals accepts the second.
Imports System
Imports System.Linq
Imports System.Text
Imports System.Windows.Markup
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows

Public Class MultiConvEquals
    Inherits MarkupExtension
    Implements IMultiValueConverter

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return New MultiConvEquals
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
        ' Any other count, or a Nothing value, gives False. Equals follows the runtime type, so a
        ' boxed Integer 1 and a Double 1.0 give False, while two strings with the same text give
        ' True.
        If values.Count = 2 AndAlso values(0) IsNot Nothing AndAlso values(1) IsNot Nothing AndAlso values(0).Equals(values(1)) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
