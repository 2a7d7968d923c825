' Moves a batch of requests (Zadosti) to a new decision state: undecided, satisfied or rejected.
' Each method builds one T-SQL batch as text and runs it through RemoteDB.SQLDS. Each method
' follows the same path: it loads the passed IDs into the table variable @PredaneZadosti, removes
' those that may not change, updates the rest, and records the touched IDs with OUTPUT. The result
' sets come back in a fixed order: index 0 for requests and index 1 for accommodations
' (Ubytovani). They are passed to TableBasedCollection.UpdateSharedTable for clsZadost and
' clsUbytovani, so the SELECT order in the batch must match the table indexes read afterwards.
Imports System.Collections.ObjectModel
Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Public Class HotelDB
    Inherits DBBase

    ''' <summary>
    ''' nastavi dane zadosti na stav "nerozhodnuta", odstrani pridelene koleje.
    ''' Pokud uz k danym zadostem existuji ubytovani, odpoji se vazba na zadost (ubytovani se neodstrani)
    ''' </summary>
    ''' <param name="ZadostiIDs">Kolekce IDček žádostí v pořadí, v jakém se zpracovávaly (kvůli správě pořadí v editačním boxu na serveru)</param>
    ''' <param name="ZeStavu">Pokud je vyplněno, vybere jen ty žádosti které jsou v tomo stavu. Jinak vybere žádosti ve všech stavech</param>
    Friend Shared Sub ZadostiNaNerozhodnute(
        ByVal Poradnik As clsPoradnik,
        ByVal ZadostiIDs As ObservableCollection(Of Integer),
        ByVal ZeStavu As StavyZadosti?)
        Dim sb As New Text.StringBuilder
        Dim databaze = clsPripojeni.ActualSystemCatalog

        ' Stays empty when ZeStavu is Nothing, and then no state filter is appended to the DELETE
        ' below. Otherwise it holds the one-letter state code stored in Zadosti.IDkStavyZadosti.
        Dim ZeStavuDB = ""
        If ZeStavu Is Nothing Then
        Else
            Select Case ZeStavu
                Case StavyZadosti.Nerozhodnuta
                    ZeStavuDB = "N"
                Case StavyZadosti.PredbezneUspokojena
                    ZeStavuDB = "P"
                Case StavyZadosti.Uspokojena
                    ZeStavuDB = "U"
                Case StavyZadosti.Zrusena
                    ZeStavuDB = "X"
                Case StavyZadosti.Zamitnuta
                    ZeStavuDB = "Z"
                Case Else
            End Select
        End If


        ' The user ID and the Poradnik ID are written into the batch as literals, so the whole
        ' script can run as a single text command.
        sb.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " & common.clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " & CStr(Poradnik.ID))

        ' @PredaneZadosti holds the candidate IDs. @ZmeneneZadosti and @ZmeneneUbytovani collect
        ' the rows actually updated, through OUTPUT, and are the ones selected back at the end.
        sb.AppendLine("DECLARE @PredaneZadosti AS TABLE(ID INT)")
        sb.AppendLine("DECLARE @ZmeneneZadosti AS TABLE(ID INT)")
        sb.AppendLine("DECLARE @ZmeneneUbytovani AS TABLE(ID INT)")
        sb.AppendLine("")

        sb.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        sb.AppendLine("INSERT INTO @PredaneZadosti VALUES")

        Dim citac As Integer = 1
        ' A single INSERT ... VALUES in SQL Server accepts at most 1000 row constructors, so a new
        ' INSERT is started whenever citac is a multiple of 1000. With citac starting at 1, items
        ' 1–999 go into the first statement, and item 1000 starts the second statement, which
        ' takes items 1000–1999.
        For Each IDZadosti In ZadostiIDs
            If citac Mod 1000 = 0 Then
                sb.AppendLine("")
                sb.AppendLine("")
                sb.AppendLine("INSERT INTO @PredaneZadosti VALUES")
                sb.Append("(" & IDZadosti & ")")
            Else
                ' Inside one INSERT statement, every row except the leading one needs a comma. The
                ' element equal to the collection's first ID is written without a comma.
                If IDZadosti = ZadostiIDs.First Then
                    sb.Append("(" & IDZadosti & ")")
                Else
                    sb.Append(",(" & IDZadosti & ")")
                End If
            End If
            citac += 1
        Next
        '''zruším všechny vybrané žádosti které nelze editovat
        sb.AppendLine("")
        ' Removes the requests that already have a live accommodation (Zruseno IS NULL). When
        ' ZeStavu is given, it also removes those whose current state differs from it. Only what
        ' is left is updated.
        sb.AppendLine("DELETE PZ")
        sb.AppendLine("FROM @PredaneZadosti PZ")
        sb.AppendLine("INNER JOIN Zadosti Z ON PZ.ID=Z.ID")
        sb.AppendLine("LEFT JOIN Ubytovani U ON U.IDZadosti=Z.ID AND U.Zruseno IS NULL")
        sb.AppendLine("WHERE U.ID IS NOT NULL")
        ' Appended without a line break, so the OR condition joins the WHERE clause of the DELETE
        ' above.
        If Not ZeStavu Is Nothing Then
            sb.Append(" OR Z.IDkStavyZadosti<>'" & ZeStavuDB & "'")
        End If

        sb.AppendLine("")
        sb.AppendLine("--zmenim stav predanych zadosti a zrusim pridelenou kolej")
        sb.AppendLine("UPDATE Z")
        ' Returns the request to state 'N' and clears the allocated dormitory and the satisfaction
        ' time. OUTPUT records each updated ID for the result set read back later.
        sb.AppendLine("SET Z.IDkStavyZadosti='N', Z.IDProvozyPridKolej=NULL, Z.Uspokojeno=NULL, Z.Zmeneno=GETDATE(), Z.Zmenil=@IDUzivatele")
        sb.AppendLine("OUTPUT inserted.ID INTO @ZmeneneZadosti")
        sb.AppendLine("FROM @PredaneZadosti PZ")
        sb.AppendLine("INNER JOIN Zadosti Z ON Z.ID=PZ.ID")

        sb.AppendLine("")
        sb.AppendLine("--(nemelo by nastat) pokud uz existuje k predbezne uspokojene zadosti ubytovani, zrusim mu vazbu na zadost")
        ' Requests with a live accommodation were already removed from @PredaneZadosti, so this
        ' join can only reach accommodations whose Zruseno is set. Those rows lose their link to
        ' the request but are not deleted.
        sb.AppendLine("UPDATE U")
        sb.AppendLine("SET U.IDZadosti=NULL, U.Zmeneno=GETDATE(), U.Zmenil=@IDUzivatele")
        sb.AppendLine("OUTPUT inserted.ID INTO @ZmeneneUbytovani")
        sb.AppendLine("FROM Ubytovani U")
        sb.AppendLine("INNER JOIN @PredaneZadosti PZ ON PZ.ID=U.IDZadosti")


        sb.AppendLine("")
        ' These two SELECTs produce Tables(0) and Tables(1) in that order, and the code after
        ' SQLDS relies on that order.
        sb.AppendLine("SELECT ID FROM @ZmeneneZadosti")
        sb.AppendLine("")
        sb.AppendLine("SELECT ID FROM @ZmeneneUbytovani")


        Dim ds As DataSet = RemoteDB.SQLDS(sb.ToString)
        If Not ds Is Nothing Then
            ' Refreshes the shared in-memory tables only when some row actually changed, so an
            ' empty result leaves the cached collections untouched.
            If ds.Tables(0) IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
                TableBasedCollection(Of clsZadost, Integer).UpdateSharedTable(ds.Tables(0))
            End If
            If ds.Tables(1) IsNot Nothing AndAlso ds.Tables(1).Rows.Count > 0 Then
                TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(ds.Tables(1))
            End If
        End If
    End Sub

    ''' <summary>
    ''' nastavi dane zadosti na stav "uspokojena"
    ''' </summary>
    ''' <param name="ZadostiIDs">Kolekce IDček žádostí v pořadí, v jakém se zpracovávaly (kvůli správě pořadí v editačním boxu na serveru)</param>
    ''' <param name="ZeStavu">Pokud je vyplněno, vybere jen ty žádosti které jsou v tomo stavu. Jinak vybere žádosti ve všech stavech</param>
    Friend Shared Sub ZadostiNaUspokojene(
        ByVal Poradnik As clsPoradnik,
        ByVal ZadostiIDs As ObservableCollection(Of Integer),
        ByVal ZeStavu As StavyZadosti?)
        Dim sb As New Text.StringBuilder
        Dim databaze = clsPripojeni.ActualSystemCatalog

        ' Same state-code mapping as in ZadostiNaNerozhodnute. An empty value means no state
        ' filter is added.
        Dim ZeStavuDB = ""
        If ZeStavu Is Nothing Then
        Else
            Select Case ZeStavu
                Case StavyZadosti.Nerozhodnuta
                    ZeStavuDB = "N"
                Case StavyZadosti.PredbezneUspokojena
                    ZeStavuDB = "P"
                Case StavyZadosti.Uspokojena
                    ZeStavuDB = "U"
                Case StavyZadosti.Zrusena
                    ZeStavuDB = "X"
                Case StavyZadosti.Zamitnuta
                    ZeStavuDB = "Z"
                Case Else
            End Select
        End If


        sb.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " & common.clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " & CStr(Poradnik.ID))

        sb.AppendLine("DECLARE @PredaneZadosti AS TABLE(ID INT)")
        sb.AppendLine("DECLARE @ZmeneneZadosti AS TABLE(ID INT)")
        sb.AppendLine("DECLARE @VytvoreneRezervace AS TABLE(ID INT)")
        sb.AppendLine("")

        sb.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        sb.AppendLine("INSERT INTO @PredaneZadosti VALUES")

        ' Same batching into INSERT statements of at most 1000 rows each as in
        ' ZadostiNaNerozhodnute.
        Dim citac As Integer = 1
        For Each IDZadosti In ZadostiIDs
            If citac Mod 1000 = 0 Then
                sb.AppendLine("")
                sb.AppendLine("")
                sb.AppendLine("INSERT INTO @PredaneZadosti VALUES")
                sb.Append("(" & IDZadosti & ")")
            Else
                If IDZadosti = ZadostiIDs.First Then
                    sb.Append("(" & IDZadosti & ")")
                Else
                    sb.Append(",(" & IDZadosti & ")")
                End If
            End If
            citac += 1
        Next
        '''zruším všechny vybrané žádosti které nelze editovat
        sb.AppendLine("")
        ' Same filtering as before. Requests with a live accommodation, or not in the requested
        ' source state, are left out.
        sb.AppendLine("DELETE PZ")
        sb.AppendLine("FROM @PredaneZadosti PZ")
        sb.AppendLine("INNER JOIN Zadosti Z ON PZ.ID=Z.ID")
        sb.AppendLine("LEFT JOIN Ubytovani U ON U.IDZadosti=Z.ID AND U.Zruseno IS NULL")
        sb.AppendLine("WHERE U.ID IS NOT NULL")
        If Not ZeStavu Is Nothing Then
            sb.Append(" OR Z.IDkStavyZadosti<>'" & ZeStavuDB & "'")
        End If

        sb.AppendLine("")
        sb.AppendLine("--zmenim stav predanych zadosti")
        sb.AppendLine("UPDATE Z")
        ' Marks the request as satisfied ('U') and stamps Uspokojeno with the current time. Unlike
        ' the other two methods, it keeps the allocated dormitory.
        sb.AppendLine("SET Z.IDkStavyZadosti='U', Z.Uspokojeno=GETDATE(), Z.Zmeneno=GETDATE(), Z.Zmenil=@IDUzivatele")
        sb.AppendLine("OUTPUT inserted.ID INTO @ZmeneneZadosti")
        sb.AppendLine("FROM @PredaneZadosti PZ")
        sb.AppendLine("INNER JOIN Zadosti Z ON Z.ID=PZ.ID")

        sb.AppendLine("")
        ' The load command is extended with an AND condition, so it must end in a WHERE clause. It
        ' returns the full rows of the changed requests as the first result set instead of bare
        ' IDs.
        sb.AppendLine(TableBasedCollection(Of clsZadost, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @ZmeneneZadosti)")

        ' Reservations for preferred rooms are created only when the hotel parameter
        ' IgnorPrefPokoj is False. Otherwise the batch returns only one result set.
        If clsParametr.Hotel.IgnorPrefPokoj.Hodnota = False Then
            '''vytvorim ubytovani z Nerezervace tam kde je preferovany pokoj volny
            sb.AppendLine("")
            sb.AppendLine("--vytvorim rezervace ubytovanim, ktere maji zadany preferovany pokoj")
            ' Creates one accommodation of type 'R' for each changed request of this Poradnik that
            ' is in state 'U', has no live accommodation and has a preferred room. The price is
            ' first inserted as 0 and recalculated below.
            sb.AppendLine("INSERT INTO Ubytovani(IDKlienti, IDTypyOsob, IDProvozyBlok, IDKapacity, IDPokoje, Zacatek, Konec, Cena, IDkTypyUbytovani, IDZadosti, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
            sb.AppendLine("OUTPUT inserted.ID INTO @VytvoreneRezervace")
            ' A null PlanOd or PlanDo falls back to the Poradnik's Zacatek or Konec. The same
            ' fallback dates are passed to dbo.ObsazenoNaPokoji, so occupancy is checked for
            ' exactly the period being booked.
            sb.AppendLine("SELECT Z.IDKlienti, POR.IDTypyOsob, POK.IDProvozyBlok, POK.IDKapacity ,Z.IDPokojePref, ISNULL(Z.PlanOd, POR.Zacatek), ISNULL(Z.PlanDo, POR.Konec), 0, 'R', Z.ID, @IDUzivatele, GETDATE(), @IDUzivatele, GETDATE()")
            sb.AppendLine("FROM Zadosti Z")
            sb.AppendLine("LEFT JOIN Ubytovani U ON U.IDZadosti=Z.ID AND U.Zruseno IS NULL")
            sb.AppendLine("INNER JOIN Poradniky POR ON POR.ID=Z.IDPoradniky")
            sb.AppendLine("INNER JOIN Pokoje POK ON POK.ID=Z.IDPokojePref")
            ' The CROSS APPLY returns a row only when the room's price group has more beds (Luzek)
            ' than dbo.ObsazenoNaPokoji reports for the period. Otherwise the request is dropped
            ' from the insert. For example, Luzek 2 with occupancy 2 creates nothing, while
            ' occupancy 1 creates a reservation.
            sb.AppendLine("CROSS APPLY (	SELECT KAP.ID")
            sb.AppendLine("				FROM Kapacity KAP")
            sb.AppendLine("				INNER JOIN CenoveSkupiny CS ON KAP.IDCenoveSkupiny=CS.ID")
            sb.AppendLine("				WHERE KAP.ID=POK.IDKapacity AND CS.Luzek>dbo.ObsazenoNaPokoji(POK.ID, ISNULL(Z.PlanOd, POR.Zacatek),ISNULL(Z.PlanDo, POR.Konec))) OBS")
            sb.AppendLine("WHERE U.ID IS NULL AND Z.IDkStavyZadosti='U' AND Z.IDPoradniky=@IDPoradnik AND Z.ID IN (SELECT ID FROM @ZmeneneZadosti)")

            sb.AppendLine("")

            sb.AppendLine("--prepocitam cenu prave vytvorenym ubytovanim")
            ' dbo.VypoctiCenuUbytovani takes the accommodation ID, so the price can only be
            ' computed after the row exists. That is why the insert writes 0 first.
            sb.AppendLine("UPDATE U")
            sb.AppendLine("SET U.Cena=dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, U.Konec)")
            sb.AppendLine("FROM Ubytovani U")
            sb.AppendLine("INNER JOIN @VytvoreneRezervace VR ON VR.ID=U.ID")

            ' Returns the full rows of the new reservations as the second result set. Only this
            ' branch produces it.
            sb.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @VytvoreneRezervace)")
        End If

        ' Tables(0) carries the changed requests, and Tables(1) carries the new reservations when
        ' the preferred-room branch ran.
        Dim ds As DataSet = RemoteDB.SQLDS(sb.ToString)
        If Not ds Is Nothing Then
            If ds.Tables(0) IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
                TableBasedCollection(Of clsZadost, Integer).UpdateSharedTable(ds.Tables(0))
            End If
            ' The Tables.Count check is needed here because, with IgnorPrefPokoj set, the batch
            ' yields only one result set.
            If ds.Tables.Count > 1 AndAlso ds.Tables(1) IsNot Nothing AndAlso ds.Tables(1).Rows.Count > 0 Then
                TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(ds.Tables(1))
            End If
        End If
    End Sub

    ''' <summary>
    ''' nastavi dane zadosti na stav "zamitnuta", odstrani pridelene koleje.
    ''' Pokud uz k danym zadostem existuji ubytovani, odpoji se vazba na zadost (ubytovani se neodstrani)
    ''' </summary>
    ''' <param name="ZadostiIDs">Kolekce IDček žádostí v pořadí, v jakém se zpracovávaly (kvůli správě pořadí v editačním boxu na serveru)</param>
    ''' <param name="ZeStavu">Pokud je vyplněno, vybere jen ty žádosti které jsou v tomo stavu. Jinak vybere žádosti ve všech stavech</param>
    Friend Shared Sub ZadostiNaZamitnute(
        ByVal Poradnik As clsPoradnik,
        ByVal ZadostiIDs As ObservableCollection(Of Integer),
        ByVal ZeStavu As StavyZadosti?,
        ByVal Poznamka As String)
        Dim sb As New Text.StringBuilder
        Dim databaze = clsPripojeni.ActualSystemCatalog

        ' Same state-code mapping as in the other two methods.
        Dim ZeStavuDB = ""
        If ZeStavu Is Nothing Then
        Else
            Select Case ZeStavu
                Case StavyZadosti.Nerozhodnuta
                    ZeStavuDB = "N"
                Case StavyZadosti.PredbezneUspokojena
                    ZeStavuDB = "P"
                Case StavyZadosti.Uspokojena
                    ZeStavuDB = "U"
                Case StavyZadosti.Zrusena
                    ZeStavuDB = "X"
                Case StavyZadosti.Zamitnuta
                    ZeStavuDB = "Z"
                Case Else
            End Select
        End If


        sb.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " & common.clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " & CStr(Poradnik.ID))

        sb.AppendLine("DECLARE @PredaneZadosti AS TABLE(ID INT)")
        sb.AppendLine("DECLARE @ZmeneneZadosti AS TABLE(ID INT)")
        sb.AppendLine("DECLARE @ZmeneneUbytovani AS TABLE(ID INT)")
        ' A longer Poznamka is truncated to 300 characters when it is assigned to this
        ' VARCHAR(300) variable.
        sb.AppendLine("DECLARE @Poznamka AS VARCHAR(300)")
        sb.AppendLine("")

        sb.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        sb.AppendLine("INSERT INTO @PredaneZadosti VALUES")

        ' Same batching into INSERT statements of at most 1000 rows each.
        Dim citac As Integer = 1
        For Each IDZadosti In ZadostiIDs
            If citac Mod 1000 = 0 Then
                sb.AppendLine("")
                sb.AppendLine("")
                sb.AppendLine("INSERT INTO @PredaneZadosti VALUES")
                sb.Append("(" & IDZadosti & ")")
            Else
                If IDZadosti = ZadostiIDs.First Then
                    sb.Append("(" & IDZadosti & ")")
                Else
                    sb.Append(",(" & IDZadosti & ")")
                End If
            End If
            citac += 1
        Next
        '''zruším všechny vybrané žádosti které nelze editovat
        sb.AppendLine("")
        ' Same filtering of requests that may not change, as in the other two methods.
        sb.AppendLine("DELETE PZ")
        sb.AppendLine("FROM @PredaneZadosti PZ")
        sb.AppendLine("INNER JOIN Zadosti Z ON PZ.ID=Z.ID")
        sb.AppendLine("LEFT JOIN Ubytovani U ON U.IDZadosti=Z.ID AND U.Zruseno IS NULL")
        sb.AppendLine("WHERE U.ID IS NOT NULL")
        If Not ZeStavu Is Nothing Then
            sb.Append(" OR Z.IDkStavyZadosti<>'" & ZeStavuDB & "'")
        End If

        sb.AppendLine("")
        ' vlozit stays empty when no note is given, so the request's existing Poznamka is left
        ' untouched.
        Dim vlozit As String = ""
        If Not String.IsNullOrEmpty(Poznamka) Then
            sb.AppendLine("SET @Poznamka = " & common.clsSQLDatabase.NotNull(Poznamka))
            ' The new note is appended after the existing one, separated by CHAR(10)+CHAR(13). A
            ' null existing note makes ISNULL yield an empty prefix, so the result is just the new
            ' text.
            vlozit = "Poznamka=ISNULL(Z.Poznamka+CHAR(10)+CHAR(13),'')+@Poznamka, "
        End If

        sb.AppendLine("")
        sb.AppendLine("--zmenim stav predanych zadosti a zrusim pridelenou kolej")
        sb.AppendLine("UPDATE Z")
        ' Sets state 'Z' and clears the allocated dormitory and the satisfaction time. The
        ' optional note fragment is spliced into the SET list before Uspokojeno.
        sb.AppendLine("SET Z.IDkStavyZadosti='Z', Z.IDProvozyPridKolej=NULL, " & vlozit & "Z.Uspokojeno=NULL, Z.Zmeneno=GETDATE(), Z.Zmenil=@IDUzivatele")
        sb.AppendLine("OUTPUT inserted.ID INTO @ZmeneneZadosti")
        sb.AppendLine("FROM @PredaneZadosti PZ")
        sb.AppendLine("INNER JOIN Zadosti Z ON Z.ID=PZ.ID")

        sb.AppendLine("")
        sb.AppendLine("--(nemelo by nastat) pokud uz existuje k zadosti ubytovani, zrusim mu vazbu na zadost")
        ' As in ZadostiNaNerozhodnute, only accommodations with Zruseno set can still match here.
        ' They keep existing but lose the link to the request.
        sb.AppendLine("UPDATE U")
        sb.AppendLine("SET U.IDZadosti=NULL, U.Zmeneno=GETDATE(), U.Zmenil=@IDUzivatele")
        sb.AppendLine("OUTPUT inserted.ID INTO @ZmeneneUbytovani")
        sb.AppendLine("FROM Ubytovani U")
        sb.AppendLine("INNER JOIN @PredaneZadosti PZ ON PZ.ID=U.IDZadosti")


        sb.AppendLine("")
        sb.AppendLine("SELECT ID FROM @ZmeneneZadosti")
        sb.AppendLine("")
        sb.AppendLine("SELECT ID FROM @ZmeneneUbytovani")

        ' The two trailing SELECTs make Tables(0) the changed requests and Tables(1) the unlinked
        ' accommodations. Each table is passed to its shared collection only when it has rows.
        Dim ds As DataSet = RemoteDB.SQLDS(sb.ToString)
        If Not ds Is Nothing Then
            If ds.Tables(0) IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
                TableBasedCollection(Of clsZadost, Integer).UpdateSharedTable(ds.Tables(0))
            End If
            If ds.Tables(1) IsNot Nothing AndAlso ds.Tables(1).Rows.Count > 0 Then
                TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(ds.Tables(1))
            End If
        End If
    End Sub


End Class
