' Wraps one row of the UcetVypisy table as an object whose properties read and write that row.
' colUcetVypisy holds the shared table of loaded rows, and vcolUcetVypisy gives a per-account view
' of it sorted newest first. Creating, deleting and changing dependent records is handed to
' SystemDB. Afterwards the object drops its cached colUcetPohyby list and raises property-change
' notices, so derived counts are re-read. The list in mPohyby is filled lazily on the first read
' of UcetPohyby, so reading either count loads it if it is not cached yet.
Imports cz.solrovan.common


Public Class clsUcetVypis
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Cached result of colUcetPohyby.DejPohyby for this row; Nothing means it is not loaded yet or
    ''' was invalidated by ZnovuNactiUcetPohyby.
    ''' </summary>
    Private mPohyby As colUcetPohyby = Nothing
    ''' <summary>
    ''' Runs at the end of GetLoadParams and replaces its TOP 0 initial query, so the first load
    ''' fetches at most 10 rows dated within the last 366 days, newest first.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadInAdvance
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 10 * FROM UcetVypisy WHERE DatumVypisu>DATEADD(d,-366,GetDate()) ORDER BY DatumVypisu DESC"
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM UcetVypisy WHERE 1=1"
    End Sub
    Public ReadOnly Property UcetPohyby() As colUcetPohyby
        Get
            If mPohyby Is Nothing Then
                ' The first read loads the list and announces both counts, because they are
                ' computed from this list and may now differ from what listeners last saw.
                mPohyby = colUcetPohyby.DejPohyby(Me)
                OnPropertyChanged("PocetCR")
                OnPropertyChanged("PocetDT")
            End If
            Return mPohyby
        End Get
    End Property
    Friend Sub ZnovuNactiUcetPohyby()
        ' Clearing the cache and raising UcetPohyby makes the next read reload from the database
        ' instead of returning the stale list.
        mPohyby = Nothing
        OnPropertyChanged("UcetPohyby")
    End Sub
    Public Sub SmazPolozkyPrikazu(IDs As String)
        ' The database delete comes first, then the cached list is dropped, and then
        ' ZmenaPolozekPrikazu raises the count notices; if the cache were cleared after the
        ' notices, listeners would recount from the old list.
        SystemDB.SmazPolozkyPrikazu(Me, IDs)
        ZnovuNactiUcetPohyby()
        ZmenaPolozekPrikazu()
    End Sub
    Public ReadOnly Property Nazev As String
        Get
            ' The number and a space appear only when a number is present, followed by the date as
            ' day.month.year; e.g. number "12" gives "12 " plus the formatted date, and an empty
            ' number gives the date alone.
            Return IIf(String.IsNullOrEmpty(CisloVypisu), "", CisloVypisu & " ") & DatumVypisu.ToString("dd.MM.yyyy")
        End Get
    End Property

    
    Public ReadOnly Property PocetCR As Integer
        Get
            ' Enumerates the whole list on each read and loads it first if the cache is empty;
            ' PocetDT does the same for the Dt type.
            Return UcetPohyby.Where(Function(o) o.IDkTypyPohybu = TypyPohybu.Cr).Count
        End Get
    End Property
    Public ReadOnly Property PocetDT As Integer
        Get
            Return UcetPohyby.Where(Function(o) o.IDkTypyPohybu = TypyPohybu.Dt).Count
        End Get
    End Property
    Public Shared Function UlozitNovyVypis(Vypis As clsUcetVypis, Prikaz As clsUcetVypis, Parametry As List(Of clsSQLDatabase.DbTableType)) As clsUcetVypis
        ' Feeds the values of an unsaved object into SystemDB.UlozVypis and returns the object it
        ' creates; the second overload does the same but passes an empty CisloVypisu.
        Return SystemDB.UlozVypis(Vypis.UcetProvozovatele, Vypis.IDkTypyVypisu, Vypis.CisloVypisu, Vypis.Soubor, Vypis.StZustatek, Vypis.DatumStZustatku, Vypis.NovyZustatek, Vypis.DatumVypisu, Prikaz, Parametry)
    End Function
    Public Shared Function UlozitNovyVypis(UcetProvozovatele As clsUcetProvozovatele, TypVypisu As TypyVypisu, Soubor As String, StaryZustatek As Decimal, DatumStarehoZustatku As Date, NovyZustatek As Decimal, DatumVypisu As Date, Prikaz As clsUcetVypis, Parametry As List(Of clsSQLDatabase.DbTableType)) As clsUcetVypis
        Return SystemDB.UlozVypis(UcetProvozovatele, TypVypisu, "", Soubor, StaryZustatek, DatumStarehoZustatku, NovyZustatek, DatumVypisu, Prikaz, Parametry)
    End Function
    Friend Sub ZmenaPolozekPrikazu()
        ' A new object has no stored row yet, so neither SystemDB nor the count notices are
        ' triggered for it.
        If Not IsNew Then
            SystemDB.ZmenaPolozekPrikazu(Me)
            OnPropertyChanged("PocetCR")
            OnPropertyChanged("PocetDT")
        End If
    End Sub
    Public Sub UlozitSouborDoVypisu(Soubor As String)
        UlozitSouborDoVypisu(Soubor, False)
    End Sub
    Public Sub UlozitSouborDoVypisu(Soubor As String, PrepsatKdyzExistuje As Boolean)
        ' Soubor is read-only, so this is how it gets set. An unsaved object only writes the
        ' column in its own row, while a stored one hands the file to SystemDB together with the
        ' overwrite flag, which the one-argument overload passes as False.
        If IsNew Then
            mRow.Item("Soubor") = Soubor
        Else
            SystemDB.VlozitSouborDoVypisu(Me, Soubor, PrepsatKdyzExistuje)
        End If
    End Sub
    Public Shared Function UlozNovyPrikaz(UcetProvozovatele As clsUcetProvozovatele, DoData As Date, TerminSplatnosti As Date, CR As Boolean, DT As Boolean, PouzePripravenePolozky As Boolean) As clsUcetVypis
        Return SystemDB.UlozPrikaz(UcetProvozovatele, DoData, TerminSplatnosti, CR, DT, PouzePripravenePolozky)
    End Function
    Public Function SmazMe() As Boolean
        ' The row is removed from the shared table only after SystemDB reports success; a failed
        ' delete leaves the cached data in place and returns False.
        If SystemDB.SmazPrikaz(Me) Then
            colUcetVypisy.RemoveFromShared(Me)
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' One shared instance of the column length limits, returned by MaximalniDelka for every
    ''' object.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim MyLoadParams As New DataRowBasedObject.LoadParams
        MyLoadParams.LoadCommandForAllMembers = "SELECT * FROM UcetVypisy WHERE 1=1"
        MyLoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM UcetVypisy"
        MyLoadParams.PrimaryKeyNameForQuery = "ID"
        MyLoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadInAdvance
        MyLoadParams.ConnectionName = "System"
        MyLoadParams.TableName = "UcetVypisy"
        MyLoadParams.HasValue = True
        MyLoadParams.HasColumnZmenil = True
        MyLoadParams.HasColumnZmeneno = True
        MyLoadParams.CollectionName = "colUcetVypisy"
        ' Must run after the defaults are set, because this class's override replaces the initial
        ' query set just above.
        UpravLoadParams(MyLoadParams)
        Return MyLoadParams
    End Function
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub
    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property
    Public Property CisloVypisu() As String
        Get
            Return mRow.Item("CisloVypisu")
        End Get
        Set(ByVal Value As String)
            If Not MenimHodnotuPropertky("CisloVypisu", Value) Then Exit Property
            ' Keeps the first 4 characters to match DelkyRetezcu.CisloVypisu, e.g. "12345" is
            ' stored as "1234"; an assignment that MenimHodnotuPropertky rejects is skipped
            ' entirely.
            If Value IsNot Nothing Then Value = Microsoft.VisualBasic.Left(Value, 4)
            mRow.Item("CisloVypisu") = Value
        End Set
    End Property
    Public Property DatumStZustatku() As Date
        Get
            Return mRow.Item("DatumStZustatku")
        End Get
        Set(ByVal Value As Date)
            If Not MenimHodnotuPropertky("DatumStZustatku", Value) Then Exit Property
            mRow.Item("DatumStZustatku") = Value
        End Set
    End Property
    Public Property DatumVypisu() As Date
        Get
            Return mRow.Item("DatumVypisu")
        End Get
        Set(ByVal Value As Date)
            If Not MenimHodnotuPropertky("DatumVypisu", Value) Then Exit Property
            mRow.Item("DatumVypisu") = Value
        End Set
    End Property
    Public ReadOnly Property FileHash() As Byte()
        Get
            Return Me("FileHash")
        End Get
    End Property
    Public ReadOnly Property ID() As Integer
        Get
            Return Me("ID")
        End Get
    End Property
    Public ReadOnly Property kTypyVypisu() As System.Collections.ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypyVypisu))
        Get
            Return colTypyVypisu.DejKolekci
        End Get
    End Property
    Public ReadOnly Property TypyVypisuPopis() As String
        Get
            ' SingleOrDefault returns Nothing when no descriptor has this ID, which gives an empty
            ' text, and it throws if two descriptors share the ID.
            Dim Popis = kTypyVypisu.SingleOrDefault(Function(o) o.ID = IDkTypyVypisu)
            If Popis IsNot Nothing Then Return Popis.Popis
            Return ""
        End Get
    End Property
    Public Property IDkTypyVypisu() As TypyVypisu
        Get
            ' The column holds one character that maps to the enum through its character code: Chr
            ' writes an enum value of 80 as "P" and Asc reads it back as 80, which is why the
            ' length limit is 1.
            Return Asc(Me("IDkTypyVypisu"))
        End Get
        Set(ByVal Value As TypyVypisu)
            Me("IDkTypyVypisu") = Chr(Value)
        End Set
    End Property
    <PopisParametru(3782)>
    Public Property UcetVypisInkaso() As clsUcetVypis
        Get
            ' The setter writes DBNull to clear the link and the target's ID otherwise; the getter
            ' resolves the ID through colUcetVypisy.GetItem.
            If Me("IDUcetVypisyInkaso") Is Nothing Then Return Nothing
            Return colUcetVypisy.GetItem(CInt(Me("IDUcetVypisyInkaso")))
        End Get
        Set(ByVal Value As clsUcetVypis)
            If Value Is Nothing Then
                Me("IDUcetVypisyInkaso") = DBNull.Value
            Else
                Me("IDUcetVypisyInkaso") = Value.ID
            End If
        End Set
    End Property
    Public Property UcetProvozovatele() As clsUcetProvozovatele
        Get
            If Me("IDUctyProvozovatele") Is Nothing Then Return Nothing
            ' colUctyProvozovatele is keyed by Short values, hence CShort.
            Return colUctyProvozovatele.GetItem(CShort(Me("IDUctyProvozovatele")))
        End Get
        Set(ByVal Value As clsUcetProvozovatele)
            If Value Is Nothing Then
                Me("IDUctyProvozovatele") = DBNull.Value
            Else
                Me("IDUctyProvozovatele") = Value.ID
            End If
        End Set
    End Property
    Public Property NovyZustatek() As Decimal
        Get
            Return mRow.Item("NovyZustatek")
        End Get
        Set(ByVal Value As Decimal)
            If Not MenimHodnotuPropertky("NovyZustatek", Value) Then Exit Property
            mRow.Item("NovyZustatek") = Value
        End Set
    End Property
    Public ReadOnly Property Soubor() As String
        Get
            Return Me("Soubor")
        End Get
    End Property
    Public Property StZustatek() As Decimal
        Get
            Return mRow.Item("StZustatek")
        End Get
        Set(ByVal Value As Decimal)
            If Not MenimHodnotuPropertky("StZustatek", Value) Then Exit Property
            mRow.Item("StZustatek") = Value
        End Set
    End Property
    Public Property SumaCR() As Decimal
        Get
            Return mRow.Item("SumaCR")
        End Get
        Set(ByVal Value As Decimal)
            If Not MenimHodnotuPropertky("SumaCR", Value) Then Exit Property
            mRow.Item("SumaCR") = Value
        End Set
    End Property
    Public Property SumaDT() As Decimal
        Get
            Return mRow.Item("SumaDT")
        End Get
        Set(ByVal Value As Decimal)
            If Not MenimHodnotuPropertky("SumaDT", Value) Then Exit Property
            mRow.Item("SumaDT") = Value
        End Set
    End Property
    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property
    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            Return colUzivatele.GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        ' Tells which property names to announce when a column changes. IDkTypyVypisu also
        ' announces TypyVypisuPopis because that text is derived from it, and foreign-key columns
        ' announce the object properties built from them.
        Select Case ColumnName
            Case "IDkTypyVypisu" : Return {"IDkTypyVypisu", "TypyVypisuPopis"}
            Case "IDUcetVypisyInkaso" : Return {"UcetVypisInkaso"}
            Case "IDUctyProvozovatele" : Return {"UcetProvozovatele"}
            Case Else : Return {ColumnName}
        End Select
    End Function

    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property CisloVypisu As Integer
            Get
                Return 4
            End Get
        End Property
        Public ReadOnly Property IDkTypyVypisu As Integer
            Get
                Return 1
            End Get
        End Property
    End Class
