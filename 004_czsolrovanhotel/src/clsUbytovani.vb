' Wraps one row of the Ubytovani table as a bindable stay object: the typed column properties at
' the end read and write the underlying row, and the foreign-key properties resolve IDs through
' shared TableBasedCollection lookups. Most business operations (pricing, billing, check-in,
' checkout, moving, splitting, order membership) build a filter such as "U.ID=" plus the ID, or
' pass the object itself, to HotelDB and leave the work to the database. Saving runs SaveMe, which
' fills the room's block and capacity, then the base save, which is shaped by the overrides
' AlterSaveQuery, SaveQuery and ReadBackQuery. Those overrides share the SQL variable @StartTime
' and the mPrepocitatSluzby flag. Derived properties are refreshed through OnPropertyChanged
' cascades and through handlers on the lazily created child collections.
Option Explicit On

Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.common.clsSQLDatabase
Imports cz.solrovan.common.Roos
Imports cz.solrovan.sys
Imports Parametr = cz.solrovan.sys.clsParametr

Partial Public Class clsUbytovani
    Inherits common.DataRowBasedObject


#Region "Konstanty"
#Disable Warning BC42376 ' XML komentář není platný: Neodpovídající parametr name pro param.

    ''' <summary>
    ''' Tento objekt může být vytvořen pouze kolekcí, ne běžným Newem
    ''' </summary>
    ''' <remarks></remarks>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

#End Region


