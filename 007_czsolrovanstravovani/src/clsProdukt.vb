' Wraps rows of the Produkty table as clsProdukt, an object that can serve as a node in both the
' IStromProduktuAProdukt tree and the IStromTypuMenu tree. Text columns are cut to the lengths
' published by the nested DelkyRetezcu. Display properties are derived from Zkratka and Nazev and
' are re-notified whenever those change. Saving a product also inserts or updates it in stock
' through StravovaniDB when the Sklady module is installed. The initial load brings in only
' products whose Zruseno is NULL.
Imports cz.solrovan.common
Imports cz.solrovan.common.BusinessObjectHelper
Imports cz.solrovan.common.Roos
Imports System.ComponentModel
Imports cz.solrovan.sys

Public Class clsProdukt
    Inherits cz.solrovan.common.DataRowBasedObject
    Implements IStromProduktuAProdukt
    Implements IStromTypuMenu

    ''' <summary>
    ''' Menu tree state is kept in fields, not in row columns, so it exists only as long as this
    ''' object does.
    ''' </summary>
    Private mProduktyTypuMenu As New Collections.ObjectModel.ObservableCollection(Of clsProdukt)
    Private mRodicVeStromeTypuMenu As clsTypMenu = Nothing

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
        ' Replaces the SmallWithTimestampNoUpdates default set in GetLoadParams. The initial
        ' command also leaves out products whose Zruseno is set.
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Produkty WHERE Zruseno IS NULL"

    End Sub

    ''' <summary>
    ''' These are property names, not columns, so StromProduktu and TypProduktu refer to the object
    ''' properties built over IDStromProduktu and IDTypyProduktu.
    ''' </summary>
    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        Return New String() {"Zkratka",
                             "Nazev",
                             "StromProduktu",
                             "TypProduktu"}
    End Function

    Public ReadOnly Property NazevProTVControll As String Implements IStromProduktuAProdukt.NazevProTVControll, IStromTypuMenu.NazevProTVControll
        Get
            ' One property serves both interfaces; for example, Zkratka "POL1" and Nazev "Polevka"
            ' give "POL1 Polevka".
            Return Zkratka & " " & Nazev
        End Get
    End Property

    Protected Overrides Sub OnPropertyChanged(PropertyName As String)
        ' The base notification runs first. The extra calls re-enter this override with names that
        ' fall to Case Else, so they recurse no further.
        MyBase.OnPropertyChanged(PropertyName)
        Select Case PropertyName
            Case "Nazev", "Zkratka"
                OnPropertyChanged("NazevProTVControll")
                OnPropertyChanged("ToStringP")
                OnPropertyChanged("ToStringPvP")
            Case Else
        End Select
    End Sub

    Public Overrides Sub SaveMe()
        ' IsNew is read before MyBase.SaveMe runs, so the stock call below follows the state the
        ' product had before saving.
        Dim Novy As Boolean = IsNew
        MyBase.SaveMe()
        ' Stock is synced only when exactly one installed module is named Sklady; zero matches or
        ' several matches skip it.
        If colModuly.DejInstalovaneModuly().Where(Function(f) f.Nazev = "Sklady").Count = 1 Then
            If Novy Then
                StravovaniDB.VlozProduktDoSkladu(Me)
            Else
                StravovaniDB.UpravProduktVeSkladu(Me)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Private, so this list can be reached only through the IStromTypuMenu interface.
    ''' </summary>
    Private Property ProduktyTypuMenu As Collections.ObjectModel.ObservableCollection(Of clsProdukt) Implements IStromTypuMenu.ProduktyTypuMenu
        Get
            Return mProduktyTypuMenu
        End Get
        Set(value As Collections.ObjectModel.ObservableCollection(Of clsProdukt))
            mProduktyTypuMenu = value
        End Set
    End Property

    Public Property RodicVeStromeTypuMenu As clsTypMenu
        Get
            Return mRodicVeStromeTypuMenu
        End Get
        Set(value As clsTypMenu)
            mRodicVeStromeTypuMenu = value
        End Set
    End Property

    Public ReadOnly Property Nazev25Znaku As String
        Get
            ' A name of up to 25 characters is returned whole; a 30-character name gives its first
            ' 25.
            If Nazev.Length > 25 Then
                Return Nazev.Substring(0, 25)
            Else
                Return Nazev
            End If
        End Get
    End Property

    Public ReadOnly Property SousedniProdukty As vcolProdukty
        Get
            ' Static in an instance property keeps one value per product. The filter is therefore
            ' composed from StromProduktu and ID on the first read, and the same collection is
            ' returned on every later read.
            Static Sousedni As vcolProdukty
            If Sousedni Is Nothing Then
                ' For product 17 in tree node 5, the filter is IDStromProduktu= followed by
                ' clsSQLDatabase.NotNull(5), then AND ID<>17 AND Zruseno IS NULL. This leaves out
                ' the product itself and any sibling whose Zruseno is set.
                Sousedni = New vcolProdukty("IDStromProduktu=" & clsSQLDatabase.NotNull(StromProduktu.ID) & " AND ID<>" & ID & " AND Zruseno IS NULL", "Zkratka")
            End If
            Return Sousedni
        End Get
    End Property

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            ' A product that has not been saved yet shows the text from GRS(4331) instead of its
            ' name.
            Return If(IsNew,
                   GRS(4331),
                   Nazev)
        End Get
    End Property

    Public Overrides ReadOnly Property ToStringPvP() As String
        Get
            Return GRS(4324, ": ") & Nazev
        End Get
    End Property

    Public ReadOnly Property PodTypyAProdukty As Collections.ObjectModel.ObservableCollection(Of IStromProduktuAProdukt)
        Get
            ' Returns a new empty collection on every read, so a product shows no children in the
            ' product tree.
            Return New Collections.ObjectModel.ObservableCollection(Of IStromProduktuAProdukt)
        End Get
    End Property

    Public ReadOnly Property JeNaplanovanaVJidelnicku As Boolean
        Get
            ' Queries StravovaniDB on each read; nothing is cached.
            Return CBool(StravovaniDB.JeNaplanovanaVJidelnicku(Me))
        End Get
    End Property

    ''' <summary>
    ''' These limits must match the Left calls in the setters: 6 for Zkratka, 64 for Nazev and 30
    ''' for CarovyKod.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Zkratka As Integer
            Get
                Return 6
            End Get
        End Property
        Public ReadOnly Property Nazev As Integer
            Get
                Return 64
            End Get
        End Property
        Public ReadOnly Property CarovyKod As Integer
            Get
                Return 30
            End Get
        End Property

    End Class
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        ' Dim without New gives a usable value because LoadParams is a value type. UpravLoadParams
        ' then replaces the load type and the initial command set here.
        Dim ret As cz.solrovan.common.DataRowBasedObject.LoadParams
        ret.LoadCommandForAllMembers = "SELECT * FROM Produkty WHERE 1=1"
        ret.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Produkty"
        ret.PrimaryKeyNameForQuery = "ID"
        ret.SharedCollectionLoadType = cz.solrovan.common.DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        ret.ConnectionName = "Stravovani"
        ret.TableName = "Produkty"
        ret.HasValue = True
        ret.HasColumnZmenil = True
        ret.HasColumnZmeneno = True
        ret.CollectionName = "colProdukty"

        Call UpravLoadParams(ret)

        Return ret
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        'Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.
    End Sub

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public Property CarovyKod() As String
        Get
            CarovyKod = CType(Me("CarovyKod"), String)
        End Get
        Set(ByVal Value As String)
            If Not MenimHodnotuPropertky("CarovyKod", Value) Then Exit Property
            ' Truncation happens after the MenimHodnotuPropertky check, so that check sees the
            ' full value; Nothing is passed on as it is.
            If Not Value Is Nothing Then Value = Left(Value, 30)
            Me("CarovyKod") = Value
        End Set
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            ID = CType(Me("ID"), Integer)
        End Get
    End Property

    Public Property StromProduktu() As cz.solrovan.stravovani.clsStromProduktu
        Get
            If Me("IDStromProduktu") Is Nothing Then Return Nothing Else Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.stravovani.clsStromProduktu, Integer).GetItem(CType(Me("IDStromProduktu"), Integer))
        End Get
        Set(ByVal Value As cz.solrovan.stravovani.clsStromProduktu)
            If Value Is Nothing Then
                Me("IDStromProduktu") = DBNull.Value
            Else
                Me("IDStromProduktu") = Value.ID
            End If
        End Set
    End Property

    Public Property TypProduktu() As cz.solrovan.stravovani.clsTypProduktu
        Get
            If Me("IDTypyProduktu") Is Nothing Then Return Nothing Else Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.stravovani.clsTypProduktu, Short).GetItem(CType(Me("IDTypyProduktu"), Short))
        End Get
        Set(ByVal Value As cz.solrovan.stravovani.clsTypProduktu)
            If Value Is Nothing Then
                Me("IDTypyProduktu") = DBNull.Value
            Else
                Me("IDTypyProduktu") = Value.ID
            End If
        End Set
    End Property

    <PopisParametru(1430)> _
    Public Property UzivatelZrusil() As cz.solrovan.sys.clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing Else Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(CType(Me("IDUzivateleZrusil"), Short))
        End Get
        Set(ByVal Value As cz.solrovan.sys.clsUzivatel)
            If Value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = Value.ID
            End If
        End Set
    End Property

    Public Property JeSlozen() As Boolean
        Get
            JeSlozen = CType(Me("JeSlozen"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            If Not MenimHodnotuPropertky("JeSlozen", Value) Then Exit Property
            Me("JeSlozen") = Value
        End Set
    End Property

    Public Property Nazev() As String
        Get
            Nazev = CType(Me("Nazev"), String)
        End Get
        Set(ByVal Value As String)
            If Not MenimHodnotuPropertky("Nazev", Value) Then Exit Property
            If Not Value Is Nothing Then Value = Left(Value, 64)
            Me("Nazev") = Value
        End Set
    End Property

    Public Property Zbozi() As Boolean
        Get
            Zbozi = CType(Me("Zbozi"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            If Not MenimHodnotuPropertky("Zbozi", Value) Then Exit Property
            Me("Zbozi") = Value
        End Set
    End Property

    Public Property Zkratka() As String
        Get
            Zkratka = CType(Me("Zkratka"), String)
        End Get
        Set(ByVal Value As String)
            If Not MenimHodnotuPropertky("Zkratka", Value) Then Exit Property
            ' For example, "ABCDEFGH" is stored as "ABCDEF".
            If Not Value Is Nothing Then Value = Left(Value, 6)
            Me("Zkratka") = Value
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Zmeneno = CType(Me("Zmeneno"), Date)
        End Get
    End Property

    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As cz.solrovan.sys.clsUzivatel
        Get
            Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(CType(Me("Zmenil"), Short))
        End Get
    End Property

    ''' <summary>
    ''' A non-null value keeps the product out of the initial load and out of SousedniProdukty.
    ''' </summary>
    Public Property Zruseno() As Date?
        Get
            Zruseno = CType(Me("Zruseno"), Date?)
        End Get
        Set(ByVal Value As Date?)
            If Not MenimHodnotuPropertky("Zruseno", Value) Then Exit Property
            Me("Zruseno") = Value
        End Set
    End Property

    ''' <summary>
    ''' Maps IDStromProduktu, IDTypyProduktu and IDUzivateleZrusil to their object properties. Other
    ''' columns, such as Nazev, map to themselves.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDStromProduktu"
                Return New String() {"StromProduktu"}
            Case "IDTypyProduktu"
                Return New String() {"TypProduktu"}
            Case "IDUzivateleZrusil"
                Return New String() {"UzivatelZrusil"}

            Case Else
                Return New String() {ColumnName} 'default!

        End Select

    End Function


End Class
