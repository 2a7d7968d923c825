' Wraps one row of the Provozy table as an object whose typed properties read and write the row's
' columns, and links these objects into a tree. Each clsProvoz points up to its parent through
' ProvozSkupina and down through vcolProvozy and vcolTerminaly collections filtered by its ID.
' Those child collections are built once per instance on first read. PodprovozyATerminaly merges
' them into one observable list that two CollectionChanged handlers keep in step. Uroven is
' computed by walking the parent chain, and OnPropertyChanged pushes its change notice down to
' every subsidiary.
Imports cz.solrovan.common

''' <summary>Třída objektu pro práci s položkou tabulky Provozy</summary>
Public Class clsProvoz
	Inherits cz.solrovan.common.DataRowBasedObject
       Implements cz.solrovan.common.IProvozTerminal

       ''' <summary>
       ''' Runs as the last step of GetLoadParams and sets SharedCollectionLoadType to SmallStatic,
       ''' the same value GetLoadParams has already assigned.
       ''' </summary>
       Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
           ' Nastavení metod načítání na IfNeeded pro tuto tabulku
           LoadParams.SharedCollectionLoadType = cz.solrovan.common.DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
       End Sub

       ''' <summary>Všechny podprovozy pro tento</summary>
       Public ReadOnly Property Podprovozy As vcolProvozy
           Get
               ' A Static local in an instance property lives per object, so the filter takes this
               ' object's ID on the first read and is never rebuilt afterwards; rows with Zruseno
               ' set are excluded.
               Static mPodprovozy As vcolProvozy = New vcolProvozy("IDProvozySkupina=" & ID & " AND Zruseno IS NULL", "Nazev")
               Return mPodprovozy
           End Get
       End Property

       ''' <summary>Všechny terminály pro tento</summary>
       Public ReadOnly Property Terminaly As vcolTerminaly
           Get
               ' Same per-instance caching as Podprovozy: the ID is fixed into the filter on first
               ' read, and cancelled terminals are filtered out.
               Static mTerminaly As vcolTerminaly = New vcolTerminaly("IDProvozy=" & ID & " AND Zruseno IS NULL", "Nazev")
               Return mTerminaly
           End Get
       End Property

       ''' <summary>Jejich obojí kolekce</summary>
       Public ReadOnly Property PodprovozyATerminaly As Collections.ObjectModel.ObservableCollection(Of cz.solrovan.common.IProvozTerminal)
           Get
               Static mPodprovozyATerminaly As New Collections.ObjectModel.ObservableCollection(Of cz.solrovan.common.IProvozTerminal)
               ' An empty list means not yet filled, so when both child collections are empty this
               ' block runs again on every read.
               If mPodprovozyATerminaly.Count = 0 Then
                   ' První běh...
                   For Each Podprovoz As clsProvoz In Podprovozy
                       ' Subsidiaries are added before terminals on the first fill; items added
                       ' later by the handlers go to the end.
                       mPodprovozyATerminaly.Add(Podprovoz)
                   Next
                   For Each Terminal As clsTerminal In Terminaly
                       mPodprovozyATerminaly.Add(Terminal)
                   Next
                   ' Removing before adding keeps each handler subscribed exactly once, even
                   ' though this block can run many times while the list stays empty.
                   RemoveHandler Podprovozy.CollectionChanged, AddressOf zmenaProvozu
                   RemoveHandler Terminaly.CollectionChanged, AddressOf zmenaTerminalu
                   AddHandler Podprovozy.CollectionChanged, AddressOf zmenaProvozu
                   AddHandler Terminaly.CollectionChanged, AddressOf zmenaTerminalu
               End If
               Return mPodprovozyATerminaly
           End Get
       End Property

       ''' <summary>Aby to mohl objekt implementovat</summary>
       Public ReadOnly Property ProvozANazev As String
           Get
               Return Provoz & " " & Nazev
           End Get
       End Property

       ''' <summary>Aby to mohl objekt implementovat</summary>
       Private ReadOnly Property IProvozTerminal_Nazev As String Implements cz.solrovan.common.IProvozTerminal.Nazev
           Get
               Return Nazev
           End Get
       End Property

       ''' <summary>Aktualizuje PodprovozyATerminaly</summary>
       Private Sub zmenaProvozu(ByVal sender As Object, ByVal e As Collections.Specialized.NotifyCollectionChangedEventArgs)
           ' Odeber položky v mPodprovozyATerminaly, které už v mPodprovozy nejsou
           Dim ToDelete As New List(Of clsProvoz)
           ' Items to remove are gathered first because removing from the list inside this For
           ' Each would invalidate the enumeration; each later Remove raises CollectionChanged on
           ' the merged list.
           For Each Provozek In PodprovozyATerminaly
               ' Only clsProvoz items are checked here, so terminals in the merged list are left
               ' for zmenaTerminalu.
               If TypeOf Provozek Is clsProvoz AndAlso Not Podprovozy.Contains(Provozek) Then ToDelete.Add(DirectCast(Provozek, clsProvoz))
           Next
           Do While ToDelete.Count > 0
               PodprovozyATerminaly.Remove(ToDelete(0))
               ToDelete.RemoveAt(0)
           Loop

           ' Přidej položky v mPodprovozy, které jsou v mPodprovozyATerminaly chybně
           For Each Provozek In Podprovozy
               ' The event arguments are ignored; the whole list is re-synchronised against
               ' Podprovozy whatever kind of change happened.
               If Not PodprovozyATerminaly.Contains(Provozek) Then PodprovozyATerminaly.Add(Provozek)
           Next
       End Sub

       ''' <summary>Aktualizuje PodprovozyATerminaly</summary>
       Private Sub zmenaTerminalu(ByVal sender As Object, ByVal e As Collections.Specialized.NotifyCollectionChangedEventArgs)
           ' Odeber položky v mPodprovozyATerminaly, které už v mTerminaly nejsou
           Dim ToDelete As New List(Of clsTerminal)
           For Each Terminal In PodprovozyATerminaly
               ' Mirror of zmenaProvozu, restricted to clsTerminal items so subsidiaries are left
               ' untouched.
               If TypeOf Terminal Is clsTerminal AndAlso Not Terminaly.Contains(Terminal) Then ToDelete.Add(DirectCast(Terminal, clsTerminal))
           Next
           Do While ToDelete.Count > 0
               PodprovozyATerminaly.Remove(ToDelete(0))
               ToDelete.RemoveAt(0)
           Loop

           ' Přidej položky v mTerminaly, které jsou v mPodprovozyATerminaly chybně
           For Each Terminal In Terminaly
               ' Missing terminals are appended at the end, not at their sorted position in
               ' Terminaly.
               If Not PodprovozyATerminaly.Contains(Terminal) Then PodprovozyATerminaly.Add(Terminal)
           Next
       End Sub

       ''' <summary>Vrací oprávnění přihlášeného uživatele ke zvolenému provozu</summary>
       Public Function DejOpravneni() As cz.solrovan.sys.TypyOpravneni
           ' Without a logged-in user, or with no Provoz code set, the result is
           ' TypyOpravneni.Zadna and the database is not asked; an empty Provoz string still goes
           ' to the query.
           Dim CU As clsUzivatel = clsJadroISKAM.GetJadro.PrihlasenyUzivatel
           If CU IsNot Nothing AndAlso Me.Provoz IsNot Nothing Then _
               Return SystemDB.OpravneniUzivateleKProvozu(CU, Me)
           Return TypyOpravneni.Zadna
       End Function

       ''' <summary>Vrací zkrácený název - Nazev, ale max. 12 znaků</summary>
       Public ReadOnly Property ZkracenyNazev As String
           Get
               ' Names shorter than 12 characters are returned whole; anything of 12 or more is
               ' cut, e.g. "Provoz Praha Centrum" gives "Provoz Praha".
               If Nazev.Length < 12 Then
                   Return Nazev
               Else
                   Return Nazev.Substring(0, 12)
               End If
           End Get
       End Property

       ''' <summary>
       ''' Cache for DejBloky, filled on the first call and kept for the lifetime of this object.
       ''' </summary>
       Dim mBloky As vcolProvozy
       ''' <summary>Vrací kolekci všech Bloků, vnořených do tohoto provozu</summary>
       Public Function DejBloky() As vcolProvozy
           If mBloky Is Nothing Then
               ' Matches only direct children of this operation whose type column holds the
               ' character B, the same one-character form that the IDkTypyProvozu setter writes;
               ' unlike Podprovozy, this filter does not exclude rows with Zruseno set.
               mBloky = New vcolProvozy("IDkTypyProvozu=" & cz.solrovan.common.clsSQLDatabase.NotNullFiltr("B"c) & " AND IDProvozySkupina=" _
                                       & cz.solrovan.common.clsSQLDatabase.NotNullFiltr(ID), "Nazev")
           End If
           Return mBloky
       End Function

       Public Overrides ReadOnly Property ToStringP As String
           Get
               ' A new, unsaved object shows the text GRS returns for 68 instead of its name.
               If IsNew Then Return GRS(68) Else Return Nazev
           End Get
       End Property

       Public Overrides ReadOnly Property ToStringPvP As String
           Get
               ' Prefixes the name with the GRS text 23 joined by ": ".
               Return GRS(23, ": ") & Nazev
           End Get
       End Property

       Public ReadOnly Property Uroven As Short
           Get
               ' Depth in the tree, counted by walking parents recursively: a root is 0, its child
               ' 1, a grandchild 2.
               If ProvozSkupina Is Nothing Then Return 0 Else Return ProvozSkupina.Uroven + 1
           End Get
       End Property

       Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
           ' The base notification is raised first, then the derived ones below.
           MyBase.OnPropertyChanged(PropertyName)
           Select Case PropertyName
               Case "ProvozSkupina"
                   ' Changing the parent changes the depth, so Uroven is announced too.
                   OnPropertyChanged("Uroven")

               Case "Uroven"
                   ' A subsidiary's depth is its parent's plus one, so each subsidiary raises
                   ' Uroven in turn, and the notice runs down the whole subtree.
                   For Each Provozek As clsProvoz In Podprovozy
                       Provozek.OnPropertyChanged("Uroven")
                   Next
           End Select
       End Sub

       ''' <summary>Jen jednoduchá kontrola vyplnění</summary>
       Protected Overrides Function Validace(ByVal PropertyName As String) As String
           Select Case PropertyName
               Case "Provoz"
                   ' Nothing and the empty string both fail; the message returned is the GRS text
                   ' 4133.
                   If Me.Provoz Is Nothing OrElse Me.Provoz = "" Then Return GRS(4133)

               Case "Nazev"
                   If Me.Nazev Is Nothing OrElse Me.Nazev = "" Then Return GRS(4134)

               Case "IDkTypyProvozu"
                   ' A type with no value in the column counts as not filled.
                   If Me("IDkTypyProvozu") Is Nothing Then Return GRS(4135)
           End Select
           ' Properties not handled above, and handled ones that pass, fall through to the base
           ' validation.
           Return MyBase.Validace(PropertyName)
       End Function

       ''' <summary>
       ''' Zruší veškeré odkazované terminály a podprovozy ze sebe sama plus jejich terminály a podprovozy a pokračuje hloub.
       ''' Pokud někde dojde k chybě, tak může dojít k tomu, že se dostanu do rekurzivní smyčky.
       ''' </summary>
       Public Sub ZrusSPodprovozyATerminaly()
           ' Depth first: each subsidiary's terminals are cancelled, then the recursive call
           ' handles that subsidiary's own children and finally the subsidiary itself, so
           ' descendants are cancelled before this object.
           For Each Podprovoz In Podprovozy
               For Each Termin In Podprovoz.Terminaly
                   Termin.ZrusMe()
               Next
               Podprovoz.ZrusSPodprovozyATerminaly()
           Next
           For Each Termin In Terminaly
               Termin.ZrusMe()
           Next
           ' This object is cancelled last, after its whole subtree and its own terminals.
           Me.ZrusMe()
       End Sub

       ''' <summary>Prověří, že Provoz, jehož jsem podprovozem, není zrušen. Pokud není, tak to opraví. OK vrací True, NOK False.</summary>
       Public Function ObnovTerminal() As Boolean
           Dim PocetRodicu As Integer = 0
           ObnovTerminal = False
           Dim Cyklus As clsProvoz = Me
           ' A root has no parent to check, so it is restored and saved unconditionally.
           If Me.Uroven = 0 Then
               Me.Zruseno = Nothing
               Me.UzivatelZrusil = Nothing
               Me.SaveMe()
               Return True
           Else
               ' Checks exactly Uroven ancestors, e.g. with Uroven 2 the parent and grandparent;
               ' Uroven is recomputed on each pass but stays the same because nothing in the loop
               ' changes the chain.
               Do While PocetRodicu < Me.Uroven
                   Cyklus = Cyklus.ProvozSkupina
                   ' The first cancelled ancestor ends the method with False, and this object is
                   ' left unchanged and unsaved.
                   If Cyklus.Zruseno.HasValue Then Return False
                   PocetRodicu += 1
               Loop
               ' Clearing both Zruseno and UzivatelZrusil makes the row appear again in filters
               ' that use Zruseno IS NULL.
               Me.Zruseno = Nothing
               Me.UzivatelZrusil = Nothing
               ' Neudělám WriteSQL! To by mě to mohlo zbytečně kopírovat.
               Me.SaveMe()
               ObnovTerminal = True
           End If
       End Function

       ''' <summary>Konstanty pro délky jednotlivých sloupců objektu. Instance na úrovni třídy - sdílené částí aplikace</summary>
       Private Shared ReadOnly mDelky As New DelkyRetezcu
       Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
           Dim LP As DataRowBasedObject.LoadParams = New DataRowBasedObject.LoadParams
           ' Sem dej inicializaci do objektu LP - data pro nejjednodušší načítání objektu z databáze
           LP.LoadCommandForAllMembers = "SELECT * FROM Provozy WHERE 1=1"
           ' TOP 0 returns the table's columns with no rows.
           LP.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Provozy"
           LP.PrimaryKeyNameForQuery = "ID"
           LP.SharedCollectionLoadType = cz.solrovan.common.DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
           LP.ConnectionName = "System"
           LP.TableName = "Provozy"
           LP.HasValue = True
           LP.HasColumnZmenil = True
           LP.HasColumnZmeneno = True
           LP.CollectionName = "colProvozy"
           ' Called last so that UpravLoadParams can override any value set above.
           UpravLoadParams(LP)
           Return LP
       End Function

       ''' <summary>Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.</summary>
       <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
       Public Sub New()
           MyBase.New()
       End Sub

       ''' <summary>
       ''' Vrátí konstanty pro délky jednotlivých vstupních polí objektu
       ''' Převážně pro kontrolu délek vstupů. Mohou být primárně v databázi,
       ''' ale nebylo by to dobré, protože by se volalo hodně často. Konstanty
       ''' přistupné přímo bez Instance by nezobrazovaly dokumentaci v Intellisense
       ''' </summary>
       Public ReadOnly Property MaximalniDelka As DelkyRetezcu
           Get
               ' Returns the same shared object for every instance.
               Return mDelky
           End Get
       End Property

       Public Class DelkyRetezcu

           Friend Sub New()
           End Sub

           Public ReadOnly Property Provoz As Integer
               Get
                   ' Matches the Left(Value, 8) cut in the Provoz setter; likewise Nazev 40,
                   ' Vedouci 80, Poznamka 1024 and each URL 500 match their setters.
                   Return 8
               End Get
           End Property

           Public ReadOnly Property Nazev As Integer
               Get
                   Return 40
               End Get
           End Property

           Public ReadOnly Property IDkTypyProvozu As Integer
               Get
                   ' One character, because the setter stores the type as a single Chr of the enum
                   ' value.
                   Return 1
               End Get
           End Property

           Public ReadOnly Property Vedouci As Integer
               Get
                   Return 80
               End Get
           End Property

           Public ReadOnly Property Poznamka As Integer
               Get
                   Return 1024
               End Get
           End Property

           Public ReadOnly Property URLCZ As Integer
               Get
                   Return 500
               End Get
           End Property

           Public ReadOnly Property URLEN As Integer
               Get
                   Return 500
               End Get
           End Property

           Public ReadOnly Property URLSK As Integer
               Get
                   Return 500
               End Get
           End Property
       End Class

