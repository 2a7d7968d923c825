' Wraps rows of tables reached through the "Local" connection as typed objects with matching
' collections, for one-time orders, LOCObjednavkyStravovani orders, LOCOmezeniOdberu limits,
' products, LOCPruchody passes and manual receivables. Each item class fills a LoadParams object
' in GetLoadParams with its table, key column, SQL commands and load type, then calls
' UpravLoadParams so a class can replace some of those settings. Typed properties read row columns
' and turn foreign-key columns into objects by looking them up in other shared collections.
' Collection classes either wrap the shared table or wrap a fresh DataTable returned by a
' StravovaniDB query for a client, day, card or barcode.
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports cz.solrovan.db

''' <summary>
''' Collection of clsLOCObjednavkaJednorazova items keyed by an Integer ID, built over either the
''' shared table or a query result.
''' </summary>
Public Class colLOCObjednavkyJednorazove
    Inherits TableBasedCollection(Of clsLOCObjednavkaJednorazova, Integer)

    ''' <summary>
    ''' Wraps the shared table inherited from the base collection; it is created once, when the
    ''' class's shared members are first used.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colLOCObjednavkyJednorazove(SharedDataTable)
    Shared Sub New()
        ' Sets the sort of the shared table's default view to ID once per application domain,
        ' because a shared constructor runs only once.
        SharedDataTable.DefaultView.Sort = "ID"
    End Sub

    ''' <summary>
    ''' Returns a new collection over the rows StravovaniDB returns for this client and day, so the
    ''' shared table is left unchanged; each call runs the query again and builds a separate
    ''' instance.
    ''' </summary>
    Public Shared Function DejObjednavkyKlientaNaDenLOC( _
       pKlient As clsLOCKlient, ByVal pDen As Date) As colLOCObjednavkyJednorazove
        Dim DT As DataTable = StravovaniDB.DejObjednavkyJednorazoveKlientaNaDenLOC(pKlient, pDen)
        Return New colLOCObjednavkyJednorazove(DT)
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class

