' Wraps rows of PolozkyUzaverkyOdberu as clsPolozkaUzaverkyOdberu, with the nested DelkyRetezcu
' publishing the maximum length of DenniDoba. colPolozkyUzaverkyOdberu builds an overview list for
' one UzaverkaOdberu in two steps. Callers first set the shared IDUzaverkyOdberuProPrehled and
' then call DejPolozkyUzaverkyOdberu, which turns each row returned by StravovaniDB into a new
' item carrying product, date and quantity. vcolPolozkyUzaverkyOdberu is a view collection whose
' filter matches no rows.
Imports cz.solrovan.common
Imports cz.solrovan.common.StringBuilderCollectionHelper
Imports cz.solrovan.common.BusinessObjectHelper
Imports System.Data
Imports System.ComponentModel
Imports cz.solrovan.sys

Public Class clsPolozkaUzaverkyOdberu
    Inherits cz.solrovan.common.DataRowBasedObject


    ''' <summary>
    ''' Called at the end of GetLoadParams. ByRef is required because LoadParams is a structure (its
    ''' fields are set on a local declared without New), so changes made to a copy would never reach
    ''' the caller.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        ' Unlike the TOP 0 default, this command loads every row of the table on initial load.
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM PolozkyUzaverkyOdberu"

    End Sub
    ''' <summary>
    ''' Holds the column length limits as read-only properties. The Friend constructor keeps
    ''' creation inside this assembly, and one shared instance serves all items.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property DenniDoba() As Integer
            Get
                ' DenniDoba values are at most one character long.
                Return 1
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Created once for the type and returned by MaximalniDelka from every item.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    ''' <summary>
    ''' UpravLoadParams runs after these defaults. Its SmallStatic load type and full SELECT therefore
    ''' replace the SmallWithTimestampNoUpdates type and the TOP 0 command set here.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        Dim ret As cz.solrovan.common.DataRowBasedObject.LoadParams
        ret.LoadCommandForAllMembers = "SELECT * FROM PolozkyUzaverkyOdberu WHERE 1=1"
        ret.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM PolozkyUzaverkyOdberu"
        ret.PrimaryKeyNameForQuery = "ID"
        ret.SharedCollectionLoadType = cz.solrovan.common.DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        ret.ConnectionName = "Stravovani"
        ret.TableName = "PolozkyUzaverkyOdberu"
        ret.HasValue = True
        ret.HasColumnZmenil = True
        ret.HasColumnZmeneno = True
        ret.CollectionName = "colPolozkyUzaverkyOdberu"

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

    Public Property CelkovaCena() As Decimal
        Get
            CelkovaCena = CType(Me("CelkovaCena"), Decimal)
        End Get
        Set(ByVal Value As Decimal)
            ' A False from MenimHodnotuPropertky leaves CelkovaCena unchanged; the same guard
            ' precedes each scalar setter in this class.
            If Not MenimHodnotuPropertky("CelkovaCena", Value) Then Exit Property
            Me("CelkovaCena") = Value
        End Set
    End Property

    Public Property DatumOdberu() As Date
        Get
            DatumOdberu = CType(Me("DatumOdberu"), Date)
        End Get
        Set(ByVal Value As Date)
            If Not MenimHodnotuPropertky("DatumOdberu", Value) Then Exit Property
            Me("DatumOdberu") = Value
        End Set
    End Property

    ''' <summary>
    ''' DenniDoba has no setter, so its value can only come from the loaded row.
    ''' </summary>
    Public ReadOnly Property DenniDoba() As String
        Get
            DenniDoba = CType(Me("DenniDoba"), String)
        End Get
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            ID = CType(Me("ID"), Integer)
        End Get
    End Property

    <PopisParametru(2071)> _
    Public Property Produkt() As cz.solrovan.stravovani.clsProdukt
        Get
            ' Products are keyed by Integer, while order types and sources are keyed by Short.
            ' Each CType must match the key type of the collection it calls.
            If Me("IDProdukty") Is Nothing Then Return Nothing Else Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.stravovani.clsProdukt, Integer).GetItem(CType(Me("IDProdukty"), Integer))
        End Get
        Set(ByVal Value As cz.solrovan.stravovani.clsProdukt)
            If Value Is Nothing Then
                Me("IDProdukty") = DBNull.Value
            Else
                Me("IDProdukty") = Value.ID
            End If
        End Set
    End Property

    Public Property TypObjednavekStravovani() As clsTypObjednavekStravovani
        Get
            If Me("IDTypyObjednavekStravovani") Is Nothing Then Return Nothing Else Return cz.solrovan.common.TableBasedCollection(Of clsTypObjednavekStravovani, Short).GetItem(CType(Me("IDTypyObjednavekStravovani"), Short))
        End Get
        Set(ByVal Value As clsTypObjednavekStravovani)
            If Value Is Nothing Then
                Me("IDTypyObjednavekStravovani") = DBNull.Value
            Else
                Me("IDTypyObjednavekStravovani") = Value.ID
            End If
        End Set
    End Property

    <PopisParametru(3689)> _
    Public Property UzaverkaOdberu() As cz.solrovan.stravovani.clsUzaverkaOdberu
        Get
            If Me("IDUzaverkyOdberu") Is Nothing Then Return Nothing Else Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.stravovani.clsUzaverkaOdberu, Integer).GetItem(CType(Me("IDUzaverkyOdberu"), Integer))
        End Get
        Set(ByVal Value As cz.solrovan.stravovani.clsUzaverkaOdberu)
            If Value Is Nothing Then
                Me("IDUzaverkyOdberu") = DBNull.Value
            Else
                Me("IDUzaverkyOdberu") = Value.ID
            End If
        End Set
    End Property

    Public Property Zdroj() As cz.solrovan.sys.clsZdroj
        Get
            If Me("IDZdroje") Is Nothing Then Return Nothing Else Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.sys.clsZdroj, Short).GetItem(CType(Me("IDZdroje"), Short))
        End Get
        Set(ByVal Value As cz.solrovan.sys.clsZdroj)
            If Value Is Nothing Then
                Me("IDZdroje") = DBNull.Value
            Else
                Me("IDZdroje") = Value.ID
            End If
        End Set
    End Property

    Public Property Mnozstvi() As Integer
        Get
            Mnozstvi = CType(Me("Mnozstvi"), Integer)
        End Get
        Set(ByVal Value As Integer)
            If Not MenimHodnotuPropertky("Mnozstvi", Value) Then Exit Property
            Me("Mnozstvi") = Value
        End Set
    End Property

    Public Property SazbaDPH() As Short?
        Get
            ' The cast to Short? lets the rate be absent. The setter passes Nothing straight to
            ' the indexer, whereas the object setters write DBNull.Value.
            SazbaDPH = CType(Me("SazbaDPH"), Short?)
        End Get
        Set(ByVal Value As Short?)
            If Not MenimHodnotuPropertky("SazbaDPH", Value) Then Exit Property
            Me("SazbaDPH") = Value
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
    ''' Each foreign key column maps to its object property, for example IDZdroje to Zdroj. Every
    ''' other column, such as Mnozstvi, maps to its own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDProdukty"
                Return New String() {"Produkt"}
            Case "IDTypyObjednavekStravovani"
                Return New String() {"TypObjednavekStravovani"}
            Case "IDUzaverkyOdberu"
                Return New String() {"UzaverkaOdberu"}
            Case "IDZdroje"
                Return New String() {"Zdroj"}

            Case Else
                Return New String() {ColumnName} 'default!

        End Select

    End Function

End Class

Public Class colPolozkyUzaverkyOdberu
    Inherits TableBasedCollection(Of clsPolozkaUzaverkyOdberu, Integer)

    ''' <summary>
    ''' Shared by all callers, so each later DejPolozkyUzaverkyOdberu call sees the last value set;
    ''' it stays 0 until assigned.
    ''' </summary>
    Private Shared mIDUzaverkaOdberu As Integer
    Public Shared Property IDUzaverkyOdberuProPrehled As Integer
        Get
            Return mIDUzaverkaOdberu
        End Get
        Set(value As Integer)
            mIDUzaverkaOdberu = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a new list on each call. When StravovaniDB returns Nothing, the list is empty rather
    ''' than Nothing.
    ''' </summary>
    Public Shared Function DejPolozkyUzaverkyOdberu() As List(Of clsPolozkaUzaverkyOdberu)
        Dim Tabulka As DataTable = StravovaniDB.DejPolozkyUzaverkyOdberu(IDUzaverkyOdberuProPrehled)
        Dim Vysledek As New List(Of clsPolozkaUzaverkyOdberu)
        If Tabulka IsNot Nothing Then
            For i As Integer = 0 To Tabulka.Rows.Count - 1
                ' Items come from GetNewItem, not from the constructor marked Obsolete.
                Dim m As clsPolozkaUzaverkyOdberu = GetNewItem()
                ' The row's ID column is treated as a product key and resolved through
                ' colProdukty. For example, a row with ID 42 and Mnozstvi 3 yields an item whose
                ' Produkt is product 42 and whose Mnozstvi is 3.
                m.Produkt = colProdukty.GetItem(CType(Tabulka.Rows(i)("ID"), Integer))
                ' These assignments go through the property setters, so MenimHodnotuPropertky is
                ' consulted for the date and the quantity too.
                m.DatumOdberu = CType(Tabulka.Rows(i)("DatumOdberu"), Date)
                m.Mnozstvi = CType(Tabulka.Rows(i)("Mnozstvi"), Integer)
                Vysledek.Add(m)
            Next
        End If
        Return Vysledek

    End Function
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class

Public Class vcolPolozkyUzaverkyOdberu
    Inherits ViewBasedCollection(Of clsPolozkaUzaverkyOdberu, Integer)

    Public Sub New()
        MyBase.New("1=0", "") 'nicmene, víme, že se v této konkrétní kolekci nemění filtry, a že se všechny položky naloadují hned na začátku, takže tím, že složíme WHERE tak, aby vždy vráceno nic nevrátilo nic, je jasné, že se netáhnou zbytečné položky a není tu ani risk, že by se mohly někdy jindy vracet.
    End Sub

End Class
