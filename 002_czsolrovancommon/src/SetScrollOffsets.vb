' Exposes an attached Double property that scrolls the ScrollViewer it is set on to that vertical
' offset whenever the value changes. ScrollViewer's own VerticalOffset is read-only, so a binding
' or animation aimed at this property is how vertical scrolling gets driven.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Public Class SetScrollOffsets

    Inherits DependencyObject

    ''' <summary>
    ''' No default value is given, so the property starts at 0, and setting 0 first does not trigger
    ''' the callback or a scroll.
    ''' </summary>
    Public Shared ReadOnly VerticalOffsetProperty As DependencyProperty = _
        DependencyProperty.RegisterAttached("VerticalOffset", GetType(Double), _
        GetType(SetScrollOffsets), New PropertyMetadata(AddressOf OnVerticalOffsetChanged))

    Public Shared Function GetVerticalOffset(ByVal element As DependencyObject) As Double
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return CDbl(element.GetValue(VerticalOffsetProperty))
    End Function

    Public Shared Sub SetVerticalOffset(ByVal element As DependencyObject, ByVal value As Double)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(VerticalOffsetProperty, value)
    End Sub

    Private Shared Sub OnVerticalOffsetChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim sender As ScrollViewer = TryCast(d, ScrollViewer)
        'Here's your value
        Dim newValue As Double = CDbl(e.NewValue)
        sender.ScrollToVerticalOffset(newValue)
    End Sub
End Class
