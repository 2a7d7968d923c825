' A Button subclass with a bindable Boolean highlight flag, whose look comes from a theme style
' keyed by its own type.
Imports System.Windows
Imports System.Windows.Controls

''' <summary>GarmeNixResultsButton - Button for results</summary>
Public Class GarmeNixResultsButton
    Inherits Button

    Public Shared ReadOnly IsHighLightedProperty As DependencyProperty = _
        DependencyProperty.Register("IsHighLighted", GetType(Boolean), GetType(GarmeNixResultsButton), _
        New FrameworkPropertyMetadata(Nothing))

    ''' <summary>
    ''' Bindings and styles set the value through the dependency property directly, so code added to
    ''' these accessors would not run for them.
    ''' </summary>
    Public Property IsHighLighted() As Boolean
        Get
            Return CBool(GetValue(IsHighLightedProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsHighLightedProperty, value)
        End Set
    End Property

    Shared Sub New()
        ' Without this, the control keeps Button's default style key and renders with Button's
        ' template.
        FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixResultsButton), New FrameworkPropertyMetadata(GetType(GarmeNixResultsButton)))
    End Sub
End Class
