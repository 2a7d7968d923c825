' Represents one run of a scheduled task as a row of UlohyProvedene, with typed properties for its
' columns and with foreign-key columns resolved to objects from shared collections. GetLoadParams
' fills the table defaults and then passes them to UpravLoadParams. That step limits the initial
' load to runs started in the last seven days and joins UlohyPlan to add an IDUlohy column.
' colUlohyProvedene adds static lookups, such as the newest start of a task. vcolUlohyProvedene
' gives views sorted newest first, either over all loaded runs or filtered to one task through
' that IDUlohy column.
Imports cz.solrovan.common

Public Class clsUlohaProvedena
    Inherits DataRowBasedObject

    '----------------------tady vsechny metody------------------------

    Private ReadOnly mLock As New Object

    Public Sub VlozZaznam(ByVal Zaznam As String)
        SystemDB.ZapisZaznamDoLoguUlohy(Me, Zaznam)
    End Sub

    Public Sub ZapisKonec()
        SystemDB.ZapisKonecUlohy(Me)
    End Sub

    ''' <summary>
    ''' GetLoadParams calls this after filling its defaults, so the values set here replace them.
    ''' The base call runs first, then the load type is set and both queries are replaced.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        ' The initial load takes only runs whose Zacatek is later than now minus seven days, so a
        ' run started eight days ago is not loaded here. The LEFT JOIN keeps runs that have no
        ' plan, and those get a null IDUlohy.
        LoadParams.LoadCommandForInitialLoad = "SELECT T.*, UP.IDUlohy FROM UlohyProvedene T LEFT JOIN UlohyPlan UP ON UP.ID=T.IDUlohyPlan WHERE Zacatek>dateadd(d,-7,getdate())"
        ' Same shape as the initial query, with no date limit; UP is the alias that the UP.IDUlohy
        ' condition in vcolUlohyProvedene refers to.
        LoadParams.LoadCommandForAllMembers = "SELECT T.*, UP.IDUlohy FROM UlohyProvedene T LEFT JOIN UlohyPlan UP ON UP.ID=T.IDUlohyPlan WHERE 1=1"
        ' Written as T.ID because the joined UlohyPlan also has an ID column, so a bare ID would
        ' be ambiguous.
        LoadParams.PrimaryKeyNameForQuery = "T.ID"

    End Sub

    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' Made of the plan's task name, a " | " separator and the start time, so it needs
            ' UlohaPlan and its Uloha to resolve.
            Return UlohaPlan.Uloha.Nazev & " | " & Zacatek
        End Get
    End Property

    <PopisParametru(720)> _
    Public ReadOnly Property PrehledUloh As clsPrehled
        Get
            ' Returns the item with the fixed key -24 from the shared clsPrehled collection;
            ' nothing in this run is read.
            Return TableBasedCollection(Of clsPrehled, Short).GetItem(-24)
        End Get
    End Property

#Region "-----------------------------Vygenerovane---------------------------------------------"


    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim PP As DataRowBasedObject.LoadParams
        With PP
            .LoadCommandForAllMembers = "SELECT * FROM UlohyProvedene WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM UlohyProvedene"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
            .ConnectionName = "System"
            .TableName = "UlohyProvedene"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colUlohyProvedene"
        End With
        ' PP is passed ByRef, so the overrides that UpravLoadParams applies are part of the
        ' returned value.
        UpravLoadParams(PP)
        Return PP
    End Function


    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()
    End Sub

    Public ReadOnly Property ID As Integer
        Get
            Return Me("ID")
        End Get
    End Property

    Public Property Terminal As clsTerminal
        Get
            ' Returns Nothing for an empty column, otherwise looks the ID up in the shared
            ' terminal collection keyed by Short. The setter does the reverse: DBNull for Nothing,
            ' the terminal ID otherwise. The other ID-based references below follow this pattern.
            If Me("IDTerminaly") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsTerminal, Short).GetItem(Me("IDTerminaly"))
        End Get
        Set(ByVal value As clsTerminal)
            If value Is Nothing Then Me("IDTerminaly") = DBNull.Value Else Me("IDTerminaly") = value.ID
        End Set
    End Property

    <PopisParametru(3784)> _
    Public Property TerminalNaplanovanoZ As clsTerminal
        Get
            If Me("IDTerminalyNaplanovanoZ") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsTerminal, Short).GetItem(Me("IDTerminalyNaplanovanoZ"))
        End Get
        Set(ByVal value As clsTerminal)
            If value Is Nothing Then Me("IDTerminalyNaplanovanoZ") = DBNull.Value Else Me("IDTerminalyNaplanovanoZ") = value.ID
        End Set
    End Property

    Public ReadOnly Property UlohaLogy As clsUlohaLogy
        Get
            ' Keyed by Integer, unlike the Short keys used for terminals and users, and has no
            ' setter.
            If Me("IDUlohyLogy") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsUlohaLogy, Integer).GetItem(Me("IDUlohyLogy"))
        End Get
    End Property

    Public Property UlohaPlan As clsUlohaPlan
        Get
            ' Resolved through colUlohyPlan, which inherits the shared GetItem for plans keyed by
            ' Integer.
            If Me("IDUlohyPlan") Is Nothing Then Return Nothing Else Return colUlohyPlan.GetItem(Me("IDUlohyPlan"))
        End Get
        Set(ByVal value As clsUlohaPlan)
            If value Is Nothing Then Me("IDUlohyPlan") = DBNull.Value Else Me("IDUlohyPlan") = value.ID
        End Set
    End Property

    <PopisParametru(3783)> _
    Public Property UzivatelNaplanoval As clsUzivatel
        Get
            If Me("IDUzivateleNaplanoval") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsUzivatel, Short).GetItem(Me("IDUzivateleNaplanoval"))
        End Get
        Set(ByVal value As clsUzivatel)
            If value Is Nothing Then Me("IDUzivateleNaplanoval") = DBNull.Value Else Me("IDUzivateleNaplanoval") = value.ID
        End Set
    End Property

    Public Property Konec As Date?
        Get
            Return Me("Konec")
        End Get
        Set(ByVal value As Date?)
            ' The column is written only when MenimHodnotuPropertky returns True for this name and
            ' value; Naplanovano, PosledniInfo, Status, Varovani and Zacatek use the same guard.
            If MenimHodnotuPropertky("Konec", value) Then
                Me("Konec") = value
            End If
        End Set
    End Property

    Public Property Naplanovano As Date?
        Get
            Return Me("Naplanovano")
        End Get
        Set(ByVal value As Date?)
            If MenimHodnotuPropertky("Naplanovano", value) Then
                Me("Naplanovano") = value
            End If
        End Set
    End Property

    Public Property PosledniInfo As Date
        Get
            Return Me("PosledniInfo")
        End Get
        Set(ByVal value As Date)
            If MenimHodnotuPropertky("PosledniInfo", value) Then
                Me("PosledniInfo") = value
            End If
        End Set
    End Property

    Public Property Status As Integer
        Get
            Return Me("Status")
        End Get
        Set(ByVal value As Integer)
            If MenimHodnotuPropertky("Status", value) Then
                Me("Status") = value
            End If
        End Set
    End Property

    Public Property Varovani As Integer
        Get
            Return Me("Varovani")
        End Get
        Set(ByVal value As Integer)
            If MenimHodnotuPropertky("Varovani", value) Then
                Me("Varovani") = value
            End If
        End Set
    End Property

    Public Property Zacatek As Date
        Get
            Return Me("Zacatek")
        End Get
        Set(ByVal value As Date)
            If MenimHodnotuPropertky("Zacatek", value) Then
                Me("Zacatek") = value
            End If
        End Set
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            ' This column and Zmenil correspond to the HasColumnZmeneno and HasColumnZmenil flags
            ' set in GetLoadParams, and neither has a setter here.
            Return Me("Zmeneno")
        End Get
    End Property

    <PopisParametru(103 - 001)> _
     Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(Me("Zmenil"))
        End Get
    End Property


#End Region

    ''' <summary>
    ''' Maps a changed column to the property names that expose it, so a change of IDTerminaly is
    ''' reported as Terminal. Any other column, such as Status, keeps its own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDTerminaly" : Return New String() {"Terminal"}
            Case "IDTerminalyNaplanovanoZ" : Return New String() {"TerminalNaplanovanoZ"}
            Case "IDUlohyLogy" : Return New String() {"UlohaLogy"}
            Case "IDUlohyPlan" : Return New String() {"UlohaPlan"}
            Case "IDUzivateleNaplanoval" : Return New String() {"UzivatelNaplanoval"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

End Class

Public Class colUlohyProvedene
    Inherits TableBasedCollection(Of clsUlohaProvedena, Integer)

    '-------------Tady vsechny staticke metody tridy------------

    Public Shared Function DejPosledniSpusteni(ByVal UlohaPlan As clsUlohaPlan) As Date?
        ' Filters by the task of the given plan, not by the plan itself, so runs of every plan of
        ' that task count. TOP 1 with ORDER BY Zacatek DESC returns the newest start.
        Dim DT As DataTable = clsSQLDatabase.GetDatabase("System").SQL("SELECT TOP 1 UP.Zacatek FROM UlohyProvedene UP INNER JOIN UlohyPlan UPl ON UPl.ID=UP.IDUlohyPlan WHERE UPl.IDUlohy=" & clsSQLDatabase.NotNull(UlohaPlan.Uloha.ID) & " ORDER BY UP.Zacatek DESC")
        ' Nothing is returned when there is no table, no row, or a null Zacatek.
        If DT IsNot Nothing AndAlso DT.Rows.Count = 1 AndAlso Not IsDBNull(DT.Rows(0)(0)) Then
            Return CDate(DT.Rows(0)(0))
        Else
            Return Nothing
        End If
    End Function
    Friend Sub New(ByVal Where As String)
        MyBase.New(Where)
    End Sub

    'a tady ty pomocné kolekce
    Public Shared Function NedobehlaUloha() As clsUlohaProvedena
        Return SystemDB.NedobehlaUloha
    End Function

    Public Shared Function DejUlohyProvedene() As vcolUlohyProvedene
        ' A Static local: the view is built on the first call and every later call returns that
        ' instance. Its constructor, including the background load, therefore runs once.
        Static kol As New vcolUlohyProvedene
        Return kol
    End Function

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub


End Class

Public Class vcolUlohyProvedene
    Inherits ViewBasedCollection(Of clsUlohaProvedena, Integer)

    '------------tady vsechny pomocne kolekce--------------

    Friend Sub New()
        ' An empty filter, so the view shows every run in the shared table, newest Zacatek first.
        MyBase.New("", "Zacatek DESC")
        ' Runs on a logged background thread so the constructor returns at once. The collection
        ' inside is built with a filter for runs after today minus 30 days, a wider range than the
        ' seven-day initial load.
        clsLogError.RunAsLoggedBackgroundThread(
            Sub()
                Dim CCC As New colUlohyProvedene("Zacatek>" & clsSQLDatabase.NotNull(Today.AddDays(-30)))
            End Sub)
    End Sub

    ''' <summary>
    ''' Běhy jedné úlohy (přes všechny její plány), nejnovější první.
    ''' </summary>
    Friend Sub New(ByVal Uloha As clsUloha)
        ' Filters on IDUlohy, a column that exists only because of the UlohyPlan join in
        ' UpravLoadParams.
        MyBase.New("IDUlohy=" & Uloha.ID, "Zacatek DESC")
        ' The condition uses the UP alias of the all-members query, and the task ID goes in as a
        ' SmallInt parameter rather than as concatenated text.
        colUlohyProvedene.UpdateSharedTable("UP.IDUlohy=@IDUlohy", New clsSQLDatabase.DbTableType("IDUlohy", "SmallInt", Uloha.ID))
    End Sub

End Class
