' Client entity backed by one row of the Klienti table: typed properties read and write its
' columns through the base indexer, while lazily cached members pull the client's notes,
' sub-accounts, cards and debt from shared collections. The scalar setters pass each new value
' through MenimHodnotuPropertky and then cut strings to the limits listed in DelkyRetezcu. The
' OnPropertyChanged override chains derived notifications and, when RC changes, may fill Pohlavi
' and DatumNarozeni. Payments go through Nabit, NabitKartou or NabitJinak, which build a
' clsPlatba.NabitiInfo from a ParametryNabiti, record it with clsPlatba.VlozNabiti and then call
' the PoNabiti callback on the paths that complete. Loading is configured by GetLoadParams
' followed by UpravLoadParams, whose initial-load query replaces the one set before it.
Imports System.Windows.Input
Imports cz.solrovan.common
Imports cz.solrovan.common.Roos

Public Class clsKlient
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Set once colKlientiPoznamky.NactiPoznamkyKlienta has run for this instance; nothing in this
    ''' class resets it, so the load happens at most once per object even when several notes
    ''' properties are read.
    ''' </summary>
    Private mPoznamkyNacteny As Boolean = False
    ''' <summary>
    ''' Starts True, so JeNabijeniPotvrzeno reads True until Nabit has run; each Nabit call
    ''' overwrites it with the outcome of its dialog.
    ''' </summary>
    Private mJeNabijeniPotvrzeno As Boolean = True


    ''' <summary>
    ''' Shared by all clients: caches the SystemDB.DejFinancovaniString result per IDFinancovani
    ''' value, so each distinct value is looked up once per process; this class adds entries but
    ''' never removes them.
    ''' </summary>
    Private Shared mFinancovaniStrings As New Dictionary(Of Integer, String)

    ' Zajistí nahrání poznámek
    Private Sub nactiPoznamky()
        ' All four notes properties call this before their own Dej... query, so the client's notes
        ' are loaded once and then shared by the four filtered views.
        If Not mPoznamkyNacteny Then
            colKlientiPoznamky.NactiPoznamkyKlienta(Me)
            mPoznamkyNacteny = True
        End If
    End Sub

    ''' <summary>
    ''' Všechny klientovi poznámky
    ''' Pokud není klient uložen, nevrací nic
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property VsechnyPoznamky() As vcolKlientiPoznamky
        Get
            ' Loads and caches only for a saved client; while IsNew is True the field stays
            ' Nothing and the check repeats on every read, so the first read after saving performs
            ' the load. Once set, the cached collection is returned without reloading.
            If mVsechnyPoznamky Is Nothing AndAlso Not IsNew Then
                ' Runs before the Dej... call so this client's notes are already loaded when the
                ' filtered collection is requested.
                nactiPoznamky()
                mVsechnyPoznamky = colKlientiPoznamky.DejVsechnyPoznamkyKlienta(Me)
            End If

            Return mVsechnyPoznamky
        End Get
    End Property
    Private mVsechnyPoznamky As vcolKlientiPoznamky

    ''' <summary>
    ''' Všechny klientovi interní poznámky
    ''' Pokud není klient uložen, vrací Nothing
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property InterniPoznamky() As vcolKlientiPoznamky
        Get
            ' Same saved-only lazy caching as VsechnyPoznamky, with its own field, so each of the
            ' four collections is fetched independently on its first read.
            If mInterniPoznamky Is Nothing AndAlso Not IsNew Then
                nactiPoznamky()
                mInterniPoznamky = colKlientiPoznamky.DejInterniPoznamkyKlienta(Me)
            End If

            Return mInterniPoznamky
        End Get
    End Property
    Private mInterniPoznamky As vcolKlientiPoznamky

    ''' <summary>
    ''' Všechny klientovi veřejné poznámky
    ''' Pokud není klient uložen, vrací Nothing
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property VerejnePoznamky() As vcolKlientiPoznamky
        Get
            ' Same pattern again; the shared load in nactiPoznamky is skipped here if another
            ' notes property already triggered it.
            If mVerejnePoznamky Is Nothing AndAlso Not IsNew Then
                nactiPoznamky()
                mVerejnePoznamky = colKlientiPoznamky.DejVerejnePoznamkyKlienta(Me)
            End If

            Return mVerejnePoznamky
        End Get
    End Property
    Private mVerejnePoznamky As vcolKlientiPoznamky

    ''' <summary>
    ''' Všechny klientovi aktivní upozorňovací poznámky
    ''' Pokud není klient uložen, vrací Nothing
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UpozornovaciPoznamky() As vcolKlientiPoznamky
        Get
            ' Same pattern; the change notification raised for IsNew in OnPropertyChanged prompts
            ' bound views to read this getter again after saving.
            If mUpozornovaciPoznamky Is Nothing AndAlso Not IsNew Then
                nactiPoznamky()
                mUpozornovaciPoznamky = colKlientiPoznamky.DejUpozornovaciPoznamkyKlienta(Me)
            End If

            Return mUpozornovaciPoznamky
        End Get
    End Property
    Private mUpozornovaciPoznamky As vcolKlientiPoznamky

    ''' <summary>
    ''' Celé jméno klienta včetně titulu.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CeleJmeno() As String
        Get
            ' An unsaved client has no stored name yet, so a fixed placeholder text is returned
            ' instead of the name columns.
            If IsNew Then
                Return "Nový klient"
            End If

            ' Builds 'Prijmeni Jmeno, Titul': with Prijmeni 'A', Jmeno 'B' and Titul 'C' the
            ' result is 'A B, C'. An empty Prijmeni adds no leading space, and an empty Titul adds
            ' no comma. VB compares Nothing as equal to an empty string, so null columns behave
            ' like empty ones here.
            Dim jmeno As String = Prijmeni

            If jmeno <> "" Then
                jmeno &= " "
            End If

            jmeno &= Me.Jmeno

            If Me.Titul <> "" Then
                jmeno &= ", " & Me.Titul
            End If

            Return jmeno
        End Get
    End Property

    ''' <summary>
    ''' Věk klienta
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Vek() As Nullable(Of Integer)
        Get
            ' Age in whole years, or Nothing when no birth date is stored; the year difference is
            ' reduced by one while this year's birthday is still ahead.
            If DatumNarozeni IsNot Nothing Then
                Dim r As Integer = Date.Today.Year - DatumNarozeni.Value.Year

                ' Example: birthday in month 7 and today in month 3 gives the difference minus
                ' one; same month, born on day 20 and today day 19, also minus one; on day 20
                ' itself the full difference is returned. A birthday on 29 February counts only
                ' from 1 March in non-leap years.
                If DatumNarozeni.Value.Month > Date.Today.Month Then
                    r -= 1
                ElseIf DatumNarozeni.Value.Month = Date.Today.Month And DatumNarozeni.Value.Day > Date.Today.Day Then
                    r -= 1
                End If

                Return r
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Kdo a kdy naposledy zkontroloval platnost dokladu.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property NaposledZkontroloval() As String
        Get
            ' The checking user and the date are both required; if either is missing, the text
            ' GRS(5208) is returned. The date part uses ToShortDateString, so the time stored by
            ' OznacKontroluDokladu is not shown.
            If UzivatelDokladKontroloval Is Nothing OrElse DokladKontrolovan Is Nothing Then
                Return GRS(5208)
            Else
                Return GRS(5206) & ": " & UzivatelDokladKontroloval.Login & " " & DokladKontrolovan.Value.ToShortDateString
            End If
        End Get
    End Property

    ''' <summary>
    ''' Všechny klientovi karty
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Karty() As colKarty
        Get
            ' Not cached: each read runs a new query on the System connection for the cards whose
            ' IDKlienti equals this client's ID and wraps the result in a new colKarty.
            Return New colKarty(clsSQLDatabase.GetDatabase("System").SQL("SELECT ID FROM Karty WHERE IDKlienti=" & clsSQLDatabase.NotNull(ID)))
        End Get
    End Property

    Public ReadOnly Property VsechnaPodkonta() As vcolKonta
        Get
            ' Nemá smysl pro neuložené klienty
            If IsNew Then
                ' Nothing is cached while the client is unsaved, so a read after saving builds the
                ' collection.
                Return Nothing
            End If

            ' A Static local in an instance property is kept per instance, so each client builds
            ' its vcolKonta once, and the handler below is attached only once per collection.
            Static mVsechnaPodkonta As vcolKonta = Nothing

            If mVsechnaPodkonta Is Nothing Then
                mVsechnaPodkonta = New vcolKonta(ID)

                ' Při změně podkont se aktualizují závislé vlastnosti
                AddHandler mVsechnaPodkonta.CollectionChanged, AddressOf VsechnaPodkonta_CollectionChanged
            End If

            Return mVsechnaPodkonta
        End Get
    End Property

    ' Při změně podkont je nutné updatovat všechny závislé proměnné
    Private Sub VsechnaPodkonta_CollectionChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
        ' Hlavní konto
        ' A change is raised for each account type, also when its last account was removed.
        OnPropertyChanged("HlavniKonto")

        ' Kauce
        OnPropertyChanged("Kauce")

        ' Kauce 2
        OnPropertyChanged("Kauce2")
    End Sub

    ''' <summary>
    ''' Picks the sub-account whose TypKonta.ID is 0, the same type id that Nabit passes as
    ''' IDTypyKont. SingleOrDefault returns Nothing when there is none and throws
    ''' InvalidOperationException when more than one account has that type.
    ''' </summary>
    Public ReadOnly Property HlavniKonto() As clsKonto
        Get
            ' VsechnaPodkonta is Nothing for an unsaved client, so an unsaved client has no main
            ' account.
            If VsechnaPodkonta IsNot Nothing Then
                Return VsechnaPodkonta.SingleOrDefault(Function(x) x.TypKonta.ID = 0)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same lookup as HlavniKonto for TypKonta.ID 1; it is re-announced together with HlavniKonto
    ''' and Kauce2 whenever the sub-account collection changes.
    ''' </summary>
    Public ReadOnly Property Kauce() As clsKonto
        Get
            If VsechnaPodkonta IsNot Nothing Then
                Return VsechnaPodkonta.SingleOrDefault(Function(x) x.TypKonta.ID = 1)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same lookup for TypKonta.ID 2.
    ''' </summary>
    Public ReadOnly Property Kauce2() As clsKonto
        Get
            If VsechnaPodkonta IsNot Nothing Then
                Return VsechnaPodkonta.SingleOrDefault(Function(x) x.TypKonta.ID = 2)
            Else
                Return Nothing
            End If
        End Get
    End Property


    ''' <summary>
    ''' Exposes the shared clsPohlavi.Pohlavi list through the instance, so the list can be reached
    ''' from an object bound to this client.
    ''' </summary>
    Public ReadOnly Property SeznamPohlavi() As ObjectModel.ReadOnlyCollection(Of clsPohlavi)
        Get
            Return clsPohlavi.Pohlavi
        End Get
    End Property


    ''' <summary>
    ''' Balance of the main account, or 0 when the client has no such account or is unsaved;
    ''' HodnotaKauce and HodnotaKauce2 follow the same pattern for their accounts.
    ''' </summary>
    <System.ComponentModel.Bindable(False)> Public ReadOnly Property HodnotaHlavniKonto() As Decimal
        Get
            ' Held in a local so the HlavniKonto lookup runs once instead of once for the test and
            ' again for the value.
            Dim Konto As clsKonto = Me.HlavniKonto

            If Konto IsNot Nothing Then
                Return Konto.Konto
            Else
                Return 0D
            End If
        End Get
    End Property

    <System.ComponentModel.Bindable(False)> Public ReadOnly Property HodnotaKauce() As Decimal
        Get
            ' Same as HodnotaHlavniKonto, using Kauce.
            Dim Konto As clsKonto = Me.Kauce

            If Konto IsNot Nothing Then
                Return Konto.Konto
            Else
                Return 0D
            End If
        End Get
    End Property

    <System.ComponentModel.Bindable(False)> Public ReadOnly Property HodnotaKauce2() As Decimal
        Get
            ' Same as HodnotaHlavniKonto, using Kauce2.
            Dim Konto As clsKonto = Me.Kauce2

            If Konto IsNot Nothing Then
                Return Konto.Konto
            Else
                Return 0D
            End If
        End Get
    End Property

    ''' <summary>
    ''' Zaznamená, že doklad kontroloval přihlášený uživatel a kdy to udělal
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OznacKontroluDokladu()
        ' Records the logged-in user and the current date and time. The OnPropertyChanged override
        ' turns a change of either property into a NaposledZkontroloval notification. Nothing is
        ' saved here.
        Me.UzivatelDokladKontroloval = clsJadroISKAM.GetJadro.PrihlasenyUzivatel
        Me.DokladKontrolovan = Now
    End Sub

    Public Overrides Sub SaveMe()
        ' Adds nothing to the base save.
        MyBase.SaveMe()
    End Sub

    Public Overrides Function ToString() As String
        ' Both text forms reuse CeleJmeno, so a new client shows the placeholder text.
        Return CeleJmeno
    End Function

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            Return CeleJmeno
        End Get
    End Property

    ''' <summary>
    ''' Rozdělí celé jméno klienta zadané v parametru na jméno a příjmení. Ty cpe do objektu klienta.
    ''' </summary>
    Public Sub RozdelNaJmenoAPrijmeni(ByVal Text As String)
        ' The split is done by SystemDB and read from the first row of the returned table, which
        ' therefore needs at least one row with Jmeno, Prijmeni and Pohlavi columns. Both names go
        ' through the normal setters, so MenimHodnotuPropertky and the 25-character cut apply.
        Dim dt As DataTable = SystemDB.RozdelNaJmenoAPrijmeni(Text)

        Me.Jmeno = dt.Rows(0)("Jmeno")
        Me.Prijmeni = dt.Rows(0)("Prijmeni")

        ' Only 'M' or 'Z' overwrite Pohlavi; any other returned value leaves the current Pohlavi
        ' as it was.
        Select Case CStr(dt.Rows(0)("Pohlavi"))
            Case "M"
                Me.Pohlavi = "M"

            Case "Z"
                Me.Pohlavi = "Z"
        End Select
    End Sub

    ''' <summary>
    ''' Objekt sledující celkový dluh klienta.
    ''' </summary>
    Public ReadOnly Property CelkovyDluh() As clsCelkovyDluhKlienta
        Get
            ' Fetched from the shared TableBasedCollection keyed by this client's ID, not stored
            ' on the client.
            Return TableBasedCollection(Of clsCelkovyDluhKlienta, Integer).GetItem(ID)
        End Get
    End Property

    ''' <summary>
    ''' URL konta klienta, ta která se otevře z editoru klienta,
    ''' nebo při evidenci uživatele.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property URLKonta() As clsISKAMURL
        Get
            ' A new URL is built on each read, carrying the client's ID as parameter ID.
            Return clsISKAMURL.AddURL("Jadro", "KontoKlienta") _
                .AddValue("ID", ID)
        End Get
    End Property

    ''' <summary>
    ''' Uhradí všechny pohledávky klienta
    ''' </summary>
    ''' <param name="PoNabiti"></param>
    ''' <remarks></remarks>
    Public Sub UhraditVsechnyPohledavky(ByVal PoNabiti As Action(Of ParametryNabiti))
        ' The whole current debt is proposed as the amount. ProvestUhrady = VsechnyPohledavky
        ' makes Nabit attach the IDs from both CelkovyDluh.SplatnePohledavky and
        ' CelkovyDluh.NesplatnePohledavky.
        Dim Castka As Decimal = Me.CelkovyDluh.CelkovyDluh
        Dim Parametry As New ParametryNabiti With {.PoNabiti = PoNabiti, .ProvestUhrady = ParametryNabiti.MoznostiUhrad.VsechnyPohledavky}

        Nabit(Castka, Parametry)
    End Sub

    ''' <summary>
    ''' Uhradí vybrané pohledávky klienta
    ''' </summary>
    ''' <param name="PoNabiti"></param>
    ''' <param name="PohledavkyIDs"></param>
    ''' <remarks></remarks>
    Public Sub UhraditVybranePohledavky(ByVal PoNabiti As Action(Of ParametryNabiti), ByVal PohledavkyIDs As List(Of Guid))
        Dim Castka As Decimal = 0D

        ' The amount is the sum of Dluh over the chosen IDs: receivables with Dluh 100 and 250
        ' give 350. An empty list gives 0, and an ID listed twice is counted twice.
        Castka = PohledavkyIDs.Sum(Function(x) TableBasedCollection(Of clsPohledavkaNeuhrazena, Guid).GetItem(x).Dluh)
        Dim Parametry As New ParametryNabiti With {.PoNabiti = PoNabiti, .ProvestUhrady = ParametryNabiti.MoznostiUhrad.VybranePohledavky}

        ' Nabit copies this list into NabitiInfo.UhradyPohledavek because ProvestUhrady is
        ' VybranePohledavky.
        Parametry.VybranePohledavkyKUhrade.AddRange(PohledavkyIDs)

        Nabit(Castka, Parametry)
    End Sub

    ''' <summary>
    ''' Dá částku k inkasu nebo vrátí přeplatek
    ''' </summary>
    ''' <param name="Castka"></param>
    ''' <param name="Parametry"></param>
    ''' <remarks></remarks>
    Public Sub DejKInkasuNeboVratitPreplatek(ByVal Castka As Decimal, ByVal Parametry As ParametryNabiti)
        ' A default ParametryNabiti is created so the code below never works on Nothing; with no
        ' caller-supplied object there is no callback to run.
        If Parametry Is Nothing Then
            Parametry = New ParametryNabiti
        End If

        ' Unlike Nabit, no dialog is shown and no receipt is printed: SystemDB.dejKInkasu handles
        ' the given amount, and the callback follows directly.
        SystemDB.dejKInkasu(Me, Castka)

        If Parametry.PoNabiti IsNot Nothing Then
            Parametry.PoNabiti.Invoke(Parametry)
        End If
    End Sub

    ''' <summary>
    ''' Zaznamená, zda bylo nabití uživatele potvrzeno
    ''' </summary>
    ''' <remarks></remarks>
    Public Property JeNabijeniPotvrzeno() As Boolean
        Get
            Return mJeNabijeniPotvrzeno
        End Get
        Set(ByVal value As Boolean)
            mJeNabijeniPotvrzeno = value
        End Set
    End Property

    ''' <summary>
    ''' Provede všechny úkony spojené s nabíjením a tiskem dokladů
    ''' </summary>
    ''' <param name="Castka">Částka k nabití</param>
    ''' <param name="Parametry">Parametry pro nabití</param>
    ''' <remarks></remarks>
    Public Sub Nabit(ByVal Castka As Decimal, ByVal Parametry As ParametryNabiti)
        ' A caller passing Nothing gets a default ParametryNabiti whose ProvestUhrady is
        ' VybranePohledavky with an empty list, so only manual receivables picked in the dialog
        ' are attached.
        If Parametry Is Nothing Then
            Parametry = New ParametryNabiti
        End If

        Dim okno As GarmeNixDialog
        ' Opens the Jadro/Nabit window as a dialog with the client ID and the proposed Castka; the
        ' amount, payment method and receipt choice actually used are read back from its
        ' DataContext.
        okno = clsJadroISKAM.GetJadro.ZobrazOkno(clsISKAMURL.AddURL("Jadro", "Nabit") _
                .AddValue("ID", ID) _
                .AddValue("Castka", Castka), True)

        ' A missing window, a window closed without a result, or an explicit False all count as
        ' cancellation: JeNabijeniPotvrzeno becomes False and nothing is recorded, printed or
        ' called back.
        If okno Is Nothing OrElse Not okno.DialogResult.HasValue OrElse okno.DialogResult = False Then
            JeNabijeniPotvrzeno = False
        Else
            JeNabijeniPotvrzeno = True

            ' Nastavení potrebných parametru pro nabití
            Parametry.SetSkutecneNabito(okno.DataContext.Castka)
            ' DataContext is read late-bound, so Castka, VystavitDoklad, ZpusobPlatby,
            ' RucniPohledavky and VystavitDokladNa must exist on the dialog's data object at run
            ' time. The values go into Parametry first because NabitiInfo takes its amount and
            ' method from there.
            Parametry.SetVystavenPokladniDoklad(okno.DataContext.VystavitDoklad)
            Parametry.SetZpusobPlatby(okno.DataContext.ZpusobPlatby)

            ' Skládáme parametry pro nabití
            Dim NabitiInfo As New clsPlatba.NabitiInfo

            ' The amount comes from the dialog through SkutecneNabito, not from the Castka
            ' argument, so an amount changed in the dialog is the one recorded.
            NabitiInfo.Castka = Parametry.SkutecneNabito
            NabitiInfo.IDKlienti = ID
            NabitiInfo.IDTypyKont = 0 ' Hlavni
            NabitiInfo.Zpusob = Parametry.ZpusobPlatby
            NabitiInfo.UhradyPohledavek = New List(Of Guid)
            ' The client's receivables in the shared collection are refreshed before the
            ' CelkovyDluh lists are read below, so the attached IDs match the database at this
            ' moment rather than an earlier load.
            TableBasedCollection(Of clsPohledavkaNeuhrazena, Guid).UpdateSharedTable("IDKlienti=" & clsSQLDatabase.NotNull(ID))

            ' Buď se jedna o všechny pohledavky, nebo o ty, které jsem si vybral
            Select Case Parametry.ProvestUhrady
                Case clsKlient.ParametryNabiti.MoznostiUhrad.VsechnyPohledavky
                    ' VsechnyPohledavky attaches both lists, SplatnePohledavky attaches only
                    ' SplatnePohledavky, and VybranePohledavky copies the caller's list.
                    For Each x As clsPohledavkaNeuhrazena In Me.CelkovyDluh.SplatnePohledavky
                        NabitiInfo.UhradyPohledavek.Add(x.ID)
                    Next

                    For Each x As clsPohledavkaNeuhrazena In Me.CelkovyDluh.NesplatnePohledavky
                        NabitiInfo.UhradyPohledavek.Add(x.ID)
                    Next

                Case clsKlient.ParametryNabiti.MoznostiUhrad.SplatnePohledavky
                    For Each x As clsPohledavkaNeuhrazena In Me.CelkovyDluh.SplatnePohledavky
                        NabitiInfo.UhradyPohledavek.Add(x.ID)
                    Next

                Case clsKlient.ParametryNabiti.MoznostiUhrad.VybranePohledavky
                    NabitiInfo.UhradyPohledavek.AddRange(Parametry.VybranePohledavkyKUhrade)
            End Select

            ' Pridame ruční pohledavky
            For Each RucniPohledavka As Object In okno.DataContext.RucniPohledavky
                ' Each dialog row is read late-bound through Vybrano and Pohledavka; a selected
                ' row whose Pohledavka is Nothing is skipped.
                If RucniPohledavka.Vybrano Then
                    Dim RP As clsRucniPohledavka = RucniPohledavka.Pohledavka

                    If Not RP Is Nothing Then
                        Dim Params As New clsRucniPohledavka.ParametryVyuctovani

                        ' The manual receivable is billed to this client for its full Castka, due
                        ' today and marked as paid, and the ID of the object returned by VyuctujMe
                        ' joins the receivables covered by this payment.
                        Params.IDKlienti = Me.ID
                        Params.Castka = RP.Castka
                        Params.Splatnost = Date.Today
                        Params.Uhrazena = True

                        NabitiInfo.UhradyPohledavek.Add(RP.VyuctujMe(Params).ID)
                    End If
                End If
            Next

            ' Transfers between sub-accounts supplied by the caller are passed on unchanged in the
            ' payment record.
            NabitiInfo.PodkontaPrevody = Parametry.PodkontaPrevody

            ' When VlozNabiti returns Nothing, no document is created or printed, but the PoNabiti
            ' callback below still runs.
            Dim Nabiti As clsPlatba = clsPlatba.VlozNabiti(NabitiInfo)

            If Nabiti IsNot Nothing Then
                ' With a receipt requested, a document covering the paid receivables takes
                ' precedence; only when none was printed does the payment method decide which
                ' single document is printed.
                If Parametry.VystavenPokladniDoklad Then
                    Dim AdresaTisku As String = okno.DataContext.VystavitDokladNa
                    Dim DokladVytisknut As Boolean = False

                    ' VytvorDD is attempted only when at least one receivable is attached; if it
                    ' returns Nothing, DokladVytisknut stays False and the fallback below runs.
                    If NabitiInfo.UhradyPohledavek.Count > 0 Then
                        Dim DD As clsDoklad = clsDoklad.VytvorDD(Me, NabitiInfo.UhradyPohledavek, Nabiti, AdresaTisku)

                        If Not DD Is Nothing Then
                            DD.Tisk()
                            DokladVytisknut = True
                        End If
                    End If

                    If DokladVytisknut = False Then
                        ' Cash: an existing document of the payment is printed as it is; otherwise
                        ' a new cash receipt is created, given the print address from the dialog
                        ' when that is not empty, and printed.
                        If NabitiInfo.Zpusob = ZpusobyPlatby.Hotovost Then
                            If Not Nabiti.Doklad Is Nothing Then
                                Nabiti.Doklad.Tisk()
                            Else
                                Dim PPD As clsDoklad = clsDoklad.VytvorPrijmovyPokladniDoklad(Nabiti)

                                If Not AdresaTisku = "" Then
                                    SystemDB.VlozProKohoDoDokladu(PPD, AdresaTisku)
                                    ' Reloaded after the database write and before Tisk, so the
                                    ' printed object carries the address just stored.
                                    PPD.ReloadMeNasilne()
                                End If

                                PPD.Tisk()
                            End If

                        ElseIf NabitiInfo.Zpusob = ZpusobyPlatby.PlatebniKarta Then
                            ' Card: the payment's own document gets the address and is printed;
                            ' without one, a card payment confirmation is created instead. Other
                            ' payment methods print nothing on this branch.
                            If Not Nabiti.Doklad Is Nothing Then
                                ' Existuje-li doklad k nabití, vytiskne se
                                If Not AdresaTisku = "" Then
                                    SystemDB.VlozProKohoDoDokladu(Nabiti.Doklad, AdresaTisku)
                                    Nabiti.Doklad.ReloadMeNasilne()
                                End If

                                Nabiti.Doklad.Tisk()
                            Else
                                ' Jinak se tiskne potvrzení k platbě kartou
                                Dim PSZ As clsDoklad = clsDoklad.VytvorPotvrzeniKPlatbeKartou(Nabiti)

                                ' VytvorPotvrzeniKPlatbeKartou may return Nothing, in which case
                                ' nothing is printed.
                                If Not PSZ Is Nothing Then

                                    If Not AdresaTisku = "" Then
                                        SystemDB.VlozProKohoDoDokladu(PSZ, AdresaTisku)
                                        PSZ.ReloadMeNasilne()
                                    End If

                                    PSZ.Tisk()
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Jestliže se nevystavuje doklad, musí se zkontrolovat, zda se jedná o platbu v hotovosti
                    If NabitiInfo.Zpusob = ZpusobyPlatby.Hotovost Then
                        ' Without a receipt, a cash payment still gets its cash receipt created,
                        ' just not printed; other methods create no document here.
                        clsDoklad.VytvorPrijmovyPokladniDoklad(Nabiti)
                    End If
                End If
            End If

            ' Runs for every confirmed dialog, whether or not VlozNabiti returned a payment, and
            ' receives Parametry filled with the dialog values.
            If Parametry.PoNabiti IsNot Nothing Then
                Parametry.PoNabiti.Invoke(Parametry)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Nabití kartou...
    ''' </summary>
    ''' <param name="Castka">Částka k nabití, při nule se zeptá uživatele</param>
    ''' <param name="Parametry"></param>
    ''' <remarks></remarks>
    Public Sub NabitKartou(ByVal Castka As Decimal, ByVal Parametry As ParametryNabiti)
        ' Card charge without the Nabit dialog: the amount is asked for only when Castka is 0, the
        ' user confirms it, the payment is recorded as PlatebniKarta and a confirmation is
        ' printed. Any exception is logged with clsLogError and not rethrown, and the callback is
        ' then skipped.
        Try
            If Parametry Is Nothing Then
                Parametry = New ParametryNabiti
            End If

            Dim SlipSaldoZprava As clsDoklad

            ' Zero means no amount is known yet; the NabitKartouCastku dialog supplies it, and
            ' cancelling ends the method with nothing recorded.
            If Castka = 0 Then
                Dim okno As GarmeNixDialog
                okno = clsJadroISKAM.GetJadro.ZobrazOkno(clsISKAMURL.AddURL("Jadro", "NabitKartouCastku") _
                        .AddValue("ID", ID), True)

                If okno Is Nothing OrElse Not okno.DialogResult.HasValue OrElse okno.DialogResult = False Then
                    Exit Sub
                End If

                Castka = okno.DataContext.Castka
            End If


            ' The question text is GRS(1478) with the amount formatted as '# ##0.00'; answering No
            ' exits before anything is recorded.
            If clsJadroISKAM.GetJadro.YesNoDialog(GRS(1478, Castka.ToString("# ##0.00"))) = False Then
                Exit Sub
            End If

            ' The wait cursor is set only after all questions, and Finally resets it on every
            ' exit, including the Exit Sub paths above and any exception.
            Mouse.OverrideCursor = Cursors.Wait

            ' Only SkutecneNabito is set on Parametry here; its ZpusobPlatby and
            ' VystavenPokladniDoklad keep the values they already had.
            Parametry.SetSkutecneNabito(Castka)

            ' Skládáme parametry pro nabití
            Dim NabitiInfo As New clsPlatba.NabitiInfo

            NabitiInfo.Castka = Parametry.SkutecneNabito
            NabitiInfo.IDKlienti = ID
            NabitiInfo.IDTypyKont = 0 ' Hlavni
            NabitiInfo.Zpusob = ZpusobyPlatby.PlatebniKarta
            NabitiInfo.UhradyPohledavek = New List(Of Guid)
            ' Refreshed so the receivable IDs collected next match the database. Unlike Nabit, no
            ' manual receivables are added.
            TableBasedCollection(Of clsPohledavkaNeuhrazena, Guid).UpdateSharedTable("IDKlienti=" & clsSQLDatabase.NotNull(ID))

            ' Buď se jedna o všechny pohledavky, nebo o ty, které jsem si vybral
            Select Case Parametry.ProvestUhrady
                Case clsKlient.ParametryNabiti.MoznostiUhrad.VsechnyPohledavky
                    For Each x As clsPohledavkaNeuhrazena In Me.CelkovyDluh.SplatnePohledavky
                        NabitiInfo.UhradyPohledavek.Add(x.ID)
                    Next

                    For Each x As clsPohledavkaNeuhrazena In Me.CelkovyDluh.NesplatnePohledavky
                        NabitiInfo.UhradyPohledavek.Add(x.ID)
                    Next

                Case clsKlient.ParametryNabiti.MoznostiUhrad.SplatnePohledavky
                    For Each x As clsPohledavkaNeuhrazena In Me.CelkovyDluh.SplatnePohledavky
                        NabitiInfo.UhradyPohledavek.Add(x.ID)
                    Next

                Case clsKlient.ParametryNabiti.MoznostiUhrad.VybranePohledavky
                    NabitiInfo.UhradyPohledavek.AddRange(Parametry.VybranePohledavkyKUhrade)
            End Select

            NabitiInfo.PodkontaPrevody = Parametry.PodkontaPrevody

            Dim Nabiti As clsPlatba = clsPlatba.VlozNabiti(NabitiInfo)

            ' The confirmation is built from the returned payment and printed when a document
            ' comes back; there is no receipt choice here.
            SlipSaldoZprava = clsDoklad.VytvorPotvrzeniKPlatbeKartou(Nabiti)
            If Not SlipSaldoZprava Is Nothing Then
                SlipSaldoZprava.Tisk()
            End If

            If Parametry.PoNabiti IsNot Nothing Then
                Parametry.PoNabiti.Invoke(Parametry)
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Nabití zvoleným způsobem platby
    ''' </summary>
    ''' <param name="Castka"></param>
    ''' <param name="ZpusobPlatby"></param>
    ''' <param name="Parametry"></param>
    ''' <remarks></remarks>
    Public Sub NabitJinak(ByVal Castka As Decimal, ByVal ZpusobPlatby As ZpusobyPlatby, ByVal Parametry As ParametryNabiti)
        ' Cash and card are handed to Nabit and NabitKartou, which run their own dialogs and
        ' recording, and Exit Sub keeps the path below from recording a second payment. Every
        ' other method only asks a yes/no question with its own GRS message and the formatted
        ' amount.
        Select Case ZpusobPlatby
            Case ZpusobyPlatby.Hotovost
                Nabit(Castka, Parametry)
                Exit Sub

            Case ZpusobyPlatby.PlatebniKarta
                NabitKartou(Castka, Parametry)
                Exit Sub

            Case ZpusobyPlatby.OdepsaniDluhu
                If clsJadroISKAM.GetJadro.YesNoDialog(GRS(4598, Castka.ToString("# ##0.00"))) = False Then
                    Exit Sub
                End If

            Case ZpusobyPlatby.PostovniPoukazka
                If clsJadroISKAM.GetJadro.YesNoDialog(GRS(4599, Castka.ToString("# ##0.00"))) = False Then
                    Exit Sub
                End If

            Case ZpusobyPlatby.Stravenka
                If clsJadroISKAM.GetJadro.YesNoDialog(GRS(4600, Castka.ToString("# ##0.00"))) = False Then
                    Exit Sub
                End If

            Case ZpusobyPlatby.ZeMzdy
                If clsJadroISKAM.GetJadro.YesNoDialog(GRS(4601, Castka.ToString("# ##0.00"))) = False Then
                    Exit Sub
                End If

            ' Any other ZpusobyPlatby value uses message GRS(4602).
            Case Else
                If clsJadroISKAM.GetJadro.YesNoDialog(GRS(4602, Castka.ToString("# ##0.00"))) = False Then
                    Exit Sub
                End If
        End Select

        ' From here the payment is recorded directly with the given Castka and method: no amount
        ' dialog, no manual receivables and no printing.
        If Parametry Is Nothing Then
            Parametry = New ParametryNabiti
        End If

        Parametry.SetSkutecneNabito(Castka)

        ' Skládáme parametry pro nabití
        Dim NabitiInfo As New clsPlatba.NabitiInfo

        NabitiInfo.Castka = Parametry.SkutecneNabito
        NabitiInfo.IDKlienti = ID
        NabitiInfo.IDTypyKont = 0 ' Hlavni
        NabitiInfo.Zpusob = ZpusobPlatby
        NabitiInfo.UhradyPohledavek = New List(Of Guid)
        TableBasedCollection(Of clsPohledavkaNeuhrazena, Guid).UpdateSharedTable("IDKlienti=" & clsSQLDatabase.NotNull(ID))

        ' Buď se jedna o všechny pohledavky, nebo o ty, které jsem si vybral
        Select Case Parametry.ProvestUhrady
            Case clsKlient.ParametryNabiti.MoznostiUhrad.VsechnyPohledavky
                For Each x As clsPohledavkaNeuhrazena In Me.CelkovyDluh.SplatnePohledavky
                    NabitiInfo.UhradyPohledavek.Add(x.ID)
                Next

                For Each x As clsPohledavkaNeuhrazena In Me.CelkovyDluh.NesplatnePohledavky
                    NabitiInfo.UhradyPohledavek.Add(x.ID)
                Next

            Case clsKlient.ParametryNabiti.MoznostiUhrad.SplatnePohledavky
                For Each x As clsPohledavkaNeuhrazena In Me.CelkovyDluh.SplatnePohledavky
                    NabitiInfo.UhradyPohledavek.Add(x.ID)
                Next

            Case clsKlient.ParametryNabiti.MoznostiUhrad.VybranePohledavky
                NabitiInfo.UhradyPohledavek.AddRange(Parametry.VybranePohledavkyKUhrade)
        End Select

        NabitiInfo.PodkontaPrevody = Parametry.PodkontaPrevody

        ' The returned payment is not used; the callback runs regardless.
        clsPlatba.VlozNabiti(NabitiInfo)

        If Parametry.PoNabiti IsNot Nothing Then
            Parametry.PoNabiti.Invoke(Parametry)
        End If
    End Sub

    ''' <summary>
    ''' Aktuální ubytování klienta
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property AktualniUbytovani() As Object
        Get
            ' The lookup is delegated to a function registered on clsCommonSignaler and called
            ' with this client's ID; while none is registered the result is Nothing. The result is
            ' typed Object, so callers must know its actual type.
            If CType(clsCommonSignaler.GetSignaler.FunkceProUbytovani, Func(Of Integer, Object)) IsNot Nothing Then
                Return CType(clsCommonSignaler.GetSignaler.FunkceProUbytovani, Func(Of Integer, Object)).Invoke(ID)
            Else
                Return Nothing
            End If
        End Get
    End Property


    ''' <summary>
    ''' Text s celým jménem klienta pro tisk.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property ToStringPvP() As String
        Get
            ' Print form: the GRS(147, ": ") text followed by CeleJmeno.
            Return GRS(147, ": ") & CeleJmeno
        End Get
    End Property

    Public ReadOnly Property Financovani() As String
        Get
            ' A client without IDFinancovani gets an empty string without touching the cache.
            If IDFinancovani Is Nothing Then
                Return ""
            Else
                ' The first read for a given ID fills the shared cache; later reads for that ID,
                ' by any client, return the stored string without querying again.
                If Not mFinancovaniStrings.ContainsKey(IDFinancovani.Value) Then
                    mFinancovaniStrings.Item(IDFinancovani.Value) = SystemDB.DejFinancovaniString(IDFinancovani)
                End If

                Return mFinancovaniStrings.Item(IDFinancovani.Value)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Parametry načítání klientů
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        ' UpravLoadParams adjusts these values before they are returned and replaces
        ' LoadCommandForInitialLoad, so the TOP 0 query set below is not the one in effect.
        Dim Params As New DataRowBasedObject.LoadParams

        Params.LoadCommandForAllMembers = "SELECT * FROM Klienti WHERE 1=1"
        Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Klienti"
        Params.PrimaryKeyNameForQuery = "ID"
        Params.SharedCollectionLoadType = cz.solrovan.common.DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        Params.ConnectionName = "System"
        Params.TableName = "Klienti"
        Params.HasValue = True
        ' HasColumnZmenil and HasColumnZmeneno match the Zmenil and Zmeneno columns exposed
        ' read-only near the end of the class.
        Params.HasColumnZmenil = True
        Params.HasColumnZmeneno = True
        Params.CollectionName = "colKlienti"

        UpravLoadParams(Params)

        Return Params
    End Function

    ''' <summary>
    ''' Marked Obsolete so that direct use is flagged; instances are obtained through GetItem on the
    ''' collection, as the TableBasedCollection lookups elsewhere in this class do.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()

    End Sub

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        ' The initial load keeps only clients with Zruseno NULL whose LastUsed lies fewer than 100
        ' days back: 99 days ago is loaded, 100 is not. A NULL LastUsed makes DATEDIFF NULL, so
        ' the comparison is not true and such rows are left out too.
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Klienti WHERE DATEDIFF(d,LastUsed,GetDate())<100 AND Zruseno IS NULL"
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    End Sub

    ''' <summary>
    ''' Called by the scalar setters before writing; it always returns True, so every write goes
    ''' ahead, and its only effect is the ByRef rewrite of NovaHodnota for Jmeno and Prijmeni.
    ''' Reference properties such as Adresa do not call it.
    ''' </summary>
    Protected Overrides Function MenimHodnotuPropertky(ByVal Sloupec As String, ByRef NovaHodnota As Object) As Boolean
        Select Case Sloupec
            Case "Jmeno", "Prijmeni"
                Dim staraHodnota As String = ""

                ' The old value is read straight from the row, with DBNull treated as an empty
                ' string.
                If Not IsDBNull(mRow(Sloupec)) Then
                    staraHodnota = mRow(Sloupec)
                End If

                ' Uppercases one character typed at the start or after a space: old '' and new 'a'
                ' give 'A'; old 'ab ' and new 'ab c' give 'ab C'. Pasting several characters,
                ' deleting, or typing inside a word keeps the value as entered. This runs before
                ' the setter's Left cut.
                If CStr(NovaHodnota).StartsWith(staraHodnota) AndAlso (staraHodnota = "" Or staraHodnota.EndsWith(" ")) AndAlso CStr(NovaHodnota).Length = staraHodnota.Length + 1 Then
                    NovaHodnota = staraHodnota & Char.ToUpper(CStr(NovaHodnota).Last)
                End If
        End Select

        Return True
    End Function

    ''' <summary>
    ''' The base notification is raised first, then the dependent names; nested OnPropertyChanged
    ''' calls come back through this override, but none of the derived names matches a Case here, so
    ''' the chain ends.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)

        Select Case PropertyName
            Case "RC"
                ' Acts only when RC has at least six characters and the first six are numeric;
                ' Pohlavi and DatumNarozeni are filled only while still empty, so values entered
                ' by hand are not overwritten.
                If RC IsNot Nothing AndAlso RC.Length >= 6 AndAlso IsNumeric(RC.Substring(0, 6)) Then
                    ' Nastavování pohlaví
                    If Pohlavi = "" Then
                        ' The third digit decides: 0 or 1 sets M, 5 or 6 sets Z, and any other
                        ' digit leaves Pohlavi empty.
                        Select Case RC.Substring(2, 1)
                            Case "0", "1"
                                If Pohlavi <> "M" Then
                                    Pohlavi = "M"
                                End If

                            Case "5", "6"
                                If Pohlavi <> "Z" Then
                                    Pohlavi = "Z"
                                End If
                        End Select
                    End If

                    ' Nastavovani datumu narozeni
                    If DatumNarozeni Is Nothing Then
                        Try
                            ' Z měsíce se odstraní příznak pohlaví
                            Dim RRMMDD As String = RC.Substring(0, 2) & CInt(RC.Substring(2, 1)) Mod 5 & RC.Substring(3)
                            ' Passing Nothing as provider uses the current culture, whose calendar
                            ' maps the two-digit year to a century.
                            Dim Datum As Date = Date.ParseExact(RRMMDD.Substring(0, 6), "yyMMdd", Nothing)

                            ' Datum v budoucnosti patří do minulého století
                            If Datum > Date.Today Then
                                Datum = Datum.AddYears(-100)
                            End If

                            DatumNarozeni = Datum
                        Catch ex As Exception

                        End Try
                    End If
                End If


            ' All three text forms are computed from the names, so they are re-announced whenever
            ' either name changes.
            Case "Jmeno", "Prijmeni"
                ' Celé jméno aktualizujeme
                OnPropertyChanged("CeleJmeno")
                OnPropertyChanged("ToStringP")
                OnPropertyChanged("ToStringPvP")

            ' Once the client is no longer new, the notes getters can load; announcing them lets
            ' bound views read them again.
            Case "IsNew"
                ' Po uložení klienta se obnoví poznámky
                OnPropertyChanged("InterniPoznamky")
                OnPropertyChanged("UpozornovaciPoznamky")
                OnPropertyChanged("VerejnePoznamky")

            Case "UzivatelDokladKontroloval", "DokladKontrolovan"
                ' Provedena kontrola platnosti dokladu, dojde ke změně property
                OnPropertyChanged("NaposledZkontroloval")
        End Select
    End Sub

    ''' <summary>
    ''' An RC containing '/' yields GRS(4152), so RC is expected without a slash. Email and
    ''' KorespEmail return the ValidaceEmailu result directly without calling the base. Any other
    ''' property, and an RC without '/', go to MyBase.Validace.
    ''' </summary>
    Protected Overrides Function Validace(ByVal PropertyName As String) As String
        Select Case PropertyName
            Case "RC"
                If RC IsNot Nothing AndAlso RC.Contains("/") Then
                    Return GRS(4152)
                End If

            Case "Email"
                Return ValidaceEmailu(Email)

            Case "KorespEmail"
                Return ValidaceEmailu(KorespEmail)
        End Select

        Return MyBase.Validace(PropertyName)
    End Function

    ''' <summary>
    ''' Hodnoty pohlaví.
    ''' </summary>
    Public Enum PohlaviEnum
        ''' <summary>
        ''' Pohlaví bylo vybráno jako Muž.
        ''' </summary>
        Muz = Asc("M")

        ''' <summary>
        ''' Pohlaví bylo vybráno jako Žena.
        ''' </summary>
        Zena = Asc("Z")

        ''' <summary>
        ''' Pohlaví není vybráno.
        ''' </summary>
        Nerozhoduje = Asc("0")
    End Enum

    ''' <summary>
    ''' Parametry, které se běžně musí nastavovat v nabíjení klienta
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ParametryNabiti
        ''' <summary>
        ''' Které pohledávky se uhradí
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum MoznostiUhrad
            ''' <summary>
            ''' Values 0, 1 and 2 in order; Nabit, NabitKartou and NabitJinak use them to choose
            ''' which receivable IDs go into NabitiInfo.UhradyPohledavek.
            ''' </summary>
            VsechnyPohledavky
            SplatnePohledavky
            VybranePohledavky
        End Enum

        ''' <summary>
        ''' The initializer gives each ParametryNabiti its own empty list; the list reference is
        ''' assigned to NabitiInfo.PodkontaPrevody, so a caller adds transfers here before charging.
        ''' </summary>
        Public Property PodkontaPrevody() As List(Of clsPlatba.PrevodMeziPodkonty) = New List(Of clsPlatba.PrevodMeziPodkonty)

        ''' <summary>
        ''' These fields back read-only properties whose setters are Friend, so only code in this
        ''' assembly, such as the charging methods, records what was actually charged; callers read
        ''' the values in their PoNabiti callback.
        ''' </summary>
        Private mVystavenPokladniDoklad As Boolean = False
        ''' <summary>
        ''' Hotovost stays in place unless Nabit copies the method chosen in its dialog.
        ''' </summary>
        Private mZpusobPlatby As ZpusobyPlatby = ZpusobyPlatby.Hotovost

        Private mSkutecneNabito As Decimal = 0D

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Akce, která se provede po nabití
        ''' </summary>
        ''' <remarks></remarks>
        Public Property PoNabiti() As Action(Of ParametryNabiti) = Nothing

        ''' <summary>
        ''' Buď se jedná o všechny pohledavky, nebo o ty splatné, anebo o ty, které jsem si vybral
        ''' </summary>
        ''' <remarks></remarks>
        Public Property ProvestUhrady() As MoznostiUhrad = MoznostiUhrad.VybranePohledavky

        ''' <summary>
        ''' Vybrané pohledávky k úhradě
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property VybranePohledavkyKUhrade() As List(Of Guid)
            Get
                ' The list is created on first read under a lock held per ParametryNabiti
                ' instance, so concurrent first reads end up with the same list.
                SyncLock mVybranePohledavkyKUhrade_Init
                    If mVybranePohledavkyKUhrade Is Nothing Then
                        mVybranePohledavkyKUhrade = New List(Of Guid)
                    End If
                End SyncLock

                Return mVybranePohledavkyKUhrade
            End Get
        End Property

        Private mVybranePohledavkyKUhrade As List(Of Guid)
        Private mVybranePohledavkyKUhrade_Init As New Object

        ''' <summary>
        ''' Indikace, zda se vystaví pokladní doklad
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property VystavenPokladniDoklad() As Boolean
            Get
                Return mVystavenPokladniDoklad
            End Get
        End Property

        Public ReadOnly Property ZpusobPlatby() As ZpusobyPlatby
            Get
                Return mZpusobPlatby
            End Get
        End Property

        ''' <summary>
        ''' Skutečně nabitá částka
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property SkutecneNabito() As Decimal
            Get
                Return mSkutecneNabito
            End Get
        End Property

        Friend Sub SetVystavenPokladniDoklad(ByVal Hodnota As Boolean)
            mVystavenPokladniDoklad = Hodnota
        End Sub

        Friend Sub SetSkutecneNabito(ByVal Hodnota As Decimal)
            mSkutecneNabito = Hodnota
        End Sub

        Friend Sub SetZpusobPlatby(ByVal Hodnota As ZpusobyPlatby)
            mZpusobPlatby = Hodnota
        End Sub

    End Class

    ''' <summary>
    ''' Delky jednotlivých textů
    ''' </summary>
    Public Class DelkyRetezcu
        ''' <summary>
        ''' Friend constructor: outside this assembly the limits are reachable only through
        ''' MaximalniDelka.
        ''' </summary>
        Friend Sub New()

        End Sub

        ''' <summary>
        ''' Each value mirrors the Left cut in the matching setter, for example IDIS 20 and Email
        ''' 200.
        ''' </summary>
        Public ReadOnly Property IDIS() As Integer
            Get
                Return 20
            End Get
        End Property

        Public ReadOnly Property ESID() As Integer
            Get
                Return 10
            End Get
        End Property

        Public ReadOnly Property RC() As Integer
            Get
                Return 10
            End Get
        End Property

        Public ReadOnly Property Titul() As Integer
            Get
                Return 50
            End Get
        End Property

        Public ReadOnly Property Jmeno() As Integer
            Get
                Return 25
            End Get
        End Property

        Public ReadOnly Property Prijmeni() As Integer
            Get
                Return 25
            End Get
        End Property

        ''' <summary>
        ''' One character, matching the single-letter codes M and Z.
        ''' </summary>
        Public ReadOnly Property Pohlavi() As Integer
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property OP() As Integer
            Get
                Return 20
            End Get
        End Property


        Public ReadOnly Property Email() As Integer
            Get
                Return 200
            End Get
        End Property


        Public ReadOnly Property Mobil() As Integer
            Get
                Return 50
            End Get
        End Property


        Public ReadOnly Property IDkStupneStudia() As Integer
            Get
                ' 1 because the column holds a single character written with Chr in the
                ' IDkStupneStudia setter.
                Return 1
            End Get
        End Property


        Public ReadOnly Property VarSymbol() As Integer
            Get
                Return 10
            End Get
        End Property


        Public ReadOnly Property Kolonka() As Integer
            Get
                Return 1
            End Get
        End Property


        Public ReadOnly Property KorespEmail() As Integer
            Get
                Return 200
            End Get
        End Property


        Public ReadOnly Property IDkStavyStudia() As Integer
            Get
                ' 1 for the same single-character encoding used by IDkStavyStudia.
                Return 1
            End Get
        End Property

        Public ReadOnly Property MistoNarozeni() As Integer
            Get
                Return 50
            End Get
        End Property


        Public ReadOnly Property Vizum() As Integer
            Get
                Return 50
            End Get
        End Property


        Public ReadOnly Property UcelCesty() As Integer
            Get
                Return 200
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One shared instance serves every client, since the limits do not depend on the row.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    ''' <summary>
    ''' Zde naleznete maximalni delky jednotlivych sloupecku.
    ''' </summary>
    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

#Region "Objekt Properties"
    ''' <summary>
    ''' Scalar properties read their column through the base indexer and write only after
    ''' MenimHodnotuPropertky, which may rewrite the value; string setters then cut with Left, which
    ''' returns shorter strings unchanged and is skipped for Nothing.
    ''' </summary>
    Public Property CisloVyberu As Nullable(Of Byte)
        Get
            Return Me("CisloVyberu")
        End Get
        Set(value As Nullable(Of Byte))
            If Me.MenimHodnotuPropertky("CisloVyberu", value) Then
                Me("CisloVyberu") = value
            End If
        End Set
    End Property


    Public Property DatumNarozeni As Nullable(Of Date)
        Get
            Return Me("DatumNarozeni")
        End Get
        Set(value As Nullable(Of Date))
            If Me.MenimHodnotuPropertky("DatumNarozeni", value) Then
                Me("DatumNarozeni") = value
            End If
        End Set
    End Property


    Public Property DatumZmenyStudia As Nullable(Of Date)
        Get
            Return Me("DatumZmenyStudia")
        End Get
        Set(value As Nullable(Of Date))
            If Me.MenimHodnotuPropertky("DatumZmenyStudia", value) Then
                Me("DatumZmenyStudia") = value
            End If
        End Set
    End Property


    Public Property DokladKontrolovan As Nullable(Of Date)
        Get
            Return Me("DokladKontrolovan")
        End Get
        Set(value As Nullable(Of Date))
            If Me.MenimHodnotuPropertky("DokladKontrolovan", value) Then
                Me("DokladKontrolovan") = value
            End If
        End Set
    End Property


    Public Property Email As String
        Get
            Return Me("Email")
        End Get
        Set(value As String)
            If Me.MenimHodnotuPropertky("Email", value) Then
                If value IsNot Nothing Then
                    ' 200 matches MaximalniDelka.Email; a 250-character value is stored as its
                    ' first 200 characters.
                    value = Left(value, 200)
                End If
                Me("Email") = value
            End If
        End Set
    End Property


    Public Property ESID As String
        Get
            Return Me("ESID")
        End Get
        Set(value As String)
            If Me.MenimHodnotuPropertky("ESID", value) Then
                If value IsNot Nothing Then
                    value = Left(value, 10)
                End If
                Me("ESID") = value
            End If
        End Set
    End Property


    Public Property Heslo As Nullable(Of Guid)
        Get
            Return Me("Heslo")
        End Get
        Set(value As Nullable(Of Guid))
            If Me.MenimHodnotuPropertky("Heslo", value) Then
                Me("Heslo") = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Read-only here; this class never writes the ID column.
    ''' </summary>
    Public ReadOnly Property ID As Integer
        Get
            Return Me("ID")
        End Get
    End Property


    Public Property Adresa As cz.solrovan.sys.clsAdresa
        Get
            ' Reference properties hold only the foreign key: the getter resolves it in the shared
            ' TableBasedCollection on every read, and the setter writes the object's ID or DBNull
            ' directly, without MenimHodnotuPropertky.
            If Me("IDAdresy") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsAdresa, Integer).GetItem(CInt(Me("IDAdresy")))
            End If
        End Get
        Set(value As cz.solrovan.sys.clsAdresa)
            If value Is Nothing Then
                Me("IDAdresy") = DBNull.Value
            Else
                Me("IDAdresy") = value.ID
            End If
        End Set
    End Property


    Public Property Ambasada As cz.solrovan.sys.clsAmbasada
        Get
            If Me("IDAmbasady") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsAmbasada, Integer).GetItem(CInt(Me("IDAmbasady")))
            End If
        End Get
        Set(value As cz.solrovan.sys.clsAmbasada)
            If value Is Nothing Then
                Me("IDAmbasady") = DBNull.Value
            Else
                Me("IDAmbasady") = value.ID
            End If
        End Set
    End Property


    Public Property IDFinancovani As Nullable(Of Integer)
        Get
            Return Me("IDFinancovani")
        End Get
        Set(value As Nullable(Of Integer))
            If Me.MenimHodnotuPropertky("IDFinancovani", value) Then
                Me("IDFinancovani") = value
            End If
        End Set
    End Property


    <PopisParametru(1226)>
    Public Property Firma As cz.solrovan.sys.clsFirma
        Get
            If Me("IDFirmy") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsFirma, Integer).GetItem(CInt(Me("IDFirmy")))
            End If
        End Get
        Set(value As cz.solrovan.sys.clsFirma)
            If value Is Nothing Then
                Me("IDFirmy") = DBNull.Value
            Else
                Me("IDFirmy") = value.ID
            End If
        End Set
    End Property


    Public Property IDIS As String
        Get
            Return Me("IDIS")
        End Get
        Set(value As String)
            If Me.MenimHodnotuPropertky("IDIS", value) Then
                If value IsNot Nothing Then
                    value = Left(value, 20)
                End If
                Me("IDIS") = value
            End If
        End Set
    End Property


    Public Property KlientNahrada As cz.solrovan.sys.clsKlient
        Get
            If Me("IDKlientiNahrada") Is Nothing Then
                Return Nothing
            Else
                ' Refers to another client, fetched from the same shared collection of clients.
                Return TableBasedCollection(Of clsKlient, Integer).GetItem(CInt(Me("IDKlientiNahrada")))
            End If
        End Get
        Set(value As cz.solrovan.sys.clsKlient)
            If value Is Nothing Then
                Me("IDKlientiNahrada") = DBNull.Value
            Else
                Me("IDKlientiNahrada") = value.ID
            End If
        End Set
    End Property


    Public ReadOnly Property kStavyStudia As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of cz.solrovan.sys.StavyStudia))
        Get
            Return colStavyStudia.DejKolekci
        End Get
    End Property

    Public ReadOnly Property StavyStudiaPopis As String
        Get
            ' Finds the description whose ID equals the stored value; the result is empty when
            ' none matches, and SingleOrDefault throws when two entries share the ID.
            Dim Typ As clsPopisEnumu(Of cz.solrovan.sys.StavyStudia) = kStavyStudia.SingleOrDefault(Function(f As clsPopisEnumu(Of cz.solrovan.sys.StavyStudia)) As Boolean
                                                                                                        Return f.ID = Me.IDkStavyStudia
                                                                                                    End Function)

            If Not Typ Is Nothing Then
                Return Typ.Popis
            End If

            Return ""
        End Get
    End Property

    Public Property IDkStavyStudia As cz.solrovan.sys.StavyStudia
        Get
            ' The column holds one character; Asc turns it into the enum value and Chr in the
            ' setter turns it back, so the enum values are character codes. This setter writes
            ' directly, without MenimHodnotuPropertky or Left.
            Return Asc(Me("IDkStavyStudia"))
        End Get
        Set(value As cz.solrovan.sys.StavyStudia)
            Me("IDkStavyStudia") = Chr(value)
        End Set
    End Property


    Public ReadOnly Property kStupneStudia As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of cz.solrovan.sys.StupneStudia))
        Get
            Return colStupneStudia.DejKolekci
        End Get
    End Property

    Public ReadOnly Property StupneStudiaPopis As String
        Get
            Dim Typ As clsPopisEnumu(Of cz.solrovan.sys.StupneStudia) = kStupneStudia.SingleOrDefault(Function(f As clsPopisEnumu(Of cz.solrovan.sys.StupneStudia)) As Boolean
                                                                                                          Return f.ID = Me.IDkStupneStudia
                                                                                                      End Function)

            If Not Typ Is Nothing Then
                Return Typ.Popis
            End If

            Return ""
        End Get
    End Property

    Public Property IDkStupneStudia As cz.solrovan.sys.StupneStudia
        Get
            ' Same one-character encoding as IDkStavyStudia.
            Return Asc(Me("IDkStupneStudia"))
        End Get
        Set(value As cz.solrovan.sys.StupneStudia)
            Me("IDkStupneStudia") = Chr(value)
        End Set
    End Property


    Public Property Ucet As cz.solrovan.sys.clsUcet
        Get
            If Me("IDUcty") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsUcet, Integer).GetItem(CInt(Me("IDUcty")))
            End If
        End Get
        Set(value As cz.solrovan.sys.clsUcet)
            If value Is Nothing Then
                Me("IDUcty") = DBNull.Value
            Else
                Me("IDUcty") = value.ID
            End If
        End Set
    End Property


    Public Property UcetProvozovatele As cz.solrovan.sys.clsUcetProvozovatele
        Get
            If Me("IDUctyProvozovatele") Is Nothing Then
                Return Nothing
            Else
                ' This lookup and the user lookups are keyed by Short, so the stored ID is
                ' converted with CShort.
                Return TableBasedCollection(Of clsUcetProvozovatele, Short).GetItem(CShort(Me("IDUctyProvozovatele")))
            End If
        End Get
        Set(value As cz.solrovan.sys.clsUcetProvozovatele)
            If value Is Nothing Then
                Me("IDUctyProvozovatele") = DBNull.Value
            Else
                Me("IDUctyProvozovatele") = value.ID
            End If
        End Set
    End Property


    Public Property UzivatelDokladKontroloval As cz.solrovan.sys.clsUzivatel
        Get
            If Me("IDUzivateleDokladKontroloval") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleDokladKontroloval")))
            End If
        End Get
        Set(value As cz.solrovan.sys.clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleDokladKontroloval") = DBNull.Value
            Else
                Me("IDUzivateleDokladKontroloval") = value.ID
            End If
        End Set
    End Property


    Public Property Jmeno As String
        Get
            Return Me("Jmeno")
        End Get
        Set(value As String)
            If Me.MenimHodnotuPropertky("Jmeno", value) Then
                If value IsNot Nothing Then
                    ' 25 matches DelkyRetezcu.Jmeno; the cut applies after MenimHodnotuPropertky
                    ' may have uppercased the last character.
                    value = Left(value, 25)
                End If
                Me("Jmeno") = value
            End If
        End Set
    End Property


    Public Property Kolonka As String
        Get
            Return Me("Kolonka")
        End Get
        Set(value As String)
            If Me.MenimHodnotuPropertky("Kolonka", value) Then
                If value IsNot Nothing Then
                    value = Left(value, 1)
                End If
                Me("Kolonka") = value
            End If
        End Set
    End Property


    Public Property KonecStudia As Nullable(Of Date)
        Get
            Return Me("KonecStudia")
        End Get
        Set(value As Nullable(Of Date))
            If Me.MenimHodnotuPropertky("KonecStudia", value) Then
                Me("KonecStudia") = value
            End If
        End Set
    End Property


    Public Property KorespEmail As String
        Get
            Return Me("KorespEmail")
        End Get
        Set(value As String)
            If Me.MenimHodnotuPropertky("KorespEmail", value) Then
                If value IsNot Nothing Then
                    value = Left(value, 200)
                End If
                Me("KorespEmail") = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' The initial-load query in UpravLoadParams filters on this column: only clients with LastUsed
    ''' fewer than 100 days back are loaded up front.
    ''' </summary>
    Public Property LastUsed As Date
        Get
            Return Me("LastUsed")
        End Get
        Set(value As Date)
            If Me.MenimHodnotuPropertky("LastUsed", value) Then
                Me("LastUsed") = value
            End If
        End Set
    End Property


    Public Property MistoNarozeni As String
        Get
            Return Me("MistoNarozeni")
        End Get
        Set(value As String)
            If Me.MenimHodnotuPropertky("MistoNarozeni", value) Then
                If value IsNot Nothing Then
                    value = Left(value, 50)
                End If
                Me("MistoNarozeni") = value
            End If
        End Set
    End Property


    Public Property Mobil As String
        Get
            Return Me("Mobil")
        End Get
        Set(value As String)
            If Me.MenimHodnotuPropertky("Mobil", value) Then
                If value IsNot Nothing Then
                    value = Left(value, 50)
                End If
                Me("Mobil") = value
            End If
        End Set
    End Property


    Public Property OP As String
        Get
            Return Me("OP")
        End Get
        Set(value As String)
            If Me.MenimHodnotuPropertky("OP", value) Then
                If value IsNot Nothing Then
                    value = Left(value, 20)
                End If
                Me("OP") = value
            End If
        End Set
    End Property


    Public Property Pohlavi As String
        Get
            Return Me("Pohlavi")
        End Get
        Set(value As String)
            If Me.MenimHodnotuPropertky("Pohlavi", value) Then
                If value IsNot Nothing Then
                    ' One character, holding the M and Z codes set by RozdelNaJmenoAPrijmeni and
                    ' by the RC handling in OnPropertyChanged.
                    value = Left(value, 1)
                End If
                Me("Pohlavi") = value
            End If
        End Set
    End Property


    Public Property PovolitVraceniPreplatkuNaUcet As Boolean
        Get
            Return Me("PovolitVraceniPreplatkuNaUcet")
        End Get
        Set(value As Boolean)
            If Me.MenimHodnotuPropertky("PovolitVraceniPreplatkuNaUcet", value) Then
                Me("PovolitVraceniPreplatkuNaUcet") = value
            End If
        End Set
    End Property


    Public Property Prijmeni As String
        Get
            Return Me("Prijmeni")
        End Get
        Set(value As String)
            If Me.MenimHodnotuPropertky("Prijmeni", value) Then
                If value IsNot Nothing Then
                    value = Left(value, 25)
                End If
                Me("Prijmeni") = value
            End If
        End Set
    End Property


    Public Property RC As String
        Get
            Return Me("RC")
        End Get
        Set(value As String)
            If Me.MenimHodnotuPropertky("RC", value) Then
                If value IsNot Nothing Then
                    ' Ten characters: an 11-character value containing a slash keeps only its
                    ' first 10 characters, and Validace still flags the '/'.
                    value = Left(value, 10)
                End If
                Me("RC") = value
            End If
        End Set
    End Property


    Public Property Rocnik As Nullable(Of Byte)
        Get
            Return Me("Rocnik")
        End Get
        Set(value As Nullable(Of Byte))
            If Me.MenimHodnotuPropertky("Rocnik", value) Then
                Me("Rocnik") = value
            End If
        End Set
    End Property


    Public Property Titul As String
        Get
            Return Me("Titul")
        End Get
        Set(value As String)
            If Me.MenimHodnotuPropertky("Titul", value) Then
                If value IsNot Nothing Then
                    value = Left(value, 50)
                End If
                Me("Titul") = value
            End If
        End Set
    End Property


    Public Property UcelCesty As String
        Get
            Return Me("UcelCesty")
        End Get
        Set(value As String)
            If Me.MenimHodnotuPropertky("UcelCesty", value) Then
                If value IsNot Nothing Then
                    value = Left(value, 200)
                End If
                Me("UcelCesty") = value
            End If
        End Set
    End Property


    Public Property VarSymbol As String
        Get
            Return Me("VarSymbol")
        End Get
        Set(value As String)
            If Me.MenimHodnotuPropertky("VarSymbol", value) Then
                If value IsNot Nothing Then
                    value = Left(value, 10)
                End If
                Me("VarSymbol") = value
            End If
        End Set
    End Property


    Public Property Vizum As String
        Get
            Return Me("Vizum")
        End Get
        Set(value As String)
            If Me.MenimHodnotuPropertky("Vizum", value) Then
                If value IsNot Nothing Then
                    value = Left(value, 50)
                End If
                Me("Vizum") = value
            End If
        End Set
    End Property


    Public Property VizumDo As Nullable(Of Date)
        Get
            Return Me("VizumDo")
        End Get
        Set(value As Nullable(Of Date))
            If Me.MenimHodnotuPropertky("VizumDo", value) Then
                Me("VizumDo") = value
            End If
        End Set
    End Property


    Public Property VizumOd As Nullable(Of Date)
        Get
            Return Me("VizumOd")
        End Get
        Set(value As Nullable(Of Date))
            If Me.MenimHodnotuPropertky("VizumOd", value) Then
                Me("VizumOd") = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Zmeneno and Zmenil are read-only and correspond to HasColumnZmeneno and HasColumnZmenil in
    ''' GetLoadParams.
    ''' </summary>
    Public ReadOnly Property Zmeneno As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property


    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As cz.solrovan.sys.clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property


    ''' <summary>
    ''' A non-null Zruseno keeps the client out of the initial-load query in UpravLoadParams.
    ''' </summary>
    Public Property Zruseno As Nullable(Of Date)
        Get
            Return Me("Zruseno")
        End Get
        Set(value As Nullable(Of Date))
            If Me.MenimHodnotuPropertky("Zruseno", value) Then
                Me("Zruseno") = value
            End If
        End Set
    End Property


    Public Property Zrusil As Nullable(Of Short)
        Get
            Return Me("Zrusil")
        End Get
        Set(value As Nullable(Of Short))
            If Me.MenimHodnotuPropertky("Zrusil", value) Then
                Me("Zrusil") = value
            End If
        End Set
    End Property

#Region "Property Translation"
    ''' <summary>
    ''' Maps a column name to the property names that expose it: foreign-key columns map to their
    ''' object properties, and each study column also maps to its Popis property, so IDkStavyStudia
    ''' yields both IDkStavyStudia and StavyStudiaPopis. Columns not listed map to a property of the
    ''' same name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDAdresy"
                Return {"Adresa"}


            Case "IDAmbasady"
                Return {"Ambasada"}


            Case "IDFirmy"
                Return {"Firma"}


            Case "IDKlientiNahrada"
                Return {"KlientNahrada"}


            Case "IDkStavyStudia"
                Return {"IDkStavyStudia", "StavyStudiaPopis"}


            Case "IDkStupneStudia"
                Return {"IDkStupneStudia", "StupneStudiaPopis"}


            Case "IDUcty"
                Return {"Ucet"}


            Case "IDUctyProvozovatele"
                Return {"UcetProvozovatele"}


            Case "IDUzivateleDokladKontroloval"
                Return {"UzivatelDokladKontroloval"}


            Case Else
                Return {ColumnName}
        End Select
    End Function
#End Region

#End Region

End Class