End Class
Public Class colUcetVypisy
    Inherits TableBasedCollection(Of clsUcetVypis, Integer)
    Friend Shared Sub RemoveFromShared(UcetVypis As clsUcetVypis)
        ' Looks the row up by primary key and does nothing when it is not in the shared table.
        Dim Row = SharedDataTable.Rows.Find(UcetVypis.ID)
        If Row IsNot Nothing Then SharedDataTable.Rows.Remove(Row)
    End Sub


    Public Shared Function DejPrikazyBezNavratky(UcetProvozovatele As clsUcetProvozovatele) As colUcetVypisy
        Dim DB = clsSQLDatabase.GetDatabase("System")
        ' Selects rows of this account whose type character is "P" and whose ID is not referenced
        ' by any row's IDUcetVypisyInkaso.
        Dim Vypisy = New colUcetVypisy(DB.SQL("SELECT * FROM UcetVypisy WHERE IDUctyProvozovatele=" & clsSQLDatabase.NotNull(UcetProvozovatele.ID) & _
                                            " AND IDkTypyVypisu=" & clsSQLDatabase.NotNull("P"c) & _
                                            "AND  ID NOT IN(SELECT IDUcetVypisyInkaso FROM UcetVypisy WHERE IDUcetVypisyInkaso IS NOT NULL)"))
        Return Vypisy
    End Function

    ''' <summary>Určí všechny výpisy k daného účtu, které se vyskytují v databázi. </summary>
    ''' <returns>Kolekci výpisů seřazenou sestupně podle data. </returns>
    ''' <remarks>Pokud konkrétní výpis není v databázi, ale v jiných použit, bere se v úvahu pouze existence v DB. </remarks>
    Public Shared Function DejVypisy(UcetProvozovatele As clsUcetProvozovatele) As vcolUcetVypisy
        Return New vcolUcetVypisy(UcetProvozovatele)
    End Function
    Public Shared Function DejCisloDalsihoPrikazu() As Integer
        Return SystemDB.DejCisloDalsihoPrikazu
    End Function

    Public Shared Sub NactiStarsiVypisy(UcetProvozovatele As clsUcetProvozovatele, OdData As Date, Pocet As String)
        Dim DB = clsSQLDatabase.GetDatabase("System")
        Dim PocetRadku As Integer
        ' Text that cannot be parsed becomes 0, which makes the query TOP 0 and loads nothing.
        ' E.g. "20" loads up to 20 rows dated on or before OdData, newest first, and merges them
        ' into the shared table.
        If Not Integer.TryParse(Pocet, PocetRadku) Then PocetRadku = 0
        Dim Tab = DB.SQL("SELECT TOP " & PocetRadku.ToString & " * FROM UcetVypisy WHERE DatumVypisu<=" & clsSQLDatabase.NotNull(OdData) & _
                                " AND IDUctyProvozovatele=" & clsSQLDatabase.NotNull(UcetProvozovatele.ID) & _
                                " ORDER BY DatumVypisu DESC")
        UpdateSharedTable(Tab)
    End Sub

    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class

Public Class vcolUcetVypisy
    Inherits ViewBasedCollection(Of clsUcetVypis, Integer)
    Friend Sub New(UcetProvozovatele As clsUcetProvozovatele)
        ' Filters the shared rows by account ID and sorts them by date, newest first.
        MyBase.New("IDUctyProvozovatele=" & clsSQLDatabase.NotNull(UcetProvozovatele.ID), "DatumVypisu DESC")
    End Sub

End Class
