' Extends the hotel-order record, a data row loaded from ObjednavkyHotel, with totals, text
' summaries and print-template data built from its groups, stays and services. Most figures are
' read from SkupinyProTisk when a dialog has set it and from the lazily created Skupiny otherwise,
' so setting that list changes what the totals and trees report. ZpracujCestu is the entry point
' for templates: it maps a path to a builder that finds or creates one "clsObjednavkaHotel" child
' under the given node and appends item nodes from HotelDB queries. Order statistics are held in a
' single shared cache entry that stays valid for three seconds, and ZpracujCestu fills that cache
' ahead of the plain Statistiky getter.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Public Class clsObjednavkaHotel
    Inherits DataRowBasedObject
    Implements IObjektProSablonu

    ''' <summary>
    ''' Statistiky objednávky ubytování.
    ''' </summary>
    ''' <remarks>Používáme globální statický objekt - jednoprvkový cache. Viz metoda DejStatistiku.</remarks>
    Public Class StatistikaObjednavkyUbytovani
        ''' <summary>
        ''' One cache entry shared by the whole process. It holds the last statistics built, for one
        ''' order ID at a time, and both DejStatistiku and DejStatistikuInterval read and replace
        ''' it.
        ''' </summary>
        Private Shared mStatistika As StatistikaObjednavkyUbytovani
        ''' <summary>
        ''' Time that the caller passed when mStatistika was last rebuilt. It is compared with the
        ''' next caller's time to decide whether the cached entry is still valid.
        ''' </summary>
        Private Shared mTimeStamp As Date
        Private mLuzkodny As Integer
        Private mPokojodny As Integer

        ''' <summary>
        ''' One row of per-service statistics. Nazev is the service name and Pocet is its count,
        ''' taken from the Pocet column.
        ''' </summary>
        Public Structure StatistikaSluzby
            Public Nazev As String
            Public Pocet As Integer
        End Structure

        ''' <summary>
        ''' Despite the field names, this list receives rows with Sluzby=1 and Neskryte=0.
        ''' mSluzbyNeskryte receives the rows with Neskryte=1, so every service row goes into
        ''' exactly one of the two lists.
        ''' </summary>
        Private mSluzbyVsechny As New Collection
        Private mSluzbyNeskryte As New Collection
        ''' <summary>
        ''' The order ID this instance was built for. DejStatistiku sets it after construction and
        ''' compares it to decide whether the cache can be reused.
        ''' </summary>
        Private mIDObjednavka As Integer

        ''' <summary>
        ''' Private, so instances are created only through the shared getters. Any failure in the
        ''' recalculation is logged and then rethrown unchanged.
        ''' </summary>
        Private Sub New(ByVal IDObjednavky As Integer)
            Try
                PrepocitejStatistiku(IDObjednavky, Nothing)
            Catch ex As Exception
                clsLogError.LogError(ex)
                Throw
            End Try
        End Sub

        Private Sub New(ByVal IDObjednavky As Integer, ByVal WherePohledavky As String)
            Try
                PrepocitejStatistiku(IDObjednavky, WherePohledavky)
            Catch ex As Exception
                clsLogError.LogError(ex)
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Returns the cached statistics or rebuilds them without a receivables filter. The cache
        ''' is rebuilt when it is empty, when the order ID differs, or when TimeStamp is more than 3
        ''' whole seconds after the stored time. For example, with a stored time of 10:00:00, a call
        ''' at 10:00:03 reuses the cache and a call at 10:00:04 rebuilds it. A TimeStamp earlier
        ''' than the stored one never counts as expired. A reused entry may have been built by
        ''' DejStatistikuInterval with a filter.
        ''' </summary>
        Public Shared Function DejStatistiku(ByVal IDObjednavky As Integer, ByVal TimeStamp As Date) As StatistikaObjednavkyUbytovani
            Try
                If mStatistika Is Nothing OrElse DateDiff(DateInterval.Second, mTimeStamp, TimeStamp) > 3 OrElse _
                      mStatistika.mIDObjednavka <> IDObjednavky Then
                    mStatistika = New StatistikaObjednavkyUbytovani(IDObjednavky)
                    mStatistika.mIDObjednavka = IDObjednavky
                    mTimeStamp = TimeStamp
                End If
                Return mStatistika
            Catch ex As Exception
                clsLogError.LogError(ex)
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Same cache rule as DejStatistiku, but a rebuild passes WherePohledavky to the query.
        ''' Because the cache is shared, a call within 3 seconds for the same order returns the
        ''' existing entry, whatever filter it was built with. ZpracujCestu relies on this so that
        ''' the template's later Statistiky read returns the filtered result.
        ''' </summary>
        Public Shared Function DejStatistikuInterval(ByVal IDObjednavky As Integer, ByVal TimeStamp As Date, ByVal WherePohledavky As String) As StatistikaObjednavkyUbytovani
            Try
                If mStatistika Is Nothing OrElse DateDiff(DateInterval.Second, mTimeStamp, TimeStamp) > 3 OrElse _
                      mStatistika.mIDObjednavka <> IDObjednavky Then
                    mStatistika = New StatistikaObjednavkyUbytovani(IDObjednavky, WherePohledavky)
                    mStatistika.mIDObjednavka = IDObjednavky
                    mTimeStamp = TimeStamp
                End If
                Return mStatistika
            Catch ex As Exception
                clsLogError.LogError(ex)
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Reads name/count rows for the order and splits them up. The row named Luzkodny sets the
        ''' bed-nights count and the row named Pokojodny sets the room-nights count; if several rows
        ''' match, the last one wins. Service rows are sorted into the two lists by the Neskryte
        ''' flag. When the table is null or empty, nothing changes, so a new instance keeps zero
        ''' counts and empty lists. The counts are read as Decimal and stored in Integer fields.
        ''' </summary>
        Public Sub PrepocitejStatistiku(ByVal IDObjednavky As Integer, ByVal WherePohledavky As String)
            Try
                Dim DT As DataTable = HotelDB.DejStatistikuObjednavky(IDObjednavky, WherePohledavky)
                If Not DT Is Nothing AndAlso DT.Rows.Count > 0 Then
                    Dim DR As DataRow
                    Dim DR0() As DataRow = DT.Select("Nazev='Luzkodny'")
                    For Each DR In DR0
                        mLuzkodny = CType(DR("Pocet"), Decimal)
                    Next
                    DR0 = DT.Select("Nazev='Pokojodny'")
                    For Each DR In DR0
                        mPokojodny = CType(DR("Pocet"), Decimal)
                    Next
                    ' The lists are cleared before filling so that a repeated recalculation on the
                    ' same instance does not add duplicate services.
                    mSluzbyVsechny.Clear()
                    DR0 = DT.Select("Sluzby=1 AND Neskryte=0")
                    For Each DR In DR0
                        Dim S As StatistikaSluzby
                        S.Nazev = CType(DR("Nazev"), String)
                        S.Pocet = CType(DR("Pocet"), Decimal)
                        mSluzbyVsechny.Add(S)
                    Next
                    mSluzbyNeskryte.Clear()
                    DR0 = DT.Select("Sluzby=1 AND Neskryte=1")
                    For Each DR In DR0
                        Dim S As StatistikaSluzby
                        S.Nazev = CType(DR("Nazev"), String)
                        S.Pocet = CType(DR("Pocet"), Decimal)
                        mSluzbyNeskryte.Add(S)
                    Next
                End If
            Catch ex As Exception
                clsLogError.LogError(ex)
                Throw
            End Try
        End Sub

        Public ReadOnly Property Luzkodny() As Integer
            Get
                Return mLuzkodny
            End Get
        End Property

        Public ReadOnly Property Pokojodny() As Integer
            Get
                Return mPokojodny
            End Get
        End Property

        ''' <summary>
        ''' Builds "Name: count" pairs separated by ", " and strips the final separator. For
        ''' example, services A with 2 and B with 3 give "A: 2, B: 3". With no services the result
        ''' is the empty string, because the length check stops the trim.
        ''' </summary>
        Public ReadOnly Property SluzbyVsechny() As String
            Get
                Dim mS As String = ""
                Dim S As StatistikaSluzby
                For Each S In mSluzbyVsechny
                    mS &= S.Nazev & ": " & S.Pocet & ", "
                Next
                If mS.Length >= 2 Then
                    Return mS.Substring(0, mS.Length - 2)
                End If
                Return mS
            End Get
        End Property

        Public ReadOnly Property SluzbyNeskryte() As String
            Get
                Dim mS As String = ""
                Dim S As StatistikaSluzby
                For Each S In mSluzbyNeskryte
                    mS &= S.Nazev & ": " & S.Pocet & ", "
                Next
                If mS.Length >= 2 Then
                    Return mS.Substring(0, mS.Length - 2)
                End If
                Return mS
            End Get
        End Property


    End Class

    ''' <summary>
    ''' When this is set, the counts, prices, addresses and the group tree use it instead of
    ''' Skupiny. Setting it back to Nothing restores the full set of groups. Only the setter raises
    ''' a change notification.
    ''' </summary>
    Private mSkupinyProTisk As List(Of clsSkupina)   'jen pro použití uvnitř dialogů
    Public Property SkupinyProTisk() As List(Of clsSkupina)
        Get
            Return mSkupinyProTisk
        End Get
        Set(ByVal value As List(Of clsSkupina))
            mSkupinyProTisk = value
            OnPropertyChanged("SkupinyProTisk")
        End Set
    End Property

    ''' <summary>
    ''' Lists the names of the distinct ProvozBlok objects used by the groups, one per block ID,
    ''' joined with ", ". Groups with no block are skipped. Unlike the address variant, this always
    ''' reads Skupiny and ignores SkupinyProTisk.
    ''' </summary>
    Public ReadOnly Property PouziteKoleje() As String
        Get
            Dim mD As New Dictionary(Of Short, String)
            For Each S As clsSkupina In Skupiny
                If Not S.ProvozBlok Is Nothing AndAlso Not mD.ContainsKey(S.ProvozBlok.ID) Then
                    mD.Add(S.ProvozBlok.ID, S.ProvozBlok.Nazev)
                End If
            Next
            Return String.Join(", ", mD.Values)
        End Get
    End Property

    ''' <summary>
    ''' Builds one text per distinct block ID and joins the texts with "; ". Each text starts with
    ''' the block name, then adds the street and, when a postal code exists, ", PSC City". Without a
    ''' postal code it adds only ", City". For example, name N, street S, code 11000 and city M give
    ''' "N, S, 11000 M". Empty parts are omitted along with their separators.
    ''' </summary>
    Public ReadOnly Property PouziteKolejeSAdresou() As String
        Get
            Dim mD As New Dictionary(Of Short, String)
            For Each S As clsSkupina In If(SkupinyProTisk Is Nothing, Skupiny, SkupinyProTisk)
                If Not S.ProvozBlok Is Nothing AndAlso Not mD.ContainsKey(S.ProvozBlok.ID) Then
                    Dim Text As String = S.ProvozBlok.Nazev
                    If Not S.ProvozBlok.Adresa Is Nothing Then
                        If Not String.IsNullOrEmpty(S.ProvozBlok.Adresa.Ulice) Then
                            Text &= ", " & S.ProvozBlok.Adresa.Ulice
                        End If
                        If Not S.ProvozBlok.Adresa.PSC Is Nothing AndAlso Not String.IsNullOrEmpty(S.ProvozBlok.Adresa.PSC.PSC) Then
                            Text &= ", " & S.ProvozBlok.Adresa.PSC.PSC & If(S.ProvozBlok.Adresa.Obec Is Nothing OrElse String.IsNullOrEmpty(S.ProvozBlok.Adresa.Obec.Mesto), "", " " & S.ProvozBlok.Adresa.Obec.Mesto)
                        Else
                            Text &= If(S.ProvozBlok.Adresa.Obec Is Nothing OrElse String.IsNullOrEmpty(S.ProvozBlok.Adresa.Obec.Mesto), "", ", " & S.ProvozBlok.Adresa.Obec.Mesto)
                        End If
                    End If
                    mD.Add(S.ProvozBlok.ID, Text)
                End If
            Next
            Return String.Join("; ", mD.Values)
        End Get
    End Property

    ''' <summary>
    ''' Total persons over the active group set, which is SkupinyProTisk when set and Skupiny
    ''' otherwise. An empty set gives 0.
    ''' </summary>
    Public ReadOnly Property PocetOsob() As Integer
        Get
            Dim mVal As Integer = 0
            If SkupinyProTisk Is Nothing Then
                For Each S As clsSkupina In Skupiny
                    mVal += S.PocetOsob
                Next
            Else
                For Each S As clsSkupina In SkupinyProTisk
                    mVal += S.PocetOsob
                Next
            End If
            Return mVal
        End Get
    End Property

    ''' <summary>
    ''' Total rooms, added up over the same group set that PocetOsob uses.
    ''' </summary>
    Public ReadOnly Property PocetPokoju() As Integer
        Get
            Dim mVal As Integer = 0

            If SkupinyProTisk Is Nothing Then
                For Each S As clsSkupina In Skupiny
                    mVal += S.PocetPokoju
                Next
            Else
                For Each S As clsSkupina In SkupinyProTisk
                    mVal += S.PocetPokoju
                Next
            End If
            Return mVal
        End Get
    End Property

    ''' <summary>
    ''' Names from HotelDB.DejPouziteMenzy for this record's ID, joined with "," and no space. A
    ''' null table gives the empty string.
    ''' </summary>
    Public ReadOnly Property PouziteMenzy() As String
        Get
            Dim mList As New List(Of String)
            Dim DT As DataTable = HotelDB.DejPouziteMenzy(ID)
            If Not DT Is Nothing Then
                Dim mRow As DataRow
                For Each mRow In DT.Rows
                    mList.Add(CType(mRow("Nazev"), String))
                Next
            End If
            Return String.Join(",", mList)
        End Get
    End Property

    ''' <summary>
    ''' Chooses between two Roos.GRS texts depending on Objednavka.PlatbaFakturou. It assumes
    ''' Objednavka is not Nothing.
    ''' </summary>
    Public ReadOnly Property ZpusobUhrady() As String
        Get
            If Objednavka.PlatbaFakturou Then
                Return Roos.GRS(795)
            Else
                Return Roos.GRS(793)
            End If
        End Get
    End Property

    ' <potrebne_pro_sablony_tisku>
    Public ReadOnly Property SkupinyProSablony() As Integer
        Get
            ' These ...ProSablony properties return only the ID. Their names match the paths
            ' "clsObjednavkaHotel/<name>" that ZpracujCestu handles, and the actual template data
            ' is built there.
            Return ID
        End Get
    End Property

    Public ReadOnly Property SkupinyProSablony2() As Integer
        Get
            Return ID
        End Get
    End Property

    Public ReadOnly Property SkupinyProSablony3() As Integer
        Get
            Return ID
        End Get
    End Property

    Public ReadOnly Property SluzbyProSablony() As Integer
        Get
            Return ID
        End Get
    End Property

    Public ReadOnly Property StravovaciSluzbyProSablony() As Integer
        Get
            Return ID
        End Get
    End Property


    ''' <summary>
    ''' Backing field for Skupiny. It is created on first access and kept for the lifetime of this
    ''' object.
    ''' </summary>
    Private mSkupiny As vcolSkupiny


    Public ReadOnly Property Skupiny() As vcolSkupiny
        Get
            ' Created once, for the linked order. The handler relays any change in the group
            ' collection as a PocetOsob change only; totals such as PocetPokoju and the price
            ' raise no notification through this path.
            If mSkupiny Is Nothing Then
                mSkupiny = New vcolSkupiny(Objednavka)

                AddHandler mSkupiny.PropertyChanged, _
                        Sub()
                            OnPropertyChanged("PocetOsob")
                        End Sub
            End If
            Return mSkupiny
        End Get
    End Property

    ''' <summary>
    ''' Použij tuto metodu vždy, když potřebuješ vyvolat len vazbu na skupinu
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property SkupinyProBooking() As colSkupiny
        Get
            ' Asks colSkupiny for the groups of the linked order on every access. It does not
            ' reuse the mSkupiny instance.
            Return colSkupiny.DejSkupinyObjednavky(Objednavka)
        End Get
    End Property

    Public ReadOnly Property Skupiny2() As vcolSkupiny
        Get
            ' A Static local in an instance property is kept per object. The collection is built
            ' on the first read and returned unchanged afterwards, separately from Skupiny.
            Static mSkupiny2 As vcolSkupiny = New vcolSkupiny(Objednavka)
            Return mSkupiny2
        End Get
    End Property

    Public ReadOnly Property UhrazenoAvizy() As Decimal
        Get
            ' Sums Castka over all payment notices for the linked order. Each amount goes through
            ' CInt before it is added, so the total is a whole number.
            Return colAviza.DejAviza(Objednavka).Sum(Function(x) CInt(IIf(True, x.Castka, 0)))
        End Get
    End Property

    Public ReadOnly Property UbytovaniProSablony() As String
        Get
            Return CStr(ID)
        End Get
    End Property
    Public ReadOnly Property UbytovaniProSablonySNeobsazenymiLuzky() As String
        Get
            Return CStr(ID)
        End Get
    End Property

    Public ReadOnly Property Ubytovani() As vcolUbytovani
        Get
            ' The filter is the comma-separated list of group IDs, for example "5,8". Each read
            ' reloads colUbytovani with the current filter. The returned vcolUbytovani is a Static
            ' local, so it is built once per object, sorted by Zacatek and Konec, with the filter
            ' from that first read.
            Dim mFiltr As String = String.Join(",", From S As clsSkupina In Skupiny Select S.ID)
            'pokud se velikost prasti zmeni, 
            'musi se vcolUbytovani updatovat i z jednotlivych dialogu
            If String.IsNullOrEmpty(mFiltr) Then
                mFiltr = ""
            End If
            colUbytovani.NactiUbytovani("IDSkupiny IN (" & mFiltr & ") AND Zruseno IS NULL")
            Static mUbytovani As vcolUbytovani = New vcolUbytovani("IDSkupiny IN (" & mFiltr & ") AND Zruseno IS NULL", "Zacatek, Konec")
            Return mUbytovani
        End Get
    End Property
    Public ReadOnly Property Statistiky() As StatistikaObjednavkyUbytovani
        Get
            ' Goes through the shared three-second cache and passes Now as the timestamp. It is
            ' keyed by Objednavka.ID, not by this record's ID.
            Return StatistikaObjednavkyUbytovani.DejStatistiku(Objednavka.ID, Now)
        End Get
    End Property

    Private Const NazevUzluSkupiny As String = "PolozkaSkupina"

    ''' <summary>
    ''' Dispatches a template path to its tree builder; unknown paths return False. For the
    ''' Statistiky path with extra parameters, it first rebuilds the shared statistics with
    ''' DalsiParametry as the receivables filter. A Statistiky read within the next three seconds
    ''' then returns those filtered figures. DalsiParametry is also passed on as WherePohledavky to
    ''' the group-2/3 and stay builders.
    ''' </summary>
    Public Function ZpracujCestu(ByVal Cesta As String, ByRef Uzel As clsUzelDatProSablonu, ByVal DalsiParametry As Object) As Boolean Implements sys.IObjektProSablonu.ZpracujCestu
        If Cesta.Contains("clsObjednavkaHotel/Statistiky") And Not DalsiParametry Is Nothing Then
            'vyvola dgetter statistiky i s WherePohledavky
            StatistikaObjednavkyUbytovani.DejStatistikuInterval(Objednavka.ID, Now, DalsiParametry)
        End If
        Select Case Cesta
            Case "clsObjednavkaHotel/SkupinyProSablony"
                Return ZpracujSkupinyObjednavky(Uzel)
            Case "clsObjednavkaHotel/SkupinyProSablony2"
                Return ZpracujSkupinyObjednavky2(Uzel, DalsiParametry)
            Case "clsObjednavkaHotel/SkupinyProSablony3"
                Return ZpracujSkupinyObjednavky3(Uzel, DalsiParametry)
            Case "clsObjednavkaHotel/UbytovaniProSablony"
                Return ZpracujUbytovaniObjednavky(Uzel, False, DalsiParametry)
            Case "clsObjednavkaHotel/UbytovaniProSablonySNeobsazenymiLuzky"
                Return ZpracujUbytovaniObjednavky(Uzel, True, DalsiParametry)
            Case "clsObjednavkaHotel/SluzbyProSablony"
                Return ZpracujSluzbyObjednavky(Uzel)
            Case "clsObjednavkaHotel/StravovaciSluzbyProSablony"
                Return ZpracujUbytovaciSluzbyStravovaniObjednavky(Uzel)
            Case Else
                Return False
        End Select
    End Function

    Private Function ZpracujSkupinyObjednavky(ByRef Uzel As clsUzelDatProSablonu) As Boolean
        Try
            ' Reuses an existing "clsObjednavkaHotel" child so that several paths fill one shared
            ' object node. SingleOrDefault throws if there is more than one such child, and the
            ' catch turns that into the generic error.
            Dim UzelObjektu As clsUzelDatProSablonu = (From U As clsUzelDatProSablonu In Uzel.Potomci Where U.NazevParametru = "clsObjednavkaHotel").SingleOrDefault
            If UzelObjektu Is Nothing Then
                UzelObjektu = New clsUzelDatProSablonu("clsObjednavkaHotel", Nothing)
                Uzel.Potomci.Add(UzelObjektu)
            End If
            ' Adds one "PolozkaSkupina" node per group of the active set. Each node gets six
            ' children, with dates as short date strings and an empty string where the person type
            ' or room type is missing.
            For Each S As clsSkupina In If(SkupinyProTisk Is Nothing, Skupiny, SkupinyProTisk)
                Dim UzelSkupina As New clsUzelDatProSablonu(NazevUzluSkupiny, Nothing)
                UzelObjektu.Potomci.Add(UzelSkupina)
                UzelSkupina.Potomci.Add(New clsUzelDatProSablonu("PocetOsob", S.PocetOsob))
                UzelSkupina.Potomci.Add(New clsUzelDatProSablonu("PocetPokoju", S.PocetPokoju))
                UzelSkupina.Potomci.Add(New clsUzelDatProSablonu("Zacatek", S.Zacatek.ToShortDateString))
                UzelSkupina.Potomci.Add(New clsUzelDatProSablonu("Konec", S.Konec.ToShortDateString))
                If S.TypOsoby IsNot Nothing Then
                    UzelSkupina.Potomci.Add(New clsUzelDatProSablonu("TypOsoby", S.TypOsoby.Nazev))
                Else
                    UzelSkupina.Potomci.Add(New clsUzelDatProSablonu("TypOsoby", ""))
                End If
                If S.Kapacita IsNot Nothing AndAlso S.Kapacita.TypPokoje IsNot Nothing Then
                    UzelSkupina.Potomci.Add(New clsUzelDatProSablonu("TypPokoje", S.Kapacita.TypPokoje.Nazev))
                Else
                    UzelSkupina.Potomci.Add(New clsUzelDatProSablonu("TypPokoje", ""))
                End If
            Next
            Return True
        Catch ex As Exception
            ' The original exception is not included in the message, so its details are lost here.
            ' This differs from ZpracujSkupinyObjednavky2, which appends ex.Message.
            Throw New Exception("Chyba při vytváření stromu SkupinyObjednavky")
        End Try
    End Function

    ''' <summary>
    ''' Group lines of the order as DejPolozkySkupiny gives them: stay dates, or with WherePohledavky
    ''' the billing rows of the matching receivables. SCenouZaNoc adds the price per night.
    ''' </summary>
    Private Function ZpracujSkupinyObjednavky2(ByRef Uzel As clsUzelDatProSablonu, ByVal WherePohledavky As String, Optional ByVal SCenouZaNoc As Boolean = False) As Boolean
        Try
            Dim UzelObjektu As clsUzelDatProSablonu = (From U As clsUzelDatProSablonu In Uzel.Potomci Where U.NazevParametru = "clsObjednavkaHotel").SingleOrDefault
            If UzelObjektu Is Nothing Then
                UzelObjektu = New clsUzelDatProSablonu("clsObjednavkaHotel", Nothing)
                Uzel.Potomci.Add(UzelObjektu)
            End If
            ' Rows come from HotelDB.DejPolozkySkupiny rather than from the group objects. A null
            ' date becomes the empty string, and PocetNoci is always added. CenaZaNoc is added
            ' only when SCenouZaNoc is True and is written unformatted, as read from the row.
            For Each P As PolozkaSkupiny In PolozkySkupiny(WherePohledavky, SCenouZaNoc)
                Dim UzelSkupina As New clsUzelDatProSablonu(NazevUzluSkupiny, Nothing)
                UzelObjektu.Potomci.Add(UzelSkupina)
                UzelSkupina.Potomci.Add(New clsUzelDatProSablonu("PocetOsob", CStr(P.PocetOsob)))
                UzelSkupina.Potomci.Add(New clsUzelDatProSablonu("PocetPokoju", CStr(P.PocetPokoju)))
                UzelSkupina.Potomci.Add(New clsUzelDatProSablonu("Zacatek", If(P.Zacatek.HasValue, P.Zacatek.Value.ToShortDateString, "")))
                UzelSkupina.Potomci.Add(New clsUzelDatProSablonu("Konec", If(P.Konec.HasValue, P.Konec.Value.ToShortDateString, "")))
                UzelSkupina.Potomci.Add(New clsUzelDatProSablonu("TypOsoby", If(P.TypOsoby, "")))
                UzelSkupina.Potomci.Add(New clsUzelDatProSablonu("TypPokoje", If(P.TypPokoje, "")))
                UzelSkupina.Potomci.Add(New clsUzelDatProSablonu("PocetNoci", CStr(P.PocetNoci)))
                If SCenouZaNoc Then UzelSkupina.Potomci.Add(New clsUzelDatProSablonu("CenaZaNoc", If(P.CenaZaNoc, "")))
            Next
            Return True
        Catch ex As Exception
            Throw New Exception("Chyba při vytváření stromu SkupinyObjednavky:" & vbCrLf & ex.Message)
        End Try
    End Function

    Private Function ZpracujSkupinyObjednavky3(ByRef Uzel As clsUzelDatProSablonu, ByVal WherePohledavky As String) As Boolean
        ' Variant used for SkupinyProSablony3: the same tree as variant 2, plus the price per
        ' night.
        Return ZpracujSkupinyObjednavky2(Uzel, WherePohledavky, True)
    End Function


    ''' <summary>
    ''' Adds one "PolozkaUbytovani" node per stay row. When ZobrazitNeobsazenaLuzka is True, the
    ''' rows are requested with unoccupied beds included. Blok, Pokoj and Klient are cast straight
    ''' to String, null dates become the empty string, and CelkovaCena is formatted through
    ''' ConvMoney.
    ''' </summary>
    Private Function ZpracujUbytovaniObjednavky(ByRef Uzel As clsUzelDatProSablonu, ByVal ZobrazitNeobsazenaLuzka As Boolean, ByVal WherePohledavky As String) As Boolean
        Try
            Dim UzelObjektu As clsUzelDatProSablonu = (From U As clsUzelDatProSablonu In Uzel.Potomci Where U.NazevParametru = "clsObjednavkaHotel").SingleOrDefault
            If UzelObjektu Is Nothing Then
                UzelObjektu = New clsUzelDatProSablonu("clsObjednavkaHotel", Nothing)
                Uzel.Potomci.Add(UzelObjektu)
            End If
            Dim CM As New ConvMoney

            For Each DR As DataRow In HotelDB.DejUbytovaniSkupiny(Me, ZobrazitNeobsazenaLuzka, WherePohledavky).Rows
                Dim UzelPolozky As New clsUzelDatProSablonu("PolozkaUbytovani", Nothing)
                UzelObjektu.Potomci.Add(UzelPolozky)
                UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Blok", CType(DR("Blok"), String)))
                UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Pokoj", CType(DR("Pokoj"), String)))
                UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Klient", CType(DR("Klient"), String)))

                If IsDBNull(DR("Zacatek")) Then
                    UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Zacatek", ""))
                Else
                    UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Zacatek", CType(DR("Zacatek"), Date).ToShortDateString))
                End If
                If IsDBNull(DR("Konec")) Then
                    UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Konec", ""))
                Else
                    UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Konec", CType(DR("Konec"), Date).ToShortDateString))
                End If

                UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Cena", CM.Convert(DR("CelkovaCena"))))
            Next

            Return True
        Catch ex As Exception
            Throw New Exception("Chyba při vytváření stromu UbytovaniObjednavky:" & vbCrLf & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Do dat vsechny agregované sluzby
    ''' </summary>
    Private Function ZpracujSluzbyObjednavky(ByRef Uzel As clsUzelDatProSablonu) As Boolean
        Try
            Dim UzelObjektu As clsUzelDatProSablonu = (From U As clsUzelDatProSablonu In Uzel.Potomci Where U.NazevParametru = "clsObjednavkaHotel").SingleOrDefault
            If UzelObjektu Is Nothing Then
                UzelObjektu = New clsUzelDatProSablonu("clsObjednavkaHotel", Nothing)
                Uzel.Potomci.Add(UzelObjektu)
            End If
            Dim CM As New ConvMoney

            ' The empty type code asks HotelDB for all services, whereas the catering variant
            ' passes "STR".
            Dim DT As DataTable = DejAgregovaneSluzbyObjednavky()

            ' An empty or null table adds no item nodes but still returns True, so the object node
            ' exists even when there are no services.
            If Not DT Is Nothing AndAlso DT.Rows.Count > 0 Then
                For Each DR As DataRow In DT.Rows
                    Dim UzelPolozky As New clsUzelDatProSablonu("PolozkaSluzba", Nothing)
                    UzelObjektu.Potomci.Add(UzelPolozky)
                    ' Each column is checked for DBNull separately, so a missing value yields an
                    ' empty string in its node instead of an exception.
                    If Not IsDBNull(DR("Nazev")) Then
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Sluzba", CType(DR("Nazev"), String)))
                    Else
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Sluzba", ""))
                    End If
                    If Not IsDBNull(DR("Pocet")) Then
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Pocet", CStr(DR("Pocet"))))
                    Else
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Pocet", ""))
                    End If
                    If Not IsDBNull(DR("Zacatek")) Then
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Zacatek", CType(DR("Zacatek"), Date).ToShortDateString))
                    Else
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Zacatek", ""))
                    End If
                    If Not IsDBNull(DR("Konec")) Then
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Konec", CType(DR("Konec"), Date).ToShortDateString))
                    Else
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Konec", ""))
                    End If
                    If Not IsDBNull(DR("Cena")) Then
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Cena", CM.Convert(CDec(DR("Cena")))))
                    Else
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Cena", ""))
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            Throw New Exception("Chyba při vytváření stromu SluzbyObjednavky")
        End Try
    End Function

    ''' <summary>
    ''' Do dat pridej ubytovací služby skupiny a stravovani.
    ''' </summary>
    ''' <param name="Uzel"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ZpracujUbytovaciSluzbyStravovaniObjednavky(ByRef Uzel As clsUzelDatProSablonu) As Boolean
        Try
            Dim UzelObjektu As clsUzelDatProSablonu = (From U As clsUzelDatProSablonu In Uzel.Potomci Where U.NazevParametru = "clsObjednavkaHotel").SingleOrDefault
            If UzelObjektu Is Nothing Then
                UzelObjektu = New clsUzelDatProSablonu("clsObjednavkaHotel", Nothing)
                Uzel.Potomci.Add(UzelObjektu)
            End If
            Dim CM As New ConvMoney

            ' Same node layout and null handling as ZpracujSluzbyObjednavky. Both use the node
            ' name "PolozkaSluzba", and only the data source differs.
            Dim DT As DataTable = DejAgregovaneStravovaciSluzbyObjednavky()

            If Not DT Is Nothing AndAlso DT.Rows.Count > 0 Then
                For Each DR As DataRow In DT.Rows
                    Dim UzelPolozky As New clsUzelDatProSablonu("PolozkaSluzba", Nothing)
                    UzelObjektu.Potomci.Add(UzelPolozky)
                    If Not IsDBNull(DR("Nazev")) Then
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Sluzba", CType(DR("Nazev"), String)))
                    Else
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Sluzba", ""))
                    End If
                    If Not IsDBNull(DR("Pocet")) Then
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Pocet", CStr(DR("Pocet"))))
                    Else
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Pocet", ""))
                    End If
                    If Not IsDBNull(DR("Zacatek")) Then
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Zacatek", CType(DR("Zacatek"), Date).ToShortDateString))
                    Else
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Zacatek", ""))
                    End If
                    If Not IsDBNull(DR("Konec")) Then
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Konec", CType(DR("Konec"), Date).ToShortDateString))
                    Else
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Konec", ""))
                    End If
                    If Not IsDBNull(DR("Cena")) Then
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Cena", CM.Convert(CDec(DR("Cena")))))
                    Else
                        UzelPolozky.Potomci.Add(New clsUzelDatProSablonu("Cena", ""))
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            Throw New Exception("Chyba při vytváření stromu UbytovaciSluzbyStravovaniObjednavky")
        End Try
    End Function

    Public Sub PrepoctiCenuUbytovani()
        ' The recalculation is scoped by a condition on the Sk alias, restricted to this record's
        ' linked order.
        HotelDB.PrepoctiCenuUbytovani("Sk.IDObjednavky=" & Objednavka.ID)
    End Sub
    ''' <summary>
    ''' Vrati vsechny sluzby pro vsechny skupiny jako agregovanou tabulku.
    ''' </summary>
    Private Function DejAgregovaneSluzbyObjednavky() As DataTable
        Return HotelDB.DejSluzbyObjednavky(Me, "")
    End Function

    ''' <summary>
    ''' Vrati pouze stravovaci sluzby pro vsechny skupiny jako agregovanou tabulku.
    ''' </summary>
    ''' <remarks></remarks>
    Private Function DejAgregovaneStravovaciSluzbyObjednavky() As DataTable
        Return HotelDB.DejSluzbyObjednavky(Me, "STR")
    End Function

    ''' <summary>
    ''' Does nothing for an unsaved record. A result of -1 shows an information dialog and changes
    ''' nothing, while 0 throws. Any other result refreshes the shared stay and group tables first
    ''' and then reloads this object, so the reloaded state and the cached collections agree.
    ''' </summary>
    Public Sub ZamitniObjednavku()
        If Not IsNew Then
            Dim mResult As Integer = HotelDB.zamitniObjednavku(Me)
            If mResult = -1 Then
                'Objednavku nelze zamitnout, existuje vazba na interni doklady
                clsJadroISKAM.GetJadro.InfoDialog(Roos.GRS(4016))
            ElseIf mResult = 0 Then
                Throw New Exception("Neznámý stav při zamítáni objednávky ubytování.")
            Else
                'Jinak dojde k uspesne akci a updatne se cache kolekci.
                TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable()
                TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable()
                ReloadMe()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Friend hook for related objects. It raises both the numeric and the formatted price so that
    ''' bindings to either one refresh.
    ''' </summary>
    Friend Sub OnCelkovaCenaObjednavkyChanged()
        OnPropertyChanged("CelkovaCenaObjednavky")
        OnPropertyChanged("CelkovaCenaObjednavkyFormatovana")
    End Sub

    ''' <summary>
    ''' Vrati celkovou cenu vsech skupin v objednavce.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property CelkovaCenaObjednavky() As Decimal
        Get
            ' Groups with a Zruseno value count as 0. Each remaining price goes through CInt
            ' before it is summed, for example 100.4 and 200.6 give 100 + 201 = 301.
            If SkupinyProTisk Is Nothing Then
                Return Skupiny.Sum(Function(s) CInt(IIf(s.Zruseno.HasValue, 0, s.CelkovaCena)))
            Else
                Return SkupinyProTisk.Sum(Function(S) CInt(IIf(S.Zruseno.HasValue, 0, S.CelkovaCena)))
            End If
        End Get
    End Property

    Public ReadOnly Property CelkovaCenaObjednavkyFormatovana() As String
        Get
            Dim CM As New ConvMoney
            ' Uses the ConvFunction form of Convert with the other three arguments left as
            ' Nothing.
            Return CStr(CType(CM, ConvFunction).Convert(CelkovaCenaObjednavky, Nothing, Nothing, Nothing))
        End Get
    End Property

    Public ReadOnly Property DatumSplatnostiObjednavky() As Date
        Get
            ' Always returns the current date when read. It is not stored with the order.
            Return Date.Today
        End Get
    End Property


    ''' <summary>
    ''' Overload without the per-night price, used when only the stay dates and counts are needed.
    ''' </summary>
    Private Function PolozkySkupiny(ByVal WherePohledavky As String) As List(Of PolozkaSkupiny)
        Return PolozkySkupiny(WherePohledavky, False)
    End Function

    ''' <summary>
    ''' Vrati polozky skupin pro pohledavky objednavky.
    ''' Pokud je SCenouZaNoc = True, pak se Cena ve vysledne tabulce 
    ''' vztahuje k cene za noc, viz clasa PolozkaSkupiny.
    ''' </summary>
    ''' <param name="WherePohledavky"></param>
    ''' <param name="SCenouZaNoc"></param>
    Private Function PolozkySkupiny(ByVal WherePohledavky As String, ByVal SCenouZaNoc As Boolean) As List(Of PolozkaSkupiny)
        Dim mList As New List(Of PolozkaSkupiny)
        ' Each DataTable row becomes one PolozkaSkupiny wrapper. A null table gives an empty list,
        ' never Nothing.
        mList = New List(Of PolozkaSkupiny)
        Dim DT As DataTable = HotelDB.DejPolozkySkupiny(Me, WherePohledavky, SCenouZaNoc)
        If Not DT Is Nothing Then
            Dim DR As DataRow
            For Each DR In DT.Rows
                mList.Add(New PolozkaSkupiny(DR))
            Next
        End If
        Return mList
    End Function

    Public Class PolozkaSkupiny
        Inherits DataRowBasedObject
        ''' <summary>
        ''' Wraps one row of the DejPolozkySkupiny result. Every property turns DBNull into Nothing,
        ''' so callers must check HasValue or test for Nothing.
        ''' </summary>
        Friend Sub New(ByVal DR As DataRow)
            MyBase.New(DR)
        End Sub

        Public ReadOnly Property PocetOsob() As Integer?
            Get
                If IsDBNull(mRow("PocetOsob")) Then
                    Return Nothing
                Else
                    Return CType(mRow("PocetOsob"), Integer)
                End If
            End Get
        End Property
        Public ReadOnly Property PocetPokoju() As Integer?
            Get
                If IsDBNull(mRow("PocetPokoju")) Then
                    Return Nothing
                Else
                    Return CType(mRow("PocetPokoju"), Integer)
                End If
            End Get
        End Property

        Public ReadOnly Property Zacatek() As Date?
            Get
                If IsDBNull(mRow("Zacatek")) Then
                    Return Nothing
                Else
                    Return CType(mRow("Zacatek"), Date)
                End If
            End Get
        End Property

        Public ReadOnly Property Konec() As Date?
            Get
                If IsDBNull(mRow("Konec")) Then
                    Return Nothing
                Else
                    Return CType(mRow("Konec"), Date)
                End If
            End Get
        End Property

        Public ReadOnly Property TypOsoby() As String
            Get
                If IsDBNull(mRow("TypOsoby")) Then
                    Return Nothing
                Else
                    Return mRow("TypOsoby").ToString
                End If
            End Get
        End Property
        Public ReadOnly Property TypPokoje() As String
            Get
                If IsDBNull(mRow("TypPokoje")) Then
                    Return Nothing
                Else
                    Return mRow("TypPokoje").ToString
                End If
            End Get
        End Property

        Public ReadOnly Property PocetNoci() As Integer?
            Get
                If IsDBNull(mRow("PocetNoci")) Then
                    Return Nothing
                Else
                    Return CType(mRow("PocetNoci"), Integer)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads the Cena column, which holds the per-night price when the rows were requested with
        ''' SCenouZaNoc.
        ''' </summary>
        Public ReadOnly Property CenaUbytovani() As Decimal?
            Get
                If IsDBNull(mRow("Cena")) Then
                    Return Nothing
                Else
                    Return CDec(mRow("Cena"))
                End If
            End Get
        End Property

        ''' <summary>
        ''' Pokud je SCenouZaNoc = True, pak políčko CenaZaNoc v datovém zdroji
        ''' obsahuje cenu za noc a tato hodnota neobsahuje peněžní formátování.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property CenaZaNoc() As String
            Get
                ' Returned as the raw text of the column, so any money formatting has to be done
                ' by the template.
                If IsDBNull(mRow("CenaZaNoc")) Then
                    Return Nothing
                Else
                    Return mRow("CenaZaNoc").ToString
                End If
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Změní typ osoby u vybraných položek ubytování v objednávce.
    ''' </summary>
    Public Sub ZmenTypOsobyUbytovanim(ByVal TypOsoby As clsTypOsoby, ByVal UbytovaniIDs As List(Of Integer))
        ' All three of these ubytovani operations hand this order and the chosen stay IDs to
        ' HotelDB, which does the actual change.
        HotelDB.ZmenTypOsobyVObjednavce(Me, TypOsoby, UbytovaniIDs)
    End Sub

    ''' <summary>
    ''' ručně nastaví cenu u všech položek ubytování v objednávce
    ''' </summary>
    Public Sub NastavUbytovanimRucniCenu(ByVal Cena As Decimal, ByVal UbytovaniIDs As List(Of Integer))
        HotelDB.NastavUbytovanimVObjednavceRucniCenu(Me, Cena, UbytovaniIDs)
    End Sub

    ''' <summary>
    ''' zruší ruční cenu u všech položek ubytování v objednávce
    ''' </summary>
    Public Sub ZrusUbytovanimRucniCenu(ByVal UbytovaniIDs As List(Of Integer))
        HotelDB.ZrusUbytovanimVObjednavceRucniCenu(Me, UbytovaniIDs)
    End Sub

    ''' <summary>
    ''' Tady jsou nadeklarovany dalsi parametry persistence.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        ' The values are filled in one by one and then handed to UpravLoadParams. That method
        ' replaces SharedCollectionLoadType and LoadCommandForInitialLoad, so the settings here
        ' for those two are overwritten.
        Dim LoadParams As LoadParams

        LoadParams.LoadCommandForAllMembers = "SELECT * FROM ObjednavkyHotel WHERE 1=1"
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM ObjednavkyHotel"
        LoadParams.PrimaryKeyNameForQuery = "ID"

        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        LoadParams.ConnectionName = "Hotel"
        LoadParams.TableName = "ObjednavkyHotel"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colObjednavkyHotel"

        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

    ''' <summary>
    ''' Tady se specificky zmeni parametry persistence. Specificky pro nas objekt.
    ''' </summary>
    ''' <param name="LoadParams"></param>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        ' Runs the base adjustments first so that the two settings below take precedence.
        ' LoadParams is passed ByRef so the changes reach the caller's value. The "0=1" condition
        ' returns no rows, only the table schema, and members are then loaded on demand.
        MyBase.UpravLoadParams(LoadParams)

        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible

        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM ObjednavkyHotel WHERE 0=1"
    End Sub

    ''' <summary>
    ''' Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            ' Returns a fixed warning text instead of throwing when the order link is missing.
            If Objednavka IsNot Nothing Then
                Return Objednavka.ToStringP
            Else
                Return "Chybí vazba na objednávku!"
            End If
        End Get
    End Property

    Public Property FakturovatJenUbytovaniASkryteSluzby() As Boolean
        Get
            Return CBool(Me("FakturovatJenUbytovaniASkryteSluzby"))
        End Get
        Set(ByVal value As Boolean)
            ' The column is written only when MenimHodnotuPropertky returns True for the new
            ' value; the other editable properties below follow the same pattern.
            If MenimHodnotuPropertky("FakturovatJenUbytovaniASkryteSluzby", value) Then
                Me("FakturovatJenUbytovaniASkryteSluzby") = value
            End If
        End Set
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public Property Objednavka() As clsObjednavka
        Get
            ' Resolves the IDObjednavky foreign key through the shared clsObjednavka collection.
            ' Setting Nothing stores DBNull, and setting an order stores its ID.
            If Me("IDObjednavky") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsObjednavka, Integer).GetItem(CInt(Me("IDObjednavky")))
            End If
        End Get
        Set(ByVal value As clsObjednavka)
            If value Is Nothing Then
                Me("IDObjednavky") = DBNull.Value
            Else
                Me("IDObjednavky") = value.ID
            End If
        End Set
    End Property

    Public Property UcelCesty() As clsUcelCesty
        Get
            If Me("IDUcelyCesty") Is Nothing Then
                Return Nothing
            Else
                ' The foreign key is converted with CByte, so the purpose IDs are expected to fit
                ' into 0–255.
                Return TableBasedCollection(Of clsUcelCesty, Byte).GetItem(CByte(Me("IDUcelyCesty")))
            End If
        End Get
        Set(ByVal value As clsUcelCesty)
            If value Is Nothing Then
                Me("IDUcelyCesty") = DBNull.Value
            Else
                Me("IDUcelyCesty") = value.ID
            End If
        End Set
    End Property

    Public Property MesicniFakturacniLimitNaKlienta() As Decimal
        Get
            Return CDec(Me("MesicniFakturacniLimitNaKlienta"))
        End Get
        Set(ByVal value As Decimal)
            If MenimHodnotuPropertky("MesicniFakturacniLimitNaKlienta", value) Then
                Me("MesicniFakturacniLimitNaKlienta") = value
            End If
        End Set
    End Property

    Public Property NefakturovatMeneNezLimit() As Boolean
        Get
            Return CBool(Me("NefakturovatMeneNezLimit"))
        End Get
        Set(ByVal value As Boolean)
            If MenimHodnotuPropertky("NefakturovatMeneNezLimit", value) Then
                Me("NefakturovatMeneNezLimit") = value
            End If
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            ' Looks up the user in the shared clsUzivatel collection with a Short key; no null
            ' check is made on Zmenil.
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    ''' <summary>
    ''' Maps the foreign-key columns to the properties that expose them, IDObjednavky to Objednavka
    ''' and IDUcelyCesty to UcelCesty. Every other column maps to a property of the same name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDObjednavky"
                Return New String() {"Objednavka"}
            Case "IDUcelyCesty"
                Return New String() {"UcelCesty"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function


End Class
