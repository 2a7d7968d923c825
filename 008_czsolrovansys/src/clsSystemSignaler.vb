' Acts as the single application-wide hub that turns reader input (cards, identity documents,
' barcodes) and internal notifications into events for UI controls, dialogs, modules and the core.
' Readers are attached through the Nastav methods, which subscribe private handlers. Those
' handlers look up the card or client and re-raise the result on the core's dispatcher. Card,
' barcode, unknown-card and document events are raised repeatedly with a rising Level, from
' control up to core, until some subscriber sets Handled. The other events are one-shot
' notifications or extension points: subscribers fill in the argument object, and the raising code
' can then read it back.
Imports cz.solrovan.common
Imports System.Windows.Input

Public Class clsSystemSignaler

    ''' <summary>
    ''' Set once the overview modules have finished loading and never reset, so PrehledyLoaded stays
    ''' True from then on.
    ''' </summary>
    Private mPrehledyLoaded As Boolean = False

    ''' <summary>
    ''' Private so that the only instance is the one returned by GetSignaler.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Returns the one shared instance, created on the first call through a Static local; Visual
    ''' Basic guards Static local initialization with a lock, so concurrent first calls still
    ''' receive the same object.
    ''' </summary>
    Public Shared Function GetSignaler() As clsSystemSignaler
        Static mSystemSignaler As New clsSystemSignaler

        Return mSystemSignaler
    End Function

    Public Event ModulPrehledyLoaded(ByVal sender As Object, ByVal e As EventArgs)
    'Provádí se až po načtení všech modulů. Všechny přehledy jsou načteny, a nese tudíž informaci o ...
    Public Sub OnModulPrehledyLoaded(ByVal sender As Object)
        ' The flag is set before raising so that handlers, and anything they call, already see
        ' PrehledyLoaded as True.
        mPrehledyLoaded = True
        RaiseEvent ModulPrehledyLoaded(sender, New EventArgs)
    End Sub
    ''' <summary>
    ''' Lets code that subscribes after the load notification has fired check whether it already
    ''' happened.
    ''' </summary>
    Public ReadOnly Property PrehledyLoaded() As Boolean
        Get
            Return mPrehledyLoaded
        End Get
    End Property

    ''' <summary>
    ''' Stores the reader on the core and subscribes to its card event; each call adds another
    ''' subscription, so passing the same reader twice delivers every card twice.
    ''' </summary>
    Public Sub NastavCtecku(ByVal Ctecka As clsCtecka)
        clsJadroISKAM.GetJadro.Ctecka = Ctecka

        'Set to listen on this frame
        AddHandler Ctecka.NactenaKarta, AddressOf clsCtecka_NactenaKarta
    End Sub

    ''' <summary>
    ''' Only subscribes; unlike the card reader, the document reader is not stored on the core.
    ''' </summary>
    Public Sub NastavCteckuDokladu(ByVal Ctecka As clsCteckaDokladu)
        AddHandler Ctecka.NactenyDoklad, AddressOf clsCteckaDokladu_NactenyDoklad
    End Sub

    ''' <summary>
    ''' Read codes are passed on unchanged through GenerujUdalostProNactenCarovyKod, the same path
    ''' programmatic codes take.
    ''' </summary>
    Public Sub NastavCteckuCarovychKodu(ByVal CteckaCarKodu As clsCteckaCarKodu)
        AddHandler CteckaCarKodu.NactenyKod, AddressOf clsCteckaCarKodu_NactenKod
    End Sub

    ''' <summary>
    ''' Public so a card can be announced without a physical read; the raise is queued with
    ''' BeginInvoke, so this returns before any subscriber runs.
    ''' </summary>
    Public Sub GenerujUdalostProNactenouKartu(ByVal Karta As clsKarta)
        Dim lNactenaKartaEventArgs As New NactenaKartaEventArgs
        lNactenaKartaEventArgs.Karta = Karta

        clsJadroISKAM.GetJadro.Dispatcher.BeginInvoke(
            Sub()
                ' Level starts at OvladaciPrvek_1 (0) and the loop stops after Jadro_4 (3), so an
                ' unhandled event is raised four times, with Level 0, 1, 2 and 3, and ends with
                ' Level 4. Subscribers check e.Level to know whether it is their turn; if a dialog
                ' sets Handled at Level 1, the event was raised only twice and modules and core
                ' never see it.
                While Not lNactenaKartaEventArgs.Handled AndAlso lNactenaKartaEventArgs.Level <= 3
                    RaiseEvent NactenaKarta(Me, lNactenaKartaEventArgs)
                    lNactenaKartaEventArgs.Level += 1
                End While
            End Sub)
    End Sub

    ''' <summary>
    ''' Same tiered, asynchronous delivery as for cards, but carries the raw scanned string without
    ''' any lookup.
    ''' </summary>
    Public Sub GenerujUdalostProNactenCarovyKod(ByVal Kod As String)
        Dim lNactenyKodEventArgs As New NactenCarovyKodEventArgs
        lNactenyKodEventArgs.Kod = Kod

        clsJadroISKAM.GetJadro.Dispatcher.BeginInvoke(
            Sub()
                While Not lNactenyKodEventArgs.Handled AndAlso lNactenyKodEventArgs.Level <= 3
                    RaiseEvent NactenyCarovyKod(Me, lNactenyKodEventArgs)
                    lNactenyKodEventArgs.Level += 1
                End While
            End Sub)
    End Sub

    ''' <summary>
    ''' Used when a chip number matches no known card; subscribers get only the chip number and a
    ''' Nothing sender.
    ''' </summary>
    Public Sub GenerujUdalostPreNactenouNeznamouKartu(ByVal CisloCipu As String)
        Dim lNeznamaKartaEventArgs As New NeznamaKartaEventArgs
        lNeznamaKartaEventArgs.CisloCipu = CisloCipu

        ' Logging errors are swallowed so that a failing log cannot stop the unknown-card event
        ' from being dispatched.
        Try
            clsLogError.LogError(New ArgumentException("Neznámá karta " & CisloCipu))
        Catch ex As Exception
        End Try

        ' Tiered delivery as for known cards: raised for Level 0 to 3 until a subscriber sets
        ' Handled.
        clsJadroISKAM.GetJadro.Dispatcher.BeginInvoke(
           Sub()
               While Not lNeznamaKartaEventArgs.Handled AndAlso lNeznamaKartaEventArgs.Level <= 3
                   RaiseEvent NeznamaKarta(Nothing, lNeznamaKartaEventArgs)
                   lNeznamaKartaEventArgs.Level += 1
               End While
           End Sub)
    End Sub

    ''' <summary>
    ''' Runs on whatever thread the reader raises its event on; the Generuj methods move the actual
    ''' notification onto the dispatcher.
    ''' </summary>
    Private Sub clsCtecka_NactenaKarta(ByVal sender As Object, ByVal e As clsCtecka.NactenaKartaEventArgs)

        ' While the offline dialog is open the card is not resolved. The chip number goes out once
        ' through NactenaKartaLOC, with no levels and no dispatcher marshalling.
        If clsJadroISKAM.GetJadro.JeOtevrenOfflineDialog = False Then
            ' An unregistered chip yields Nothing and is routed to the unknown-card event instead
            ' of NactenaKarta.
            Dim NactenaKarta As clsKarta = colKarty.DejKartuDleCislaCipu(e.CisloCipu)

            If NactenaKarta Is Nothing Then
                GenerujUdalostPreNactenouNeznamouKartu(e.CisloCipu)
            Else
                GenerujUdalostProNactenouKartu(NactenaKarta)
            End If
        Else
            'online konzole
            RaiseEvent NactenaKartaLOC(Me, New NactenaKartaLOCEventArgs With {.CisloCipu = e.CisloCipu})

        End If

    End Sub

    ''' <summary>
    ''' Resolves the read document to a client and broadcasts it with the same tiered Level scheme
    ''' used for cards.
    ''' </summary>
    Private Sub clsCteckaDokladu_NactenyDoklad(ByVal Doklad As clsCteckaDokladu.OPStructure)
        Dim lNactenyDoklad As New NactenyDokladEventArgs
        lNactenyDoklad.Doklad = Doklad
        ' The client is looked up from the document's RC and CisloDokladu. When no match is found,
        ' Klient stays Nothing and subscribers still receive the document data.
        Dim IDKlienta As Integer? = SystemDB.NactiIDKlientaDleRCneboOP(Doklad.RC, Doklad.CisloDokladu)
        If IDKlienta.HasValue Then lNactenyDoklad.Klient = TableBasedCollection(Of clsKlient, Integer).GetItem(IDKlienta.Value)
        lNactenyDoklad.Level = NactenyDokladEventArgs.Levels.OvladaciPrvek_1
        ' Invoke, unlike the BeginInvoke used for cards and codes, waits until all levels have
        ' been raised, so the reader's event handler is blocked until subscribers finish.
        clsJadroISKAM.GetJadro.Dispatcher.Invoke(
           Sub()
               While Not lNactenyDoklad.Handled AndAlso lNactenyDoklad.Level <= 3
                   RaiseEvent NactenyDoklad(Me, lNactenyDoklad)
                   lNactenyDoklad.Level += 1
               End While
           End Sub)
    End Sub

    ''' <summary>
    ''' Forwards to the public method so scanner reads and programmatic codes follow one path.
    ''' </summary>
    Private Sub clsCteckaCarKodu_NactenKod(ByVal sender As Object, ByVal e As clsCteckaCarKodu.NactenyKodEventArgs)
        GenerujUdalostProNactenCarovyKod(e.Kod)

    End Sub
#Region "Events"

    ''' <summary>
    ''' Karta can only be set inside this assembly, so outside subscribers can read the card but not
    ''' replace it; Handled and Level stay writable for the tiered dispatch.
    ''' </summary>
    Public Class NactenaKartaEventArgs

        Private mKarta As clsKarta

        Public Property Karta() As clsKarta
            Get
                Return mKarta
            End Get
            Friend Set(ByVal value As clsKarta)
                mKarta = value
            End Set
        End Property

        ''' <summary>
        ''' Order matters: the raising loops compare Level numerically with 3, so values 0 to 3 fix
        ''' the sequence control, dialog, modules, core.
        ''' </summary>
        Public Enum Levels
            OvladaciPrvek_1
            Dialog_2
            Moduly_3
            Jadro_4
        End Enum

        ''' <summary>
        ''' Any handler setting this stops the loop before the next level; other handlers at the
        ''' same level still run, because the flag is only checked between raises.
        ''' </summary>
        Public Property Handled As Boolean = False
        Public Property Level As Levels = Levels.OvladaciPrvek_1
    End Class

    Public Class NactenCarovyKodEventArgs

        Private mKod As String

        Public Property Kod() As String
            Get
                Return mKod
            End Get
            Set(ByVal value As String)
                mKod = value
            End Set
        End Property

        Public Enum Levels
            OvladaciPrvek_1
            Dialog_2
            Moduly_3
            Jadro_4
        End Enum

        Public Property Handled As Boolean = False
        Public Property Level As Levels = Levels.OvladaciPrvek_1
    End Class


    ''' <summary>
    ''' Raised only from the dispatcher callback, once per Level until handled.
    ''' </summary>
    Public Delegate Sub NactenaKartaEventHandler(ByVal sender As Object, ByVal e As NactenaKartaEventArgs)
    Public Event NactenaKarta As NactenaKartaEventHandler


    ''' <summary>
    ''' Carries only the chip number because no card lookup is done while the offline dialog is
    ''' open.
    ''' </summary>
    Public Class NactenaKartaLOCEventArgs

        Private mCisloCipu As String

        Public Property CisloCipu() As String
            Get
                Return mCisloCipu
            End Get
            Friend Set(ByVal value As String)
                mCisloCipu = value
            End Set
        End Property

    End Class

    Public Delegate Sub NactenaKartaLOCEventHandler(ByVal sender As Object, ByVal e As NactenaKartaLOCEventArgs)
    Public Event NactenaKartaLOC As NactenaKartaLOCEventHandler

    ''' <summary>
    ''' Carries the chip number rather than a card because no card exists for it.
    ''' </summary>
    Public Class NeznamaKartaEventArgs

        Private mCisloCipu As String

        Public Property CisloCipu() As String
            Get
                Return mCisloCipu
            End Get
            Friend Set(ByVal value As String)
                mCisloCipu = value
            End Set
        End Property

        Public Enum Levels
            OvladaciPrvek_1
            Dialog_2
            Moduly_3
            Jadro_4
        End Enum

        Public Property Handled As Boolean = False
        Public Property Level As Levels = Levels.OvladaciPrvek_1
    End Class

    Public Delegate Sub NeznamaKartaEventHandler(ByVal sender As Object, ByVal e As NeznamaKartaEventArgs)
    Public Event NeznamaKarta As NeznamaKartaEventHandler


    ''' <summary>
    ''' Unlike the other tiered argument classes, this one derives from EventArgs. Level has no
    ''' initializer, so the document handler sets it to the first tier before raising.
    ''' </summary>
    Public Class NactenyDokladEventArgs
        Inherits EventArgs

        Public Property Doklad As clsCteckaDokladu.OPStructure

        Public Enum Levels
            OvladaciPrvek_1
            Dialog_2
            Moduly_3
            Jadro_4
        End Enum
        Public Property Handled As Boolean = False
        Public Property Level As Levels
        Public Property Klient As clsKlient
    End Class

    Public Delegate Sub NactenyDokladEventHandler(ByVal sender As Object, ByVal e As NactenyDokladEventArgs)
    Public Event NactenyDoklad As NactenyDokladEventHandler

    Public Event NactenyCarovyKod(ByVal sender As Object, ByVal e As NactenCarovyKodEventArgs)


#Region "ZobrazeniPrehledu"
    '=================================================================================================
    'zobrazení přehledu
    Public Event ZobrazenPrehled(ByVal sender As Object, ByVal e As ZobrazenPrehledEventArgs)
    ''' <summary>
    ''' Wraps the result and the extra commands in a new argument object and raises synchronously on
    ''' the caller's thread.
    ''' </summary>
    Public Sub OnZobrazenPrehled(ByVal sender As Object, ByVal PrehledVysledek As clsPrehledVysledek, ByVal DalsiCommandy As System.Collections.ObjectModel.ObservableCollection(Of cz.solrovan.common.LabelCommand))
        Dim e As New ZobrazenPrehledEventArgs(PrehledVysledek, DalsiCommandy)
        RaiseEvent ZobrazenPrehled(sender, e)
    End Sub

    ''' <summary>
    ''' Keeps the references passed in, so subscribers that add to DalsiCommandy change the caller's
    ''' own collection.
    ''' </summary>
    Public Class ZobrazenPrehledEventArgs

        Inherits EventArgs
        Private mPrehledVysledek As clsPrehledVysledek
        Private mDalsiCommandy As System.Collections.ObjectModel.ObservableCollection(Of cz.solrovan.common.LabelCommand)

        Friend Sub New(ByVal PrehledVysledek As clsPrehledVysledek, ByVal DalsiCommandy As System.Collections.ObjectModel.ObservableCollection(Of cz.solrovan.common.LabelCommand))
            mPrehledVysledek = PrehledVysledek
            mDalsiCommandy = DalsiCommandy
        End Sub

        Public ReadOnly Property PrehledVysledek() As clsPrehledVysledek
            Get
                Return mPrehledVysledek
            End Get
        End Property


        Public ReadOnly Property DalsiCommandy() As System.Collections.ObjectModel.ObservableCollection(Of cz.solrovan.common.LabelCommand)
            Get
                Return mDalsiCommandy
            End Get
        End Property
    End Class

#End Region

#Region "NactenaDataProSQLKolekci"
    '=================================================================================================
    'načtena data 
    Public Event NactenaDataProSQLKolekci(ByVal sender As Object, ByVal e As NactenaDataProSQLKolekciEventArgs)
    ''' <summary>
    ''' Friend, so only code in this assembly can announce loaded data; the caller builds the
    ''' argument object itself and the sender is always Nothing.
    ''' </summary>
    Friend Sub OnNactenaDataProSQLKolekci(ByVal e As NactenaDataProSQLKolekciEventArgs)
        RaiseEvent NactenaDataProSQLKolekci(Nothing, e)
    End Sub

    Public Class NactenaDataProSQLKolekciEventArgs
        Inherits EventArgs

        Private mPrehledVysledek As clsPrehledVysledek
        Private mDataTable As DataTable

        Friend Sub New(ByVal PrehledVysledek As clsPrehledVysledek, ByVal MyDataTable As DataTable)
            mPrehledVysledek = PrehledVysledek
            mDataTable = MyDataTable
        End Sub

        Public ReadOnly Property PrehledVysledek() As clsPrehledVysledek
            Get
                Return mPrehledVysledek
            End Get
        End Property

        Public ReadOnly Property Table() As DataTable
            Get
                Return mDataTable
            End Get
        End Property
    End Class

#End Region

#Region " Body Za Dojezdnost"
    'EVENT, ktery urcioUrci kolik body jsou za dojezdnost
    Public Event BodyZaDojezdnost(ByVal sender As Object, ByVal e As BodyZaDojezdnostEventArgs)

    ''' <summary>
    ''' Body starts equal to Minuty, so with no subscriber 45 minutes give 45 points. Subscribers
    ''' may overwrite Body, and with several subscribers the value left by the last one is returned.
    ''' </summary>
    Friend Function DejBodyZaDojezdnost(ByVal Minuty As Integer) As Integer
        Dim ea As BodyZaDojezdnostEventArgs = New BodyZaDojezdnostEventArgs With {.Minuty = Minuty, .Body = Minuty}

        RaiseEvent BodyZaDojezdnost(Nothing, ea)
        Return ea.Body
    End Function

    Public Class BodyZaDojezdnostEventArgs
        Public Property Minuty As Integer
        Public Property Body As Integer
    End Class

#End Region

#Region " Otevreni Dialogu Konto"
    'Udalost rise kdyz se ma otevrit konto s idklount
    Public Event OtevreniDialoguKonto(ByVal sender As Object, ByVal e As OtevreniKontoEventArgs)
    Public Event OtevreniDialoguUbytovani(ByVal sender As Object, ByVal e As OtevreniUbytovaniEventArgs)

    ''' <summary>
    ''' Raised synchronously with a Nothing sender; IDKlienta may be Nothing and is passed through
    ''' unchanged.
    ''' </summary>
    Friend Sub OtevriDialogKonto(ByVal IDKlienta As Integer?)
        Dim ea As OtevreniKontoEventArgs = New OtevreniKontoEventArgs With {.IDKlient = IDKlienta}
        RaiseEvent OtevreniDialoguKonto(Nothing, ea)
    End Sub
    ''' <summary>
    ''' Public counterpart for the accommodation dialog, following the same one-shot, Nothing-sender
    ''' pattern.
    ''' </summary>
    Public Sub OtevriDialogUbytovani(ByVal IDUbyt As Integer?)
        Dim ea As OtevreniUbytovaniEventArgs = New OtevreniUbytovaniEventArgs With {.IDUbytovani = IDUbyt}
        RaiseEvent OtevreniDialoguUbytovani(Nothing, ea)
    End Sub

    Public Class OtevreniKontoEventArgs
        Public Property IDKlient As Integer?
    End Class

    Public Class OtevreniUbytovaniEventArgs
        Public Property IDUbytovani As Integer?


    End Class

#End Region

#Region " Upravit dotaz na splatnost uhrady kauce "
    'Uprava slozky WHERE dodatecna podminka pro dotaz na splatnost uhrady kauce

    Public Class UpravDotazNaSplatnostUhradyKauceEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' Defaults to the SQL Server current-date expression; subscribers may replace it with
        ''' another SQL expression.
        ''' </summary>
        Public Property Dotaz As String = "GetDate()"
    End Class

    'Udalost akceptuje upravu dotazu na kauce, ktereho se ujme script, ktery vraci nahradu kauce jako platbu. Tay tak vi ze je mozno
    'byt kauci, ktera neni preplacena. jinak jakakoliv kauce by tam byla jak je zname.
    Public Event UpravDotazNaSplatnostUhradyKauce(ByVal sender As Object, ByVal e As UpravDotazNaSplatnostUhradyKauceEventArgs)
    ''' <summary>
    ''' The caller supplies the argument object and keeps it after RaiseEvent returns, so
    ''' subscribers change the query by assigning Dotaz.
    ''' </summary>
    Public Sub OnUpravDotazNaSplatnostUhradyKauce(ByVal e As UpravDotazNaSplatnostUhradyKauceEventArgs)
        RaiseEvent UpravDotazNaSplatnostUhradyKauce(Nothing, e)
    End Sub

#End Region

#Region " Upravit dotaz na platby zavolej a pohledavky "

    ''' <summary>
    ''' SQL is a shared StringBuilder that subscribers can append to; Nazvy carries the table names
    ''' for that statement.
    ''' </summary>
    Public Class UpravDotazNaZavolejPlatbyAPohledavkyEventArgs
        Inherits EventArgs
        Public Property SQL As Text.StringBuilder
        Public Property Nazvy As DBBase.NazvyTabulek
    End Class

    Public Event UpravDotazNaZavolejPlatbyAPohledavky(ByVal sender As Object, ByVal e As UpravDotazNaZavolejPlatbyAPohledavkyEventArgs)
    Friend Sub OnUpravDotazNaZavolejPlatbyAPohledavky(ByVal e As UpravDotazNaZavolejPlatbyAPohledavkyEventArgs)
        RaiseEvent UpravDotazNaZavolejPlatbyAPohledavky(Nothing, e)
    End Sub

#End Region

#Region " DalsiCommandyKPozadavkuNaUhradu "

    Public Class DalsiCommandyKPozadavkuNaUhraduEventArgs
        Inherits EventArgs

        Public Property Pozadavek As clsPozadavekNaUhradu
        ''' <summary>
        ''' Created per argument object, so each raise starts with an empty set. Subscribers add
        ''' commands under string keys, and Dictionary.Add throws if two subscribers use the same
        ''' key.
        ''' </summary>
        Public Property Commandy As New Dictionary(Of String, ICommand)

    End Class

    'Udalost, ktera provadi pridani dalsich ICommandu k platbam a pohledavkam, ktere jsou nejake najdene
    'POZOR, tento event nastane jen tehdy, pokud jsou nejake pohledavky, platby, objednavky. Jinak bude vyvolano 
    'toto dalsi menu oznameni pozdeji.
    Public Event DalsiCommandyKPozadavkuNaUhradu(ByVal sender As Object, ByVal e As DalsiCommandyKPozadavkuNaUhraduEventArgs)
    ''' <summary>
    ''' Raised synchronously, so Commandy holds every subscriber's additions as soon as this
    ''' returns.
    ''' </summary>
    Public Sub OnDalsiCommandyKPozadavkuNaUhradu(ByVal sender As Object, ByVal e As DalsiCommandyKPozadavkuNaUhraduEventArgs)
        RaiseEvent DalsiCommandyKPozadavkuNaUhradu(sender, e)
    End Sub