#Region "Vlastnosti"

    ''' <summary>
    ''' Handler attached in the Sluzby getter; any add, remove or edit in this stay's services is
    ''' passed on to the owning group so that it can refresh itself. A stay without a group has no
    ''' one to notify, so the event is dropped.
    ''' </summary>
    Private Sub Sluzby_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
        ' Předávám dál změnu u služby
        If Skupina IsNot Nothing Then
            Skupina.OnSluzbyChanged()
        End If
    End Sub

#End Region


#Region "Soukromé metody a funkce"

#End Region

#Region "Hlavní metody a funkce pro třídu"

#Region "Konstrukce"
#End Region


#Region "Funkce"

#End Region


#End Region


#Region "Defaultni vlastnosti a přetížené operátory"

#Disable Warning BC42376 ' XML komentář není platný: Neodpovídající parametr name pro param.

    ''' <summary>
    ''' Vrací aktuálně probíjející ubytování zadaného klienta.
    ''' </summary>
    ''' <param name="IDKlienti"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function AktualniUbytovani(IDKlienti As Integer) As clsUbytovani
        ' Selects the client's stays whose period contains today's date (time part removed by the
        ' CAST) and which have not been cancelled. Both Zacatek and Konec are inclusive because of
        ' BETWEEN.
        Dim F = New colUbytovani("IDKlienti=" & NotNull(IDKlienti) & " AND CAST(GetDate() as DATE) BETWEEN Zacatek AND Konec AND Zruseno IS NULL")
        ' A single match is returned as is, with no need to rank.
        If F.Count = 1 Then Return F.ItemAt(0)
        ' With several matches, each stay gets a sort key of a type digit (1 for Ubytovani, 2 for
        ' Rezervace, 3 for any other type) followed by a space and its end day as yyyyMMdd.
        ' Sorting these strings ranks by type first and by the earliest end second, so an active
        ' stay beats a reservation, and of two active stays the one that ends sooner wins.
        ' Konec.Value is safe here because the filter only lets rows with a date range through.
        If F.Count > 1 Then
            Return F.OrderBy(Function(U)
                                 Select Case U.IDkTypyUbytovani
                                     Case TypyUbytovani.Ubytovani
                                         Return "1 " & U.Konec.Value.ToString("yyyyMMdd")
                                     Case TypyUbytovani.Rezervace
                                         Return "2 " & U.Konec.Value.ToString("yyyyMMdd")
                                     Case Else
                                         Return "3 " & U.Konec.Value.ToString("yyyyMMdd")
                                 End Select
                             End Function).First
        End If
        ' No current stay for the client, including a client with no stays at all.
        Return Nothing
    End Function

    ''' <summary>
    ''' Vrací ubytování, které podle termínu předchází tomuto.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <PopisParametru(4834, 1)>
    Public ReadOnly Property PredchoziUbytovani As clsUbytovani
        Get
            ' A previous stay can only be found for a stay that has a client and both dates,
            ' because all three go into the filter below.
            If Klient Is Nothing Then Return Nothing
            If Not Zacatek.HasValue Then Return Nothing
            If Not Konec.HasValue Then Return Nothing

            ' Loads the client's stays that start earlier, or start on the same day but end
            ' earlier; this is the same ordering that the < operator below uses.
            Dim F As New colUbytovani("IDKlienti=" & NotNull(Klient.ID) & " AND (Zacatek<" & NotNullFiltr(Zacatek) & " OR (Zacatek=" & NotNullFiltr(Zacatek) & "AND Konec<" & NotNullFiltr(Konec) & "))")
            Dim R As clsUbytovani = Nothing
            ' Linear search for the maximum by the > operator, which is the latest of the earlier
            ' stays. An empty result leaves R as Nothing.
            For Each U In F
                If R Is Nothing Then
                    R = U
                Else
                    If U > R Then R = U
                End If
            Next

            ' Nothing when the client has no earlier stay.
            Return R
        End Get
    End Property


    ''' <summary>
    ''' Vrací ubytování, které podle termínu následuje po tomto.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <PopisParametru(4835)>
    Public ReadOnly Property NasledujiciUbytovani As clsUbytovani
        Get
            ' Same preconditions as PredchoziUbytovani: a client plus both dates are required for
            ' the filter.
            If Klient Is Nothing Then Return Nothing
            If Not Zacatek.HasValue Then Return Nothing
            If Not Konec.HasValue Then Return Nothing

            ' Mirror of the previous-stay filter: stays that start later, or start on the same day
            ' and end later.
            Dim F As New colUbytovani("IDKlienti=" & NotNull(Klient.ID) & " AND (Zacatek>" & NotNullFiltr(Zacatek) & " OR (Zacatek=" & NotNullFiltr(Zacatek) & "AND Konec>" & NotNullFiltr(Konec) & "))")
            Dim R As clsUbytovani = Nothing
            ' Keeps the minimum by the < operator, which is the earliest of the later stays.
            For Each U In F
                If R Is Nothing Then
                    R = U
                Else
                    If U < R Then R = U
                End If
            Next

            ' Nothing when no later stay exists for the client.
            Return R
        End Get
    End Property

    'Pokud periody nejsou stejné, vrátí men<max - naopak u max.
    ''' <summary>
    ''' Roztřídí ubytování podle termínů dle následujícího schématu:
    ''' - nejstarší termín zač, kon
    ''' - ...
    ''' - nejmladší termín zač, kon
    ''' Vrací True, pokud jsou Zac, Kon umístěné dříve než B.Zac, B.Kon.
    ''' </summary>
    ''' <param name="a"></param>
    ''' <param name="b"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Operator <(a As clsUbytovani, b As clsUbytovani) As Boolean
        ' Orders stays by Zacatek, and by Konec when the starts are equal. For example, a stay
        ' running from day 1 to day 5 is less than one running from day 1 to day 7, and less than
        ' any stay that starts on day 2.
        Return (a.Zacatek < b.Zacatek) OrElse ((a.Zacatek = b.Zacatek) AndAlso (a.Konec < b.Konec))
    End Operator

    ''' <summary>
    ''' Roztřídí ubytování podle termínů dle následujícího schématu:
    ''' - nejmladší termín zač, kon
    ''' - ...
    ''' - nejstarší termín zač, kon
    ''' Vrací True, pokud jsou Zac, Kon umístěné později než B.Zac, B.Kon.
    ''' </summary>
    ''' <param name="a"></param>
    ''' <param name="b"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Operator >(a As clsUbytovani, b As clsUbytovani) As Boolean
        ' Exact mirror of the < operator. The two operators are used in pairs by
        ' PredchoziUbytovani and NasledujiciUbytovani, so changing the ordering in one must be
        ' matched in the other.
        Return (a.Zacatek > b.Zacatek) OrElse ((a.Zacatek = b.Zacatek) AndAlso (a.Konec > b.Konec))
    End Operator

    ''' <summary>
    ''' Cache for UbytovaniPodStejnouObjednavkou. It is filled on the first call and then kept for
    ''' the lifetime of this object, even if the group or order changes later.
    ''' </summary>
    Private mUbytovaniPodStejnouObjednavkou As colUbytovani
    ''' <summary>
    ''' Vrací kolekci ubytování, které budou zrušena spolu se zrušením objednávky.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UbytovaniPodStejnouObjednavkou() As colUbytovani
        ' Computed once only; later calls return the same collection without querying again.
        If mUbytovaniPodStejnouObjednavkou Is Nothing Then
            If Skupina Is Nothing Then
                ' Without a group the stay belongs to no order, so the collection holds only this
                ' stay.
                mUbytovaniPodStejnouObjednavkou = New colUbytovani("ID=" & NotNull(ID))
            Else
                ' Collects every stay in any group of the same order. The Objednavky table is read
                ' from the system catalog named by clsPripojeni.ActualSystemCatalog, so the join
                ' crosses databases.
                mUbytovaniPodStejnouObjednavkou = New colUbytovani("IDSkupiny IS NOT NULL AND IDSkupiny IN (SELECT S.ID FROM Skupiny S INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Objednavky O ON O.ID=S.IDObjednavky WHERE O.ID=" & NotNull(Skupina.Objednavka.ID) & ")")
            End If
        End If
        Return mUbytovaniPodStejnouObjednavkou
    End Function

    ''' <summary>
    ''' Funkce vrátí řetězec, který popisuje co daný objekt je.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' S collects the text and T is the separator. T stays empty when no name was found, so
            ' the room and period are then appended with no leading " | ".
            Dim S As String = "", T = ""
            ' The name comes from the guest, then from the payer, then from the unoccupied-bed
            ' text, in that order of preference.
            If Klient IsNot Nothing Then
                S = Klient.CeleJmeno
                T = " | "
            ElseIf KlientPlatce IsNot Nothing Then
                S = KlientPlatce.CeleJmeno
                T = " | "
            Else
                If IDkTypyUbytovani = TypyUbytovani.NeobsazeneLuzko Then
                    S = GRS(634)
                    T = " | "
                End If
            End If
            ' For example, a guest with a room and both dates gives name | room | start - end,
            ' with dates in the short date format ("d").
            If Pokoj IsNot Nothing Then S &= T & Pokoj.ToString
            If Zacatek IsNot Nothing AndAlso Konec IsNot Nothing Then S &= T & Zacatek.Value.ToString("d") & " - " & Konec.Value.ToString("d")
            ' When no part could be built, a fixed resource text is returned, and the cancelled
            ' suffix below is not added.
            If S = "" Then Return GRS(623)
            ' A user set in UzivatelZrusil marks the stay as cancelled, and a resource text is
            ' appended after " - ".
            If UzivatelZrusil IsNot Nothing Then S &= " - " & GRS(146)
            Return S
        End Get
    End Property

#End Region


#Region "Pristup k hodnotam sloupcu"


    ''' <summary>
    ''' Jedná se o služby, které klient čerpal během celého pobytu.
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents mSluzby As vcolSluzby


    ''' <summary>
    ''' A stay that is not yet saved has no services and returns Nothing. Callers such as
    ''' JsouVyuctovanyNejakeSluzby therefore need a saved stay.
    ''' </summary>
    Public ReadOnly Property Sluzby As vcolSluzby
        Get
            If IsNew Then Return Nothing
            If mSluzby Is Nothing Then
                ' Created on first access and cached. The ListChanged handler is attached only
                ' here, once per instance, so group notification starts only after someone has
                ' read Sluzby.
                mSluzby = New vcolSluzby(Me)
                AddHandler mSluzby.ListChanged, AddressOf Sluzby_ListChanged
            End If
            Return mSluzby
        End Get
    End Property

    ''' <summary>
    ''' Vrací řádky vyúčtování jaké existují pro toto ubytování.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property VyuctovaniUbytovani As vcolVyuctovaniUbytovani
        Get
            ' Static locals in an instance property are kept per instance, so each stay keeps its
            ' own billing collection and hooks the CollectionChanged handler only once.
            If IsNew Then Return Nothing
            Static mVyucUbyt As vcolVyuctovaniUbytovani = Nothing
            If mVyucUbyt Is Nothing Then
                mVyucUbyt = New vcolVyuctovaniUbytovani(Me)
                ' Every change in the billing rows raises the dependent billing properties through
                ' Vyuctovani_CollectionChanged.
                AddHandler mVyucUbyt.CollectionChanged, AddressOf Vyuctovani_CollectionChanged
            End If
            Return mVyucUbyt
        End Get
    End Property

    ''' <summary>
    ''' Vrací vypůjčenky, jejichž stav je nevrácené.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property VypujckyNevracene As vcolVypujcky
        Get
            If IsNew Then Return Nothing
            ' Same per-instance caching pattern as VyuctovaniUbytovani; changes to the loans
            ' surface as the VypujckyChanged notification.
            Static mVypujcky As vcolVypujcky = Nothing
            If mVypujcky Is Nothing Then
                mVypujcky = New vcolVypujcky(Me)
                AddHandler mVypujcky.CollectionChanged, AddressOf Vypujcky_CollectionChanged
            End If
            Return mVypujcky
        End Get
    End Property


    ''' <summary>
    ''' Vrací klienta, který bude nést náklady tohoto ubytování.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Platce() As clsKlient
        Get
            ' The payer defaults to the guest. It is Nothing only when both are missing.
            If KlientPlatce Is Nothing Then
                Return Klient
            Else
                Return KlientPlatce
            End If
        End Get
    End Property

    ''' <summary>
    ''' Vrací, zda se při ukládání prodlužuje konec ubytování.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ProdluzujeSeUbytovani As Boolean
        Get
            ' Fallback end value used if the stored original cannot be parsed.
            Dim PuvodniKonec As Date = Date.Today.AddYears(-100)
            ' No recorded original for Konec means the end has not been edited since loading, so
            ' there is no extension.
            If OriginalPropertyValue("Konec") Is Nothing Then Return False
            ' The original value is read back through its string form before it is compared.
            Date.TryParse(CStr(OriginalPropertyValue("Konec")), PuvodniKonec)
            ' True only if the current end is later than the original. A shortened or cleared end
            ' gives False.
            Return Konec.HasValue AndAlso Konec.Value > PuvodniKonec
        End Get
    End Property

    ''' <summary>
    ''' Vrací počet dní, o které se při ukládání prodlužuje konec ubytování.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property OKolikSeProdluzujeUbytovani As Integer
        Get
            ' Returns the signed day difference between the new and original end. For example, an
            ' original end on day 10 and a new end on day 15 gives 5; shortening gives a negative
            ' number; an unchanged end gives 0.
            Dim PuvodniKonec As Date? = Nothing
            If OriginalPropertyValue("Konec") IsNot Nothing Then
                PuvodniKonec = CType(OriginalPropertyValue("Konec"), Date?)
                If Konec.HasValue AndAlso PuvodniKonec.HasValue Then
                    Return (Konec.Value - PuvodniKonec.Value).Days
                End If
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property CenaZaNoc As Decimal
        Get
            ' A manual nightly price is used only if it is set, not zero, and the person type does
            ' not use monthly prices. In every other case the price of one night is computed.
            If CenaZaNocRucne IsNot Nothing AndAlso CenaZaNocRucne <> 0D AndAlso Not TypOsoby.MesicniCeny Then
                Return CenaZaNocRucne
            Else
                ' Prices a single night, from DenProCenuZaNoc to the next day, through the
                ' database pricing.
                Dim P = DenProCenuZaNoc
                Return HotelDB.DejCenuUbytovani(Me, P, P.AddDays(1))
            End If
        End Get
    End Property

    Public ReadOnly Property CenaZaMesic As Decimal
        Get
            ' Takes the one-night price for the reference day and multiplies it by the number of
            ' days in the month of the following day. For example, a night at 300 in a 30-day
            ' month gives 9000, rounded to 2 places. If the reference day is the last day of a
            ' month, the next month's length is used.
            Dim P = DenProCenuZaNoc
            Dim Cn = HotelDB.DejCenuUbytovani(Me, P, P.AddDays(1))
            Return Decimal.Round(Cn * Date.DaysInMonth(P.AddDays(1).Year, P.AddDays(1).Month), 2)
        End Get
    End Property
    Public ReadOnly Property DenProCenuZaNoc As Date
        Get
            ' Picks the night to price: the first night of a future stay, the last night (Konec
            ' minus one day) of a stay that has already ended, and today otherwise. That includes
            ' a running stay and any stay with missing dates.
            If Zacatek IsNot Nothing AndAlso Zacatek > Today Then
                Return Zacatek
            ElseIf Konec IsNot Nothing AndAlso Konec <= Today Then
                Return Konec.Value.AddDays(-1)
            Else
                Return Today
            End If
        End Get
    End Property

    Public ReadOnly Property DelkaUbytovani As Integer
        Get
            Try
                ' Number of nights as the end minus the start; for example, a stay from day 3 to
                ' day 6 gives 3. A missing date makes .Value throw, and the catch turns that into
                ' 0.
                Return (Konec.Value - Zacatek.Value).Days
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property
    Public ReadOnly Property PrumernaCenaUbytovani As Decimal?
        Get
            ' No average is possible for a zero-length stay or without a total price. Or evaluates
            ' both sides, but neither side can throw.
            If DelkaUbytovani = 0 Or CelkovaCena Is Nothing Then Return Nothing
            ' Example: a total of 4500 over 3 nights gives 1500 per night, with no rounding
            ' applied.
            Return CelkovaCena.Value / DelkaUbytovani
        End Get
    End Property

    ''' <summary>
    ''' Cache for Smlouvy, filled once per instance for saved stays.
    ''' </summary>
    Private mSmlouvy As vcolUbytovaniSmlouvy
    ''' <summary>
    ''' Vrací smlouvy, kterými je toto ubytování financováno.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Smlouvy As vcolUbytovaniSmlouvy
        Get
            ' A new stay keeps Nothing. A saved stay loads its contracts once and then returns the
            ' same collection.
            If Not IsNew AndAlso mSmlouvy Is Nothing Then
                mSmlouvy = colUbytovaniSmlouvy.DejSmlouvy(Me)
            End If
            Return mSmlouvy
        End Get
    End Property

    ''' <summary>
    ''' Cache for DodatkySmlouvy, with the same lifetime as mSmlouvy.
    ''' </summary>
    Private mDodatky As vcolUbytovaniSmlouvyDodatky
    ''' <summary>
    ''' Vrací dodatky smluv, kterými je toto ubytování financováno.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DodatkySmlouvy As vcolUbytovaniSmlouvyDodatky
        Get
            ' Loaded only for saved stays, on first access.
            If Not IsNew AndAlso mDodatky Is Nothing Then
                mDodatky = colUbytovaniSmlouvyDodatky.DejDodatky(Me)
            End If
            Return mDodatky
        End Get
    End Property

    ''' <summary>
    ''' The database layer decides whether a penalty may be added; VlozPenale below performs the
    ''' insert.
    ''' </summary>
    Public Function MuzeBytVlozenoPenale() As Boolean
        Return HotelDB.MuzeBytVlozenoPenaleKUbytovani(Me)
    End Function
    Public Sub VlozPenale()
        HotelDB.VlozPenaleKUbytovani(Me)
    End Sub

    ''' <summary>
    ''' Only forwards the request to the system signaler; a Nothing ID is passed on unchanged.
    ''' </summary>
    Public Shared Sub OtevreniDialoguUbytovani(IDUbyt As Integer?)
        clsSystemSignaler.GetSignaler().OtevriDialogUbytovani(IDUbyt)
    End Sub

    ''' <summary>
    ''' Default overload: no sub-accounts are zeroed, the result is due immediately, and nothing
    ''' extra is made due.
    ''' </summary>
    Public Sub VyuctujDo(Datum As Date)
        VyuctujDo(Datum, New List(Of clsTypKonta), True, False)
    End Sub

    Public Sub VyuctujDo(Datum As Date, VynulovatPodkonta As List(Of clsTypKonta))
        VyuctujDo(Datum, VynulovatPodkonta, True, False)
    End Sub

    Public Sub VyuctujDo(Datum As Date, SplatneIhned As Boolean)
        VyuctujDo(Datum, New List(Of clsTypKonta), SplatneIhned, False)
    End Sub

    Public Sub VyuctujDo(Datum As Date, VynulovatPodkonta As List(Of clsTypKonta), SplatneIhned As Boolean)
        VyuctujDo(Datum, VynulovatPodkonta, SplatneIhned, False)
    End Sub

    ''' <summary>
    ''' Vyúčtuje pozápůjčovnu a všechny odpovídající položky do daného data včetně.
    ''' </summary>
    ''' <param name="Datum"></param>
    ''' <remarks></remarks>
    Public Sub VyuctujDo(Datum As Date, VynulovatPodkonta As List(Of clsTypKonta), SplatneIhned As Boolean, ZesplatniVse As Boolean)
        ' MergeResultsBack is always True here, whatever the caller passes; the other three
        ' settings come from the arguments.
        Dim PV As New HotelDB.ParametryVyuctovani With {.VynulovatPodkonta = VynulovatPodkonta, .MergeResultsBack = True}
        PV.SplatneIhned = SplatneIhned
        PV.ZesplatnitVse = ZesplatniVse

        ' Bills this stay and its services up to Datum, selected by a filter on this ID.
        HotelDB.VyuctujUbytovaniASluzby("U.ID=" & ID, Datum, PV)
    End Sub

    ''' <summary>
    ''' Vrací tuto cenu: PocetUbytovanychDni * CenaUbytovani  * ProcentKauce.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PozadovanaKauce() As Decimal
        ' KauceProcenta is a percentage even though the local is called PocetDni. The number of
        ' days comes from KauceMaxPocetDni.
        Dim PocetDni As Decimal = Parametr.Hotel.KauceProcenta.Hodnota
        Dim MaxDnu As Integer = Parametr.Hotel.KauceMaxPocetDni.Hodnota
        ' The day count is the smaller of the configured maximum and the stay length. Example:
        ' nightly price 400, maximum 30 days, a 10-night stay and 50 percent give 400 * 10 * 0.5 =
        ' 2000.
        If DelkaUbytovani < MaxDnu Then MaxDnu = DelkaUbytovani
        Return CenaZaNoc * MaxDnu * (PocetDni / 100D)
    End Function

    Public Function VypoctiCenuUbytovani(Zacatek As Date, Konec As Date) As Decimal
        ' Rounded half away from zero to the configured number of places; for example, 1234.565
        ' with 2 places becomes 1234.57.
        Return Decimal.Round(HotelDB.DejCenuUbytovani(Me, Zacatek, Konec), Parametr.Jadro.PocetMistZaokrouhleni.Hodnota, MidpointRounding.AwayFromZero)
    End Function

    Public ReadOnly Property Kolej As clsProvoz
        Get
            ' The operating group is reached through the block; a stay without a block has none.
            If ProvozBlok Is Nothing Then Return Nothing
            Return ProvozBlok.ProvozSkupina
        End Get
    End Property
#End Region


#Region "Přístup ke službám, které nejsou v databázi"

    ''' <summary>
    ''' Vrací aktuální cenu ubytování. Při aktuální ceně se nezapočítávají automatické služby.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DejCenuUbytovani() As Decimal
        ' Current price of the stay as computed by the database layer; automatic services are not
        ' counted.
        Return HotelDB.DejCenuUbytovaniDleObjektu(Me)
    End Function
    ''' <summary>
    ''' Vrací cenu, kterou by ubytování mělo mít, pokud by se zadal DATUM kdy se ubytování ubytuje, a datum kdy odjede.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Neurčená lůžka lze posílat, pokud hledám potenciální cenu. Vždy se tím nastaví protiargument pro MergeOrInsert.</remarks>
    Public Function DejPotencialniCenuUbytovani(VytvarenaNeobsazenaLuzka As ObjectModel.ObservableCollection(Of clsUbytovani), VcetneAutomatickychSluzeb As Boolean) As Decimal
        ' The collection of unoccupied beds being created is passed through to the database layer
        ' together with the flag for including automatic services.
        Return HotelDB.DejPotencialniCenuUbytovani(Me, VytvarenaNeobsazenaLuzka, VcetneAutomatickychSluzeb)
    End Function


#End Region

#Region "Práce s kolekcí"


#End Region

#Region "SdÍlená kolekce"


#End Region

#Region "Přetěžované metody a funkce"
    ''' <summary>
    ''' CelkovaCena is added to the base list of read-only columns, so it is never written from this
    ''' object.
    ''' </summary>
    Protected Overrides Function DejReadonlyCols() As List(Of String)
        Dim L = MyBase.DejReadonlyCols()
        L.Add("CelkovaCena")
        Return L
    End Function

    ''' <summary>
    ''' The base settings are kept and two are overridden; this is called at the end of
    ''' GetLoadParams.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        ' This replaces the empty initial load from GetLoadParams, so the first load fetches only
        ' stays that ended at most 5 days ago and are not cancelled. Older stays are loaded on
        ' demand.
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Ubytovani WHERE Konec>=dateadd(d,-5,GetDate()) AND Zruseno IS NULL"
    End Sub

    Protected Overrides Sub AlterSaveQuery(SQL As StringBuilder)
        MyBase.AlterSaveQuery(SQL)
        If IsNew Then
            SQL.Insert(0, "DECLARE @StartTime AS DATETIME=GetDate()")
            ' A new unoccupied bed gets the repair query; any other new stay gets its price
            ' computed in SQL, rounded to the configured places, and the room's free-bed order
            ' recalculated for the current user.
            If IDkTypyUbytovani = TypyUbytovani.NeobsazeneLuzko Then
                SQL.AppendLine(HotelDB.OpravUbytovaniDotaz(Me))
            Else
                SQL.AppendLine("UPDATE Ubytovani SET Cena=ROUND(dbo.VypoctiCenuUbytovani(ID, Zacatek, Konec), " & NotNull(Parametr.Jadro.PocetMistZaokrouhleni.Hodnota) & ") WHERE ID=@ID")
                SQL.AppendLine("EXEC dbo.PrepocetPoradnikyVolnaLuzkaPokoj " & NotNull(Pokoj.ID) & "," & clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID)
            End If
        Else
            ' For an existing stay, the row as it is before the update is copied into the temp
            ' table #PuvodniData, placed before the base UPDATE, so it holds the old values for
            ' the statements that follow.
            SQL.Insert(0, "DECLARE @StartTime AS DATETIME=GetDate()" & vbCrLf & "SELECT * INTO #PuvodniData FROM Ubytovani U WHERE U.ID=" & NotNull(ID) & vbCrLf)
            ' The repair query runs when a date, the room or the person type was edited, or when
            ' Sleva or CenaZaNocRucne really differ, with a database null counted as 0. Example:
            ' an original null Sleva and a new Sleva of 10 compare as 0 against 10, which triggers
            ' the repair.
            If OriginalPropertyValue("Zacatek") IsNot Nothing OrElse OriginalPropertyValue("Konec") IsNot Nothing OrElse OriginalPropertyValue("IDPokoje") IsNot Nothing _
                OrElse (OriginalPropertyValue("Sleva") IsNot Nothing AndAlso If(IsDBNull(OriginalPropertyValue("Sleva")), 0, OriginalPropertyValue("Sleva")) <> Sleva) _
                OrElse (OriginalPropertyValue("CenaZaNocRucne") IsNot Nothing AndAlso If(IsDBNull(OriginalPropertyValue("CenaZaNocRucne")), 0, OriginalPropertyValue("CenaZaNocRucne")) <> CenaZaNocRucne) _
                OrElse OriginalPropertyValue("IDTypyOsob") IsNot Nothing Then
                SQL.AppendLine(HotelDB.OpravUbytovaniDotaz(Me))
            Else
                ' With no pricing-relevant change, a change of client alone still needs the room's
                ' free-bed order recalculated, provided a room is set.
                If OriginalPropertyValue("IDKlienti") IsNot Nothing AndAlso Pokoj IsNot Nothing Then
                    SQL.AppendLine("EXEC dbo.PrepocetPoradnikyVolnaLuzkaPokoj " & NotNull(Pokoj.ID) & "," & clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID)
                End If
            End If
        End If
        ' New stays get their automatic services inserted as of the current database time.
        If IsNew Then SQL.AppendLine(CStr(HotelDB.AutomatickeSluzbyVlozeniDotaz("GetDate()", "U.ID=@ID")))
        ' Set by SaveMe when the person type changed, so service prices are recalculated in the
        ' same batch.
        If mPrepocitatSluzby Then SQL.AppendLine(HotelDB.PrepocitejCenuSluzebDotaz("U.ID=@ID"))
        ' Marks the owning group as changed whenever one of its stays is saved.
        SQL.AppendLine("UPDATE Skupiny SET Zmeneno=GetDate() WHERE ID IN (SELECT IDSkupiny FROM Ubytovani WHERE ID=@ID AND IDSkupiny IS NOT NULL)")
    End Sub

    Protected Overrides Function ReadBackQuery() As String
        Dim S As New StringBuilder
        S.AppendLine(MyBase.ReadBackQuery)
        ' Besides this row, every stay changed since @StartTime in this batch, other than this one
        ' and not cancelled before it, is read back so the shared collection picks up side effects
        ' of the SQL on other stays.
        S.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers & " AND Zmeneno>=@StartTime AND ID<>@ID AND (Zruseno IS NULL OR Zruseno>@StartTime)")
        Return S.ToString
    End Function

    ''' <summary>
    ''' Raises the properties derived from the changed one. The calls are recursive: a change of
    ''' CelkovaCena raises CenaZaNoc, which comes back through this method and raises CenaZaMesic.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)
        Select Case PropertyName
            Case "Klient", "KlientPlatce"
                OnPropertyChanged("Platce")
                OnPropertyChanged("JeUbytovaniUhrazeno")
                OnPropertyChanged("JeNastavenPlatce")
            Case "CelkovaCena"
                OnPropertyChanged("CenaZaNoc")
            Case "CenaZaNoc"
                OnPropertyChanged("CenaZaMesic")
            Case "Zacatek", "Konec"
                OnPropertyChanged("Obdobi")
                OnPropertyChanged("VyuctovanoDo")
                OnPropertyChanged("JeVyuctovano")
                OnPropertyChanged("JeUbytovaniUhrazeno")
            Case "VyuctovanoDo"
                OnPropertyChanged("JeAlesponNecoVyuctovano")
            Case "Skupina"
                OnPropertyChanged("Objednavka")
        End Select
    End Sub

    ''' <summary>
    ''' Runs only for new items, before their first save.
    ''' </summary>
    Protected Overrides Sub OnBeforeSaveOfNewItem()
        MyBase.OnBeforeSaveOfNewItem()

        'Každé ubytování se ukládá do alokační skupiny pro pokoj, který je do ubytování zadaný, aby se alokovalo pro ostatní.
        If Pokoj IsNot Nothing Then
            ' The stay takes the block and capacity of its room, which places it in the room's
            ' allocation group. SaveMe repeats this for every save.
            ProvozBlok = Pokoj.ProvozBlok
            Kapacita = Pokoj.Kapacita 'kapacita ubytování
        End If
    End Sub
    ''' <summary>
    ''' Defaults for a freshly created stay: it is entered by the logged-in user, stamped now,
    ''' priced at 0, and starts as a reservation.
    ''' </summary>
    Protected Overrides Sub OnNewItem()
        MyBase.OnNewItem()

        UzivatelZadal = clsJadroISKAM.GetJadro.PrihlasenyUzivatel
        Zadano = Date.Now
        Cena = 0
        IDkTypyUbytovani = TypyUbytovani.Rezervace

    End Sub

    ''' <summary>
    ''' Set by SaveMe and read by AlterSaveQuery to decide whether service prices are recalculated
    ''' in the save batch.
    ''' </summary>
    Private mPrepocitatSluzby As Boolean = False

    ''' <summary>
    ''' The order matters: block and capacity are synced from the room and the flag is set before
    ''' the base save, and the shared tables are refreshed after it.
    ''' </summary>
    Public Overrides Sub SaveMe()
        ' V případě, kdy je v ubytování jako místo nastaveno přímo nějaké místo, je přesunuto do skupiny místností, kde má toto ubytování být. Správné pořadí se poté nastaví v metodě dole.
        If Pokoj IsNot Nothing Then
            ProvozBlok = Pokoj.ProvozBlok
            Kapacita = Pokoj.Kapacita 'kapacita ubytování
        End If
        ' A change of person type can change service prices, so the flag is raised before the save
        ' SQL is assembled.
        mPrepocitatSluzby = OriginalPropertyValue("IDTypyOsob") IsNot Nothing

        MyBase.SaveMe()

        If mPrepocitatSluzby Then
            ' After such a save, the services table is reloaded so the repriced services are
            ' visible in memory.
            TableBasedCollection(Of clsSluzba, Integer).UpdateSharedTable()
        End If

        ' V případě, že nově vkládaný pobyt je součástí skupiny, je doplněno či upraveno
        If Skupina IsNot Nothing Then
            ' The group's period is widened to cover this stay but never narrowed. Example: a
            ' group running from day 5 to day 10 and a stay from day 3 to day 8 move the group
            ' start to day 3 and leave its end at day 10.
            If Zacatek IsNot Nothing Then
                Dim U = False
                If Skupina.Zacatek > Zacatek Then
                    Skupina.Zacatek = Zacatek
                    U = True
                End If
                If Skupina.Konec < Konec Then
                    Skupina.Konec = Konec
                    U = True
                End If

                ' The group is saved only when one of its dates actually moved.
                If U Then
                    Skupina.SaveMe()
                End If
            End If

            ' The groups table is refreshed in every case, because the save SQL also updated the
            ' group's Zmeneno.
            TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable()
        End If

    End Sub


    ''' <summary>
    ''' Returns the base save SQL with no transaction and no room-capacity check.
    ''' </summary>
    Public Function SaveQueryBezKontroly() As String
        Dim S As New System.Text.StringBuilder
        S.Append(MyBase.SaveQuery)
        Return S.ToString

    End Function
    ''' <summary>
    ''' For a new or changed stay with no errors, the base save is wrapped in a transaction with
    ''' XACT_ABORT ON, so a runtime error in the batch rolls back all of it.
    ''' </summary>
    Public Overrides Function SaveQuery() As String
        Dim S As New System.Text.StringBuilder
        If (HasChanged Or IsNew) And Not HasErrors Then
            S.AppendLine("SET XACT_ABORT ON")
            S.AppendLine("BEGIN TRAN")
            S.AppendLine("")

            S.Append(MyBase.SaveQuery)
            S.AppendLine("")

            ' The capacity check applies only to a stay with a room and both dates that is not an
            ' extra bed; extra beds never roll back here.
            If Pokoj IsNot Nothing AndAlso Not Pristylka AndAlso Zacatek IsNot Nothing AndAlso Konec IsNot Nothing Then
                S.AppendLine("DECLARE @TEST_KapacitaPokoje AS INT=0")
                S.AppendLine("DECLARE @TEST_IDPokoje AS INT=" & Pokoj.ID)

                S.AppendLine("DECLARE @TEST_Zacatek AS DATE=" & NotNull(Zacatek.Value))
                S.AppendLine("DECLARE @TEST_Konec AS DATE=" & NotNull(Konec.Value))
                S.AppendLine("")
                ' The room's bed count is read through its capacity and price group.
                S.AppendLine("SELECT @TEST_KapacitaPokoje=CS.Luzek")
                S.AppendLine("FROM Pokoje P")
                S.AppendLine("INNER JOIN Kapacity K ON K.ID=P.IDKapacity")
                S.AppendLine("INNER JOIN CenoveSkupiny CS ON CS.ID=K.IDCenoveSkupiny")
                S.AppendLine("WHERE P.ID=@TEST_IDPokoje")
                S.AppendLine("")
                ' Occupancy is counted after the save inside the open transaction, so it includes
                ' this stay. Example: a room with 2 beds and an occupancy of 3 rolls everything
                ' back; with 2 or fewer the ELSE branch commits.
                S.AppendLine("IF dbo.ObsazenoNaPokoji(@TEST_IDPokoje, @TEST_Zacatek, @TEST_Konec) > @TEST_KapacitaPokoje")
                S.AppendLine("BEGIN")
                S.AppendLine("    ROLLBACK TRAN")
                S.AppendLine("END")
                S.AppendLine("ELSE")
            End If
            ' Without the capacity block the commit runs unconditionally; with it, the commit
            ' becomes the ELSE branch of the check.
            S.AppendLine("")
            S.AppendLine("BEGIN")
            S.AppendLine("    COMMIT TRAN")
            S.AppendLine("END")
        Else
            ' An unchanged stay, or one with errors, gets the plain base query with no
            ' transaction.
            S.Append(MyBase.SaveQuery)
        End If

        Return S.ToString
    End Function


#End Region

#Region "Checked metody a funkce"
#Disable Warning BC42376 ' XML komentář není platný: Neodpovídající parametr name pro param.

#End Region

    ''' <summary>
    ''' Na pozadí načte a nastaví cenu ubytování.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub NactiCenuUbytovani()
        ' Returns at once; the price is computed on a logged background thread and Cena is
        ' assigned later from that thread.
        clsLogError.RunAsLoggedBackgroundThread(Sub() Cena = HotelDB.DejCenuUbytovaniDleObjektu(Me))
    End Sub

    Public ReadOnly Property Obdobi As String
        Get
            ' Only Zacatek is checked; Konec must also be set for this to produce the text.
            If Zacatek IsNot Nothing Then Return Zacatek.Value.ToShortDateString & " - " & Konec.Value.ToShortDateString
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Vrací pokud je to možné a je zvoleno, pozadovanou výši kauce.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DejPozadovanouKauci() As Decimal
        'pokud je objekt schopný vrátit pozadovanou hodnotu kauce, vrátí ji
        If TypOsoby.Kauce IsNot Nothing Then
            ' A fixed deposit on the person type takes precedence over the calculated one.
            Return TypOsoby.Kauce
        Else 'jinak ji vrátí výpočet pozadované kauce
            ' Unlike PozadovanaKauce, the day count is not limited by the length of the stay.
            Dim pocetDni As Integer = Parametr.Hotel.KauceMaxPocetDni.Hodnota
            Dim pocetProcent As Integer = CType(Parametr.Hotel.KauceProcenta.Hodnota, Integer)
            ' A non-positive day count or percentage means no deposit.
            If pocetDni > 0 And pocetProcent > 0 Then
                Dim DenCenyKauce As Date = Today

                ' The deposit is priced from today, or from the start when the stay is in the
                ' future. Example: 30 nights costing 12000 at 20 percent give 2400, rounded half
                ' away from zero.
                If Zacatek > Today Then DenCenyKauce = Zacatek
                Return Decimal.Round(HotelDB.DejCenuUbytovani(Me, DenCenyKauce, DenCenyKauce.AddDays(pocetDni)) * pocetProcent / 100, Parametr.Jadro.PocetMistZaokrouhleni.Hodnota, MidpointRounding.AwayFromZero)
            Else
                Return 0D
            End If
        End If
    End Function

    ''' <summary>
    ''' Metoda zastoupí funkci Poprsnout -> Ubytovan. Měni se zde také služba na ubytovací.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ZmenStavNaUbytovaniKDatu(KDatu As Date)
        ' Check-in on KDatu. If the stay began earlier, the nights already used are priced and
        ' added as automatic services at KDatu, and the stay start moves to KDatu.
        Dim CenaUbytovani As Decimal
        Dim PrepocitatSluzby = False
        ' The original start is kept because PosunZacatek below can move Zacatek, and the day
        ' count for MaximalniDni must use the original value.
        Dim DenUbytovani As Date = Zacatek


        If Zacatek < KDatu Then
            PrepocitatSluzby = True
        End If

        If PrepocitatSluzby Then
            ' Priced for the original period from the start to KDatu, before the start is moved.
            CenaUbytovani = HotelDB.DejCenuUbytovani(Me, Zacatek, KDatu)

            ' The start is moved only if the stay still runs past KDatu; PosunZacatek itself only
            ' acts on reservations and unoccupied beds.
            If Konec > KDatu Then
                PosunZacatek(KDatu)
            End If
        End If


        ' Saved before the state change so the database works on the current row.
        SaveMe()

        HotelDB.ZmenStavUbytovaniNaUbytovan("U.ID=" & NotNull(ID))

        If PrepocitatSluzby Then
            ' Only automatic services without a price-list price are applied here; their amounts
            ' are derived from the base price above.
            Dim AutSluzby As colAutomatickeSluzby = colAutomatickeSluzby.DejAutSluzbyPriUbytovaniBezCenikoveCeny()
            Dim OdectenePredchoziUmerak As New Dictionary(Of clsAutomatickaSluzba, Decimal)
            Dim ZakladniCena As Decimal = CenaUbytovani
            ' Přidávání automatických služeb k ubytování
            For Each AS1 In AutSluzby
                ' Each service starts again from the same base price; the reductions do not
                ' accumulate across services.
                CenaUbytovani = ZakladniCena

                ' The age limits are checked only when the client's birth date is known; otherwise
                ' the service is not filtered by age.
                If Klient IsNot Nothing AndAlso Klient.DatumNarozeni IsNot Nothing Then
                    If AS1.NevkladatMladsimNez IsNot Nothing AndAlso AS1.NevkladatMladsimNez > Klient.Vek Then Continue For
                    If AS1.NevkladatStarsimNez IsNot Nothing AndAlso AS1.NevkladatStarsimNez < Klient.Vek Then Continue For
                End If

                ' Pokud je služba vázaná na typ osoby, a TypOsoby klienta není zahrnuta do seznamu, služba se neváže.
                If AS1.PouzeProTypOsoby AndAlso AS1.DejTypyOsob.Where(Function(x) x.TypOsoby.ID = TypOsoby.ID).Count = 0 Then Continue For

                ' Pokud je služba vázaná na blok, a blok pokoje není nevedený v seznamu, služba nebude navázaná
                If Pokoj IsNot Nothing AndAlso Pokoj.ProvozBlok IsNot Nothing AndAlso AS1.DejPovoleneBloky.Where(Function(x) x.ProvozBlok.ID = Pokoj.ProvozBlok.ID).Count = 0 Then Continue For
                ' Pokud je služba omezena maximálním počtem dní
                If AS1.MaximalniDni IsNot Nothing Then
                    ' Example: 10 days used with MaximalniDni 5 scales a base of 3000 down to
                    ' 1500.
                    Dim PocetDni As Integer = (KDatu - DenUbytovani).Days
                    If AS1.MaximalniDni.Value < PocetDni Then CenaUbytovani = CenaUbytovani * (AS1.MaximalniDni.Value / PocetDni)
                End If
                ' The percentage reduces the amount only when it is at most 100; for example, 50
                ' turns 1500 into 750. Math.Min keeps the amount when the percentage is higher.
                If AS1.ProcentZCastky IsNot Nothing Then CenaUbytovani = Math.Min(CenaUbytovani, CenaUbytovani * (AS1.ProcentZCastky.Value / 100.0))
                ' A cap is then applied: with a MaximalniCastka of 500, 750 becomes 500. The
                ' result is rounded to the configured places.
                If AS1.MaximalniCastka IsNot Nothing Then CenaUbytovani = Math.Min(CenaUbytovani, AS1.MaximalniCastka.Value)
                CenaUbytovani = Decimal.Round(CenaUbytovani, Parametr.Jadro.PocetMistZaokrouhleni.Hodnota)
                ' Služba je vytvořena pouze v kladné ceně
                If CenaUbytovani > 0 Then
                    ' The service is dated KDatu, with the computed amount passed as a manual
                    ' price.
                    PridejSluzbu(AS1.TypUbytovaciSluzby, KDatu, CenaUbytovani)

                End If
            Next
        End If

    End Sub

    ''' <summary> Metoda zastoupí funkci Poprsnout -> Ubytovan. </summary>
    ''' <remarks></remarks>
    Public Sub ZmenStavNaUbytovani()
        ' Plain check-in without charging for past nights: save first, then switch the state in
        ' the database.
        SaveMe()
        HotelDB.ZmenStavUbytovaniNaUbytovan("U.ID=" & NotNull(ID))
    End Sub

    Public Sub PridejSluzbu(TypUbytovaciSluzby As clsTypUbytovaciSluzby, Datum As Date, Optional CenaRucne As Decimal? = Nothing)
        ' Adds the service through a filter on this ID, with an optional manual price.
        HotelDB.PridejSluzbu("U.ID=" & NotNull(ID), TypUbytovaciSluzby, Datum, CenaRucne)
    End Sub

    ''' <summary>
    ''' End of the latest billing of this stay that is not cancelled; Nothing when none is.
    ''' </summary>
    Public ReadOnly Property VyuctovanoDo As Date?
        Get
            ' Both billing properties return Nothing for a new stay or a stay with no billing
            ' rows; otherwise they give the latest end and earliest start over all rows.
            If IsNew OrElse VyuctovaniUbytovani.Count = 0 Then Return Nothing
            Return VyuctovaniUbytovani.Max(Function(V) V.Konec)
        End Get
    End Property

    Public ReadOnly Property VyuctovanoOd As Date?
        Get
            If IsNew OrElse VyuctovaniUbytovani.Count = 0 Then Return Nothing
            Return VyuctovaniUbytovani.Min(Function(V) V.Zacatek)
        End Get
    End Property

    Public ReadOnly Property JeAlesponNecoVyuctovano As Boolean
        Get
            '1. za prvé se kontroluje, jestli v jedné nebo více pohledávkách dojde k vyúčtování
            Return (VyuctovanoDo IsNot Nothing)
        End Get
    End Property
    ''' <summary>
    ''' Vrací jestli je vyúčtovaná celá doba ubytování.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property JeVyuctovano As Boolean
        Get
            ' Fully billed means billed up to at least the stay end; a missing Konec makes the
            ' comparison false.
            Return VyuctovanoDo IsNot Nothing AndAlso VyuctovanoDo >= Konec
        End Get
    End Property

    Public ReadOnly Property JeVyuctovanoVcetneSluzeb As Boolean
        Get
            ' Requires the whole stay to be billed and every service with a non-zero price to be
            ' billed as well.
            Return JeVyuctovano AndAlso JsouVyuctovanyVsechnySluzby
        End Get
    End Property

    Public ReadOnly Property JsouVyuctovanyNejakeSluzby As Boolean
        Get
            ' True when at least one service is billed. Sluzby must not be Nothing, so this needs
            ' a saved stay.
            Return Sluzby.Where(Function(x) x.JeVyuctovana).Count > 0
        End Get
    End Property

    Public ReadOnly Property JsouVyuctovanyVsechnySluzby As Boolean
        Get
            ' Services priced at 0 are ignored, so a stay whose only unbilled services are free
            ' still counts as fully billed.
            Return Sluzby.Where(Function(x) Not x.JeVyuctovana AndAlso x.Cena <> 0).Count = 0
        End Get
    End Property

    ''' <summary>
    ''' Vrací informaci, zda je nastaven samostatný platitel ubytování.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property JeNastavenPlatce As Boolean
        Get
            ' A payer who is the guest does not count as a separate payer. A payer without a
            ' guest counts as a separate payer.
            Return KlientPlatce IsNot Nothing AndAlso (Klient Is Nothing OrElse Klient.ID <> KlientPlatce.ID)

        End Get
    End Property

    ''' <summary>
    ''' Vrací, zda by v okamžiku, kdy nastalo vyúčtování, bylo vyúčtování zaplaceno
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property JeUbytovaniUhrazeno As Boolean
        Get
            ' An unbilled stay is never considered paid.
            If Not JeVyuctovano Then Return False


            'Musím být upozorněn na změnu celkového dluhu ze strany.
            Dim Dluh = TableBasedCollection(Of clsCelkovyDluhKlienta, Integer).GetItem(Platce.ID)
            ' Removing before adding keeps exactly one subscription, however many times this
            ' getter is read.
            RemoveHandler Dluh.PropertyChanged, AddressOf CelkovyDluhChanged
            AddHandler Dluh.PropertyChanged, AddressOf CelkovyDluhChanged

            ' Paid only if every billing row's claim has Uhrazeno set; with no rows the result is
            ' True, but JeVyuctovano has already returned False for that case.
            Dim Uhrazeno As Boolean = True
            For Each VU In VyuctovaniUbytovani
                If VU.Pohledavka.Uhrazeno Is Nothing Then Uhrazeno = False
            Next
            Return Uhrazeno
        End Get
    End Property

    Private Sub CelkovyDluhChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only a HasChanged change on the debt object re-raises the paid flag; other properties
        ' are ignored.
        If e.PropertyName = "HasChanged" Then
            OnPropertyChanged("JeUbytovaniUhrazeno")
        End If
    End Sub

    ''' <summary>
    ''' Any change in the billing rows affects every billing-derived property, so all of them are
    ''' raised together.
    ''' </summary>
    Private Sub Vyuctovani_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        OnPropertyChanged("VyuctovanoDo")
        OnPropertyChanged("VyuctovanoOd")
        OnPropertyChanged("JeVyuctovano")
        OnPropertyChanged("JeUbytovaniUhrazeno")
    End Sub


    Private Sub Vypujcky_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        ' Raises the always-true VypujckyChanged property so that bound views treat all loans as
        ' changed.
        OnPropertyChanged("VypujckyChanged")
    End Sub

    ''' <summary>
    ''' Služí k tomu, aby okno, které si na tento index registruje listener dialk předpokládalo,
    ''' že se všechnu položky vypujček změnili. Technický hack abych nemusel řešit při jakých operacích co dělat.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property VypujckyChanged As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property Objednavka As clsObjednavka
        Get
            ' A stay outside a group has no order.
            If Skupina Is Nothing Then Return Nothing
            Return Skupina.Objednavka
        End Get
    End Property


    ''' <summary>
    ''' Vrací cenu typu služby za zadané období.
    ''' </summary>
    ''' <param name="TypSluzby"></param>
    ''' <param name="Zacatek"></param>
    ''' <param name="Konec"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DejCenuTypuSluzby(TypSluzby As clsTypUbytovaciSluzby, Zacatek As Date, Konec As Date) As Decimal
        ' Prices the service type for this stay over the given period, in the database, by ID.
        Return HotelDB.VypoctiCenuTypuSluzby(TypSluzby.ID, ID, Zacatek, Konec)
    End Function

    Public ReadOnly Property PosledniSluzby As vcolSluzby
        Get
            ' Created once per instance on first access; the seven-day window is fixed at that
            ' moment and does not move with later dates.
            Static mPosledniSluzby As New vcolSluzby(Me, Today.AddDays(-7))
            Return mPosledniSluzby
        End Get
    End Property
    Public Function OdhlasMeNaNecisto(KDatu As Date, VynulovatPodkonta As List(Of clsTypKonta), NovaKauce As Decimal) As HotelDB.VysledkyOdhlaseniNanecisto
        ' Pokud za odcházející ubytováním následuje hned další ubytování, je potřeba ho vyúčtovat.
        ' Toto se týká případu, kdy host byl přemístěn na pokoj.
        Dim NasledujiciLuzko As clsUbytovani = NasledujiciUbytovani
        Dim VyuctovatNasledujici As Boolean = False
        If NasledujiciLuzko IsNot Nothing Then VyuctovatNasledujici = NasledujiciLuzko.Zacatek <= Konec

        ' Dry-run checkout: everything is due immediately and all of it is made due, and the
        ' results are returned instead of being applied.
        Dim PV As New HotelDB.ParametryVyuctovani With {.VynulovatPodkonta = VynulovatPodkonta, .SplatneIhned = True, .NastavitKauciNa = NovaKauce, .ZesplatnitVse = True}
        Dim FinansniVysledky = HotelDB.OdhlasUbytovaniNanecisto(Me, KDatu, PV)

        Return FinansniVysledky


    End Function


    ''' <summary>
    ''' Metoda zastoupí funkci Poprsnout -> Uvolnit.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OdhlasMe(KDatu As Date, VynulovatPodkonta As List(Of clsTypKonta), NovaKauce As Decimal)
        ' Pokud za odcházející ubytováním následuje hned další ubytování, je potřeba ho vyúčtovat.
        ' Toto se týká případu, kdy host byl přemístěn na pokoj.
        Dim NasledujiciLuzko As clsUbytovani = NasledujiciUbytovani
        Dim VyuctovatNasledujici As Boolean = False
        ' When the next stay starts on or before this one's end, the guest is taken to have moved
        ' rooms. Example: this stay ends on day 10 and the next starts on day 10, so the balance
        ' is neither due immediately nor made due.
        If NasledujiciLuzko IsNot Nothing Then VyuctovatNasledujici = NasledujiciLuzko.Zacatek <= Konec

        Dim PV As New HotelDB.ParametryVyuctovani With {.VynulovatPodkonta = VynulovatPodkonta, .SplatneIhned = Not VyuctovatNasledujici, .NastavitKauciNa = NovaKauce, .ZesplatnitVse = Not VyuctovatNasledujici}
        ' The deposit is set to NovaKauce as part of the checkout.
        HotelDB.OdhlasUbytovani(Me, KDatu, PV)

    End Sub

    ''' <summary>
    ''' Metoda zastoupí funkci Rezervace -> Neubytován (Neobsazené lůžko).
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ZmenNaNeobsazeneLuzko()
        ' Converts a reservation into an unoccupied bed in the database; ZmenNaRezervaci does the
        ' reverse.
        HotelDB.ZmenNaNeobsazeneLuzko(Me)
    End Sub
    ''' <summary>
    ''' Metoda zastoupí funkci Neubytován (Neobsazené lůžko) -> Rezervace.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ZmenNaRezervaci()
        HotelDB.ZmenNaRezervaci(Me)
    End Sub
    ''' <summary>
    ''' Zastaví automatické ubytování a alokaci ubytování.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OdstranitUbytovaniVeSkupine()
        HotelDB.OdstranitUbytovaniVeSkupine(Me)
    End Sub

    ''' <summary>
    ''' Provede odhlášení, aby bylo možné provést nějaký proces s objektem.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OdhlasMe()
        ' Checkout with the maximum date, no zeroed sub-accounts and Decimal.MinValue as the new
        ' deposit.
        OdhlasMe(clsGlobalTools.MaxDate, New List(Of clsTypKonta), Decimal.MinValue)
    End Sub

    ''' <summary>
    ''' Metoda provádí stěhování klienta do jiného pokoje s tím, že zruší současné ubytování.
    ''' Musí existovat ubytování u klienta jimž byl ubytován (raději jiné ubytování, než to v němž klient teď je).
    ''' </summary>
    ''' <param name="Kam">Na pokoj</param>
    ''' <param name="Kdy">Kdy se ubytuje.</param>
    ''' <remarks></remarks>

    Public Function Prestehuj(Kam As clsPokoj, Kdy As Date) As clsUbytovani
        ' Default overload, with Odbavit True, so the first part is also checked out.
        Return Prestehuj(Kam, Kdy, True)
    End Function


    Public Function Prestehuj(Kam As clsPokoj, Kdy As Date, Odbavit As Boolean) As clsUbytovani
        ' A target room is required; the argument is checked before anything else.
        If Kam Is Nothing Then Throw New ArgumentException("Pokoj na který se bude stěhovat nesmí být nothing.")


        ' A new stay cannot be moved and returns Nothing.
        If Not IsNew Then
            '  Pokud je datum přestěhování mezi začátkem a koncem probíhajícího ubytování, je ubytování rozděleno.
            If Kdy > Zacatek AndAlso Kdy < Konec Then
                Dim Prest = RozdelUbytovani(Kdy, Odbavit)
                ' If the split yields nothing, control falls through to Return Nothing.
                If Prest IsNot Nothing Then
                    Prest.Pokoj = Kam
                    Prest.Cena = HotelDB.DejCenuUbytovaniDleObjektu(Prest)
                    Prest.SaveMe()
                    If Odbavit Then
                        HotelDB.OdhlasUbytovani(Me, Kdy, New HotelDB.ParametryVyuctovani With {.ZesplatnitVse = False, .SplatneIhned = False, .MergeResultsBack = True})

                    End If
                    Return Prest
                End If

            ElseIf Zacatek = Kdy Then ' Pokud začíná ve stejný den jako končí původní, dojde k pouze ke změně pokoje.

                ' A move on the start day only changes the room of this stay and reprices it; no
                ' split is needed.
                Pokoj = Kam
                Cena = HotelDB.DejCenuUbytovaniDleObjektu(Me)
                SaveMe()
                Return Me

            Else
                ' Any other date, before the start or on or after the end, is rejected with a
                ' resource message.
                Throw New ArgumentOutOfRangeException(GRS(4358))

            End If


        End If
        Return Nothing

    End Function


    Public Function RozdelUbytovani(DatumRozdeleni As Date) As clsUbytovani
        ' Default overload, with Odbavit True.
        Return RozdelUbytovani(DatumRozdeleni, True)
    End Function
    ''' <summary>
    ''' Metoda rozdělí ubytování na dvě části a tou druhou vrací.
    ''' </summary>
    ''' <param name="DatumRozdeleni">Od jakého data se ubytování rozdělí.</param>
    ''' <remarks></remarks>
    Public Function RozdelUbytovani(DatumRozdeleni As Date, Odbavit As Boolean) As clsUbytovani
        If Not IsNew Then

            ' A split needs both dates and a split date strictly between them; a date on the start
            ' or end day returns Nothing.
            If Zacatek IsNot Nothing AndAlso Konec IsNot Nothing AndAlso DatumRozdeleni > Zacatek.Value AndAlso DatumRozdeleni < Konec.Value Then
                Return HotelDB.rozdelUbytovani(Me, DatumRozdeleni, Odbavit, False, "")
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Metoda stěhuje klnta do jiné místnosti a zaráveň vymění za jiného klienta. Tím se rozdělí právě probíhající ubytování jak stěhovaného tak umístěného klienta.
    ''' </summary>
    ''' <param name="UbytovaniVymenovane"></param>
    ''' <param name="DatumRozdeleni"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PrestehujVymenou(ByVal UbytovaniVymenovane As clsUbytovani, DatumRozdeleni As Date, Odbavit As Boolean) As ObjectModel.ObservableCollection(Of Integer)
        ' Both stays must be saved, and the date must fall inside both of them; it may equal
        ' either start but must be before either end.
        If Not IsNew And Not UbytovaniVymenovane.IsNew Then
            If Zacatek IsNot Nothing AndAlso Konec IsNot Nothing _
                AndAlso UbytovaniVymenovane.Zacatek IsNot Nothing AndAlso UbytovaniVymenovane.Konec IsNot Nothing _
                AndAlso DatumRozdeleni >= Zacatek.Value AndAlso DatumRozdeleni < Konec.Value _
                AndAlso DatumRozdeleni >= UbytovaniVymenovane.Zacatek.Value _
                AndAlso DatumRozdeleni < UbytovaniVymenovane.Konec.Value Then

                Dim ZmenenaUbytovani = HotelDB.PrestehujUbytovaniVymennou(Me, UbytovaniVymenovane, DatumRozdeleni, Odbavit)

                ' Checkout happens only when Odbavit is set and the swap returned exactly two IDs.
                If Odbavit AndAlso ZmenenaUbytovani IsNot Nothing AndAlso ZmenenaUbytovani.Count = 2 Then
                    Dim PV As New HotelDB.ParametryVyuctovani With {.ZesplatnitVse = False, .SplatneIhned = False, .MergeResultsBack = True}
                    ' Each stay is checked out at the split date only if it began before it; a
                    ' stay starting on that date has nothing to check out.
                    If Zacatek < DatumRozdeleni Then HotelDB.OdhlasUbytovani(Me, DatumRozdeleni, PV)
                    If UbytovaniVymenovane.Zacatek < DatumRozdeleni Then HotelDB.OdhlasUbytovani(UbytovaniVymenovane, DatumRozdeleni, PV)

                End If
                ' The IDs from the database layer are returned, or Nothing when the preconditions
                ' fail.
                Return ZmenenaUbytovani
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Tato metoda přestěhuje ubytování do pokoje a nijak nedělí ubytování. V rámci tohoto pokoje ubytování vede od místa dokud odcházející nezmizí z tohoto pokoje.
    ''' </summary>
    ''' <param name="Kam">Na pokoj (místo).</param>
    ''' <param name="Zacatek">Od kdy se ubytuje.</param>
    ''' <remarks></remarks>
    Public Sub PresunUbytovani(Kam As clsPokoj, Zacatek As Date)
        ' Only reservations and unoccupied beds can be moved this way; for other types the call
        ' does nothing.
        If IDkTypyUbytovani = TypyUbytovani.Rezervace Or IDkTypyUbytovani = TypyUbytovani.NeobsazeneLuzko Then
            HotelDB.PresunUbytovani(Me, Kam, Zacatek)
        End If
    End Sub


    Public Sub PosunZacatek(NovyZacatek As Date, Optional RusitSluzbyMimoUbytovani As Boolean = False)
        ' Same type restriction as PresunUbytovani, and the new start must be before the end;
        ' otherwise nothing happens.
        If (IDkTypyUbytovani = TypyUbytovani.Rezervace Or IDkTypyUbytovani = TypyUbytovani.NeobsazeneLuzko) AndAlso NovyZacatek < Konec Then

            HotelDB.PosunZacatekUbytovani(Me, NovyZacatek, RusitSluzbyMimoUbytovani)

        End If
    End Sub

    Public Sub PosunKonec(NovyKonec As Date, Optional RusitSluzbyMimoUbytovani As Boolean = False)
        ' Any type may move its end, but only to a day after the start; a missing Zacatek makes
        ' the test false.
        If NovyKonec > Zacatek Then
            HotelDB.PosunKonecUbytovani(Me, NovyKonec, RusitSluzbyMimoUbytovani)
        End If
    End Sub

    Public Function ZmenZacatekUbytovani(ByVal NovyZacatek As Date) As Boolean
        If Konec <= NovyZacatek Then
            Return False


        End If
        Return False
    End Function


    Public Function ZmenKonecUbytovani(ByVal NovyKonec As Date) As Boolean
        If Zacatek >= NovyKonec Then
            Return False

        End If
        Return False
    End Function

    ''' <summary>
    ''' The base cancel runs first, then the unoccupied beds belonging to this stay are removed.
    ''' </summary>
    Public Overrides Sub ZrusMe()
        MyBase.ZrusMe()
        HotelDB.ZrusNeobsazenaLuzka(Me)
    End Sub

#Region "Přístup přes ubytování"
#End Region

    Public Function VratPohledavky() As DataTable
        ' The claims are built into a DataTable by the database layer.
        Return HotelDB.VytvorDD(Me)
    End Function

    <Obsolete("Toto je divně napsané - použij variantu bez parametru.")>
    Public Sub ObsadNeobsazenaLuzka(Ubytovani As clsUbytovani)
        HotelDB.ObsadNeobsazenaLuzka(Ubytovani)
    End Sub
    ''' <summary>
    ''' Parameterless variant that acts on this stay itself.
    ''' </summary>
    Public Sub ObsadNeobsazenaLuzka()
        HotelDB.ObsadNeobsazenaLuzka(Me)
    End Sub

    <Obsolete("Toto je divně napsané - použij variantu bez parametru.")>
    Public Sub ZrusNeobsazenaLuzka(Ubytovani As clsUbytovani)
        HotelDB.ZrusNeobsazenaLuzka2(Ubytovani)
    End Sub
    ''' <summary>
    ''' Parameterless variant; like the obsolete overload it calls ZrusNeobsazenaLuzka2, not the
    ''' routine that ZrusMe uses.
    ''' </summary>
    Public Sub ZrusNeobsazenaLuzka()
        HotelDB.ZrusNeobsazenaLuzka2(Me)
    End Sub

    Public ReadOnly Property BarvaZvyrazneni As System.Windows.Media.Color
        Get
            Dim L = New List(Of String)
            ' The parameter is a comma-separated list of person type IDs, and membership is tested
            ' against this stay's person type ID.
            L.AddRange(Parametr.Hotel.TypyOsobPlaticiZaElektrinu.Hodnota.Split(","c))
            ' A person type outside the list gets yellow whatever the dates. Otherwise a running
            ' stay gets light green, an ended one light pink, and a future stay or one with a
            ' missing date white. Example: a list of 3,5 and type 4 gives yellow.
            If Not L.Contains(TypOsoby.ID) Then Return System.Windows.Media.Colors.Yellow
            If Zacatek IsNot Nothing AndAlso Konec IsNot Nothing AndAlso Zacatek <= Today AndAlso Konec >= Today Then Return System.Windows.Media.Colors.LightGreen

            If Zacatek IsNot Nothing AndAlso Konec IsNot Nothing AndAlso Konec < Today Then Return System.Windows.Media.Colors.LightPink
            Return System.Windows.Media.Colors.White
        End Get
    End Property


    Public Function VytvorNovouObjednavkuKUbytovani() As clsObjednavka
        ' After the call the order is read through Skupina, so Skupina must be set once the
        ' database layer returns.
        HotelDB.VytvorNovouObjednavkuKUbytovani(Me)
        Return Me.Skupina.Objednavka
    End Function

    Public Sub VlozDoSkupinyObjednavky(Skupina As clsSkupina)
        HotelDB.VlozUbytovaniDoSkupiny(Skupina, Me)
    End Sub
    Public Sub VyjmiZObjedanvky()
        HotelDB.VyjmiUbytovaniZObjednavky(Me)

    End Sub

    Public Sub VlozUbytovaniDoObjednavky(Objednavka As clsObjednavkaHotel)
        HotelDB.VlozUbytovaniDoObjednavky(Me, Objednavka)
    End Sub

