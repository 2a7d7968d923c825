' Handles sys.clsZdroj assignments that start on a given date, one for each pair of product type
' and catering order type, stored in the TypyProduktuZdroje table. clsTypProduktuZdroj wraps one
' row and resolves its foreign keys through shared collections. colTypyProduktuZdroje holds the
' shared table, returns the record in force on a date, and forwards bulk saves, history removal
' and copying to StravovaniDB. vcolTypyProduktuZdroje is a view ordered by start date for one pair
' of IDs. The loading setup and the lookup follow the same scheme as the DPH classes.
Imports cz.solrovan.common

Public Class clsTypProduktuZdroj
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Because this runs at the end of GetLoadParams, it overrides the LargeLoadWhenNeeded type and
    ''' the TOP 0 initial load set there. The first load therefore fetches every row whose Zruseno
    ''' is empty.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM TypyProduktuZdroje WHERE Zruseno IS NULL"
    End Sub

    ''' <summary>
    ''' Creates new settings on each call: the TypyProduktuZdroje table keyed by ID on the
    ''' Stravovani connection, with Value, Zmenil and Zmeneno columns.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim lp As New LoadParams
        With lp
            .LoadCommandForAllMembers = "SELECT * FROM TypyProduktuZdroje WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM TypyProduktuZdroje"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadWhenNeeded
            'nazev connection
            .ConnectionName = "Stravovani"
            .TableName = "TypyProduktuZdroje"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colTypyProduktuZdroje"
        End With
        ' Has to follow the With block so its adjustments are not overwritten.
        UpravLoadParams(lp)
        Return lp
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub


    Public ReadOnly Property ID() As Integer
        Get
            Return Me("ID")
        End Get
    End Property

    ''' <summary>
    ''' A Nothing column value means no order type; any other value is resolved through
    ''' colTypyObjednavekStravovani. Assigning Nothing stores DBNull, and any other object stores
    ''' its ID.
    ''' </summary>
    Public Property TypObjednavekStravovani() As clsTypObjednavekStravovani
        Get
            If Me("IDTypyObjednavekStravovani") Is Nothing Then
                Return Nothing
            End If
            Return colTypyObjednavekStravovani.GetItem(Me("IDTypyObjednavekStravovani"))
        End Get
        Set(ByVal value As clsTypObjednavekStravovani)
            If value Is Nothing Then
                Me("IDTypyObjednavekStravovani") = DBNull.Value
            Else
                Me("IDTypyObjednavekStravovani") = value.ID
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same handling, resolved through colTypyProduktu.
    ''' </summary>
    Public Property TypProduktu() As clsTypProduktu
        Get
            If Me("IDTypyProduktu") Is Nothing Then
                Return Nothing
            End If
            Return colTypyProduktu.GetItem(Me("IDTypyProduktu"))
        End Get
        Set(ByVal value As clsTypProduktu)
            If value Is Nothing Then
                Me("IDTypyProduktu") = DBNull.Value
            Else
                Me("IDTypyProduktu") = value.ID
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same handling for the entering user, resolved through sys.colUzivatele.
    ''' </summary>
    Public Property UzivatelZadal() As sys.clsUzivatel
        Get
            If Me("IDUzivateleZadal") Is Nothing Then
                Return Nothing
            End If
            Return cz.solrovan.sys.colUzivatele.GetItem(Me("IDUzivateleZadal"))
        End Get
        Set(ByVal value As sys.clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZadal") = DBNull.Value
            Else
                Me("IDUzivateleZadal") = value.ID
            End If
        End Set
    End Property

    ''' <summary>
    ''' Možná nemusí být definován. V tom případě objekt pouze existuje a není zrušen, ale nikdy zrušen nebyl.
    ''' </summary>
    <PopisParametru(1430)>
    Public Property UzivatelZrusil() As sys.clsUzivatel
        Get
            ' The user is looked up only when an ID is stored.
            If Me("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            End If
            Return cz.solrovan.sys.colUzivatele.GetItem(Me("IDUzivateleZrusil"))
        End Get
        Set(ByVal value As sys.clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    ''' <summary>
    ''' An empty IDZdroje gives Nothing; otherwise the ID is resolved through sys.colZdroje. Setting
    ''' Nothing writes DBNull.
    ''' </summary>
    <PopisParametru(778)>
    Public Property Zdroj() As sys.clsZdroj
        Get
            If Me("IDZdroje") Is Nothing Then
                Return Nothing
            End If
            Return sys.colZdroje.GetItem(Me("IDZdroje"))
        End Get
        Set(ByVal value As sys.clsZdroj)
            If value Is Nothing Then
                Me("IDZdroje") = DBNull.Value
            Else
                Me("IDZdroje") = value.ID
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is the validity start that DejTypProduktuZdroje uses to choose the record in force and
    ''' that the view sorts on. The setter writes only when MenimHodnotuPropertky returns True.
    ''' </summary>
    Public Property Zacatek() As Date
        Get
            Return Me("Zacatek")
        End Get
        Set(ByVal value As Date)
            If Not MenimHodnotuPropertky("Zacatek", value) Then
                Exit Property
            End If
            Me("Zacatek") = value
        End Set
    End Property

    ''' <summary>
    ''' Guarded by MenimHodnotuPropertky in the same way as Zacatek.
    ''' </summary>
    Public Property Zadano() As Date
        Get
            Return Me("Zadano")
        End Get
        Set(ByVal value As Date)
            If Not MenimHodnotuPropertky("Zadano", value) Then
                Exit Property
            End If
            Me("Zadano") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    ''' <summary>
    ''' Passes the stored value straight to colUzivatele.GetItem, with no Nothing check.
    ''' </summary>
    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As sys.clsUzivatel
        Get
            Return cz.solrovan.sys.colUzivatele.GetItem(Me("Zmenil"))
        End Get
    End Property

    ''' <summary>
    ''' An empty value keeps the record active, which the initial load, DejTypProduktuZdroje and the
    ''' filtered view all test with Zruseno IS NULL.
    ''' </summary>
    Public Property Zruseno() As Date?
        Get
            Return Me("Zruseno")
        End Get
        Set(ByVal value As Date?)
            If Not MenimHodnotuPropertky("Zruseno", value) Then
                Exit Property
            End If
            Me("Zruseno") = value
        End Set
    End Property

    ''' <summary>
    ''' Each foreign key column maps to the object property exposing it, for example IDZdroje to
    ''' Zdroj. Any other column comes back as its own single-element array.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDTypyObjednavekStravovani"
                Return {"TypObjednavekStravovani"}
            Case "IDTypyProduktu"
                Return {"TypProduktu"}
            Case "IDUzivateleZadal"
                Return {"UzivatelZadal"}
            Case "IDUzivateleZrusil"
                Return {"UzivatelZrusil"}
            Case "IDZdroje"
                Return {"Zdroj"}
            Case Else
                Return {ColumnName}
        End Select
    End Function
End Class

''' <summary>
''' Kolekce pro ciselnik. Je typu Shared
''' </summary>
Public Class colTypyProduktuZdroje
    Inherits TableBasedCollection(Of clsTypProduktuZdroj, Integer)

    ''' <summary>
    ''' Works on the rows currently in the shared table. It keeps active rows for the two IDs with
    ''' Zacatek not later than Datum, orders them by Zacatek descending and returns the first. With
    ''' starts on day 1 and day 30, a Datum of day 29 gives the day-1 record. Unlike the DPH variant
    ''' it takes plain IDs, so no type objects are needed.
    ''' </summary>
    Shared Function DejTypProduktuZdroje(IDTypyProduktu As Integer, IDTypyObjednavekStravovani As Integer, Datum As Date) As clsTypProduktuZdroj
        'najde odpovídající záznam v načtené tabulce, jinak vrátí nový záznam
        Dim Data() As DataRow = SharedDataTable.Select("IDTypyProduktu=" & clsSQLDatabase.NotNullFiltr(IDTypyProduktu) & " AND IDTypyObjednavekStravovani=" & clsSQLDatabase.NotNullFiltr(IDTypyObjednavekStravovani) & " AND Zacatek<=" & clsSQLDatabase.NotNullFiltr(Datum) & " AND Zruseno IS NULL", "Zacatek DESC")
        If Data.Length = 0 Then
            ' When nothing matches, the method returns a new item from GetNewItem rather than
            ' Nothing.
            Return GetNewItem()
        Else
            Return GetItem(Data(0)("ID"))
        End If
    End Function

    ''' <summary>
    ''' Hands both arguments unchanged to StravovaniDB.HromadneUlozeniZmenZdrojuProduktu.
    ''' </summary>
    Public Shared Sub HromadneUlozeni(NaplneniTabulkyZmeny As String, Datum As Date)
        StravovaniDB.HromadneUlozeniZmenZdrojuProduktu(NaplneniTabulkyZmeny, Datum)
    End Sub

    ''' <summary>
    ''' Vrací view pro přístup k záznamům z historie. Záznamy zrušené neumístí.
    ''' </summary>
    ''' <param name="IDTypyProduktu">ID typů produktů</param>
    ''' <param name="IDTypyObjednavekStravovani">ID typů objednávek stravování</param>
    ''' <returns>View objekt, jehož privátní filtr vybírá záznamy zdrojů pro kombinaci typu produktu a typu objednávek. Filtr je fixní, záznamy zrušené jsou z něj odstraněny.</returns>
    ''' <remarks>Záznamy jsou seřazeny podle začátku platnosti.</remarks>
    Public Shared Function DejTypProduktuZdrojeHistorie(ByVal IDTypyProduktu As Integer, ByVal IDTypyObjednavekStravovani As Integer) As vcolTypyProduktuZdroje
        Return New vcolTypyProduktuZdroje(IDTypyProduktu, IDTypyObjednavekStravovani)
    End Function

    Public Shared Sub OdstranZHistorie(TypProduktuZdroj As clsTypProduktuZdroj)
        StravovaniDB.OdstranZHistorie(TypProduktuZdroj)
    End Sub

    ''' <summary>
    ''' Vrací prázdný pohled, jehož privátní filtr nevybírá žádné záznamy.
    ''' </summary>
    ''' <remarks>Záznamy se třídí podle .Zacatek.</remarks>
    Public Shared Function DejPrazdnyPohledTypuProduktuZdroje() As vcolTypyProduktuZdroje
        Return New vcolTypyProduktuZdroje
    End Function

    ''' <summary>
    ''' Forwards to ZkopirovatZRadku, whereas the DPH collection calls ZkopirovatZRadku2.
    ''' </summary>
    Public Shared Sub ZkopirovatZRadku(Odkud As clsTypProduktu, Kam As clsTypProduktu)
        StravovaniDB.ZkopirovatZRadku(Odkud, Kam)
    End Sub

    ''' <summary>
    ''' Forwards to ZkopirovatZeSloupce, whereas the DPH collection calls ZkopirovatZeSloupce2.
    ''' </summary>
    Public Shared Sub ZkopirovatZeSloupce(Odkud As clsTypObjednavekStravovani, Kam As clsTypObjednavekStravovani)
        StravovaniDB.ZkopirovatZeSloupce(Odkud, Kam)
    End Sub


#Region "konstruktory"
    ''' <summary>
    ''' Passes the DataTable to TableBasedCollection, which builds the collection over it.
    ''' </summary>
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
#End Region


End Class

Public Class vcolTypyProduktuZdroje
    Inherits ViewBasedCollection(Of clsTypProduktuZdroj, Integer)

    Public Sub New(ByVal IDTypyProduktu As Integer, ByVal IDTypyObjednavekStravovani As Integer)
        ' The filter text is built from the integers, so IDs 4 and 2 give IDTypyProduktu=4 AND
        ' IDTypyObjednavekStravovani=2 AND Zruseno IS NULL.
        MyBase.New("IDTypyProduktu=" & IDTypyProduktu & " AND IDTypyObjednavekStravovani=" & IDTypyObjednavekStravovani & " AND Zruseno IS NULL", "Zacatek")
    End Sub

    Friend Sub New()
        ' The filter 0=1 matches no row, so DejPrazdnyPohledTypuProduktuZdroje gets an empty view
        ' sorted by Zacatek. Being Friend, this constructor can only be called from within this
        ' assembly.
        MyBase.New("0=1", "Zacatek")
    End Sub
End Class
