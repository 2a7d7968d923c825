' A WPF TextBox subclass that, when SelectAllOnFocus is true, selects all of its text whenever it
' gains keyboard focus or is double-clicked. A mouse press on the box while it lacks focus is
' intercepted. Focus is set directly, so the click does not place the caret and collapse the
' selection that OnGotKeyboardFocus has just made. SelectAllOnFocus defaults to False, which
' leaves plain TextBox behaviour.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Textové pole rozšířené o funkci označit celý text při vstupu pomocí klávesnice
''' </summary>
Public Class GarmeNixTextBox
    Inherits TextBox

#Region " Konstanty, proměnné "
    ''' <summary>
    ''' Zornění zda automaticky označit celý text při přechodu na toto textové pole pomocí klávesnice
    ''' </summary>
    Public Shared ReadOnly SelectAllOnFocusProperty As DependencyProperty = _
    DependencyProperty.Register(Name:="SelectAllOnFocus", _
                                propertyType:=GetType(Boolean), _
                                ownerType:=GetType(GarmeNixTextBox), _
                                typeMetadata:=New FrameworkPropertyMetadata(False))

#End Region


#Region "Public Properties"
    ''' <summary>
    ''' The Category attribute only groups the property in a designer's property grid.
    ''' </summary>
    <Category("GarmeNix")> _
    Public Property SelectAllOnFocus() As Boolean
        Get
            Return GetValue(SelectAllOnFocusProperty)
        End Get
        Set(value As Boolean)
            SetValue(SelectAllOnFocusProperty, value)
        End Set
    End Property
#End Region


#Region " Events handlers "
    ''' <summary>
    ''' Marking the event handled keeps the base TextBox from treating this press as a caret
    ''' placement, which would undo the SelectAll that Focus() triggers through OnGotKeyboardFocus.
    ''' Once the box has focus, presses pass through normally so the caret can be positioned.
    ''' </summary>
    Protected Overrides Sub OnPreviewMouseLeftButtonDown(ByVal e As System.Windows.Input.MouseButtonEventArgs)
        MyBase.OnPreviewMouseLeftButtonDown(e)
        If SelectAllOnFocus AndAlso Not Me.IsKeyboardFocusWithin Then
            Me.Focus()
            e.Handled = True
        End If
    End Sub

    Protected Overrides Sub OnGotKeyboardFocus(ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        MyBase.OnGotKeyboardFocus(e)
        SelectAllText()
    End Sub

    ''' <summary>
    ''' When enabled, a double click selects the whole text rather than just the word under the
    ''' pointer.
    ''' </summary>
    Protected Overrides Sub OnMouseDoubleClick(ByVal e As System.Windows.Input.MouseButtonEventArgs)
        MyBase.OnMouseDoubleClick(e)
        SelectAllText()
    End Sub

    ''' <summary>
    ''' Shared guard for both triggers, so nothing is selected while SelectAllOnFocus is False.
    ''' </summary>
    Private Sub SelectAllText()
        If SelectAllOnFocus Then
            Me.SelectAll()
        End If
    End Sub
#End Region

End Class
