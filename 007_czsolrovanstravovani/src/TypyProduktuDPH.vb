' Handles VAT rate settings that start on a given date, one for each pair of product type and
' catering order type, stored in the TypyProduktuDPH table. clsTypProduktuDPH wraps one row and
' exposes its columns as typed properties, resolving foreign keys through shared collections.
' colTypyProduktuDPH holds the shared table and picks the record in force on a date. It also
' forwards bulk saves, history removal and copying to StravovaniDB. vcolTypyProduktuDPH is a
' filtered view of the same records, ordered by start date, for one pair of IDs.
Imports System.Collections.ObjectModel
Imports cz.solrovan.common
Imports System.Runtime.CompilerServices

Public Class clsTypProduktuDPH
    Inherits DataRowBasedObject

    ''' <summary>
    ''' GetLoadParams calls this last, so these two values replace the ones set there. The
    ''' collection is loaded with LargeOnDemandUpdateIfPossible, and the first load brings every row
    ''' with an empty Zruseno instead of none.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM TypyProduktuDPH WHERE Zruseno IS NULL"
    End Sub

    ''' <summary>
    ''' A single shared instance serves every record through MaximalniDelka, because the lengths do
    ''' not depend on the row.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Protected Overrides Function GetLoadParams() As LoadParams
        Dim lp As New LoadParams
        With lp
            .LoadCommandForAllMembers = "SELECT * FROM TypyProduktuDPH WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM TypyProduktuDPH"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadWhenNeeded
            'nazev connection
            .ConnectionName = "Stravovani"
            .TableName = "TypyProduktuDPH"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colTypyProduktuDPH"
        End With
        ' This call must stay after the With block. If it ran first, the TOP 0 initial load and
        ' LargeLoadWhenNeeded would overwrite its adjustments.
        UpravLoadParams(lp)
        Return lp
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

    Public ReadOnly Property ID() As Integer
        Get
            Return Me("ID")
        End Get
    End Property

    Public ReadOnly Property kSazbyDPH As ReadOnlyCollection(Of sys.clsPopisEnumu(Of sys.SazbyDPH))
        Get
            Return sys.colSazbyDPH.DejKolekci
        End Get
    End Property

    Public ReadOnly Property SazbyDPHPopis As String
        Get
            ' Matches the stored rate against the shared description list. No match gives an empty
            ' string, and SingleOrDefault throws if more than one entry matches.
            Dim SDPH As sys.clsPopisEnumu(Of sys.SazbyDPH) = kSazbyDPH.SingleOrDefault(Function(f) f.ID = IDkSazbyDPH)
            If SDPH Is Nothing Then
                Return ""
            End If
            Return SDPH.Popis
        End Get
    End Property

    ''' <summary>
    ''' The rate is stored as one character: the setter writes Chr of the enum value and the getter
    ''' returns Asc of it. So a value of 65 is saved as A and read back as 65, which is why
    ''' DelkyRetezcu reports a length of 1 for this column.
    ''' </summary>
    Public Property IDkSazbyDPH() As sys.SazbyDPH
        Get
            Return Asc(Me("IDkSazbyDPH"))
        End Get
        Set(ByVal value As sys.SazbyDPH)
            Me("IDkSazbyDPH") = Chr(value)
        End Set
    End Property

    ''' <summary>
    ''' When the column value is Nothing, the getter returns Nothing; otherwise it resolves the ID
    ''' through colTypyObjednavekStravovani. The setter stores DBNull for Nothing, otherwise the
    ''' object's ID.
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
    ''' Same Nothing and DBNull handling, with the user resolved through sys.colUzivatele.
    ''' </summary>
    <PopisParametru(596)>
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
    ''' This is the validity start that DejTypyProduktuDPH compares with the date and the view sorts
    ''' on. The value is written only when MenimHodnotuPropertky returns True for the column and new
    ''' value.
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
    ''' Unlike the other user properties, this one passes the stored value to GetItem without a
    ''' Nothing check.
    ''' </summary>
    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As sys.clsUzivatel
        Get
            Return cz.solrovan.sys.colUzivatele.GetItem(Me("Zmenil"))
        End Get
    End Property

    ''' <summary>
    ''' An empty value marks an active record, and the initial load, DejTypyProduktuDPH and the
    ''' filtered view all require Zruseno IS NULL.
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

    Public Class DelkyRetezcu

        Friend Sub New()
        End Sub

        Public ReadOnly Property IDkSazbyDPH() As Integer
            Get
                Return 1
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Maps a column to the properties that expose it. SazbyDPHPopis is listed with IDkSazbyDPH
    ''' because it is derived from that column, and any unlisted column keeps its own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDkSazbyDPH"
                Return {"IDkSazbyDPH", "SazbyDPHPopis"}
            Case "IDTypyObjednavekStravovani"
                Return {"TypObjednavekStravovani"}
            Case "IDTypyProduktu"
                Return {"TypProduktu"}
            Case "IDUzivateleZadal"
                Return {"UzivatelZadal"}
            Case "IDUzivateleZrusil"
                Return {"UzivatelZrusil"}
            Case Else
                Return {ColumnName}
        End Select
    End Function

