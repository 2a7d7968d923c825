' Models formula assignments: each row ties a Cenik and a Produkt to a Vzorec, valid from PlatiOd
' until Zruseno is set. clsVzorecCeny wraps one row and resolves its key columns through the
' owning collections. colVzorceCen finds which formula applies to a Cenik and Produkt on a given
' date by searching its shared table, and passes bulk saves, history removal and copying straight
' to StravovaniDB. vcolVzorceCen gives views of the active history of one pair ordered by PlatiOd,
' or an empty view.
Imports cz.solrovan.common

Public Class clsVzorecCeny
    Inherits DataRowBasedObject

    ''' <summary>
    ''' GetLoadParams calls this last, so LargeLoadInAdvance replaces the load type set there.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadInAdvance
    End Sub

    Protected Overrides Function GetLoadParams() As LoadParams
        ' The function name acts as the return variable, so these settings fill the returned
        ' value. It is then handed ByRef to UpravLoadParams, so changes made there reach the
        ' caller.
        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM VzorceCen WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM VzorceCen"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
            .ConnectionName = "Stravovani"
            .TableName = "VzorceCen"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colVzorceCen"
            UpravLoadParams(GetLoadParams)
        End With
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub


#Region " Vlastnosti "

    Public ReadOnly Property ID() As Integer
        Get
            Return Me.Item("ID")
        End Get
    End Property

    <PopisParametru(3077)>
    Public Property Cenik() As clsCenik
        Get
            ' A key column reading as Nothing yields no object; otherwise the Cenik is resolved by
            ' ID through colCeniky, and the setter stores DBNull.Value for Nothing. Produkt,
            ' UzivatelZrusil and Vzorec follow the same pattern.
            If Me.Item("IDCeniky") Is Nothing Then
                Return Nothing
            Else
                Return colCeniky.GetItem(Me.Item("IDCeniky"))
            End If
        End Get
        Set(ByVal value As clsCenik)
            If value Is Nothing Then
                Me.Item("IDCeniky") = DBNull.Value
            Else
                Me.Item("IDCeniky") = value.ID
            End If
        End Set
    End Property

    <PopisParametru(2071)>
    Public Property Produkt() As clsProdukt
        Get
            If Me.Item("IDProdukty") Is Nothing Then
                Return Nothing
            Else
                Return colProdukty.GetItem(Me.Item("IDProdukty"))
            End If
        End Get
        Set(ByVal value As clsProdukt)
            If value Is Nothing Then
                Me.Item("IDProdukty") = DBNull.Value
            Else
                Me.Item("IDProdukty") = value.ID
            End If
        End Set
    End Property

    <PopisParametru(1430)>
    Public Property UzivatelZrusil() As cz.solrovan.sys.clsUzivatel
        Get
            If Me.Item("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            Else
                Return cz.solrovan.sys.colUzivatele.GetItem(Me.Item("IDUzivateleZrusil"))
            End If
        End Get
        Set(ByVal value As cz.solrovan.sys.clsUzivatel)
            If value Is Nothing Then
                Me.Item("IDUzivateleZrusil") = DBNull.Value
            Else
                Me.Item("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    <PopisParametru(3054)>
    Public Property Vzorec() As clsVzorec
        Get
            If Me.Item("IDVzorce") Is Nothing Then
                Return Nothing
            Else
                Return colVzorce.GetItem(Me.Item("IDVzorce"))
            End If
        End Get
        Set(ByVal value As clsVzorec)
            If value Is Nothing Then
                Me.Item("IDVzorce") = DBNull.Value
            Else
                Me.Item("IDVzorce") = value.ID
            End If
        End Set
    End Property


    Public Property PlatiOd() As Date
        Get
            Return Item("PlatiOd")
        End Get
        Set(ByVal Value As Date)
            If MenimHodnotuPropertky("PlatiOd", Value) = False Then Exit Property
            Item("PlatiOd") = Value
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Item("Zmeneno")
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As cz.solrovan.sys.clsUzivatel
        Get
            ' Unlike the other user properties there is no Nothing check; the Zmenil value goes
            ' straight to colUzivatele.GetItem.
            Return cz.solrovan.sys.colUzivatele.GetItem(Item("Zmenil"))
        End Get
    End Property

    Public Property Zruseno() As Date?
        Get
            Return Item("Zruseno")
        End Get
        Set(ByVal Value As Date?)
            If MenimHodnotuPropertky("Zruseno", Value) = False Then Exit Property
            Item("Zruseno") = Value
        End Set
    End Property

#End Region

#Region " Sem patří pokročilé vlastnosti "

    ''' <summary>
    ''' Maps a column name to the properties that expose it: each key column maps to its object
    ''' property, and any other column maps to a property of the same name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDCeniky"
                Return {"Cenik"}
            Case "IDProdukty"
                Return {"Produkt"}
            Case "IDUzivateleZrusil"
                Return {"UzivatelZrusil"}
            Case "IDVzorce"
                Return {"Vzorec"}
            Case Else
                Return {ColumnName}
        End Select
    End Function


#End Region

End Class

Public Class colVzorceCen
    Inherits TableBasedCollection(Of clsVzorecCeny, Integer)

    Public Shared Function DejPrirazenyVzorec(ByVal Cenik As clsCenik, ByVal Produkt As clsProdukt, ByVal Datum As Date) As clsVzorec

        ' Keeps only uncancelled rows for this pair whose PlatiOd is on or before Datum, sorted
        ' newest first, so row 0 is the assignment in force. Example: with rows starting on day 10
        ' and day 40 and Datum on day 25, only the day-10 row remains, and its formula is
        ' returned. Cenik and Produkt must not be Nothing because their IDs are read.
        Dim rws() As DataRow = SharedDataTable.Select("IDCeniky=" & clsSQLDatabase.NotNullFiltr(Cenik.ID) & " AND IDProdukty=" & clsSQLDatabase.NotNullFiltr(Produkt.ID) & " AND PlatiOd<=" & clsSQLDatabase.NotNullFiltr(Datum) & " AND Zruseno IS NULL", "PlatiOd DESC")
        ' When no assignment is in force, this returns a new unsaved formula, not Nothing.
        If rws.Length = 0 Then Return colVzorce.GetNewItem

        Return colVzorce.GetItem(rws(0).Item("IDVzorce"))

    End Function


    Public Shared Function DejPrirazenyVzorec2(ByVal Cenik As clsCenik, ByVal Produkt As clsProdukt, ByVal Tabulka As DataTable) As DataRow()

        ' Filters the caller's table, not the shared one, by the pair only. It applies no date or
        ' cancellation condition and returns every matching row.
        Dim rws() As DataRow = Tabulka.Select("IDCeniky=" & clsSQLDatabase.NotNullFiltr(Cenik.ID) & " AND IDProdukty=" & clsSQLDatabase.NotNullFiltr(Produkt.ID))
        Return rws

    End Function


    Public Shared Sub HromadneUlozeni(ByVal NaplneniTabulkyZmeny As String, Datum As Date)

        StravovaniDB.HromadneUlozeniZmenVzorcuCen(NaplneniTabulkyZmeny, Datum)

    End Sub

    Public Shared Function DejVzorecCenyHistorie(ByVal IDCeniky As Integer, ByVal IDProdukty As Integer) As vcolVzorceCen

        ' Builds a fresh view on each call, unlike the cached views in colVzorce.
        Return New vcolVzorceCen(IDCeniky, IDProdukty)

    End Function

    Public Shared Sub OdstranZHistorie(ByVal VzorecCeny As clsVzorecCeny)

        StravovaniDB.OdstranZHistorie(VzorecCeny)

    End Sub

    Public Shared Sub KopirujVzorecProduktu(ByVal SourceIDProdukty As Integer, TargetIDProdukty As Integer)
        StravovaniDB.VzorceCenKopirujProduktu(SourceIDProdukty, TargetIDProdukty)
    End Sub

    Public Shared Function DejPrazdnyPohledVzorceCeny() As vcolVzorceCen
        ' The view's 0=1 filter matches no row, giving an empty collection with the usual PlatiOd
        ' sort.
        Return New vcolVzorceCen
    End Function

    Public Shared Sub ZkopirovatZRadku(Odkud As clsProdukt, Kam As clsProdukt)
        StravovaniDB.ZkopirovatZRadku2(Odkud, Kam)
    End Sub

    Public Shared Sub ZkopirovatZeSloupce(Odkud As clsCenik, Kam As clsCenik)
        StravovaniDB.ZkopirovatZeSloupce(Odkud, Kam)
    End Sub

    Public Shared Sub ZkopirovatZeSloupceFiltr(Odkud As clsCenik, Kam As clsCenik, ProduktyTable As String)
        StravovaniDB.ZkopirovatZeSloupceFiltr(Odkud, Kam, ProduktyTable)
    End Sub


    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class

Public Class vcolVzorceCen
    Inherits ViewBasedCollection(Of clsVzorecCeny, Integer)

    Public Sub New(ByVal IDCeniky As Integer, ByVal IDProdukty As Integer)
        ' The IDs are integers concatenated straight into the filter. Only uncancelled rows
        ' appear, oldest PlatiOd first.
        MyBase.New("IDCeniky=" & IDCeniky & " AND IDProdukty=" & IDProdukty & " AND Zruseno IS NULL", "PlatiOd")
    End Sub

    ''' <summary>
    ''' This constructor is Friend, so code outside the assembly gets an empty view only through
    ''' DejPrazdnyPohledVzorceCeny.
    ''' </summary>
    Friend Sub New()
        MyBase.New("0=1", "PlatiOd")
    End Sub

End Class