#End Region

#Region " Dalsi Commandy ke kontu klienta "

    Public Class DalsiCommandyKeKontuKlientaEventArgs
        Inherits EventArgs
        Public Property Klient As clsKlient
        ''' <summary>
        ''' Same keyed-dictionary contract as for payment requests: new per instance, empty at
        ''' start, duplicate keys rejected by Add.
        ''' </summary>
        Public Property Commandy As New Dictionary(Of String, ICommand)

    End Class
    'Udalost, ktera provadi pridani dalsich ICommandu k uloze 'Konto Klienta' pokud se me zrovna zobrazuje nejake
    'Konto klienta.
    Public Event DalsiCommandyKeKontuKlienta(ByVal sender As Object, ByVal e As DalsiCommandyKeKontuKlientaEventArgs)
    Public Sub OnDalsiCommandyKeKontuKlienta(ByVal sender As Object, ByVal e As DalsiCommandyKeKontuKlientaEventArgs)
        RaiseEvent DalsiCommandyKeKontuKlienta(sender, e)
    End Sub

#End Region

#Region " Otevreni Dialogu Operace Pokladny"
    'Udalost rise kdyz se ma otevrit dialog s ovladaci prvek na operaci pokladny
    Public Event OtevreniDialoguOperacePokladny(ByVal sender As Object, ByVal e As OtevreniOperacePokladnyEventArgs)

    ''' <summary>
    ''' Friend; passes the extra commands collection and the cash state to the dialog subscriber as
    ''' references, with a Nothing sender.
    ''' </summary>
    Friend Sub OtevriDialogOperacePokladny(ByVal ExtraICommandy As ObjectModel.ObservableCollection(Of clsGeneratedICommand), ByVal HotovostPokladny As clsHotovostPokladny)
        Dim ea As OtevreniOperacePokladnyEventArgs = New OtevreniOperacePokladnyEventArgs With {.ExtraICommandy = ExtraICommandy, .HotovostPokladny = HotovostPokladny}
        RaiseEvent OtevreniDialoguOperacePokladny(Nothing, ea)
    End Sub


    Public Class OtevreniOperacePokladnyEventArgs
        Public Property ExtraICommandy As ObjectModel.ObservableCollection(Of clsGeneratedICommand)
        Public Property HotovostPokladny As clsHotovostPokladny
    End Class

