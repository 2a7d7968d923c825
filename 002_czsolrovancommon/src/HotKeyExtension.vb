' Attached string property HotKey that parses a key gesture such as Alt+S and binds it to an
' action on the element: focusing it, selecting its text, running a button's command, or toggling
' a check box or a two-item combo box. Registration waits until the element is loaded. It then
' adds a KeyBinding to a root found by walking up the logical parents, or to a main window for
' Ctrl gestures. That root also gets KeyDown and KeyUp handlers that show a small MyPopup label
' with the key beside the target while Alt or Ctrl is held, and close the labels on release.
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports System
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Timers
Imports System.Runtime.InteropServices

Public Class HotKeyExtension

    ''' <summary>
    ''' True only while a button command runs from a gesture whose modifiers are exactly Control, so
    ''' the command can tell how it was invoked; a Finally block resets it to False.
    ''' </summary>
    Public Shared ReadOnly Property IsFromCtrlHotKey As Boolean
        Get
            Return mIsFromCtrlHotKey
        End Get
    End Property
    Private Shared mIsFromCtrlHotKey As Boolean = False

    ''' <summary>
    ''' The default is an empty string, which OnHotKeyPropertyChanged ignores, so the default
    ''' registers nothing.
    ''' </summary>
    Public Shared ReadOnly HotKeyProperty _
   As DependencyProperty = DependencyProperty.RegisterAttached(
       "HotKey", GetType(String), GetType(HotKeyExtension),
       New UIPropertyMetadata("", New PropertyChangedCallback(AddressOf OnHotKeyPropertyChanged)))

    Public Shared Function GetHotKey(ByVal element As DependencyObject) As String
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return CStr(element.GetValue(HotKeyProperty))
    End Function
    Public Shared Sub SetHotKey(ByVal element As DependencyObject, ByVal value As String)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(HotKeyProperty, value)
    End Sub

    Private Shared Sub OnHotKeyPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' An empty gesture string registers nothing; with late binding a Nothing value also
        ' compares equal to an empty string and exits here.
        If e.NewValue = "" Then
            Exit Sub
        End If

        Dim uie = DirectCast(d, FrameworkElement)
        ' Walking the parent chain needs the element to be in its tree, so an element that is not
        ' yet loaded defers the same work to its Loaded event.
        If uie.IsLoaded Then
            NastavHandleryFunction(uie, e).Invoke()
        Else
            AddHandler uie.Loaded, Sub(sender As Object, er As RoutedEventArgs)
                                       NastavHandleryFunction(uie, e).Invoke()
                                   End Sub
        End If

    End Sub

    ''' <summary>
    ''' Wraps the registration in an Action so it can run at once or later from the Loaded handler,
    ''' with the same element and event arguments.
    ''' </summary>
    Private Shared Function NastavHandleryFunction(ByVal uie As FrameworkElement, ByVal e As DependencyPropertyChangedEventArgs) As Action
        Return Sub()

                   Dim el As FrameworkElement
                   el = uie
                   ' Climbs logical parents until there is no parent or the parent's Tag text
                   ' contains StopHotkeyTree. In the second case el ends as the child of that
                   ' tagged parent, so the tagged element itself does not receive the binding.
                   While el.Parent IsNot Nothing AndAlso ((CType(el.Parent, FrameworkElement).Tag Is Nothing) OrElse Not CType(el.Parent, FrameworkElement).Tag.ToString.Contains("StopHotkeyTree"))
                       el = CType(el.Parent, FrameworkElement)
                   End While
                   If el Is Nothing Then
                       Exit Sub
                   End If

                   ' Parses the property text with the WPF key gesture serializer; for example,
                   ' Alt+S gives Key.S with ModifierKeys.Alt, and text it cannot parse throws
                   ' here.
                   Dim gesture = CType(New KeyGestureValueSerializer().ConvertFromString(CStr(e.NewValue), Nothing), KeyGesture)
                   Dim hotKeyBinding = New KeyBinding(New clsGenericCommand(
                                           Sub()
                                               ' The command action runs every matching branch in
                                               ' order, and a CheckBox is also a ButtonBase, so a
                                               ' check box can both run its command and toggle.
                                               Keyboard.Focus(uie)

                                               Dim uc = TryCast(uie, UserControl)
                                               If uc IsNot Nothing Then
                                                   ' For a UserControl, focus then moves from the
                                                   ' control to the next element in tab order, such as
                                                   ' a focusable child.
                                                   uc.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
                                               End If
                                               Dim tb = TryCast(uie, TextBoxBase)
                                               If tb IsNot Nothing Then
                                                   tb.SelectAll()
                                               End If

                                               Dim button = TryCast(uie, ButtonBase)
                                               If button IsNot Nothing AndAlso button.Command IsNot Nothing AndAlso button.Command.CanExecute(button.CommandParameter) Then
                                                   ' Open hint labels are closed before the command
                                                   ' runs.
                                                   ClosePopups()
                                                   Try
                                                       ' The comparison is exact, so a Ctrl+Shift gesture
                                                       ' leaves the flag False.
                                                       mIsFromCtrlHotKey = gesture.Modifiers = ModifierKeys.Control
                                                       button.Command.Execute(button.CommandParameter)
                                                   Finally
                                                       mIsFromCtrlHotKey = False
                                                   End Try
                                               End If

                                               Dim chk = TryCast(uie, CheckBox)
                                               If chk IsNot Nothing AndAlso chk.IsEnabled Then
                                                   ' A null IsChecked counts as False, so it becomes
                                                   ' True.
                                                   chk.IsChecked = Not chk.IsChecked.GetValueOrDefault()
                                               End If
                                               Dim comb = TryCast(uie, ComboBox)
                                               ' Only a combo box with exactly two items toggles:
                                               ' index 0 becomes 1, and index 1 or no selection
                                               ' (-1) becomes 0.
                                               If comb IsNot Nothing AndAlso comb.IsEnabled AndAlso comb.Items.Count = 2 Then
                                                   If comb.SelectedIndex = 0 Then
                                                       comb.SelectedIndex = 1
                                                   Else
                                                       comb.SelectedIndex = 0
                                                   End If

                                               End If
                                           End Sub), gesture)

                   ' Ctrl gestures are registered on the MainWindow reached through
                   ' clsChildWindow.JadroISKAM instead of the found root; if either is Nothing,
                   ' nothing is registered, not even the hint handlers.
                   If gesture.Modifiers = ModifierKeys.Control Then
                       If clsChildWindow.JadroISKAM Is Nothing Then
                           Exit Sub
                       End If
                       el = clsChildWindow.JadroISKAM.MainWindow
                       If el Is Nothing Then
                           Exit Sub
                       End If
                   End If
                   ' Each registration adds its own binding and KeyDown handler, so every
                   ' hot-keyed element under one root shows its own hint.
                   el.InputBindings.Add(hotKeyBinding)
                   AddHandler el.KeyDown, Sub(sender As Object, ekey As KeyEventArgs)
                                              Dim ok As Boolean = False
                                              If gesture.Modifiers = ModifierKeys.Alt Then
                                                  ' Alt arrives as Key.System with the real key in
                                                  ' SystemKey, while Ctrl is reported in Key; gestures
                                                  ' with other or combined modifiers leave ok False
                                                  ' and show no hint.
                                                  ok = (ekey.SystemKey = Key.LeftAlt) Or (ekey.SystemKey = Key.RightAlt)
                                              ElseIf gesture.Modifiers = ModifierKeys.Control Then
                                                  ok = (ekey.Key = Key.LeftCtrl) Or (ekey.Key = Key.RightCtrl)
                                              End If
                                              ' Hidden or disabled targets get no hint; the empty
                                              ' branch skips them.
                                              If Not (uie.IsVisible AndAlso uie.IsEnabled) Then
                                              ElseIf ok Then
                                                  Dim popup As Popup = Nothing
                                                  ' Reuses the popup cached for this element and
                                                  ' creates one only on the first press.
                                                  If (mNavigationPopups.ContainsKey(uie)) Then
                                                      popup = mNavigationPopups(uie)
                                                  End If
                                                  If (popup Is Nothing) Then
                                                      ' The label sits to the left of the target, shifted
                                                      ' 12 units right and 3 up, and is at least 24 wide.
                                                      Dim mp As New MyPopup
                                                      mp.MinWidth = 24
                                                      mp.HorizontalOffset = 12
                                                      mp.VerticalOffset = -3
                                                      mp.PlacementTarget = uie
                                                      mp.Placement = Primitives.PlacementMode.Left
                                                      popup = mp
                                                      Dim s As String = gesture.Key.ToString
                                                      ' Digit keys drop the enum prefix, so Key.D5 shows
                                                      ' 5; the left and right arrow keys show arrow
                                                      ' characters; other keys show their enum name, such
                                                      ' as F2.
                                                      If (gesture.Key >= Key.D0) AndAlso (gesture.Key <= Key.D9) Then
                                                          s = gesture.Key.ToString.Substring(1)
                                                      ElseIf (gesture.Key = Key.Left) Then
                                                          s = "←"
                                                      ElseIf (gesture.Key = Key.Right) Then
                                                          s = "→"
                                                      End If

                                                      popup.Child = New Controls.Label With {.Content = s, .Background = New SolidColorBrush(Colors.Black), .Foreground = New SolidColorBrush(Colors.White), .HorizontalAlignment = HorizontalAlignment.Stretch, .BorderThickness = New Thickness(1), .BorderBrush = New SolidColorBrush(Colors.White), .HorizontalContentAlignment = HorizontalAlignment.Center}
                                                      SyncLock mNavigationPopups
                                                          mNavigationPopups.Add(uie, mp)
                                                      End SyncLock
                                                  End If
                                                  popup.IsOpen = True
                                              End If
                                          End Sub
                   ' Releasing any key closes every open hint, including those of other roots.
                   AddHandler el.KeyUp, AddressOf ClosePopupsOnKeyUp

               End Sub
    End Function

    Private Shared mNavigationPopups As New Dictionary(Of FrameworkElement, MyPopup)

    Private Shared Sub ClosePopups()
        ' The count check skips taking the lock when no popup has been created yet.
        If mNavigationPopups.Count > 0 Then
            SyncLock mNavigationPopups
                For Each pop In mNavigationPopups.Values
                    pop.IsOpen = False
                Next
            End SyncLock
        End If
    End Sub

    Private Shared Sub ClosePopupsOnKeyUp(ByVal sender As Object, ByVal ekey As KeyEventArgs)
        ClosePopups()
    End Sub

