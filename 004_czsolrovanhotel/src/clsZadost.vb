' Wraps one row of the Zadosti table from the "Hotel" connection as an object whose properties
' read and write its columns, with foreign-key columns resolved to shared collection items.
' GetLoadParams builds the table's load settings and then passes them through UpravLoadParams,
' which narrows the initial load and changes the load type. Changing the client pulls in gender
' and preferred dorm and room, and raises notifications for the client-dependent values.
' Accommodations and bonuses are loaded lazily and cached, and their collection events raise
' change notifications for the derived properties. Status changes go through HotelDB and then
' update the shared clsZadost table.
Imports System.Collections.ObjectModel
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports cz.solrovan.sys.clsKlient

Public Class clsZadost
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Lazily filled cache for the Ubytovani property; it stays Nothing until that property is
    ''' first read on a saved item.
    ''' </summary>
    Private mUbytovani As vcolUbytovani

    ''' <summary>
    ''' Runs at the end of GetLoadParams, so the values set here replace the SmallStatic load type
    ''' and the "TOP 0" initial load set there.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        MyBase.UpravLoadParams(LoadParams)

        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        ' Limits the initial load to requests filed within the last 365 days, counted from today
        ' when the parameters are built.
        LoadParams.LoadCommandForInitialLoad = _
            "SELECT * FROM Zadosti WHERE DatumPodani>" & NotNull(Date.Today.AddDays(-365I))
    End Sub

    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        Return {"Klient"}
    End Function

    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)

        ' TranslateColumnNameToProperty maps the IDKlienti column to "Klient", which is the name
        ' this case matches.
        Select Case PropertyName
            Case "Klient"
                If Klient IsNot Nothing Then
                    ' Gender is copied from the client each time a client is set, overwriting any
                    ' earlier value.
                    Me.Pohlavi = Klient.Pohlavi
                    ' Bonusy, BonusyProZobrazeni and BodyZaDojezdnost are all computed from
                    ' Klient, so bindings must be told they changed too.
                    OnPropertyChanged("Bonusy")
                    OnPropertyChanged("BonusyProZobrazeni")
                    OnPropertyChanged("BodyZaDojezdnost")

                    Dim Ubytovani As clsUbytovani = Klient.AktualniUbytovani
                    If Ubytovani IsNot Nothing Then
                        ' The preferred dorm and room are only filled when empty, so a value
                        ' already chosen on the request survives a change of client.
                        If Me.ProvozPrefKolej Is Nothing Then
                            'Pokud není zadaná preferovaná kolej, pak nastav tu,
                            'pokud které osoba aktuálně bydlí.
                            Me.ProvozPrefKolej = Ubytovani.ProvozBlok.ProvozSkupina
                        End If
                        If Me.PokojPref Is Nothing Then
                            'Obdobně u pokoje.
                            Me.PokojPref = Ubytovani.Pokoj
                        End If
                    End If
                End If
        End Select
    End Sub

    Public Overloads ReadOnly Property Ubytovani() As vcolUbytovani
        Get
            ' An unsaved request has no ID to load accommodations by, so it reports Nothing
            ' instead of an empty collection.
            If Me.IsNew Then Return Nothing
            ' Loads once per object; the handler is attached only on this first load, so it is
            ' never subscribed twice.
            If mUbytovani Is Nothing Then
                colUbytovani.NactiUbytovani(Me)
                mUbytovani = colUbytovani.DejUbytovani(Me)

                AddHandler mUbytovani.CollectionChanged, AddressOf mUbytovani_CollectionChanged
            End If
            Return mUbytovani
        End Get
    End Property

    Public ReadOnly Property AktualniUbytovani() As clsUbytovani
        Get
            ' The last entry in the accommodation collection is treated as the current one; with
            ' none, or on a new item, the result is Nothing.
            If Me.Ubytovani IsNot Nothing AndAlso Me.Ubytovani.Count > 0 Then
                Return Me.Ubytovani.Last
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property Pokoj() As clsPokoj
        Get
            ' Same rule as AktualniUbytovani: the room of the last accommodation, or Nothing when
            ' there is none.
            If Me.Ubytovani Is Nothing OrElse Me.Ubytovani.Count = 0 Then Return Nothing
            Return Me.Ubytovani.Last.Pokoj
        End Get
    End Property

    Public ReadOnly Property BodyZaDojezdnost() As Integer
        Get
            ' Gives 0 points without a client or without an address; otherwise looks up the
            ' travel-distance row for the address's CastObce and the Poradnik's DojezdnostiMisto
            ' and returns its Body.
            If Klient IsNot Nothing AndAlso Klient.Adresa IsNot Nothing Then
                Return colDojezdnosti.DejDojezdnost(Klient.Adresa.CastObce, Poradnik.DojezdnostiMisto).Body
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property Rezervace() As Boolean
        Get
            'Má žádost nějaké ubytování, je tedy rezervace?
            Return Not Me.Ubytovani Is Nothing AndAlso Me.Ubytovani.Count > 0
        End Get
    End Property

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            ' Produces text such as "Nazev | CeleJmeno" from the Poradnik and client.
            Return Poradnik.Nazev & " | " & Klient.CeleJmeno
        End Get
    End Property

    Protected Overrides Sub OnNewItem()
        MyBase.OnNewItem()
        'Přednastavení
        Me.UzivatelZadal = clsJadroISKAM.GetJadro.PrihlasenyUzivatel
    End Sub

    Public Overrides Sub SaveMe()
        ' The base save runs first so the row has its ID before the points are recalculated by
        ' that ID.
        MyBase.SaveMe()
        PrepocitejBodyCelkem()
    End Sub

    ''' <summary>
    ''' Přepočítá součet hodnot pole Bod z tabulky Bonusy pro tuto žádost a uloží je do pole žádosti BodyCelkem
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PrepocitejBodyCelkem()
        ' The filter is built from the ID, e.g. ID 42 gives "Z.ID=42"; the returned rows are then
        ' merged into the shared clsZadost table.
        Dim tmpTable As DataTable = HotelDB.PrepocitejBodyZadosti("Z.ID=" & ID)
        TableBasedCollection(Of clsZadost, Integer).UpdateSharedTable(tmpTable)
    End Sub

    Public ReadOnly Property TypOsobyProRezervaci() As clsTypOsoby
        Get
            ' A special person type set on the request takes precedence; otherwise the Poradnik's
            ' default type is used.
            If TypOsobySpecialni IsNot Nothing Then
                Return TypOsobySpecialni
            Else
                Return Poradnik.TypOsoby
            End If
        End Get
    End Property

#Region "Stavové metody"
    ''' <summary>
    ''' The transition is done in two HotelDB steps, from Nerozhodnuta to PredbezneUspokojena and
    ''' then to the satisfied state; the third argument is the starting state, fixed here and the
    ''' request's current state in the other transitions.
    ''' </summary>
    Public Sub ZmenNaUspokojenou()
        ' HotelDB works on a list of IDs, so a one-element list carrying only this request is
        ' passed.
        Dim vybrane As New ObservableCollection(Of Integer)
        vybrane.Add(ID)
        HotelDB.ZadostiNaPredbezneUspokojene(Poradnik, vybrane, StavyZadosti.Nerozhodnuta)
        HotelDB.ZadostiNaUspokojene(Poradnik, vybrane, StavyZadosti.PredbezneUspokojena)
        ' The change is made through HotelDB rather than through this row, so the shared table is
        ' updated afterwards.
        TableBasedCollection(Of clsZadost, Integer).UpdateSharedTable()
    End Sub

    Public Sub ZmenNaNerozhodnutou()
        Dim vybrane As New ObservableCollection(Of Integer)
        vybrane.Add(ID)
        HotelDB.ZadostiNaNerozhodnute(Poradnik, vybrane, IDkStavyZadosti)
        TableBasedCollection(Of clsZadost, Integer).UpdateSharedTable()
    End Sub

    Public Sub ZmenNaZamitnutou()
        Dim vybrane As New ObservableCollection(Of Integer)
        vybrane.Add(ID)
        ' Rejection from this method always passes an empty note.
        HotelDB.ZadostiNaZamitnute(Poradnik, vybrane, IDkStavyZadosti, "")
        TableBasedCollection(Of clsZadost, Integer).UpdateSharedTable()
    End Sub

    Public Sub ZmenNaZrusenou(ByVal Poznamka As String)
        Dim vybrane As New ObservableCollection(Of Integer)
        vybrane.Add(ID)
        ' The caller's note is passed through with the cancellation, unlike ZmenNaZamitnutou.
        HotelDB.ZadostiNaZrusene(Poradnik, vybrane, IDkStavyZadosti, Poznamka)
        TableBasedCollection(Of clsZadost, Integer).UpdateSharedTable()
    End Sub