#End Region


#Region " DejDopisKObjednavce "

    ''' <summary>
    ''' Dopis and WherePohledavky have no initial value and stay Nothing unless a subscriber assigns
    ''' them.
    ''' </summary>
    Public Class DejDopisKObjednavceEventArgs
        Inherits EventArgs

        Public Property Objednavka As clsObjednavka
        Public Property Sablona As clsDopisSablona
        Public Property Dopis As clsDopis
        Public Property WherePohledavky As String
    End Class

    'Udalost, ktera je vyvolana pri vyzadani dopisu k objednavce.
    Public Event DejDopisKObjednavce(ByVal sender As Object, ByVal e As DejDopisKObjednavceEventArgs)
    ''' <summary>
    ''' Raised synchronously with the caller's sender, so the argument object holds subscriber
    ''' results once this returns.
    ''' </summary>
    Public Sub OnDejDopisKObjednavce(ByVal sender As Object, ByVal e As DejDopisKObjednavceEventArgs)
        RaiseEvent DejDopisKObjednavce(sender, e)
    End Sub

#End Region

#End Region

    'informace ze se zmenil kurz
    Public Event ZmenaKurzuSmenarny(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Carries no rate values, only the fact that the rate changed, passed with an empty EventArgs.
    ''' </summary>
    Public Sub OnZmenaKurzuSmenarny(ByVal sender As Object)
        RaiseEvent ZmenaKurzuSmenarny(sender, New EventArgs)
    End Sub

End Class
