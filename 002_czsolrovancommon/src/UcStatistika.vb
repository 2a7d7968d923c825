''' <summary>
''' Vodorovný pruh s popiskem: pruh barvy BarBackground zabírá Fraction (0 až 1) šířky.
''' </summary>
Public Class UcStatistika
    Inherits UserControl

    Public Shared ReadOnly LabelProperty As DependencyProperty = DependencyProperty.Register("Label", GetType(String), GetType(UcStatistika), New PropertyMetadata(""))
    Public Shared ReadOnly BarBackgroundProperty As DependencyProperty = DependencyProperty.Register("BarBackground", GetType(Brush), GetType(UcStatistika), New PropertyMetadata(Brushes.SteelBlue))
    ''' <summary>
    ''' Fraction defaults to 0, which is an empty bar. The bar defaults to SteelBlue and the label
    ''' to empty text.
    ''' </summary>
    Public Shared ReadOnly FractionProperty As DependencyProperty = DependencyProperty.Register("Fraction", GetType(Double), GetType(UcStatistika), New PropertyMetadata(0.0))

    Public Property Label As String
        Get
            Return CStr(GetValue(LabelProperty))
        End Get
        Set(value As String)
            SetValue(LabelProperty, value)
        End Set
    End Property
    Public Property BarBackground As Brush
        Get
            Return CType(GetValue(BarBackgroundProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(BarBackgroundProperty, value)
        End Set
    End Property
    Public Property Fraction As Double
        Get
            Return CDbl(GetValue(FractionProperty))
        End Get
        Set(value As Double)
            SetValue(FractionProperty, value)
        End Set
    End Property

    Public Sub New()
        Dim Mrizka As New Grid With {.MinWidth = 100, .Margin = New Thickness(2)}
        Mrizka.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        ' Row 0 sizes to the label, and row 1 is the bar, 8 units high.
        Mrizka.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(8)})
        Dim Popisek As New TextBlock
        ' The bindings use Source = Me, so they work regardless of the DataContext.
        Popisek.SetBinding(TextBlock.TextProperty, New Binding("Label") With {.Source = Me})
        ' Left alignment keeps the bar at the left edge with the width from the converter, instead
        ' of stretching it across the row.
        Dim Pruh As New Border With {.HorizontalAlignment = HorizontalAlignment.Left}
        Grid.SetRow(Pruh, 1)
        Pruh.SetBinding(Border.BackgroundProperty, New Binding("BarBackground") With {.Source = Me})
        Dim Sirka As New MultiBinding With {.Converter = New SirkaPruhu}
        Sirka.Bindings.Add(New Binding("Fraction") With {.Source = Me})
        ' The binding to the grid's ActualWidth recomputes the bar width whenever the control is
        ' resized.
        Sirka.Bindings.Add(New Binding("ActualWidth") With {.Source = Mrizka})
        Pruh.SetBinding(Border.WidthProperty, Sirka)
        Mrizka.Children.Add(Popisek)
        Mrizka.Children.Add(Pruh)
        Content = Mrizka
    End Sub

    Private Class SirkaPruhu
        Implements IMultiValueConverter
        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            ' values(0) is Fraction and values(1) is the grid width, in the order the bindings
            ' were added. Fraction is clamped to 0..1: 0.25 of a 200-wide grid gives 50, 1.5 gives
            ' 200 and -0.2 gives 0.
            Return Math.Max(0, Math.Min(1, CDbl(values(0)))) * CDbl(values(1))
        End Function
        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            ' The width is bound one way only, so converting back is not needed.
            Throw New NotSupportedException
        End Function
    End Class
End Class
