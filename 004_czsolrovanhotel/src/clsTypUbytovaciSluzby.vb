Imports cz.solrovan.sys
Imports cz.solrovan.common

''' <summary>
''' One row of table TypyUbytovacichSluzeb on connection Hotel. The Nazev, Zkratka and Typ setters
''' cut values to the lengths given in DelkyRetezcu.
''' </summary>
Public Class clsTypUbytovaciSluzby
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Tato procedura umožní změnit vlastnosti "CollectionName" či "HasColumnZmeneno" ve struktuře LoadParams, která se jinak vyplní automaticky.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Tuto proceduru je třeba obvykle modifikovat v těchto třech případech
        '   1. Jedná-li se o jedináčka, pak je třeba u něho nastavit hodnotu SharedCollectionLoadType=SmallStatic
        '   2. Tabulku potomky je třeba nahradit selectem
        '   3. Je li na 'Slave straně one-to-many vztahu', pak se nastaví LoadCommandForInitialLoad, tak aby 
        '      zde byl select, který načte 0 záznamů, do kterých se budou importovat předefinovaným importem.
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        ' GetLoadParams calls this last, so these values replace its SmallStatic type and its
        ' TOP 0 initial load. The initial load therefore reads every row.
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM TypyUbytovacichSluzeb"
    End Sub

    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        ' Nazev, Zkratka and Typ must all be non-empty when the row is validated.
        Return {"Nazev", "Zkratka", "Typ"}
    End Function

    ''' <summary>
    ''' Tato funkce vrací název objektu. Tento název se zobrazuje v nadpisu formuláře
    ''' a v editboxu, pokud odkazuje na tento objekt.
    ''' </summary>
    Public Overrides ReadOnly Property ToStringP() As String
        Get
            ' A new row has no Nazev yet, so resource text 4306 is shown instead.
            If Me.IsNew Then Return GRS(4306)
            ToStringP = Me.Nazev
        End Get
    End Property

    ''' <summary>
    ''' Vrací typy sazeb DPH pro daný typ ubytovací služby.
    ''' </summary>
    Public ReadOnly Property TypySluzebDPH() As colTypyUbytovacichSluzebDPH
        Get
            ' A new row is not saved yet, so no DPH types are looked up and Nothing is returned.
            ' Callers must handle Nothing.
            If Me.IsNew = False Then
                Return colTypyUbytovacichSluzebDPH.DejTypySluzebDPH(Me)
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' U služeb tohoto typu je třeba nastavit maximální délku pobytu. Procedura vyhledá 
    ''' maximální délku pobytu a pokud není dosaženo vrací True. Jinak vrátí False.
    ''' </summary>
    ''' <param name="Ubytovani">Ubytovaní kterého se služba týká.</param>
    Public Function KontrolaJednorocniNeboJednomesicni(ByVal Ubytovani As clsUbytovani) As Boolean
        ' Without a client nothing can be checked, so the result is False.
        If Ubytovani.Klient Is Nothing Then Return False
        ' Jednorocni is tested first. When both flags are set, only the yearly check runs and
        ' Jednomesicni is ignored.
        If Me.Jednorocni Then Return HotelDB.KontrolaJednorocni(Me, Ubytovani.Klient)
        If Me.Jednomesicni Then Return HotelDB.KontrolaJednomesicni(Me, Ubytovani.Klient)
        ' With neither flag set, the result is always False.
        Return False
    End Function

    Private Shared ReadOnly mDelky As New DelkyRetezcu

    ''' <summary>
    ''' Tato třída zpřístupňuje maximální délky textových sloupců.
    ''' tak se nedá ukecat, že se špatně napsal název sloupce nebo název převzal z cizího zdroje,
    ''' který to psal podle svého, ale f4 při napsání objekt.Maxlen. ti doplní vše, co se týká jména sloupce.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property Nazev() As Integer
            Get
                ' Must stay equal to the Left(Value, 50) in the Nazev setter.
                Nazev = 50
            End Get
        End Property
        Public ReadOnly Property Zkratka() As Integer
            Get
                ' Must stay equal to the Left(Value, 3) in the Zkratka setter.
                Zkratka = 3
            End Get
        End Property
        Public ReadOnly Property Typ() As Integer
            Get
                ' Must stay equal to the Left(Value, 3) in the Typ setter.
                Typ = 3
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Následující funkce má tělo definované automaticky generátorem. Úpravy se provádějí
    ''' v proceduře UpravLoadParams.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams
        GetLoadParams = New LoadParams
        With GetLoadParams
            ' 1=1 matches every row, so this command loads the whole table.
            .LoadCommandForAllMembers = "SELECT * FROM TypyUbytovacichSluzeb" & " WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM TypyUbytovacichSluzeb"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
            .ConnectionName = "Hotel"
            .TableName = "TypyUbytovacichSluzeb"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colTypyUbytovacichSluzeb"
            ' Runs after the defaults above so that its assignments win. Calling it earlier would
            ' let the defaults overwrite them.
            UpravLoadParams(GetLoadParams)
        End With
    End Function


    ''' <summary>
    ''' Tento konstruktor je tu jen kvůli generickým kolekcím. Nevolej ho sám. Vždy bys měl
    ''' vytáhnout konkrétní objekt z kolekce. 
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Tato property zpřístupňuje maximální délky textových sloupců.
    ''' </summary>
    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            MaximalniDelka = mDelky
        End Get
    End Property

  Public ReadOnly Property ID() As Short
            Get
                ' IDs are Short, so a key outside -32768..32767 would overflow here.
                ID = CShort(Me.Item("ID"))
            End Get
        End Property

    <PopisParametru(1430)> _
    Public Property UzivatelZrusil() As cz.solrovan.sys.clsUzivatel
        Get
            ' With no cancelling user this returns Nothing. The setter clears the column with
            ' DBNull.
            If Me.Item("IDUzivateleZrusil") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsUzivatel, Int16).GetItem(CShort(Item("IDUzivateleZrusil")))
        End Get
        Set(value As cz.solrovan.sys.clsUzivatel)
            If value Is Nothing Then
                Me.Item("IDUzivateleZrusil") = System.DBNull.Value
            Else
                Me.Item("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

  Public Property Jednomesicni() As System.Boolean
            Get
                Jednomesicni = CBool(Me.Item("Jednomesicni"))
            End Get
            Set(ByVal Value As System.Boolean)
                ' Every setter asks MenimHodnotuPropertky first. When it reports no change, the
                ' column keeps its old value.
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("Jednomesicni", Value)
                If Not zmena Then Exit Property
                Me.Item("Jednomesicni") = Value
            End Set
        End Property

  Public Property Jednorazova() As System.Boolean
            Get
                Jednorazova = CBool(Me.Item("Jednorazova"))
            End Get
            Set(ByVal Value As System.Boolean)
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("Jednorazova", Value)
                If Not zmena Then Exit Property
                Me.Item("Jednorazova") = Value
            End Set
        End Property

  Public Property Jednorocni() As System.Boolean
            Get
                Jednorocni = CBool(Me.Item("Jednorocni"))
            End Get
            Set(ByVal Value As System.Boolean)
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("Jednorocni", Value)
                If Not zmena Then Exit Property
                Me.Item("Jednorocni") = Value
            End Set
        End Property

  Public Property Nazev() As System.String
            Get
                Nazev = CStr(Me.Item("Nazev"))
            End Get
            Set(ByVal Value As System.String)
                ' Change detection sees the untruncated value. The cut happens only after it.
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("Nazev", Value)
                If Not zmena Then Exit Property
                ' Cuts to 50 characters. Nothing passes through uncut.
                If Not Value Is Nothing Then Value = Left(Value, 50)
                Me.Item("Nazev") = Value
            End Set
        End Property

  Public Property Neskryvat() As System.Boolean
            Get
                Neskryvat = CBool(Me.Item("Neskryvat"))
            End Get
            Set(ByVal Value As System.Boolean)
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("Neskryvat", Value)
                If Not zmena Then Exit Property
                Me.Item("Neskryvat") = Value
            End Set
        End Property

  Public Property Objednavat() As System.Boolean
            Get
                Objednavat = CBool(Me.Item("Objednavat"))
            End Get
            Set(ByVal Value As System.Boolean)
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("Objednavat", Value)
                If Not zmena Then Exit Property
                Me.Item("Objednavat") = Value
            End Set
        End Property

  Public Property PridatVzdy() As System.Boolean
            Get
                PridatVzdy = CBool(Me.Item("PridatVzdy"))
            End Get
            Set(ByVal Value As System.Boolean)
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("PridatVzdy", Value)
                If Not zmena Then Exit Property
                Me.Item("PridatVzdy") = Value
            End Set
        End Property

  Public Property RucneCenu() As System.Boolean
            Get
                RucneCenu = CBool(Me.Item("RucneCenu"))
            End Get
            Set(ByVal Value As System.Boolean)
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("RucneCenu", Value)
                If Not zmena Then Exit Property
                Me.Item("RucneCenu") = Value
            End Set
        End Property

  Public Property Skryt() As System.Boolean
            Get
                Skryt = CBool(Me.Item("Skryt"))
            End Get
            Set(ByVal Value As System.Boolean)
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("Skryt", Value)
                If Not zmena Then Exit Property
                Me.Item("Skryt") = Value
            End Set
        End Property

  Public Property Typ() As System.String
            Get
                Typ = CStr(Me.Item("Typ"))
            End Get
            Set(ByVal Value As System.String)
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("Typ", Value)
                If Not zmena Then Exit Property
                ' Cuts to the 3-character column, e.g. "ABCD" is stored as "ABC".
                If Not Value Is Nothing Then Value = Left(Value, 3)
                Me.Item("Typ") = Value
            End Set
        End Property

  Public Property VychoziStravProvoz() As System.Nullable(Of Int16)
            Get
                Dim XX As Object
                XX = Me.Item("VychoziStravProvoz")
                ' An empty column gives Nothing. Otherwise CShort applies, which overflows outside
                ' -32768..32767.
                If XX Is Nothing Then Return Nothing
                Return CShort(XX)
            End Get
            Set(ByVal Value As System.Nullable(Of Int16))
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("VychoziStravProvoz", Value)
                If Not zmena Then Exit Property
                Me.Item("VychoziStravProvoz") = Value
            End Set
        End Property

  Public Property VyuctovatPriZadaniNaVratnicich() As System.Boolean
            Get
                VyuctovatPriZadaniNaVratnicich = CBool(Me.Item("VyuctovatPriZadaniNaVratnicich"))
            End Get
            Set(ByVal Value As System.Boolean)
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("VyuctovatPriZadaniNaVratnicich", Value)
                If Not zmena Then Exit Property
                Me.Item("VyuctovatPriZadaniNaVratnicich") = Value
            End Set
        End Property

  Public Property VyuctovavatPouzeZKonta() As System.Boolean
            Get
                VyuctovavatPouzeZKonta = CBool(Me.Item("VyuctovavatPouzeZKonta"))
            End Get
            Set(ByVal Value As System.Boolean)
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("VyuctovavatPouzeZKonta", Value)
                If Not zmena Then Exit Property
                Me.Item("VyuctovavatPouzeZKonta") = Value
            End Set
        End Property

  Public Property ZadavatNaVratnicich() As System.Boolean
            Get
                ZadavatNaVratnicich = CBool(Me.Item("ZadavatNaVratnicich"))
            End Get
            Set(ByVal Value As System.Boolean)
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("ZadavatNaVratnicich", Value)
                If Not zmena Then Exit Property
                Me.Item("ZadavatNaVratnicich") = Value
            End Set
        End Property

  Public Property Zkratka() As System.String
            Get
                Zkratka = CStr(Me.Item("Zkratka"))
            End Get
            Set(ByVal Value As System.String)
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("Zkratka", Value)
                If Not zmena Then Exit Property
                ' Cuts to 3 characters like Typ, e.g. "ABCD" is stored as "ABC".
                If Not Value Is Nothing Then Value = Left(Value, 3)
                Me.Item("Zkratka") = Value
            End Set
        End Property

  Public ReadOnly Property Zmeneno() As System.DateTime
            Get
                Zmeneno = CDate(Me.Item("Zmeneno"))
            End Get
        End Property

  <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As cz.solrovan.sys.clsUzivatel
            Get
                Zmenil = TableBasedCollection(Of clsUzivatel, Int16).GetItem(CShort(Me.Item("Zmenil")))
            End Get
        End Property

  Public Property ZobrazitRano() As System.Boolean
            Get
                ZobrazitRano = CBool(Me.Item("ZobrazitRano"))
            End Get
            Set(ByVal Value As System.Boolean)
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("ZobrazitRano", Value)
                If Not zmena Then Exit Property
                Me.Item("ZobrazitRano") = Value
            End Set
        End Property

  Public Property ZobrazovatVUbytPruvodci() As System.Boolean
            Get
                ZobrazovatVUbytPruvodci = CBool(Me.Item("ZobrazovatVUbytPruvodci"))
            End Get
            Set(ByVal Value As System.Boolean)
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("ZobrazovatVUbytPruvodci", Value)
                If Not zmena Then Exit Property
                Me.Item("ZobrazovatVUbytPruvodci") = Value
            End Set
        End Property

  Public Property ZobrazovatVzdyVCarkovaci() As System.Boolean
            Get
                ZobrazovatVzdyVCarkovaci = CBool(Me.Item("ZobrazovatVzdyVCarkovaci"))
            End Get
            Set(ByVal Value As System.Boolean)
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("ZobrazovatVzdyVCarkovaci", Value)
                If Not zmena Then Exit Property
                Me.Item("ZobrazovatVzdyVCarkovaci") = Value
            End Set
        End Property

  Public Property Zruseno() As System.Nullable(Of DateTime)
            Get
                Dim XX As Object
                XX = Me.Item("Zruseno")
                ' Nothing means the type is not cancelled. DejPlatneTypySluzeb and the other
                ' filters keep only such rows.
                If XX Is Nothing Then Return Nothing
                Return CDate(XX)
            End Get
            Set(ByVal Value As System.Nullable(Of DateTime))
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("Zruseno", Value)
                If Not zmena Then Exit Property
                Me.Item("Zruseno") = Value
            End Set
        End Property


    ''' <summary>
    ''' Maps the column IDUzivateleZrusil to the property UzivatelZrusil. Every other column has a
    ''' property of the same name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
    Select Case ColumnName
        Case "IDUzivateleZrusil"
            Return {"UzivatelZrusil"}
        Case Else
            Return {ColumnName}
    End Select
  End Function

