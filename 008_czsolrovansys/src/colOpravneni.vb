' Manages permission records in two classes. colOpravneni is a shared, table-backed collection of
' permissions keyed by Short ID. It answers whether a user group or a single user holds a right by
' filtering its shared DataTable, hands writes to SystemDB, and on delete removes the database
' record first, then the cached row, then raises a shared event. clsOpravneniProvozy wraps one
' OpravneniProvozy row and supplies its load parameters to the base loader. Its shared helpers ask
' SystemDB which provoz or blok IDs the logged-in user, or a given user, may read or write, and
' the Komplet variants merge in blok-type entries held by the current terminal.
Imports System.Collections.ObjectModel
Imports cz.solrovan.common

Public Class colOpravneni
    Inherits TableBasedCollection(Of clsOpravneni, Short)

    ''' <summary>
    ''' Došlo ke smazání oprávnění
    ''' </summary>
    ''' <param name="Uzivatel">Může být i null u oprávnění skupiny!</param>
    ''' <param name="Pravo"></param>
    ''' <remarks></remarks>
    Public Shared Event Opravneni_Smazano(Uzivatel As clsUzivatel, Pravo As clsPravo)

    ''' <summary>
    ''' A Shared Sub New runs before the first use of any shared member of colOpravneni. Shared
    ''' fields of a generic class are separate for each closed type, so this flag affects only the
    ''' collection of clsOpravneni keyed by Short.
    ''' </summary>
    Shared Sub New()
        TableBasedCollection(Of clsOpravneni, Short).LzeNacistZLokalni = True
    End Sub

    ''' <summary>
    ''' Looks up the group's record for the right in the cached SharedDataTable, resolves it through
    ''' GetItem and returns its Hodnota. A missing record, a null group and a null right all give
    ''' False, so the result cannot tell "not set" from "denied". For example, with no row for right
    ''' 7 and group 3, the result is False.
    ''' </summary>
    Public Shared Function DejPravo(Skupina As clsUzivateleSkupina, Pravo As clsPravo) As Boolean
        If Skupina Is Nothing OrElse Pravo Is Nothing Then Return False

        Dim rets() As DataRow
        ' Numeric IDs are concatenated straight into the Select filter. If several rows match,
        ' only the first row Select returns is used.
        rets = SharedDataTable.Select("IDPrava=" & Pravo.ID & " AND IDUzivateleSkupiny=" & Skupina.ID)
        If rets.Length > 0 Then
            Dim uOpravneni As clsOpravneni = colOpravneni.GetItem(CShort(rets(0)("ID")))
            Return uOpravneni.Hodnota
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Null arguments are silently ignored. The write itself is done by SystemDB.NastavOpravneni.
    ''' </summary>
    Public Shared Sub NastavPravo(Skupina As clsUzivateleSkupina, Pravo As clsPravo, Hodnota As Boolean)
        If Skupina Is Nothing OrElse Pravo Is Nothing Then Exit Sub

        Call SystemDB.NastavOpravneni(Skupina, Pravo, Hodnota)
    End Sub

    ''' <summary>
    ''' Unlike the group overload, this returns a nullable value: Nothing means there is no
    ''' user-level record or an argument was null, while False means a record exists with Hodnota
    ''' False.
    ''' </summary>
    Public Shared Function DejPravo(Uzivatel As clsUzivatel, Pravo As clsPravo) As Boolean?
        If Uzivatel Is Nothing OrElse Pravo Is Nothing Then Return Nothing

        Dim rets() As DataRow
        rets = SharedDataTable.Select("IDPrava=" & Pravo.ID & " AND IDUzivatele=" & Uzivatel.ID)
        If rets.Length > 0 Then
            Dim uOpravneni As clsOpravneni = colOpravneni.GetItem(CShort(rets(0)("ID")))
            Return uOpravneni.Hodnota
        Else
            Return Nothing
        End If
    End Function

    Public Shared Sub NastavPravo(Uzivatel As clsUzivatel, Pravo As clsPravo, Hodnota As Boolean)
        If Uzivatel Is Nothing OrElse Pravo Is Nothing Then Exit Sub

        Call SystemDB.NastavOpravneni(Uzivatel, Pravo, Hodnota)
    End Sub

    ''' <summary>
    ''' The order of steps matters. The database record is deleted by its ID first, then the cached
    ''' row is removed, and the event is raised last. If SystemDB throws, the row stays cached and
    ''' no event fires. When no record matches, nothing happens and no event is raised.
    ''' </summary>
    Public Shared Sub SmazPravo(Uzivatel As clsUzivatel, Pravo As clsPravo)
        If Uzivatel Is Nothing OrElse Pravo Is Nothing Then Exit Sub

        Dim rets() As DataRow
        rets = SharedDataTable.Select("IDPrava=" & Pravo.ID & " AND IDUzivatele=" & Uzivatel.ID)
        If rets.Length = 0 Then Exit Sub

        Call SystemDB.SmazOpravneni(CInt(rets(0)("ID")))
        If rets.Length > 0 Then SharedDataTable.Rows.Remove(rets(0))

        RaiseEvent Opravneni_Smazano(Uzivatel, Pravo)
    End Sub

    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class

