' Holds the shared state of the serving point and the calls that drive it. Settings are loaded
' from parameters into shared fields, and at most one odběr is open at a time. Synchronization
' start and stop calls are passed on to LOCSynchro. Events from the synchro instance become this
' class's shared events, and a stale-menu notice is held back while an odběr is open. The file
' also defines the colour-style item returned by DejBarevneStylyVydeje and ZalozkaTS, a tab that
' holds a product collection.
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports System.Collections.ObjectModel

Public Class clsVydej
    Inherits clsPropertyChangedBase
    ''' <summary>
    ''' Shared offline flag. It is set when the start-up sync fails, when synchro reports
    ''' LocalSyncProblem and when a forced menu sync fails. It is cleared only by the LocalConnected
    ''' handler.
    ''' </summary>
    Shared mOffline As Boolean = False
    ''' <summary>
    ''' Filled by NactiNastaveni with the source's ID, or 0 when the parameter has no source.
    ''' </summary>
    Shared mZdrojMarkovani As Integer
    ''' <summary>
    ''' ID smeny z ktere se berou peníze na prapatky cenin
    ''' </summary>
    ''' <remarks></remarks>
    Shared mZdrojPreplatekCenin As Integer
    ''' <summary>
    ''' ID smeny z ktere se načtou prostředky na vracení haléřů
    ''' </summary>
    ''' <remarks></remarks>
    Shared mZdrojHalerovehoVyrovnani As Integer
    ''' <summary>
    ''' Název zdroje pro platbu převíšení cenin, které přesahuje sto procent stravenek
    ''' </summary>
    ''' <remarks></remarks>
    Shared mZdrojPreplatekCeninDPH As String

    ''' <summary>
    ''' Částka, do které se automaticky vrací stravenky
    ''' </summary>
    ''' <remarks></remarks>
    Shared mVracetNaStravenkyDo As Decimal

    ''' <summary>
    ''' Starts as True and NactiNastaveni never touches it, so it stays True unless a caller sets
    ''' PovolitMarkovani.
    ''' </summary>
    Shared mPovolitMarkovani As Boolean = True
    ''' <summary>
    ''' Backs PocetMistZaokrouhleni. NactiNastaveni loads it from the core parameters, not the
    ''' stravovani ones.
    ''' </summary>
    Shared mZaokrohlovatNa As Integer
    Shared mIDHotovostnihoStravnika As Integer

    Shared mIDVychoziPodobjednavkaHS As Integer
    Shared mIDVychoziPodobjednavkaZAM As Integer
    Shared mZaokrouhlovatPolozkuNa As Integer
    Shared mProduktyVJidelnicku As colLOCProdukty

    ''' <summary>
    ''' Backs NastavenaDobaVydeje. It is only stored and returned here and starts as Nothing.
    ''' </summary>
    Shared mNastavenaDobaVydeje As clsLOCDobaVydeje = Nothing
    Shared mZamestnanciNaProvozu As colLOCZamestnanciNaProvozech = Nothing
    ''' <summary>
    ''' Set when synchro reports a stale menu while an odběr is open. UkonciOdber then raises
    ''' NeaktualniJidelnicek and clears the flag.
    ''' </summary>
    Shared mJidelnicekJeNeaktualni As Boolean = False

    ''' <summary>
    ''' The single current odběr, where Nothing means none is open. Both ZahajOdber overloads and
    ''' ZahajStornoOdber refuse to create one while this is set, and UkonciOdber clears it.
    ''' </summary>
    Private Shared mOdber As clsLOCOdber = Nothing
    ''' <summary>
    ''' Shared ReadOnly objects, so every caller that locks on them locks on the same instance.
    ''' </summary>
    Public Shared ReadOnly SynchronizaceLock As New Object
    Public Shared ReadOnly SynchronizaceFirstLock As New Object
    Public Shared PoocetPokusu As Integer = 0

    ''' <summary>
    ''' Událost vyvolaná ve chvíli kdy se ukončí offline mód aplikace
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event PripojeniRemote()

    ''' <summary>
    ''' Událost není co vydávat
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event NeniCoVydavat()

    ''' <summary>
    ''' Událost indikující, že se nepodařilo provést úvodní synchronizaci.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event UvodnaSyncZlyhala()

    ''' <summary>
    ''' Událost oznamující, že synchronizace dat zjistila, že jídelníček je neaktuální.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event NeaktualniJidelnicek()

    ''' <summary>
    ''' Událost oznamující, že synchronizace dat zjistila změnu v době výdeje
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event NactiDobyVydeje()

    ''' <summary>
    ''' Ukončení této události signalizuje, že pro započetí výdeje je kompletně vytvořen jídelníček a další objekty, nikoliv však data.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event UvodniSyncSkoncila()

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive its LocalSyncProblem,
    ''' LocalConnected, NactiDobyVydeje and NeaktualniJidelnicek events. The start and stop calls
    ''' further down go through LOCSynchro's shared members, not through this instance.
    ''' </summary>
    Friend Shared WithEvents synchro As New LOCSynchro


    ''' <summary>
    ''' Backs Provadeni. It is only stored and returned here.
    ''' </summary>
    Shared mProvadeni As Boolean = False


    Public Shared Property ZdrojMarkovani As Integer
        Get
            Return mZdrojMarkovani
        End Get
        Set(ByVal value As Integer)
            mZdrojMarkovani = value
        End Set
    End Property
    Public Shared Property ZdrojPreplatekCenin As Integer
        Get
            Return mZdrojPreplatekCenin
        End Get
        Set(ByVal value As Integer)
            mZdrojPreplatekCenin = value
        End Set
    End Property
    Public Shared Property ZdrojHalerovehoVyrovnani As Integer
        Get
            Return mZdrojHalerovehoVyrovnani
        End Get
        Set(ByVal value As Integer)
            mZdrojHalerovehoVyrovnani = value
        End Set
    End Property
    Public Shared Property ZdrojPreplatekCeninDPH As String
        Get
            Return mZdrojPreplatekCeninDPH
        End Get
        Set(ByVal value As String)
            mZdrojPreplatekCeninDPH = value
        End Set
    End Property

    Public Shared Property VracetNaStravenkyDo As Decimal
        Get
            Return mVracetNaStravenkyDo
        End Get
        Set(value As Decimal)
            mVracetNaStravenkyDo = value
        End Set
    End Property
    Public Shared Property PovolitMarkovani As Boolean
        Get
            Return mPovolitMarkovani
        End Get
        Set(ByVal value As Boolean)
            mPovolitMarkovani = value
        End Set
    End Property
    Public Shared Property IDHotovostnihoStravnika As Integer
        Get
            Return mIDHotovostnihoStravnika
        End Get
        Set(value As Integer)
            mIDHotovostnihoStravnika = value
        End Set
    End Property
    Public Shared Property PocetMistZaokrouhleni As Integer
        Get
            Return mZaokrohlovatNa
        End Get
        Set(value As Integer)
            mZaokrohlovatNa = value
        End Set
    End Property

    ''' <summary>
    ''' Načte template objednávky, která se automaticky podsune do odběru hotovostního stravníka při vytvoření
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Property IDVychoziPodobjednavkaHS As Integer
        Get
            Return mIDVychoziPodobjednavkaHS
        End Get
        Set(value As Integer)
            mIDVychoziPodobjednavkaHS = value
        End Set
    End Property
    ''' <summary>
    ''' Načte template objednávky, která se automaticky podsune do odběru zaměstnance při vytvoření
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Property IDVychoziPodobjednavkaZAM As Integer
        Get
            Return mIDVychoziPodobjednavkaZAM
        End Get
        Set(value As Integer)
            mIDVychoziPodobjednavkaZAM = value
        End Set
    End Property
    Public Shared Property PocetMistZaokrouhleniPolozky As Integer
        Get
            Return mZaokrouhlovatPolozkuNa
        End Get
        Set(value As Integer)
            mZaokrouhlovatPolozkuNa = value
        End Set
    End Property

    ''' <summary>
    ''' Nastavení výdeje z parametrů stravování (clsParametr.Stravovani), počet míst zaokrouhlení
    ''' celku z parametru jádra. Nenastavený zdroj nebo klient dává 0.
    ''' </summary>
    Public Shared Sub NactiNastaveni()
        ' Turns a source parameter into its ID, or 0 when Hodnota is Nothing. An unset source
        ' therefore gives 0 instead of failing. Example: with no ZdrojMarkovani configured,
        ' ZdrojMarkovani becomes 0.
        Dim IDZdroje As Func(Of clsParametr.ParamObj(Of clsZdroj), Integer) = Function(p) If(p.Hodnota Is Nothing, 0, p.Hodnota.ID)
        With clsParametr.Stravovani
            IDVychoziPodobjednavkaHS = .VychoziObjednavka.Hodnota
            IDVychoziPodobjednavkaZAM = .VychoziObjednavkaZam.Hodnota
            ' The cash diner gets the same Nothing-to-0 rule, written inline because this
            ' parameter is not passed to IDZdroje.
            IDHotovostnihoStravnika = If(.HotovostniStravnik.Hodnota Is Nothing, 0, .HotovostniStravnik.Hodnota.ID)
            ZdrojMarkovani = IDZdroje(.ZdrojMarkovani)
            ZdrojPreplatekCenin = IDZdroje(.ZdrojPreplatekCenin)
            ZdrojHalerovehoVyrovnani = IDZdroje(.ZdrojHaleroveVyrovnani)
            ' The DPH source is stored as the parameter's string value, not as an ID.
            ZdrojPreplatekCeninDPH = .ZdrojPreplatekCeninDPH.Hodnota
            VracetNaStravenkyDo = .VracetNaStravenkyDo.Hodnota
            PocetMistZaokrouhleniPolozky = .PocetMistZaokrouhleniPolozkyVydeje.Hodnota
        End With
        ' Read outside the With block, so whole-amount rounding comes from clsParametr.Jadro while
        ' item rounding above comes from the stravovani parameters.
        PocetMistZaokrouhleni = clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota
    End Sub

    Public Shared Property JeOffline As Boolean
        Get
            Return mOffline
        End Get
        Set(ByVal value As Boolean)
            mOffline = value
        End Set
    End Property

    Public Shared ReadOnly Property ProduktyVJidelnickuCelyDen() As colLOCProdukty
        Get

            ' Queried again on every read. Nothing is cached, so two reads can differ after a menu
            ' sync.
            Return colLOCProdukty.DejProduktyVJidelnickuNaDnesok()


        End Get
    End Property


    Public Shared ReadOnly Property DobyVydejeNaDnes() As colLOCDobyVydeje
        Get
            ' Any exception while loading today's doby výdeje is swallowed and Nothing is
            ' returned, so callers must check for Nothing.
            Try
                Return colLOCDobyVydeje.DejDobyVydejeZJidelnickuProDnes()
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Declared without an As clause, so it returns Object. Each read queries today's menus for the
    ''' given doba výdeje.
    ''' </summary>
    Public Shared ReadOnly Property JidelnicekDnes(ByVal DobaVydeje As clsLOCDobaVydeje)
        Get
            Return colLOCJidelnicky.DejJidelnickyDnes(DobaVydeje)
        End Get
    End Property


    Public Shared ReadOnly Property ZamestnanciNaProvozu() As colLOCZamestnanciNaProvozech
        Get
            ' A fresh query on every read, like the other read-only lists here.
            Return colLOCZamestnanciNaProvozech.DejVsechnyZamestnanceNaProvozech()
        End Get
    End Property

    Public Shared Property NastavenaDobaVydeje() As clsLOCDobaVydeje
        Get
            Return mNastavenaDobaVydeje
        End Get
        Set(ByVal value As clsLOCDobaVydeje)
            mNastavenaDobaVydeje = value
        End Set
    End Property


    ''' <summary>
    ''' Clears the current odběr first, so a new one can start even if the following step fails. If
    ''' a stale-menu notice was held back during the odběr, it raises it now.
    ''' </summary>
    Public Shared Function UkonciOdber() As clsLOCOdber
        Try
            mOdber = Nothing
            ' An exception from a NeaktualniJidelnicek handler is swallowed here, so the odběr
            ' still counts as ended and the call still returns.
            Try
                'Jestliže v průběhu výdeje byla použita složka, která změnila jídelníček, pak nyní je spušten event, ve kterém se má provést ověření jídelníčku
                If mJidelnicekJeNeaktualni Then
                    RaiseEvent NeaktualniJidelnicek()
                    ' Cleared only after raising, so a handler that throws leaves the flag set.
                    ' The next UkonciOdber then raises the event again.
                    mJidelnicekJeNeaktualni = False
                End If

            Catch ex As Exception

            End Try

            ' mOdber was set to Nothing above, so this returns Nothing.
            Return mOdber
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Card variant. It rejects a card with no LOCKlient before it looks at the open odběr. Every
    ''' failure is logged and then rethrown to the caller.
    ''' </summary>
    Public Shared Function ZahajOdber(ByVal Karta As clsLOCKarta, ByVal Objednavka As clsLOCObjednavkaStravovani, ByVal KartaRucne As Boolean) As clsLOCOdber
        Try
            If Karta.LOCKlient Is Nothing Then Throw New InvalidOperationException(Roos.GRS(3365))
            ' One odběr at a time: a second start without UkonciOdber in between throws
            ' InvalidOperationException.
            If mOdber Is Nothing Then
                mOdber = New clsLOCOdber(Karta, Objednavka, KartaRucne)
                Return mOdber
            Else
                Throw New InvalidOperationException(Roos.GRS(4491))
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Client variant. It has no card check, only the one-odběr-at-a-time rule, and it logs and
    ''' rethrows the same way.
    ''' </summary>
    Public Shared Function ZahajOdber(ByVal Klient As clsLOCKlient, ByVal Objednavka As clsLOCObjednavkaStravovani, ByVal JeHotovostni As Boolean) As clsLOCOdber
        Try
            If mOdber Is Nothing Then
                mOdber = New clsLOCOdber(Klient, Objednavka, JeHotovostni)
                Return mOdber
            Else
                Throw New InvalidOperationException(Roos.GRS(4491))
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Storno variant. It uses the Pruchod constructor when a Pruchod is given and the client-only
    ''' constructor otherwise. The one-odběr rule and log-and-rethrow are the same as above.
    ''' </summary>
    Public Shared Function ZahajStornoOdber(ByVal Klient As clsLOCKlient, ByVal JeHotovostni As Boolean, Optional ByVal Pruchod As clsPruchod = Nothing) As clsLOCOdber
        Try
            If mOdber Is Nothing Then
                If Pruchod IsNot Nothing Then
                    mOdber = New clsLOCOdber(Klient, Pruchod, JeHotovostni)
                Else
                    mOdber = New clsLOCOdber(Klient, JeHotovostni)
                End If

                Return mOdber
            Else
                Throw New InvalidOperationException(Roos.GRS(4491))
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Returns a count, not a flag: local untransferred payments plus odběry and pohledávky.
    ''' Example: 2 payments and 3 odběry give 5, and 0 means nothing is waiting locally.
    ''' </summary>
    Public Shared Function JsouVLokalniNepreneseneOdberyAPlatby() As Integer
        Dim platby As Integer = 0
        Dim odbery As Integer = 0

        platby = StravovaniDB.DejPocetNeprenesenychPlateb
        odbery = StravovaniDB.DejPocetNeprenesenychOdberuAPohledavek

        Return odbery + platby
    End Function

    ''' <summary>
    ''' Sum of unaccounted payments and odběry on the remote side, computed the same way as the
    ''' local count above.
    ''' </summary>
    Public Shared Function JsouVRemoteNezauctovaneOdberyAPlatby() As Integer
        Dim platby As Integer = 0
        Dim odbery As Integer = 0

        platby = StravovaniDB.DejPocetNezauctovanychPlateb
        odbery = StravovaniDB.DejPocetNezauctovanychOdberu

        Return odbery + platby
    End Function
    ''' <summary>
    ''' A single count from StravovaniDB with no further processing. The remote and složené výdeje
    ''' variants below follow the same pattern.
    ''' </summary>
    Public Shared Function JsouVLokalniNeprenesenePruchody() As Integer
        Dim pruchody As Integer = 0


        pruchody = StravovaniDB.DejPocetNeprenesenychPruchodu

        Return pruchody
    End Function

    Public Shared Function JsouVRemoteNeprenesenePruchody() As Integer
        Dim pruchody As Integer = 0


        pruchody = StravovaniDB.DejPocetNezauctovanychPruchodu

        Return pruchody
    End Function

    Public Shared Function JsouVLokalniNepreneseneSlozeneVydeje() As Integer
        Dim pruchody As Integer = 0


        pruchody = StravovaniDB.DejPocetNeprenesenychSlozenychVydeju

        Return pruchody
    End Function

    Public Shared Function JsouVRemoteNepreneseneSlozeneVydeje() As Integer
        Dim pruchody As Integer = 0


        pruchody = StravovaniDB.DejPocetNezauctovanychSlozenychVydeju

        Return pruchody
    End Function


    ''' <summary>
    ''' Count of untransferred one-off orders. The local variable name is reused from the pruchody
    ''' counters.
    ''' </summary>
    Public Shared Function JsouVLokalniNepreneseneObjednavkyJednorazove() As Integer
        Dim pruchody As Integer = 0


        pruchody = StravovaniDB.DejPocetNeprenesenychObjednavek

        Return pruchody
    End Function


    ''' <summary>
    ''' A thin wrapper: any failure from StravovaniDB is logged and rethrown unchanged.
    ''' </summary>
    Public Shared Function DejSkladDoJidelnicku(ByVal nazevPrehledu As String, Optional ByVal Provoz As clsProvoz = Nothing) As Boolean
        Try
            Return StravovaniDB.DejSkladDoJidelnicku(nazevPrehledu, Provoz)
        Catch ex As Exception
            'log
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs the complete local sync once at start-up. A failure sets offline mode and raises
    ''' UvodnaSyncZlyhala without logging.
    ''' </summary>
    Public Shared Sub SynchronizujLocalStart()
        Try
            StravovaniDB.SynchronizaceLocalDBKompletni()
        Catch ex As Exception
            JeOffline = True
            RaiseEvent UvodnaSyncZlyhala()
        End Try
        ' Raised after the Try in both the success and failure case, so listeners waiting for the
        ' start always go on, offline or not.
        RaiseEvent UvodniSyncSkoncila()
    End Sub

    ''' <summary>
    ''' Starts the complete sync first, then menu, clients and orders. UkonciSynchronizace stops the
    ''' same four in the same order.
    ''' </summary>
    Public Shared Sub SpustiSynchrnizace()
        SynchronizujKompletni()
        SpustiSynchronzaciJidelnicka()
        SpustiSynchronizaciKlinetu()
        SpustiSynchronizaciObjednavek()
    End Sub

    ''' <summary>
    ''' The smaller set for order issuing: complete sync and orders only. It is paired with
    ''' UkonciSynchronizaceVydejObjednavek.
    ''' </summary>
    Public Shared Sub SpustiSynchronizaceVydejObjednavek()
        SynchronizujKompletni()
        SpustiSynchronizaciObjednavek()
    End Sub


    Public Shared Sub SynchronizujKompletni()
        LOCSynchro.SychroKompletniStart()
    End Sub


    ''' <summary>
    ''' Acts only on the online-to-offline change. Repeated problem reports while already offline
    ''' raise nothing.
    ''' </summary>
    Private Shared Sub ProblemSynchrnizace() Handles synchro.LocalSyncProblem
        If Not JeOffline Then
            JeOffline = True
            ' The same event is raised for both directions, so handlers must read JeOffline to
            ' tell going offline from coming back.
            RaiseEvent PripojeniRemote()
        End If
    End Sub


    ''' <summary>
    ''' Acts only on the offline-to-online change, which clears the flag and notifies once.
    ''' </summary>
    Private Shared Sub LocalConnected() Handles synchro.LocalConnected
        If JeOffline Then
            JeOffline = False
            RaiseEvent PripojeniRemote()
        End If
    End Sub


    ''' <summary>
    ''' Forwards synchro's doba výdeje change to this class's shared event.
    ''' </summary>
    Private Shared Sub NactiDobyVydejeSynchro() Handles synchro.NactiDobyVydeje
        RaiseEvent NactiDobyVydeje()
    End Sub


    Public Shared Sub SpustiSynchronzaciJidelnicka()
        LOCSynchro.SynchroJidelnicekStart()
    End Sub

    ''' <summary>
    ''' Nastaví řetězec obsahující jméno jídelníčku, který bude porovnáván.
    ''' Tzn. jestliže se začne synchronizace nebo byl již DB objekt navázán a dojde ke změně, pak se dojde k porovnání jídelíčku s tímto
    ''' </summary>
    ''' <param name="Jidelnicek">Název jídelíčku, který je porovnáván</param>
    ''' <remarks></remarks>
    Public Shared Sub NastavSynhronizovanyJidelnicek(ByVal Jidelnicek As String)
        LOCSynchro.PorovnavanyJidelnicek = Jidelnicek
    End Sub

    Public Shared Sub NastavSynchrnonizovanuDobyVydeje(ByVal DobaVydeje As clsLOCDobaVydeje)
        ' Stored on LOCSynchro's shared state, where the synchronization reads it.
        LOCSynchro.DobaVydeje = DobaVydeje
    End Sub

    ''' <summary>
    ''' With no odběr open, the stale-menu event is raised at once. Otherwise it waits until
    ''' UkonciOdber, so the menu is not refreshed during an odběr.
    ''' </summary>
    Private Shared Sub JeNeaktualniJidelnicek() Handles synchro.NeaktualniJidelnicek
        Try
            'Pokaždé provádím aktualizaci jídelníčku při smazání odběru. Není důvod mít to nastavené i zde.

            If mOdber Is Nothing Then
                'Nově se nastavuje pouze spuštění auktualizace jídelníčku a nemazat samotná data.
                RaiseEvent NeaktualniJidelnicek()
            Else
                mJidelnicekJeNeaktualni = True

            End If


        Catch ex As Exception
            ' Logged but not rethrown, so the synchro event source never sees the exception.
            clsLogError.LogError(ex)

        End Try
    End Sub
    Public Shared Sub SpustiSynchronizaciKlinetu()
        LOCSynchro.SychroKontaStart()
    End Sub

    Public Shared Sub SpustiSynchronizaciObjednavek()
        LOCSynchro.SynchroObjednavekStart()
    End Sub


    ''' <summary>
    ''' Stops the four synchronizations started by SpustiSynchrnizace, in the same order.
    ''' </summary>
    Public Shared Sub UkonciSynchronizace()
        LOCSynchro.LOCSynchroKonec()
        LOCSynchro.UkonciSynchronizaciJidelnicku()
        LOCSynchro.LOCSynchroKontaKonec()
        LOCSynchro.SynchroObjednavekKonec()
    End Sub

    Public Shared Sub UkonciSynchronizaceVydejObjednavek()
        LOCSynchro.LOCSynchroKonec()
        LOCSynchro.SynchroObjednavekKonec()
    End Sub

    ''' <summary>
    ''' Forces a menu sync on the calling thread. A failure sets the field directly and raises
    ''' PripojeniRemote, even when already offline.
    ''' </summary>
    Public Shared Sub AktualizujJidelnicekNasilne()
        Try
            StravovaniDB.SynchronizujJidelnicek()
            'pripojeno
        Catch ex As Exception
            mOffline = True
            RaiseEvent PripojeniRemote()
        End Try

    End Sub

    ''' <summary>
    ''' Final sync: payments and receivables with the argument 30, then clients and their limits, in
    ''' that order. Exceptions propagate to the caller.
    ''' </summary>
    Public Shared Sub ProvedZaverecniSynchronizaci()
        StravovaniDB.SynchronizacePlatebAPohledavek(30)
        StravovaniDB.SynchronizujKlientovAOmezeni()
    End Sub

    Public Shared Sub VytvorChybejiciDoklady()
        StravovaniDB.VytvorChybejiciDoklady()
    End Sub

    Public Shared Property Provadeni As Boolean
        Get
            Return mProvadeni
        End Get
        Set(ByVal value As Boolean)
            mProvadeni = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new collection on every call with five fixed styles, IDs 1 to 5, none selected.
    ''' Callers mark the chosen one through JeVybran.
    ''' </summary>
    Public Shared Function DejBarevneStylyVydeje() As ObservableCollection(Of clsBarevnyStylVydeje)
        Dim tmp As New ObservableCollection(Of clsBarevnyStylVydeje)

        tmp.Add(New clsBarevnyStylVydeje(1, "Modra-Fialova", "RD_template_modra_fialova.xaml"))
        tmp.Add(New clsBarevnyStylVydeje(2, "Modra-Zelena", "RD_template_zelena_modra.xaml"))
        tmp.Add(New clsBarevnyStylVydeje(3, "Oranzova-Cervena", "RD_template_oranzova_cervena.xaml"))
        tmp.Add(New clsBarevnyStylVydeje(4, "Modra-Cervena", "RD_template_modra_cervena.xaml"))
        tmp.Add(New clsBarevnyStylVydeje(5, "Bezova-Hneda", "RD_template_bezova_hneda.xaml"))
        Return tmp
    End Function

