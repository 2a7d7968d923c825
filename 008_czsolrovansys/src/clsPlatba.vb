Imports cz.solrovan.common
''' <summary>
''' Represents one row of the Platby table. All properties are read-only. Obtain instances through
''' colPlatby.GetItem, not the constructor.
''' </summary>
Public Class clsPlatba
    Inherits common.DataRowBasedObject
    ''' <summary>
    ''' GetLoadParams calls this last, so the values set here win. WHERE 0=1 replaces TOP 0 for the
    ''' initial load, and both return the schema with no rows.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As common.DataRowBasedObject.LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Platby WHERE 0=1"
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM Platby WHERE 1=1"
    End Sub
    ''' <summary>
    ''' Vloží nabití kreditu.
    ''' </summary>
    ''' <param name="NabitiInfo">Struktura obsahující všechny potrřebné parametry.</param>
    ''' <returns></returns>
    ''' <remarks>Je tu zvláštní metoda proto, než jsem to ztekl u nabíjení do WEB.</remarks>
    Public Shared Function VlozNabiti(ByVal NabitiInfo As clsPlatba.NabitiInfo) As clsPlatba
        ' The insert changes client balances and debts. Both shared tables are refreshed before
        ' the new payment is looked up, so callers never see stale totals next to the new row.
        Dim tID As Guid = SystemDB.VlozNabiti(NabitiInfo)
        colKonta.UpdateSharedTable()
        colCelkoveDluhyKlientu.UpdateSharedTable()
        ' The Guid returned by the insert is the key of the new Platby row.
        Return colPlatby.GetItem(tID)
    End Function

    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' Castka is shown with two decimals, so 150 becomes "150.00", using the current
            ' culture's separator.
            Return ZpusobyPlatbyPopis & " | " & Castka.ToString("0.00") & " | " & Klient.CeleJmeno
        End Get
    End Property
    Public Overrides ReadOnly Property ToStringPvP As String
        Get
            Return Roos.GRS(2769) & ToStringP
        End Get
    End Property

#Region "Delky retezcu"
    ''' <summary>
    ''' Shared, so every payment returns the same DelkyRetezcu instance.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property
#End Region
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim LoadParams As New LoadParams
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM Platby WHERE 1=1"
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Platby"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        LoadParams.ConnectionName = "System"
        LoadParams.TableName = "Platby"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colPlatby"
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub

    Public ReadOnly Property Castka() As Decimal
        Get
            Return CDec(Me("Castka"))
        End Get
    End Property
    Public ReadOnly Property ID() As Guid
        Get
            Return CType(Me("ID"), Guid)
        End Get
    End Property
    Public ReadOnly Property Doklad() As clsDoklad
        Get
            ' A missing reference yields Nothing instead of a collection lookup. The same pattern
            ' is used for Karta, Klient, PopisPohledavky and Terminal.
            If Me("IDDoklady") Is Nothing Then Return Nothing
            Return colDoklady.GetItem(CInt(Me("IDDoklady")))
        End Get
    End Property
    Public ReadOnly Property Karta() As clsKarta
        Get
            If Me("IDKarty") Is Nothing Then Return Nothing
            Return colKarty.GetItem(CInt(Me("IDKarty")))
        End Get
    End Property
    Public ReadOnly Property Klient() As clsKlient
        Get
            If Me("IDKlienti") Is Nothing Then Return Nothing
            Return colKlienti.GetItem(CInt(Me("IDKlienti")))
        End Get
    End Property
    Public ReadOnly Property kZpusobyPlatby() As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of ZpusobyPlatby))
        Get
            Return colZpusobyPlatby.DejKolekci
        End Get
    End Property
    Public ReadOnly Property ZpusobyPlatbyPopis() As String
        Get
            ' SingleOrDefault throws if two descriptions share one ID. When there is no match, an
            ' empty string is returned instead.
            Dim tPopisEnumu = kZpusobyPlatby.SingleOrDefault(Function(f) f.ID = Me.IDkZpusobyPlatby)
            If tPopisEnumu IsNot Nothing Then
                Return tPopisEnumu.Popis
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Klicovy vlastnost na objektu, ktery se chova nenormalne.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IDkZpusobyPlatby() As ZpusobyPlatby
        Get
            ' Asc takes the character code of the first character of the stored value, so a stored
            ' "A" yields 65, which is then converted to the enum. The column is read as one
            ' character, matching DelkyRetezcu.IDkZpusobyPlatby. An empty string makes Asc throw.
            Return Asc(Me("IDkZpusobyPlatby"))
        End Get
    End Property
    Public ReadOnly Property PopisPohledavky() As clsPopisPohledavky
        Get
            If Me("IDPopisyPohledavek") Is Nothing Then Return Nothing
            Return colPopisyPohledavek.GetItem(CInt(Me("IDPopisyPohledavek")))
        End Get
    End Property
    Public ReadOnly Property Terminal As clsTerminal
        Get
            If Me("IDTerminaly") Is Nothing Then Return Nothing
            Return colTerminaly.GetItem(CShort(Me("IDTerminaly")))
        End Get
    End Property
    Public ReadOnly Property KartaRucne() As Boolean?
        Get
            Return Me("KartaRucne")
        End Get
    End Property
    Public ReadOnly Property SessID() As Integer
        Get
            Return CInt(Me("SessID"))
        End Get
    End Property
    Public ReadOnly Property Uhrazeno() As Date
        Get
            Return CDate(Me("Uhrazeno"))
        End Get
    End Property
    Public ReadOnly Property Vlozeno() As Date
        Get
            Return CDate(Me("Vlozeno"))
        End Get
    End Property
    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property
    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            Return colUzivatele.GetItem(CShort(Me("Zmenil")))
        End Get
    End Property
    ''' <summary>
    ''' Lists the properties whose values derive from each column. IDkZpusobyPlatby feeds two
    ''' properties, because ZpusobyPlatbyPopis is computed from it. Columns not named here map to a
    ''' property of the same name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName

            Case "IDDoklady"
                Return New String() {"Doklad"}

            Case "IDKarty"
                Return New String() {"Karta"}

            Case "IDKlienti"
                Return New String() {"Klient"}

            Case "IDkZpusobyPlatby"
                Return New String() {"IDkZpusobyPlatby", "ZpusobyPlatbyPopis"}

            Case "IDPopisyPohledavek"
                Return New String() {"PopisPohledavky"}

            Case "IDTerminaly"
                Return New String() {"Terminal"}

            Case Else

                Return New String() {ColumnName}

        End Select
    End Function
    ''' <summary>
    ''' Vnitřní třída pro čtení délek zkrácených polí z databáze.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Must stay in step with the single character read by Asc in clsPlatba.IDkZpusobyPlatby.
        ''' </summary>
        Public ReadOnly Property IDkZpusobyPlatby() As Integer
            Get
                Return 1
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Struktura sdružující vlastnosti pro možnost založení nabíjení kreditu.<br/>
    ''' V této struktuře jsou vlastnosti pro založení platby i ostatních faktorů, které jsou s ní svázány v databázi
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure NabitiInfo
        ''' <summary>ID klienta, jehož kredit se nabíjí</summary>
        ''' <remarks></remarks>
        Public IDKlienti As Integer
        ''' <summary>ID karty, které se týká provedená platba (použije se z ní vliv na objem udělených slev).<br/>Pokud se žádná karta nezadá <bold>použije</bold> se první nepropadlá karta klienta.</summary>
        ''' <remarks></remarks>
        Public IDKarty As Nullable(Of Integer)
        ''' <summary>ID typu konta, na kterém se bude kredit nabíjet.</summary>
        ''' <remarks>Dá se poznat podle prvního řádku klienta v databází.</remarks>
        Public IDTypyKont As Integer
        ''' <summary>Výše platby v Kč</summary>
        ''' <remarks></remarks>
        Public Castka As Decimal
        ''' <summary>Způsob platby</summary>
        ''' <remarks></remarks>
        Public Zpusob As ZpusobyPlatby
        ''' <summary>True, pokud je na platbu uvedeno, že byla vložena platební kartou v terminále ručně.</summary>
        ''' <remarks></remarks>
        Public KartaRucne As Boolean
        ''' <summary>Datum provedení platby (určuje, ze kterého roku se budou brát sazby).</summary>
        ''' <remarks></remarks>
        Public Uhrazeno As Nullable(Of Date)
        ''' <summary>Vektor ID plateb pohledávek, jejichž úhradou je i platba své indentifikace na základě které se nabíjí kredit. Zde se předpokládá že jsou zde jen platby pohledávek, ne zálohové faktury. </summary>
        ''' <remarks>Tato možnost odpadla protože od defaultního klienta je nemožnost vybrat aby se používala nabídka pohledávek. Naopak nový kredit by se tvořil na pohledávku a má smysl ji tak dokazovat na vlastní. Pokud by bylo třeba, vrátí se vzít z dřívější verze definice této vlastnosti</remarks>
        Public UhradyPohledavek As List(Of Guid)
        ''' <summary>
        ''' Vektor dvojic hodnot, podle kterých se má udělat interní převod kreditu na následující podkonta.<br/>
        ''' postup: <br/>
        ''' může se použít (když je nějaké podkonto již převedeno a je vydáváno-prodáváno dítě), 
        ''' ale obvykle bude jeden prvek vektoru: (teda, jak je v klientské kartě, což je na ceně karty)<br/>
        ''' 1. na konto platebné karty (jen pokud vůbec nenabíjíme konto za hotovost),<br/>
        ''' 2. na podkonto sportů<br/>
        ''' Pokud tento vektor obsahuje více prvků, jsou prováděny převody mezi nimi postupně v takovém pořadí,
        ''' jak jsou zadány. Konto  spojeno s prvním elementem vektoru je irelevantní (je to tam zadáno jen jako konstanta teda) a je to konto,
        ''' z kterého payment, do kterého nabíjení (a proto nelze udělat jako vstup do funkce a nutno komunikovat pres tuto strukturu).<br/>
        ''' Zadání nového klienta probíhá v prvním běhu tak, že na konto teda na platební kartu se nabije dluh a pak se udělá převod ve výši ceny sportovní karty do podkonta "na práci v klubu" a pak v druhém běhu provede převod ve výši již zaplacené ceny sportovní karty ze sportovního konta na dluhové konto teda na platební kartu, a tedy aktuální payment je brát mezi dluhy a na vydep total debt včetně termenálu. Na to mysleli ti, co mě donutili vytvořit parametrické terminály, a podkonta a je to tedy v kódu a ne jen akademická úvaha.
        ''' </summary>
        ''' <remarks>
        ''' Použití: Skupinové tréninky. Záloha:  <a href="TrenSkup.vb"/></remarks>
        Public PodkontaPrevody As List(Of PrevodMeziPodkonty)
    End Structure
    ''' <summary>
    ''' Struktura sdružující vlastnosti pro popis převé le kreditu z jednoho podkonta na jiné.
    ''' </summary>
    ''' <remarks>Používá se jako vstupní vlastnost funkce založení nabíjení kreditu</remarks>
    Public Structure PrevodMeziPodkonty
        ''' <summary>Popis zdrojového podkonta</summary>
        ''' <remarks></remarks>
        Public IDTypyKontZdroj As Short 'Aby sme lahsie zistili pri zapise do Tabuliek.
        ''' <summary>Popis cílového podkonta</summary>
        ''' <remarks></remarks>
        Public IDTypyKontCil As Short
        ''' <summary>Částka v Kč na převod</summary>
        ''' <remarks></remarks>
        Public Castka As Decimal
    End Structure
End Class
''' <summary>
''' Kolekce plateb.
''' </summary>
''' <remarks>V oblasti platby není považováno za nutné dělat nějaké vyhledávací metody.</remarks>
Public Class colPlatby
    Inherits common.TableBasedCollection(Of clsPlatba, Guid)
    ''' <summary>
    ''' Konstruktor kolekce operací daného dokladu
    ''' </summary>
    ''' <param name="Doklad">Doklad, k němuž se chceme dostat do operací</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Doklad As clsDoklad)
        ' Only ID and Zmeneno are selected here. The rest of each row comes through the
        ' collection.
        MyBase.New("SELECT ID, Zmeneno FROM Platby WHERE IDDoklady IS NOT NULL AND IDDoklady=" & clsSQLDatabase.NotNull(Doklad.ID))
    End Sub
    ''' <summary>
    ''' Vnitřní konstruktor kolekce plateb.<BR/>
    ''' POZOR: Tento konstruktor mohou volat toliko funkce z této třídy (colPlatby) !!
    ''' </summary>
    ''' <param name="Where">Klausule WHERE</param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal Where As String)
        MyBase.New(Where)
    End Sub
    ''' <summary>
    ''' Kolekce hotovostních plateb (v daném časovém období) registrovaných daným registračním terminálem.
    ''' </summary>
    ''' <param name="IDTerminaly">ID terminalu</param>
    ''' <param name="Od">Počátek období</param>
    ''' <returns>Kolekce plateb.</returns>
    ''' <remarks>
    ''' Kod ponekud neobvzklejsi v tom, ze specifikací ViewModelu jsem ho prevzal z neexistujiciho (nenatvoreneho) ViewModelu takze se mi jeho metoda nemohla obalit, 
    ''' ale udelala jsem rucni modifikaci. Dela se to subordinaci s tim, ze tato metoda vraci kolekce, 
    ''' protoze se matete spolehnout ze tento ViewModel tu bude trvale a plne funkcni, dil budouciho SysDB.dll.<br/>
    ''' DASH V metodach ViewModelu rozmyslet pouziti clsEntita(Of clsPopisEnumu(Of)) pro bezny DB vyse cisel. Pro confirmace nenajdetelne metody.<br/>
    ''' Jeste jine: v metodach ViewModelu se nemusi (nesmi !!) zaobirat podminkami, ale pouzit jen programovatelem zadane sys. parametry.<br/>
    ''' </remarks>
    Public Shared Function DejHotovostniOperaceTerminaluOd(ByVal IDTerminaly As Short, ByVal Od As Date) As vcolPlatby
        ' The fixed upper bound of 1/1/2100 makes the span open-ended from Od. This returns a
        ' vcolPlatby, not a colPlatby.
        Return New vcolPlatby(IDTerminaly, Od, #1/1/2100#, ZpusobyPlatby.Hotovost)
    End Function
    ''' <summary>
    ''' Kolekce hotovostních plateb (v daném časovém období) registrovaných daným terminálem.
    ''' </summary>
    ''' <param name="IDTerminaly">ID Terminalu</param>
    ''' <param name="Zacatek">Počátek období</param>
    ''' <param name="Konec">Konec období</param>
    ''' <returns>Kolekce plateb.</returns>
    ''' <remarks></remarks>
    Public Shared Function DejHotovostniOperaceTerminaluMezi(ByVal IDTerminaly As Short, ByVal Zacatek As Date, ByVal Konec As Date) As colPlatby
        ' Both bounds are inclusive, so a payment paid exactly at Konec is included. Only cash
        ' payments of the given terminal qualify.
        Return New colPlatby("IDTerminaly=" & clsSQLDatabase.NotNull(IDTerminaly) & " AND Uhrazeno>=" & clsSQLDatabase.NotNull(Zacatek) & " AND Uhrazeno<=" & clsSQLDatabase.NotNull(Konec) & " AND IDkZpusobyPlatby=" & clsSQLDatabase.NotNull(ZpusobyPlatby.Hotovost))
    End Function
    ''' <summary>
    ''' Načte z databáze platbu s daným ID a vrátí ji.
    ''' </summary>
    ''' <param name="ID">ID platby</param>
    ''' <returns>Platba.</returns>
    ''' <remarks></remarks>
    Public Shared Function DejPlatbuProVydej(ByVal ID As Guid) As clsPlatba
        ' The row is read straight from the database and merged into the shared table before
        ' GetItem. The result therefore reflects the database at call time, even though loading is
        ' NoReload.
        Dim tDT As DataTable = SystemDB.DejPlatbu(ID)
        UpdateSharedTable(tDT)
        Return colPlatby.GetItem(ID)
    End Function
    ''' <summary>
    ''' Čtecí konstruktor pokud máme k dispozici jen DataTable. Logika je na straně volání.
    ''' </summary>
    ''' <param name="DT">DataTable bez schema, obsahující jen pole ID. Pro každé ID vytvoří jeden objekt</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
