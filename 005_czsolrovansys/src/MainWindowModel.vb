Imports System.Windows.Input
Imports System.Windows.Media
Imports cz.solrovan.common
Imports cz.solrovan.common.Roos
Imports cz.solrovan.common.clsCommonSignaler

''' <summary>
''' Backs the main window: it logs the user in from the form or from command-line arguments, binds
''' Back/Forward to the selected child window's history, drives the search box, builds the main menu
''' after login, and answers the signaler's URL requests for the "Hledej" search dialog and for
''' Prehledy views.
''' </summary>
Public Class MainWindowModel
    Inherits clsViewModelBase

    ''' <summary>
    ''' Nothing means "not resolved yet"; the Login getter then fills it from the Windows account
    ''' name.
    ''' </summary>
    Dim mLogin As String = Nothing
    Dim mPasswd As String = ""
    Private WithEvents mJadroISKAM As clsJadroISKAM
    ''' <summary>
    ''' Kept WithEvents so that mSignaler_DejURLInfo receives URL info requests.
    ''' </summary>
    Private WithEvents mSignaler As clsCommonSignaler = clsCommonSignaler.GetSignaler
    ''' <summary>
    ''' Set only when the login comes from a "-u" argument; Prihlas then skips its restart branch,
    ''' so a process started by that branch does not restart itself again.
    ''' </summary>
    Dim mAutoLogin As Boolean = False
    ''' <summary>
    ''' Set by a failed Prihlas and cleared by any change of Login or Passwd; while it is True,
    ''' ComPrihlas cannot execute.
    ''' </summary>
    Dim mNeuspesnePrihlaseni As Boolean = False
    Dim mNoui As Boolean = False
    ''' <summary>
    ''' True for the "-orders", "-foodout" and "-AccountView" modes; Prihlas then verifies the user
    ''' without a password and stores "-" plus the login as the restart parameter.
    ''' </summary>
    Dim mOrders As Boolean = False
    Dim mSearchEngine As clsSearchEngine = Nothing
    Dim mOpenSearchResults As Boolean
    Dim mVyhledavaniFocused As Boolean
    Dim mHlavniMenu As clsHlavniMenu

    Public Sub New()
        Try
            'Pokud je designovaci mod, tak se navazujici objekty nevytvareji
            If clsJadroISKAM.GetJadro.DesignMode Then Return

            mJadroISKAM = clsJadroISKAM.GetJadro

            ' Registers the listed core properties with the base class's change tracking; the
            ' "A=>B" form pairs a core property with a property of this model, as
            ' "CoHledat=>Hledat" does for the search engine.
            SledujPropertyChanged(mJadroISKAM, "PrihlasenyUzivatel=>JePrihlasenUzivatel",
                                  "SelectedChildWindow",
                                  "IsUpToDate",
                                  "RestartRequired",
                                  "InicializaceDokoncena"
                                  )

            'zpracovani vstupniho parametru - CommandLineArgs
            CommandManager.RegisterClassCommandBinding(GetType(MainWindow), New CommandBinding(NavigationCommands.BrowseBack, AddressOf Zpet, AddressOf OnCanZpet))
            ' Class-level bindings apply to every MainWindow; both route to the selected child
            ' window's HistorieOkna, and their CanExecute handlers enable them only when that
            ' history can move.
            CommandManager.RegisterClassCommandBinding(GetType(MainWindow), New CommandBinding(NavigationCommands.BrowseForward, AddressOf Vpred, AddressOf OnCanVpred))

            ' The first argument selects a service mode; any other first argument falls through to
            ' the generic scan for "-u", "-test" and "-login".
            If Not clsCommandLineArgs.CommandLineArgs Is Nothing AndAlso clsCommandLineArgs.CommandLineArgs.Length > 0 Then
                Dim cla As String() = clsCommandLineArgs.CommandLineArgs
                If cla(0) = "-noui" Then
                    ' ComPrihlas's CanExecute requires InicializaceDokoncena, so this waits for
                    ' the core before logging in.
                    CekejNaDokonceniInicializace()
                    Noui = True
                    Login = "jobworker"
                    ' In the service modes "-test" counts only as the second argument: "-noui
                    ' -test" sets TestMode, while "-test -noui" goes to the generic branch, which
                    ' sets TestMode and nothing else.
                    JadroISKAM.TestMode = cla.Count > 1 AndAlso cla(1) = "-test"
                    ComPrihlas.Execute(Nothing)

                    'Externi udalosti
                    mJadroISKAM.Jobworker = True
                ElseIf cla(0).ToLower = "-orders".ToLower Then
                    CekejNaDokonceniInicializace()
                    Orders = True
                    Login = "orders"
                    JadroISKAM.TestMode = cla.Count > 1 AndAlso cla(1) = "-test"
                    ComPrihlas.Execute(Nothing)

                    'Externi udalosti
                    mJadroISKAM.Orders = True
                ElseIf cla(0).ToLower = "-foodout".ToLower Then
                    CekejNaDokonceniInicializace()
                    Orders = True
                    Login = "foodout"
                    JadroISKAM.TestMode = cla.Count > 1 AndAlso cla(1) = "-test"

                    'Externi udalosti
                    mJadroISKAM.FoodOut = True
                    ' Unlike the other service modes, FoodOut is set before the login is executed.
                    ComPrihlas.Execute(Nothing)
                ElseIf cla(0).ToLower = "-AccountView".ToLower Then
                    CekejNaDokonceniInicializace()
                    Orders = True
                    Login = "accountview"
                    JadroISKAM.TestMode = cla.Count > 1 AndAlso cla(1) = "-test"
                    ComPrihlas.Execute(Nothing)

                    'Externi udalosti
                    mJadroISKAM.AccountView = True
                Else
                    Dim autoLogin As String = ""
                    ' "-u" and "-login" take the following argument as their value; a later
                    ' occurrence overwrites an earlier one.
                    For i As Integer = 0 To cla.Length - 1
                        If cla(i) = "-u" Then
                            autoLogin = cla(i + 1)
                        ElseIf cla(i) = "-test" Then
                            JadroISKAM.TestMode = True
                        ElseIf cla(i) = "-login" Then
                            Login = cla(i + 1)
                        End If
                    Next
                    ' The value has the form user:password. For example, "-u user1:pw" gives Login
                    ' "user1" and Passwd "pw", and "-u user1:" takes the password from
                    ' ISKAM_HESLO, which is how Prihlas passes it to a restarted process.
                    If Not autoLogin = "" AndAlso autoLogin.Contains(":") Then
                        Dim uzivatel, heslo As String
                        ' Splits at the first colon, so the password part may itself contain
                        ' colons.
                        uzivatel = autoLogin.Substring(0, autoLogin.IndexOf(":"c))
                        heslo = autoLogin.Substring(autoLogin.IndexOf(":"c) + 1)
                        If heslo = "" Then heslo = Environment.GetEnvironmentVariable("ISKAM_HESLO")
                        ' Once read, the variable is removed from this process's environment.
                        Environment.SetEnvironmentVariable("ISKAM_HESLO", Nothing)
                        Login = uzivatel
                        Passwd = heslo
                        ' The command may still be disabled, for example before initialization
                        ' finishes or while RestartRequired has no value; the login is then
                        ' deferred until CanExecuteChanged reports it can run.
                        If ComPrihlas.CanExecute(Nothing) Then
                            mAutoLogin = True
                            ComPrihlas.Execute(Nothing)
                        Else
                            AddHandler ComPrihlas.CanExecuteChanged, AddressOf PrihlasExecuteChanged
                            ' The direct call covers a state change that happened between the
                            ' CanExecute check above and subscribing to the event.
                            PrihlasExecuteChanged(Nothing, Nothing)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Polls every 100 ms on the calling thread and gives up silently after 20 seconds, so callers
    ''' continue even if initialization never completes.
    ''' </summary>
    Private Sub CekejNaDokonceniInicializace()
        Try
            Dim pocatecniCas As DateTime = Now
            Do Until InicializaceDokoncena
                System.Threading.Thread.Sleep(100) 'Ceka na provedeni a vzdy po dobu 0,1 s
                If Now.Subtract(pocatecniCas).TotalSeconds > 20 Then Exit Do 'Nechat to cekat maximalne 20 sek.
            Loop
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A one-shot handler: it detaches itself before executing, so the deferred automatic login
    ''' runs only once.
    ''' </summary>
    Private Sub PrihlasExecuteChanged(sender As Object, e As System.EventArgs)
        If ComPrihlas.CanExecute(Nothing) Then
            RemoveHandler ComPrihlas.CanExecuteChanged, AddressOf PrihlasExecuteChanged
            mAutoLogin = True
            ComPrihlas.Execute(Nothing)
        End If
    End Sub

    Private Sub Zpet(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        If Not SelectedChildWindow Is Nothing Then SelectedChildWindow.HistorieOkna.PrejdiZpet()
    End Sub
    Private Sub OnCanZpet(target As Object, args As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Requires a selected window with a non-null history that can go back.
        args.CanExecute = (Not SelectedChildWindow Is Nothing AndAlso Not SelectedChildWindow.HistorieOkna Is Nothing AndAlso SelectedChildWindow.HistorieOkna.MuzuZpet)
    End Sub

    Private Sub Vpred(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        If Not SelectedChildWindow Is Nothing Then SelectedChildWindow.HistorieOkna.PrejdiVpred()
    End Sub
    Private Sub OnCanVpred(target As Object, args As System.Windows.Input.CanExecuteRoutedEventArgs)
        args.CanExecute = (Not SelectedChildWindow Is Nothing AndAlso SelectedChildWindow.HistorieOkna.MuzuVpred)
    End Sub

    Public ReadOnly Property JadroISKAM As clsJadroISKAM
        Get
            Return mJadroISKAM
        End Get
    End Property

    Public ReadOnly Property JePrihlasenUzivatel As Boolean
        Get
            Return Not JadroISKAM.PrihlasenyUzivatel Is Nothing
        End Get
    End Property

    Public ReadOnly Property ZobrazitPF As Boolean
        Get
            ' True only while a user is logged in and only up to a fixed cutoff date; it is
            ' re-raised whenever PrihlasenyUzivatel changes.
            Return JePrihlasenUzivatel AndAlso Today <= #1/6/2014#
        End Get
    End Property

    Public ReadOnly Property JsemOnline As Boolean
        Get
            Return Not clsCommonSignaler.GetSignaler.Offline
        End Get
    End Property

    Public ReadOnly Property InicializaceDokoncena As Boolean
        Get
            Return JadroISKAM.InicializaceDokoncena
        End Get
    End Property

    Public Property Login As String
        Get
            If mLogin Is Nothing Then
                My.User.InitializeWithWindowsUser()
                mLogin = My.User.Name
                If mLogin.Contains("\") Then mLogin = mLogin.Substring(mLogin.IndexOf("\") + 1)
            End If
            Return mLogin
        End Get
        Set(ByVal Value As String)
            Try
                ' A real change clears the failure flag, which re-enables ComPrihlas after a
                ' failed attempt.
                If Not mLogin = Value Then
                    mLogin = Value
                    OnPropertyChanged("Login")
                    If mNeuspesnePrihlaseni Then
                        mNeuspesnePrihlaseni = False
                        OnPropertyChanged("NeuspesnePrihlaseni")
                    End If
                End If
            Catch ex As Exception
                clsLogError.LogError(ex)
            End Try
        End Set
    End Property

    Public Property Passwd As String
        Get
            Return mPasswd
        End Get
        Set(ByVal Value As String)
            Try
                ' Same rule as Login: editing the password clears a previous failed-login state.
                If Not mPasswd = Value Then
                    mPasswd = Value
                    OnPropertyChanged("Passwd")
                    If mNeuspesnePrihlaseni Then
                        mNeuspesnePrihlaseni = False
                        OnPropertyChanged("NeuspesnePrihlaseni")
                    End If
                End If
            Catch ex As Exception
                clsLogError.LogError(ex)
            End Try
        End Set
    End Property

    Public ReadOnly Property StavSpojeni As clsSQLDatabase.ConnectionState
        Get
            Return clsSQLDatabase.SharedConnectionState
        End Get
    End Property

    Public ReadOnly Property TestState As clsSQLDatabase.States
        Get
            Return clsSQLDatabase.States.Closed
        End Get
    End Property

    ''' <summary>
    ''' Seznam child oken zobrazenych na hlavni obrazovce
    ''' </summary>
    Public ReadOnly Property ChildWindows As colChildWindows
        Get
            Return JadroISKAM.ChildWindows
        End Get
    End Property

    ''' <summary>
    ''' Prave zobrazene child okno
    ''' </summary>
    Public Property SelectedChildWindow As clsChildWindow
        Get
            Return JadroISKAM.SelectedChildWindow
        End Get
        Set(value As clsChildWindow)
            JadroISKAM.SelectedChildWindow = value

            ' When the selection is set and no child windows remain, focus goes back to the search
            ' box.
            If JadroISKAM.ChildWindows.Count = 0 Then ComAktivujVyhledavani.Execute(Nothing)
        End Set
    End Property

    Public ReadOnly Property IsUpToDate As Boolean
        Get
            Return mJadroISKAM.IsUpToDate
        End Get
    End Property

    Public ReadOnly Property RestartRequired As Boolean?
        Get
            Return mJadroISKAM.RestartRequired
        End Get
    End Property

    Public Property Noui As Boolean
        Get
            Return mNoui
        End Get
        Set(value As Boolean)
            mNoui = value
            OnPropertyChanged("Noui")
        End Set
    End Property

    Public Property Orders As Boolean
        Get
            Return mOrders
        End Get
        Set(value As Boolean)
            mOrders = value
            OnPropertyChanged("Orders")
        End Set
    End Property

    Public Property Hledat As String
        Get
            If SearchEngine Is Nothing Then Return ""
            Return SearchEngine.CoHledat
        End Get
        Set(value As String)
            Try
                ' Returning here avoids creating the search engine for an unchanged value; because
                ' the getter returns "" while there is no engine, setting "" first never creates
                ' one.
                If Hledat = value Then Return
                ' The engine is created on the first real change and tracked so that its CoHledat
                ' changes surface as Hledat.
                If SearchEngine Is Nothing Then
                    mSearchEngine = New clsSearchEngine
                    SledujPropertyChanged(mSearchEngine, "CoHledat=>Hledat")
                    OnPropertyChanged("SearchEngine")
                End If
                SearchEngine.CoHledat = value

                ' Results open only when the text has more than two non-space characters: "ab c"
                ' becomes "abc" (3 characters) and opens them, while " a b" becomes "ab" (2
                ' characters) and does not.
                OpenSearchResults = (value <> "" AndAlso value.Replace(" ", "").Length > 2)
            Catch ex As Exception
                clsLogError.LogError(ex)
            End Try
        End Set
    End Property

    Public ReadOnly Property SearchEngine As clsSearchEngine
        Get
            Return mSearchEngine
        End Get
    End Property

    Public Property OpenSearchResults As Boolean
        Get
            Return mOpenSearchResults
        End Get
        Set(value As Boolean)
            If OpenSearchResults = value Then Return
            mOpenSearchResults = value
            OnPropertyChanged("OpenSearchResults")
        End Set
    End Property

    Public ReadOnly Property ComPrihlas As System.Windows.Input.ICommand
        Get
            ' A Static local in an instance property is created once per model, so every caller
            ' gets the same command. The listed names are the properties whose changes re-evaluate
            ' it. RestartRequired.HasValue holds the login until the core knows whether a restart
            ' is needed.
            Static prihlasCommand As New clsGenericCommand(Function() Not JePrihlasenUzivatel AndAlso InicializaceDokoncena AndAlso Not Login = "" AndAlso Not Passwd = "" AndAlso RestartRequired.HasValue AndAlso IsUpToDate AndAlso Not NeuspesnePrihlaseni,
                                                            AddressOf Prihlas,
                                                            Me,
                                                            "Login",
                                                            "Passwd",
                                                            "JePrihlasenUzivatel",
                                                            "IsUpToDate",
                                                            "RestartRequired",
                                                            "NeuspesnePrihlaseni",
                                                            "InicializaceDokoncena")
            Return prihlasCommand
        End Get
    End Property

    Public ReadOnly Property NeuspesnePrihlaseni As Boolean
        Get
            Return mNeuspesnePrihlaseni
        End Get
    End Property

    Private Sub Prihlas()
        Dim uzivatel As String = Login
        Dim heslo As String = Passwd

        ' RestartRequired is a Boolean?, and a Nothing value makes this condition false. When a
        ' restart is needed for a manual interactive login, a new process is started with "-u
        ' user:" and the password in ISKAM_HESLO, then End stops this process.
        If RestartRequired And Not mAutoLogin And Not Noui Then
            Dim FileName As String = mJadroISKAM.AplikacniSlozka & "\iskam.exe"
            Dim Params As String = "-u " & uzivatel & ":"
            If JadroISKAM.TestMode Then Params += " -test"

            clsLogZabezpeceni.NovyZaznam("AUTORESTART", uzivatel & If(JadroISKAM.TestMode, "Test", ""), Nothing)

            ' With UseShellExecute False the start info's EnvironmentVariables is used, which lets
            ' the password reach the child without appearing on its command line.
            Dim Start As New ProcessStartInfo(FileName, Params) With {.UseShellExecute = False}
            Start.EnvironmentVariables("ISKAM_HESLO") = heslo
            Process.Start(Start)
            End
        End If


        ' In the Noui and Orders modes the user is verified without a password.
        JadroISKAM.SetPrihlasenyUzivatel(clsOvereniUzivatele.OverUzivateleProtiDB(Login, IIf(Noui OrElse Orders, Nothing, heslo)))

        ' Success is read from the global params' logged-in user ID rather than from a return
        ' value here.
        If clsGlobalParams.GetParams.IDPrihlasenehoUzivatele Is Nothing Then
            mNeuspesnePrihlaseni = True
            OnPropertyChanged("NeuspesnePrihlaseni")
        Else
            ' Stores how to log the same user in again on a restart. For example, login
            ' "accountview" gives "-accountview", which the constructor matches case-insensitively
            ' against "-AccountView".
            If Noui Then
                clsJadroISKAM.GetJadro.ParametrProPrihlaseniUzivatele = "-noui"
            ElseIf Orders Then
                clsJadroISKAM.GetJadro.ParametrProPrihlaseniUzivatele = "-" & uzivatel
            Else
                clsJadroISKAM.GetJadro.ParametrProPrihlaseniUzivatele = "-u " & uzivatel & ":"
                clsJadroISKAM.GetJadro.HesloProPrihlaseniUzivatele = heslo
            End If
        End If
    End Sub

    Public ReadOnly Property ComZavrit As System.Windows.Input.ICommand
        Get
            Dim Jadro As clsJadroISKAM = JadroISKAM
            ' Each Get builds a new command around the core captured at that moment.
            Return New clsGenericCommand(Sub() Jadro.OnExitApplication())
        End Get
    End Property

    Public ReadOnly Property ComHledej As System.Windows.Input.ICommand
        Get
            ' Enabled only while the search text is non-empty, and re-evaluated whenever Hledat
            ' changes.
            Return New clsGenericCommand(Function() Not Hledat = "",
                                         AddressOf Hledej,
                                         Me, "Hledat")
        End Get
    End Property
    Private Sub Hledej()
        Dim modalni As Boolean = False
        Dim url As clsISKAMURL
        ' A leading space marks an address copied from the browser search. In " Dialog#ID=5#edit",
        ' the first segment is the dialog, "ID=5" becomes a value and "edit" opens the window
        ' modally.
        If Hledat.StartsWith(" ") Then
            If Hledat.Contains("#") Then
                'Kopie ze hledani pomoci prohlizece, qi.aspx => FastNavigation: QuickInfoClick
                Dim adresove_radky As String() = Hledat.TrimStart(" "c).Split("#"c)
                url = clsISKAMURL.AddURL("", adresove_radky(0))
                For Each adresni_radek As String In adresove_radky
                    ' Skips by value, so any later segment equal to the first one is skipped too.
                    If adresni_radek = adresove_radky(0) Then Continue For
                    If adresni_radek.Contains("=") Then
                        ' Only the text between the first and second "=" is kept as the value:
                        ' "a=b=c" adds a = b.
                        url.AddValue(adresni_radek.Split("="c)(0), adresni_radek.Split("="c)(1))
                    Else
                        If adresni_radek.ToLower = "edit" Then modalni = True
                    End If
                Next
            Else
                'Kopie ze hledani pomoci prohlizece, qi.aspx => FastNavigation: SearchClick
                url = clsISKAMURL.AddURL("", Hledat.TrimStart(" "c))
            End If
        ElseIf Hledat.StartsWith("<clsISKAMURL>") And Hledat.EndsWith("</clsISKAMURL>") Then
            ' Text wrapped in clsISKAMURL tags is a serialized URL; if deserialization fails, url
            ' is Nothing and that is what ZobrazOkno receives.
            Try
                url = clsISKAMURL.DeserializeXML(Hledat)
                modalni = False
            Catch ex As Exception
                clsLogError.LogError(ex)
                url = Nothing
            End Try
            ' After an XML URL the box is cleared, which also sets OpenSearchResults to False.
            Hledat = ""
        Else
            ' Plain text becomes a "Hledej" URL with value "Co", which the first branch of
            ' mSignaler_DejURLInfo turns into a search window.
            url = clsISKAMURL.AddURL("", "Hledej")
            url.AddValue("Co", Hledat)
        End If

        JadroISKAM.ZobrazOkno(url, modalni)
    End Sub

    Public Property VyhledavaniFocused As Boolean
        Get
            Return mVyhledavaniFocused
        End Get
        Set(value As Boolean)
            mVyhledavaniFocused = value
            OnPropertyChanged("VyhledavaniFocused")
        End Set
    End Property

    Public ReadOnly Property ComAktivujVyhledavani As System.Windows.Input.ICommand
        Get
            Return New clsGenericCommand(Sub()
                                             VyhledavaniFocused = False 'Aby se po closeChildWin OnPropertyChanged zmenilo na True a program se napojil
                                             VyhledavaniFocused = True
                                         End Sub)
        End Get
    End Property

    Public ReadOnly Property ComZavriAktualniZalozku As System.Windows.Input.ICommand
        Get
            ' Closes through the window's own close command, and does nothing when no window is
            ' selected.
            Return New clsGenericCommand(Sub() If Not SelectedChildWindow Is Nothing Then SelectedChildWindow.Closecom.Execute(Nothing))
        End Get
    End Property

    Public ReadOnly Property ComVymazVyhledavani As System.Windows.Input.ICommand
        Get
            Return New clsGenericCommand(Sub() Hledat = "")
        End Get
    End Property

    Public ReadOnly Property ComDalsiHighLighted As System.Windows.Input.ICommand
        Get
            Return New clsGenericCommand(Sub() If Not SearchEngine Is Nothing Then SearchEngine.DalsiHighLightedResult())
        End Get
    End Property

    Public ReadOnly Property ComPredchoziHighLighted As System.Windows.Input.ICommand
        Get
            Return New clsGenericCommand(Sub() If Not SearchEngine Is Nothing Then SearchEngine.PredchoziHighLightedResult())
        End Get
    End Property

    Public ReadOnly Property ComZavolejCommandNaHighLighted As System.Windows.Input.ICommand
        Get
            ' When nothing is highlighted, this falls back to a full search; with no search engine
            ' yet, it does nothing.
            Return New clsGenericCommand(Sub()
                                             If SearchEngine Is Nothing Then Exit Sub
                                             If SearchEngine.HighLightedResult Is Nothing Then
                                                 ComHledej.Execute(Nothing)
                                             Else
                                                 SearchEngine.ZavolejCommandNaHighLighted()
                                             End If
                                         End Sub)
        End Get
    End Property

    ''' <summary>
    ''' Hlavní menu (tlačítko Menu), naplněné po přihlášení: přehledy každého instalovaného modulu
    ''' (clsModul.Prehledy) pod jeho podmenu (clsModul.StylPodmenu), každý jednou i tam, kde má podmenu víc modulů; přehled bez oprávnění PridatDoPodmenu vynechá.
    ''' </summary>
    Public ReadOnly Property HlavniMenu As clsHlavniMenu
        Get
            Return mHlavniMenu
        End Get
    End Property

    ''' <summary>
    ''' The menu is built completely before it is assigned, so the bound view sees only one change.
    ''' </summary>
    Private Sub NaplnHlavniMenu()
        Dim Menu As New clsHlavniMenu(False)
        Try
            ' Grouping by StylPodmenu and keeping g.First means only the first installed module of
            ' each submenu style contributes its Prehledy; other modules with the same style add
            ' nothing.
            For Each Modul As clsModul In colModuly.DejInstalovaneModuly().GroupBy(Function(m) m.StylPodmenu).Select(Function(g) g.First)
                For Each Prehled As clsPrehled In Modul.Prehledy
                    ' Each entry opens a "Prehledy"/"Prehled" URL carrying the overview ID, which
                    ' mSignaler_DejURLInfo resolves to a window.
                    Menu.PridatDoPodmenu(Modul.StylPodmenu, 163, clsISKAMURL.AddURL("Prehledy", "Prehled").AddValue("ID", Prehled.ID))
                Next
            Next
        Catch ex As Exception
            ' On an exception the partly filled menu is still published below.
            clsLogError.LogError(ex)
        End Try
        mHlavniMenu = Menu
        OnPropertyChanged("HlavniMenu")
    End Sub

    Public ReadOnly Property ComPrintScreen As System.Windows.Input.ICommand
        Get
            Return New clsGenericCommand(Sub() clsJadroISKAM.GetJadro.UdelejScreenShot())
        End Get
    End Property

    ''' <summary>
    ''' Answers a URL info request. Each Nastavit flag says which output the caller wants filled,
    ''' and URLs of other kinds leave the arguments untouched.
    ''' </summary>
    Private Sub mSignaler_DejURLInfo(sender As Object, e As URLInfoEventArgs) Handles mSignaler.DejURLInfo
        ' Any request for a child window closes the search results popup.
        If e.NastavitChildWindow Then OpenSearchResults = False
        If e.Co.ModulName = "" And e.Co.DialogName = "Hledej" Then
            If e.NastavitOpravneni Then e.Opravneni = True
            If e.NastavitPopis Then e.Popis = e.Co.Values.Item("Co")
            If e.NastavitToolTip Then e.ToolTip = GRS(3671)
            If e.NastavitModulISKAMu Then e.ModulISKAMu = clsPodmenu.StylyPodmenu.Zadne
            ' The icon is parsed from path markup on each request.
            If e.NastavitIcon Then e.Icon = Geometry.Parse("F1 M 365.991,30.9592C 366.251,29.8875 366.375,28.9768 367.483,28.0574C 368.864,26.9119 370.126,26.8347 371.474,26.9436C 371.698,26.989 371.859,27.2405 371.784,27.5154C 371.71,27.7908 371.557,27.8435 371.333,27.8098C 370.233,27.7209 368.87,27.9241 368.037,28.6472C 367.357,29.2366 367.071,30.2107 366.859,31.0847C 366.778,31.283 366.749,31.4519 366.34,31.4167C 365.932,31.3811 365.947,31.1707 365.991,30.9592 Z M 370.198,25.0491C 373.565,25.0491 376.296,27.7791 376.296,31.1462C 376.296,32.8875 375.565,34.4587 374.396,35.5696L 379.134,42.2429C 379.255,42.4133 379.215,42.6492 379.045,42.7698L 377.804,43.6511C 377.633,43.7722 377.397,43.7322 377.276,43.5623L 372.477,36.8035C 371.772,37.0867 371.004,37.2429 370.198,37.2429C 366.831,37.2429 364.102,34.5134 364.102,31.1462C 364.102,27.7791 366.831,25.0491 370.198,25.0491 Z M 365.358,31.1462C 365.358,33.8191 367.525,35.9861 370.198,35.9861C 372.872,35.9861 375.038,33.8191 375.038,31.1462C 375.038,28.4734 372.872,26.3064 370.198,26.3064C 367.525,26.3064 365.358,28.4734 365.358,31.1462 Z")
            If e.NastavitChildWindow Then
                Dim _co As String = e.Co.Values.Item("Co")
                Dim tmpVC As New Hledej
                ' Each request creates a new search view and model; the search runs at once
                ' whenever its command allows it.
                Dim tmpVM As New HledejModel With {.Hledat = _co}
                tmpVC.DataContext = tmpVM
                e.ChildWindow = New clsChildWindow(tmpVC)
                If tmpVM.ComHledej.CanExecute(Nothing) Then tmpVM.ComHledej.Execute(Nothing)
            End If
        ElseIf e.Co.ModulName = "Prehledy" AndAlso (e.Co.DialogName = "Prehled" OrElse e.Co.DialogName = "EditorPrehledu") Then
            ' Přehled ID (hlavní menu, ZobrazDetailPrehleduCommand, DejURLPrehledu) a jeho editor (clsPrehled.EditCommand)
            Dim Editor As Boolean = e.Co.DialogName = "EditorPrehledu"
            ' The ID is converted to Short; an unknown ID returns with nothing filled.
            Dim Prehled As clsPrehled = TableBasedCollection(Of clsPrehled, Short).GetItem(CShort(e.Co("ID")))
            If Prehled Is Nothing Then Return
            If e.NastavitOpravneni Then e.Opravneni = If(Editor, clsOpravneni.Prehledy.EditorPrehledu, clsOpravneni.Prehledy.ZobrazitPrehledy)
            If e.NastavitPopis Then e.Popis = Prehled.Nazev
            If e.NastavitToolTip Then e.ToolTip = If(Editor, "Editor přehledu", "Přehled")
            If e.NastavitModulISKAMu Then e.ModulISKAMu = Prehled.ModulISKAMu
            If e.NastavitIcon Then e.Icon = Prehled.IkonaPrvku
            If e.NastavitChildWindow Then
                If Editor Then
                    Dim View As New EditorPrehledu With {.DataContext = New clsViewModelBase}
                    View.Obsah.DataContext = Prehled
                    e.ChildWindow = New clsChildWindow(View)
                Else
                    ' Hodnoty parametrů z adresy (vedle ID) se nastaví a přehled se hned vyhodnotí, bez nich podle AutomatickyNacitat.
                    Dim Vysledek As clsPrehledVysledek = If(e.Co.Values.Count > 1, New clsPrehledVysledek(Prehled, e.Co.Values), New clsPrehledVysledek(Prehled))
                    e.ChildWindow = New clsChildWindow(New ZobrazeniPrehledu With {.DataContext = Vysledek})
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The process ends immediately when the core raises ExitApplication.
    ''' </summary>
    Private Sub mJadroISKAM_ExitApplication() Handles mJadroISKAM.ExitApplication
        End
    End Sub

    Private Sub mJadroISKAM_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles mJadroISKAM.PropertyChanged
        Select Case e.PropertyName
            ' After a login the menu is filled, and focus moves to the search box after a 100 ms
            ' delay on a logged background thread.
            Case "PrihlasenyUzivatel"
                OnPropertyChanged("ZobrazitPF")
                If Not mJadroISKAM.PrihlasenyUzivatel Is Nothing Then
                    NaplnHlavniMenu()
                    clsLogError.RunAsLoggedThread(Sub()
                                                      System.Threading.Thread.Sleep(100)
                                                      VyhledavaniFocused = True
                                                  End Sub)
                End If
            Case "RestartRequired"
                ' Without a UI nobody can confirm a restart, so the core restarts under the same
                ' user; interactive restarts happen in Prihlas.
                If Noui Then
                    mJadroISKAM.RestartujISKAMPodStejnymUzivatelem()
                End If
        End Select
    End Sub

End Class
