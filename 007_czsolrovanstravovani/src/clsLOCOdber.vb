' Collects what one client takes at a serving point, keeps a running total rounded to the
' configured number of places, and on completion stores the passage, limit counts, claims,
' payments and the new client balance. Items come in through the Pridej methods and
' NastavPoradiAPridej, and the items collection's CollectionChanged handler keeps the unrounded
' sum mCelkovyOdberNeZaokr and the rounded CelkovyOdber in step. The three-argument constructors
' start a new take. The client-only and passage constructors load an earlier take for storno, and
' in that mode StornoPolozky adjusts the total instead. Before UkonciOdber, the caller is expected
' to set Nabito, usually from CastkaNabiti. CastkaNabiti runs PreverStravenky, which fills the
' voucher refund and surplus fields that the save step reads.
Imports System.Collections.ObjectModel
Imports cz.solrovan.common

Public Class clsLOCOdber
    Inherits common.clsPropertyChangedBase

#Region "clsLOCOdber deklarace"
    ''' <summary>
    ''' Each constructor wires PolozkyChanged to this instance's CollectionChanged, so adds and
    ''' removes through PolozkyOdberu move the total.
    ''' </summary>
    Private mPolozkyOdberu As New ObservableCollection(Of PolozkaOdberu)
    ''' <summary>
    ''' Set only by the card constructor, so takes started from a client alone store Nothing as the
    ''' card on every record.
    ''' </summary>
    Private mKarta As clsLOCKarta = Nothing
    Private mKlient As clsLOCKlient
    Private mObjednavka As clsLOCObjednavkaStravovani
    Private mDatumOdberu As Date
    ''' <summary>
    ''' Raised when a price, a menu pattern or the limit check cannot be resolved; the item is then
    ''' not added.
    ''' </summary>
    Public Event NeniNastavenaCena()
    ''' <summary>
    ''' Filled on a background thread by every constructor, so it can still be Nothing right after
    ''' construction; VytiskniDoklad fetches it itself in that case.
    ''' </summary>
    Private mKlientVzdalena As sys.clsKlient
    ''' <summary>
    ''' Limits touched during this take; their PocetOdebranych counts change in memory as items are
    ''' added or removed and are saved only at completion.
    ''' </summary>
    Private mKolekceOmezeni As New ObservableCollection(Of clsLOCOmezeniOdberu)
    Private mPruchod As clsLOCPruchod
    Private mUkoncen As Boolean
    ''' <summary>
    ''' Zero for a cash take started by the three-argument client constructor, otherwise the
    ''' client's balance at construction; StavKontaPoOdberu starts from it.
    ''' </summary>
    Private mPuvodniStavKonta As Decimal
    ''' <summary>
    ''' Positive for money taken in, negative for money paid out, as set by the caller through
    ''' Nabito.
    ''' </summary>
    Private mNabito As Decimal = 0
    Private mCelkovyOdber As Decimal = 0
    ''' <summary>
    ''' Unrounded sum of the non-preorder item prices. Example with PocetMistZaokrouhleni 0: items
    ''' 12.30 and 5.40 give 17.70 here and 18 in mCelkovyOdber, and the 0.30 gap is stored as a
    ''' rounding claim on completion.
    ''' </summary>
    Private mCelkovyOdberNeZaokr As Decimal = 0
    Private mKonto As Decimal = 0
    ''' <summary>
    ''' CelkovyOdber minus the unrounded sum, worked out in SpracovaniUkonceniOdberu.
    ''' </summary>
    Private mHalerovaVyrovnaniCena As Decimal = 0
    ''' <summary>
    ''' Part of a voucher overpayment that is not refunded in cash, filled by PreverStravenky.
    ''' </summary>
    Private mPreplatekCeninCena As Decimal = 0
    ''' <summary>
    ''' Cash refund on a voucher overpayment, capped at clsVydej.VracetNaStravenkyDo by
    ''' PreverStravenky.
    ''' </summary>
    Private mVraceniZaStravenku As Decimal = 0
    Private mRucniPohledavky As New ObservableCollection(Of clsLOCRucniPohledavka)
    ''' <summary>
    ''' Product ID taken from the last composite product whose menu pattern names one; it stays set
    ''' until a later menu overwrites it.
    ''' </summary>
    Private mAutomatickaPolozka As Integer?
    Private mObsahujeStravenku As Boolean = False
    Private mJeHotovostni As Boolean = False
    ''' <summary>
    ''' Copied onto every claim and payment record written by this take.
    ''' </summary>
    Private mKartaRucne As Boolean = False
    ''' <summary>
    ''' Taken from the order in the new-take constructor; in storno mode NactiOdber turns it on when
    ''' any loaded record belongs to a payroll order.
    ''' </summary>
    Private mZeMzdy As Boolean = False
    ''' <summary>
    ''' In storno mode PolozkyChanged ignores additions, so loading the earlier items leaves the
    ''' total at zero and only StornoPolozky moves it.
    ''' </summary>
    Private mStorno As Boolean = False
    ''' <summary>
    ''' Claim IDs written during this take, gathered for the document built after completion or by
    ''' VytiskniDoklad.
    ''' </summary>
    Private mGuidyPohledavekNaDoklad As New List(Of Guid)
    ''' <summary>
    ''' Set only by the cash payment saves and the storno payment; when it has a value, a receipt
    ''' can be built from that payment after completion.
    ''' </summary>
    Private mGuidPlatby As Guid? = Nothing
    Public Event ObsahujeStravenky()
    Public Event PlaceniMeneNezOdber()
    Public Event NejdeStornovat()
    Public Event PrazdneMenu()
    Public Event ZapornyOdber()
    Public Event PlatbaNevytvorena()
#End Region

