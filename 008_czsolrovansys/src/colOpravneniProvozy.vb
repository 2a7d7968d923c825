Option Explicit On
Option Strict On

Imports cz.solrovan.common

''' <summary>
''' Shared access rights of users and user groups to production units, keyed by a Short ID.
''' Reads go to the shared in-memory table, writes go through SystemDB.
''' </summary>
Public Class colOpravneniProvozy
    Inherits TableBasedCollection(Of clsOpravneniProvozy, Short)

    ''' <summary>
    ''' Událost ohlašující smazání specifického opravnění uživatele.
    ''' </summary>
    Public Shared Event Opravneni_Smazano(Uzivatel As clsUzivatel, Provoz As clsProvoz)
    ''' <summary>
    ''' Událost hlásící smazání opravnění všech provozů u daného uživatele.
    ''' </summary>
    Public Shared Event OpravneniProVsechnyProvozy_Smazano(Uzivatel As clsUzivatel)

    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub

    ''' <summary>
    ''' Metoda pro přístup k opravněním uživatele v závodě
    ''' </summary>
    ''' <param name="Skupina">Uživatelská skupina</param>
    ''' <param name="Provoz">Provoz</param>
    ''' <returns>Typ přístupu uživatelské skupiny k daném provozu</returns>
    Public Shared Function DejPravo(Skupina As clsUzivateleSkupina, Provoz As clsProvoz) As TypyOpravneni
        If (Skupina Is Nothing) OrElse (Provoz Is Nothing) Then
            Return TypyOpravneni.Zadna
        End If

        ' The filter is built from the two IDs. Only the first matching row is used, so a
        ' duplicate pair yields whichever row Select returns first.
        Dim R() As DataRow = SharedDataTable.Select("IDProvozy=" & Provoz.ID & " AND IDUzivateleSkupiny=" & Skupina.ID)

        If R.Length > 0 Then
            ' The row ID is narrowed with CShort because the collection is keyed by Short.
            Dim Opravneni As clsOpravneniProvozy = GetItem(CShort(R(0)("ID")))
            Return Opravneni.IDkTypyOpravneni
        Else
            Return TypyOpravneni.Zadna
        End If
    End Function
    ''' <summary>
    ''' Metoda pro přístup k opravněním uživatele v závodě
    ''' </summary>
    ''' <param name="Uzivatel">Uživatel</param>
    ''' <param name="Provoz">Provoz</param>
    ''' <returns>Typ přístupu uživatele k danému provozu.</returns>
    ''' <remarks>
    ''' Pokud opravnění neexistuje, vrací Nothing!
    ''' </remarks>
    Public Shared Function DejPravo(Uzivatel As clsUzivatel, Provoz As clsProvoz) As TypyOpravneni?
        ' This overload returns Nothing rather than Zadna, so callers can tell "no row for
        ' this user" apart from an explicit Zadna.
        If (Uzivatel Is Nothing) OrElse (Provoz Is Nothing) Then
            Return Nothing
        End If

        Dim R() As DataRow = SharedDataTable.Select("IDProvozy=" & Provoz.ID & " AND IDUzivatele=" & Uzivatel.ID)

        If R.Length > 0 Then
            Dim Opravneni As clsOpravneniProvozy = GetItem(CShort(R(0)("ID")))
            Return Opravneni.IDkTypyOpravneni
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Nastavuje nové opravnění ke specifickému provozu.
    ''' </summary>
    ''' <param name="Skupina">Uživatelská skupina</param>
    ''' <param name="Provoz">Provoz</param>
    ''' <param name="SoucasneOpravneni">Současný typ opravnění v daném závodě</param>
    Public Shared Sub NastavPravo(Skupina As clsUzivateleSkupina, Provoz As clsProvoz, SoucasneOpravneni As TypyOpravneni)
        If (Skupina Is Nothing) OrElse (Provoz Is Nothing) Then
            Return
        End If

        ' Each call moves one step in a cycle: Zadna to Cteni to CteniAZapis, and back to
        ' Zadna. Any other value also falls to Zadna. Only the database is written here, not
        ' the shared table.
        Dim NoveOpravneni As TypyOpravneni

        ' Přepočet ze současného typu oprávnění na následující typ oprávnění
        Select Case SoucasneOpravneni
            Case TypyOpravneni.Zadna
                NoveOpravneni = TypyOpravneni.Cteni

            Case TypyOpravneni.Cteni
                NoveOpravneni = TypyOpravneni.CteniAZapis

            Case Else
                NoveOpravneni = TypyOpravneni.Zadna
        End Select

        ' Aktualizace v DB
        SystemDB.NastavOpravneniKProvozu(Skupina, Provoz, NoveOpravneni)
    End Sub
    ''' <summary>
    ''' Nastavuje nové opravnění ke specifickému provozu.
    ''' </summary>
    ''' <param name="Uzivatel">Uživatel</param>
    ''' <param name="Provoz">Provoz</param>
    ''' <param name="SoucasneOpravneni">Současný typ opravnění pro daný závod</param>
    Public Shared Sub NastavPravo(Uzivatel As clsUzivatel, Provoz As clsProvoz, SoucasneOpravneni As TypyOpravneni?)
        If (Uzivatel Is Nothing) OrElse (Provoz Is Nothing) Then
            Return
        End If

        ' With Nothing in, Zadna is written. Zadna becomes Cteni and Cteni becomes
        ' CteniAZapis. For CteniAZapis or any other value, NoveOpravneni stays Nothing and
        ' nothing is written. The shared table is not touched here.
        Dim NoveOpravneni As TypyOpravneni?

        ' Přepočet ze současného typu oprávnění na následující typ oprávnění
        If Not SoucasneOpravneni.HasValue Then
            NoveOpravneni = TypyOpravneni.Zadna
        ElseIf SoucasneOpravneni.Value = TypyOpravneni.Zadna Then
            NoveOpravneni = TypyOpravneni.Cteni
        ElseIf SoucasneOpravneni.Value = TypyOpravneni.Cteni Then
            NoveOpravneni = TypyOpravneni.CteniAZapis
        End If

        ' Aktualizace v DB
        If NoveOpravneni.HasValue Then SystemDB.NastavOpravneniKProvozu(Uzivatel, Provoz, NoveOpravneni.Value)
    End Sub
    ''' <summary>
    ''' Nastavuje nové opravnění ke všem provozům pro specifickou uživatelskou skupinu.
    ''' </summary>
    ''' <param name="Skupina">Uživatelská skupina</param>
    ''' <param name="Opravneni">Nové opravnění pro všechny závody.</param>
    Public Shared Sub NastavPravoProVeschnyProvozy(Skupina As clsUzivateleSkupina, Opravneni As TypyOpravneni)
        If (Skupina Is Nothing) Then
            Return
        End If

        ' Aktualizace v DB
        SystemDB.NastavOpravneniKeVsemProvozum(Skupina, Opravneni)
    End Sub
    ''' <summary>
    ''' Nastavuje nové opravnění ke všem provozům pro specifického uživatele.
    ''' </summary>
    ''' <param name="Uzivatel">Uživatel</param>
    ''' <param name="Opravneni">Nové opravnění pro všechny závody.</param>
    ''' <remarks>Pro vyjimky je pak nutno nastavit provozy jednotlivě</remarks>
    Public Shared Sub NastavPravoProVeschnyProvozy(Uzivatel As clsUzivatel, Opravneni As TypyOpravneni)
        If (Uzivatel Is Nothing) Then
            Return
        End If

        ' Aktualizace v DB
        SystemDB.NastavOpravneniKeVsemProvozum(Uzivatel, Opravneni)
    End Sub
    ''' <summary>
    ''' Smaže konkrétní opravnění.
    ''' </summary>
    ''' <param name="Uzivatel">Uživatel</param>
    ''' <param name="Provoz">Provoz</param>
    Public Shared Sub SmazPravo(Uzivatel As clsUzivatel, Provoz As clsProvoz)
        If (Uzivatel Is Nothing) OrElse (Provoz Is Nothing) Then
            Return
        End If

        ' The first column of each returned row is taken as the ID to drop from the shared
        ' table. Opravneni_Smazano is raised after the loop even when no rows come back.
        Dim DT As DataTable = SystemDB.SmazOpravneniKProvozum(Uzivatel, Provoz)
        Dim R() As DataRow

        ' Aktualizace v cache.
        For Each DR As DataRow In DT.Rows
            R = SharedDataTable.Select("ID=" & clsSQLDatabase.NotNull(DR.Item(0)))

            If R.Length > 0 Then
                ' Only the first match is removed, which relies on ID being unique in the
                ' shared table.
                SharedDataTable.Rows.Remove(R(0))
                Array.Clear(R, 0, R.Length)
            End If
        Next

        ' Zraceni udalosti
        RaiseEvent Opravneni_Smazano(Uzivatel, Provoz)
    End Sub
    ''' <summary>
    ''' Smaže specifické opravnění pro všechny provozy.
    ''' </summary>
    ''' <param name="Uzivatel">Uživatel</param>
    Public Shared Sub SmazPravoProVsechnyProvozy(Uzivatel As clsUzivatel)
        If (Uzivatel Is Nothing) Then
            Return
        End If

        ' Same cache update as in SmazPravo. OpravneniProVsechnyProvozy_Smazano is raised
        ' once, after every returned ID has been handled, even when none were returned.
        Dim DT As DataTable = SystemDB.SmazOpravneniKeVsemProvozum(Uzivatel)
        Dim R() As DataRow

        ' Aktualizace v cache.
        For Each DR As DataRow In DT.Rows
            R = SharedDataTable.Select("ID=" & clsSQLDatabase.NotNull(DR.Item(0)))

            If R.Length > 0 Then
                SharedDataTable.Rows.Remove(R(0))
                Array.Clear(R, 0, R.Length)
            End If
        Next

        ' Zraceni udalosti
        RaiseEvent OpravneniProVsechnyProvozy_Smazano(Uzivatel)
    End Sub

End Class
