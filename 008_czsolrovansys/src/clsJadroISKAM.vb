Imports System.ComponentModel
Imports System.Windows
Imports cz.solrovan.common

''' <summary>
''' Jádro ISKAMu: jediná instance (GetJadro), která drží připojení, terminál, přihlášeného uživatele,
''' záložky hlavního okna a moduly, ukazuje dialogy a v režimu jobworkera spouští naplánované úlohy.
''' </summary>
''' <remarks>
''' Pole nesmí mít typ z PresentationFramework/PresentationCore (okna drží jako Object), aby se třída
''' dala načíst i tam, kde WPF není (testy pod Mono). Ze stejného důvodu implementuje common
''' IJadroISKAM (jehož MainWindow je Window) až instance clsJadroProCommon, kterou GetJadro vytvoří
''' všude, kde WPF je.
''' </remarks>
Public Class clsJadroISKAM
    Inherits clsPropertyChangedBase

#Region " --- Singleton --- "
    Private Shared ReadOnly mZamek As New Object
    Private Shared mJadro As clsJadroISKAM

    Public Shared Function GetJadro() As clsJadroISKAM
        If mJadro Is Nothing Then
            SyncLock mZamek
                If mJadro Is Nothing Then mJadro = VytvorJadro()
            End SyncLock
        End If
        Return mJadro
    End Function

    Private Shared Function VytvorJadro() As clsJadroISKAM
        Try
            Return VytvorJadroProCommon()
        Catch ex As TypeLoadException
            ' Bez WPF (Mono) nelze typ s rozhraním IJadroISKAM načíst; jádro pak běží bez něj.
            Return New clsJadroISKAM
        End Try
    End Function

    Private Shared Function VytvorJadroProCommon() As clsJadroISKAM
        Return New clsJadroProCommon
    End Function

    ''' <summary>Jádro jako common IJadroISKAM (clsChildWindow.SetJadroISKAM, clsISKAMURL.ZobrazCommand).</summary>
    Private NotInheritable Class clsJadroProCommon
        Inherits clsJadroISKAM
        Implements IJadroISKAM

        Private Sub ZobrazOknoProCommon(ByVal Co As clsISKAMURL) Implements IJadroISKAM.ZobrazOkno
            ZobrazOkno(Co)
        End Sub

        Private Property MainWindowProCommon As Window Implements IJadroISKAM.MainWindow
            Get
                Return MainWindow
            End Get
            Set(value As Window)
                MainWindow = value
            End Set
        End Property
    End Class

    Private Sub New()
        MyBase.New()
        mDispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher
        Try
            mDesignMode = JeDesignMode()
        Catch ex As Exception
            mDesignMode = False
        End Try
    End Sub

    Private Shared Function JeDesignMode() As Boolean
        Return DesignerProperties.GetIsInDesignMode(New DependencyObject)
    End Function
#End Region

#Region " --- Zvláštní uživatelé --- "
    ''' <summary>Vzdálená správa (remoteadmin); SQL s ním počítá jako s ID -1.</summary>
    Public Shared ReadOnly IDUzivatelSystem As Short? = -1
    Public Shared ReadOnly IDUzivateleJobworker As Short? = -2
    Public Shared ReadOnly IDUzivatelOrders As Short? = -3
    Public Shared ReadOnly IDUzivatelFoodOut As Short? = -4
    Public Shared ReadOnly IDUzivatelAVT As Short? = -5
    ''' <summary>Login nalezen, ale heslo nesouhlasí: nikdo se nepřihlásí (Zmenil=0 = nikdo).</summary>
    Public Shared ReadOnly IDNeznamyUzivatel As Short? = 0
#End Region

#Region " --- Stav aplikace --- "
    Private ReadOnly mDesignMode As Boolean
    Private mDispatcher As System.Windows.Threading.Dispatcher
    Private mMainWindow As Object
    Private mTestMode As Boolean
    Private mInicializaceDokoncena As Boolean
    Private mInicializaceSpustena As Boolean
    Private mTerminal As clsTerminal
    Private mPrihlasenyUzivatel As clsUzivatel
    Private WithEvents mUpdater As clsUpdater
    Private mRestartRequired As Boolean?
    Private mChildWindows As colChildWindows
    Private mSelectedChildWindow As clsChildWindow
    Private mOblibene As colOblibene
    Private mUkoly As colUkoly
    Private mHistorie As colLogHistory
    Private mCtecka As Object
    Private mJobworker As Boolean
    Private WithEvents mUlohyTimer As Timers.Timer
    Private ReadOnly mBeziciPlany As New HashSet(Of Integer)
    Private mUkoncuji As Boolean

    ''' <summary>Dialog ztráty spojení (GarmeNixDialog), dokud je otevřen.</summary>
    Public Shared mZtrataSpojeniDialog As Object

    Public ReadOnly Property DesignMode As Boolean
        Get
            Return mDesignMode
        End Get
    End Property

    ''' <summary>Složka programu (iskam.exe) bez koncového lomítka.</summary>
    Public ReadOnly Property AplikacniSlozka As String
        Get
            Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)
        End Get
    End Property

    ''' <summary>Dispatcher vlákna hlavního okna.</summary>
    Public ReadOnly Property Dispatcher As System.Windows.Threading.Dispatcher
        Get
            Return mDispatcher
        End Get
    End Property

    ''' <summary>
    ''' Hlavní okno. První nastavení (z konstruktoru MainWindow) spustí inicializaci jádra.
    ''' </summary>
    Public Property MainWindow As Window
        Get
            Return CType(mMainWindow, Window)
        End Get
        Set(value As Window)
            mMainWindow = value
            If value IsNot Nothing Then
                mDispatcher = value.Dispatcher
                ' Změny stavu příkazů hlášené z vláken na pozadí (inicializace, úlohy) jdou na vlákno okna.
                clsGenericCommand.MainDispatcher = value.Dispatcher
                ' Výsledky hledání (clsSearchEngine) se plní na vlákně okna.
                clsSearchEngine.SetDispatcher(value.Dispatcher)
            End If
            If value IsNot Nothing AndAlso Not mDesignMode Then SpustInicializaci()
        End Set
    End Property

    ''' <summary>
    ''' Testovací režim: testovací katalogy a přihlašovací údaje. Změna po inicializaci znovu
    ''' zaregistruje připojení.
    ''' </summary>
    Public Property TestMode As Boolean
        Get
            Return mTestMode
        End Get
        Set(value As Boolean)
            If mTestMode = value Then Return
            mTestMode = value
            If mInicializaceDokoncena Then
                Try
                    RegistrujPripojeni()
                Catch ex As Exception
                    clsLogError.LogError(ex)
                End Try
            End If
        End Set
    End Property

    Public ReadOnly Property InicializaceDokoncena As Boolean
        Get
            Return mInicializaceDokoncena
        End Get
    End Property

    Public ReadOnly Property Terminal As clsTerminal
        Get
            Return mTerminal
        End Get
    End Property

    Public ReadOnly Property PrihlasenyUzivatel As clsUzivatel
        Get
            Return mPrihlasenyUzivatel
        End Get
    End Property

    ''' <summary>Heslo právě přihlášeného uživatele, dokud se nepřehashuje (clsUzivatel.PrehashujHeslo).</summary>
    Public Property HesloUzivateleTmp As String
    ''' <summary>Heslo je uložené starým hashem: po přihlášení se uloží znovu.</summary>
    Public Property PrehashovatHeslo As Boolean
    ''' <summary>Parametr příkazové řádky, se kterým se program spustí znovu pod stejným uživatelem.</summary>
    Public Property ParametrProPrihlaseniUzivatele As String = ""
    ''' <summary>Heslo k parametru -u login:; nový proces ho dostane v proměnné prostředí ISKAM_HESLO, ne na příkazové řádce.</summary>
    Public Property HesloProPrihlaseniUzivatele As String = ""
    Public Property Orders As Boolean
    Public Property FoodOut As Boolean
    Public Property AccountView As Boolean

    ''' <summary>
    ''' Režim jobworkera (-noui): nastavením na True se spustí plánovač naplánovaných úloh.
    ''' </summary>
    Public Property Jobworker As Boolean
        Get
            Return mJobworker
        End Get
        Set(value As Boolean)
            If mJobworker = value Then Return
            mJobworker = value
            If value Then
                mUlohyTimer = New Timers.Timer(60000) With {.AutoReset = True}
                mUlohyTimer.Start()
                clsLogError.RunAsLoggedBackgroundThread(AddressOf SpustNaplanovaneUlohy)
            ElseIf mUlohyTimer IsNot Nothing Then
                mUlohyTimer.Stop()
                mUlohyTimer = Nothing
            End If
        End Set
    End Property

    Public Property Ctecka As clsCtecka
        Get
            Return CType(mCtecka, clsCtecka)
        End Get
        Set(value As clsCtecka)
            mCtecka = value
        End Set
    End Property

    ''' <summary>Je otevřen dialog ztráty spojení (čtečka karet pak hlásí jen číslo čipu).</summary>
    Public ReadOnly Property JeOtevrenOfflineDialog As Boolean
        Get
            Return mZtrataSpojeniDialog IsNot Nothing
        End Get
    End Property
#End Region

#Region " --- Inicializace --- "
    Private Sub SpustInicializaci()
        SyncLock mZamek
            If mInicializaceSpustena Then Return
            mInicializaceSpustena = True
        End SyncLock
        AddHandler clsCommonSignaler.GetSignaler.PrechodDoOffline, AddressOf Signaler_PrechodDoOffline
        AddHandler clsSQLDatabase.SharedConnectionState.PropertyChanged, AddressOf StavSpojeni_PropertyChanged
        ' Zavření okna s neuloženými změnami se zeptá uživatele (clsChildWindow.OpravduOpustitChildWindowBezUlozeni).
        clsCommonSignaler.GetSignaler.ReloadChildWindow = Function(x) YesNoDialog("Okno obsahuje neuložené změny. Opravdu ho chcete opustit bez uložení?")
        ' MainWindowModel čeká na dokončení na vlákně okna, proto běží inicializace na pozadí.
        clsLogError.RunAsLoggedBackgroundThread(AddressOf Inicializuj)
    End Sub

    ''' <summary>
    ''' Připojení, terminál s jeho zařízeními a lokální databází, aktualizace a moduly. Dokončí se i
    ''' po chybě, aby okno nečekalo.
    ''' </summary>
    Private Sub Inicializuj()
        Try
            ' S -test se už při startu připojí testovací katalogy, aby se v nich našel i terminál.
            If Environment.GetCommandLineArgs.Skip(1).Contains("-test") Then mTestMode = True
            NactiNastaveni()
            RegistrujPripojeni()
            NajdiTerminal()
            PripojZarizeni(mTerminal)
            If mTerminal.LocalDB Then
                Try
                    SpustLokalniDB()
                Catch ex As Exception
                    clsLogError.LogError(ex)
                End Try
            End If
            Aktualizuj()
            Dim Moduly = clsModulyDLL.Moduly
        Catch ex As Exception
            clsLogError.LogError(ex)
        Finally
            mInicializaceDokoncena = True
            OnPropertyChanged("InicializaceDokoncena")
        End Try
    End Sub

    ''' <summary>
    ''' Server, systémový katalog a přihlášení prvního připojení, pro lokální databázi i přihlášení
    ''' jejího linkovaného serveru a adresa serveru, z nastavení programu (iskam.exe.config,
    ''' appSettings); hodnoty jsou uložené zakódované (clsSifrovani.EncryptAES).
    ''' </summary>
    Private Shared Sub NactiNastaveni()
        clsPripojeni.ServerName = DejNastaveni("ServerName")
        clsPripojeni.ServerNameTest = DejNastaveni("ServerNameTest")
        clsPripojeni.SystemCatalog = DejNastaveni("SystemCatalog")
        clsPripojeni.NotLoggedCredentials = DejNastaveni("NotLoggedCredentials")
        clsPripojeni.DBUserName = DejNastaveni("DBUserName")
        clsPripojeni.DBPassword = DejNastaveni("DBPassword")
        clsPripojeni.ServerAddress = DejNastaveni("ServerAddress")
        clsPripojeni.ServerAddressTest = DejNastaveni("ServerAddressTest")
    End Sub

    Private Shared Function DejNastaveni(Klic As String) As String
        Dim Hodnota As String = System.Configuration.ConfigurationManager.AppSettings(Klic)
        If String.IsNullOrEmpty(Hodnota) Then Return ""
        Return clsSifrovani.DecryptAES(Hodnota)
    End Function

    ''' <summary>
    ''' Systémové připojení z nastavení, pak připojení každého katalogu z tabulky Pripojeni.
    ''' </summary>
    Private Sub RegistrujPripojeni()
        clsSQLDatabase.InitConnection(clsPripojeni.DatabazeEnum.System.ToString, colPripojeni.DejConnectionStringNL(clsPripojeni.DatabazeEnum.System))
        For Each P As clsPripojeni In colPripojeni.Catalogs(TestMode).Where(Function(r) r.JeDatabaze).ToList
            clsSQLDatabase.InitConnection(P.Databaze.ToString, colPripojeni.DejConnectionString(P.Databaze, TestMode))
        Next
        clsLogError.ConnectionNameForLogError = clsPripojeni.DatabazeEnum.System.ToString
    End Sub

    Private Sub NajdiTerminal()
        mTerminal = colTerminaly.DejTerminalDleSID(clsComputer.ThisComputer.ComputerSID)
        If mTerminal Is Nothing Then mTerminal = clsTerminal.VytvorNovyTerminal()
        clsGlobalParams.GetParams.IDTerminalu = mTerminal.ID
        SystemDB.NastavAktivniTerminal(mTerminal.ID, False, Nothing)
    End Sub

    ''' <summary>
    ''' Zařízení terminálu podle jeho nastavení, předaná dál přes clsComputer a clsSystemSignaler:
    ''' sériová čtečka karet (port, úvodní a ukončovací znak), čtečka čárových kódů, čtečka dokladů
    ''' (port COMn), účtenková tiskárna (OPOS alias ve FiskalniModul), pokladní zásuvka a displej
    ''' (OPOS aliasy v PortEuroSupliku a PortDispleje). Zařízení, které nejde vytvořit (např. port
    ''' neexistuje), se zapíše do logu a ostatní se připojí i bez něj.
    ''' </summary>
    Public Shared Sub PripojZarizeni(ByVal T As clsTerminal)
        Dim Pocitac As clsComputer = clsComputer.ThisComputer
        Dim Signaler As clsSystemSignaler = clsSystemSignaler.GetSignaler
        If Not String.IsNullOrEmpty(T.PortCteckyKaret) Then
            Pripoj(Sub() Signaler.NastavCtecku(New clsCtecka(New clsCtecka.ParametrySerioveCtecky With {
                       .Port = T.PortCteckyKaret, .UvodniZnak = T.UvodniZnakCteckyKaret, .UkoncovaciZnak = T.UkoncovaciZnakCteckyKaret})))
        End If
        If T.CteckaCarKodu Then
            Pripoj(Sub()
                       Dim Ctecka As New clsCteckaCarKodu
                       Pocitac.SetCteckaCarovychKodu(Ctecka)
                       Signaler.NastavCteckuCarovychKodu(Ctecka)
                   End Sub)
        End If
        If Not String.IsNullOrEmpty(T.PortCteckyDokladu) Then
            Pripoj(Sub()
                       Dim Ctecka As New clsCteckaDokladu(CInt(T.PortCteckyDokladu.ToUpper.Replace("COM", "")))
                       Pocitac.SetCteckaDokladu(Ctecka)
                       Signaler.NastavCteckuDokladu(Ctecka)
                   End Sub)
        End If
        If Not String.IsNullOrEmpty(T.FiskalniModul) Then Pripoj(Sub() Pocitac.SetZnakovaTiskarna(New clsPosPrinter(T.FiskalniModul) With {.Testovaci = GetJadro.TestMode}))
        If Not String.IsNullOrEmpty(T.PortEuroSupliku) Then Pripoj(Sub() Pocitac.SetPokladniZasuvka(New clsPOSCashDrawer(T.PortEuroSupliku)))
        If Not String.IsNullOrEmpty(T.PortDispleje) Then Pripoj(Sub() Pocitac.SetDisplej(New clsPOSLineDisplay(T.PortDispleje)))
    End Sub

    ''' <summary>Vytvoří a předá jedno zařízení; chybu jen zapíše do logu.</summary>
    Private Shared Sub Pripoj(ByVal Vytvor As Action)
        Try
            Vytvor()
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lokální databáze terminálu (Terminal.LocalDB), než se použije připojení Local: spustí SQL
    ''' LocalDB, MSDTC (s pravidly firewallu pro DTC ze serveru), databázi bez souboru vytvoří i
    ''' s tabulkami, jinak ji podle potřeby znovu připojí, a převede ji na aktuální verzi. Chyby se
    ''' pak zapisují do jejího logu (LogChyb), který se synchronizuje na server.
    ''' </summary>
    Private Sub SpustLokalniDB()
        clsLogError.ConnectionNameForLogError = clsPripojeni.DatabazeEnum.Local.ToString
        If Not clsLocalDB.BeziLocalDB Then clsLocalDB.StartLocalDB()
        If Not clsLocalDB.BeziMSDTC Then
            clsLocalDB.ZkontrolujStavMSDTC()
            clsLocalDB.VytvorPravidlaProFirewall(If(TestMode, clsPripojeni.ServerAddressTest, clsPripojeni.ServerAddress))
        End If
        If Not If(TestMode, clsLocalDB.ExistujeLocalDBTestFile, clsLocalDB.ExistujeLocalDBFile) Then
            SystemDB.VytvorLocalDB(TestMode)
            SystemDB.VytvorTabulkyVLocalDB(TestMode)
        ElseIf SystemDB.JePotrebaReattachLocalDB(TestMode) Then
            SystemDB.ReattachLocalDB(TestMode)
        End If
        SystemDB.KontrolaVerzeLocalDB(TestMode)
        colLogChyb.NastartujSynchronizaciLoguChyb()
    End Sub

    ''' <summary>
    ''' Stáhne novější soubory programu (clsUpdater) a zapíše stav terminálu; odeslání nové verze
    ''' (clsUpdater.UploadCore) nastaví přihlášeným terminálům Aktualizovan=0.
    ''' </summary>
    Private Sub Aktualizuj()
        If mUpdater Is Nothing Then mUpdater = New clsUpdater
        mUpdater.Update()
        Dim Prvni As Boolean = Not mRestartRequired.HasValue
        mRestartRequired = mUpdater.RestartRequired
        If Prvni Then
            OnPropertyChanged("RestartRequired")
            OnPropertyChanged("IsUpToDate")
        End If
        Dim IDUzivatele As Integer? = If(mPrihlasenyUzivatel Is Nothing, Nothing, CType(mPrihlasenyUzivatel.ID, Integer?))
        SystemDB.NastavAktivniTerminal(mTerminal.ID, IDUzivatele.HasValue, IDUzivatele, mUpdater.IsUpToDate, IO.File.GetLastWriteTime(AplikacniSlozka & "\iskam.exe"))
    End Sub

    Public ReadOnly Property IsUpToDate As Boolean
        Get
            Return mUpdater IsNot Nothing AndAlso mUpdater.IsUpToDate
        End Get
    End Property

    ''' <summary>Nothing, dokud neproběhla aktualizace.</summary>
    Public ReadOnly Property RestartRequired As Boolean?
        Get
            Return mRestartRequired
        End Get
    End Property

    Private Sub mUpdater_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles mUpdater.PropertyChanged
        Select Case e.PropertyName
            Case "IsUpToDate"
                OnPropertyChanged("IsUpToDate")
            Case "RestartRequired"
                If mRestartRequired.HasValue Then
                    mRestartRequired = mUpdater.RestartRequired
                    OnPropertyChanged("RestartRequired")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Ztráta spojení s databází přepne signaler do offline, obnovení zpět; po obnovení se na pozadí
    ''' provedou zápisy do logu chyb odložené během výpadku (clsLogError.PerformDelayedQueries).
    ''' </summary>
    Private Sub StavSpojeni_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        clsCommonSignaler.GetSignaler.Offline = (clsSQLDatabase.SharedConnectionState.State = clsSQLDatabase.States.Closed)
        If Not clsCommonSignaler.GetSignaler.Offline Then clsLogError.RunAsLoggedBackgroundThread(AddressOf clsLogError.PerformDelayedQueries)
    End Sub

    Private Sub Signaler_PrechodDoOffline(sender As Object, e As EventArgs)
        If Jobworker OrElse mZtrataSpojeniDialog IsNot Nothing Then Return
        Dispatcher.BeginInvoke(Sub()
                                   If mZtrataSpojeniDialog IsNot Nothing Then Return
                                   Dim Dlg As New GarmeNixDialog(New GarmeNixDisconnected("Spojení s databází bylo přerušeno. Čekám na jeho obnovení.", "Zavřít aplikaci"), "ISKAM")
                                   mZtrataSpojeniDialog = Dlg
                                   AddHandler Dlg.Closed, Sub() mZtrataSpojeniDialog = Nothing
                                   Dlg.Show()
                               End Sub)
    End Sub
#End Region

#Region " --- Přihlášení --- "
    ''' <summary>
    ''' Přihlásí uživatele s daným ID. Nothing nebo IDNeznamyUzivatel (špatné heslo) nepřihlásí
    ''' nikoho a clsGlobalParams.IDPrihlasenehoUzivatele zůstane Nothing.
    ''' </summary>
    Public Sub SetPrihlasenyUzivatel(ByVal ID As Short?)
        Dim Uzivatel As clsUzivatel = Nothing
        If ID.HasValue AndAlso ID.Value <> IDNeznamyUzivatel.Value Then
            Uzivatel = TableBasedCollection(Of clsUzivatel, Short).GetItem(ID.Value)
        End If
        mPrihlasenyUzivatel = Uzivatel
        mOblibene = Nothing
        mUkoly = Nothing
        mHistorie = Nothing
        If Uzivatel Is Nothing Then
            clsGlobalParams.GetParams.IDPrihlasenehoUzivatele = Nothing
            HesloUzivateleTmp = ""
            PrehashovatHeslo = False
            OnPropertyChanged("PrihlasenyUzivatel")
            Return
        End If

        clsGlobalParams.GetParams.IDPrihlasenehoUzivatele = Uzivatel.ID
        If PrehashovatHeslo Then
            PrehashovatHeslo = False
            Uzivatel.PrehashujHeslo()
        End If
        Try
            If mTerminal IsNot Nothing Then SystemDB.NastavAktivniTerminal(mTerminal.ID, True, Uzivatel.ID)
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
        InicializujModuly()
        OnPropertyChanged("PrihlasenyUzivatel")
    End Sub

    ''' <summary>
    ''' Moduly z moduly/, ke kterým má uživatel právo, a vlastní část jádra (adresy "Jadro" a úlohy
    ''' knihovny). Moduly si při tom registrují své naplánované úlohy.
    ''' </summary>
    Private Sub InicializujModuly()
        ' Jádro první: jeho typy (clsTypeInfo) čtou parametry i moduly.
        Try
            InicializujModulJadra()
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
        For Each Modul As IModul In NacteneModuly()
            Try
                If Modul.MaUzivatelPravoKModulu() Then Modul.Inicializace()
            Catch ex As Exception
                clsLogError.LogError(ex)
            End Try
        Next
    End Sub

    Private Shared mModulJadra As Object

    Private Shared Sub InicializujModulJadra()
        If mModulJadra Is Nothing Then
            Dim Modul As New clsModulJadra
            mModulJadra = Modul
            Modul.Inicializace()
        ElseIf clsOpravneni.NaplanovaneUlohy.Modul OrElse GetJadro.PrihlasenyUzivatel.IsJobworker Then
            clsModulJadra.RegistrujUlohy()
        End If
    End Sub

    Private Shared Function NacteneModuly() As List(Of IModul)
        Return If(clsModulyDLL.Moduly, New List(Of IModul))
    End Function

    ''' <summary>
    ''' Vlastní část jádra jako modul "Jadro": odpovídá na adresy clsISKAMURL("Jadro", typ) podle
    ''' clsTypeInfo (a na dialog NastaveniTiskuDlg) a registruje naplánované úlohy knihovny.
    ''' </summary>
    Private Class clsModulJadra
        Inherits clsJadroModulu

        Public Overrides ReadOnly Property Nazev As String
            Get
                Return "Jadro"
            End Get
        End Property

        Public Overrides ReadOnly Property DLL As String
            Get
                Return "Jadro"
            End Get
        End Property

        Public Overrides Property VlastnostiModulu As clsModulyDLL.Plugin

        Protected Overrides ReadOnly Property DataTemplatesResource As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>Vyhledávač (pole Hledat, okno Hledej) hledá i v pohledech jádra (SystemDB.ZdrojeHledani).</summary>
        Public Overrides Sub Inicializace()
            MyBase.Inicializace()
            For Each Zdroj In SystemDB.ZdrojeHledani
                AddHandler clsCommonSignaler.GetSignaler.Hledej, Zdroj
            Next
        End Sub

        Protected Overrides Sub InicializaceNaplanovanychUloh()
            RegistrujUlohy()
        End Sub

        ''' <summary>Dialog nastavení tisku přehledu IDPrehledu (clsPrehledVysledek.Tisk), ostatní adresy podle clsTypeInfo;
        ''' přehled (např. nález ve vPrehledy) se otevírá jako okno přehledu ("Prehledy", "Prehled").</summary>
        Protected Overrides Sub DejURLInfo(ByVal e As clsCommonSignaler.URLInfoEventArgs)
            If e.Co.DialogName = "Prehled" Then
                e.RedirectURL = clsISKAMURL.AddURL("Prehledy", "Prehled").AddValue("ID", e.Co("ID"))
                If e.NastavitChildWindow Then Return
            End If
            If e.Co.DialogName <> "NastaveniTiskuDlg" Then
                MyBase.DejURLInfo(e)
                Return
            End If
            If e.NastavitOpravneni Then e.Opravneni = True
            If e.NastavitPopis Then e.Popis = "Nastavení tisku"
            If e.NastavitChildWindow Then e.ChildWindow = New clsChildWindow(New GarmeNixNastaveniTisku(TableBasedCollection(Of clsPrehled, Short).GetItem(CShort(e.Co("IDPrehledu")))))
        End Sub

        Friend Shared Sub RegistrujUlohy()
            colUlohy.PridejUlohu("Import klientů", AddressOf colKlienti.ImportujKlienty)
            colUlohy.PridejUlohu("Import karet", AddressOf colKarty.ImportujKarty)
            colUlohy.PridejUlohu("Import firem", AddressOf colFirmy.ImportujFirmy)
            colUlohy.PridejUlohu("Aktualizace kurzů měn", AddressOf colKurzyMen.AktualizujKurzyUloha)
            colUlohy.PridejUlohu("Úhrada splatných pohledávek", AddressOf clsPohledavka.UhradSplatnePohledavky)
            colUlohy.PridejUlohu("Úhrada nesplatných pohledávek", AddressOf clsPohledavka.UhradNeSplatnePohledavky)
            colUlohy.PridejUlohu("Generování dopisů k dokladům", AddressOf colDoklady.GenerujDopisyProDoklady)
            colUlohy.PridejUlohu("Generování dokladů za minulý měsíc", AddressOf colDoklady.GenerujDokladyZaMinulyMesic)
        End Sub
    End Class
#End Region

#Region " --- Naplánované úlohy (jobworker) --- "
    Private Sub mUlohyTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles mUlohyTimer.Elapsed
        Try
            SpustNaplanovaneUlohy()
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Jeden průchod plánovače: každý aktivní plán tohoto nebo žádného terminálu s úlohou
    ''' registrovanou v tomto programu, jehož čas spuštění nastal a který tu právě neběží, se zapíše
    ''' jako spuštěný (clsUlohaPlan.OverAZapisStartUlohy; jiný terminál ho mezitím mohl převzít) a
    ''' jeho registrovaná úloha se provede na pozadí.
    ''' </summary>
    Public Sub SpustNaplanovaneUlohy()
        If mPrihlasenyUzivatel Is Nothing Then Return
        Try
            ' Nová verze programu: stáhnout; potřebuje-li restart, jobworker se spustí znovu.
            If mTerminal IsNot Nothing AndAlso mTerminal.TerminalAktivni IsNot Nothing AndAlso Not mTerminal.TerminalAktivni.Aktualizovan Then Aktualizuj()
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
        For Each Plan As clsUlohaPlan In colUlohyPlan.DejAktivniUlohy.ToList
            Try
                If Plan.Terminal IsNot Nothing AndAlso (mTerminal Is Nothing OrElse Plan.Terminal.ID <> mTerminal.ID) Then Continue For
                ' Úlohu modulu, který tu není nahrán, nechá jobworkeru, který ji umí.
                If Plan.Uloha Is Nothing OrElse Plan.Uloha.Delegat Is Nothing Then Continue For
                If Not JeNaRade(Plan) Then Continue For
                SyncLock mBeziciPlany
                    If Not mBeziciPlany.Add(Plan.ID) Then Continue For
                End SyncLock
                Dim Provedena As clsUlohaProvedena = Nothing
                Try
                    Provedena = clsUlohaPlan.OverAZapisStartUlohy(Plan, False)
                Finally
                    If Provedena Is Nothing Then
                        SyncLock mBeziciPlany
                            mBeziciPlany.Remove(Plan.ID)
                        End SyncLock
                    End If
                End Try
                If Provedena Is Nothing Then Continue For
                Dim IDPlanu As Integer = Plan.ID
                clsLogError.RunAsLoggedBackgroundThread(Sub()
                                                            Try
                                                                ProvedUlohu(Provedena)
                                                            Finally
                                                                SyncLock mBeziciPlany
                                                                    mBeziciPlany.Remove(IDPlanu)
                                                                End SyncLock
                                                            End Try
                                                        End Sub)
            Catch ex As Exception
                clsLogError.LogError(ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Plán je na řadě, když jeho termín (clsUlohaPlan.DalsiTermin) nenastane až po Now. DalsiTermin
    ''' posouvá termín, dokud je i s tolerancí LimityPriSpousteni v minulosti; každá hodina má toleranci
    ''' 0, takže dostane vždy až příští hodinu: je na řadě, když hodina před ní nastala po posledním
    ''' spuštění úlohy (nebo se úloha ještě nespustila).
    ''' </summary>
    Private Shared Function JeNaRade(ByVal Plan As clsUlohaPlan) As Boolean
        Dim Termin As Date = Plan.CasPristihoSpusteni
        If Termin <= Now Then Return True
        If Plan.IDkFrekvence <> Frekvence.KazdouHodinu Then Return False
        Dim Posledni As Date? = Plan.CasMinulehoSpusteni
        Return Not Posledni.HasValue OrElse Termin.AddHours(-1) > Posledni.Value
    End Function

    ''' <summary>
    ''' Provede zapsané spuštění plánu: registrovaný výkonný kód úlohy dostane svůj
    ''' clsUlohaProvedena. Výjimka nebo chybějící kód zvýší Status a zapíše se do logu úlohy; nakonec
    ''' se zapíše konec běhu.
    ''' </summary>
    Public Shared Sub ProvedUlohu(ByVal Provedena As clsUlohaProvedena)
        Try
            Dim Uloha As clsUloha = Provedena.UlohaPlan.Uloha
            If Uloha.Delegat Is Nothing Then Throw New InvalidOperationException("Úloha " & Uloha.Nazev & " nemá v tomto programu výkonný kód.")
            Uloha.Delegat.Invoke(Provedena)
        Catch ex As Exception
            Provedena.Status += 1
            clsLogError.LogError(ex)
            Try
                Provedena.VlozZaznam("Nastala výjimka v úloze: " & ex.Message)
            Catch ex1 As Exception
                clsLogError.LogError(ex1)
            End Try
        Finally
            Try
                Provedena.ZapisKonec()
            Catch ex As Exception
                clsLogError.LogError(ex)
            End Try
        End Try
    End Sub
#End Region

#Region " --- Záložky, oblíbené, úkoly --- "
    Public ReadOnly Property ChildWindows As colChildWindows
        Get
            If mChildWindows Is Nothing Then mChildWindows = New colChildWindows
            Return mChildWindows
        End Get
    End Property

    Public Property SelectedChildWindow As clsChildWindow
        Get
            Return mSelectedChildWindow
        End Get
        Set(value As clsChildWindow)
            If mSelectedChildWindow Is value Then Return
            mSelectedChildWindow = value
            OnPropertyChanged("SelectedChildWindow")
        End Set
    End Property

    ''' <summary>Oblíbená okna přihlášeného uživatele.</summary>
    Public ReadOnly Property Oblibene As colOblibene
        Get
            If mOblibene Is Nothing AndAlso mPrihlasenyUzivatel IsNot Nothing Then mOblibene = colOblibene.DejMojeOblibene
            Return mOblibene
        End Get
    End Property

    ''' <summary>Posledních 30 oken přihlášeného uživatele.</summary>
    Public ReadOnly Property Historie As colLogHistory
        Get
            If mHistorie Is Nothing AndAlso mPrihlasenyUzivatel IsNot Nothing Then mHistorie = New colLogHistory(CInt(mPrihlasenyUzivatel.ID))
            Return mHistorie
        End Get
    End Property

    ''' <summary>Nezpracované úkoly přihlášeného uživatele; každý hlídá svůj termín časovačem.</summary>
    Public ReadOnly Property Ukoly As colUkoly
        Get
            If mUkoly Is Nothing AndAlso mPrihlasenyUzivatel IsNot Nothing Then
                mUkoly = New colUkoly(mPrihlasenyUzivatel)
                For Each Ukol As clsUkol In mUkoly
                    Ukol.SpustTimer()
                Next
            End If
            Return mUkoly
        End Get
    End Property

    ''' <summary>Počet úkolů po termínu.</summary>
    Public ReadOnly Property PocetUkolu As Integer
        Get
            If Ukoly Is Nothing Then Return 0
            Return Ukoly.Where(Function(u) u.PoTerminu).Count
        End Get
    End Property

    ''' <summary>Úkol dosáhl termínu nebo se změnil seznam úkolů.</summary>
    Public Sub Ukoly_TimerElapsed()
        OnPropertyChanged("Ukoly")
        OnPropertyChanged("PocetUkolu")
    End Sub
#End Region

#Region " --- Okna a dialogy --- "
    Public Sub ZobrazOkno(ByVal Co As clsISKAMURL)
        ZobrazOkno(Co, False)
    End Sub

    ''' <summary>
    ''' Zobrazí okno adresy Co. Obsah, popis a oprávnění dodají moduly a program přes
    ''' clsCommonSignaler.DejURLInfo. Modalni (nebo ZobrazJakoDialog) okno se ukáže jako
    ''' GarmeNixDialog, který se vrátí (modální až po zavření); jinak se otevře v záložce: v již otevřené záložce téže
    ''' adresy, v nové (NovaZalozka, zamčená nebo žádná vybraná záložka), nebo místo obsahu vybrané
    ''' záložky s historií pro Zpět/Vpřed.
    ''' </summary>
    Public Function ZobrazOkno(ByVal Co As clsISKAMURL, ByVal Modalni As Boolean, Optional ByVal NovaZalozka As Boolean = False) As GarmeNixDialog
        If Co Is Nothing Then Return Nothing
        If Not Dispatcher.CheckAccess Then
            Return CType(Dispatcher.Invoke(Function() ZobrazOkno(Co, Modalni, NovaZalozka)), GarmeNixDialog)
        End If
        Try
            If Not Modalni Then
                Dim Otevrena As clsChildWindow = ChildWindows.FirstOrDefault(Function(c) c.URL IsNot Nothing AndAlso c.URL.Equals(Co))
                If Otevrena IsNot Nothing Then
                    SelectedChildWindow = Otevrena
                    Return Nothing
                End If
            End If

            Dim Info As New clsCommonSignaler.URLInfoEventArgs(Co)
            clsCommonSignaler.GetSignaler.OnDejURLInfo(Me, Info)
            If Info.RedirectURL IsNot Nothing AndAlso Not Info.RedirectURL.Equals(Co) Then Return ZobrazOkno(Info.RedirectURL, Modalni, NovaZalozka)
            If Not Info.Opravneni Then
                If Info.ChildWindow IsNot Nothing OrElse Info.Popis <> "" Then ErrorDialog("K tomuto oknu nemáte oprávnění.")
                If Info.ChildWindow Is Nothing Then clsLogError.LogError(New ArgumentException("Okno " & clsISKAMURL.XML(Co) & " žádná část programu nezobrazuje."))
                Return Nothing
            End If
            If Info.ChildWindow Is Nothing OrElse Info.ChildWindow.Content Is Nothing Then
                clsLogError.LogError(New ArgumentException("Okno " & clsISKAMURL.XML(Co) & " žádná část programu nezobrazuje."))
                Return Nothing
            End If

            If Modalni OrElse Info.ZobrazJakoDialog Then
                Dim Dlg As New GarmeNixDialog(Info.ChildWindow.Content, If(Info.Popis <> "", Info.Popis, Info.ToolTip))
                If MainWindow IsNot Nothing AndAlso MainWindow.IsVisible Then Dlg.Owner = MainWindow
                ' GarmeNixDialog zavírá s DialogResult, což jde jen u okna otevřeného ShowDialog:
                ' nemodální dialog je také ShowDialog, jen volající na jeho zavření nečeká.
                If Modalni Then Dlg.ShowDialog() Else Dispatcher.BeginInvoke(Sub() Dlg.ShowDialog())
                Return Dlg
            End If

            ZobrazVZalozce(Info.ChildWindow, Co, NovaZalozka)
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
        Return Nothing
    End Function

    Private Sub ZobrazVZalozce(ByVal Okno As clsChildWindow, ByVal Co As clsISKAMURL, ByVal NovaZalozka As Boolean)
        Dim Vybrana As clsChildWindow = SelectedChildWindow
        Dim Index As Integer = If(Vybrana Is Nothing, -1, ChildWindows.IndexOf(Vybrana))
        If NovaZalozka OrElse Index < 0 OrElse Vybrana.IsLocked Then
            Okno.HistorieOkna = New clsChildWindow.clsHistorieOkna
            Okno.HistorieOkna.PridejOkno(Co)
            ChildWindows.AddNewChild(Okno)
        Else
            ' Jako při zavření záložky: neuloženou práci nejdřív potvrdí uživatel, jinak se obsah nenahradí.
            If Not Vybrana.OpravduOpustitChildWindowBezUlozeni() Then Return
            If Vybrana.LogHistory IsNot Nothing Then Vybrana.LogHistory.NastavZavreno()
            Okno.HistorieOkna = If(Vybrana.HistorieOkna, New clsChildWindow.clsHistorieOkna)
            Okno.HistorieOkna.PridejOkno(Co)
            ChildWindows.ReplaceChildWindow(Index, Okno)
        End If
        Try
            Okno.LogHistory = colLogHistory.OtevrenoNoveURL(Co)
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
        SelectedChildWindow = Okno
    End Sub

    Private Function MuzeUkazatDialog(ByVal Zprava As String) As Boolean
        If mDesignMode Then Return False
        If Jobworker OrElse MainWindow Is Nothing Then
            ' Bez obrazovky (jobworker) by dialog čekal navždy: zpráva jde jen do logu.
            clsLogError.LogError(New Exception(Zprava))
            Return False
        End If
        Return True
    End Function

    ''' <summary>Chybové hlášení; s TimeOut (ms) se samo zavře.</summary>
    Public Sub ErrorDialog(ByVal Zprava As String, Optional ByVal Modalni As Boolean = True, Optional ByVal TimeOut As Integer = 0)
        UkazZpravu(Zprava, GarmeNixError.Modes.Error, Modalni, TimeOut)
    End Sub

    ''' <summary>Chybové hlášení textem číslo IDTextu (Roos.GRS).</summary>
    Public Sub ErrorDialog(ByVal IDTextu As Integer)
        ErrorDialog(Roos.GRS(IDTextu))
    End Sub

    Public Sub InfoDialog(ByVal Zprava As String)
        UkazZpravu(Zprava, GarmeNixError.Modes.Info, True, 0)
    End Sub

    ''' <summary>Nemodální hlášení nečeká na zavření (ShowDialog se jen zařadí na vlákno okna).</summary>
    Private Sub UkazZpravu(ByVal Zprava As String, ByVal Rezim As Integer, ByVal Modalni As Boolean, ByVal TimeOut As Integer)
        If Not MuzeUkazatDialog(Zprava) Then Return
        Dim Ukaz As Action = Sub()
                                 Dim Dlg As New GarmeNixDialog(New GarmeNixError(Zprava, TimeOut, CType(Rezim, GarmeNixError.Modes)), "ISKAM")
                                 If MainWindow.IsVisible Then Dlg.Owner = MainWindow
                                 Dlg.ShowDialog()
                             End Sub
        If Modalni Then Dispatcher.Invoke(Ukaz) Else Dispatcher.BeginInvoke(Ukaz)
    End Sub

    ''' <summary>Otázka Ano/Ne; True jen při odpovědi Ano.</summary>
    Public Function YesNoDialog(ByVal Zprava As String) As Boolean
        If Not MuzeUkazatDialog(Zprava) Then Return False
        Return CBool(Dispatcher.Invoke(Function()
                                           Dim Dlg As New GarmeNixDialog(New GarmeNixYesNo(Zprava), "ISKAM")
                                           If MainWindow.IsVisible Then Dlg.Owner = MainWindow
                                           Return Dlg.ShowDialog().GetValueOrDefault
                                       End Function))
    End Function

    ''' <summary>
    ''' Průběh dlouhé operace v ukazateli "indic" hlavního okna; záporná hodnota ho skryje.
    ''' </summary>
    Public Sub SetProgress(ByVal Procenta As Double, Optional ByVal Popis As String = "")
        If mMainWindow Is Nothing Then Return
        Dispatcher.BeginInvoke(Sub()
                                   Dim Indikator = TryCast(MainWindow.FindName("indic"), ProgressBar)
                                   If Indikator Is Nothing Then Return
                                   If Procenta < 0 Then
                                       Indikator.Visibility = Visibility.Collapsed
                                   Else
                                       Indikator.Value = Math.Min(Procenta, 100)
                                       Indikator.ToolTip = Popis
                                       Indikator.Visibility = Visibility.Visible
                                   End If
                               End Sub)
    End Sub

    ''' <summary>Náhled dokumentu před tiskem v okně s prohlížečem (a jeho tiskem).</summary>
    Public Sub NahledPredTiskem(ByVal Dokument As FixedDocument, ByVal Nazev As String, Optional ByVal Orientace As clsZpracovaniDokumentu.OrientaceStranky = clsZpracovaniDokumentu.OrientaceStranky.NaVysku)
        Dispatcher.Invoke(Sub()
                              Dim Okno As New Window With {.Title = Nazev,
                                                           .Content = New DocumentViewer With {.Document = Dokument},
                                                           .Width = If(Orientace = clsZpracovaniDokumentu.OrientaceStranky.NaSirku, 1200, 900),
                                                           .Height = If(Orientace = clsZpracovaniDokumentu.OrientaceStranky.NaSirku, 900, 1000)}
                              If MainWindow IsNot Nothing AndAlso MainWindow.IsVisible Then Okno.Owner = MainWindow
                              Okno.Show()
                          End Sub)
    End Sub

    ''' <summary>Snímek aktivního okna (jinak hlavního) do schránky.</summary>
    Public Sub UdelejScreenShot()
        Dispatcher.Invoke(Sub()
                              Dim Okno As Window = System.Windows.Application.Current.Windows.OfType(Of Window).FirstOrDefault(Function(w) w.IsActive)
                              If Okno Is Nothing Then Okno = MainWindow
                              If Okno Is Nothing OrElse Not Okno.IsVisible Then Return
                              Dim Obsah = TryCast(Okno.Content, FrameworkElement)
                              Dim Prvek As FrameworkElement = If(Obsah, Okno)
                              Dim Snimek As New Media.Imaging.RenderTargetBitmap(CInt(Math.Ceiling(Prvek.ActualWidth)), CInt(Math.Ceiling(Prvek.ActualHeight)), 96, 96, Media.PixelFormats.Pbgra32)
                              Snimek.Render(Prvek)
                              System.Windows.Clipboard.SetImage(Snimek)
                          End Sub)
    End Sub
#End Region

#Region " --- Konec a restart --- "
    Public Event ExitApplication()

    ''' <summary>
    ''' Ukončení aplikace: každý modul musí souhlasit (SmimSkoncit), pak se moduly ukončí, terminál
    ''' se odhlásí a vyvolá se ExitApplication.
    ''' </summary>
    Public Sub OnExitApplication()
        If mUkoncuji Then Return
        For Each Modul As IModul In NacteneModuly()
            Try
                If Not Modul.SmimSkoncit() Then Return
            Catch ex As Exception
                clsLogError.LogError(ex)
            End Try
        Next
        Ukonci()
    End Sub

    Private Sub Ukonci()
        mUkoncuji = True
        Jobworker = False
        For Each Modul As IModul In NacteneModuly()
            Try
                Modul.Konec()
            Catch ex As Exception
                clsLogError.LogError(ex)
            End Try
        Next
        Try
            If mTerminal IsNot Nothing Then SystemDB.NastavAktivniTerminal(mTerminal.ID, False, Nothing)
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
        RaiseEvent ExitApplication()
    End Sub

    ''' <summary>
    ''' Spustí program znovu se stejným parametrem přihlášení (-noui, -orders, -u login: s heslem v ISKAM_HESLO, ...)
    ''' a tento ukončí; po aktualizaci, která potřebuje restart.
    ''' </summary>
    Public Sub RestartujISKAMPodStejnymUzivatelem()
        Dim Parametry As String = ParametrProPrihlaseniUzivatele & If(TestMode, " -test", "")
        Dim Start As New ProcessStartInfo(AplikacniSlozka & "\iskam.exe", Parametry.Trim) With {.UseShellExecute = False}
        Start.EnvironmentVariables("ISKAM_HESLO") = HesloProPrihlaseniUzivatele
        Process.Start(Start)
        Ukonci()
    End Sub
#End Region

End Class
