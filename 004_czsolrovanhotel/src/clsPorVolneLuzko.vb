' Maps rows of the PoradnikyVolnaLuzka table to free-bed records of a queue and offers two ways to
' get one queue's rows: a filtered table collection and a live view with bed totals.
' clsPoradnikyVolneLuzko reads and writes its columns through the base row indexer, looks up
' related objects by their stored IDs through TableBasedCollection, and stores the occupancy
' status as one character. vcolPoradnikyVolnaLuzka filters the rows by the queue's ID and computes
' its totals by status on every read. It raises change notifications for all totals when its own
' contents change or when a row of its queue changes.
Imports System.Collections.ObjectModel
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsPoradnikyVolneLuzko
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Rows are fetched individually or by filter rather than at start, because the WHERE 0=1
    ''' initial query matches nothing.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM PoradnikyVolnaLuzka WHERE 0=1"
    End Sub

    ''' <summary>
    ''' One shared instance of the length table serves every row, since its values do not depend on
    ''' the row.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu()

    ''' <summary>
    ''' Builds the table, key, connection and collection settings that the base class reads; the two
    ''' audit flags declare the Zmenil and Zmeneno columns that are read further down.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim Params As New DataRowBasedObject.LoadParams
        Params.LoadCommandForAllMembers = "SELECT * FROM PoradnikyVolnaLuzka WHERE 1=1"
        Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM PoradnikyVolnaLuzka"
        Params.PrimaryKeyNameForQuery = "ID"
        Params.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        Params.ConnectionName = "Hotel"
        Params.TableName = "PoradnikyVolnaLuzka"
        Params.HasValue = True
        Params.HasColumnZmenil = True
        Params.HasColumnZmeneno = True
        Params.CollectionName = "colPoradnikyVolnaLuzka"
        ' Runs last, so the empty initial load replaces the TOP 0 set above.
        UpravLoadParams(Params)
        Return Params
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    ''' <summary>
    ''' Returns the descriptions of the occupancy statuses, taken from colObsazenostPoradniku.
    ''' </summary>
    Public ReadOnly Property kObsazenostPoradniku() As ReadOnlyCollection(Of clsPopisEnumu(Of ObsazenostPoradniku))
        Get
            Return colObsazenostPoradniku.DejKolekci
        End Get
    End Property

    Public ReadOnly Property ObsazenostPoradnikuPopis() As String
        Get
            ' SingleOrDefault yields Nothing when no description has the current status ID, which
            ' gives an empty string, and it throws if two descriptions share that ID.
            Dim Polozka As clsPopisEnumu(Of ObsazenostPoradniku) = kObsazenostPoradniku.SingleOrDefault(Function(f) f.ID = IDkObsazenostPoradniku)
            If Polozka IsNot Nothing Then
                Return Polozka.Popis
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' The status is kept in the column as a single character: the setter stores Chr of the enum's
    ''' numeric value and the getter converts it back with Asc, so a value of 65 is written as "A"
    ''' and read back as 65. DelkyRetezcu reports a length of 1 for this column to match.
    ''' </summary>
    Public Property IDkObsazenostPoradniku() As ObsazenostPoradniku
        Get
            Return CType(Asc(Me("IDkObsazenostPoradniku")), ObsazenostPoradniku)
        End Get
        Set(ByVal value As ObsazenostPoradniku)
            Me("IDkObsazenostPoradniku") = Chr(value)
        End Set
    End Property

    Public Property Pokoj() As clsPokoj
        Get
            ' The setter writes DBNull.Value when the room is cleared. The getter returns Nothing
            ' only when the indexer yields Nothing; otherwise it converts the stored ID to Integer
            ' and looks the room up.
            If Me("IDPokoje") Is Nothing Then
                Return Nothing
            Else
                ' Room keys are Integer while queue keys are Short, so each lookup uses the key
                ' type of its own collection.
                Return TableBasedCollection(Of clsPokoj, Integer).GetItem(CInt(Me("IDPokoje")))
            End If
        End Get
        Set(ByVal value As clsPokoj)
            If value Is Nothing Then
                Me("IDPokoje") = DBNull.Value
            Else
                Me("IDPokoje") = value.ID
            End If
        End Set
    End Property

    Public Property Poradnik() As clsPoradnik
        Get
            If Me("IDPoradniky") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsPoradnik, Short).GetItem(CShort(Me("IDPoradniky")))
            End If
        End Get
        Set(ByVal value As clsPoradnik)
            If value Is Nothing Then
                Me("IDPoradniky") = DBNull.Value
            Else
                Me("IDPoradniky") = value.ID
            End If
        End Set
    End Property

    Public Property Luzek() As Short
        Get
            Return CShort(Me("Luzek"))
        End Get
        Set(ByVal value As Short)
            ' The column is written only when MenimHodnotuPropertky returns True for the new
            ' value; the other two counters below use the same check.
            If MenimHodnotuPropertky("Luzek", value) Then Me("Luzek") = value
        End Set
    End Property

    Public Property LuzekVBunce() As Short
        Get
            Return CShort(Me("LuzekVBunce"))
        End Get
        Set(ByVal value As Short)
            If MenimHodnotuPropertky("LuzekVBunce", value) Then Me("LuzekVBunce") = value
        End Set
    End Property

    Public Property VolnychLuzek() As Short
        Get
            Return CShort(Me("VolnychLuzek"))
        End Get
        Set(ByVal value As Short)
            If MenimHodnotuPropertky("VolnychLuzek", value) Then Me("VolnychLuzek") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    ''' <summary>
    ''' Tells the base class which property names to report when a column changes. A status change
    ''' also reports ObsazenostPoradnikuPopis, because that text is derived from the status. The key
    ''' columns report the object properties Pokoj and Poradnik instead of their raw column names.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDkObsazenostPoradniku"
                Return New String() {"IDkObsazenostPoradniku", "ObsazenostPoradnikuPopis"}
            Case "IDPokoje"
                Return New String() {"Pokoj"}
            Case "IDPoradniky"
                Return New String() {"Poradnik"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

    ''' <summary>
    ''' Holds the maximum stored lengths of the columns. Its constructor is Friend, so code outside
    ''' the assembly reaches it only through MaximalniDelka.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property IDkObsazenostPoradniku() As Integer
            Get
                Return 1
            End Get
        End Property
    End Class

