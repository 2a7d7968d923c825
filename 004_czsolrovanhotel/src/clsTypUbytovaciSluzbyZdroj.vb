' Wraps rows of TypyUbytovacichSluzebZdroje, each giving a Zdroj string for one pair of service
' type and person type from Zacatek onward, and provides lookups over them.
' clsTypUbytovaciSluzbyZdroj reads and writes columns by name through the base indexer, and its
' setters pass values through MenimHodnotuPropertky before storing them.
' colTypyUbytovacichSluzebZdroje finds the entry in effect on a date by filtering the shared
' DataTable, which the initial load fills with non-cancelled rows. It hands bulk saving, history
' removal and copying to HotelDB. vcolTypyUbytovacichSluzebZdroje provides views sorted by Zacatek
' that hold the history of one pair.
Option Strict On

Public Class clsTypUbytovaciSluzbyZdroj
    Inherits cz.solrovan.common.DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
        ' Runs last in GetLoadParams and wins. Load type 1 becomes LargeOnDemandUpdateIfPossible, and the initial load fetches
        ' every non-cancelled row instead of none. DejZdrojSluzby searches that shared table, so
        ' it only sees rows loaded into it.
        LoadParams.SharedCollectionLoadType = cz.solrovan.common.DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM TypyUbytovacichSluzebZdroje WHERE Zruseno IS NULL"
    End Sub

    ''' <summary>
    ''' One shared instance serves every row; MaximalniDelka returns it.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        Dim Params As New cz.solrovan.common.DataRowBasedObject.LoadParams
        ' The WHERE 1=1 tail lets the base class append further conditions with AND.
        Params.LoadCommandForAllMembers = "SELECT * FROM TypyUbytovacichSluzebZdroje WHERE 1=1"
        Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM TypyUbytovacichSluzebZdroje"
        Params.PrimaryKeyNameForQuery = "ID"
        Params.SharedCollectionLoadType = cz.solrovan.common.DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadWhenNeeded
        Params.ConnectionName = "Hotel"
        Params.TableName = "TypyUbytovacichSluzebZdroje"
        Params.HasValue = True
        Params.HasColumnZmenil = True
        Params.HasColumnZmeneno = True
        Params.CollectionName = "colTypyUbytovacichSluzebZdroje"
        UpravLoadParams(Params)
        Return Params
    End Function

    <System.Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID As Short
        Get
            Return CShort(Me("ID"))
        End Get
    End Property

    Public Property TypOsoby As clsTypOsoby
        Get
            ' Resolves the person type from the Short ID when the indexer yields something other
            ' than Nothing. The setter stores DBNull.Value for Nothing and the object's ID
            ' otherwise. The next three properties use the same pattern for their own columns.
            If Me("IDTypyOsob") Is Nothing Then
                Return Nothing
            Else
                Return cz.solrovan.common.TableBasedCollection(Of clsTypOsoby, Short).GetItem(CShort(Me("IDTypyOsob")))
            End If
        End Get
        Set(ByVal value As clsTypOsoby)
            If value Is Nothing Then
                Me("IDTypyOsob") = DBNull.Value
            Else
                Me("IDTypyOsob") = value.ID
            End If
        End Set
    End Property

    Public Property TypUbytovaciSluzby As clsTypUbytovaciSluzby
        Get
            If Me("IDTypyUbytovacichSluzeb") Is Nothing Then
                Return Nothing
            Else
                Return cz.solrovan.common.TableBasedCollection(Of clsTypUbytovaciSluzby, Short).GetItem(CShort(Me("IDTypyUbytovacichSluzeb")))
            End If
        End Get
        Set(ByVal value As clsTypUbytovaciSluzby)
            If value Is Nothing Then
                Me("IDTypyUbytovacichSluzeb") = DBNull.Value
            Else
                Me("IDTypyUbytovacichSluzeb") = value.ID
            End If
        End Set
    End Property

    Public Property UzivatelZadal As cz.solrovan.sys.clsUzivatel
        Get
            If Me("IDUzivateleZadal") Is Nothing Then
                Return Nothing
            Else
                Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZadal")))
            End If
        End Get
        Set(ByVal value As cz.solrovan.sys.clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZadal") = DBNull.Value
            Else
                Me("IDUzivateleZadal") = value.ID
            End If
        End Set
    End Property

    Public Property UzivatelZrusil As cz.solrovan.sys.clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            Else
                Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZrusil")))
            End If
        End Get
        Set(ByVal value As cz.solrovan.sys.clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    ''' <summary>
    ''' Here Zacatek is nullable. DejZdrojSluzby compares this column with its Datum argument to
    ''' find the entry in effect.
    ''' </summary>
    Public Property Zacatek As Date?
        Get
            Return CType(Me("Zacatek"), Date?)
        End Get
        Set(ByVal value As Date?)
            Dim Hodnota As Object = value
            ' The value read back from Hodnota after MenimHodnotuPropertky is what gets stored,
            ' and only when the call returns True. Zadano and Zruseno use the same steps.
            Dim Menim As Boolean = MenimHodnotuPropertky("Zacatek", Hodnota)
            value = CType(Hodnota, Date?)
            If Menim Then Me("Zacatek") = value
        End Set
    End Property

    Public Property Zadano As Date?
        Get
            Return CType(Me("Zadano"), Date?)
        End Get
        Set(ByVal value As Date?)
            Dim Hodnota As Object = value
            Dim Menim As Boolean = MenimHodnotuPropertky("Zadano", Hodnota)
            value = CType(Hodnota, Date?)
            If Menim Then Me("Zadano") = value
        End Set
    End Property

    Public Property Zdroj As String
        Get
            Return CStr(Me("Zdroj"))
        End Get
        Set(ByVal value As String)
            Dim Hodnota As Object = value
            Dim Menim As Boolean = MenimHodnotuPropertky("Zdroj", Hodnota)
            value = CStr(Hodnota)
            If Menim Then
                ' Truncation happens after MenimHodnotuPropertky, on whatever value that call
                ' left. A 20-character string is stored as its first 16 characters, matching
                ' DelkyRetezcu.Zdroj, while Nothing is stored unchanged because Left is skipped.
                If value IsNot Nothing Then value = Left(value, 16)
                Me("Zdroj") = value
            End If
        End Set
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <cz.solrovan.common.PopisParametru(102)>
    Public ReadOnly Property Zmenil As cz.solrovan.sys.clsUzivatel
        Get
            ' There is no Nothing check here: the Zmenil column goes straight into CShort and
            ' GetItem.
            Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Public Property Zruseno As Date?
        Get
            Return CType(Me("Zruseno"), Date?)
        End Get
        Set(ByVal value As Date?)
            Dim Hodnota As Object = value
            Dim Menim As Boolean = MenimHodnotuPropertky("Zruseno", Hodnota)
            value = CType(Hodnota, Date?)
            If Menim Then Me("Zruseno") = value
        End Set
    End Property

    ''' <summary>
    ''' Maps each ID column to the object property that reads it, and every other column to itself.
    ''' No property here is computed from more than one column.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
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

    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property Zdroj As Integer
            Get
                ' The same 16 appears as the Left length in the Zdroj setter, so change the two
                ' together.
                Return 16
            End Get
        End Property
    End Class
End Class


Public Class colTypyUbytovacichSluzebZdroje
    Inherits cz.solrovan.common.TableBasedCollection(Of clsTypUbytovaciSluzbyZdroj, Short)


    ''' <summary>
    ''' TypSluzby and TypOsoby must not be Nothing, because their IDs are read right away. The
    ''' filter keeps non-cancelled rows of the pair whose Zacatek is on or before Datum, sorted from
    ''' latest to earliest, and the first row wins. For example, with entries starting on days 10
    ''' and 20, Datum on day 15 picks the day-10 entry, and Datum on day 25 picks the day-20 entry.
    ''' If Datum comes before both, the result is Nothing.
    ''' </summary>
    Public Shared Function DejZdrojSluzby(ByVal TypSluzby As clsTypUbytovaciSluzby, ByVal TypOsoby As clsTypOsoby, ByVal Datum As Date) As clsTypUbytovaciSluzbyZdroj
        Dim DR = SharedDataTable.Select("IDTypyUbytovacichSluzeb=" & cz.solrovan.common.clsSQLDatabase.NotNullFiltr(TypSluzby.ID) & " AND IDTypyOsob=" & cz.solrovan.common.clsSQLDatabase.NotNullFiltr(TypOsoby.ID) & " AND Zacatek<=" & cz.solrovan.common.clsSQLDatabase.NotNullFiltr(Datum) & " AND Zruseno IS NULL", "Zacatek DESC")
        If DR.Length = 0 Then Return Nothing

        ' The ID is read as an Integer and then narrowed to the collection's Short key. CShort
        ' throws OverflowException above 32767.
        Return GetItem(CShort(CInt(DR(0)("ID"))))
    End Function


    Public Shared Sub HromadneUlozeni(ByVal NaplneniTabulkyZmeny As String, ByVal Datum As Date)
        HotelDB.HromadneUlozeniZmenZdrojuSluzeb(NaplneniTabulkyZmeny, Datum)
    End Sub


    ''' <summary>
    ''' Unlike DejZdrojSluzby, this returns every non-cancelled entry of the pair, whatever its
    ''' date, sorted by Zacatek from earliest to latest.
    ''' </summary>
    Public Shared Function DejZdrojSluzbyHistorie(ByVal IDTypyUbytovacichSluzeb As Integer, ByVal IDTypyOsob As Integer) As vcolTypyUbytovacichSluzebZdroje
        Return New vcolTypyUbytovacichSluzebZdroje(IDTypyUbytovacichSluzeb, IDTypyOsob)
    End Function
    Public Shared Sub OdstranZHistorie(ByVal ZdrojSluzby As clsTypUbytovaciSluzbyZdroj)
        HotelDB.OdstranZHistorie(ZdrojSluzby)
    End Sub


    ''' <summary>
    ''' Uses the Friend constructor, whose filter 0=1 never matches, so callers outside this
    ''' assembly get an empty view only through this function.
    ''' </summary>
    Public Shared Function DejPrazdnyPohledZdrojeSluzby() As vcolTypyUbytovacichSluzebZdroje
        Return New vcolTypyUbytovacichSluzebZdroje
    End Function
    ''' <summary>
    ''' The row variant takes two service types and the column variant two person types. Both only
    ''' pass their arguments to HotelDB.
    ''' </summary>
    Public Shared Sub ZkopirovatZRadku(ByVal Odkud As clsTypUbytovaciSluzby, ByVal Kam As clsTypUbytovaciSluzby)
        HotelDB.ZkopirovatZRadkuZdrojeSluzeb(Odkud, Kam)
    End Sub
    Public Shared Sub ZkopirovatZeSloupce(ByVal Odkud As clsTypOsoby, ByVal Kam As clsTypOsoby)
        HotelDB.ZkopirovatZeSloupceZdrojeSluzeb(Odkud, Kam)
    End Sub

    Public Sub New(ByVal DT As Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class


Public Class vcolTypyUbytovacichSluzebZdroje
    Inherits cz.solrovan.common.ViewBasedCollection(Of clsTypUbytovaciSluzbyZdroj, Integer)

    Public Sub New(ByVal IDTypyUbytovacichSluzeb As Integer, ByVal IDTypyOsob As Integer)
        ' The IDs are Integers turned into text with CStr, so the filter needs no quoting. Results
        ' are sorted by Zacatek from earliest to latest.
        MyBase.New("IDTypyUbytovacichSluzeb=" & CStr(IDTypyUbytovacichSluzeb) & " AND IDTypyOsob=" & CStr(IDTypyOsob) & " AND Zruseno IS NULL", "Zacatek")
    End Sub

    Friend Sub New()
        MyBase.New("0=1", "Zacatek")
    End Sub
End Class
