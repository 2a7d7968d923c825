' Makes a TreeView's selection bindable. Once attached, the behavior copies every
' SelectedItemChanged value into its SelectedItem dependency property, so a binding on that
' property receives what the user picks. In the other direction, a value written to the property
' selects a node only when it is a TreeViewItem container; any other object, such as a data item,
' leaves the tree's selection unchanged.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interactivity

Public Class BindableSelectedItemBehavior
    Inherits Behavior(Of TreeView)

    Public Shared ReadOnly SelectedItemProperty As DependencyProperty =
     DependencyProperty.Register("SelectedItem", GetType(Object),
     GetType(BindableSelectedItemBehavior), New UIPropertyMetadata(Nothing,
     AddressOf OnSelectedItemChanged))

    Public Property SelectedItem As Object
        Get
            Return GetValue(SelectedItemProperty)
        End Get
        Set(value As Object)
            SetValue(SelectedItemProperty, value)
        End Set
    End Property

    Private Shared Sub OnSelectedItemChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim item As TreeViewItem = TryCast(e.NewValue, TreeViewItem)

        If item IsNot Nothing Then
            item.SetValue(TreeViewItem.IsSelectedProperty, True)
        End If
    End Sub

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        AddHandler Me.AssociatedObject.SelectedItemChanged, AddressOf OnTreeViewSelectedItemChanged
    End Sub

    Protected Overrides Sub OnDetaching()
        MyBase.OnDetaching()
        If Me.AssociatedObject IsNot Nothing Then
            RemoveHandler Me.AssociatedObject.SelectedItemChanged, AddressOf OnTreeViewSelectedItemChanged
        End If
    End Sub

    Private Sub OnTreeViewSelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))
        ' Writing here also runs OnSelectedItemChanged, which only re-selects the node when
        ' e.NewValue is already a TreeViewItem.
        Me.SelectedItem = e.NewValue
    End Sub
End Class
