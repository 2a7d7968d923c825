' A WPF ScrollViewer subclass that adds two brush dependency properties, one for the scroll bar
' background and one for its arrows. It also makes the control look up a default style keyed by
' its own type. The class only stores these brushes and never draws with them, so they take effect
' only where the control's template binds to ScrollBarBackground and ScrollBarArrowBrush.
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Scroll viewer rozšířený o nastavení barvy scroll barů
''' </summary>
Public Class GarmeNixScrollViewer
    Inherits ScrollViewer

    ''' <summary>
    ''' Overriding the default style key makes WPF look for a style keyed by GarmeNixScrollViewer
    ''' instead of reusing the ScrollViewer style, so a style for this type has to be supplied in
    ''' the theme resources.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixScrollViewer), New FrameworkPropertyMetadata(GetType(GarmeNixScrollViewer)))
    End Sub

#Region " Properties "
    ''' <summary>
    ''' Nastavení barvy pozadí scroll baru
    ''' </summary>
    Public Shared ReadOnly ScrollBarBackgroundProperty As DependencyProperty = _
        DependencyProperty.Register("ScrollBarBackground", GetType(System.Windows.Media.Brush), GetType(GarmeNixScrollViewer), _
                                    New FrameworkPropertyMetadata(System.Windows.Media.Brushes.Gray))
    ''' <summary>
    ''' Defaults to Gray when no value is set.
    ''' </summary>
    Public Property ScrollBarBackground() As System.Windows.Media.Brush
        Get
            ' GetValue returns Object, and this relies on VB's implicit conversion to Brush.
            Return Me.GetValue(ScrollBarBackgroundProperty)
        End Get
        Set(ByVal value As System.Windows.Media.Brush)
            Me.SetValue(ScrollBarBackgroundProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Nastavení barvy šipek na scroll baru
    ''' </summary>
    Public Shared ReadOnly ScrollBarArrowBrushProperty As DependencyProperty = _
        DependencyProperty.Register("ScrollBarArrowBrush", GetType(System.Windows.Media.Brush), GetType(GarmeNixScrollViewer), _
                                    New FrameworkPropertyMetadata(System.Windows.Media.Brushes.White))
    ''' <summary>
    ''' Defaults to White when no value is set.
    ''' </summary>
    Public Property ScrollBarArrowBrush() As System.Windows.Media.Brush
        Get
            Return Me.GetValue(ScrollBarArrowBrushProperty)
        End Get
        Set(ByVal value As System.Windows.Media.Brush)
            Me.SetValue(ScrollBarArrowBrushProperty, value)
        End Set
    End Property
#End Region

End Class
