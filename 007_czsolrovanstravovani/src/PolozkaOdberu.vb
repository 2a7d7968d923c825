Imports cz.solrovan.common
Imports System.Text
Imports System.Collections.ObjectModel

''' <summary>
''' Reprezentuje jednu položku výdeje. Produkt, nebo Stravenka
''' </summary>
Public Class PolozkaOdberu
    Inherits clsPropertyChangedBase

    ''' <summary>
    ''' Produkt and Cena must not be Nothing; both are read at once. The item gets a fresh Guid
    ''' because it is not stored yet.
    ''' </summary>
    Sub New(ByVal Produkt As clsLOCProdukt, ByVal Cena As clsLOCVypoctenaCena, ByVal TypObjednavkyStranovani As clsLOCTypObjednavkyStravovani, Optional ByVal NadOmezeni As Boolean = False)
        mID = System.Guid.NewGuid 'Výběr produktu žádné ID ještě nemá
        mProdukt = Produkt
        mNazev = Produkt.Nazev
        mVypocetenaCena = Cena
        mCena = Cena.CastkaHotove
        mCenaFaktura = Cena.CastkaFaktura
        mSazbaDPH = Cena.SazbaDPH
        mJeSlozena = Produkt.JeSlozen
        mNadOmezeni = NadOmezeni

        ' The handler is bound to this collection instance. A collection assigned later through
        ' ProduktyVMenu is not watched.
        If mJeSlozena Then
            AddHandler mProduktySlozene.CollectionChanged, AddressOf ZmenaPolozekMenu
            'Pevná cena menu je v nulovém ceníku, i když to má být pevná,...
            If (mCena = Nothing AndAlso mCenaFaktura = Nothing) Then
                mCena = Nothing
                mVzorecMenu = colLOCVzorceMenu.DejVzorecMenu(Produkt.ID)
                mJeOtevreneMenu = True
            Else
                mJePevnaCenaMenu = True
            End If
        End If

    End Sub

    Sub New(ByVal Stravenka As clsLOCStravenka)
        mID = System.Guid.NewGuid  'Výběr produktu žádné ID ještě nemá
        mStravenka = Stravenka
        mNazev = Stravenka.Nazev
        ' A voucher is entered as a negative price so it lowers the total. A value of 80 gives
        ' Cena -80. CenaFaktura stays 0.
        mCena = Stravenka.Hodnota * -1
        mSazbaDPH = CInt(0)
        mJeStravenka = True
    End Sub


    ''' <summary>
    ''' A manually entered item has no VypoctenaCena, and CenaFaktura stays 0.
    ''' </summary>
    Sub New(ByVal Nazev As String, ByVal Cena As Decimal, ByVal SazbaDPH As Integer)
        mID = System.Guid.NewGuid  'Zatím není definována v databázi
        mNazev = Nazev
        mCena = Cena
        mSazbaDPH = SazbaDPH
        mJeMarkovani = True
    End Sub

    ''' <summary>
    ''' Keeps the ID of the existing Odber and its Pohledavka. Produkt stays Nothing, so JeSlozen is
    ''' False.
    ''' </summary>
    Sub New(ByVal pOdber As clsOdber)
        mOdber = pOdber
        mID = pOdber.ID
        mNazev = pOdber.Produkt.Nazev
        mCena = pOdber.Pohledavka.CastkaHotove
        mSazbaDPH = pOdber.Pohledavka.SazbaDPH
        mIDPohledavky = pOdber.Pohledavka.ID
    End Sub

    ''' <summary>
    ''' Every link from the order to the product must be set. Cena stays 0, so NulovaCena is True.
    ''' </summary>
    Sub New(ByVal Objednavka As clsLOCObjednavkaJednorazova)
        mID = System.Guid.NewGuid
        mProdukt = Objednavka.LOCKatalogObjednavky.LOCJidelnicek.LOCProdukt
        mNazev = mProdukt.Nazev
        mObjednavka = Objednavka
        mIDOmzeni = Objednavka.IDOmezeni
        mJeObjednavka = True
    End Sub


#Region "Property"
#Region "ReadOnly"
    Private mJeSlozena As Boolean = False

    Private mID As Guid
    Private mProdukt As clsLOCProdukt
    Private mStravenka As clsLOCStravenka
    Private mOdber As clsOdber = Nothing
    Private mPocetPolozek As Nullable(Of Decimal) = Nothing
    Private mIDPohledavky As Guid
    Private mObjednavka As clsLOCObjednavkaJednorazova = Nothing
    Private mStorno As Boolean = False
    Private mJeStravenka As Boolean = False
    Private mJeMarkovani As Boolean = False
    Private mJeOtevreneMenu As Boolean = False
    Private mJeObjednavka As Boolean = False
    Private mOdlozit As Boolean = False
    Private mIDOmzeni As Nullable(Of Int16)
    Private mJePevnaCenaMenu As Boolean = False

    ''' <summary>
    ''' Produkt (nelze měnit)
    ''' </summary>
    Public ReadOnly Property Produkt() As clsLOCProdukt
        Get
            Return mProdukt
        End Get
    End Property

    ''' <summary>
    ''' Stravenka (nelze měnit)
    ''' </summary>
    Public ReadOnly Property Stravenka() As clsLOCStravenka
        Get
            Return mStravenka
        End Get
    End Property

    Private mVypocetenaCena As clsLOCVypoctenaCena
    Public Property VypoctenaCena() As clsLOCVypoctenaCena
        Get
            Return mVypocetenaCena
        End Get
        Set(ByVal value As clsLOCVypoctenaCena)
            mVypocetenaCena = value
            OnPropertyChanged("VypoctenaCena")
        End Set
    End Property

    Public ReadOnly Property Objednavka() As clsLOCObjednavkaJednorazova
        Get
            Return mObjednavka
        End Get
    End Property

    Public ReadOnly Property Odber() As clsOdber
        Get
            Return mOdber
        End Get
    End Property

    ''' <summary>
    ''' ID pohledávky (nelze měnit)
    ''' </summary>
    Public ReadOnly Property IDPohledavky() As Guid
        Get
            Return mIDPohledavky
        End Get
    End Property

    ''' <summary>
    ''' Pořadí ve výdeji
    ''' </summary>
    Public Property Poradi() As Integer
        Get
            Return mPoradi
        End Get
        Set(ByVal value As Integer)
            mPoradi = value
            'Nemělo by se volat při načítání!
            OnPropertyChanged("Poradi")
        End Set
    End Property
    Private mPoradi As Integer

    ''' <summary>
    ''' Název položky (nelze měnit)
    ''' </summary>
    Public ReadOnly Property Nazev() As String
        Get
            Return mNazev
        End Get
    End Property
    Private mNazev As String

    ''' <summary>
    ''' Počet položek, při zadání se přepočítá cena
    ''' </summary>
    Public Property PocetPolozek() As Nullable(Of Decimal)
        Get
            Return mPocetPolozek
        End Get
        Set(ByVal value As Nullable(Of Decimal))
            ' Recomputes only for a value. Setting Nothing keeps the last price. Recomputing needs
            ' VypoctenaCena, which only the product constructor or the VypoctenaCena setter
            ' provides.
            mPocetPolozek = value
            If value.HasValue Then
                SpoctiCenuPolozky()
            End If
            OnPropertyChanged("PocetPolozek")
        End Set
    End Property

    ''' <summary>
    ''' Cena
    ''' </summary>
    Public Property Cena() As Decimal
        Get
            Return mCena
        End Get
        Set(ByVal value As Decimal)
            mCena = value
            OnPropertyChanged("Cena")
        End Set
    End Property
    Private mCena As Decimal

    Public Property CenaFaktura() As Decimal
        Get
            Return mCenaFaktura
        End Get
        Set(ByVal value As Decimal)
            mCenaFaktura = value
            OnPropertyChanged("CenaFaktura")
        End Set
    End Property

    Private mCenaFaktura As Decimal

    ''' <summary>
    ''' Vzorec pro výpočet ceny otevřeného menu
    ''' </summary>
    Private mVzorecMenu As clsLOCVzorecMenu


    Private mSazbaDPH As Nullable(Of Integer)
    ''' <summary>
    ''' Sazba DPH
    ''' </summary>
    Public ReadOnly Property SazbaDPH() As Nullable(Of Integer)
        Get
            Return mSazbaDPH
        End Get
    End Property

    ''' <summary>
    ''' Je označeno, že se jedná o markování (nastavení jak ceny, tak ceny faktura
    ''' </summary>
    Public ReadOnly Property JeMarkovani() As Boolean
        Get
            Return mJeMarkovani
        End Get
    End Property

    Public ReadOnly Property JeStravenka() As Boolean
        Get
            Return mJeStravenka
        End Get
    End Property

    ''' <summary>
    ''' je označeno, že se jedná o pokrmy přes omezení    VIZ PRODUKT   - napr. Svatba
    ''' </summary>
    Private mNadOmezeni As Boolean
    ''' <summary>
    ''' Přes omezení. Volá se pouze při 1 typu výdeje, kde je definice "Obědy a přes obědy"
    ''' </summary>
    Public Property NadOmezeni() As Boolean
        Get
            Return mNadOmezeni
        End Get
        Set(ByVal value As Boolean)
            mNadOmezeni = value
            OnPropertyChanged("NadOmezeni")
        End Set
    End Property

    Public ReadOnly Property JeSlozen() As Boolean
        Get
            Return mJeSlozena
        End Get
    End Property

    Public Property JeOtevreneMenu() As Boolean
        Get
            Return mJeOtevreneMenu
        End Get
        Set(ByVal value As Boolean)
            mJeOtevreneMenu = value
            OnPropertyChanged("JeOtevreneMenu")
        End Set
    End Property

    Public ReadOnly Property JeObjednavka() As Boolean
        Get
            Return mJeObjednavka
        End Get

    End Property

    Public Property Storno() As Boolean
        Get
            Return mStorno
        End Get
        Set(ByVal value As Boolean)
            mStorno = value
            OnPropertyChanged("Storno")
        End Set
    End Property

    ''' <summary>
    ''' Toto je administrativní terminologie pro pokrmy, které mají být v budoucnu ignorovány. 
    '''  Stravování je naúčtuje, skladové a účetní doklady vystaví, 
    ''' ale na konci se ješte prohledá celý odběr stravníka a ty položky, které mají TRUE skončí k odlození
    '''  a ze zůstanou, tak se uloží
    ''' </summary>
    Public Property Odlozit() As Boolean
        Get
            Return mOdlozit
        End Get
        Set(ByVal value As Boolean)
            mOdlozit = value
            OnPropertyChanged("Odlozit")
        End Set
    End Property
#End Region

#Region "ReadWrite"
    Private mProduktySlozene As New ObservableCollection(Of PolozkaOdberu)

    Private Sub ZmenaPolozekMenu(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

        ' A fixed-price menu keeps its price. An open menu is repriced on every add, remove or
        ' replace.
        If Not mJePevnaCenaMenu Then
            PrepocitajCenuMenu()
        End If

        OnPropertyChanged("ProduktyVMenu")
        ' Raised even when the price did not change, because mCena is written directly and no
        ' setter notifies.
        OnPropertyChanged("Cena")
    End Sub


    ''' <summary>
    ''' Položky, které se vešly do menu. (jen pokud je JeSlozen=True)
    ''' </summary>
    Public Property ProduktyVMenu() As ObservableCollection(Of PolozkaOdberu)
        Get
            Return mProduktySlozene
        End Get
        Set(ByVal value As ObservableCollection(Of PolozkaOdberu))
            mProduktySlozene = value
            OnPropertyChanged("ProduktyVMenu")
        End Set
    End Property

    ''' <summary>
    ''' Položka má nulovou cenu..? NOTE:je to jako pevná cena 0.00 (data navíc. Při takové položce se počítá s tím, že je někdy tahaná kolekce nesmí se vynechat)
    ''' </summary>
    ''' <remarks>Složená položka (menu) se za nulovou nepovažuje</remarks>
    Public ReadOnly Property NulovaCena() As Boolean
        Get
            ' A menu is never treated as zero-priced. An open menu with no items yet also has Cena
            ' 0.
            If Convert.ToDouble(Me.Cena) = 0 AndAlso Not Me.JeSlozen Then Return True
            Return False
        End Get
    End Property

#End Region
#End Region

    ''' <summary>
    ''' je objednávka přes omezení?
    ''' </summary>
    Public ReadOnly Property IDOmezeniObjednavka() As Nullable(Of Int16)
        Get
            Return mIDOmzeni
        End Get
    End Property

    'prepocet ceny menu
    Private Sub PrepocitajCenuMenu()
        ' Builds a batch that fills a table variable with the VypoctenaCena ID of each item. Every
        ' item in the menu must have a VypoctenaCena.
        Dim sb As New StringBuilder
        sb.AppendLine("DECLARE  @Menu  AS TABLE(IDVypocteneCeny INT)")
        For Each Polozka As PolozkaOdberu In ProduktyVMenu
            sb.AppendLine("INSERT INTO @Menu VALUES(" & Polozka.VypoctenaCena.ID & ")")
        Next

        ' An empty menu sends only the DECLARE. The price then comes from the formula alone.
        Dim dt As DataTable = StravovaniDB.VypoctiCenuMenu(sb.ToString, mVzorecMenu)

        ' Reads the first row only. An empty result or a null column throws. The fields are set
        ' directly, so no change is raised from here.
        mCena = CDec(dt.Rows(0)("Hotove"))
        mCenaFaktura = CDec(dt.Rows(0)("Faktura"))
    End Sub


    ''' <summary>
    ''' Přepočítá aktuální cenu na cenu pro zadaný počet položek
    ''' </summary>
    Private Sub SpoctiCenuPolozky()
        ' Multiplies the unit prices by the count, then rounds up to
        ' clsVydej.PocetMistZaokrouhleniPolozky places. With 12.35 × 0.3 = 3.705 and 2 places, the
        ' result is Ceiling(370.5) / 100 = 3.71. With 0 places it is 4.
        Dim SoucinHotove As Decimal = Me.VypoctenaCena.CastkaHotove * Me.PocetPolozek
        Dim SoucinFaktura As Decimal = Me.PocetPolozek * Me.VypoctenaCena.CastkaFaktura
        ' Math.Ceiling rounds toward positive infinity, so negative amounts move toward zero. The
        ' setters raise the change events.
        Me.Cena = Math.Ceiling(SoucinHotove * CDec(Math.Pow(10, clsVydej.PocetMistZaokrouhleniPolozky))) / CDec(Math.Pow(10, clsVydej.PocetMistZaokrouhleniPolozky))
        Me.CenaFaktura = Math.Ceiling(SoucinFaktura * CDec(Math.Pow(10, clsVydej.PocetMistZaokrouhleniPolozky))) / CDec(Math.Pow(10, clsVydej.PocetMistZaokrouhleniPolozky))
    End Sub

End Class
