' Maps rows of the CenySluzeb table to clsCenaSluzby objects, each a price of one accommodation
' service type for one person type from its Zacatek on. Loading mirrors the room prices:
' GetLoadParams sets defaults and UpravLoadParams then has the shared table filled in advance with
' all rows whose Zruseno is null. colCenySluzeb answers the current-price lookup from that shared
' table and hands bulk saves, copies and history removal to HotelDB, while vcolCenySluzeb gives
' filtered views of one service type and person type.
Imports cz.solrovan.common
Imports cz.solrovan.sys

''' <summary>
''' Třída cen služeb
''' </summary>
Public Class clsCenaSluzby
    Inherits DataRowBasedObject


    ''' <summary>
    ''' Called at the end of GetLoadParams, so this load type and the initial query over
    ''' non-cancelled rows override the LargeOnDemandUpdateIfPossible and TOP 0 defaults.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadInAdvance
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM CenySluzeb WHERE Zruseno IS NULL"
    End Sub

    Protected Overrides Function GetLoadParams() As LoadParams
        ' Defaults for table CenySluzeb on connection Hotel keyed by ID; UpravLoadParams must stay
        ' last or its settings would be overwritten.
        Dim Params As LoadParams = Nothing
        Params.LoadCommandForAllMembers = "SELECT * FROM CenySluzeb WHERE 1=1"
        Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM CenySluzeb"
        Params.PrimaryKeyNameForQuery = "ID"
        Params.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        Params.ConnectionName = "Hotel"
        Params.TableName = "CenySluzeb"
        Params.HasValue = True
        Params.HasColumnZmenil = True
        Params.HasColumnZmeneno = True
        Params.CollectionName = "colCenySluzeb"
        UpravLoadParams(Params)
        Return Params
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public Property Cena As Decimal
        Get
            Return CDec(Me("Cena"))
        End Get
        Set(value As Decimal)
            ' The price is stored only when MenimHodnotuPropertky returns True for the column and
            ' the new value.
            If MenimHodnotuPropertky("Cena", value) Then Me("Cena") = value
        End Set
    End Property

    Public ReadOnly Property ID As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public Property TypOsoby As clsTypOsoby
        Get
            ' A null column gives Nothing; otherwise the person type is fetched by its Short key,
            ' and assigning Nothing writes DBNull.
            If Me("IDTypyOsob") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsTypOsoby, Short).GetItem(CShort(Me("IDTypyOsob")))
        End Get
        Set(value As clsTypOsoby)
            If value Is Nothing Then
                Me("IDTypyOsob") = DBNull.Value
            Else
                Me("IDTypyOsob") = value.ID
            End If
        End Set
    End Property

    Public Property TypUbytovaciSluzby As clsTypUbytovaciSluzby
        Get
            ' Same pattern for the service type: Short-key lookup on read, DBNull for Nothing on
            ' write.
            If Me("IDTypyUbytovacichSluzeb") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsTypUbytovaciSluzby, Short).GetItem(CShort(Me("IDTypyUbytovacichSluzeb")))
        End Get
        Set(value As clsTypUbytovaciSluzby)
            If value Is Nothing Then
                Me("IDTypyUbytovacichSluzeb") = DBNull.Value
            Else
                Me("IDTypyUbytovacichSluzeb") = value.ID
            End If
        End Set
    End Property

    Public Property UzivatelZadal As clsUzivatel
        Get
            If Me("IDUzivateleZadal") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZadal")))
        End Get
        Set(value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZadal") = DBNull.Value
            Else
                Me("IDUzivateleZadal") = value.ID
            End If
        End Set
    End Property

    Public Property UzivatelZrusil As clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZrusil")))
        End Get
        Set(value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public Property Zacatek As Date
        Get
            Return CDate(Me("Zacatek"))
        End Get
        Set(value As Date)
            ' Zacatek decides which price DejCenuSluzby picks, since only rows starting on or
            ' before the asked date qualify.
            If MenimHodnotuPropertky("Zacatek", value) Then Me("Zacatek") = value
        End Set
    End Property

    Public Property Zadano As Date
        Get
            Return CDate(Me("Zadano"))
        End Get
        Set(value As Date)
            If MenimHodnotuPropertky("Zadano", value) Then Me("Zadano") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Public Property Zruseno As Date?
        Get
            ' Null while in force; a value removes the row from the initial load, DejCenuSluzby
            ' and the vcolCenySluzeb filters.
            Return CType(Me("Zruseno"), Date?)
        End Get
        Set(value As Date?)
            If MenimHodnotuPropertky("Zruseno", value) Then Me("Zruseno") = value
        End Set
    End Property

    ''' <summary>
    ''' Foreign-key columns map to the property names exposing them, e.g. IDTypyUbytovacichSluzeb
    ''' gives {"TypUbytovaciSluzby"}; every other column maps to itself.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDTypyOsob"
                Return New String() {"TypOsoby"}
            Case "IDTypyUbytovacichSluzeb"
                Return New String() {"TypUbytovaciSluzby"}
            Case "IDUzivateleZadal"
                Return New String() {"UzivatelZadal"}
            Case "IDUzivateleZrusil"
                Return New String() {"UzivatelZrusil"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

End Class

''' <summary>
''' Kolekce cen služeb
''' </summary>
Public Class colCenySluzeb
    Inherits TableBasedCollection(Of clsCenaSluzby, Int32)

    Friend Sub New(Where As String)
        ' Passes a filter string to the base collection; being Friend, only code in this assembly
        ' can build a filtered collection this way.
        MyBase.New(Where)
    End Sub

    ''' <summary>
    ''' Vrátí platnou cenu služby podle typu osoby a datumu, případně vrátí hodnotu Nothing
    ''' </summary>
    Public Shared Function DejCenuSluzby(TypSluzby As clsTypUbytovaciSluzby, TypOsoby As clsTypOsoby, Datum As Date) As clsCenaSluzby
        ' Selects non-cancelled rows of the service type and person type started on or before
        ' Datum, newest start first, so the first row is the price in force; with starts on day 3
        ' and day 8 and Datum on day 8, the day-8 row wins because the comparison includes
        ' equality.
        Dim Rows As DataRow() = SharedDataTable.Select("IDTypyUbytovacichSluzeb=" & clsSQLDatabase.NotNullFiltr(TypSluzby.ID) &
                         " AND IDTypyOsob=" & clsSQLDatabase.NotNullFiltr(TypOsoby.ID) &
                         " AND Zacatek<=" & clsSQLDatabase.NotNullFiltr(Datum) &
                         " AND Zruseno IS NULL", "Zacatek DESC")
        ' Nothing is returned when no price for the pair had started by Datum; both arguments must
        ' be non-null because their ID is read.
        If Rows.Length = 0 Then Return Nothing
        Return GetItem(Rows(0)("ID"))
    End Function

    Public Shared Sub HromadneUlozeni(NaplneniTabulkyZmeny As String, Datum As Date)
        ' Hands the change-table fill text and date to the service-specific HotelDB save, not the
        ' room one.
        HotelDB.HromadneUlozeniZmenCenikuSluzeb(NaplneniTabulkyZmeny, Datum)
    End Sub

    Public Shared Function DejCenuSluzbyHistorie(IDTypyUbytovacichSluzeb As Int32, IDTypyOsob As Int32) As vcolCenySluzeb
        ' Every non-cancelled price of the pair, superseded ones included, ordered oldest start
        ' first, unlike the room history.
        Return New vcolCenySluzeb(IDTypyUbytovacichSluzeb, IDTypyOsob)
    End Function

    Public Shared Sub OdstranZHistorie(CenaSluzby As clsCenaSluzby)
        ' Shares the HotelDB method name with room prices; only the clsCenaSluzby argument type
        ' differs.
        HotelDB.OdstranZHistorie(CenaSluzby)
    End Sub

    Public Shared Function DejPrazdnyPohledCenySluzby() As vcolCenySluzeb
        ' The returned view filters on 0=1 and so holds no rows.
        Return New vcolCenySluzeb
    End Function

    Public Shared Sub ZkopirovatZRadku(Odkud As clsTypUbytovaciSluzby, Kam As clsTypUbytovaciSluzby)
        ' Same HotelDB method name as the room-price copy; here the rows are service types rather
        ' than price groups.
        HotelDB.ZkopirovatZRadku(Odkud, Kam)
    End Sub

    Public Shared Sub ZkopirovatZeSloupce(Odkud As clsTypOsoby, Kam As clsTypOsoby)
        ' Goes through ZkopirovatZeSloupceCenSluzeb, while room prices use ZkopirovatZeSloupceCenPokoju with the
        ' same argument types.
        HotelDB.ZkopirovatZeSloupceCenSluzeb(Odkud, Kam)
    End Sub


    Public Sub New(ByVal DT As DataTable)
        ' Wraps an existing table through the base collection's DataTable constructor.
        MyBase.New(DT)
    End Sub
End Class

''' <summary>
''' Kolekce cen služeb pro jeden typ služby a jeden typ osoby (pohled)
''' </summary>
Public Class vcolCenySluzeb
    Inherits ViewBasedCollection(Of clsCenaSluzby, Integer)

    Public Sub New(IDTypyUbytovacichSluzeb As Int32, IDTypyOsob As Int32)
        ' The integer IDs go into the filter as plain numbers, and the view is sorted by ascending
        ' Zacatek.
        MyBase.New("IDTypyUbytovacichSluzeb=" & IDTypyUbytovacichSluzeb & " AND IDTypyOsob=" & IDTypyOsob & " AND Zruseno IS NULL", "Zacatek")
    End Sub

    Friend Sub New()
        ' A filter that is never true yields an empty view, reached from outside the assembly
        ' through DejPrazdnyPohledCenySluzby.
        MyBase.New("0=1", "Zacatek")
    End Sub
End Class
