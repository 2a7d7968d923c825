Imports System.ComponentModel
Imports System.Windows.Markup

''' <summary>
''' Funkce, ktera preradi vstupni obj na vystup.
''' </summary>
<TypeConverter(GetType(Boolean))> _
Public Class ConvFunction
    Inherits MarkupExtension
    Implements System.Windows.Data.IValueConverter

    ''' <summary>
    ''' Prevadeci funkce.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Property Funct As Func(Of Object, Object)

    ''' <summary>
    ''' Prevadeci funkce zpetna.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Property FunctBack As Func(Of Object, Object)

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
        ' Without a forward function the binding receives Nothing. targetType, parameter and
        ' culture are never passed on, so Funct alone decides the result type and formatting.
        If Funct Is Nothing Then Return Nothing
        Return Funct(value)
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
        ' A converter built without a back function returns Nothing here, so a two-way binding
        ' writes Nothing back to the source.
        If FunctBack Is Nothing Then Return Nothing
        Return FunctBack(value)
    End Function

    ''' <summary>
    ''' Returns a converter that this MarkupExtension represents.
    ''' </summary>
    ''' <param name="serviceProvider">Service provider.</param>
    ''' <returns>The converter based on this MarkupExtension.</returns>
    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        ' Markup gets a fresh instance that shares the same delegates. Delegates made from
        ' instance methods stay bound to the object that created them, so that object's property
        ' values still apply.
        Return New ConvFunction(Funct, FunctBack)
    End Function

    ''' <summary>
    ''' FunctBack stays Nothing. Subclasses may pass Nothing here and assign Funct afterwards.
    ''' </summary>
    Public Sub New(ByVal Funct As Func(Of Object, Object))
        Me.Funct = Funct
    End Sub

    Public Sub New(ByVal Funct As Func(Of Object, Object), ByVal FunctBack As Func(Of Object, Object))
        Me.Funct = Funct
        Me.FunctBack = FunctBack
    End Sub

End Class
