Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports cz.solrovan.universal
Imports System.ComponentModel
Imports System.Timers

''' <summary>
''' Vyhledá rozpis volných míst na kapacitě v daném intervalu, nebo pro konkrétní den.
''' </summary>
Public Class clsSledovacVolneKapacity
    Inherits clsPropertyChangedBase
    ''' <summary>
    ''' Datum a čas počátku intervalu ubytování
    ''' </summary>
    Public Property Zacatek As Date
        Get
            ' Changing the start triggers a reload only when the new range falls outside the
            ' window already loaded (see NactiData).
            Return mZacatek
        End Get
        Set(value As Date)
            If mZacatek = value Then Exit Property
            mZacatek = value
            OnPropertyChanged("Zacatek")
            NactiData()
        End Set
    End Property

    Private mZacatek As Date
    ''' <summary>
    ''' Datum a čas konce intervalu ubytování
    ''' </summary>
    Public Property Konec As Date
        Get
            Return mKonec
        End Get
        Set(value As Date)
            If mKonec = value Then Exit Property
            mKonec = value
            OnPropertyChanged("Konec")
            NactiData()
        End Set
    End Property
    Private mKonec As Date
    ''' <summary>
    ''' Bounds of the loaded window, padded by 5 days beyond the requested range. Queries outside
    ''' this window return 0 or an empty result.
    ''' </summary>
    Private mPosledniZacatek As Date
    Private mPosledniKonec As Date

    Private mData As DataTable
    ''' <summary>
    ''' WithEvents, so ListChanged from whichever instance is current restarts the reload timer.
    ''' </summary>
    Private WithEvents mUbyt As vcolUbytovani
    ''' <summary>
    ''' Vybrané bloky, na kterých má být vyhledáán rozpis volných míst.
    ''' </summary>
    ''' <remarks>Pokud je kolekce prázdná, nepoužívají se pro filtrování</remarks>
    Public Property Bloky As ObjectModel.ObservableCollection(Of clsBlok)
        Get
            Return mBloky
        End Get
        Set(value As ObjectModel.ObservableCollection(Of clsBlok))
            ' Assigning the same instance again does nothing. Any other assignment clears mData so
            ' the range cache in NactiData cannot skip the reload.
            If mBloky IsNot Nothing AndAlso mBloky Is value Then Exit Property
            mBloky = value
            mData = Nothing
            OnPropertyChanged("Bloky")
            NactiData()
        End Set
    End Property
    Private WithEvents mBloky As ObjectModel.ObservableCollection(Of clsBlok)
    Private WithEvents mVybranyAllotment As clsAllotment = Nothing
    ''' <summary>
    ''' Pomocný Timer, zprostředkující příznak DataChanged, který se použije pro načtení nové sady dat z DB
    ''' </summary>
    Private WithEvents mDelayTimer As New System.Timers.Timer(200) With {.Enabled = False, .AutoReset = False}
    ''' <summary>
    ''' Kontext vlákna, na kterém byl objekt vytvořen; znovunačtení dat se provádí v něm.
    ''' </summary>
    Private mKontext As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Vybraná skupina, na kterou mají být náhledy na volné pokoje agregovány
    ''' </summary>
    Public Property Allotment As clsAllotment
        Get
            Return mVybranyAllotment
        End Get
        Set(value As clsAllotment)
            ' Clearing mData forces a real reload; without it NactiData could keep rows for the
            ' previous contingent.
            If mVybranyAllotment Is Nothing OrElse mVybranyAllotment IsNot value Then
                mVybranyAllotment = value
                mData = Nothing
                OnPropertyChanged("Allotment")
                NactiData()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Příznak, pro který se po načtení nových dat vyvolá událost PropertyChanged.
    ''' </summary>
    Public ReadOnly Property DataChanged As Boolean
        Get
            ' Always False. The property exists only so its PropertyChanged notification can tell
            ' listeners to query again after a reload.
            Return False
        End Get

    End Property
    ''' <summary>
    ''' Získá data z databáze
    ''' </summary>
    Private Sub NactiData()
        ' With an empty or reversed range nothing is loaded. If mData was just cleared, it stays
        ' Nothing and every query returns 0.
        If mZacatek >= mKonec Then Exit Sub
        ' Strict comparisons: the range must lie inside the padded window. Example: a request for
        ' 10.–14. loads 5.–19.; moving the start to 11. is served from memory.
        If mData IsNot Nothing AndAlso mZacatek > mPosledniZacatek AndAlso mKonec < mPosledniKonec Then Exit Sub
        mPosledniZacatek = mZacatek.AddDays(-5)
        mPosledniKonec = mKonec.AddDays(5)
        If (mData Is Nothing) Then
            ' The booking collection is built for the padded window, so changes to bookings in
            ' that window restart the timer.
            mUbyt = New vcolUbytovani(mPosledniZacatek, mPosledniKonec)
        Else
            mUbyt = Nothing
            mUbyt = New vcolUbytovani(mPosledniZacatek, mPosledniKonec)
        End If
        If mVybranyAllotment IsNot Nothing Then
            ' A missing or empty block collection passes no block IDs, so the rows cover all
            ' blocks.
            If mBloky Is Nothing OrElse mBloky.Count = 0 Then
                mData = HotelDB.DejVolnePokojeProKapacitatorAllotment(mPosledniZacatek, mPosledniKonec, mVybranyAllotment, "")
            Else
                mData = HotelDB.DejVolnePokojeProKapacitatorAllotment(mPosledniZacatek, mPosledniKonec, mVybranyAllotment, clsGlobalTools.DejIDCkaObjektu(Of clsBlok)(Bloky))
            End If
        Else
            If mBloky Is Nothing OrElse mBloky.Count = 0 Then
                mData = HotelDB.DejVolnePokojeProKapacitator(mPosledniZacatek, mPosledniKonec, "")
            Else
                mData = HotelDB.DejVolnePokojeProKapacitator(mPosledniZacatek, mPosledniKonec, clsGlobalTools.DejIDCkaObjektu(Of clsBlok)(Bloky))
            End If
        End If
        ' Raised only after a load that actually ran. A call that hits the cache or the early exit
        ' raises nothing.
        OnPropertyChanged("DataChanged")
    End Sub
    ''' <summary>
    ''' Vrací počet volných pokojů pro daný den a kapacitu
    ''' </summary>
    ''' <param name="Den">Den, pro který se vyhodnocuje počet prázdných lůžek</param>
    ''' <param name="Kapacita">Kapacita, pro kterou se vyhodnocuje počet prázdných lůžek</param>
    ''' <param name="Blok">Blok, pro který se vyhodnocuje počet prázdných lůžek</param>
    ''' <returns>Počet prázdných lůžek</returns>
    Public Function PocetVolnychPokoju(ByVal Den As Date, ByVal Kapacita As clsKapacita, ByVal Blok As clsProvoz) As Integer
        Dim Radky As DataRow()
        Dim Volne As Integer = 0
        If mData Is Nothing Then Return 0
        ' The upper bound is exclusive: the last padded day is never answered.
        If Den < mPosledniZacatek OrElse Den >= mPosledniKonec Then Return 0
        ' Rows are change points sorted by Den. The loop keeps the last one, which is the latest
        ' state on or before Den. Example: rows 3. = 5 and 7. = 2 give 2 for 9.; no row at all
        ' gives 0.
        Radky = mData.Select("Den<=" & clsSQLDatabase.NotNullFiltr(Den) & " AND IDKapacity=" & clsSQLDatabase.NotNull(Kapacita.ID) & " AND IDProvozyBlok=" & clsSQLDatabase.NotNull(Blok.ID), "Den")

        For Each Radek As DataRow In Radky
            Volne = Radek("Volnych")
        Next
        Return Volne
    End Function
    ''' <summary>
    ''' Vyhodnotí počet volných pokojů pro daný den a kapacitu. pokud není určen blok, vrací se součet přes všechny bloky,
    ''' v takovém případě by mohlo být vráceno více volných míst, než přes zadaný allotment
    ''' </summary>
    ''' <param name="Den">Den, pro který se určuje počet volných míst</param>
    ''' <param name="Kapacita">Kapacita, pro kterou se určuje počet volných míst</param>
    ''' <returns>Počet volných míst</returns>
    ''' <remarks>Pokud není určen allotment přes Allotmentem, je třeba zajistit, aby search alotment nebyl použit!</remarks>
    Public Function PocetVolnychPokoju(ByVal Den As Date, ByVal Kapacita As clsKapacita) As Integer
        Dim Radky As DataRow()
        ' Keyed by block ID. The latest row per block wins, then the values of all blocks are
        ' summed.
        Dim Volne As New Dictionary(Of Short, Integer)
        If mData Is Nothing Then Return 0
        If Den < mPosledniZacatek OrElse Den >= mPosledniKonec Then Return 0
        Radky = mData.Select("Den<=" & clsSQLDatabase.NotNullFiltr(Den) & " AND IDKapacity=" & clsSQLDatabase.NotNull(Kapacita.ID), "Den")

        For Each Radek As DataRow In Radky
            Volne(Radek("IDProvozyBlok")) = Radek("Volnych")
        Next
        Return Volne.Values.Sum
    End Function
    ''' <summary>
    ''' Vrací nejnižší možný počet volných míst v zadaném intervalu pro zadanou kapacitu. Pokud není určeno,
    ''' v jakých blocích má být tato kapacita hledána, agreguje se součet přes všechny bloky.
    ''' </summary>
    ''' <param name="Zacatek">Začátek intervalu</param>
    ''' <param name="Konec">Konec intervalu</param>
    ''' <param name="Kapacita">Kapacita, pro kterou se volná místa vyhledávají</param>
    ''' <returns>Nejnižší možný počet volných míst v daném intervalu</returns>
    ''' <remarks>Pokud není určen allotment přes Allotmentem, je třeba zajistit, aby search alotment nebyl použit!</remarks>
    Public Function PocetVolnychPokoju(ByVal Zacatek As Date, ByVal Konec As Date, ByVal Kapacita As clsKapacita) As Integer
        Dim Radky As DataRow()
        Dim Volne As New Dictionary(Of Short, Integer)
        If mData Is Nothing Then Return 0
        If Zacatek < mPosledniZacatek OrElse Konec >= mPosledniKonec Then Return 0
        ' Konec is exclusive: a row dated on the departure day does not limit the stay.
        Radky = mData.Select("Den<" & clsSQLDatabase.NotNullFiltr(Konec) & " AND IDKapacity=" & clsSQLDatabase.NotNull(Kapacita.ID), "Den")

        For Each Radek As DataRow In Radky
            ' Rows up to Zacatek set each block's starting value; later rows inside the stay can
            ' only lower it. Example: 1. = 4, 12. = 2, 15. = 6 for a stay 10.–16. gives 2.
            If Radek("Den") <= Zacatek Then
                'Pokud se Hodnota nacází před daným Datem
                Volne(Radek("IDProvozyBlok")) = Radek("Volnych")
            Else
                'Pokud se Hodnota zadaným Datem
                If Not Volne.ContainsKey(Radek("IDProvozyBlok")) Then Volne(Radek("IDProvozyBlok")) = 0
                If Volne(Radek("IDProvozyBlok")) > Radek("Volnych") Then
                    Volne(Radek("IDProvozyBlok")) = Radek("Volnych")
                End If
            End If
        Next
        Dim Suma As Integer = 0
        For Each Hodnota As Integer In Volne.Values
            Suma += Hodnota
        Next
        Return Suma
    End Function
    ''' <summary>
    ''' Vrací nejnižší možný počet volných míst v zadaném intervalu pro zadanou kapacitu. Pokud není určeno,
    ''' v jakých blocích má být tato kapacita hledána, agreguje se součet přes všechny bloky.
    ''' </summary>
    ''' <param name="Zacatek">Začátek intervalu</param>
    ''' <param name="Konec">Konec intervalu</param>
    ''' <param name="Kapacita">Kapacita, pro kterou se volná místa vyhledávají</param>
    ''' <returns>Nejnižší možný počet volných míst v daném intervalu</returns>
    Public Function RozpisVolnychPokoju(ByVal Zacatek As Date, ByVal Konec As Date, ByVal Kapacita As clsKapacita) As Dictionary(Of clsBlok, Integer)
        Dim Radky As DataRow()
        Dim Volne As New Dictionary(Of clsBlok, Integer)
        Dim Blok As clsBlok
        If mData Is Nothing Then Return Volne
        ' Returns an empty dictionary, not zeros, when nothing is loaded or the range leaves the
        ' window.
        If Zacatek < mPosledniZacatek OrElse Konec >= mPosledniKonec Then Return Volne
        Radky = mData.Select("Den<" & clsSQLDatabase.NotNullFiltr(Konec) & " AND IDKapacity=" & clsSQLDatabase.NotNull(Kapacita.ID), "Den")

        For Each Radek As DataRow In Radky
            ' Rows carry a block ID; it is resolved to the block object used as the key, so the
            ' result gives each block's minimum over the stay.
            Blok = colBloky.DejBlok(TableBasedCollection(Of clsProvoz, Short).GetItem(Radek("IDProvozyBlok")))
            If Radek("Den") <= Zacatek Then
                'Pokud se Hodnota nacází před daným Datem
                Volne(Blok) = Radek("Volnych")
            Else
                'Pokud se Hodnota zadaným Datem
                If Not Volne.ContainsKey(Blok) Then Volne(Blok) = 0
                If Volne(Blok) > Radek("Volnych") Then
                    Volne(Blok) = Radek("Volnych")
                End If
            End If
        Next
        Return Volne
    End Function

    Private Sub mUbyt_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs) Handles mUbyt.ListChanged
        mDelayTimer.Stop()
        mDelayTimer.Start()
    End Sub

    Private Sub mBloky_CheckChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles mBloky.CollectionChanged
        mDelayTimer.Stop()
        mDelayTimer.Start()
    End Sub

    Private Sub mVybranyAllotment_CheckChanged() Handles mVybranyAllotment.PropertyChanged
        mDelayTimer.Stop()
        mDelayTimer.Start()
    End Sub

    ''' <summary>
    ''' Elapsed runs on a thread-pool thread because no SynchronizingObject is set, so the reload
    ''' and its notifications are posted to the context the object was created on, when there is one.
    ''' </summary>
    Private Sub mDelayTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles mDelayTimer.Elapsed
        If mKontext IsNot Nothing Then
            mKontext.Post(Sub(s) ObnovData(), Nothing)
        Else
            ObnovData()
        End If
    End Sub

    Private Sub ObnovData()
        ' Clearing mData bypasses the range cache, so changed bookings or blocks are always
        ' reloaded.
        mData = Nothing
        NactiData()
    End Sub
End Class