''' <summary>
''' Read-only wrapper over one LOCObjednavkyStravovani row; none of its properties has a setter, so
''' code in this class never changes the row.
''' </summary>
Public Class clsLOCObjednavkaStravovani
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Only the load type and the initial-load command change here; every other setting keeps the
    ''' value GetLoadParams gave it.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
        With LoadParams
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
            .LoadCommandForInitialLoad = "SELECT * FROM LOCObjednavkyStravovani"
        End With
    End Sub
    ''' <summary>
    ''' Maximum string lengths for this entity's text columns: 6 for Zkratka and 256 for Popis. The
    ''' Friend constructor keeps other assemblies from creating instances.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Zkratka() As Integer
            Get
                Return 6
            End Get
        End Property

        Public ReadOnly Property Popis() As Integer
            Get
                Return 256
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One instance shared by all objects of the class, so MaximalniDelka returns the same object
    ''' for every row.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    ''' <summary>
    ''' Base settings for loading this entity; SELECT TOP 0 returns the table's columns with no
    ''' rows, and the override called at the end replaces it.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        Dim lp As New cz.solrovan.common.DataRowBasedObject.LoadParams

        With lp
            .LoadCommandForAllMembers = "SELECT * FROM LOCObjednavkyStravovani WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCObjednavkyStravovani"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
            .ConnectionName = "Local"
            .TableName = "LOCObjednavkyStravovani"
            .HasValue = True
            .HasColumnZmenil = False
            .HasColumnZmeneno = False
            .CollectionName = "colLOCObjednavkyStravovani"
        End With
        ' This runs last, so whatever the class's UpravLoadParams sets replaces the defaults
        ' above. Here the initial load becomes the full table instead of the empty TOP 0 result,
        ' and the load type becomes SmallStatic instead of SmallWithTimestampNoUpdates.
        UpravLoadParams(lp)
        Return lp
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        'Musí tu být public konstruktor, protože je vyžadován u generické kolekce. Ale volat by se nikdy neměl.
    End Sub

    Public ReadOnly Property ID() As Integer
        Get
            Return Me("ID")
        End Get
    End Property

    ''' <summary>
    ''' Reads the order ID column and resolves it through colObjednavky; when the base indexer
    ''' yields Nothing the property returns Nothing and no lookup runs.
    ''' </summary>
    Public ReadOnly Property Objednavka() As clsObjednavka
        Get
            Dim hodnota As Object
            hodnota = MyBase.Item("IDObjednavky")
            If IsNothing(hodnota) Then Return Nothing
            Return colObjednavky.GetItem(CInt(hodnota))
        End Get
    End Property

    Public ReadOnly Property IDCeniky() As Integer
        Get
            Return Me.Item("IDCeniky")
        End Get
    End Property

    Public ReadOnly Property LOCTypObjednavkyStravovani() As clsLOCTypObjednavkyStravovani
        Get
            Dim hodnota As Object
            hodnota = MyBase.Item("IDLOCTypyObjednavekStravovani")
            If IsNothing(hodnota) Then Return Nothing
            ' Converts the value with CShort because colLOCTypyObjednavekStravovani is looked up
            ' by a Short key, while the other lookups in this class use CInt.
            Return colLOCTypyObjednavekStravovani.GetItem(CShort(hodnota))
        End Get
    End Property

    Public ReadOnly Property Zkratka() As String
        Get
            Return Me.Item("Zkratka")
        End Get
    End Property

    Public ReadOnly Property Popis() As String
        Get
            Return Me.Item("Popis")
        End Get
    End Property

    ''' <summary>
    ''' Typed as Nullable(Of Date), so a row may have no start or end date.
    ''' </summary>
    Public ReadOnly Property Zacatek() As Nullable(Of Date)
        Get
            Return Me.Item("Zacatek")
        End Get
    End Property

    Public ReadOnly Property Konec() As Nullable(Of Date)
        Get
            Return Me.Item("Konec")
        End Get
    End Property

    Public ReadOnly Property BezKaret() As Boolean
        Get
            Return Me.Item("BezKaret")
        End Get
    End Property

    Public ReadOnly Property TypKarty() As cz.solrovan.sys.clsTypKarty
        Get
            Dim hodnota As Object
            hodnota = MyBase.Item("IDTypyKaret")
            If IsNothing(hodnota) Then Return Nothing
            Return colTypyKaret.GetItem(CInt(hodnota))
        End Get
    End Property

    Public ReadOnly Property PodleFirmy() As Boolean
        Get
            Return Me.Item("PodleFirmy")
        End Get
    End Property

    Public ReadOnly Property PouzitSeznamKaret() As Boolean
        Get
            Return Me.Item("PouzitSeznamKaret")
        End Get
    End Property

    Public ReadOnly Property SrazetZeMzdy() As Boolean
        Get
            Return Me.Item("SrazetZeMzdy")
        End Get
    End Property


    ''' <summary>
    ''' Returns the property names that expose a column: the three foreign-key ID columns map to
    ''' their object-valued properties, and every other column maps to a property of the same name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDObjednavky"
                Return New String() {"Objednavka"}
            Case "IDLOCTypyObjednavekStravovani"
                Return New String() {"LOCTypObjednavkyStravovani"}
            Case "IDTypyKaret"
                Return New String() {"TypKarty"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

End Class

''' <summary>
''' Collection of clsLOCObjednavkaStravovani keyed by Integer.
''' </summary>
Public Class colLOCObjednavkyStravovani
    Inherits TableBasedCollection(Of clsLOCObjednavkaStravovani, Integer)

    Private Shared ReadOnly mMyCollection As colLOCObjednavkyStravovani

    ''' <summary>
    ''' Asks StravovaniDB for the order ID linked to the card; it returns Nothing when no ID comes
    ''' back, and otherwise returns the shared item with that ID.
    ''' </summary>
    Public Overloads Shared Function DejObjednavkuStravovani(Karta As clsLOCKarta) As clsLOCObjednavkaStravovani
        Dim IDObjednavky As Integer? = StravovaniDB.DejIDObjednavkyStravovani(Karta)
        If Not IDObjednavky.HasValue Then Return Nothing
        ' The Integer? converts to the Integer key without error here, because the HasValue check
        ' above has already returned when it is empty.
        Dim vysl As clsLOCObjednavkaStravovani = colLOCObjednavkyStravovani.GetItem(IDObjednavky)
        Return vysl
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class


#Region "Omezení odběru"
''' <summary>
''' Wrapper over one LOCOmezeniOdberu row, with writable client, limit ID and taken count, plus the
''' audit columns Zmenil and Zmeneno.
''' </summary>
Public Class clsLOCOmezeniOdberu
    Inherits DataRowBasedObject

    ''' <summary>
    ''' The load type already matches GetLoadParams; the real change is the initial load, which
    ''' becomes the whole table instead of the empty TOP 0 result.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
        With LoadParams
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
            .LoadCommandForInitialLoad = "SELECT * FROM LOCOmezeniOdberu WHERE 1=1"
        End With
    End Sub

    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        Dim lp As New cz.solrovan.common.DataRowBasedObject.LoadParams

        With lp
            .LoadCommandForAllMembers = "SELECT * FROM LOCOmezeniOdberu WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCOmezeniOdberu"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
            .ConnectionName = "Local"
            .TableName = "LOCOmezeniOdberu"
            .HasValue = True
            ' Both audit flags are True here, matching the Zmenil and Zmeneno properties; the
            ' other entities in this document set them False.
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colLOCOmezeniOdberu"
        End With
        UpravLoadParams(lp)
        Return lp
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        'Musí tu být public konstruktor, protože je vyžadován u generické kolekce. Ale volat by se nikdy neměl.
    End Sub

    Public ReadOnly Property ID() As Integer
        Get
            Return Me("ID")
        End Get
    End Property

    ''' <summary>
    ''' Getter resolves IDLOCKlienti through colLOCKlienti; setter stores only the client's ID, or
    ''' DBNull when given Nothing, so the row never holds the object itself.
    ''' </summary>
    Public Property LOCKlient() As clsLOCKlient
        Get
            Dim hodnota As Object
            hodnota = MyBase.Item("IDLOCKlienti")
            If IsNothing(hodnota) Then Return Nothing
            Return colLOCKlienti.GetItem(CInt(hodnota))
        End Get
        Set(ByVal value As clsLOCKlient)
            If IsNothing(value) Then
                Me("IDLOCKlienti") = DBNull.Value
            Else
                Me("IDLOCKlienti") = value.ID
            End If
        End Set
    End Property

    Public Property IDOmezeni() As Short
        Get
            Return Me("IDOmezeni")
        End Get
        Set(ByVal value As Short)
            Me("IDOmezeni") = value
        End Set
    End Property

    ''' <summary>
    ''' Narok has no setter, while PocetOdebranych can be changed, so code using this class updates
    ''' the taken count but not the entitlement.
    ''' </summary>
    Public ReadOnly Property Narok() As Integer
        Get
            Return Me("Narok")
        End Get
    End Property

    Public Property PocetOdebranych() As Integer
        Get
            Return Me("PocetOdebranych")
        End Get
        Set(ByVal value As Integer)
            Me("PocetOdebranych") = value
        End Set
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            ' The user ID column is converted to Short for the colUzivatele lookup, so values must
            ' fit in the Short range.
            Return colUzivatele.GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property


    ''' <summary>
    ''' Only IDLOCKlienti is renamed, to LOCKlient; the audit and count columns keep their column
    ''' names.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDLOCKlienti"
                Return New String() {"LOCKlient"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

End Class

''' <summary>
''' Collection of clsLOCOmezeniOdberu keyed by Integer, with its shared table's default view sorted
''' by ID once in the shared constructor.
''' </summary>
Public Class colLOCOmezeniOdberu
    Inherits TableBasedCollection(Of clsLOCOmezeniOdberu, Integer)

    Private Shared ReadOnly mMyCollection As New colLOCOmezeniOdberu(SharedDataTable)
    Shared Sub New()
        SharedDataTable.DefaultView.Sort = "ID"
    End Sub

    ''' <summary>
    ''' StravovaniDB finds the row ID for this client and limit ID; the method returns Nothing when
    ''' none is found, and the shared item otherwise.
    ''' </summary>
    Public Overloads Shared Function DejOmezeniOdberu(Klient As clsLOCKlient, ByVal IDOmezeni As Short) As clsLOCOmezeniOdberu
        Dim IDOmezeniOdberu As Integer?
        IDOmezeniOdberu = StravovaniDB.DejOmezeniOdberu(Klient, IDOmezeni)
        If IDOmezeniOdberu.HasValue Then
            Return GetItem(IDOmezeniOdberu)
        Else
            Return Nothing
        End If
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
#End Region

#Region "LOC Produkty"
''' <summary>
''' Wrapper over one LOCProdukty row that also carries in-memory display state required by
''' IProduktStravenka.
''' </summary>
Public Class clsLOCProdukt
    Inherits DataRowBasedObject
    Implements IProduktStravenka

#Region "TS"
    ''' <summary>
    ''' Auto-implemented property, so the colour lives only in this object and is not read from or
    ''' written to the row.
    ''' </summary>
    Public Property Barva() As Int32 Implements IProduktStravenka.Barva
#End Region
    ''' <summary>
    ''' Returns Nazev unchanged; OnPropertyChanged below keeps its change notification in step with
    ''' Nazev.
    ''' </summary>
    Public ReadOnly Property NazevProTS() As String Implements IProduktStravenka.NazevProTS
            Get
                Return Me.Nazev

            End Get
        End Property

    ''' <summary>
    ''' Backed by a field, not a row column, so changes raise a notification but are not saved with
    ''' the row.
    ''' </summary>
    Public Property JePovolen() As Boolean Implements IProduktStravenka.JePovolen
        Get
            Return Me.mJePovolen
        End Get
        Set(ByVal value As Boolean)
            Me.mJePovolen = value
            OnPropertyChanged("JePovolen")
        End Set
    End Property
    ''' <summary>
    ''' A product starts enabled, while mJeZobrazovano below starts False.
    ''' </summary>
    Private mJePovolen As Boolean = True


    Public Property JeZobrazovano() As Boolean Implements IProduktStravenka.JeZobrazovano
        Get
            Return Me.mJeZobrazovano
        End Get
        Set(ByVal value As Boolean)
            Me.mJeZobrazovano = value
            OnPropertyChanged("JeZobrazovano")
        End Set
    End Property
    Private mJeZobrazovano As Boolean

    ''' <summary>
    ''' Raises the base notification and then, for Nazev, one more for NazevProTS. Trace: "Nazev"
    ''' raises Nazev, then calls itself with "NazevProTS", which raises that name and matches no
    ''' case, so the recursion stops after one level.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)
        Select Case PropertyName
            Case "Nazev"
                Me.OnPropertyChanged("NazevProTS")
        End Select
    End Sub

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
        With LoadParams
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
            .LoadCommandForInitialLoad = "SELECT * FROM LOCProdukty WHERE 1=1"
        End With
    End Sub
    ''' <summary>
    ''' Maximum lengths: 6 for Zkratka and 64 for Nazev.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Zkratka() As Integer
            Get
                Return 6
            End Get
        End Property

        Public ReadOnly Property Nazev() As Integer
            Get
                Return 64
            End Get
        End Property

    End Class

    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    ''' <summary>
    ''' Base settings; the override called at the end replaces the initial load and load type.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        Dim lp As New cz.solrovan.common.DataRowBasedObject.LoadParams

        With lp
            .LoadCommandForAllMembers = "SELECT * FROM LOCProdukty WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCProdukty"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
            .ConnectionName = "Local"
            .TableName = "LOCProdukty"
            .HasValue = True
            .HasColumnZmenil = False
            .HasColumnZmeneno = False
            .CollectionName = "colLOCProdukty"
        End With
        ' The override switches the initial load to every product and the load type to
        ' SmallStatic.
        UpravLoadParams(lp)
        Return lp
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        'Musí tu být public konstruktor, protože je vyžadován u generické kolekce. Ale volat by se nikdy neměl.
    End Sub

    Public ReadOnly Property ID() As Integer
        Get
            Return Me("ID")
        End Get
    End Property

    Public ReadOnly Property Zkratka() As String
        Get
            Return Me("Zkratka")
        End Get
    End Property

    Public ReadOnly Property Nazev() As String
        Get
            Return Me("Nazev")
        End Get
    End Property

    ''' <summary>
    ''' Resolves IDLOCStromProduktu through colLOCStromProduktu with an Integer key; it returns
    ''' Nothing when the column value is Nothing.
    ''' </summary>
    Public ReadOnly Property LOCStromProduktu() As clsLOCStromProduktu
        Get
            Dim hodnota As Object

            hodnota = MyBase.Item("IDLOCStromProduktu")
            If IsNothing(hodnota) Then Return Nothing
            Return colLOCStromProduktu.GetItem(CInt(hodnota))
        End Get
    End Property

    Public ReadOnly Property IDTypyProduktu() As Short
        Get
            Return Me("IDTypyProduktu")
        End Get
    End Property

    Public ReadOnly Property Zbozi() As Boolean
        Get
            Return Me("Zbozi")
        End Get
    End Property

    Public ReadOnly Property JeSlozen() As Boolean
        Get
            Return Me("JeSlozen")
        End Get
    End Property


    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDLOCStromProduktu"
                Return New String() {"LOCStromProduktu"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

End Class

''' <summary>
''' Collection of products; the shared instance's default view is ordered by Nazev, not by ID as in
''' the other collections here.
''' </summary>
Public Class colLOCProdukty
    Inherits TableBasedCollection(Of clsLOCProdukt, Integer)

    Private Shared ReadOnly mMyCollection As New colLOCProdukty(SharedDataTable)
    Shared Sub New()
        SharedDataTable.DefaultView.Sort = "Nazev"
    End Sub

    ''' <summary>
    ''' Returns the single shared instance, so every caller gets the same object over the shared
    ''' table.
    ''' </summary>
    Public Shared Function DejVsechnyProdukty() As colLOCProdukty
        Return colLOCProdukty.mMyCollection
    End Function

    ''' <summary>
    ''' Products in today's menu for one serving period, read from the database on each call into a
    ''' new collection; JeZobrazovano is passed to the query and defaults to False.
    ''' </summary>
    Public Shared Function DejProduktyVJidelnicku(DobaVydeje As clsLOCDobaVydeje, Optional JeZobrazovano As Boolean = False) As colLOCProdukty
        Dim dt As DataTable = StravovaniDB.DejProduktyVJidelnickuLOC(Date.Today, DobaVydeje, JeZobrazovano)
        Return New colLOCProdukty(dt)
    End Function

    ''' <summary>
    ''' Like DejProduktyVJidelnicku but for the whole of today, without a serving-period filter.
    ''' </summary>
    Public Shared Function DejProduktyVJidelnickuNaDnesok() As colLOCProdukty
        Dim dt As DataTable = StravovaniDB.DejProduktyVJidelnickuLOCNaCelyDen(Date.Today)
        Return New colLOCProdukty(dt)
    End Function
    ''' <summary>
    ''' Looks up the product ID by barcode only within today's menu, so a barcode whose product is
    ''' not in today's menu returns Nothing even if the product exists.
    ''' </summary>
    Public Shared Function DejProduktDleCarovehoKodu(Kod As String) As clsLOCProdukt
        Dim IDProduktu As Integer?
        IDProduktu = StravovaniDB.DejProduktDleCarovehoKoduZJidelnickuLOC(Date.Today, Kod)
        If IDProduktu.HasValue Then
            Return GetItem(IDProduktu)
        Else
            Return Nothing
        End If
    End Function

    Public Sub New()
    End Sub

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
#End Region
#Region "Průchody dotykovky"
''' <summary>
''' Wrapper over one LOCPruchody row: the client, the time of the pass and a transfer flag.
''' </summary>
Public Class clsLOCPruchod
    Inherits DataRowBasedObject

    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        Dim lp As New cz.solrovan.common.DataRowBasedObject.LoadParams

        With lp
            .LoadCommandForAllMembers = "SELECT * FROM LOCPruchody WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCPruchody"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
            .ConnectionName = "Local"
            .TableName = "LOCPruchody"
            .HasValue = True
            .HasColumnZmenil = False
            .HasColumnZmeneno = False
            .CollectionName = "colLOCPruchody"
        End With
        ' This class has no UpravLoadParams override, so the base class's version runs and the
        ' settings above are used unless it changes them.
        UpravLoadParams(lp)
        Return lp
    End Function


    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        'Musí tu být public konstruktor, protože je vyžadován u generické kolekce. Ale volat by se nikdy neměl.
    End Sub

    ''' <summary>
    ''' The key is a Guid, unlike the Integer and Short keys of the other entities here.
    ''' </summary>
    Public ReadOnly Property ID() As Guid
        Get
            Return Me("ID")
        End Get
    End Property

    Public Property LOCKlient() As clsLOCKlient
        Get
            Dim hodnota As Object
            hodnota = MyBase.Item("IDLOCKlienti")
            If IsNothing(hodnota) Then Return Nothing
            Return colLOCKlienti.GetItem(CInt(hodnota))
        End Get
        Set(ByVal value As clsLOCKlient)
            If IsNothing(value) Then
                Me("IDLOCKlienti") = DBNull.Value
            Else
                Me("IDLOCKlienti") = value.ID
            End If
        End Set
    End Property

    Public Property DatumPruchodu() As Date
        Get
            Return Me("DatumPruchodu")
        End Get
        Set(ByVal value As Date)
            Me("DatumPruchodu") = value
        End Set
    End Property

    ''' <summary>
    ''' Writable flag stored in the row, so setting it changes the JePreneseno column.
    ''' </summary>
    Public Property JePreneseno() As Boolean
        Get
            Return Me("JePreneseno")
        End Get
        Set(ByVal value As Boolean)
            Me("JePreneseno") = value
        End Set
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDLOCKlienti"
                Return New String() {"LOCKlient"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function
End Class

#End Region

#Region "Ruční pohledávky"
''' <summary>
''' Wrapper over one LOCRucniPohledavky row, with an amount, a VAT rate stored as one character and
''' text built for display.
''' </summary>
Public Class clsLOCRucniPohledavka
    Inherits DataRowBasedObject

    ''' <summary>
    ''' The initial load becomes every row, and the load type becomes SmallStaticNoUpdate.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
        With LoadParams
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStaticNoUpdate
            .LoadCommandForInitialLoad = "SELECT * FROM LOCRucniPohledavky WHERE 1=1"
        End With
    End Sub
    ''' <summary>
    ''' Joins the amount formatted by ConvMoney and the description with " - " between them, giving
    ''' "&lt;formatted Castka&gt; - &lt;Popis&gt;".
    ''' </summary>
    Public ReadOnly Property CenaAPopis() As String
        Get
            Return (New ConvMoney).Convert(Me.Castka) & " - " & Me.Popis
        End Get
    End Property

    ''' <summary>
    ''' Returns the fixed text from Roos.GRS while IsNew is True, and otherwise returns Popis.
    ''' </summary>
    Public Overrides ReadOnly Property ToStringP() As String
        Get
            If Me.IsNew Then
                Return Roos.GRS(3766)
            Else
                Return Me.Popis

            End If
        End Get
    End Property

    ''' <summary>
    ''' Maximum lengths: 5 for Zkratka, 50 for Popis, and 1 for IDkSazbyDPH, which matches the
    ''' single character that property stores.
    ''' </summary>
    Public Class DelkyRetezcu

        Friend Sub New()
        End Sub

        Public ReadOnly Property Zkratka() As Integer
            Get
                Return 5
            End Get
        End Property

        Public ReadOnly Property Popis() As Integer
            Get
                Return 50
            End Get
        End Property

        Public ReadOnly Property IDkSazbyDPH() As Integer
            Get
                Return 1
            End Get
        End Property

    End Class

    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        Dim lp As New cz.solrovan.common.DataRowBasedObject.LoadParams

        With lp
            .LoadCommandForAllMembers = "SELECT * FROM LOCRucniPohledavky WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCRucniPohledavky"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
            .ConnectionName = "Local"
            .TableName = "LOCRucniPohledavky"
            .HasValue = True
            .HasColumnZmenil = False
            .HasColumnZmeneno = False
            .CollectionName = "colLOCRucniPohledavky"
        End With
        ' The override switches the initial load from the empty TOP 0 result to every row, and the
        ' load type to SmallStaticNoUpdate.
        UpravLoadParams(lp)
        Return lp
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        'Musí tu být public konstruktor, protože je vyžadován u generické kolekce. Ale volat by se nikdy neměl.
    End Sub

    Public ReadOnly Property ID() As Short
        Get
            Return Me("ID")
        End Get
    End Property

    Public ReadOnly Property Zkratka() As String
        Get
            Return Me("Zkratka")
        End Get
    End Property

    Public ReadOnly Property Popis() As String
        Get
            Return Me("Popis")
        End Get
    End Property

    Public ReadOnly Property ZdrojeID() As Short
        Get
            Return Me("ZdrojeID")
        End Get
    End Property

    ''' <summary>
    ''' Calls colSazbyDPH.DejKolekci on every read and does not cache the result in this object.
    ''' </summary>
    Public ReadOnly Property kSazbyDPH() As ReadOnlyCollection(Of clsPopisEnumu(Of SazbyDPH))
        Get
            Return colSazbyDPH.DejKolekci()
        End Get
    End Property

    Public ReadOnly Property SazbyDPHPopis() As String
        Get
            ' Finds the rate whose ID equals this row's rate and returns "" when none matches;
            ' SingleOrDefault throws if more than one entry matches.
            Dim radek As clsPopisEnumu(Of SazbyDPH) = kSazbyDPH.SingleOrDefault(Function(f As clsPopisEnumu(Of SazbyDPH)) f.ID = IDkSazbyDPH)
            If radek Is Nothing Then Return ""
            Return radek.Popis
        End Get
    End Property

    ''' <summary>
    ''' The rate is stored as one character. For an enum value of 2, the setter writes Chr(2), and
    ''' the getter's Asc turns that one-character string back into 2.
    ''' </summary>
    Public Property IDkSazbyDPH() As SazbyDPH
        Get
            Return Asc(Me("IDkSazbyDPH"))
        End Get
        Set(ByVal value As cz.solrovan.sys.SazbyDPH)
            Me("IDkSazbyDPH") = Chr(value)
        End Set
    End Property

    Public ReadOnly Property Castka() As Decimal
        Get
            Return Me("Castka")
        End Get
    End Property

    Public ReadOnly Property ProcentoZNabijeneCastky() As Boolean
        Get
            Return Me("ProcentoZNabijeneCastky")
        End Get
    End Property

    Public Property VychoziStav() As Boolean
        Get
            Return Me("VychoziStav")
        End Get
        Set(ByVal value As Boolean)
            Me("VychoziStav") = value
        End Set
    End Property

    ''' <summary>
    ''' IDkSazbyDPH maps to two names, because SazbyDPHPopis is derived from that column and must be
    ''' reported with it.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDkSazbyDPH"
                Return New String() {"IDkSazbyDPH", "SazbyDPHPopis"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

End Class

''' <summary>
''' Collection keyed by Short, matching the Short ID of clsLOCRucniPohledavka; unlike the other
''' collections, it sets no sort in a shared constructor.
''' </summary>
Public Class colLOCRucniPohledavky
    Inherits TableBasedCollection(Of clsLOCRucniPohledavka, Short)

    Private Shared ReadOnly mMyCollection As New colLOCRucniPohledavky(SharedDataTable)

    ''' <summary>
    ''' Returns the single shared instance, so all callers see the same object over the shared
    ''' table.
    ''' </summary>
    Public Shared Function DejRucniPohledavky() As colLOCRucniPohledavky
        Return colLOCRucniPohledavky.mMyCollection
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class

#End Region
