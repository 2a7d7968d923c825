' Represents one billing period of a clsSluzba from the VyuctovaniSluzeb table. Its amount, dates,
' receivable and cancellation data are read-only here, and changes go through HotelDB. Cancelling
' runs through ZrusMeCommand: its test, muzesZrusitVyuctovani, gates the overload that checks for
' an invoice, asks the user and then calls the public ZrusMe. NavazujeNaPredchozi tells whether
' this period follows on from an earlier one, and it listens to the service's billing collection
' so it can raise change notifications for itself.
Imports System.Windows.Input
Imports cz.solrovan.common

Public Class clsVyuctovaniSluzby
    Inherits DataRowBasedObject

    ''' <summary>
    ''' After the base adjustment, the initial load query matches no rows (0=1), so no billing is
    ''' preloaded and rows arrive on demand.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        With LoadParams
            .SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
            .LoadCommandForInitialLoad = "SELECT * FROM VyuctovaniSluzeb WHERE 0=1"
        End With
    End Sub

    Public Overrides Sub ZrusMe()
        ' Unsaved billing has no row to cancel. For saved billing, HotelDB receives a filter on
        ' alias VS with this ID.
        If Not IsNew Then HotelDB.ZrusVyuctovaniSluzeb("VS.ID=" & ID)
    End Sub
    Public ReadOnly Property ZrusMeCommand As ICommand
        Get
            ' AddressOf ZrusMe binds to the private overload that takes a parameter. Me and the
            ' names IsNew and Zruseno are passed along with the test; these are the properties of
            ' this object that the test reads directly.
            Return New clsGenericCommand(AddressOf muzesZrusitVyuctovani, AddressOf ZrusMe, Me, "IsNew", "Zruseno")
        End Get
    End Property

    Private Function muzesZrusitVyuctovani(param As Object) As Boolean
        ' Cancelling is allowed only for saved, not yet cancelled billing, with the
        ' ZrusitVyuctovani hotel permission, and only when the service has a stay whose type is
        ' not Odhlasen.
        Return Not Me.Zruseno.HasValue AndAlso Not IsNew AndAlso sys.clsOpravneni.Hotel.ZrusitVyuctovani AndAlso
            Me.Sluzba IsNot Nothing AndAlso Me.Sluzba.Ubytovani IsNot Nothing AndAlso
            Me.Sluzba.Ubytovani.IDkTypyUbytovani <> TypyUbytovani.Odhlasen
    End Function
    Private Overloads Sub ZrusMe(ByVal param As Object)
        ' Billing already on an invoice document is refused before the user is asked to confirm.
        ' Billing with no receivable has no invoice.
        If Me.Pohledavka IsNot Nothing AndAlso Me.Pohledavka.DokladFaktura IsNot Nothing Then
            sys.clsJadroISKAM.GetJadro.ErrorDialog(Roos.GRS(5188), False, 5000)
            Exit Sub
        End If
        If Not sys.clsJadroISKAM.GetJadro.YesNoDialog(Roos.GRS(3945)) Then Exit Sub
        ' Zruseno is read again after the database call. If it is still empty while the service is
        ' Skryt, resource message 1489 is shown.
        Me.ZrusMe()
        If Not Me.Zruseno.HasValue AndAlso Me.Sluzba.Skryt Then
            sys.clsJadroISKAM.GetJadro.ErrorDialog(Roos.GRS(1489), False, 5000)
        End If
    End Sub

    Public Sub ZmenCastkuVyuctovani(ByVal CastkaHotove As Decimal, ByVal CastkaFaktura As Decimal)
        ' Cash and invoice parts are passed separately, because Castka itself has no setter.
        HotelDB.ZmenCastkuVyuctovaniSluzby(Me, CastkaHotove, CastkaFaktura)
    End Sub

    Public ReadOnly Property NavazujeNaPredchozi As Boolean
        Get
            ' A period that starts on the service's own start counts as following on.
            If Me.Zacatek = Me.Sluzba.Zacatek Then Return True
            Static vcol As vcolVyuctovaniSluzeb = Nothing
            ' The Static local is kept per instance, so the handler is attached once per billing
            ' object, on the first read that reaches this line.
            If vcol Is Nothing Then vcol = Me.Sluzba.VyuctovaniSluzeb : AddHandler vcol.CollectionChanged, AddressOf VyuctovaniSluzeb_CollectionChanged
            ' Otherwise it looks for a billing of the same service whose Konec equals this
            ' Zacatek; for example, a period starting on day 15 follows on from one ending on day
            ' 15. SingleOrDefault throws if two such billings exist.
            Return vcol.SingleOrDefault(Function(x) x.Konec = Me.Zacatek) IsNot Nothing
        End Get
    End Property

    Private Sub VyuctovaniSluzeb_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Any change in the service's billing list raises a change notification for
        ' NavazujeNaPredchozi.
        OnPropertyChanged("NavazujeNaPredchozi")
    End Sub

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim params As New LoadParams
        With params
            .LoadCommandForAllMembers = "SELECT * FROM VyuctovaniSluzeb WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM VyuctovaniSluzeb"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
            .ConnectionName = "Hotel"
            .TableName = "VyuctovaniSluzeb"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colVyuctovaniSluzeb"
        End With
        UpravLoadParams(params)
        Return params
    End Function
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property Castka As Decimal
        Get
            Return Me.Item("Castka")
        End Get
    End Property
    Public ReadOnly Property ID As Integer
        Get
            Return Me.Item("ID")
        End Get
    End Property
    Public ReadOnly Property Pohledavka As sys.clsPohledavka
        Get
            If Me.Item("IDPohledavky") Is Nothing Then Return Nothing
            ' The receivable key is a Guid, unlike the integer keys of the other references.
            Return sys.colPohledavky.GetItem(CType(Me.Item("IDPohledavky"), Guid))
        End Get
    End Property
    Public ReadOnly Property Sluzba As clsSluzba
        Get
            If Me.Item("IDSluzby") Is Nothing Then Return Nothing
            Return colSluzby.GetItem(CType(Me.Item("IDSluzby"), Integer))
        End Get
    End Property
    <PopisParametru(1430)>
    Public ReadOnly Property UzivatelZrusil As sys.clsUzivatel
        Get
            If Me.Item("IDUzivateleZrusil") Is Nothing Then Return Nothing
            Return sys.colUzivatele.GetItem(CType(Me.Item("IDUzivateleZrusil"), Short))
        End Get
    End Property
    Public ReadOnly Property Konec As Date
        Get
            Return Me.Item("Konec")
        End Get
    End Property
    Public ReadOnly Property Zacatek As Date
        Get
            Return Me.Item("Zacatek")
        End Get
    End Property
    Public ReadOnly Property Zmeneno As Date
        Get
            Return Me.Item("Zmeneno")
        End Get
    End Property
    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As sys.clsUzivatel
        Get
            Return sys.colUzivatele.GetItem(CType(Me.Item("Zmenil"), Short))
        End Get
    End Property
    Public ReadOnly Property Zruseno As Date?
        Get
            Return Me.Item("Zruseno")
        End Get
    End Property

    ''' <summary>
    ''' Each foreign-key column maps to the property that exposes the referenced object. Other
    ''' columns keep their own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDPohledavky" : Return {"Pohledavka"}
            Case "IDSluzby" : Return {"Sluzba"}
            Case "IDUzivateleZrusil" : Return {"UzivatelZrusil"}
            Case Else : Return {ColumnName}
        End Select
    End Function

    Public Overrides ReadOnly Property ToStringP As String
        Get
            Dim lKlient As String = "", lOddelovac As String = ""
            ' The client text and separator are added only when the service has a stay with a
            ' client, giving "client | start - end" or just "start - end". Sluzba itself must be
            ' set.
            If Sluzba.Ubytovani IsNot Nothing AndAlso Sluzba.Ubytovani.Klient IsNot Nothing Then lKlient = Sluzba.Ubytovani.Klient.ToStringP : lOddelovac = " | "
            Return lKlient & lOddelovac & Me.Zacatek.ToShortDateString & " - " & Me.Konec.ToShortDateString
        End Get
    End Property
End Class