End Class
Public Class colPoradnikyVolnaLuzka
    Inherits TableBasedCollection(Of clsPoradnikyVolneLuzko, Integer)

    Friend Sub New(ByVal Where As String)
        MyBase.New(Where)
    End Sub

    ''' <summary>
    ''' Builds a new collection whose WHERE clause selects the given queue's rows, with the ID
    ''' passed through clsSQLDatabase.NotNull. Poradnik must not be Nothing, since its ID is read.
    ''' </summary>
    Public Shared Function NactiVolnaLuzka(ByVal Poradnik As clsPoradnik) As colPoradnikyVolnaLuzka
        Return New colPoradnikyVolnaLuzka("IDPoradniky=" & clsSQLDatabase.NotNull(Poradnik.ID))
    End Function

    ''' <summary>
    ''' Unlike NactiVolnaLuzka, this returns a view that carries totals and change notifications
    ''' rather than a separate table collection.
    ''' </summary>
    Public Shared Function DejVolnaLuzka(ByVal Poradnik As clsPoradnik) As vcolPoradnikyVolnaLuzka
        Return New vcolPoradnikyVolnaLuzka(Poradnik)
    End Function

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class
Partial Public Class vcolPoradnikyVolnaLuzka
    Inherits ViewBasedCollection(Of clsPoradnikyVolneLuzko, Integer)
    ''' <summary>
    ''' The queue this view was built for; rows reported by ItemChanged are compared against it by
    ''' reference.
    ''' </summary>
    Private ReadOnly mPoradnik As clsPoradnik

    ''' <summary>
    ''' The queue's free-bed rows; the totals are raised again when a row of this queue changes.
    ''' </summary>
    Friend Sub New(ByVal Poradnik As clsPoradnik)
        ' The view filter uses NotNullFiltr, whereas the table query in NactiVolnaLuzka uses
        ' NotNull.
        MyBase.New("IDPoradniky=" & clsSQLDatabase.NotNullFiltr(Poradnik.ID), "ID")
        mPoradnik = Poradnik
        ' Additions to and removals from the view lead directly to ObnovPropertky. Edits to rows
        ' reach it only through the queue check in kolekce_ItemChanged.
        AddHandler CollectionChanged, AddressOf vcolPoradnikyVolnaLuzka_CollectionChanged
        ' ItemChanged is subscribed on the collection type, so this handler sees changes to the
        ' rows of every queue and has to filter them itself.
        AddHandler colPoradnikyVolnaLuzka.ItemChanged, AddressOf kolekce_ItemChanged
    End Sub

    Private Sub vcolPoradnikyVolnaLuzka_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ObnovPropertky()
    End Sub

    ''' <summary>
    ''' Totals are recomputed from the current rows on each read and are 0 for an empty view. For
    ''' example, with rows Muzi 2 free, Zeny 1, Par 3 and Nelze 4, the free totals are 2 for men, 1
    ''' for women, 3 other and 6 overall, because the Nelze row is left out.
    ''' </summary>
    Public ReadOnly Property VolnychLuzekProMuze() As Integer
        Get
            Return Aggregate Luzko In Me Where Luzko.IDkObsazenostPoradniku = ObsazenostPoradniku.Muzi Into Sum(Luzko.VolnychLuzek)
        End Get
    End Property
    Public ReadOnly Property VolnychLuzekProZeny() As Integer
        Get
            Return Aggregate Luzko In Me Where Luzko.IDkObsazenostPoradniku = ObsazenostPoradniku.Zeny Into Sum(Luzko.VolnychLuzek)
        End Get
    End Property
    Public ReadOnly Property VolnychLuzekOstatni() As Integer
        Get
            ' Prazdny and Par rows are counted together here; Or evaluates both comparisons, which
            ' gives the same result as OrElse.
            Return Aggregate Luzko In Me Where Luzko.IDkObsazenostPoradniku = ObsazenostPoradniku.Prazdny Or Luzko.IDkObsazenostPoradniku = ObsazenostPoradniku.Par Into Sum(Luzko.VolnychLuzek)
        End Get
    End Property

    Public ReadOnly Property VolnychLuzekCelkem() As Integer
        Get
            ' Counts every status except Nelze, so it equals the sum of the three totals above
            ' only when no other status value occurs.
            Return Aggregate Luzko In Me Where Luzko.IDkObsazenostPoradniku <> ObsazenostPoradniku.Nelze Into Sum(Luzko.VolnychLuzek)
        End Get
    End Property
    Public ReadOnly Property CelkemLuzek() As Integer
        Get
            ' Sums the Luzek bed counts rather than the free ones, again leaving out Nelze rows.
            Return Aggregate Luzko In Me Where Luzko.IDkObsazenostPoradniku <> ObsazenostPoradniku.Nelze Into Sum(Luzko.Luzek)
        End Get
    End Property

    Public ReadOnly Property CelkemLuzekMuzi() As Integer
        Get
            Return Aggregate Luzko In Me Where Luzko.IDkObsazenostPoradniku = ObsazenostPoradniku.Muzi Into Sum(Luzko.Luzek)
        End Get
    End Property

    Public ReadOnly Property CelkemLuzekZeny() As Integer
        Get
            Return Aggregate Luzko In Me Where Luzko.IDkObsazenostPoradniku = ObsazenostPoradniku.Zeny Into Sum(Luzko.Luzek)
        End Get
    End Property

    Private Sub kolekce_ItemChanged(ByVal sender As Object, ByVal e As common.TableBasedCollectionItemChangedEventArgs)

        ' The sender is the changed row itself; DirectCast throws if anything else raises the
        ' event.
        Dim Kolekce As clsPoradnikyVolneLuzko = DirectCast(sender, clsPoradnikyVolneLuzko)
        ' Only a change to a row of this view's queue refreshes the totals. Is compares object
        ' references, so the row's Poradnik must be the same instance as mPoradnik.
        If Kolekce.Poradnik Is mPoradnik Then
            ObnovPropertky()
        End If
    End Sub

    ''' <summary>
    ''' Raises PropertyChanged by name for each of the seven totals. The strings must match the
    ''' property names, and any new total needs a line here to be refreshed.
    ''' </summary>
    Private Sub ObnovPropertky()
        OnPropertyChanged("VolnychLuzekProMuze")
        OnPropertyChanged("VolnychLuzekProZeny")
        OnPropertyChanged("VolnychLuzekOstatni")
        OnPropertyChanged("VolnychLuzekCelkem")
        OnPropertyChanged("CelkemLuzek")
        OnPropertyChanged("CelkemLuzekMuzi")
        OnPropertyChanged("CelkemLuzekZeny")
    End Sub

End Class