End Class

''' <summary>
''' A selectable colour style. ID, name and resource file are fixed at construction, and only
''' JeVybran can change afterwards.
''' </summary>
Public Class clsBarevnyStylVydeje
    Inherits clsPropertyChangedBase
    ''' <summary>
    ''' ID stylu výdeje
    ''' </summary>
    ''' <remarks></remarks>
    Dim mID As Integer
    ''' <summary>
    ''' Název stylu výdeje
    ''' </summary>
    ''' <remarks></remarks>
    Dim mNazev As String
    ''' <summary>
    ''' Název souboru, v kterém je uložen resource dictionary s barvami pro výdejní aplikaci
    ''' </summary>
    ''' <remarks></remarks>
    Dim mNazevSouboru As String
    ''' <summary>
    ''' Značí zda je styl vybrán
    ''' </summary>
    ''' <remarks></remarks>
    Dim mJeVybran As Boolean = False

    ''' <summary>
    ''' Sets only the read-only fields, so JeVybran starts as False.
    ''' </summary>
    Sub New(ByVal pID As Integer, ByVal pNazev As String, ByVal pNazevSouboru As String)
        mID = pID
        mNazev = pNazev
        mNazevSouboru = pNazevSouboru
    End Sub

    ''' <summary>
    ''' Název stylu výdeje
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Nazev() As String
        Get
            Return mNazev
        End Get

    End Property

    ''' <summary>
    ''' Nazev souboru, ve kterém jsou uloženy definice barev pro výdej.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property NazevSouboru() As String
        Get
            Return mNazevSouboru
        End Get

    End Property


    ''' <summary>
    ''' Jednoznačný identifikátor stylu výdeje
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ID() As Integer
        Get
            Return mID
        End Get
    End Property


    ''' <summary>
    ''' Indikuje zda je vybrán
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property JeVybran() As Boolean
        Get
            Return mJeVybran
        End Get
        Set(ByVal value As Boolean)
            mJeVybran = value
            ' Notifies bound views so a selection change shows without reloading the list.
            OnPropertyChanged("JeVybran")
        End Set
    End Property

End Class

''' <summary>
''' A tab of products. ID, name, JeStravenka and Poradi are fixed at construction, and the other
''' flags are plain settable properties.
''' </summary>
Public Class ZalozkaTS
    Inherits clsPropertyChangedBase


    Private mID As Integer
    Private mNazev As String

    Private mRozsah As String = ""
    Private mJeStravenka As Boolean = False
    Private mJednaPolozka As Boolean = False

    Private mBarva As Short

    Private mPoradi As Integer
    Private mJeKonecMenu As Boolean = False
    Private mJeSpecialniMenu As Boolean = False

    Private mVicePolozek As Boolean = False


    Private mProdukty As ObservableCollection(Of IProduktStravenka)

    ''' <summary>
    ''' Leaves every field at its default, including mProdukty as Nothing, so ProduktyTS must be set
    ''' before products are added.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Creates an empty product collection. VicePolozek and the special-menu flag stay False.
    ''' </summary>
    Sub New(ByVal ID As Integer, ByVal Nazev As String, ByVal JeStravenka As Boolean, ByVal Poradi As Integer)
        MyClass.mID = ID
        MyClass.mNazev = Nazev
        MyClass.mJeStravenka = JeStravenka
        MyClass.mPoradi = Poradi

        MyClass.mProdukty = New ObservableCollection(Of IProduktStravenka)
    End Sub


    ''' <summary>
    ''' Same as the four-argument constructor, but also sets VicePolozek and, optionally, the
    ''' special-menu flag.
    ''' </summary>
    Sub New(ByVal ID As Integer, ByVal Nazev As String, ByVal JeStravenka As Boolean, ByVal Poradi As Integer, ByVal VicePolozek As Boolean, Optional ByVal JeSpecialni As Boolean = False)
        MyClass.mID = ID
        MyClass.mNazev = Nazev
        MyClass.mJeStravenka = JeStravenka
        MyClass.mPoradi = Poradi
        MyClass.mVicePolozek = VicePolozek
        MyClass.mJeSpecialniMenu = JeSpecialni
        MyClass.mProdukty = New ObservableCollection(Of IProduktStravenka)
    End Sub

    Public ReadOnly Property ID() As Integer
        Get
            Return mID
        End Get

    End Property

    Public ReadOnly Property Nazev() As String
        Get
            Return mNazev
        End Get
    End Property

    ''' <summary>
    ''' Starts as an empty string, not Nothing, and its setter raises no change notification.
    ''' </summary>
    Public Property Rozsah() As String
        Get
            Return mRozsah
        End Get
        Set(ByVal value As String)
            mRozsah = value
        End Set
    End Property

    Public Property JednaPolozka() As Boolean
        Get
            Return mJednaPolozka
        End Get
        Set(ByVal value As Boolean)
            mJednaPolozka = value
        End Set
    End Property

    Public ReadOnly Property JeStravenka() As Boolean
        Get
            Return mJeStravenka
        End Get

    End Property

    Public ReadOnly Property Poradi() As Integer
        Get
            Return mPoradi

        End Get

    End Property

    Public Property JeKonecMenu() As Boolean
        Get
            Return mJeKonecMenu
        End Get
        Set(ByVal value As Boolean)
            mJeKonecMenu = value
        End Set
    End Property

    ''' <summary>
    ''' Barva is the only property in this class whose setter raises PropertyChanged. Changes to
    ''' Rozsah, JednaPolozka, JeKonecMenu or ProduktyTS are not announced.
    ''' </summary>
    Public Property Barva() As Short
        Get
            Return mBarva
        End Get
        Set(ByVal Value As Short)
            mBarva = Value
            OnPropertyChanged("Barva")
        End Set
    End Property


    Public ReadOnly Property VicePolozek() As Boolean
        Get
            Return mVicePolozek
        End Get
    End Property

    ''' <summary>
    ''' The setter swaps the whole collection without notification. Adding to and removing from the
    ''' existing collection is reported through ObservableCollection itself.
    ''' </summary>
    Public Property ProduktyTS() As ObservableCollection(Of IProduktStravenka)
        Get
            Return mProdukty
        End Get
        Set(ByVal value As ObservableCollection(Of IProduktStravenka))
            mProdukty = value
        End Set
    End Property
End Class
