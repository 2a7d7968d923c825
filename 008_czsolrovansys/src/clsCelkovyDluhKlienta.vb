Imports cz.solrovan.common

''' <summary>
''' Totals of one client's debts. The row ID is the client's ID.
''' </summary>
Public Class clsCelkovyDluhKlienta
    Inherits DataRowBasedObject

    Protected Overrides Function GetLoadParams() As LoadParams
        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM CelkoveDluhyKlientu WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT * FROM CelkoveDluhyKlientu WHERE 1=1"
            .PrimaryKeyNameForQuery = "ID"

            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStaticNoUpdate
            .ConnectionName = "System"
            .TableName = "CelkoveDluhyKlientu"

            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True

            ' An ID with no row in CelkoveDluhyKlientu gets a zero-debt row from
            ' CreateRowForUnknownItem.
            .CreateRowForUnknownItemMethod = AddressOf CreateRowForUnknownItem
            UpravLoadParams(GetLoadParams)

        End With
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Builds an in-memory row for a client without debts. Both totals are 0, so CelkovyDluh is 0.
    ''' </summary>
    Private Shared Sub CreateRowForUnknownItem(ByVal DT As DataTable, ByVal ID As Integer)
        Dim DR As DataRow
        DR = DT.NewRow
        DR("ID") = ID
        DR("SplatnyDluh") = 0
        DR("NesplatnyDluh") = 0
        ' Zmenil and Zmeneno are filled so that their getters can convert the values.
        DR("Zmenil") = 1
        DR("Zmeneno") = #1/1/2000#
        DT.Rows.Add(DR)
        ' AcceptChanges marks the row Unchanged, so it is treated as loaded data, not as a pending
        ' insert.
        DR.AcceptChanges()
    End Sub

    Public ReadOnly Property ID As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    ''' <summary>
    ''' celková dlužná částka na splatných pohledávkách
    ''' </summary>
    ''' <value>k dnešnímu datu splatný dluh</value>
    ''' <returns>k dnešnímu datu splatný dluh</returns>
    Public ReadOnly Property SplatnyDluh As Decimal
        Get
            Return CDec(Me("SplatnyDluh"))
        End Get
    End Property

    ''' <summary>
    ''' celková dlužná částka na nesplatných pohledávkách
    ''' </summary>
    ''' <value>k dnešnímu datu nesplatný dluh</value>
    ''' <returns>k dnešnímu datu nesplatný dluh</returns>
    Public ReadOnly Property NesplatnyDluh As Decimal
        Get
            Return CDec(Me("NesplatnyDluh"))
        End Get
    End Property

    ''' <summary>
    ''' celkový dluh klienta
    ''' </summary>
    ''' <value>k dnešnímu datu všechny dluhy</value>
    ''' <returns>k dnešnímu datu všechny dluhy</returns>
    Public ReadOnly Property CelkovyDluh As Decimal
        Get
            ' For example, 1500 due plus 300 not yet due gives 1800.
            Return SplatnyDluh + NesplatnyDluh
        End Get
    End Property

    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Public ReadOnly Property Zmeneno As Date?
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Return {ColumnName}
    End Function

    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)
        Dim colPohledavkyNeuhrazene As colPohledavkyNeuhrazene
        Dim colPohledavky As colPohledavky

        Select Case PropertyName
            Case "Zmeneno"
                colPohledavkyNeuhrazene = New colPohledavkyNeuhrazene("SELECT ID, Zmeneno FROM PohledavkyNeuhrazene WHERE IDKlienti=" & clsSQLDatabase.NotNull(ID))
                colPohledavky = New colPohledavky("SELECT ID, Zmeneno FROM Pohledavky WHERE ID IN (SELECT ID FROM PohledavkyNeuhrazene WHERE IDKlienti=" & clsSQLDatabase.NotNull(ID) & ")")
            ' CelkovyDluh is derived from both totals, so its listeners are notified too.
            Case "SplatnyDluh", "NesplatnyDluh"
                OnPropertyChanged("CelkovyDluh")
        End Select
    End Sub

    ''' <summary>
    ''' kolekce splatných pohledávek 
    ''' </summary>
    ''' <value>seznam splatných nezaplacených pohledávek</value>
    ''' <returns>seznam splatných nezaplacených pohledávek</returns>
    Public ReadOnly Property SplatnePohledavky As vcolPohledavkyNeuhrazene
        Get
            ' Built once per object on first access. JeSplatna=1 keeps due receivables, and
            ' Dluh<>0 leaves out settled ones.
            Static Seznam As vcolPohledavkyNeuhrazene = New vcolPohledavkyNeuhrazene("IDKlienti=" & clsSQLDatabase.NotNull(ID) & " AND JeSplatna=1 AND Dluh<>0")
            Return Seznam
        End Get
    End Property

    ''' <summary>
    ''' kolekce nesplatných pohledávek
    ''' </summary>
    ''' <value>seznam nesplatných nezaplacených pohledávek</value>
    ''' <returns>seznam nesplatných nezaplacených pohledávek</returns>
    Public ReadOnly Property NesplatnePohledavky As vcolPohledavkyNeuhrazene
        Get
            ' Same as SplatnePohledavky, but JeSplatna=0 keeps receivables that are not yet due.
            Static Seznam As vcolPohledavkyNeuhrazene = New vcolPohledavkyNeuhrazene("IDKlienti=" & clsSQLDatabase.NotNull(ID) & " AND JeSplatna=0 AND Dluh<>0")
            Return Seznam
        End Get
    End Property

    ''' <summary>
    ''' klient, jehož dluhy jsou reprezentovány tímto objektem. Jelikož je ID klienta v tomto objektu
    ''' a tato hodnota je unikátním identifikátorem klienta, je klient reprezentován jediným, libovolným
    ''' objektem z kolekce objektů této tříd.
    ''' </summary>
    ''' <value>Klient, kterého se celkový dluh týká</value>
    ''' <returns>Klient, kterého se celkový dluh týká</returns>
    Public ReadOnly Property Klient As clsKlient
        Get
            ' Works because the ID of this row is the client's ID.
            Return TableBasedCollection(Of clsKlient, Integer).GetItem(ID)
        End Get
    End Property

End Class

Public Class colCelkoveDluhyKlientu
    Inherits TableBasedCollection(Of clsCelkovyDluhKlienta, Integer)

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