#Region "Ostatní metody"
    ''' <summary>
    ''' StavKontaPoOdberu is derived from CelkovyOdber, so bound views get a second notification for
    ''' it whenever the total changes.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)
        Select Case PropertyName
            Case "CelkovyOdber"
                OnPropertyChanged("StavKontaPoOdberu")
        End Select
    End Sub

    ''' <summary>
    ''' Only the first entry of NewItems or OldItems is read, which matches the single-item events
    ''' that ObservableCollection raises for Add and Remove; other actions leave the total
    ''' unchanged.
    ''' </summary>
    Private Sub PolozkyChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
            Dim lPolozka As PolozkaOdberu = CType(e.NewItems(0), PolozkaOdberu)
            If mStorno = False Then
                If lPolozka.JeObjednavka = False Then
                    mCelkovyOdberNeZaokr = mCelkovyOdberNeZaokr + lPolozka.Cena
                    ' Rounds up to clsVydej.PocetMistZaokrouhleni places, and the power of ten is
                    ' worked out as Double. Example with 1 place: 17.43 becomes 174.3, its ceiling
                    ' is 175, and the result is 17.5.
                    CelkovyOdber = Math.Ceiling(mCelkovyOdberNeZaokr * (10 ^ clsVydej.PocetMistZaokrouhleni)) / (10 ^ clsVydej.PocetMistZaokrouhleni)
                End If
            End If
        End If
        ' Removal renumbers the remaining items in both modes, and the total changes only outside
        ' storno mode.
        If e.Action = Specialized.NotifyCollectionChangedAction.Remove Then
            Dim lPolozka As PolozkaOdberu = CType(e.OldItems(0), PolozkaOdberu)
            If mStorno = False Then
                If lPolozka.JeObjednavka = False Then
                    mCelkovyOdberNeZaokr = mCelkovyOdberNeZaokr - lPolozka.Cena
                    CelkovyOdber = Math.Ceiling(mCelkovyOdberNeZaokr * (10 ^ clsVydej.PocetMistZaokrouhleni)) / (10 ^ clsVydej.PocetMistZaokrouhleni)
                End If
            End If
            'preuprtesnenie cisel v poli mPolozkyOdberu
            PrepocitajPoradie()
        End If
    End Sub

    ''' <summary>
    ''' Passes JeHotovostni as False, so a take started from a card is never a cash take; the card
    ''' and the manual-entry flag are stored after the shared setup.
    ''' </summary>
    Public Sub New(ByVal Karta As clsLOCKarta, ByVal Objednavka As clsLOCObjednavkaStravovani, ByVal KartaRucne As Boolean)
        Me.New(Karta.LOCKlient, Objednavka, False)
        mKarta = Karta
        mKartaRucne = KartaRucne
    End Sub

    ''' <summary>
    ''' Starts a new take. The passage is built in memory with the current time and is saved only
    ''' when the take is completed.
    ''' </summary>
    Public Sub New(ByVal Klient As clsLOCKlient, ByVal Objednavka As clsLOCObjednavkaStravovani, ByVal JeHotovostni As Boolean)
        mKlient = Klient
        mObjednavka = Objednavka
        mJeHotovostni = JeHotovostni
        mZeMzdy = Objednavka.SrazetZeMzdy
        mKolekceOmezeni.Clear()
        AddHandler mPolozkyOdberu.CollectionChanged, AddressOf PolozkyChanged
        mPruchod = TableBasedCollection(Of clsLOCPruchod, Guid).GetNewItem
        mPruchod.LOCKlient = mKlient
        mPruchod.DatumPruchodu = Date.Now
        mPruchod.JePreneseno = False
        ' A cash customer's balance is ignored, so StavKontaPoOdberu then shows only the effect of
        ' this take.
        If JeHotovostni = True Then
            mPuvodniStavKonta = 0
        Else
            mPuvodniStavKonta = Klient.Konto
        End If
        mUkoncen = False
        common.clsLogError.RunAsLoggedBackgroundThread(
            Sub()
                Try
                    mKlientVzdalena = common.TableBasedCollection(Of sys.clsKlient, Integer).GetItem(mKlient.ID)
                Catch ex As Exception
                    common.clsLogError.LogError(ex)
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Storno of the client's last take. No order or passage is set, so this mode saves no passage
    ''' of its own.
    ''' </summary>
    Public Sub New(ByVal pKlient As clsLOCKlient, Optional ByVal JeHotovostni As Boolean = True)
        mKlient = pKlient
        ' Must be set before NactiOdber fills the items, otherwise loading them would add their
        ' prices to the total.
        mStorno = True
        mJeHotovostni = JeHotovostni
        AddHandler mPolozkyOdberu.CollectionChanged, AddressOf PolozkyChanged
        mPuvodniStavKonta = pKlient.Konto
        CelkovyOdber = 0
        mUkoncen = False
        NactiOdber()
        common.clsLogError.RunAsLoggedBackgroundThread(
            Sub()
                Try
                    mKlientVzdalena = common.TableBasedCollection(Of sys.clsKlient, Integer).GetItem(mKlient.ID)
                Catch ex As Exception
                    common.clsLogError.LogError(ex)
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Storno of the take tied to the given passage; apart from the lookup in NactiOdber it matches
    ''' the client-only storno constructor.
    ''' </summary>
    Public Sub New(ByVal pKlient As clsLOCKlient, ByVal Pruchod As clsPruchod, ByVal JeHotovostni As Boolean)
        mKlient = pKlient
        mStorno = True
        mJeHotovostni = JeHotovostni
        AddHandler mPolozkyOdberu.CollectionChanged, AddressOf PolozkyChanged
        mPuvodniStavKonta = pKlient.Konto
        CelkovyOdber = 0
        mUkoncen = False
        NactiOdber(Pruchod)
        common.clsLogError.RunAsLoggedBackgroundThread(
            Sub()
                Try
                    mKlientVzdalena = common.TableBasedCollection(Of sys.clsKlient, Integer).GetItem(mKlient.ID)
                Catch ex As Exception
                    common.clsLogError.LogError(ex)
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Products go through price lookup, a menu pattern check for composite products, and the limit
    ''' check before being numbered and added; vouchers are added without a price lookup.
    ''' </summary>
    Public Sub PridejPolozku(ByVal Polozka As IProduktStravenka)
        Dim lCena As clsLOCVypoctenaCena = Nothing
        Dim lMenu As clsLOCVzorecMenu = Nothing
        If TypeOf (Polozka) Is clsLOCProdukt Then

            Dim lPolozkaProdukt As clsLOCProdukt = TryCast(Polozka, clsLOCProdukt)
            'vypocet ceny
            Try
                ' Any failure becomes NeniNastavenaCena and leaves lCena as Nothing, which ends
                ' the method on the next check.
                lCena = colLOCVypocteneCeny.DejVypoctenuCenu(lPolozkaProdukt, mObjednavka)
            Catch ex As Exception
                RaiseEvent NeniNastavenaCena()
            End Try
            If lCena Is Nothing Then Exit Sub

            ' A composite product needs a menu pattern. If the lookup throws, the event is raised
            ' in the Catch and again below, because lMenu is still Nothing.
            If lPolozkaProdukt.JeSlozen = True Then
                Try
                    lMenu = colLOCVzorceMenu.DejVzorecMenu(lPolozkaProdukt.ID)
                    If lMenu.IDAutomatickeProdukty.HasValue = True Then
                        mAutomatickaPolozka = lMenu.IDAutomatickeProdukty
                    End If
                Catch ex As Exception

                    RaiseEvent NeniNastavenaCena()
                End Try
                If lMenu Is Nothing Then
                    RaiseEvent NeniNastavenaCena()
                    Exit Sub
                End If
            End If
            Dim lNeni As Boolean
            Try
                ' OmezeniOdberu may swap lCena (ByRef) for the price under the default suborder
                ' and returns True when the client's entitlement is used up.
                lNeni = OmezeniOdberu(lPolozkaProdukt, lCena)
            Catch ex As Exception
                RaiseEvent NeniNastavenaCena()
                Exit Sub
            End Try
            If lCena Is Nothing Then Exit Sub
            ' The limit result goes to the item as its fourth constructor argument, next to the
            ' possibly swapped price.
            Dim lPolozka As New PolozkaOdberu(lPolozkaProdukt, lCena, mObjednavka.LOCTypObjednavkyStravovani, lNeni)

            NastavPoradiAPridej(lPolozka)
        End If
        If TypeOf (Polozka) Is clsLOCStravenka Then
            Dim lPolozkaStravenka As clsLOCStravenka = TryCast(Polozka, clsLOCStravenka)
            ' This flag is recomputed from the item list by ZkontrolujStravenky before it is used
            ' at completion.
            mObsahujeStravenku = True
            Dim lPolozka As New PolozkaOdberu(lPolozkaStravenka)

            NastavPoradiAPridej(lPolozka)
        End If
    End Sub

    ''' <summary>
    ''' Adds a component to the last item in the list, which is taken to be the open menu. Last
    ''' throws InvalidOperationException when the list is empty.
    ''' </summary>
    Public Sub PridejProduktDoMenu(ByVal Polozka As IProduktStravenka)
        Dim LastPolozkaOdberu As PolozkaOdberu = PolozkyOdberu.Last()
        Dim lCena As clsLOCVypoctenaCena = Nothing
        If TypeOf (Polozka) Is clsLOCProdukt Then

            Dim lPolozkaProdukt As clsLOCProdukt = TryCast(Polozka, clsLOCProdukt)
            'vypocet ceny
            If LastPolozkaOdberu.NadOmezeni = True Then
                Try
                    lCena = colLOCVypocteneCeny.DejVypoctenuCenu(lPolozkaProdukt, TableBasedCollection(Of clsLOCObjednavkaStravovani, Integer).GetItem(clsVydej.IDVychoziPodobjednavkaHS))
                Catch ex As Exception
                    RaiseEvent NeniNastavenaCena()
                End Try
                If lCena Is Nothing Then Exit Sub
            Else
                Try
                    lCena = colLOCVypocteneCeny.DejVypoctenuCenu(lPolozkaProdukt, mObjednavka)
                Catch ex As Exception
                    RaiseEvent NeniNastavenaCena()
                End Try
                If lCena Is Nothing Then Exit Sub
            End If

            Dim lPolozka As PolozkaOdberu
            If LastPolozkaOdberu.NadOmezeni = True Then
                lPolozka = New PolozkaOdberu(lPolozkaProdukt, lCena, TableBasedCollection(Of clsLOCObjednavkaStravovani, Integer).GetItem(clsVydej.IDVychoziPodobjednavkaHS).LOCTypObjednavkyStravovani, False)
            Else
                lPolozka = New PolozkaOdberu(lPolozkaProdukt, lCena, mObjednavka.LOCTypObjednavkyStravovani, False)
            End If
            ' Changing ProduktyVMenu does not raise the items collection's event, so the menu's
            ' old price is taken out and its new price put back by hand. Example: a menu priced 80
            ' that becomes 95 raises the unrounded sum by 15.
            mCelkovyOdberNeZaokr = mCelkovyOdberNeZaokr - LastPolozkaOdberu.Cena
            LastPolozkaOdberu.ProduktyVMenu.Add(lPolozka)
            mCelkovyOdberNeZaokr = mCelkovyOdberNeZaokr + LastPolozkaOdberu.Cena
            CelkovyOdber = Math.Ceiling(mCelkovyOdberNeZaokr * (10 ^ clsVydej.PocetMistZaokrouhleni)) / (10 ^ clsVydej.PocetMistZaokrouhleni)
        End If
    End Sub

    ''' <summary>
    ''' A manually keyed amount with its VAT rate; the item's name comes from the GRS resource
    ''' lookup.
    ''' </summary>
    Public Sub PridejMarkovani(ByVal Hodnota As Decimal, ByVal SazbaDPH As Integer)
        Dim lPolozka As New PolozkaOdberu(common.Roos.GRS(1604), Hodnota, SazbaDPH)
        NastavPoradiAPridej(lPolozka)
    End Sub

    ''' <summary>
    ''' Gives one entitlement back to each tracked limit matching the item's price limit; the Remove
    ''' that follows triggers PolozkyChanged, which lowers the total and renumbers.
    ''' </summary>
    Public Sub ZrusPolozku(ByVal Polozka As PolozkaOdberu)
        If Polozka.VypoctenaCena Is Nothing = False Then
            If Polozka.VypoctenaCena.IDOmezeni Is Nothing = False Then
                For Each lOmezeni As clsLOCOmezeniOdberu In Me.mKolekceOmezeni
                    If lOmezeni.IDOmezeni = Polozka.VypoctenaCena.IDOmezeni Then
                        lOmezeni.PocetOdebranych -= 1
                    End If
                Next
            End If
        End If
        PolozkyOdberu.Remove(Polozka)
    End Sub

    ''' <summary>
    ''' Counterpart of PridejProduktDoMenu: the component is taken out of the last item and that
    ''' menu's price is swapped in the sum the same way.
    ''' </summary>
    Public Sub ZrusPolozkuMenu(ByVal Polozka As PolozkaOdberu)
        Dim LastPolozkaOdberu As PolozkaOdberu = PolozkyOdberu.Last()
        mCelkovyOdberNeZaokr = mCelkovyOdberNeZaokr - LastPolozkaOdberu.Cena
        LastPolozkaOdberu.ProduktyVMenu.Remove(Polozka)
        mCelkovyOdberNeZaokr = mCelkovyOdberNeZaokr + LastPolozkaOdberu.Cena
        CelkovyOdber = Math.Ceiling(mCelkovyOdberNeZaokr * (10 ^ clsVydej.PocetMistZaokrouhleni)) / (10 ^ clsVydej.PocetMistZaokrouhleni)
    End Sub

    ''' <summary>
    ''' Rebuilds the total from scratch. Like PolozkyChanged, this sum skips preorders.
    ''' </summary>
    Public Sub PrepoctiCelkovyOdber()
        mCelkovyOdberNeZaokr = 0
        For Each Polozka As PolozkaOdberu In PolozkyOdberu
            If Polozka.JeObjednavka = False Then
                mCelkovyOdberNeZaokr += Polozka.Cena
            End If
        Next
        ' Rounds up as PolozkyChanged does, while StornoPolozky rounds down.
        CelkovyOdber = Math.Ceiling(mCelkovyOdberNeZaokr * (10 ^ clsVydej.PocetMistZaokrouhleni)) / (10 ^ clsVydej.PocetMistZaokrouhleni)
    End Sub

    ''' <summary>
    ''' The preorder's limit is counted before adding. PolozkyChanged skips preorder items, so they
    ''' do not raise the total.
    ''' </summary>
    Public Sub PridejObjednavkuJednorazovu(ByVal ObjednavkaJednorazova As clsLOCObjednavkaJednorazova)
        Dim Produkt As clsLOCProdukt = ObjednavkaJednorazova.LOCKatalogObjednavky.LOCJidelnicek.LOCProdukt
        OmezeniObjednavky(Produkt, ObjednavkaJednorazova.IDOmezeni)
        Dim Polozka As New PolozkaOdberu(ObjednavkaJednorazova)
        NastavPoradiAPridej(Polozka)
    End Sub

    ''' <summary>
    ''' Goes through the full PridejPolozku path, including price and limit checks; the stored ID is
    ''' not cleared, so each call adds the product again.
    ''' </summary>
    Public Sub PridejAutomatickuPolozku()
        If mAutomatickaPolozka.HasValue = True Then
            Dim lProdukt As clsLOCProdukt = colLOCProdukty.GetItem(mAutomatickaPolozka)
            PridejPolozku(lProdukt)
        End If
    End Sub

    ''' <summary>
    ''' Called after an item's count has been raised. It keeps on the item only what the limit still
    ''' covers and moves the rest into a new item.
    ''' </summary>
    Public Sub KotrolaOmezeniPriZvysovaniPoctu(ByVal PolozkaOdberu As PolozkaOdberu)
        If PolozkaOdberu.VypoctenaCena.IDOmezeni.HasValue = True Then
            Dim lOmezeni As clsLOCOmezeniOdberu = colLOCOmezeniOdberu.DejOmezeniOdberu(Klient, PolozkaOdberu.VypoctenaCena.IDOmezeni)
            ' Swaps in the tracked instance equal to the looked-up limit; if the limit is not
            ' tracked, IndexOf returns -1 and the indexer throws.
            lOmezeni = mKolekceOmezeni(mKolekceOmezeni.IndexOf(lOmezeni))
            If PolozkaOdberu.PocetPolozek Is Nothing = False Then
                Dim lPocetPolozek As Integer = PolozkaOdberu.PocetPolozek
                Dim lZbyva As Integer = lOmezeni.Narok - lOmezeni.PocetOdebranych
                ' Example: Narok 5 and PocetOdebranych 3 give lZbyva 2. With PocetPolozek 4, 2 < 3
                ' holds, so the count becomes 3, PocetOdebranych becomes 4, and a split-off item
                ' with count 4 - 2 - 1 = 1 is added.
                If lZbyva < lPocetPolozek - 1 Then
                    ' The original item's first unit was counted when it was added, so it may hold
                    ' the remaining entitlement plus one.
                    PolozkaOdberu.PocetPolozek = lZbyva + 1
                    lOmezeni.PocetOdebranych += 1
                    Dim lCena As clsLOCVypoctenaCena = PolozkaOdberu.VypoctenaCena
                    Dim lNeni As Boolean
                    Try
                        ' Continuing the example above, the limit now shows 5 - 4 = 1 left, so
                        ' OmezeniOdberu counts it (PocetOdebranych 5), returns False and leaves
                        ' the original price on the split-off item.
                        lNeni = OmezeniOdberu(PolozkaOdberu.Produkt, lCena)
                    Catch ex As Exception
                        RaiseEvent NeniNastavenaCena()
                        Exit Sub
                    End Try
                    If lCena Is Nothing Then Exit Sub
                    Dim lPolozka As New PolozkaOdberu(PolozkaOdberu.Produkt, lCena, mObjednavka.LOCTypObjednavkyStravovani, lNeni)
                    lPolozka.PocetPolozek = lPocetPolozek - lZbyva - 1
                    NastavPoradiAPridej(lPolozka)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Acts only in storno mode: it gathers the claim IDs of every loaded item and prints and saves
    ''' one document for them.
    ''' </summary>
    Public Sub VytiskniDoklad()
        If mStorno = True Then
            mGuidyPohledavekNaDoklad.Clear()
            For Each polozka As PolozkaOdberu In PolozkyOdberu
                mGuidyPohledavekNaDoklad.Add(polozka.IDPohledavky)
            Next
            If mGuidyPohledavekNaDoklad.Count > 0 Then
                Dim lDoklad As sys.clsDoklad
                ' The background fetch from the constructor may not have finished yet, so the
                ' remote client is fetched here synchronously.
                If mKlientVzdalena Is Nothing Then
                    mKlientVzdalena = common.TableBasedCollection(Of sys.clsKlient, Integer).GetItem(mKlient.ID)
                End If
                lDoklad = sys.clsDoklad.VytvorDD(mKlientVzdalena, mGuidyPohledavekNaDoklad, Nothing, Nothing)
                lDoklad.Tisk()
                lDoklad.SaveMe()
            End If
        End If
    End Sub
#End Region

#Region "Vlastnosti Odberu"
    Public Property PolozkyOdberu As ObservableCollection(Of PolozkaOdberu)
        Get
            Return mPolozkyOdberu
        End Get
        Set(value As ObservableCollection(Of PolozkaOdberu))
            ' Replaces the collection reference and notifies bound views of the new list.
            mPolozkyOdberu = value
            OnPropertyChanged("PolozkyOdberu")
        End Set
    End Property

    Public Property CelkovyOdber As Decimal
        Get
            Return mCelkovyOdber
        End Get
        Set(value As Decimal)
            ' Goes through the overridden OnPropertyChanged, so StavKontaPoOdberu is announced
            ' too.
            mCelkovyOdber = value
            OnPropertyChanged("CelkovyOdber")
        End Set
    End Property

    Public ReadOnly Property PuvodniStavKonta As Decimal
        Get
            Return mPuvodniStavKonta
        End Get
    End Property

    ''' <summary>
    ''' For payroll takes the total does not touch the balance. Example: balance 100, total 130,
    ''' Nabito 50 gives 20, or 150 for a payroll take.
    ''' </summary>
    Public ReadOnly Property StavKontaPoOdberu As Decimal
        Get
            If ZeMzdy = True Then
                Return PuvodniStavKonta + Nabito
            Else
                Return PuvodniStavKonta - CelkovyOdber + Nabito
            End If
        End Get
    End Property

    Public Property Nabito As Decimal
        Get
            Return mNabito
        End Get
        Set(value As Decimal)
            ' Both the amount and the derived balance are announced, since the balance depends on
            ' it.
            mNabito = value
            OnPropertyChanged("Nabito")
            OnPropertyChanged("StavKontaPoOdberu")
        End Set
    End Property

    Public ReadOnly Property Ukoncen As Boolean
        Get
            Return mUkoncen
        End Get
    End Property

    Public ReadOnly Property ZeMzdy As Boolean
        Get
            Return mZeMzdy
        End Get
    End Property

    Public ReadOnly Property Storno As Boolean
        Get
            Return mStorno
        End Get
    End Property

    Public Property DatumOdberu As Date
        Get
            Return mDatumOdberu
        End Get
        Set(value As Date)
            mDatumOdberu = value
            OnPropertyChanged("DatumOdberu")
        End Set
    End Property

    Public ReadOnly Property JeHotovostni As Boolean
        Get
            Return mJeHotovostni
        End Get
    End Property

    Public ReadOnly Property Klient As clsLOCKlient
        Get
            Return mKlient
        End Get
    End Property

    Public ReadOnly Property RucniPohledavky As ObservableCollection(Of clsLOCRucniPohledavka)
        Get
            Return mRucniPohledavky
        End Get
    End Property
#End Region

#Region "Ukončení Odběru"
    ''' <summary>
    ''' Checks run in this order and nothing is saved if one fails. The voucher flag is refreshed
    ''' first. Then a negative payroll total outside a storno raises ZapornyOdber, and a set menu
    ''' with no components raises PrazdneMenu.
    ''' </summary>
    Public Sub UkonciOdber(Optional pPotvrzeni As Boolean = False)
        ZkontrolujStravenky()
        If ZeMzdy = True AndAlso mStorno = False AndAlso CelkovyOdber < 0 Then
            RaiseEvent ZapornyOdber()
            Exit Sub
        End If
        If ObsahujePrazdneMenu() = True Then
            RaiseEvent PrazdneMenu()
            Exit Sub
        End If
        SpracovaniUkonceniOdberu(pPotvrzeni)
    End Sub

    ''' <summary>
    ''' Works out what the client must pay in (positive) or receive (negative). The result depends
    ''' on the current Nabito through StavKontaPoOdberu, so it is read while Nabito is still 0.
    ''' Example: balance 20, total 50, Nabito 0 gives a balance after the take of -30, so 30 is
    ''' returned.
    ''' </summary>
    Public Function CastkaNabiti() As Decimal
        If ZeMzdy = True Then Return 0
        ' Also fills mVraceniZaStravenku and mPreplatekCeninCena, which the save step reads later.
        PreverStravenky()
        If Me.Storno = True Then
            ' In storno mode the total is the net of the cancelled items, so a negative value
            ' becomes a payout.
            Return CelkovyOdber
        End If
        If CelkovyOdber < 0 Then
            ' When vouchers overpaid the take, only the capped refund is paid out and the rest is
            ' stored as a surplus claim.
            If mVraceniZaStravenku <> 0 Then
                Return -mVraceniZaStravenku
            End If
            If mObsahujeStravenku = True Then
                Return 0
            End If
            Return CelkovyOdber
        End If
        If mJeHotovostni = True Then
            Return CelkovyOdber
        End If
        ' A balance of exactly zero also ends at zero through the last line.
        If StavKontaPoOdberu > 0 Then Return 0
        Return 0 - StavKontaPoOdberu
    End Function

    ''' <summary>
    ''' A non-cash take with vouchers only raises ObsahujeStravenky. A cash overpayment by vouchers
    ''' is split into refund and surplus. Example with a cap of 10: total -25 gives refund 10 and
    ''' surplus 15, and total -6 gives refund 6 and surplus 0.
    ''' </summary>
    Public Sub PreverStravenky()
        ZkontrolujStravenky()
        If mJeHotovostni = False AndAlso mObsahujeStravenku = True Then
            RaiseEvent ObsahujeStravenky()
        ElseIf mObsahujeStravenku = True AndAlso CelkovyOdber < 0 Then
            ' With a cap of 0 or less the refund field is left as it was, and the surplus takes
            ' the rest of the overpayment.
            If clsVydej.VracetNaStravenkyDo > 0 Then
                If Math.Abs(CelkovyOdber) < clsVydej.VracetNaStravenkyDo Then
                    mVraceniZaStravenku = Math.Abs(CelkovyOdber)
                Else
                    mVraceniZaStravenku = clsVydej.VracetNaStravenkyDo
                End If
            End If
            mPreplatekCeninCena = Math.Abs(CelkovyOdber) - mVraceniZaStravenku
        End If
    End Sub
    ''' <summary>
    ''' The order matters. The passage is saved first and the returned instance replaces mPruchod,
    ''' because every record below refers to it. Entitlements of deferred preorders are given back
    ''' before the limits are saved. A storno has no passage of its own, so none is saved.
    ''' </summary>
    Private Sub SpracovaniUkonceniOdberu(pPotvrzeni As Boolean)

        'ulozenie pruchodu
        If mPruchod IsNot Nothing Then mPruchod = StravovaniDB.UlozPruchod(mPruchod)
        VratOmezeniOdlozenychObjednavek()
        'ulozenie omezeni
        For Each lOmezeni As clsLOCOmezeniOdberu In mKolekceOmezeni
            lOmezeni.SaveMe()
        Next
        ' Example: total 18 against an unrounded 17.70 stores a 0.30 claim. A storno total,
        ' rounded down, gives a value below zero here, so no claim is written.
        mHalerovaVyrovnaniCena = (CelkovyOdber - mCelkovyOdberNeZaokr)
        If mHalerovaVyrovnaniCena > 0 Then
            UlozHalerove()
        End If
        ' Comes only from PreverStravenky, so it is zero unless CastkaNabiti or PreverStravenky
        ' ran before completion.
        If Not mPreplatekCeninCena = 0 Then
            UlozPreplatekCenin()
        End If
        ' Only one payment record is made. A storno pays out or takes in through UlozPlatbaStorno.
        ' Otherwise payroll comes first, then a top-up, then a payout. A payout is a voucher
        ' refund when one was set, and a withdrawal otherwise.
        If mStorno = True Then
            If Nabito <> 0 Then UlozPlatbaStorno()
        ElseIf ZeMzdy = True Then
            ' Uses the take's total as the amount and keeps no payment ID, so no receipt is built
            ' for it afterwards.
            UlozPlatbuZeMzdy()
        ElseIf Nabito > 0 Then
            UlozPlatbuNabiti()
        ElseIf Nabito < 0 Then
            If Not mVraceniZaStravenku = 0 Then
                UlozPlatbuVracetNaStravenky()
            Else
                UlozPlatbaVybiti()
            End If
        End If
        If RucniPohledavky.Count > 0 Then
            UlozRucniPohledavky()
        End If
        ' Items are saved after the payments, and each claim ID they create joins the list for the
        ' document.
        UlozPolozkyDoDatabaze()
        ' A cash customer's balance is reset to zero, a payroll take adds only what was paid in,
        ' and any other take stores the computed balance.
        If mJeHotovostni = True Then
            mKlient.Konto = 0
        ElseIf Me.ZeMzdy = True Then
            mKlient.Konto += Nabito
        Else
            mKlient.Konto = StavKontaPoOdberu
        End If
        mKlient.SaveMe()
        mUkoncen = True
        OnPropertyChanged("Ukoncen")
        ' Nothing assigned to a Decimal is 0, and the assignment announces the cleared total and
        ' the derived balance.
        CelkovyOdber = Nothing
        ' Runs on a separate logged thread after synchronization. With confirmation it prints
        ' either a document over the claims (linked to the payment when there is one) or a receipt
        ' for a lone payment. Without confirmation it only saves a receipt when a payment exists.
        common.clsLogError.RunAsLoggedThread(Sub()
                                                 Try
                                                     'Ak bola zaplatena faktura alebo sa odoberali pohladavky, vytvorime dokument
                                                     StravovaniDB.SynchronizacePlatebAPohledavek()
                                                     If pPotvrzeni = True Then
                                                         If Me.mGuidPlatby.HasValue = True Then
                                                             Dim lPlatba As sys.clsPlatba = common.TableBasedCollection(Of sys.clsPlatba, Guid).GetItem(mGuidPlatby)
                                                             If Me.mGuidyPohledavekNaDoklad.Count > 0 Then
                                                                 Dim lKlient As sys.clsKlient = mKlientVzdalena
                                                                 Dim lDD As sys.clsDoklad = common.TableBasedCollection(Of sys.clsDoklad, Integer).GetNewItem()
                                                                 lDD = sys.clsDoklad.VytvorDD(lKlient, mGuidyPohledavekNaDoklad, lPlatba, Nothing)
                                                                 lDD.Tisk()
                                                                 lDD.SaveMe()
                                                             Else
                                                                 Dim lPD As sys.clsDoklad = sys.clsDoklad.VytvorPrijmovyPokladniDoklad(lPlatba)
                                                                 lPD.Tisk()
                                                                 lPD.SaveMe()
                                                             End If
                                                         Else
                                                             If mGuidyPohledavekNaDoklad.Count > 0 Then
                                                                 Dim lKlient As sys.clsKlient = mKlientVzdalena
                                                                 Dim lDD As sys.clsDoklad = sys.clsDoklad.VytvorDD(lKlient, mGuidyPohledavekNaDoklad, Nothing, Nothing)
                                                                 lDD.Tisk()
                                                                 lDD.SaveMe()
                                                             End If
                                                         End If
                                                     Else
                                                         If Me.mGuidPlatby.HasValue = True Then
                                                             Dim lPlatba As sys.clsPlatba = common.TableBasedCollection(Of sys.clsPlatba, Guid).GetItem(mGuidPlatby)
                                                             Dim lPD As sys.clsDoklad = sys.clsDoklad.VytvorPrijmovyPokladniDoklad(lPlatba)
                                                             lPD.SaveMe()
                                                         End If
                                                     End If
                                                 Catch ex As Exception
                                                     common.clsLogError.LogError(ex)
                                                 End Try
                                             End Sub)
    End Sub

    Private Sub UlozPolozkyDoDatabaze()
        For Each polozka In PolozkyOdberu
            ' A loaded storno item keeps its claim; a cancelled one has its claim cancelled.
            If mStorno = True Then
                If polozka.Storno = True Then polozka.Odber.StrornujPohledavku()
                Continue For
            End If
            ' A missing count or a count of 1 or less saves once. A higher count saves one record
            ' per unit, and each call writes its own claim or payment.
            If Not (polozka.PocetPolozek IsNot Nothing) OrElse Not (polozka.PocetPolozek > 1) Then
                If polozka.JeObjednavka Then
                    ' Deferred preorders are not written; their entitlement was already returned
                    ' in VratOmezeniOdlozenychObjednavek.
                    If (Not polozka.Odlozit) Then
                        UlozObjednavku(polozka)
                    End If
                ElseIf polozka.JeStravenka Then
                    UlozPlatbuStravenka(polozka)
                ElseIf polozka.JeMarkovani Then
                    UlozMarkovani(polozka)
                ElseIf polozka.JeSlozen Then
                    UlozMenu(polozka)
                Else
                    UlozPolozku(polozka)
                End If
            Else
                For i As Integer = 1 To CInt(polozka.PocetPolozek)
                    If polozka.JeStravenka Then
                        UlozPlatbuStravenka(polozka)
                    ElseIf polozka.JeMarkovani Then
                        UlozMarkovani(polozka)
                    ElseIf polozka.JeSlozen Then
                        UlozMenu(polozka)
                    Else
                        UlozPolozku(polozka)
                    End If

                Next
            End If
        Next
    End Sub
    'preuprtesnenie cisel v poli mPolozkyOdberu
    Private Sub PrepocitajPoradie()
        ' Numbers run from 1 in list order, keeping them gapless after a removal.
        Dim lIndex = 1
        For Each Polozka As PolozkaOdberu In PolozkyOdberu
            Polozka.Poradi = lIndex
            lIndex += 1
        Next
    End Sub
#End Region

    ''' <summary>
    ''' The number is set before Add so that the handler and bound views see it. Example: with items
    ''' numbered 1 to 3, the new item gets 4.
    ''' </summary>
    Private Sub NastavPoradiAPridej(ByVal PolozkaOdberu As PolozkaOdberu)
        If (PolozkyOdberu.Count = 0) Then
            PolozkaOdberu.Poradi = 1
        Else
            PolozkaOdberu.Poradi = PolozkyOdberu.Last().Poradi + 1
        End If
        PolozkyOdberu.Add(PolozkaOdberu)
    End Sub

#Region "Kontrola stravenek"
    Private Sub ZkontrolujStravenky()
        ' Starts from False so that a removed voucher no longer counts.
        mObsahujeStravenku = False
        For Each lPolozkaOdberu As PolozkaOdberu In PolozkyOdberu
            If lPolozkaOdberu.JeStravenka = True Then
                mObsahujeStravenku = True
            End If
        Next
    End Sub
#End Region

#Region "Kontrola prazdneho Menu"
    ''' <summary>
    ''' True at the first composite item without components, which UkonciOdber treats as blocking.
    ''' </summary>
    Private Function ObsahujePrazdneMenu() As Boolean
        For Each lPolozkaOdberu As PolozkaOdberu In PolozkyOdberu
            If lPolozkaOdberu.JeSlozen = True Then
                If lPolozkaOdberu.ProduktyVMenu.Count = 0 Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function
#End Region

#Region "Kontrola omezeni odberu - produktu (pri pridani) "
    ''' <summary>
    ''' Tracks each limit once, reloaded from storage on first use so its count is current. Example:
    ''' Narok 2 with PocetOdebranych 2 leaves 0, so the price is swapped for the default suborder
    ''' price and True is returned with no count change. Otherwise the count rises by one and False
    ''' is returned, as it is when no limit is found.
    ''' </summary>
    Private Function OmezeniOdberu(ByVal Produkt As clsLOCProdukt, ByRef Cena As clsLOCVypoctenaCena) As Boolean
        If Cena.IDOmezeni.HasValue = True Then
            Dim lOmezeni As clsLOCOmezeniOdberu = colLOCOmezeniOdberu.DejOmezeniOdberu(mKlient, Cena.IDOmezeni)
            If lOmezeni Is Nothing = False Then
                If mKolekceOmezeni.Count = 0 OrElse mKolekceOmezeni.Contains(lOmezeni) = False Then
                    lOmezeni.ReloadMeNasilne()
                    mKolekceOmezeni.Add(lOmezeni)
                End If
                If lOmezeni.Narok - lOmezeni.PocetOdebranych <= 0 Then
                    Cena = colLOCVypocteneCeny.DejVypoctenuCenu(Produkt, TableBasedCollection(Of clsLOCObjednavkaStravovani, Integer).GetItem(clsVydej.IDVychoziPodobjednavkaHS))
                    Return True
                Else
                    lOmezeni.PocetOdebranych += 1
                    Return False
                End If
            End If
            Return False
        End If
        Return False
    End Function
#End Region

#Region "Kontrola omezeni odberu - objednavky (priadani do tabulky odberu)"
    ''' <summary>
    ''' Same counting as OmezeniOdberu for preorders, but without a reload or a price swap. When the
    ''' entitlement is used up, nothing changes.
    ''' </summary>
    Private Sub OmezeniObjednavky(ByVal Produkt As clsLOCProdukt, ByVal Omezeni As Short?)
        If Not Omezeni.HasValue Then
            Exit Sub
        End If
        Dim lOmezeni As clsLOCOmezeniOdberu = colLOCOmezeniOdberu.DejOmezeniOdberu(mKlient, Omezeni)
        If lOmezeni Is Nothing = False Then
            If mKolekceOmezeni.Count = 0 OrElse mKolekceOmezeni.Contains(lOmezeni) = False Then
                mKolekceOmezeni.Add(lOmezeni)
            End If
            If lOmezeni.Narok - lOmezeni.PocetOdebranych <= 0 Then
            Else
                lOmezeni.PocetOdebranych += 1
            End If
        End If
        Exit Sub
    End Sub
#End Region

#Region "Vratenie pouzitych omezeni odberu pri odlozeni (mazani) objednavky"
    ''' <summary>
    ''' Scans from the start and stops at the first item that is not a preorder, so only preorders
    ''' at the head of the list give entitlements back.
    ''' </summary>
    Private Sub VratOmezeniOdlozenychObjednavek()
        For Each Polozka As PolozkaOdberu In Me.PolozkyOdberu
            If Polozka.JeObjednavka = True Then
                If Polozka.IDOmezeniObjednavka.HasValue = True AndAlso Polozka.Odlozit = True Then
                    For Each lOmezeni As clsLOCOmezeniOdberu In Me.mKolekceOmezeni
                        If lOmezeni.IDOmezeni = Polozka.IDOmezeniObjednavka Then
                            lOmezeni.PocetOdebranych -= 1
                            Exit For
                        End If
                    Next
                End If
            Else
                Exit For
            End If
        Next
    End Sub
#End Region

#Region "Načtení starého odběru za účelem storna"
    ''' <summary>
    ''' Loads either the take of the given passage or the client's last take. The date comes from
    ''' the first record's passage, and each record is added through NastavPoradiAPridej while
    ''' storno mode keeps the total unchanged.
    ''' </summary>
    Private Sub NactiOdber(Optional ByVal Pruchod As clsPruchod = Nothing)
        Dim lDt As DataTable
        If Pruchod Is Nothing = False Then
            lDt = StravovaniDB.DejOdberPruchodu(Pruchod, mKlient)
        Else
            lDt = StravovaniDB.DejPosledniOdberKlienta(mKlient, Me.JeHotovostni)
        End If
        Dim lOdbery As New colOdbery(lDt)
        If lOdbery.Count > 0 Then
            DatumOdberu = lOdbery.First().Pruchod.DatumPruchodu
            For Each lOdber As clsOdber In lOdbery
                ' StrornujPohledavku refunds an item of a payroll order through payroll, so such a
                ' storno takes the payroll branches and nothing is paid out in cash.
                If lOdber.Pohledavka.Objednavka.SrazetZeMzdy Then mZeMzdy = True
                Dim lPolozka As New PolozkaOdberu(lOdber)
                NastavPoradiAPridej(lPolozka)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Does not change the item's Storno flag itself; it returns whether the caller may. Undoing a
    ''' cancellation adds the price back. Cancelling needs either no closing record or the
    ''' database's consent. Example with 0 places: cancelling a 45.50 item from zero gives an
    ''' unrounded -45.50 and a total of -46.
    ''' </summary>
    Public Function StornoPolozky(ByVal pPolozka As PolozkaOdberu) As Boolean
        If pPolozka.Storno = True Then
            mCelkovyOdberNeZaokr = mCelkovyOdberNeZaokr + pPolozka.Cena
            CelkovyOdber = Math.Floor(mCelkovyOdberNeZaokr * (10 ^ clsVydej.PocetMistZaokrouhleni)) / (10 ^ clsVydej.PocetMistZaokrouhleni)
            Return True
        Else
            If (pPolozka.Odber.PolozkaUzaverkyOdberu Is Nothing OrElse StravovaniDB.MuzemStornoPolozkuOdberu(pPolozka.Odber.PolozkaUzaverkyOdberu.ID)) Then
                mCelkovyOdberNeZaokr = mCelkovyOdberNeZaokr - pPolozka.Cena
                CelkovyOdber = Math.Floor(mCelkovyOdberNeZaokr * (10 ^ clsVydej.PocetMistZaokrouhleni)) / (10 ^ clsVydej.PocetMistZaokrouhleni)
                Return True
            Else
                RaiseEvent NejdeStornovat()
                Return False
            End If
        End If
    End Function
#End Region

#Region "Ukladanie do databazy"
    ''' <summary>
    ''' A new claim with a fresh ID, holding the cash and invoice parts from the computed price; its
    ''' ID joins the document list.
    ''' </summary>
    Private Sub UlozPolozku(ByVal Polozka As PolozkaOdberu)
        Dim lNewPohl As clsLOCOdberAPohledavka = TableBasedCollection(Of clsLOCOdberAPohledavka, Guid).GetNewItem()
        Dim lNewGuid As Guid = Guid.NewGuid()
        With lNewPohl
            .LOCProdukt = Polozka.Produkt
            .LOCKlient = mKlient
            .LOCKarta = mKarta
            .LOCObjednavkaStravovani = mObjednavka
            .PohledavkyID = lNewGuid
            .LOCPruchod = mPruchod
            .IDOmezeni = Polozka.VypoctenaCena.IDOmezeni
            .DatumOdberu = Date.Now
            .TypSluzby = "MEN"
            .Zkratka = Polozka.Produkt.Zkratka
            .Popis = Polozka.Produkt.Nazev
            .ZdrojeID = Polozka.VypoctenaCena.ZdrojeID
            .CastkaHotove = Polozka.VypoctenaCena.CastkaHotove
            .CastkaFaktura = Polozka.VypoctenaCena.CastkaFaktura
            .DUZP = Date.Today
            .SazbaDPH = Polozka.SazbaDPH
            .KartaRucne = mKartaRucne
            .JePreneseno = False
        End With
        StravovaniDB.UlozPolozku(lNewPohl)
        mGuidyPohledavekNaDoklad.Add(lNewGuid)
    End Sub

    ''' <summary>
    ''' Reuses the preorder's existing claim ID, so nothing joins the document list, and it stamps
    ''' the preorder as taken with the record's time.
    ''' </summary>
    Private Sub UlozObjednavku(ByVal Polozka As PolozkaOdberu)
        Dim lNewPohl As clsLOCOdberAPohledavka = TableBasedCollection(Of clsLOCOdberAPohledavka, Guid).GetNewItem()
        With lNewPohl
            .LOCProdukt = Polozka.Produkt
            .LOCKlient = mKlient
            .LOCKarta = mKarta
            .LOCObjednavkaStravovani = mObjednavka
            .PohledavkyID = Polozka.Objednavka.PohledavkyID
            .LOCPruchod = mPruchod
            .IDOmezeni = Polozka.IDOmezeniObjednavka
            .DatumOdberu = Date.Now
            .DUZP = Date.Today
            .KartaRucne = mKartaRucne
            .JePreneseno = False
        End With
        StravovaniDB.UlozObjednavkuJednorazovu(lNewPohl)
        Polozka.Objednavka.Odebrano = lNewPohl.DatumOdberu
        Polozka.Objednavka.SaveMe()
    End Sub

    ''' <summary>
    ''' The menu claim uses the item's own cash and invoice prices, and each component is then
    ''' linked to the ID that the menu save returns.
    ''' </summary>
    Private Sub UlozMenu(ByVal Polozka As PolozkaOdberu)
        Dim lNewPohl As clsLOCOdberAPohledavka = TableBasedCollection(Of clsLOCOdberAPohledavka, Guid).GetNewItem()
        Dim lNewGuid As Guid = Guid.NewGuid()
        With lNewPohl
            .LOCProdukt = Polozka.Produkt
            .LOCKlient = mKlient
            .LOCKarta = mKarta
            .LOCObjednavkaStravovani = mObjednavka
            .PohledavkyID = lNewGuid
            .LOCPruchod = mPruchod
            .IDOmezeni = Polozka.VypoctenaCena.IDOmezeni
            .DatumOdberu = Date.Now
            .TypSluzby = "MEN"
            .Zkratka = Polozka.Produkt.Zkratka
            .Popis = Polozka.Produkt.Nazev
            .ZdrojeID = Polozka.VypoctenaCena.ZdrojeID
            .CastkaHotove = Polozka.Cena
            .CastkaFaktura = Polozka.CenaFaktura
            .DUZP = Date.Today
            .SazbaDPH = Polozka.SazbaDPH
            .KartaRucne = mKartaRucne
            .JePreneseno = False
        End With
        Dim lNewMenu As Guid = StravovaniDB.UlozPolozku(lNewPohl)
        mGuidyPohledavekNaDoklad.Add(lNewGuid)
        For Each Produkt As PolozkaOdberu In Polozka.ProduktyVMenu
            StravovaniDB.UlozPolozkuMenu(lNewMenu, Produkt.Produkt.ID)
        Next
    End Sub

    ''' <summary>
    ''' The whole amount goes to the cash part with a zero invoice part, under the configured
    ''' marking source, dated by day only.
    ''' </summary>
    Private Sub UlozMarkovani(ByVal Polozka As PolozkaOdberu)
        Dim lNewPohl As clsLOCOdberAPohledavka = TableBasedCollection(Of clsLOCOdberAPohledavka, Guid).GetNewItem()
        Dim lNewGuid As Guid = Guid.NewGuid()
        With lNewPohl
            .LOCKlient = mKlient
            .LOCKarta = mKarta
            .LOCObjednavkaStravovani = mObjednavka
            .PohledavkyID = lNewGuid
            .LOCPruchod = mPruchod
            .DatumOdberu = Date.Today
            .TypSluzby = "MEN"
            .Zkratka = "MAR"
            .Popis = Polozka.Nazev
            .ZdrojeID = clsVydej.ZdrojMarkovani
            .CastkaHotove = Polozka.Cena
            .CastkaFaktura = 0
            .DUZP = Date.Today
            .SazbaDPH = Polozka.SazbaDPH
            .KartaRucne = mKartaRucne
            .JePreneseno = False
        End With
        StravovaniDB.UlozPolozku(lNewPohl)
        mGuidyPohledavekNaDoklad.Add(lNewGuid)
    End Sub

    ''' <summary>
    ''' Stores the rounding gap at a VAT rate of 0 under its own configured source.
    ''' </summary>
    Private Sub UlozHalerove()
        Dim lNewPohl As clsLOCOdberAPohledavka = TableBasedCollection(Of clsLOCOdberAPohledavka, Guid).GetNewItem()
        Dim lNewGuid As Guid = Guid.NewGuid()
        With lNewPohl
            .LOCKlient = mKlient
            .LOCKarta = mKarta
            .LOCObjednavkaStravovani = mObjednavka
            .PohledavkyID = lNewGuid
            .LOCPruchod = mPruchod
            .DatumOdberu = Date.Today
            .TypSluzby = "MEN"
            .Zkratka = "HAL"
            .Popis = common.Roos.GRS(3290)
            .ZdrojeID = clsVydej.ZdrojHalerovehoVyrovnani
            .CastkaHotove = mHalerovaVyrovnaniCena
            .CastkaFaktura = 0
            .DUZP = Date.Today
            .SazbaDPH = 0
            .KartaRucne = mKartaRucne
            .JePreneseno = False
        End With
        StravovaniDB.UlozPolozku(lNewPohl)
        mGuidyPohledavekNaDoklad.Add(lNewGuid)
    End Sub

    ''' <summary>
    ''' The VAT rate is looked up by the character whose code is the configured
    ''' clsVydej.ZdrojPreplatekCeninDPH value.
    ''' </summary>
    Private Sub UlozPreplatekCenin()
        Dim lNewPohl As clsLOCOdberAPohledavka = TableBasedCollection(Of clsLOCOdberAPohledavka, Guid).GetNewItem()
        Dim lNewGuid As Guid = Guid.NewGuid()
        With lNewPohl
            .LOCKlient = mKlient
            .LOCKarta = mKarta
            .LOCObjednavkaStravovani = mObjednavka
            .PohledavkyID = lNewGuid
            .LOCPruchod = mPruchod
            .DatumOdberu = Date.Today
            .TypSluzby = "MEN"
            .Zkratka = "PRE"
            .Popis = common.Roos.GRS(3237)
            .ZdrojeID = clsVydej.ZdrojPreplatekCenin
            .CastkaHotove = mPreplatekCeninCena
            .CastkaFaktura = 0
            .DUZP = Date.Today
            .SazbaDPH = StravovaniDB.DejSazbuDPH(ChrW(clsVydej.ZdrojPreplatekCeninDPH))
            .KartaRucne = mKartaRucne
            .JePreneseno = False
        End With
        StravovaniDB.UlozPolozku(lNewPohl)
        mGuidyPohledavekNaDoklad.Add(lNewGuid)
    End Sub

    ''' <summary>
    ''' One voucher payment per unit at the voucher's face value; no payment ID is kept for a
    ''' receipt.
    ''' </summary>
    Private Sub UlozPlatbuStravenka(ByVal Polozka As PolozkaOdberu)
        Dim lNewPlatba As clsLOCPlatba = TableBasedCollection(Of clsLOCPlatba, Guid).GetNewItem()
        With lNewPlatba
            .LOCKlient = mKlient
            .LOCKarta = mKarta
            .TypSluzby = "DOB"
            .Zkratka = Polozka.Stravenka.Zkratka
            .Popis = Polozka.Nazev
            .Castka = Polozka.Stravenka.Hodnota
            .IDkZpusobyPlatby = sys.ZpusobyPlatby.Stravenka
            .KartaRucne = mKartaRucne
            .JePreneseno = False
        End With
        StravovaniDB.UlozPlatbu(lNewPlatba)
    End Sub

    ''' <summary>
    ''' A cash top-up of the positive mNabito; its ID is kept for the receipt after completion.
    ''' </summary>
    Private Sub UlozPlatbuNabiti()
        Dim lNewPlatba As clsLOCPlatba = TableBasedCollection(Of clsLOCPlatba, Guid).GetNewItem()
        With lNewPlatba
            .LOCKlient = mKlient
            .LOCKarta = mKarta
            .TypSluzby = "DOB"
            .Zkratka = "DOB"
            .Popis = common.Roos.GRS(669)
            .Castka = mNabito
            .IDkZpusobyPlatby = sys.ZpusobyPlatby.Hotovost
            .KartaRucne = mKartaRucne
            .JePreneseno = False
        End With
        mGuidPlatby = StravovaniDB.UlozPlatbu(lNewPlatba)
    End Sub

    ''' <summary>
    ''' Stores the negative mNabito as it is, so the amount carries the payout sign.
    ''' </summary>
    Private Sub UlozPlatbaVybiti()
        Dim lNewPlatba As clsLOCPlatba = TableBasedCollection(Of clsLOCPlatba, Guid).GetNewItem()
        With lNewPlatba
            .LOCKlient = mKlient
            .LOCKarta = mKarta
            .TypSluzby = "DOB"
            .Zkratka = "VYB"
            .Popis = common.Roos.GRS(697)
            .Castka = mNabito
            .IDkZpusobyPlatby = sys.ZpusobyPlatby.Hotovost
            .KartaRucne = mKartaRucne
            .JePreneseno = False
        End With
        mGuidPlatby = StravovaniDB.UlozPlatbu(lNewPlatba)
    End Sub

    ''' <summary>
    ''' The code and description are picked by sign, and the payment goes to the remote database,
    ''' whose returned ID is kept for the receipt.
    ''' </summary>
    Private Sub UlozPlatbaStorno()
        Dim lNewPlatba As clsLOCPlatba = TableBasedCollection(Of clsLOCPlatba, Guid).GetNewItem()
        With lNewPlatba
            .LOCKlient = mKlient
            .LOCKarta = mKarta
            .TypSluzby = "DOB"
            If mNabito < 0 Then
                .Zkratka = "DOB"
                .Popis = common.Roos.GRS(669)
            Else
                .Zkratka = "VYB"
                .Popis = common.Roos.GRS(697)
            End If
            .Castka = mNabito
            .IDkZpusobyPlatby = sys.ZpusobyPlatby.Hotovost
            .KartaRucne = mKartaRucne
            .JePreneseno = False
        End With
        mGuidPlatby = StravovaniDB.UlozPlatbuDoVzdaleneDatabaze(lNewPlatba)
    End Sub

    Private Sub UlozPlatbuZeMzdy()
        Dim lNewPlatba As clsLOCPlatba = TableBasedCollection(Of clsLOCPlatba, Guid).GetNewItem()
        With lNewPlatba
            .LOCKlient = mKlient
            .LOCKarta = mKarta
            .TypSluzby = "DOB"
            .Zkratka = "DOB"
            .Popis = common.Roos.GRS(1977)
            .Castka = CelkovyOdber
            .IDkZpusobyPlatby = sys.ZpusobyPlatby.ZeMzdy
            .KartaRucne = mKartaRucne
            .JePreneseno = False
        End With
        StravovaniDB.UlozPlatbu(lNewPlatba)
    End Sub

    ''' <summary>
    ''' The refund is stored negated, as a payout.
    ''' </summary>
    Private Sub UlozPlatbuVracetNaStravenky()
        Dim lNewPlatba As clsLOCPlatba = TableBasedCollection(Of clsLOCPlatba, Guid).GetNewItem()
        With lNewPlatba
            .LOCKlient = mKlient
            .LOCKarta = mKarta
            .TypSluzby = "DOB"
            .Zkratka = "VYB"
            .Popis = common.Roos.GRS(697)
            .Castka = -mVraceniZaStravenku
            .IDkZpusobyPlatby = sys.ZpusobyPlatby.Hotovost
            .KartaRucne = mKartaRucne
            .JePreneseno = False
        End With
        mGuidPlatby = StravovaniDB.UlozPlatbu(lNewPlatba)
    End Sub

    ''' <summary>
    ''' Each manual claim is saved against this take's client.
    ''' </summary>
    Private Sub UlozRucniPohledavky()
        For Each lRucniPohledavka As clsLOCRucniPohledavka In RucniPohledavky
            StravovaniDB.UlozRucniPohledavku(lRucniPohledavka, Klient)
        Next
    End Sub
#End Region


End Class