End Class

''' <summary>
''' Tato vyhledávací kolekce slouží k vyhledávání vždy 1 dle ID. Šetří čas i paměť.
''' </summary>
Public Class colTypyUbytovacichSluzeb
    Inherits TableBasedCollection(Of clsTypUbytovaciSluzby, Short)

    ''' <summary>
    ''' Built once at type initialization over the shared table. Unlike colTypyPokoju, no sort is
    ''' set on its default view.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colTypyUbytovacichSluzeb(TableBasedCollection(Of clsTypUbytovaciSluzby, Short).SharedDataTable)


    ''' <summary>
    ''' Tato kolekce obsahuje všechny typy ubytovacích služeb. Dá se na ní použít 
    ''' vyhledání výhradně podle primary klíče.
    ''' </summary>
    Public Shared Function DejTypyUbytovacichSluzeb() As colTypyUbytovacichSluzeb
        ' Every caller gets this same instance.
        DejTypyUbytovacichSluzeb = mMyCollection
    End Function

    Shared Function DejPlatneTypySluzeb() As vcolTypyUbytovacichSluzeb
        ' The Static local is created on the first call and shared afterwards. Only a filter is
        ' passed and no sort.
        Static shMyCollection As New vcolTypyUbytovacichSluzeb("Zruseno IS NULL")
        Return shMyCollection
    End Function

    ''' <summary>
    ''' Tato funkce vrací platné typy služeb, u kterých se cena nezadává ručně.
    ''' </summary>
    Public Shared Function DejTypySluzebBezCenyRucne() As vcolTypyUbytovacichSluzeb
        ' Builds a new view on every call, unlike DejPlatneTypySluzeb. Cancelled types are also
        ' left out.
        Return New vcolTypyUbytovacichSluzeb("RucneCenu=0 AND Zruseno IS NULL")
    End Function

    Public Shared Function DejPlatneTypySluzebDlouhodobe() As vcolTypyUbytovacichSluzeb
        ' Leaves out cancelled types and types flagged Jednorazova. It builds a new view on every
        ' call.
        Return New vcolTypyUbytovacichSluzeb("Zruseno IS NULL AND Jednorazova=0")
    End Function

    ''' <summary>
    ''' Tato funkce vrací typy služeb, které náležejí do určité skupiny 
    ''' </summary>
    Shared Function DejTypySluzebSkupiny(ByVal Skupina As clsSkupina) As colTypyUbytovacichSluzeb
        ' Each call wraps a fresh table from HotelDB in a new collection, because a table must not
        ' back two collections.
        Return New colTypyUbytovacichSluzeb(HotelDB.DejTypyUbytovacichSluzebSkupiny(Skupina))
    End Function

    ''' <summary>
    ''' Tato funkce vytvoří kolekci z DataTable.
    ''' </summary>
    ''' <param name="DT">Datová tabulka, která bude obsahem kolekce.</param>
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
