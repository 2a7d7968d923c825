Imports System.Windows
Imports System.Windows.Controls.Primitives

Partial Public Class GarmeNixPopupMenu

    ''Zavření menu po kliknutí myší
    ''' <summary>
    ''' Zavre hlavni menu po kliknuti na posledni oconko
    ''' </summary>
    Private Sub Grid_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Try
            ' Runs before the cast, so the toggle is cleared even when opening the item below
            ' fails.
            Me.chkZobrazMenu.IsChecked = False
            Dim menicko As common.clsMenicko 'sender je Grid, jehož DataContext je navázána na našeho Menicko
            ' Sender is the template Grid, whose DataContext must be a clsMenicko; otherwise the
            ' cast throws, the empty Catch swallows it and nothing opens.
            menicko = DirectCast(DirectCast(sender, System.Windows.Controls.Grid).DataContext, common.clsMenicko)
            menicko.URL.ZobrazCommand.Execute(Nothing)
        Catch ex As System.Exception
        End Try
        
    End Sub

    Public Sub New()

        ' Inicializace komponent navrhnutých v prostředí návrhu
        Me.InitializeComponent()

    End Sub

End Class
