' Attached Boolean property that moves keyboard focus to an element when set to True, typically
' through a binding. A visible element is focused at once and, if it is a text box, all its text
' is selected. An element that is not yet visible gets an IsVisibleChanged handler that does the
' same once it turns visible. Setting False does nothing, and the callback runs only on a change,
' so the value must go back to False before another True will focus again.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls.Primitives

Public Class FocusExtension

    ''' <summary>
    ''' Defaults to False, so the first True set on an element always raises
    ''' OnIsFocusedPropertyChanged.
    ''' </summary>
    Public Shared ReadOnly IsFocusedProperty _
   As DependencyProperty =
   DependencyProperty.RegisterAttached(
   "IsFocused", GetType(Boolean),
   GetType(FocusExtension),
   New UIPropertyMetadata(False, AddressOf OnIsFocusedPropertyChanged))

    Public Shared Function GetIsFocused(
     element As DependencyObject) As Boolean
        If element Is Nothing Then _
          Throw New ArgumentNullException("element")

        Return CBool(element.GetValue(IsFocusedProperty))
    End Function

    Public Shared Sub SetIsFocused(
      element As DependencyObject, value As Boolean)
        If element Is Nothing Then _
          Throw New ArgumentNullException("element")

        element.SetValue(IsFocusedProperty, value)
    End Sub

    Private Shared Sub OnIsFocusedPropertyChanged(
      d As DependencyObject,
      e As DependencyPropertyChangedEventArgs)
        ' DirectCast throws InvalidCastException if the property is set on a DependencyObject that
        ' is not a UIElement.
        Dim uie = DirectCast(d, UIElement)

        If CBool(e.NewValue) Then
            If uie.IsVisible Then
                Keyboard.Focus(uie)
                uie.Focus() ' Don't care about false values.
                Dim tb = TryCast(uie, TextBoxBase)
                If tb IsNot Nothing Then
                    tb.SelectAll()
                End If
            Else
                AddHandler uie.IsVisibleChanged, Sub(dd As DependencyObject, ee As DependencyPropertyChangedEventArgs)
                                                     Dim element = DirectCast(dd, UIElement)
                                                     ' ee.NewValue is the new IsVisible value, so
                                                     ' focusing happens only on the change to visible.
                                                     If CBool(e.NewValue) AndAlso CBool(ee.NewValue) Then
                                                         If element.IsVisible Then
                                                             Keyboard.Focus(element)
                                                             element.Focus() ' Don't care about false values.
                                                             Dim tb = TryCast(element, TextBoxBase)
                                                             If tb IsNot Nothing Then
                                                                 tb.SelectAll()
                                                             End If
                                                         End If
                                                     End If
                                                 End Sub
            End If
        End If
    End Sub


End Class