#End Region

    Public ReadOnly Property Bonusy() As vcolBonusy
        Get
            ' A Static local in an instance property keeps one value per object. Once loaded
            ' it is returned until the object's Klient changes.
            Static mBonusy As vcolBonusy = Nothing
            Static mBonusyIDKlienta As Integer = 0
            If Klient IsNot Nothing Then
                ' Reloads when nothing is cached yet or when the client ID differs from the one
                ' the cache was built for; the initial 0 therefore never blocks the first load.
                If mBonusy Is Nothing OrElse mBonusyIDKlienta <> Klient.ID Then
                    ' The old collection's handler is removed before replacing it, so a discarded
                    ' collection no longer raises BonusyProZobrazeni.
                    If mBonusy IsNot Nothing Then RemoveHandler mBonusy.CollectionChanged, AddressOf Bonusy_Changed
                    colBonusy.NactiBonusy(Klient, Poradnik)
                    mBonusy = colBonusy.DejBonusy(Klient, Poradnik)
                    mBonusyIDKlienta = Klient.ID

                    AddHandler mBonusy.CollectionChanged, AddressOf Bonusy_Changed
                End If
            Else
                ' Without a client an empty bonus collection is returned and the cache is left
                ' untouched.
                Return colBonusy.DejPrazdneBonusy
            End If
            Return mBonusy
        End Get
    End Property

    Public ReadOnly Property VsechnyBonusy() As vcolBonusy
        Get
            ' Same caching scheme as Bonusy, with its own cache and client ID, but filled from
            ' DejVsechnyBonusy.
            Static mVsechnyBonusy As vcolBonusy = Nothing
            Static mVsechnyBonusyIDKlienta As Integer = 0
            If Klient IsNot Nothing Then
                If mVsechnyBonusy Is Nothing OrElse mVsechnyBonusyIDKlienta <> Klient.ID Then
                    If mVsechnyBonusy IsNot Nothing Then RemoveHandler mVsechnyBonusy.CollectionChanged, AddressOf Bonusy_Changed
                    colBonusy.NactiBonusy(Klient, Poradnik)
                    mVsechnyBonusy = colBonusy.DejVsechnyBonusy(Klient, Poradnik)
                    mVsechnyBonusyIDKlienta = Klient.ID

                    AddHandler mVsechnyBonusy.CollectionChanged, AddressOf Bonusy_Changed
                End If
            Else
                Return colBonusy.DejPrazdneBonusy
            End If
            Return mVsechnyBonusy
        End Get
    End Property

    Public ReadOnly Property BonusyProZobrazeni() As String
        Get
            ' Joins each bonus's TypBonusu.Zkratka with single spaces, e.g. abbreviations "A" and
            ' "B" give "A B"; no bonuses give an empty string.
            Return Join(Bonusy.Select(Function(x) x.TypBonusu.Zkratka).ToArray, " ")
        End Get
    End Property

    Private Sub Bonusy_Changed(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Any add or removal in a cached bonus collection changes the joined display text.
        OnPropertyChanged("BonusyProZobrazeni")
    End Sub

    Private Sub mUbytovani_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Rezervace and Pokoj both depend on the accommodation collection's count and last item.
        OnPropertyChanged("Rezervace")
        OnPropertyChanged("Pokoj")
    End Sub

    Public ReadOnly Property PlanovanaDelkaUbytovani() As Integer
        Get
            If Me.PlanDo.HasValue AndAlso Me.PlanOd.HasValue Then
                ' Whole days between PlanOd and PlanDo, e.g. 1 September to 30 September gives 29;
                ' CInt rounds fractional days to the nearest integer, halves to even, so 2.5 days
                ' gives 2.
                Return CInt(Me.PlanDo.Value.Subtract(Me.PlanOd.Value).TotalDays)
            Else
                ' Either date missing yields 0 rather than Nothing.
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Převod nazvů polí z clsUbytovani do jmen těchto polí na žádosti, používá se při tvorbě vlastních struktur tabulek.
    ''' </summary>
    ''' <param name="NazevPole">Název pole v clsUbytovani</param>
    ''' <returns>Název pole žádosti, pokud nemá odpovídající název pole na žádosti, pak "" (prázdný string)</returns>
    ''' <remarks></remarks>
    Public Function PrekladNazvuUbytovaniNaZadost(ByVal NazevPole As String) As String
        'pokud má žádost aktuální ubytování, přesměruj property na aktualní ubytování (ne na žádost)
        If AktualniUbytovani IsNot Nothing Then
            ' With a current accommodation the path is redirected to it, e.g. "clsUbytovani/Pokoj"
            ' becomes "clsZadost/AktualniUbytovani/Pokoj", and the table below is not used.
            Return NazevPole.Replace("clsUbytovani", "clsZadost/AktualniUbytovani")
        End If

        ' Without a current accommodation only these prefixes can be translated, e.g.
        ' "clsUbytovani/Zacatek" gives "clsZadost/PlanOd"; any other field gives "".
        Dim prevody As New Dictionary(Of String, String)
        prevody.Add("clsUbytovani/Zacatek", "clsZadost/PlanOd")
        prevody.Add("clsUbytovani/Konec", "clsZadost/PlanDo")
        ' KlientPlatce must be tried before Klient, because "clsUbytovani/KlientPlatce" also
        ' starts with "clsUbytovani/Klient" and would otherwise become "clsZadost/KlientPlatce".
        prevody.Add("clsUbytovani/KlientPlatce", "clsZadost/Klient")
        prevody.Add("clsUbytovani/Platce", "clsZadost/Klient")
        prevody.Add("clsUbytovani/Klient", "clsZadost/Klient")
        prevody.Add("clsUbytovani/ProvozBlok/ProvozSkupina", "clsZadost/PridelenaKolej")
        prevody.Add("clsUbytovani/DelkaUbytovani", "clsZadost/PlanovanaDelkaUbytovani")
        prevody.Add("clsUbytovani/TypOsoby", "clsZadost/TypOsobyProRezervaci")
        prevody.Add("clsUbytovani/Kolej", "clsZadost/ProvozPridKolej")

        For Each prevod As KeyValuePair(Of String, String) In prevody
            ' The first matching prefix in the loop wins and the rest are not checked.
            If NazevPole.StartsWith(prevod.Key) Then Return NazevPole.Replace(prevod.Key, prevod.Value)
        Next

        Return ""
    End Function

    ''' <summary>
    ''' One shared instance serves every request, exposed through MaximalniDelka.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu


    ''' <summary>
    ''' Načtení parametrů pro NactiMe, načítá se při změně konkrétním dbWhere
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams
        ' Base settings for the Zadosti table; UpravLoadParams is applied at the end and may
        ' change them.
        Dim mLoadParams As New LoadParams
        'SELECT pro lad. kompletní datovou strukturu položky i s potřebnými daty
        mLoadParams.LoadCommandForAllMembers = "SELECT * FROM Zadosti WHERE 1=1"
        'SELECT načítající PK po Save raw (do datové struktury staci načíst pouze ID)
        mLoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Zadosti"
        ' ID is the key used to find the row again after a save.
        mLoadParams.PrimaryKeyNameForQuery = "ID"
        mLoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic

        mLoadParams.ConnectionName = "Hotel"
        mLoadParams.TableName = "Zadosti"

        mLoadParams.HasValue = True 'potřeba DBNull
        mLoadParams.HasColumnZmenil = True
        mLoadParams.HasColumnZmeneno = True
        mLoadParams.CollectionName = "colZadosti"

        Me.UpravLoadParams(mLoadParams)
        Return mLoadParams
    End Function

    ''' <summary>
    ''' Direct calls are flagged by the Obsolete attribute; instances are meant to come from the
    ''' collection's GetItem.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        'sem nic nedávej!!! Sem patří jen init specifické pro objekt
        'univerzální init všech objektů dávej do Seda v sekci definic
    End Sub

    ''' <summary>
    ''' Column length limits published to callers; they match the one-character state code and the
    ''' truncation done in the Pohlavi, Kolonka and Poznamka setters.
    ''' </summary>
    Public Class DelkyRetezcu
        ''' <summary>
        ''' Friend constructor, so instances are only created inside this assembly, here by mDelky.
        ''' </summary>
        Friend Sub New()
        End Sub

        Public ReadOnly Property IDkStavyZadosti() As Integer
            Get
                Return 1
            End Get
        End Property
        Public ReadOnly Property Pohlavi() As Integer
            Get
                Return 1
            End Get
        End Property
        Public ReadOnly Property Kolonka() As Integer
            Get
                Return 1
            End Get
        End Property
        Public ReadOnly Property Poznamka() As Integer
            Get
                ' Same limit as the Left(value, 300) in the Poznamka setter.
                Return 300
            End Get
        End Property
    End Class
    Public ReadOnly Property MaximalniDelka() As clsZadost.DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property
    Public Property AktivniDo As DateTime?
        Get
            Return Me("AktivniDo")
        End Get
        Set(value As DateTime?)
            ' When MenimHodnotuPropertky returns False the column is not written; the same pattern
            ' guards the other value setters.
            If Not Me.MenimHodnotuPropertky("AktivniDo", value) Then Exit Property
            Me("AktivniDo") = value
        End Set
    End Property
    ''' <summary>
    ''' Počet bodů za dojezdnost místo studia nebo volitelný dojezdnostní bod
    ''' </summary>
    Public Property Body As Integer?
        Get
            Return Me("Body")
        End Get
        Set(value As Integer?)
            If Not Me.MenimHodnotuPropertky("Body", value) Then Exit Property
            Me("Body") = value
        End Set
    End Property
    Public Property BydliVCR As Boolean
        Get
            Return Me("BydliVCR")
        End Get
        Set(value As Boolean)
            If Not Me.MenimHodnotuPropertky("BydliVCR", value) Then Exit Property
            Me("BydliVCR") = value
        End Set
    End Property
    Public Property DatumPodani As Date
        Get
            Return Me("DatumPodani")
        End Get
        Set(value As Date)
            If Not Me.MenimHodnotuPropertky("DatumPodani", value) Then Exit Property
            Me("DatumPodani") = value
        End Set
    End Property
    ''' <summary>
    ''' Read-only here; the value comes from the database row.
    ''' </summary>
    Public ReadOnly Property ID() As Integer
        Get
            Return Me("ID")
        End Get
    End Property
    Public Property Klient As clsKlient
        Get
            ' Reads the client ID from IDKlienti and resolves it through the shared clsKlient
            ' collection.
            If Me("IDKlienti") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsKlient, Integer).GetItem(Me("IDKlienti"))
        End Get
        Set(value As clsKlient)
            ' Nothing is stored as DBNull and any client as its ID; unlike the value setters,
            ' these reference setters write without calling MenimHodnotuPropertky.
            If value Is Nothing Then
                Me("IDKlienti") = DBNull.Value
            Else
                Me("IDKlienti") = value.ID
            End If
        End Set
    End Property
    Public ReadOnly Property kStavyZadosti As ReadOnlyCollection(Of clsPopisEnumu(Of StavyZadosti))
        Get
            ' Returns the shared list of state descriptions rather than a per-request copy.
            Return colStavyZadosti.DejKolekci
        End Get
    End Property
    Public ReadOnly Property StavyZadostiPopis As String
        Get
            ' Finds the description whose ID equals the current state, or "" when none matches;
            ' SingleOrDefault throws if more than one matches.
            Dim tmpStavZadosti As clsPopisEnumu(Of StavyZadosti) = Me.kStavyZadosti.SingleOrDefault(Function(f As clsPopisEnumu(Of StavyZadosti)) f.ID = Me.IDkStavyZadosti)
            If tmpStavZadosti IsNot Nothing Then Return tmpStavZadosti.Popis Else Return ""
        End Get
    End Property
    Public Property IDkStavyZadosti As StavyZadosti
        Get
            ' The state is kept in the column as one character and converted with Asc, e.g. a
            ' stored "N" reads back as 78.
            Return Asc(Me("IDkStavyZadosti"))
        End Get
        Set(value As StavyZadosti)
            ' Chr turns the enum value into the single stored character, the length 1 that
            ' DelkyRetezcu gives for this column.
            Me("IDkStavyZadosti") = Chr(value)
        End Set
    End Property

    ''' <summary>
    ''' Filled automatically from the client's current accommodation when a client is set and this
    ''' is still empty.
    ''' </summary>
    Public Property PokojPref As clsPokoj
        Get
            If Me("IDPokojePref") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsPokoj, Integer).GetItem(Me("IDPokojePref"))
        End Get
        Set(value As clsPokoj)
            If value Is Nothing Then
                Me("IDPokojePref") = DBNull.Value
            Else
                Me("IDPokojePref") = value.ID
            End If
        End Set
    End Property
    Public Property Poradnik As clsPoradnik
        Get
            ' Poradnik IDs are Short, unlike the Integer client and room IDs.
            If Me("IDPoradniky") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsPoradnik, Short).GetItem(Me("IDPoradniky"))
        End Get
        Set(value As clsPoradnik)
            If value Is Nothing Then
                Me("IDPoradniky") = DBNull.Value
            Else
                Me("IDPoradniky") = value.ID
            End If
        End Set
    End Property
    <PopisParametru(1370)> _
    Public Property ProvozNahrKolej As clsProvoz
        Get
            If Me("IDProvozyNahrKolej") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsProvoz, Short).GetItem(Me("IDProvozyNahrKolej"))
        End Get
        Set(value As clsProvoz)
            If value Is Nothing Then
                Me("IDProvozyNahrKolej") = DBNull.Value
            Else
                Me("IDProvozyNahrKolej") = value.ID
            End If
        End Set
    End Property
    <PopisParametru(1371)> _
    Public Property ProvozPrefKolej As clsProvoz
        Get
            If Me("IDProvozyPrefKolej") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsProvoz, Short).GetItem(Me("IDProvozyPrefKolej"))
        End Get
        Set(value As clsProvoz)
            If value Is Nothing Then
                Me("IDProvozyPrefKolej") = DBNull.Value
            Else
                Me("IDProvozyPrefKolej") = value.ID
            End If
        End Set
    End Property
    <PopisParametru(1373)> _
    Public Property ProvozPridKolej As clsProvoz
        Get
            If Me("IDProvozyPridKolej") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsProvoz, Short).GetItem(Me("IDProvozyPridKolej"))
        End Get
        Set(value As clsProvoz)
            If value Is Nothing Then
                Me("IDProvozyPridKolej") = DBNull.Value
            Else
                Me("IDProvozyPridKolej") = value.ID
            End If
        End Set
    End Property
    ''' <summary>
    ''' When set, TypOsobyProRezervaci returns this instead of the Poradnik's type.
    ''' </summary>
    Public Property TypOsobySpecialni As clsTypOsoby
        Get
            If Me("IDTypyOsobSpecialni") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsTypOsoby, Short).GetItem(Me("IDTypyOsobSpecialni"))
        End Get
        Set(value As clsTypOsoby)
            If value Is Nothing Then
                Me("IDTypyOsobSpecialni") = DBNull.Value
            Else
                Me("IDTypyOsobSpecialni") = value.ID
            End If
        End Set
    End Property
    ''' <summary>
    ''' OnNewItem fills this with the logged-in user.
    ''' </summary>
    Public Property UzivatelZadal As clsUzivatel
        Get
            If Me("IDUzivateleZadal") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsUzivatel, Short).GetItem(Me("IDUzivateleZadal"))
        End Get
        Set(value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZadal") = DBNull.Value
            Else
                Me("IDUzivateleZadal") = value.ID
            End If
        End Set
    End Property
    Public Property Kolonka As String
        Get
            Return Me("Kolonka")
        End Get
        Set(value As String)
            If Not Me.MenimHodnotuPropertky("Kolonka", value) Then Exit Property
            ' The check runs on the untruncated value and only then is it cut to one character,
            ' e.g. "abc" is stored as "a".
            If value IsNot Nothing Then value = Left(value, 1)
            Me("Kolonka") = value
        End Set
    End Property
    Public Property KredityCelk As Integer?
        Get
            Return Me("KredityCelk")
        End Get
        Set(value As Integer?)
            If Not Me.MenimHodnotuPropertky("KredityCelk", value) Then Exit Property
            Me("KredityCelk") = value
        End Set
    End Property
    Public Property KredityPosl As Integer?
        Get
            Return Me("KredityPosl")
        End Get
        Set(value As Integer?)
            If Not Me.MenimHodnotuPropertky("KredityPosl", value) Then Exit Property
            Me("KredityPosl") = value
        End Set
    End Property
    Public Property Percentil As Integer?
        Get
            Return Me("Percentil")
        End Get
        Set(value As Integer?)
            If Not Me.MenimHodnotuPropertky("Percentil", value) Then Exit Property
            Me("Percentil") = value
        End Set
    End Property
    Public Property PlanDo As DateTime?
        Get
            Return Me("PlanDo")
        End Get
        Set(value As DateTime?)
            If Not Me.MenimHodnotuPropertky("PlanDo", value) Then Exit Property
            Me("PlanDo") = value
        End Set
    End Property
    Public Property PlanOd As DateTime?
        Get
            Return Me("PlanOd")
        End Get
        Set(value As DateTime?)
            If Not Me.MenimHodnotuPropertky("PlanOd", value) Then Exit Property
            Me("PlanOd") = value
        End Set
    End Property
    Public Property Pohlavi As String
        Get
            Return Me("Pohlavi")
        End Get
        Set(value As String)
            If Not Me.MenimHodnotuPropertky("Pohlavi", value) Then Exit Property
            ' OnPropertyChanged also writes this from the client's gender whenever a client is
            ' set.
            If value IsNot Nothing Then value = Left(value, 1)
            Me("Pohlavi") = value
        End Set
    End Property
    Public Property Poznamka As String
        Get
            Return Me("Poznamka")
        End Get
        Set(value As String)
            If Not Me.MenimHodnotuPropertky("Poznamka", value) Then Exit Property
            ' Longer notes are cut to 300 characters, e.g. a 350-character note stores only its
            ' first 300.
            If value IsNot Nothing Then value = Left(value, 300)
            Me("Poznamka") = value
        End Set
    End Property

    Public Property Prumer As Double?
        Get
            Return Me("Prumer")
        End Get
        Set(value As Double?)
            If Not Me.MenimHodnotuPropertky("Prumer", value) Then Exit Property
            Me("Prumer") = value
        End Set
    End Property
    Public Property Uspokojeno As DateTime?
        Get
            Return Me("Uspokojeno")
        End Get
        Set(value As DateTime?)
            If Not Me.MenimHodnotuPropertky("Uspokojeno", value) Then Exit Property
            Me("Uspokojeno") = value
        End Set
    End Property
    Public Property VystavenoPotvrzeniOUbytovaniVizum As DateTime?
        Get
            Return Me("VystavenoPotvrzeniOUbytovaniVizum")
        End Get
        Set(value As DateTime?)
            If Not Me.MenimHodnotuPropertky("VystavenoPotvrzeniOUbytovaniVizum", value) Then Exit Property
            Me("VystavenoPotvrzeniOUbytovaniVizum") = value
        End Set
    End Property
    Public Property ZadaOVizum As Boolean
        Get
            Return Me("ZadaOVizum")
        End Get
        Set(value As Boolean)
            If Not Me.MenimHodnotuPropertky("ZadaOVizum", value) Then Exit Property
            Me("ZadaOVizum") = value
        End Set
    End Property
    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property
    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            ' Resolves the user ID in the Zmenil column through the shared clsUzivatel collection.
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(Me("Zmenil"))
        End Get
    End Property
    ''' <summary>
    ''' Turns a changed column name into the property names to notify, so bindings see Klient rather
    ''' than IDKlienti.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDKlienti"
                Return {"Klient"}
            Case "IDkStavyZadosti"
                ' A state change also changes the state description, so both names are returned.
                Return {"IDkStavyZadosti", "StavyZadostiPopis"}
            Case "IDPokojePref"
                Return {"PokojPref"}
            Case "IDPoradniky"
                Return {"Poradnik"}
            Case "IDProvozyNahrKolej"
                Return {"ProvozNahrKolej"}
            Case "IDProvozyPrefKolej"
                Return {"ProvozPrefKolej"}
            Case "IDProvozyPridKolej"
                Return {"ProvozPridKolej"}
            Case "IDTypyOsobSpecialni"
                Return {"TypOsobySpecialni"}
            Case "IDUzivateleZadal"
                Return {"UzivatelZadal"}
            Case Else
                ' Columns whose property has the same name pass through unchanged, e.g. "PlanOd"
                ' gives {"PlanOd"}.
                Return {ColumnName}
        End Select
    End Function

End Class
