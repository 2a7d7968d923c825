Imports System.Windows.Controls
Imports System.Windows.Interactivity


''' <summary>
''' Behavior na kliknuti na tlacitko. okamzite zobrazi contextovou nabidku uvedenou v nastaveni.
''' </summary>
''' <remarks>zakladni pouziti
''' <Button Content="Zobrazit menu">
'''<i:Interaction.Behaviors>
'''<cnt:behLevyKlikContextMenu/>
'''</i:Interaction.Behaviors>
'''<Button.ContextMenu>
'''<ContextMenu>
'''<MenuItem Header="Edit"/>
'''<MenuItem Header="Delete"/>
'''</ContextMenu>
'''</Button.ContextMenu>
'''</Button>
''' </remarks>
Public Class behLevyKlikContextMenu
    Inherits Behavior(Of Button)
    
    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        If Me.AssociatedObject IsNot Nothing Then

            ' Removing first keeps a single subscription if OnAttached runs more than once.
            RemoveHandler Me.AssociatedObject.Click, AddressOf Me.Click
            AddHandler Me.AssociatedObject.Click, AddressOf Me.Click
        End If
    End Sub
    Protected Overrides Sub OnDetaching()
        MyBase.OnDetaching()
        If Me.AssociatedObject IsNot Nothing Then
            RemoveHandler Me.AssociatedObject.Click, AddressOf Me.Click
        End If
    End Sub

    Private Sub Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        ' A button with no ContextMenu does nothing on click.
        If Me.AssociatedObject IsNot Nothing AndAlso Me.AssociatedObject.ContextMenu IsNot Nothing Then
            ' With the button as placement target, the menu opens at the button on a left
            ' click, not only on a right click.
            Me.AssociatedObject.ContextMenu.PlacementTarget = sender
            Me.AssociatedObject.ContextMenu.IsOpen = True
        End If
    End Sub
End Class