End Class
''' <summary>
''' Hint popup that closes itself once neither Alt nor Ctrl is held, checked every 500 ms while it
''' is open.
''' </summary>
Public Class MyPopup
    Inherits Popup

    Private WithEvents mTimer As New System.Timers.Timer With {.Interval = 500, .Enabled = False}

    Private mDispatcher As Dispatcher = Nothing

    <DllImport("user32", EntryPoint:="SetWindowPos")>
    Private Shared Function SetWindowPos(ByVal hwnd As IntPtr, ByVal hwndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    End Function

    Protected Overrides Sub OnOpened(ByVal e As System.EventArgs)
        MyBase.OnOpened(e)
        ' Captures the dispatcher of the thread opening the popup, which the timer callback needs
        ' in order to close it.
        mDispatcher = Dispatcher.CurrentDispatcher

        Me.mTimer.Start()
    End Sub



    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so IsOpen is set through the
    ''' captured dispatcher; the timer stops first, and OnOpened starts it again on the next open.
    ''' </summary>
    Private Sub mTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles mTimer.Elapsed
        If Not (My.Computer.Keyboard.AltKeyDown Or My.Computer.Keyboard.CtrlKeyDown) Then
            mTimer.Stop()
            mDispatcher.BeginInvoke(Sub()
                                       Me.IsOpen = False
                                   End Sub)
        End If
    End Sub


End Class