End Class

''' <summary>
''' Kolekce pro ciselnik. Je typu Shared
''' </summary>
Public Class colTypyProduktuDPH
    Inherits TableBasedCollection(Of clsTypProduktuDPH, Integer)

    ''' <summary>
    ''' Searches only rows already in the shared table: active rows for both type IDs whose Zacatek
    ''' is on or before Datum, newest first. The first row is the record in force; with starts on
    ''' day 10 and day 20, a Datum of day 15 gives the day-10 record. Both arguments must be
    ''' non-null, since their ID is read directly.
    ''' </summary>
    Public Shared Function DejTypyProduktuDPH(ByVal TypProduktu As clsTypProduktu, ByVal TypObjednavekStravovani As clsTypObjednavekStravovani, ByVal Datum As Date) As clsTypProduktuDPH
        'najde odpovídající záznam v načtené tabulce, jinak vrátí nový záznam
        Dim Data() As DataRow = SharedDataTable.Select("IDTypyProduktu=" & clsSQLDatabase.NotNullFiltr(TypProduktu.ID) & " AND IDTypyObjednavekStravovani=" & clsSQLDatabase.NotNullFiltr(TypObjednavekStravovani.ID) & " AND Zacatek<=" & clsSQLDatabase.NotNullFiltr(Datum) & " AND Zruseno IS NULL", "Zacatek DESC")
        If Data.Length = 0 Then
            ' When nothing matches, the method returns a new item from GetNewItem rather than
            ' Nothing.
            Return GetNewItem()
        Else
            Return GetItem(Data(0)("ID"))
        End If
    End Function

    Public Shared Sub HromadneUlozeni(NaplneniTabulkyZmeny As String, Datum As Date)
        StravovaniDB.HromadneUlozeniZmenDPHProduktu(NaplneniTabulkyZmeny, Datum)
    End Sub

    ''' <summary>
    ''' Vrací view pro přístup k záznamům z historie. Záznamy zrušené neumístí.
    ''' </summary>
    ''' <param name="IDTypyProduktu">ID typů produktů</param>
    ''' <param name="IDTypyObjednavekStravovani">ID typů objednávek stravování</param>
    ''' <returns>View objekt, jehož privátní filtr vybírá záznamy DPH pro kombinaci typu produktu a typu objednávek. Filtr je fixní, záznamy zrušené jsou z něj odstraněny.</returns>
    ''' <remarks>Záznamy jsou seřazeny podle začátku platnosti.</remarks>
    Public Shared Function DejTypProduktuDPHHistorie(ByVal IDTypyProduktu As Integer, ByVal IDTypyObjednavekStravovani As Integer) As vcolTypyProduktuDPH
        Return New vcolTypyProduktuDPH(IDTypyProduktu, IDTypyObjednavekStravovani)
    End Function

    Public Shared Sub OdstranZHistorie(TypProduktuDPH As clsTypProduktuDPH)
        StravovaniDB.OdstranZHistorie(TypProduktuDPH)
    End Sub

    ''' <summary>
    ''' Vrací prázdný pohled, jehož privátní filtr nevybírá žádné záznamy.
    ''' </summary>
    ''' <remarks>Záznamy se třídí podle .Zacatek.</remarks>
    Public Shared Function DejPrazdnyPohledTypuProduktuDPH() As vcolTypyProduktuDPH
        Return New vcolTypyProduktuDPH
    End Function

    ''' <summary>
    ''' Forwards to ZkopirovatZRadku2, whereas the Zdroje collection calls ZkopirovatZRadku.
    ''' </summary>
    Public Shared Sub ZkopirovatZRadku(Odkud As clsTypProduktu, Kam As clsTypProduktu)
        StravovaniDB.ZkopirovatZRadku2(Odkud, Kam)
    End Sub

    Public Shared Sub ZkopirovatZeSloupce(Odkud As clsTypObjednavekStravovani, Kam As clsTypObjednavekStravovani)
        StravovaniDB.ZkopirovatZeSloupce2(Odkud, Kam)
    End Sub


#Region "konstruktory"
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
#End Region

End Class

Public Class vcolTypyProduktuDPH
    Inherits ViewBasedCollection(Of clsTypProduktuDPH, Integer)

    Public Sub New(ByVal IDTypyProduktu As Integer, ByVal IDTypyObjednavekStravovani As Integer)
        ' The filter is concatenated from the two integers, so IDs 3 and 7 give IDTypyProduktu=3
        ' AND IDTypyObjednavekStravovani=7 AND Zruseno IS NULL, sorted by Zacatek ascending.
        MyBase.New("IDTypyProduktu=" & IDTypyProduktu & " AND IDTypyObjednavekStravovani=" & IDTypyObjednavekStravovani & " AND Zruseno IS NULL", "Zacatek")
    End Sub

    Friend Sub New()
        ' The filter 0=1 is never true, so the view starts empty but keeps the same sort.
        MyBase.New("0=1", "Zacatek")
    End Sub
End Class