#Region "Read/Write properties"
       ''' <summary>Barva provozu</summary>
       Public Property Barva() As Integer
           Get
               Return Me("Barva")
           End Get
           Set(ByVal Value As Integer)
               ' The column is written only when MenimHodnotuPropertky returns True; the other
               ' scalar setters below follow the same pattern.
               If Me.MenimHodnotuPropertky("Barva", Value) Then Me("Barva") = Value
           End Set
       End Property

       ''' <summary>Jestli je tento provoz/blok ve skutečnosti fiktivní</summary>
       Public Property FiktivniBlok() As Boolean
           Get
               Return Me("FiktivniBlok")
           End Get
           Set(ByVal Value As Boolean)
               If Me.MenimHodnotuPropertky("FiktivniBlok", Value) Then Me("FiktivniBlok") = Value
           End Set
       End Property

       ''' <summary>Na DB úrovni automaticky nastavovaná hodnota</summary>
       Public ReadOnly Property ID() As Short
           Get
               Return Me("ID")
           End Get
       End Property

       ''' <summary>Prostě Adresa, kam směj zásobikové</summary>
       Public Property Adresa() As cz.solrovan.sys.clsAdresa
           Get
               If Me("IDAdresy") Is Nothing Then Return Nothing
               ' The stored ID is resolved through the shared collection for clsAdresa keyed by
               ' Integer; a missing column value yields Nothing before any lookup.
               Return cz.solrovan.common.TableBasedCollection(Of clsAdresa, Integer).GetItem(Me("IDAdresy"))
           End Get
           Set(ByVal Value As cz.solrovan.sys.clsAdresa)
               ' Možnost zápisu
               If Value Is Nothing Then Me("IDAdresy") = System.DBNull.Value Else Me("IDAdresy") = Value.ID
           End Set
       End Property

       Public ReadOnly Property kTypyProvozu As Collections.ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypyProvozu))
           Get
               ' Every instance returns the list supplied by colTypyProvozu.DejKolekci.
               Return cz.solrovan.sys.colTypyProvozu.DejKolekci
           End Get
       End Property

       Public ReadOnly Property TypyProvozuPopis As String
           Get
               ' SingleOrDefault throws if more than one description has the same ID, and returns
               ' Nothing if none matches, which gives "".
               Dim Vysledek As clsPopisEnumu(Of TypyProvozu) = Me.kTypyProvozu.SingleOrDefault(Function(aPopis As clsPopisEnumu(Of TypyProvozu)) aPopis.ID = Me.IDkTypyProvozu)
               If Vysledek Is Nothing Then Return ""
               Return Vysledek.Popis
           End Get
       End Property

       ''' <summary>Jaký typ provozu to je?</summary>
       Public Property IDkTypyProvozu() As cz.solrovan.sys.TypyProvozu
           Get
               ' The column holds one character, and Asc turns it into the enum value, e.g. "B"
               ' becomes 66.
               Return Asc(Me("IDkTypyProvozu"))
           End Get
           Set(ByVal Value As cz.solrovan.sys.TypyProvozu)
               ' Možnost zápisu
               Me("IDkTypyProvozu") = Chr(Value)
           End Set
       End Property

       ''' <summary>Id skupiny provozu - provoz pobočky je v provozu ČR atd</summary>
       <cz.solrovan.common.PopisParametru(547)> _
       Public Property ProvozSkupina() As cz.solrovan.sys.clsProvoz
           Get
               If Me("IDProvozySkupina") Is Nothing Then Return Nothing
               ' Resolves the parent through the shared clsProvoz collection keyed by Short;
               ' Uroven, ObnovTerminal and OnPropertyChanged all depend on this chain.
               Return cz.solrovan.common.TableBasedCollection(Of clsProvoz, Short).GetItem(Me("IDProvozySkupina"))
           End Get
           Set(ByVal Value As cz.solrovan.sys.clsProvoz)
               ' Možnost zápisu
               If Value Is Nothing Then Me("IDProvozySkupina") = System.DBNull.Value Else Me("IDProvozySkupina") = Value.ID
           End Set
       End Property

       Public Property UzivatelZrusil() As cz.solrovan.sys.clsUzivatel
           Get
               If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing
               ' Same lookup pattern for the user who cancelled the row; ObnovTerminal sets it to
               ' Nothing, which stores DBNull.
               Return cz.solrovan.common.TableBasedCollection(Of clsUzivatel, Short).GetItem(Me("IDUzivateleZrusil"))
           End Get
           Set(ByVal Value As cz.solrovan.sys.clsUzivatel)
               ' Možnost zápisu
               If Value Is Nothing Then Me("IDUzivateleZrusil") = System.DBNull.Value Else Me("IDUzivateleZrusil") = Value.ID
           End Set
       End Property

       ''' <summary>ID záznamu web service</summary>
       Public Property IDWebService() As Guid
           Get
               Return Me("IDWebService")
           End Get
           Set(ByVal Value As Guid)
               If Me.MenimHodnotuPropertky("IDWebService", Value) Then Me("IDWebService") = Value
           End Set
       End Property

       ''' <summary>Název provozu</summary>
       Public Property Nazev() As String
           Get
               Return Me("Nazev")
           End Get
           Set(ByVal Value As String)
               ' MenimHodnotuPropertky receives the value before it is cut; only the stored value
               ' is limited to 40 characters, and Nothing is stored as it is.
               If Me.MenimHodnotuPropertky("Nazev", Value) Then
                   If Value IsNot Nothing Then Value = Left(Value, 40)
                   Me("Nazev") = Value
               End If
           End Set
       End Property

       Public Property PoradnikyNabizet() As Boolean
           Get
               Return Me("PoradnikyNabizet")
           End Get
           Set(ByVal Value As Boolean)
               If Me.MenimHodnotuPropertky("PoradnikyNabizet", Value) Then Me("PoradnikyNabizet") = Value
           End Set
       End Property

       Public Property PoradnikyPoradi() As Short
           Get
               Return Me("PoradnikyPoradi")
           End Get
           Set(ByVal Value As Short)
               If Me.MenimHodnotuPropertky("PoradnikyPoradi", Value) Then Me("PoradnikyPoradi") = Value
           End Set
       End Property

       Public Property Poznamka() As String
           Get
               Return Me("Poznamka")
           End Get
           Set(ByVal Value As String)
               If Me.MenimHodnotuPropertky("Poznamka", Value) Then
                   If Value IsNot Nothing Then Value = Left(Value, 1024)
                   Me("Poznamka") = Value
               End If
           End Set
       End Property

       ''' <summary>Vlastní provoz (A1, A2, CR,...)</summary>
       Public Property Provoz() As String
           Get
               Return Me("Provoz")
           End Get
           Set(ByVal Value As String)
               If Me.MenimHodnotuPropertky("Provoz", Value) Then
                   ' Cut to 8 characters, e.g. "ABCDEFGHIJ" is stored as "ABCDEFGH".
                   If Value IsNot Nothing Then Value = Left(Value, 8)
                   Me("Provoz") = Value
               End If
           End Set
       End Property

       ''' <summary>URL recepce</summary>
       Public Property URLCZ() As String
           Get
               Return Me("URLCZ")
           End Get
           Set(ByVal Value As String)
               If Me.MenimHodnotuPropertky("URLCZ", Value) Then
                   If Value IsNot Nothing Then Value = Left(Value, 500)
                   Me("URLCZ") = Value
               End If
           End Set
       End Property

       ''' <summary>URL recepce</summary>
       Public Property URLEN() As String
           Get
               Return Me("URLEN")
           End Get
           Set(ByVal Value As String)
               If Me.MenimHodnotuPropertky("URLEN", Value) Then
                   If Value IsNot Nothing Then Value = Left(Value, 500)
                   Me("URLEN") = Value
               End If
           End Set
       End Property

       ''' <summary>URL recepce</summary>
       Public Property URLSK() As String
           Get
               Return Me("URLSK")
           End Get
           Set(ByVal Value As String)
               If Me.MenimHodnotuPropertky("URLSK", Value) Then
                   If Value IsNot Nothing Then Value = Left(Value, 500)
                   Me("URLSK") = Value
               End If
           End Set
       End Property

       Public Property Vedouci() As String
           Get
               Return Me("Vedouci")
           End Get
           Set(ByVal Value As String)
               If Me.MenimHodnotuPropertky("Vedouci", Value) Then
                   If Value IsNot Nothing Then Value = Left(Value, 80)
                   Me("Vedouci") = Value
               End If
           End Set
       End Property

       ''' <summary>Datum poslední úpravy</summary>
       Public ReadOnly Property Zmeneno() As System.DateTime
           Get
               Return Me("Zmeneno")
           End Get
       End Property

       <cz.solrovan.common.PopisParametru(102)> _
       Public ReadOnly Property Zmenil() As cz.solrovan.sys.clsUzivatel
           Get
               ' The column is converted straight to Short with no Nothing check, unlike the other
               ' lookups in this class.
               Dim Key As Short = Me("Zmenil")
               ' Žádná hodnota zde být nemůže
               Return cz.solrovan.common.TableBasedCollection(Of clsUzivatel, Short).GetItem(Key)
           End Get
       End Property

       Public Property Zruseno() As System.Nullable(Of System.DateTime)
           Get
               Return Me("Zruseno")
           End Get
           Set(ByVal Value As System.Nullable(Of System.DateTime))
               ' A set value hides the row from the Podprovozy and Terminaly filters;
               ' ObnovTerminal clears it.
               If Me.MenimHodnotuPropertky("Zruseno", Value) Then Me("Zruseno") = Value
           End Set
       End Property

#End Region

       ''' <summary>
       ''' Maps a column to the property names that read it, so that a change to a column can be
       ''' reported under those names; IDkTypyProvozu yields two because TypyProvozuPopis is derived
       ''' from it.
       ''' </summary>
       Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
           Select Case ColumnName
               Case "IDAdresy"                 ' Adresa
                   Return New String() {"Adresa"}
               Case "IDkTypyProvozu"           ' IDkTypyProvozu
                   Return New String() {"IDkTypyProvozu", "TypyProvozuPopis"}
               Case "IDProvozySkupina"         ' ProvozSkupina
                   Return New String() {"ProvozSkupina"}
               Case "IDUzivateleZrusil"        ' UzivatelZrusil
                   Return New String() {"UzivatelZrusil"}
           End Select

           ' Žádná další speciální nebyla nalezena
           Return New String() {ColumnName}
       End Function

   End Class

   ''' <summary>
   ''' Filtered, sorted collection of clsProvoz keyed by Short; the row filter and sort strings go
   ''' unchanged to ViewBasedCollection.
   ''' </summary>
   Public Class vcolProvozy
       Inherits cz.solrovan.common.ViewBasedCollection(Of clsProvoz, Short)

       Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
           MyBase.New(RowFilter, Sort)
       End Sub

       ''' <summary>Vrací tabulku (klonovanou) z napojeného View</summary>
       Public Function ToTable() As DataTable
           ' Builds the result from the underlying mView, so it carries that view's filter and
           ' sort.
           Return Me.mView.ToTable()
       End Function

       ''' <summary>Vrací ID záznamů oddělené čárkama, bez mezery</summary>
       Public Function IDs() As String
           ' Joins the IDs in collection order, e.g. IDs 3, 7 and 12 give "3,7,12"; an empty
           ' collection gives an empty string.
           Return String.Join(",", (From Radek In Me Select IDRadku = Radek.ID.ToString))
       End Function
   End Class