Public Class clsOpravneniProvozy
    Inherits DataRowBasedObject
    Private Shared mPravaKProvozumPrihlasenehoUzivatele As DataTable = Nothing
    ''' <summary>
    ''' One shared instance serves every object, so MaximalniDelka returns the same object for all
    ''' rows.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
        ' This runs at the end of GetLoadParams, so it overwrites the load type
        ' set there. The load type that takes effect is always
        ' SmallWithTimestampNoUpdates.
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
    End Sub

    ''' <summary>
    ''' Builds the parameters the base class uses to load OpravneniProvozy from the "System"
    ''' connection, with "ID" as the key and Zmenil/Zmeneno audit columns. UpravLoadParams is
    ''' applied last, so anything it sets wins over the values here.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        Dim uParams As LoadParams

        uParams.LoadCommandForAllMembers = _
            "SELECT * FROM OpravneniProvozy " & _
            "WHERE 1=1"
        ' TOP 0 returns the table's columns with no rows, so the first load gets only the schema.
        ' The full member load, with its always-true WHERE, returns every row.
        uParams.LoadCommandForInitialLoad = _
          "SELECT TOP 0 * FROM OpravneniProvozy"

        uParams.PrimaryKeyNameForQuery = "ID"

        uParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        uParams.ConnectionName = "System"
        uParams.TableName = "OpravneniProvozy"
        uParams.HasValue = True
        uParams.HasColumnZmenil = True
        uParams.HasColumnZmeneno = True

        uParams.CollectionName = "colOpravneniProvozy"

        UpravLoadParams(uParams)

        Return uParams
    End Function

    ''' <summary>
    ''' Uses the user currently logged in to the core. It returns Zadna when nobody is logged in or
    ''' Provoz is null, otherwise whatever SystemDB.OpravneniUzivateleKProvozu reports.
    ''' </summary>
    Public Shared Function DejPravo(Provoz As clsProvoz) As TypyOpravneni
        Dim uUzivatel As clsUzivatel = clsJadroISKAM.GetJadro.PrihlasenyUzivatel
        If uUzivatel IsNot Nothing AndAlso Provoz IsNot Nothing Then
            Return SystemDB.OpravneniUzivateleKProvozu(uUzivatel, Provoz)
        Else
            Return TypyOpravneni.Zadna
        End If
    End Function

    ''' <summary>
    ''' Same as the logged-in variant, but for an explicitly given user.
    ''' </summary>
    Public Shared Function DejPravo(Uzivatel As clsUzivatel, Provoz As clsProvoz) As TypyOpravneni
        If Uzivatel IsNot Nothing AndAlso Provoz IsNot Nothing Then
            Return SystemDB.OpravneniUzivateleKProvozu(Uzivatel, Provoz)
        Else
            Return TypyOpravneni.Zadna
        End If
    End Function

    ''' <summary>
    ''' Always returns a new collection. It is empty when nobody is logged in or SystemDB returns no
    ''' table or no rows, and IDs keep the order and any duplicates of the returned rows. A DBNull
    ''' in IDProvoz would make CShort throw.
    ''' </summary>
    Public Shared Function DejProvozyCteni() As ObservableCollection(Of Short)
        Dim Out As New ObservableCollection(Of Short)
        Dim uUzivatel As clsUzivatel = clsJadroISKAM.GetJadro.PrihlasenyUzivatel

        If uUzivatel IsNot Nothing Then
            Dim dt As DataTable
            dt = SystemDB.OpravneniUzivateleKProvozumCteni(uUzivatel)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Out.Add(CShort(dr("IDProvoz")))
                Next
            End If
        End If

        Return Out
    End Function

    ''' <summary>
    ''' Same pattern as DejProvozyCteni, but for read access to bloky. The block IDs are still read
    ''' from the IDProvoz column.
    ''' </summary>
    Public Shared Function DejBlokyCteni() As ObservableCollection(Of Short)
        Dim Out As New ObservableCollection(Of Short)
        Dim uUzivatel As clsUzivatel = clsJadroISKAM.GetJadro.PrihlasenyUzivatel

        If uUzivatel IsNot Nothing Then
            Dim dt As DataTable
            dt = SystemDB.OpravneniUzivateleKBlokumCteni(uUzivatel)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Out.Add(CShort(dr("IDProvoz")))
                Next
            End If
        End If

        Return Out
    End Function

    ''' <summary>
    ''' Starts from the user's readable bloky in the database, then appends each blok-type provoz
    ''' from the terminal's UbytovaniProBlokyKolekce that is not yet present. The terminal part runs
    ''' even when nobody is logged in. Example: the database returns {4, 9}, and the terminal holds
    ''' bloky 9 and 12 plus a non-blok 15; the result is {4, 9, 12}.
    ''' </summary>
    Public Shared Function DejBlokyCteniKomplet() As ObservableCollection(Of Short)
        Dim Out As New ObservableCollection(Of Short)
        Dim uUzivatel As clsUzivatel = clsJadroISKAM.GetJadro.PrihlasenyUzivatel
        Dim uProvoz As clsProvoz

        If uUzivatel IsNot Nothing Then
            Dim dt As DataTable
            dt = SystemDB.OpravneniUzivateleKBlokumCteni(uUzivatel)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Out.Add(CShort(dr("IDProvoz")))
                Next
            End If
        End If

        If clsJadroISKAM.GetJadro.Terminal.UbytovaniProBlokyKolekce.Count > 0 Then
            For Each uProvoz In clsJadroISKAM.GetJadro.Terminal.UbytovaniProBlokyKolekce
                ' Contains is a linear scan of Out, so it keeps each terminal blok from being
                ' added twice. Database IDs are not deduplicated among themselves.
                If uProvoz.IDkTypyProvozu = TypyProvozu.Blok And Not Out.Contains(uProvoz.ID) Then
                    Out.Add(uProvoz.ID)
                End If
            Next
        End If

        Return Out
    End Function

    ''' <summary>
    ''' Read-access provoz IDs for the given user rather than the logged-in one; a null user gives
    ''' an empty collection.
    ''' </summary>
    Public Shared Function DejProvozyCteni(Uzivatel As clsUzivatel) As ObservableCollection(Of Short)
        Dim Out As New ObservableCollection(Of Short)

        If Uzivatel IsNot Nothing Then
            Dim dt As DataTable
            dt = SystemDB.OpravneniUzivateleKProvozumCteni(Uzivatel)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Out.Add(CShort(dr("IDProvoz")))
                Next
            End If
        End If

        Return Out
    End Function

    ''' <summary>
    ''' Write-access counterpart of DejProvozyCteni for the logged-in user.
    ''' </summary>
    Public Shared Function DejProvozyZapis() As ObservableCollection(Of Short)
        Dim Out As New ObservableCollection(Of Short)
        Dim uUzivatel As clsUzivatel = clsJadroISKAM.GetJadro.PrihlasenyUzivatel

        If uUzivatel IsNot Nothing Then
            Dim dt As DataTable
            dt = SystemDB.OpravneniUzivateleKProvozumZapis(uUzivatel)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Out.Add(CShort(dr("IDProvoz")))
                Next
            End If
        End If

        Return Out
    End Function

    ''' <summary>
    ''' Write-access counterpart of DejBlokyCteni for the logged-in user.
    ''' </summary>
    Public Shared Function DejBlokyZapis() As ObservableCollection(Of Short)
        Dim Out As New ObservableCollection(Of Short)
        Dim uUzivatel As clsUzivatel = clsJadroISKAM.GetJadro.PrihlasenyUzivatel

        If uUzivatel IsNot Nothing Then
            Dim dt As DataTable
            dt = SystemDB.OpravneniUzivateleKBlokumZapis(uUzivatel)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Out.Add(CShort(dr("IDProvoz")))
                Next
            End If
        End If

        Return Out
    End Function

    ''' <summary>
    ''' Write-access counterpart of DejBlokyCteniKomplet, merging in terminal bloky the same way.
    ''' </summary>
    Public Shared Function DejBlokyZapisKomplet() As ObservableCollection(Of Short)
        Dim Out As New ObservableCollection(Of Short)
        Dim uUzivatel As clsUzivatel = clsJadroISKAM.GetJadro.PrihlasenyUzivatel
        Dim uProvoz As clsProvoz

        If uUzivatel IsNot Nothing Then
            Dim dt As DataTable
            dt = SystemDB.OpravneniUzivateleKBlokumZapis(uUzivatel)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Out.Add(CShort(dr("IDProvoz")))
                Next
            End If
        End If

        If clsJadroISKAM.GetJadro.Terminal.UbytovaniProBlokyKolekce.Count > 0 Then
            For Each uProvoz In clsJadroISKAM.GetJadro.Terminal.UbytovaniProBlokyKolekce
                If uProvoz.IDkTypyProvozu = TypyProvozu.Blok And Not Out.Contains(uProvoz.ID) Then
                    Out.Add(uProvoz.ID)
                End If
            Next
        End If

        Return Out
    End Function

    ''' <summary>
    ''' Write-access provoz IDs for the given user; a null user gives an empty collection.
    ''' </summary>
    Public Shared Function DejProvozyZapis(Uzivatel As clsUzivatel) As ObservableCollection(Of Short)
        Dim Out As New ObservableCollection(Of Short)

        If Uzivatel IsNot Nothing Then
            Dim dt As DataTable
            dt = SystemDB.OpravneniUzivateleKProvozumZapis(Uzivatel)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Out.Add(CShort(dr("IDProvoz")))
                Next
            End If
        End If

        Return Out
    End Function

    ''' <summary>
    ''' Konstruktor pouze pro zdědění. Nikdy ho nevolej!
    ''' </summary>
    ''' <remarks></remarks>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID As Short
        Get
            Return CShort(MyBase.Item("ID"))
        End Get
    End Property

    Public ReadOnly Property kTypyOpravneni As ReadOnlyCollection(Of clsPopisEnumu(Of TypyOpravneni))
        Get
            Return colTypyOpravneni.DejKolekci
        End Get
    End Property

    Public ReadOnly Property TypyOpravneniPopis As String
        Get
            Dim uZaznam As clsPopisEnumu(Of TypyOpravneni)
            ' SingleOrDefault throws if more than one description shares the ID. When none
            ' matches, the getter falls through to the empty string.
            uZaznam = (From P As clsPopisEnumu(Of TypyOpravneni) In kTypyOpravneni Where P.ID = IDkTypyOpravneni).SingleOrDefault
            If uZaznam IsNot Nothing Then Return uZaznam.Popis
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' The column holds the enum as a single character. The getter returns that character's code,
    ''' and the setter stores Chr of the byte, so value 2 is stored as Chr(2) and read back as 2.
    ''' </summary>
    Public Property IDkTypyOpravneni As TypyOpravneni
        Get
            Return CByte(Asc(Me.Item("IDkTypyOpravneni")))
        End Get
        Set(value As TypyOpravneni)
            Item("IDkTypyOpravneni") = Chr(CByte(value))
        End Set
    End Property

    Public Property Provoz As clsProvoz
        Get
            ' The setter writes DBNull.Value when given Nothing; the getter resolves a stored ID
            ' through colProvozy.
            If MyBase.Item("IDProvozy") Is Nothing Then Return Nothing
            Return colProvozy.GetItem(CShort(MyBase.Item("IDProvozy")))
        End Get
        Set(value As clsProvoz)
            If value Is Nothing Then
                MyBase.Item("IDProvozy") = DBNull.Value
            Else
                MyBase.Item("IDProvozy") = value.ID
            End If
        End Set
    End Property

    Public Property Uzivatel As clsUzivatel
        Get
            If MyBase.Item("IDUzivatele") Is Nothing Then
                Return Nothing
            Else
                Return colUzivatele.GetItem(CShort(MyBase.Item("IDUzivatele")))
            End If
        End Get
        Set(value As clsUzivatel)
            If value Is Nothing Then
                MyBase.Item("IDUzivatele") = System.DBNull.Value
            Else
                MyBase.Item("IDUzivatele") = value.ID
            End If
        End Set
    End Property

    Public Property UzivateleSkupina As clsUzivateleSkupina
        Get
            If MyBase.Item("IDUzivateleSkupiny") Is Nothing Then
                Return Nothing
            Else
                Return colUzivateleSkupiny.GetItem(CShort(MyBase.Item("IDUzivateleSkupiny")))
            End If
        End Get
        Set(value As clsUzivateleSkupina)
            ' Same convention as Provoz and Uzivatel: Nothing is stored as DBNull, otherwise the
            ' group's ID.
            If value Is Nothing Then MyBase.Item("IDUzivateleSkupiny") = System.DBNull.Value Else MyBase.Item("IDUzivateleSkupiny") = value.ID
        End Set
    End Property

    Public ReadOnly Property Zmeneno As DateTime
        Get
            Return CDate(Me.Item("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            ' Resolves the ID stored in Zmenil through colUzivatele.
            Return colUzivatele.GetItem(CShort(Me.Item("Zmenil")))
        End Get
    End Property

    ''' <summary>
    ''' Maps a changed column to the property names that depend on it. A change to IDkTypyOpravneni
    ''' affects both the enum and its text description, ID columns map to their object properties,
    ''' and any other column maps to itself.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDkTypyOpravneni"
                Return {"IDkTypyOpravneni", "TypyOpravneniPopis"}
            Case "IDProvozy"
                Return {"Provoz"}
            Case "IDUzivatele"
                Return {"Uzivatel"}
            Case "IDUzivateleSkupiny"
                Return {"UzivateleSkupina"}
            Case Else
                Return {ColumnName}
        End Select
    End Function

    ''' <summary>
    ''' Holds maximum text lengths for columns. The Friend constructor limits creation to this
    ''' assembly, here the single shared mDelky.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property IDkTypyOpravneni As Integer
            Get
                ' One character, matching how IDkTypyOpravneni is stored as a single Chr.
                Return 1
            End Get
        End Property
    End Class
End Class
