' Client search box built on GarmeNixVyhledavani: the constructor sets the search parameter, the
' searched and collection types, and the URL used to create a new client. While loaded, each box
' subscribes to the NactenaKarta and NactenyDoklad events of the signaler from
' clsSystemSignaler.GetSignaler. A Level 0 event that arrives while this box's mTextBox has
' keyboard focus sets Vyber to the matching client and marks the event handled. The detail command
' opens the selected client's window by ID and is offered only for a selection that is not new.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports cz.solrovan.common
Imports cz.solrovan.sys

<TemplatePart(Name:="PART_Text", Type:=GetType(TextBox))> _
Public Class GarmeNixVyhledavaniKlienta
    Inherits GarmeNixVyhledavani

    Public Sub New()
        MyBase.New()
        Me.ParametrHledani = "K"
        Me.TypHledanehoObjektu = GetType(clsKlient)
        Me.TypKolekce = GetType(colKlienti)
        Me.Novy = clsISKAMURL.AddURL("Jadro", "Klient")
        ' Both handlers run for every loaded instance of this box; each one acts only when its own
        ' text box holds keyboard focus, so a scan goes to the focused box alone.
        AddHandler Me.Loaded, AddressOf GarmeNixVyhledavaniKlienta_Loaded
        AddHandler Me.Unloaded, AddressOf GarmeNixVyhledavaniKlienta_Unloaded
    End Sub

    Private Sub GarmeNixVyhledavaniKlienta_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Removing before adding keeps one subscription per box when Loaded is raised again, so
        ' one event does not set Vyber twice.
        RemoveHandler clsSystemSignaler.GetSignaler.NactenaKarta, AddressOf SystemSignaler_NactenaKarta
        RemoveHandler clsSystemSignaler.GetSignaler.NactenyDoklad, AddressOf SystemSignaler_NactenyDoklad
        AddHandler clsSystemSignaler.GetSignaler.NactenaKarta, AddressOf SystemSignaler_NactenaKarta
        AddHandler clsSystemSignaler.GetSignaler.NactenyDoklad, AddressOf SystemSignaler_NactenyDoklad
    End Sub

    Private Sub GarmeNixVyhledavaniKlienta_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        RemoveHandler clsSystemSignaler.GetSignaler.NactenaKarta, AddressOf SystemSignaler_NactenaKarta
        RemoveHandler clsSystemSignaler.GetSignaler.NactenyDoklad, AddressOf SystemSignaler_NactenyDoklad
    End Sub

    Private Sub SystemSignaler_NactenaKarta(ByVal sender As Object, ByVal e As clsSystemSignaler.NactenaKartaEventArgs)
        ' Events at any other Level pass through untouched, and their Handled flag is left as it
        ' was.
        If (e.Level <> 0) Then Return
        If Keyboard.FocusedElement Is Nothing Then Return
        If mTextBox Is Nothing Then Return
        If Keyboard.FocusedElement IsNot mTextBox Then Return

        Me.Vyber = e.Karta.Klient
        e.Handled = True
    End Sub

    Private Sub SystemSignaler_NactenyDoklad(ByVal sender As Object, ByVal e As clsSystemSignaler.NactenyDokladEventArgs)
        If (e.Level <> 0) Then Return
        If Keyboard.FocusedElement Is Nothing Then Return
        If mTextBox Is Nothing Then Return
        If Keyboard.FocusedElement IsNot mTextBox Then Return
        If e.Klient IsNot Nothing Then
            Me.Vyber = e.Klient
        Else
            ' When the event carries no client, one is built from e.Doklad; it then faces the same
            ' IsNew test in ZobrazitDetailCommand as any other selection.
            Me.Vyber = colKlienti.VytvorKlientaDleNactenehoDokladu(e.Doklad)
        End If
        e.Handled = True
    End Sub

    Public Overrides ReadOnly Property ZobrazitDetailCommand() As Boolean
        Get
            If (Me.Vyber Is Nothing) Then
                Return False
            ElseIf (Me.Vyber.IsNew) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DetailCommand As System.Windows.Input.ICommand
        Get
            ' Each read returns a new command object; it runs ZobrazDetail, which checks the
            ' selection again before opening anything.
            Return New clsGenericCommand(AddressOf Me.ZobrazDetail)
        End Get
    End Property

    Private Sub ZobrazDetail()
        Dim klient As clsKlient = TryCast(Me.Vyber, clsKlient)
        If klient Is Nothing Then Return
        Dim uri As clsISKAMURL = clsISKAMURL.AddURL("Jadro", "Klient").AddValue("ID", klient.ID)
        clsJadroISKAM.GetJadro().ZobrazOkno(uri, True)
    End Sub

End Class
