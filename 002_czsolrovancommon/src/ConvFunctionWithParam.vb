Imports System.ComponentModel
Imports System.Windows.Markup

''' <summary>
''' Funkce s parametrem, ktera preradi vstupni obj na vystup.
''' </summary>
<TypeConverter(GetType(Boolean))> _
Public Class ConvFunctionWithParam
    Inherits MarkupExtension
    Implements System.Windows.Data.IValueConverter

    ''' <summary>
    ''' Prevadeci funkce.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Property Funct As Func(Of Object, Object, Object)

    ''' <summary>
    ''' Prevadeci funkce zpetna.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Property FunctBack As Func(Of Object, Object, Object)

    ''' <summary>
    ''' Zkonvertuje hodnotu
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="targetType"></param>
    ''' <param name="parameter"></param>
    ''' <param name="culture"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Convert(value As Object, _
                            targetType As Type, _
                            parameter As Object, _
                            culture As Globalization.CultureInfo) As Object _
            Implements System.Windows.Data.IValueConverter.Convert
        ' Unlike ConvFunction, the binding's ConverterParameter is passed as the second argument,
        ' while targetType and culture are still dropped. Without a forward function the result is
        ' Nothing.
        If Funct Is Nothing Then Return Nothing
        Return Funct(value, parameter)
    End Function

    ''' <summary>
    ''' Zkonvertuje hodnotu zpet.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="targetType"></param>
    ''' <param name="parameter"></param>
    ''' <param name="culture"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertBack(value As Object, _
                                targetType As Type, _
                                parameter As Object, _
                                culture As Globalization.CultureInfo) As Object _
            Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Without a back function, Nothing is written back to the source.
        If FunctBack Is Nothing Then Return Nothing
        Return FunctBack(value, parameter)
    End Function

    ''' <summary>
    ''' Returns a converter that this MarkupExtension represents.
    ''' </summary>
    ''' <param name="serviceProvider">Service provider.</param>
    ''' <returns>The converter based on this MarkupExtension.</returns>
    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        ' Markup gets a fresh instance sharing both delegates. These stay bound to any object
        ' whose instance methods they wrap, so that object's settings still apply.
        Return New ConvFunctionWithParam(Funct, FunctBack)
    End Function

    ''' <summary>
    ''' FunctBack stays Nothing, so this form suits one-way bindings.
    ''' </summary>
    Public Sub New(ByVal Funct As Func(Of Object, Object, Object))
        Me.Funct = Funct
    End Sub

    Public Sub New(ByVal Funct As Func(Of Object, Object, Object), ByVal FunctBack As Func(Of Object, Object, Object))
        Me.Funct = Funct
        Me.FunctBack = FunctBack
    End Sub

End Class