#Region "Sloupce tabulky"

    ''' <summary>
    ''' Shared instance that exposes the column length limits.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    ''' <summary>
    ''' Builds the load settings; UpravLoadParams runs last, so its values win.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim P As LoadParams = Nothing
        P.LoadCommandForAllMembers = "SELECT * FROM Ubytovani WHERE 1=1"
        ' The empty initial load here is replaced by UpravLoadParams with the query for recent
        ' stays.
        P.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Ubytovani"
        P.PrimaryKeyNameForQuery = "ID"
        P.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        P.ConnectionName = "Hotel"
        P.TableName = "Ubytovani"
        P.HasValue = True
        P.HasColumnZmenil = True
        P.HasColumnZmeneno = True
        P.CollectionName = "colUbytovani"
        UpravLoadParams(P)
        Return P
    End Function

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public Property AlokovanoDo As Date?
        Get
            ' Nullable columns are read with CType to the nullable type; MenimHodnotuPropertky
            ' gates every scalar setter, and the row is written only when it returns True.
            Return CType(Me("AlokovanoDo"), Date?)
        End Get
        Set(value As Date?)
            If MenimHodnotuPropertky("AlokovanoDo", value) Then Me("AlokovanoDo") = value
        End Set
    End Property

    Public Property CelkovaCena As Decimal?
        Get
            Return CType(Me("CelkovaCena"), Decimal?)
        End Get
        Set(value As Decimal?)
            If MenimHodnotuPropertky("CelkovaCena", value) Then Me("CelkovaCena") = value
        End Set
    End Property

    Public Property Cena As Decimal
        Get
            ' Cena is converted with CDec, so the column is expected to hold a value.
            Return CDec(Me("Cena"))
        End Get
        Set(value As Decimal)
            If MenimHodnotuPropertky("Cena", value) Then Me("Cena") = value
        End Set
    End Property

    Public Property CenaZaMesicRucne As Decimal?
        Get
            Return CType(Me("CenaZaMesicRucne"), Decimal?)
        End Get
        Set(value As Decimal?)
            If MenimHodnotuPropertky("CenaZaMesicRucne", value) Then Me("CenaZaMesicRucne") = value
        End Set
    End Property

    Public Property CenaZaNocRucne As Decimal?
        Get
            Return CType(Me("CenaZaNocRucne"), Decimal?)
        End Get
        Set(value As Decimal?)
            If MenimHodnotuPropertky("CenaZaNocRucne", value) Then Me("CenaZaNocRucne") = value
        End Set
    End Property

    Public ReadOnly Property ID As Integer
        Get
            ' The primary key is read-only here; for a new row it comes from the save, as
            ' AlterSaveQuery refers to @ID.
            Return CInt(Me("ID"))
        End Get
    End Property

    Public Property Kapacita As clsKapacita
        Get
            ' Every foreign-key property follows this pattern: Nothing in the row gives Nothing,
            ' otherwise the ID is resolved in the shared collection. Setting Nothing writes
            ' DBNull. These setters write straight to the row without MenimHodnotuPropertky.
            If Me("IDKapacity") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsKapacita, Integer).GetItem(CInt(Me("IDKapacity")))
            End If
        End Get
        Set(value As clsKapacita)
            If value Is Nothing Then
                Me("IDKapacity") = DBNull.Value
            Else
                Me("IDKapacity") = value.ID
            End If
        End Set
    End Property

    <PopisParametru(657)>
    Public Property Klient As clsKlient
        Get
            If Me("IDKlienti") Is Nothing Then
                Return Nothing
            Else
                ' Klient and KlientPlatce resolve through the same client collection; Platce and
                ' JeNastavenPlatce combine them.
                Return TableBasedCollection(Of clsKlient, Integer).GetItem(CInt(Me("IDKlienti")))
            End If
        End Get
        Set(value As clsKlient)
            If value Is Nothing Then
                Me("IDKlienti") = DBNull.Value
            Else
                Me("IDKlienti") = value.ID
            End If
        End Set
    End Property

    <PopisParametru(700)>
    Public Property KlientPlatce As clsKlient
        Get
            If Me("IDKlientiPlatce") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsKlient, Integer).GetItem(CInt(Me("IDKlientiPlatce")))
            End If
        End Get
        Set(value As clsKlient)
            If value Is Nothing Then
                Me("IDKlientiPlatce") = DBNull.Value
            Else
                Me("IDKlientiPlatce") = value.ID
            End If
        End Set
    End Property

    Public ReadOnly Property kTypyUbytovani As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypyUbytovani))
        Get
            Return colTypyUbytovani.DejKolekci
        End Get
    End Property

    Public ReadOnly Property TypyUbytovaniPopis As String
        Get
            ' Finds the description whose ID matches the current type; an unknown type gives an
            ' empty string.
            Dim P = kTypyUbytovani.SingleOrDefault(Function(f) f.ID = IDkTypyUbytovani)
            If P IsNot Nothing Then
                Return P.Popis
            Else
                Return ""
            End If
        End Get
    End Property

    Public Property IDkTypyUbytovani As TypyUbytovani
        Get
            ' The type is stored as a single character: the enum value n is kept as Chr(n) and
            ' read back with Asc, which is why the column length is 1.
            Return CType(Asc(Me("IDkTypyUbytovani")), TypyUbytovani)
        End Get
        Set(value As TypyUbytovani)
            Me("IDkTypyUbytovani") = Chr(value)
        End Set
    End Property

    Public Property Pokoj As clsPokoj
        Get
            If Me("IDPokoje") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsPokoj, Integer).GetItem(CInt(Me("IDPokoje")))
            End If
        End Get
        Set(value As clsPokoj)
            If value Is Nothing Then
                Me("IDPokoje") = DBNull.Value
            Else
                Me("IDPokoje") = value.ID
            End If
        End Set
    End Property

    <PopisParametru(386)>
    Public Property ProvozBlok As clsProvoz
        Get
            If Me("IDProvozyBlok") Is Nothing Then
                Return Nothing
            Else
                ' Blocks are keyed by Short, unlike rooms and groups, which use Integer, so the ID
                ' is converted with CShort.
                Return TableBasedCollection(Of clsProvoz, Short).GetItem(CShort(Me("IDProvozyBlok")))
            End If
        End Get
        Set(value As clsProvoz)
            If value Is Nothing Then
                Me("IDProvozyBlok") = DBNull.Value
            Else
                Me("IDProvozyBlok") = value.ID
            End If
        End Set
    End Property

    Public Property Skupina As clsSkupina
        Get
            If Me("IDSkupiny") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsSkupina, Integer).GetItem(CInt(Me("IDSkupiny")))
            End If
        End Get
        Set(value As clsSkupina)
            If value Is Nothing Then
                Me("IDSkupiny") = DBNull.Value
            Else
                Me("IDSkupiny") = value.ID
            End If
        End Set
    End Property

    Public Property TypOsoby As clsTypOsoby
        Get
            If Me("IDTypyOsob") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsTypOsoby, Short).GetItem(CShort(Me("IDTypyOsob")))
            End If
        End Get
        Set(value As clsTypOsoby)
            If value Is Nothing Then
                Me("IDTypyOsob") = DBNull.Value
            Else
                Me("IDTypyOsob") = value.ID
            End If
        End Set
    End Property

    Public Property UcelCesty As clsUcelCesty
        Get
            If Me("IDUcelyCesty") Is Nothing Then
                Return Nothing
            Else
                ' Travel purposes are keyed by Byte.
                Return TableBasedCollection(Of clsUcelCesty, Byte).GetItem(CByte(Me("IDUcelyCesty")))
            End If
        End Get
        Set(value As clsUcelCesty)
            If value Is Nothing Then
                Me("IDUcelyCesty") = DBNull.Value
            Else
                Me("IDUcelyCesty") = value.ID
            End If
        End Set
    End Property

    <PopisParametru(596)>
    Public Property UzivatelZadal As clsUzivatel
        Get
            If Me("IDUzivateleZadal") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZadal")))
            End If
        End Get
        Set(value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZadal") = DBNull.Value
            Else
                Me("IDUzivateleZadal") = value.ID
            End If
        End Set
    End Property

    Public Property UzivatelZrusil As clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZrusil")))
            End If
        End Get
        Set(value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public Property Zadost As clsZadost
        Get
            If Me("IDZadosti") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsZadost, Integer).GetItem(CInt(Me("IDZadosti")))
            End If
        End Get
        Set(value As clsZadost)
            If value Is Nothing Then
                Me("IDZadosti") = DBNull.Value
            Else
                Me("IDZadosti") = value.ID
            End If
        End Set
    End Property

    Public Property Konec As Date?
        Get
            Return CType(Me("Konec"), Date?)
        End Get
        Set(value As Date?)
            If MenimHodnotuPropertky("Konec", value) Then Me("Konec") = value
        End Set
    End Property

    Public Property MesicniCeny As Boolean
        Get
            Return CBool(Me("MesicniCeny"))
        End Get
        Set(value As Boolean)
            If MenimHodnotuPropertky("MesicniCeny", value) Then Me("MesicniCeny") = value
        End Set
    End Property

    Public ReadOnly Property PoradiPokojeSkupina As Short?
        Get
            Return CType(Me("PoradiPokojeSkupina"), Short?)
        End Get
    End Property

    Public Property PoukazCK As String
        Get
            Return CStr(Me("PoukazCK"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("PoukazCK", value) Then
                ' Text longer than 50 characters is cut to 50, matching DelkyRetezcu.PoukazCK.
                If value IsNot Nothing Then value = Left(value, 50)
                Me("PoukazCK") = value
            End If
        End Set
    End Property

    Public Property Poznamka As String
        Get
            Return CStr(Me("Poznamka"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("Poznamka", value) Then
                ' Text is cut to 100 characters, matching DelkyRetezcu.Poznamka.
                If value IsNot Nothing Then value = Left(value, 100)
                Me("Poznamka") = value
            End If
        End Set
    End Property

    Public Property Pristylka As Boolean
        Get
            Return CBool(Me("Pristylka"))
        End Get
        Set(value As Boolean)
            If MenimHodnotuPropertky("Pristylka", value) Then Me("Pristylka") = value
        End Set
    End Property

    Public Property ProdlouzeniSplatnosti As Integer?
        Get
            Return CType(Me("ProdlouzeniSplatnosti"), Integer?)
        End Get
        Set(value As Integer?)
            If MenimHodnotuPropertky("ProdlouzeniSplatnosti", value) Then Me("ProdlouzeniSplatnosti") = value
        End Set
    End Property

    Public Property Sleva As Decimal?
        Get
            Return CType(Me("Sleva"), Decimal?)
        End Get
        Set(value As Decimal?)
            If MenimHodnotuPropertky("Sleva", value) Then Me("Sleva") = value
        End Set
    End Property

    Public Property Zacatek As Date?
        Get
            Return CType(Me("Zacatek"), Date?)
        End Get
        Set(value As Date?)
            If MenimHodnotuPropertky("Zacatek", value) Then Me("Zacatek") = value
        End Set
    End Property

    Public Property Zadano As Date?
        Get
            Return CType(Me("Zadano"), Date?)
        End Get
        Set(value As Date?)
            If MenimHodnotuPropertky("Zadano", value) Then Me("Zadano") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            ' No Nothing check: the column is converted with CShort directly, so it is expected to
            ' be filled.
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Public Property Zruseno As Date?
        Get
            Return CType(Me("Zruseno"), Date?)
        End Get
        Set(value As Date?)
            If MenimHodnotuPropertky("Zruseno", value) Then Me("Zruseno") = value
        End Set
    End Property

    ''' <summary>
    ''' Maps a changed column to the properties to raise. The type column also raises its
    ''' description, and every unlisted column maps to a property of the same name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDKapacity"
                Return {"Kapacita"}
            Case "IDKlienti"
                Return {"Klient"}
            Case "IDKlientiPlatce"
                Return {"KlientPlatce"}
            Case "IDkTypyUbytovani"
                Return {"IDkTypyUbytovani", "TypyUbytovaniPopis"}
            Case "IDPokoje"
                Return {"Pokoj"}
            Case "IDProvozyBlok"
                Return {"ProvozBlok"}
            Case "IDSkupiny"
                Return {"Skupina"}
            Case "IDTypyOsob"
                Return {"TypOsoby"}
            Case "IDUcelyCesty"
                Return {"UcelCesty"}
            Case "IDUzivateleZadal"
                Return {"UzivatelZadal"}
            Case "IDUzivateleZrusil"
                Return {"UzivatelZrusil"}
            Case "IDZadosti"
                Return {"Zadost"}
            Case Else
                Return {ColumnName}
        End Select
    End Function

    ''' <summary>
    ''' Maximum lengths of the text columns, exposed through MaximalniDelka; the Friend constructor
    ''' keeps creation inside this assembly.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property IDkTypyUbytovani As Integer
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property PoukazCK As Integer
            Get
                Return 50
            End Get
        End Property

        Public ReadOnly Property Poznamka As Integer
            Get
                Return 100
            End Get
        End Property
    End Class

#End Region
End Class
