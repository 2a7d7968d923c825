' Builds T-SQL batches as text and runs them against lists of request IDs (Zadosti). The first
' four methods set or clear the planned from/to dates and pass the IDs of the rows they actually
' changed to the shared clsZadost table. The other three bring each client's reservation deposit
' account (type 2) up to a required amount. The money comes either from account type 0, with
' payment requests for any remaining shortfall, or from the accommodation deposit account (type
' 1). Each method copies the ID list into a table with the same 1000-row batching, then filters it
' before it writes anything.
Imports System.Text
Imports System.Collections.ObjectModel
Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Public Class HotelDB
    Inherits DBBase

#Region "Subs"

    ''' <summary>
    ''' Sets PlanOd only on requests that have none yet. The IDs of the rows changed in the database
    ''' are handed to UpdateSharedTable, so the shared clsZadost data reflects the new dates.
    ''' </summary>
    Friend Shared Sub ZadostiNastavPlanOd(ByVal Poradnik As clsPoradnik, ByVal ZadostiIDs As ObservableCollection(Of Integer), ByVal PlanOd As Date)

        Dim sb As New StringBuilder
        Dim CatalogHC As String = clsPripojeni.ActualSystemCatalog
        Dim i As Integer = 1

        sb.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " & clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " & Poradnik.ID)
        sb.AppendLine("DECLARE @PlanOd AS DATE = " & clsSQLDatabase.NotNull(PlanOd))
        sb.AppendLine("DECLARE @PredaneZadosti AS TABLE(ID INT)")
        sb.AppendLine("DECLARE @ZmeneneZadosti AS TABLE(ID INT)")
        sb.AppendLine("")
        sb.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        sb.AppendLine("INSERT INTO @PredaneZadosti VALUES")
        ' A single T-SQL VALUES list accepts at most 1000 rows, so a new INSERT starts whenever
        ' the counter reaches a multiple of 1000. Trace: IDs 1–999 go into the first INSERT, ID
        ' 1000 opens the second, and IDs 1000–1999 fill it with exactly 1000 rows.
        For Each zadost In ZadostiIDs
            If i Mod 1000 = 0 Then
                sb.AppendLine("")
                sb.AppendLine("")
                sb.AppendLine("INSERT INTO @PredaneZadosti VALUES")
                sb.Append("(" & zadost & ")")
            Else
                ' The first ID opens the first VALUES list without a leading comma, and later IDs
                ' in the same list are prefixed with one.
                If zadost = ZadostiIDs.First Then sb.Append("(" & zadost & ")") Else sb.Append(",(" & zadost & ")")
            End If
            i += 1
        Next
        sb.AppendLine("")
        sb.AppendLine("")
        sb.AppendLine("--nastavim nastaveni Plan Od tam, kde jeste zadny nastaveny neni")
        ' The WHERE PlanOd IS NULL filter keeps existing dates from being overwritten. The inner
        ' join drops passed IDs that have no row in Zadosti.
        sb.AppendLine("UPDATE Z")
        sb.AppendLine("SET Z.PlanOd=@PlanOd, Z.Zmeneno=GETDATE(), Z.Zmenil=@IDUzivatele")
        ' OUTPUT records only the rows the UPDATE really touched, and the final SELECT returns
        ' exactly those IDs to the caller.
        sb.AppendLine("OUTPUT inserted.ID INTO @ZmeneneZadosti")
        sb.AppendLine("FROM @PredaneZadosti PZ")
        sb.AppendLine("INNER JOIN Zadosti Z ON Z.ID=PZ.ID")
        sb.AppendLine("WHERE Z.PlanOd IS NULL")
        sb.AppendLine("")
        sb.AppendLine("SELECT ID FROM @ZmeneneZadosti")

        ' The result holds only changed IDs. When nothing was updated, or no table comes back, the
        ' shared collection is left alone.
        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            TableBasedCollection(Of clsZadost, Integer).UpdateSharedTable(dt)
        End If
    End Sub

    ''' <summary>
    ''' Counterpart of ZadostiNastavPlanOd for PlanDo. It fills PlanDo only where it is still NULL
    ''' and passes the changed IDs on in the same way.
    ''' </summary>
    Friend Shared Sub ZadostiNastavPlanDo(ByVal Poradnik As clsPoradnik, ByVal ZadostiIDs As ObservableCollection(Of Integer), ByVal PlanDo As Date)

        Dim sb As New StringBuilder
        Dim CatalogHC As String = clsPripojeni.ActualSystemCatalog
        Dim i As Integer = 1

        sb.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " & clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " & Poradnik.ID)
        sb.AppendLine("DECLARE @PlanDo AS DATE = " & clsSQLDatabase.NotNull(PlanDo))
        sb.AppendLine("DECLARE @PredaneZadosti AS TABLE(ID INT)")
        sb.AppendLine("DECLARE @ZmeneneZadosti AS TABLE(ID INT)")
        sb.AppendLine("")
        sb.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        sb.AppendLine("INSERT INTO @PredaneZadosti VALUES")
        For Each zadost In ZadostiIDs
            If i Mod 1000 = 0 Then
                sb.AppendLine("")
                sb.AppendLine("")
                sb.AppendLine("INSERT INTO @PredaneZadosti VALUES")
                sb.Append("(" & zadost & ")")
            Else
                If zadost = ZadostiIDs.First Then sb.Append("(" & zadost & ")") Else sb.Append(",(" & zadost & ")")
            End If
            i += 1
        Next
        sb.AppendLine("")
        sb.AppendLine("")
        sb.AppendLine("--nastavim nastaveni Plan Od tam, kde jeste zadny nastaveny neni")
        sb.AppendLine("UPDATE Z")
        sb.AppendLine("SET Z.PlanDo=@PlanDo, Z.Zmeneno=GETDATE(), Z.Zmenil=@IDUzivatele")
        sb.AppendLine("OUTPUT inserted.ID INTO @ZmeneneZadosti")
        sb.AppendLine("FROM @PredaneZadosti PZ")
        sb.AppendLine("INNER JOIN Zadosti Z ON Z.ID=PZ.ID")
        sb.AppendLine("WHERE Z.PlanDo IS NULL")
        sb.AppendLine("")
        sb.AppendLine("SELECT ID FROM @ZmeneneZadosti")

        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            TableBasedCollection(Of clsZadost, Integer).UpdateSharedTable(dt)
        End If
    End Sub

    ''' <summary>
    ''' Clears PlanOd on every passed request that exists in Zadosti. There is no IS NULL filter, so
    ''' rows whose PlanOd was already empty are still stamped with Zmeneno/Zmenil and reported as
    ''' changed.
    ''' </summary>
    Friend Shared Sub ZadostiZrusPlanOd(ByVal Poradnik As clsPoradnik, ByVal ZadostiIDs As ObservableCollection(Of Integer))

        Dim sb As New StringBuilder
        Dim CatalogHC As String = clsPripojeni.ActualSystemCatalog
        Dim i As Integer = 1

        sb.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " & clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " & Poradnik.ID)
        sb.AppendLine("DECLARE @PredaneZadosti AS TABLE(ID INT)")
        sb.AppendLine("DECLARE @ZmeneneZadosti AS TABLE(ID INT)")
        sb.AppendLine("")
        sb.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        sb.AppendLine("INSERT INTO @PredaneZadosti VALUES")
        For Each zadost In ZadostiIDs
            If i Mod 1000 = 0 Then
                sb.AppendLine("")
                sb.AppendLine("")
                sb.AppendLine("INSERT INTO @PredaneZadosti VALUES")
                sb.Append("(" & zadost & ")")
            Else
                If zadost = ZadostiIDs.First Then sb.Append("(" & zadost & ")") Else sb.Append(",(" & zadost & ")")
            End If
            i += 1
        Next
        sb.AppendLine("")
        sb.AppendLine("")
        sb.AppendLine("--odstranim nastaveni Plan Od")
        sb.AppendLine("UPDATE Z")
        ' Zmeneno and Zmenil are set with the clear, so every request returned by the OUTPUT
        ' carries the current time and user.
        sb.AppendLine("SET Z.PlanOd=NULL, Z.Zmeneno=GETDATE(), Z.Zmenil=@IDUzivatele")
        sb.AppendLine("OUTPUT inserted.ID INTO @ZmeneneZadosti")
        sb.AppendLine("FROM @PredaneZadosti PZ")
        sb.AppendLine("INNER JOIN Zadosti Z ON Z.ID=PZ.ID")
        sb.AppendLine("")
        sb.AppendLine("SELECT ID FROM @ZmeneneZadosti")

        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            TableBasedCollection(Of clsZadost, Integer).UpdateSharedTable(dt)
        End If
    End Sub

    ''' <summary>
    ''' Counterpart of ZadostiZrusPlanOd for PlanDo. Every matched request is cleared, stamped and
    ''' returned, whatever its previous value.
    ''' </summary>
    Friend Shared Sub ZadostiZrusPlanDo(ByVal Poradnik As clsPoradnik, ByVal ZadostiIDs As ObservableCollection(Of Integer))

        Dim sb As New StringBuilder
        Dim CatalogHC As String = clsPripojeni.ActualSystemCatalog
        Dim i As Integer = 1

        sb.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " & clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " & Poradnik.ID)
        sb.AppendLine("DECLARE @PredaneZadosti AS TABLE(ID INT)")
        sb.AppendLine("DECLARE @ZmeneneZadosti AS TABLE(ID INT)")
        sb.AppendLine("")
        sb.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        sb.AppendLine("INSERT INTO @PredaneZadosti VALUES")
        For Each zadost In ZadostiIDs
            If i Mod 1000 = 0 Then
                sb.AppendLine("")
                sb.AppendLine("")
                sb.AppendLine("INSERT INTO @PredaneZadosti VALUES")
                sb.Append("(" & zadost & ")")
            Else
                If zadost = ZadostiIDs.First Then sb.Append("(" & zadost & ")") Else sb.Append(",(" & zadost & ")")
            End If
            i += 1
        Next
        sb.AppendLine("")
        sb.AppendLine("")
        sb.AppendLine("--odstranim nastaveni Plan Od")
        sb.AppendLine("UPDATE Z")
        sb.AppendLine("SET Z.PlanDo=NULL, Z.Zmeneno=GETDATE(), Z.Zmenil=@IDUzivatele")
        sb.AppendLine("OUTPUT inserted.ID INTO @ZmeneneZadosti")
        sb.AppendLine("FROM @PredaneZadosti PZ")
        sb.AppendLine("INNER JOIN Zadosti Z ON Z.ID=PZ.ID")
        sb.AppendLine("")
        sb.AppendLine("SELECT ID FROM @ZmeneneZadosti")

        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            TableBasedCollection(Of clsZadost, Integer).UpdateSharedTable(dt)
        End If
    End Sub

    ''' <summary>
    ''' Prescribes a reservation deposit of VyseKauce. Requests whose client already holds enough on
    ''' account type 2 are dropped. For the rest, the missing amount is transferred from account
    ''' type 0 to type 2. Payment requests are then created for whatever is still short after
    ''' counting open requests.
    ''' </summary>
    Friend Shared Sub ZadostiPredepsatRezerKauci(ByVal Poradnik As clsPoradnik, ByVal ZadostiIDs As ObservableCollection(Of Integer), ByVal VyseKauce As Decimal)

        Dim sb As New StringBuilder

        ' Zadosti is qualified with the hotel catalog, while Konta and PozadavkyNaUhrady are
        ' unqualified. Those two resolve in the database of the connection used by SystemDB.
        Dim CatalogHC As String = clsPripojeni.HotelCatalog
        ' NazvyTabulek tells ZavolejVlozPlatbyAPohledavky which table holds the transfers. It is
        ' pointed at the @Prevod variable declared below, so the generated SQL reads the rows
        ' inserted here.
        Dim NT As New NazvyTabulek : NT.PodKontaPrevody = "@Prevod"
        Dim i As Integer = 1

        sb.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " & clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " & Poradnik.ID)
        sb.AppendLine("DECLARE @PredaneZadosti AS TABLE(ID INT)")

        sb.AppendLine("DECLARE @Kauce AS MONEY=" & clsSQLDatabase.NotNull(VyseKauce))
        sb.AppendLine("DECLARE @Prevod AS dbo.DoPodKontaPrevody")

        ' The description for new payment requests comes from Roos.GRS. T-SQL silently truncates
        ' text longer than 50 characters when assigning it to this VARCHAR(50) variable.
        sb.AppendLine("DECLARE @PopisPozadavkuNaUhradu AS VARCHAR(50)=" & clsSQLDatabase.NotNull(Roos.GRS(4923)))

        sb.AppendLine("")
        sb.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        sb.AppendLine("INSERT INTO @PredaneZadosti VALUES")
        ' Same 1000-row batching as in ZadostiNastavPlanOd.
        For Each zadost In ZadostiIDs
            If i Mod 1000 = 0 Then
                sb.AppendLine("")
                sb.AppendLine("")
                sb.AppendLine("INSERT INTO @PredaneZadosti VALUES")
                sb.Append("(" & zadost & ")")
            Else
                If zadost = ZadostiIDs.First Then sb.Append("(" & zadost & ")") Else sb.Append(",(" & zadost & ")")
            End If
            i += 1
        Next

        sb.AppendLine("")
        sb.AppendLine("")
        sb.AppendLine("--nejdřív se zbavím žádostí, které mají rezervační kauci předepsanou ve stejné nebo vyšší výši :)")
        ' The inner join on Konta means a client without a type 2 account is kept in the list and
        ' treated as owing the full deposit. Example: with @Kauce 5000, a balance of 5000 is
        ' removed and a balance of 4999 stays.
        sb.AppendLine("DELETE PZ")
        sb.AppendLine("FROM @PredaneZadosti PZ")
        sb.AppendLine("INNER JOIN " & CatalogHC & ".dbo.Zadosti Z ON Z.ID=PZ.ID")
        sb.AppendLine("INNER JOIN Konta KON ON Z.IDKlienti=KON.IDKlienti AND KON.IDTypyKont=2")
        sb.AppendLine("WHERE Konto>=@Kauce")

        sb.AppendLine("")
        sb.AppendLine("")
        ' Each remaining client gets one transfer row from account type 0 to type 2 for the
        ' shortfall, with a missing account counted as 0. Example: @Kauce 5000 and a type 2
        ' balance of 1200 give a transfer of 3800.
        sb.AppendLine("INSERT INTO @Prevod(IDKlienti, IDTypyKontZdroj, IDTypyKontCil, Castka, Datum)")
        sb.AppendLine("SELECT Z.IDKlienti, 0, 2, (@Kauce-ISNULL(KON.Konto,0)), GETDATE()")
        sb.AppendLine("FROM @PredaneZadosti PZ")
        sb.AppendLine("INNER JOIN " & CatalogHC & ".dbo.Zadosti Z ON Z.ID=PZ.ID")
        sb.AppendLine("LEFT JOIN Konta KON ON KON.IDKlienti=Z.IDKlienti AND KON.IDTypyKont=2")

        sb.AppendLine("")
        sb.AppendLine("")
        ' The SQL appended here works on the rows now in @Prevod. It must follow the INSERT above
        ' and precede the payment-request step, which reads Konta in the state this SQL leaves it.
        sb.AppendLine(ZavolejVlozPlatbyAPohledavky(NT))
        sb.AppendLine("")
        sb.AppendLine("--dovytvarim pozadavky na uhrady")
        sb.AppendLine("INSERT INTO PozadavkyNaUhrady (IDKlienti, IDTypyKont, Inkasovat, Popis, Castka, Zmenil, Zmeneno)")
        ' The amount is the deposit minus the current type 2 balance minus the sum of open
        ' requests, meaning neither cancelled nor processed. Example: @Kauce 5000, balance 2000
        ' and 1000 open give a new request of 2000.
        sb.AppendLine("SELECT Z.IDKlienti, 2, 0, @PopisPozadavkuNaUhradu, (@Kauce-ISNULL(KON.Konto,0)-ISNULL(PNU.Castka,0)), @IDUzivatele, GETDATE()")
        sb.AppendLine("FROM @PredaneZadosti PZ")
        sb.AppendLine("INNER JOIN " & CatalogHC & ".dbo.Zadosti Z ON Z.ID=PZ.ID")
        sb.AppendLine("LEFT JOIN Konta KON ON KON.IDKlienti=Z.IDKlienti AND KON.IDTypyKont=2")
        sb.AppendLine("OUTER APPLY (	SELECT SUM(Castka) AS Castka")
        sb.AppendLine("				FROM PozadavkyNaUhrady")
        sb.AppendLine("				WHERE Zruseno IS NULL AND Zpracovano IS NULL AND IDKlienti=Z.IDKlienti AND IDTypyKont=2) PNU")
        ' Only clients whose balance plus open requests are still below @Kauce get a new request.
        ' Repeated calls therefore do not stack requests beyond the deposit amount.
        sb.AppendLine("WHERE ISNULL(KON.Konto,0) + ISNULL(PNU.Castka,0) < @Kauce")

        ' Unlike the plan-date methods, this batch runs through SystemDB and returns nothing to
        ' the caller.
        SystemDB.SQL(sb.ToString)
    End Sub

    ''' <summary>
    ''' Tops up the reservation deposit (type 2) from the accommodation deposit (type 1) instead of
    ''' from type 0. Clients whose two balances together do not reach VyseKauce are skipped, and no
    ''' payment requests are created for them.
    ''' </summary>
    Friend Shared Sub ZadostiPredepsatRezerKauciZUbyt(ByVal Poradnik As clsPoradnik, ByVal ZadostiIDs As ObservableCollection(Of Integer), ByVal VyseKauce As Decimal)

        Dim sb As New StringBuilder

        Dim CatalogHC As String = clsPripojeni.HotelCatalog
        Dim NT As New NazvyTabulek : NT.PodKontaPrevody = "@Prevod"
        Dim i As Integer = 1

        sb.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " & clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " & Poradnik.ID)
        sb.AppendLine("DECLARE @PredaneZadosti AS TABLE(ID INT)")

        sb.AppendLine("DECLARE @Kauce AS MONEY=" & clsSQLDatabase.NotNull(VyseKauce))
        sb.AppendLine("DECLARE @Prevod AS dbo.DoPodKontaPrevody")

        sb.AppendLine("DECLARE @PopisPozadavkuNaUhradu AS VARCHAR(50)=" & clsSQLDatabase.NotNull(Roos.GRS(4923)))

        sb.AppendLine("")
        sb.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        sb.AppendLine("INSERT INTO @PredaneZadosti VALUES")
        For Each zadost In ZadostiIDs
            If i Mod 1000 = 0 Then
                sb.AppendLine("")
                sb.AppendLine("")
                sb.AppendLine("INSERT INTO @PredaneZadosti VALUES")
                sb.Append("(" & zadost & ")")
            Else
                If zadost = ZadostiIDs.First Then sb.Append("(" & zadost & ")") Else sb.Append(",(" & zadost & ")")
            End If
            i += 1
        Next

        sb.AppendLine("")
        sb.AppendLine("")
        sb.AppendLine("--nejdřív se zbavím žádostí, které mají rezervační kauci předepsanou ve stejné nebo vyšší výši :)")
        ' Same filter as in ZadostiPredepsatRezerKauci: a client whose type 2 balance already
        ' reaches @Kauce needs no transfer.
        sb.AppendLine("DELETE PZ")
        sb.AppendLine("FROM @PredaneZadosti PZ")
        sb.AppendLine("INNER JOIN " & CatalogHC & ".dbo.Zadosti Z ON Z.ID=PZ.ID")
        sb.AppendLine("INNER JOIN Konta KON ON Z.IDKlienti=KON.IDKlienti AND KON.IDTypyKont=2")
        sb.AppendLine("WHERE Konto>=@Kauce")

        sb.AppendLine("")
        sb.AppendLine("")
        sb.AppendLine("INSERT INTO @Prevod(IDKlienti, IDTypyKontZdroj, IDTypyKontCil, Castka, Datum)")
        ' Transfers from type 1 to type 2 only the amount missing on type 2. Example: @Kauce 5000,
        ' type 2 at 1500 and type 1 at 4000 give a transfer of 3500. With type 1 at 3000 the total
        ' is 4500, which is below 5000, so no row is written.
        sb.AppendLine("SELECT Z.IDKlienti, 1, 2, (@Kauce-ISNULL(KONREZ.Konto,0)), GETDATE()")
        sb.AppendLine("FROM @PredaneZadosti PZ")
        sb.AppendLine("INNER JOIN " & CatalogHC & ".dbo.Zadosti Z ON Z.ID=PZ.ID")
        sb.AppendLine("LEFT JOIN Konta KONREZ ON KONREZ.IDKlienti=Z.IDKlienti AND KONREZ.IDTypyKont=2")
        ' The inner join on the type 1 account excludes clients who have no accommodation deposit
        ' account at all.
        sb.AppendLine("INNER JOIN Konta KONUBY ON KONUBY.IDKlienti=Z.IDKlienti AND KONUBY.IDTypyKont=1")
        sb.AppendLine("WHERE (KONUBY.Konto+ISNULL(KONREZ.Konto,0))>=@Kauce")

        sb.AppendLine("")
        ' Applies the transfers collected in @Prevod. This method adds no payment requests
        ' afterwards.
        sb.AppendLine(ZavolejVlozPlatbyAPohledavky(NT))

        SystemDB.SQL(sb.ToString)
    End Sub

    ''' <summary>
    ''' Moves money from the accommodation deposit (type 1) to the reservation deposit (type 2) so
    ''' that type 2 reaches VyseKauce. It then cancels every open type 2 payment request of each
    ''' client that received a transfer.
    ''' </summary>
    Friend Shared Sub PrevestUbytKauciNaRezervacni(ByVal Poradnik As clsPoradnik, ByVal ZadostiIDs As ObservableCollection(Of Integer), ByVal VyseKauce As Decimal)

        Dim sb As New StringBuilder

        Dim CatalogHC As String = clsPripojeni.HotelCatalog
        Dim NT As New NazvyTabulek : NT.PodKontaPrevody = "@Prevod"
        Dim i As Integer = 1

        sb.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " & clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " & Poradnik.ID)
        sb.AppendLine("DECLARE @PozadovanaKauce AS MONEY=" & clsSQLDatabase.NotNull(VyseKauce))
        sb.AppendLine("DECLARE @Prevod AS dbo.DoPodKontaPrevody")
        sb.AppendLine("")

        ' #ZpracovaniKlienti collects the clients that got a transfer, so the later UPDATE can
        ' find their open payment requests.
        sb.AppendLine("CREATE TABLE #ZpracovaniKlienti(ID INT)")
        sb.AppendLine("CREATE TABLE #PredaneZadosti(ID INT)")
        sb.AppendLine("")
        sb.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        sb.AppendLine("INSERT INTO #PredaneZadosti VALUES")
        For Each zadost In ZadostiIDs
            If i Mod 1000 = 0 Then
                sb.AppendLine("")
                sb.AppendLine("")
                sb.AppendLine("INSERT INTO #PredaneZadosti VALUES")
                sb.Append("(" & zadost & ")")
            Else
                If zadost = ZadostiIDs.First Then sb.Append("(" & zadost & ")") Else sb.Append(",(" & zadost & ")")
            End If
            i += 1
        Next
        sb.AppendLine("")
        sb.AppendLine("--nejdřív se zbavím žádostí, jejichž klient má dostatečnou rezervační kauci, nebo jeho ubytovací kauce na pokrytí požadované rezer. kauce nestačí")

        ' Two cases are removed. Clients already covered: with @PozadovanaKauce 5000 and type 2 at
        ' 5000, no transfer is needed. Clients who cannot be covered: type 1 at 2000 plus type 2
        ' at 2500 is 4500, below 5000. Both joins are LEFT joins, so a missing account counts as
        ' 0.
        sb.AppendLine("DELETE PZ")
        sb.AppendLine("FROM #PredaneZadosti PZ")
        sb.AppendLine("INNER JOIN " & CatalogHC & ".dbo.Zadosti Z ON Z.ID=PZ.ID")
        sb.AppendLine("LEFT JOIN Konta KON ON Z.IDKlienti=KON.IDKlienti AND KON.IDTypyKont=1")
        sb.AppendLine("LEFT JOIN Konta KON2 ON Z.IDKlienti=KON2.IDKlienti AND KON2.IDTypyKont=2")
        sb.AppendLine("WHERE ISNULL(KON2.Konto,0)>=@PozadovanaKauce OR ISNULL(KON.Konto,0) + ISNULL(KON2.Konto,0)<@PozadovanaKauce ")

        sb.AppendLine("")
        sb.AppendLine("INSERT INTO @Prevod(IDKlienti, IDTypyKontZdroj, IDTypyKontCil, Castka, Datum)")
        ' OUTPUT writes the client ID of every inserted transfer row into #ZpracovaniKlienti. Only
        ' those clients have their payment requests cancelled later.
        sb.AppendLine("OUTPUT inserted.IDKlienti INTO #ZpracovaniKlienti")
        ' The transfer amount is only the gap on type 2. Example: 5000 required and type 2 at 1500
        ' moves 3500 from type 1.
        sb.AppendLine("SELECT Z.IDKlienti, 1, 2, (@PozadovanaKauce-ISNULL(KONREZ.Konto,0)), GETDATE()")
        sb.AppendLine("FROM #PredaneZadosti PZ")
        sb.AppendLine("INNER JOIN " & CatalogHC & ".dbo.Zadosti Z ON Z.ID=PZ.ID")
        sb.AppendLine("LEFT JOIN Konta KONREZ ON KONREZ.IDKlienti=Z.IDKlienti AND KONREZ.IDTypyKont=2")
        sb.AppendLine("INNER JOIN Konta KONUBY ON KONUBY.IDKlienti=Z.IDKlienti AND KONUBY.IDTypyKont=1")
        sb.AppendLine("WHERE (KONUBY.Konto+ISNULL(KONREZ.Konto,0))>=@PozadovanaKauce")

        sb.AppendLine("")
        sb.AppendLine(ZavolejVlozPlatbyAPohledavky(NT))

        sb.AppendLine("")
        ' Every open type 2 payment request (not cancelled, not processed) of a client that was
        ' just topped up is marked cancelled by the current user, because the deposit is now
        ' covered from type 1.
        sb.AppendLine("UPDATE PNU")
        sb.AppendLine("SET Zmeneno=GETDATE(), Zmenil=@IDUzivatele, Zruseno=GETDATE(), IDUzivateleZrusil=@IDUzivatele")
        sb.AppendLine("FROM #ZpracovaniKlienti ZK")
        sb.AppendLine("INNER JOIN PozadavkyNaUhrady PNU ON PNU.IDKlienti=ZK.ID")
        sb.AppendLine("WHERE PNU.Zruseno IS NULL AND PNU.Zpracovano IS NULL AND PNU.IDTypyKont=2")

        sb.AppendLine("")
        ' Temp tables live for the whole connection session. Dropping them lets a later batch on
        ' the same connection create them again without a name clash.
        sb.AppendLine("DROP TABLE #PredaneZadosti")
        sb.AppendLine("DROP TABLE #ZpracovaniKlienti")

        SystemDB.SQL(sb.ToString)
    End Sub

#End Region

End Class
