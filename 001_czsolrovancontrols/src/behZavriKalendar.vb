' Releases the mouse capture after a button is released over the attached Calendar, when the
' capture belongs to a Calendar or CalendarItem, so later mouse input reaches other elements
' directly.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interactivity
Imports System.Windows.Controls.Primitives

Public Class behZavriKalendar
    Inherits Behavior(Of Calendar)

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        If Me.AssociatedObject IsNot Nothing Then
            RemoveHandler Me.AssociatedObject.PreviewMouseUp, AddressOf Me.MouseUp
            AddHandler Me.AssociatedObject.PreviewMouseUp, AddressOf Me.MouseUp
        End If
    End Sub

    Protected Overrides Sub OnDetaching()
        If Me.AssociatedObject IsNot Nothing Then
            RemoveHandler Me.AssociatedObject.PreviewMouseUp, AddressOf Me.MouseUp
        End If
        MyBase.OnDetaching()
    End Sub

    Private Sub MouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' By operator precedence the AssociatedObject test guards only the Calendar case; a
        ' captured CalendarItem is released regardless.
        If (Me.AssociatedObject IsNot Nothing AndAlso
            TypeOf (Mouse.Captured) Is Calendar) OrElse
            TypeOf (Mouse.Captured) Is CalendarItem Then
            Mouse.Capture(Nothing)
        End If
    End Sub


End Class
