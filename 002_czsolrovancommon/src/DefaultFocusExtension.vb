' Defines an attached Boolean property. When it is set to True on an element, that element gets
' keyboard focus once its topmost logical ancestor raises Loaded, and all text is selected if the
' element is a TextBox. The change callback finds the root, then attaches a one-shot Loaded
' handler that does the focusing.
Imports System.Windows

Public Class DefaultFocusExtension
    ''' <summary>
    ''' Default is False; only changes to True register a focus handler, and changing back to False
    ''' does nothing.
    ''' </summary>
    Public Shared ReadOnly DefaultFocusProperty As DependencyProperty = _
       DependencyProperty.RegisterAttached("DefaultFocus", _
       GetType(Boolean), GetType(DefaultFocusExtension), _
       New UIPropertyMetadata(False, AddressOf OnDefaultFocusPropertyChanged))


    Public Shared Function GetDefaultFocus(ByVal element As DependencyObject) As Boolean
        ' The Get/Set pair follows the attached-property accessor pattern that XAML uses to read
        ' and write this value.
        If element Is Nothing Then Throw New ArgumentNullException("element")
        Return CBool(element.GetValue(DefaultFocusProperty))
    End Function

    Public Shared Sub SetDefaultFocus(ByVal element As DependencyObject, _
                                      ByVal value As Boolean)
        If element Is Nothing Then Throw New ArgumentNullException("element")
        element.SetValue(DefaultFocusProperty, value)
    End Sub

    Private Shared Sub OnDefaultFocusPropertyChanged _
        (ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If CBool(e.NewValue) Then
            ' Both start at d: focusElement keeps the target, while element walks up to the root.
            ' DirectCast throws if d is not a FrameworkElement.
            Dim focusElement As FrameworkElement = DirectCast(d, FrameworkElement)
            Dim element As FrameworkElement = DirectCast(d, FrameworkElement)

            ' Climbs the logical tree to the root, stopping at the first parent that is not a
            ' FrameworkElement.
            While TypeOf element.Parent Is FrameworkElement
                element = DirectCast(element.Parent, FrameworkElement)
            End While

            If element IsNot Nothing Then
                ' Focusing waits for the root's Loaded event. Each handler removes itself after
                ' it runs once.
                Dim handler As RoutedEventHandler = Nothing
                ' Declared before assignment so the lambda can refer to itself when removing the
                ' handler.
                handler = _
                    Sub(sender As Object, er As RoutedEventArgs)
                        RemoveHandler element.Loaded, handler
                        ' The handler is already removed here, so returning when the base
                        ' directory path contains "\IDE\" skips focusing for good.
                        If (AppDomain.CurrentDomain.BaseDirectory.Contains("\IDE\")) Then
                            Exit Sub
                        End If

                        ' Runs after the root has loaded; SelectAll then highlights existing text
                        ' so typing replaces it.
                        Input.Keyboard.Focus(focusElement)
                        Dim textBox As Controls.TextBox = TryCast(focusElement, Controls.TextBox)
                        If textBox IsNot Nothing Then textBox.SelectAll()
                    End Sub
                AddHandler element.Loaded, handler
            End If
        End If
    End Sub
End Class
