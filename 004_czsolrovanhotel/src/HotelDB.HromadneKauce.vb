' Builds and runs batch T-SQL scripts that act on sets of accommodation rows (Ubytovani), chosen
' by caller-supplied ID lists or WHERE fragments. The first two routines collect distinct payers
' (IDKlientiPlatce, falling back to IDKlienti) with a positive balance on account type 1. They
' fill a table variable with transfers from type 1 to type 0 and append the shared DBBase script
' that consumes it. They run through SystemDB and then refresh the cached debt and account tables.
' The remaining routines run on RemoteDB to change person types, cancel reservations, or insert
' payment requests into PozadavkyNaUhrady, then refresh the matching shared collection. Each
' script must run as one batch, because its table variables and temp tables exist only within it.
Imports System.Text
Imports cz.solrovan.sys
Imports cz.solrovan.common

Partial Public Class HotelDB
    Inherits cz.solrovan.sys.DBBase

    ''' <summary>
    ''' Provede hromadné vrácení ubytovacích kaucí na účet
    ''' </summary>
    Friend Shared Function HromadneVratUbytovaciKauciNaKonto(ByVal UbytovaniIDs As String) As Boolean
        ' The only return is True, reached after the script runs; the result of SystemDB.SQL is
        ' not inspected.
        Dim sbSQL As New StringBuilder

        ' Ubytovani lives in the remote catalog and is qualified with this name, while Klienti and
        ' Konta are left unqualified because the script runs through SystemDB.
        Dim RemoteDBCatalog As String = HotelDB.RemoteDB.InitCatalog

        ' An empty list is replaced by '' so the generated text is IN('') rather than the invalid
        ' IN().
        If String.IsNullOrEmpty(UbytovaniIDs) Then UbytovaniIDs = "''"
        Dim UbytovaniWhere = "U.ID IN(" & UbytovaniIDs & ")"
        ' Tells the shared script built by ZavolejVlozPlatbyAPohledavky to read its transfers from
        ' the table variable declared below, so both parts must go into the same SystemDB.SQL
        ' call.
        Dim Tabulky As New cz.solrovan.sys.DBBase.NazvyTabulek With {.PodKontaPrevody = "@DoPrevody"}

        sbSQL.AppendLine("DECLARE @DoPrevody as DoPodKontaPrevody")
        sbSQL.AppendLine("")

        sbSQL.AppendLine("INSERT INTO @DoPrevody (IDKlienti, IDTypyKontZdroj, IDTypyKontCil, Castka)")
        ' Each row moves the whole current type-1 balance to type 0; a payer with Konto 1500
        ' yields (ID, 1, 0, 1500).
        sbSQL.AppendLine("SELECT K.ID, 1, 0, KON.Konto")
        sbSQL.AppendLine("FROM Klienti K")
        sbSQL.AppendLine("INNER JOIN (")

        ' DISTINCT gives a payer with several selected stays a single transfer row; without it the
        ' full balance would be queued once per stay.
        sbSQL.AppendLine("       SELECT DISTINCT ISNULL(U.IDKlientiPlatce, U.IDKlienti) AS Platce")
        sbSQL.AppendLine("       FROM " & RemoteDBCatalog & ".dbo.Ubytovani U")
        sbSQL.AppendLine("       WHERE U.Zruseno IS NULL AND U.IDkTypyUbytovani IN ('R','U') AND " & UbytovaniWhere)
        sbSQL.AppendLine("       ) Ubyt ON Ubyt.Platce=K.ID")

        sbSQL.AppendLine("INNER JOIN Konta KON ON KON.IDKlienti=K.ID AND KON.IDTypyKont=1")
        ' Payers with a zero or negative balance get no transfer.
        sbSQL.AppendLine("WHERE KON.Konto>0")

        sbSQL.AppendLine(DBBase.ZavolejVlozPlatbyAPohledavky(Tabulky))

        SystemDB.SQL(sbSQL.ToString)
        ' Balances and debts changed in the database, so the cached collections are reloaded.
        TableBasedCollection(Of clsCelkovyDluhKlienta, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsKonto, Integer).UpdateSharedTable()

        Return True
    End Function

    ''' <summary>
    ''' Same transfer as above, but stays are chosen by two caller SQL fragments, Where and
    ''' DoplnujiciPodminka, pasted verbatim with AND between them and the fixed conditions; each
    ''' must be a non-empty boolean expression over alias U.
    ''' </summary>
    Friend Shared Sub HromadneVyuctovaniVratUbytovaciKauci(ByVal Where As String, ByVal KonciciDo As Date, ByVal NevracetPriNenavazujiciRezervaciVBudoucnu As Boolean, ByVal DoplnujiciPodminka As String)
        Dim sbSQL As New StringBuilder

        Dim RemoteDBCatalog As String = HotelDB.RemoteDB.InitCatalog
        Dim Tabulky As New cz.solrovan.sys.DBBase.NazvyTabulek With {.PodKontaPrevody = "@DoPrevody"}

        sbSQL.AppendLine("DECLARE @DoPrevody as DoPodKontaPrevody")
        ' NotNull turns the date into a SQL literal; only non-cancelled stays ending on or before
        ' it qualify.
        sbSQL.AppendLine("DECLARE @KonciciDo as DATE = " & clsSQLDatabase.NotNull(KonciciDo))
        sbSQL.AppendLine("")

        sbSQL.AppendLine("INSERT INTO @DoPrevody (IDKlienti, IDTypyKontZdroj, IDTypyKontCil, Castka)")
        sbSQL.AppendLine("SELECT K.ID, 1, 0, KON.Konto")
        sbSQL.AppendLine("FROM Klienti K")
        sbSQL.AppendLine("INNER JOIN (")

        sbSQL.AppendLine("       SELECT DISTINCT ISNULL(U.IDKlientiPlatce, U.IDKlienti) AS Platce")
        sbSQL.AppendLine("       FROM " & RemoteDBCatalog & ".dbo.Ubytovani U")
        ' The NOT EXISTS runs per stay: a stay is dropped when the same payer has another
        ' non-cancelled stay (of any type) starting at the boundary tested below.
        sbSQL.AppendLine("       WHERE " & Where & " AND " & DoplnujiciPodminka & " AND U.Zruseno IS NULL AND U.Konec<=@KonciciDo AND NOT EXISTS (   SELECT U2.ID")
        sbSQL.AppendLine("                                                                                                                           FROM " & RemoteDBCatalog & ".dbo.Ubytovani U2")
        ' With the flag off the test is Zacatek=Konec, so only a directly following stay blocks
        ' the return; with it on it becomes Zacatek>=Konec. Example: a stay ends on the 10th and
        ' the next starts on the 15th; flag off returns the deposit, flag on does not.
        sbSQL.AppendLine("                                                                                                                           WHERE U2.Zruseno IS NULL AND U2.Zacatek" & If(NevracetPriNenavazujiciRezervaciVBudoucnu, ">", "") & "=U.Konec AND ISNULL(U.IDKlientiPlatce, U.IDKlienti)=ISNULL(U2.IDKlientiPlatce, U2.IDKlienti))")
        sbSQL.AppendLine("       ) Ubyt ON Ubyt.Platce=K.ID")

        sbSQL.AppendLine("INNER JOIN Konta KON ON KON.IDKlienti=K.ID AND KON.IDTypyKont=1")
        sbSQL.AppendLine("WHERE KON.Konto>0")

        sbSQL.AppendLine(DBBase.ZavolejVlozPlatbyAPohledavky(Tabulky))

        SystemDB.SQL(sbSQL.ToString)
        TableBasedCollection(Of clsCelkovyDluhKlienta, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsKonto, Integer).UpdateSharedTable()
    End Sub

    ''' <summary>
    ''' Sets IDTypyOsob on the listed non-cancelled stays, stamping Zmeneno and Zmenil, and captures
    ''' the changed IDs through OUTPUT. It reloads exactly those rows into colUbytovani and returns
    ''' False only when RemoteDB.SQL gives Nothing.
    ''' </summary>
    Friend Shared Function HromadneZmenTypOsoby(ByVal RezervaceIDs As String, ByVal TypOsoby As clsTypOsoby) As Boolean
        Dim sbSQL As New StringBuilder

        If String.IsNullOrEmpty(RezervaceIDs) Then RezervaceIDs = "''"
        Dim UbytovaniWhere = "U.ID IN(" & RezervaceIDs & ")"

        ' The value of DBBase.Logged is written into Zmenil on every changed row.
        sbSQL.AppendLine("DECLARE @Logged SMALLINT = " & DBBase.Logged)
        sbSQL.AppendLine("DECLARE @ZmenenaUbyt TABLE (ID INT)")
        sbSQL.AppendLine("DECLARE @TypOsoby SMALLINT = " & TypOsoby.ID)
        sbSQL.AppendLine("")

        sbSQL.AppendLine("UPDATE U")
        sbSQL.AppendLine("SET U.Zmeneno=GETDATE(), U.Zmenil=@Logged, U.IDTypyOsob=@TypOsoby")
        sbSQL.AppendLine("OUTPUT inserted.ID INTO @ZmenenaUbyt")
        sbSQL.AppendLine("FROM Ubytovani U")
        sbSQL.AppendLine("WHERE U.Zruseno IS NULL AND " & UbytovaniWhere)
        sbSQL.AppendLine("")

        ' Appending " AND ID IN" relies on the load command text ending in a WHERE condition; the
        ' final SELECT supplies the rows handed to UpdateSharedTable.
        sbSQL.AppendLine(colUbytovani.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @ZmenenaUbyt)")

        Dim dt As DataTable = RemoteDB.SQL(sbSQL.ToString)
        If (Not dt Is Nothing) Then
            colUbytovani.UpdateSharedTable(dt)
            Return True
        End If
        Return False
    End Function

    Friend Shared Function HromadneZrusRezervace(ByVal RezervaceIDs As String) As Boolean
        Dim sbSQL As New StringBuilder

        If String.IsNullOrEmpty(RezervaceIDs) Then RezervaceIDs = "''"
        Dim UbytovaniWhere = "U.ID IN(" & RezervaceIDs & ")"

        sbSQL.AppendLine("DECLARE @Logged SMALLINT = " & DBBase.Logged)
        sbSQL.AppendLine("DECLARE @ZmenenaUbyt TABLE (ID INT)")
        sbSQL.AppendLine("")

        sbSQL.AppendLine("UPDATE U")
        sbSQL.AppendLine("SET U.Zruseno=GETDATE(), U.IDUzivateleZrusil=@Logged, U.Zmeneno=GETDATE(), U.Zmenil=@Logged")
        sbSQL.AppendLine("OUTPUT inserted.ID INTO @ZmenenaUbyt")
        sbSQL.AppendLine("FROM Ubytovani U")
        sbSQL.AppendLine("LEFT JOIN VyuctovaniUbytovani VU ON VU.IDUbytovani=U.ID")
        sbSQL.AppendLine("LEFT JOIN Sluzby S ON S.IDUbytovani=U.ID")
        sbSQL.AppendLine("LEFT JOIN VyuctovaniSluzeb VS ON VS.IDSluzby=S.ID")
        ' Because of the LEFT JOINs, a stay is cancelled only when no VyuctovaniUbytovani row and
        ' no VyuctovaniSluzeb row for its services is joined, and none of its joined services is
        ' cancelled.
        sbSQL.AppendLine("WHERE VU.Zruseno IS NULL AND S.Zruseno IS NULL AND VS.Zruseno IS NULL AND VU.ID IS NULL AND VS.ID IS NULL AND " & UbytovaniWhere)
        sbSQL.AppendLine("")

        sbSQL.AppendLine("--Poruším neobsazená lůžka")
        ' Each row pairs a just-cancelled stay with an 'L' row of identical room and dates, found
        ' only if no other non-cancelled R/U row without Pristylka still occupies that exact slot;
        ' OUTER APPLY keeps the stay with NLID NULL when none is found.
        sbSQL.AppendLine("SELECT U.ID, NL.ID AS NLID, U.IDPokoje, U.Zacatek, U.Konec")
        sbSQL.AppendLine("INTO #RusenaNeobLuzka")
        sbSQL.AppendLine("FROM Ubytovani U")
        'najdu neobsazená lůžka, které by zůstala po zrušené rezervaci
        sbSQL.AppendLine("OUTER APPLY (	SELECT U2.ID")
        sbSQL.AppendLine("				FROM Ubytovani U2")
        sbSQL.AppendLine("				WHERE U2.ID<>U.ID AND U2.IDkTypyUbytovani='L' AND U2.IDPokoje=U.IDPokoje AND U2.Zacatek=U.Zacatek AND U2.Konec=U.Konec AND U2.Zruseno IS NULL")
        sbSQL.AppendLine("					AND NOT EXISTS (SELECT U3.ID")
        sbSQL.AppendLine("									FROM Ubytovani U3")
        sbSQL.AppendLine("									WHERE U3.IDkTypyUbytovani IN ('R', 'U') AND U3.Zruseno IS NULL AND U3.Pristylka=0 AND U3.ID<>U.ID AND U.IDPokoje=U3.IDPokoje AND U.Zacatek=U3.Zacatek AND U.Konec=U3.Konec)) NL")
        ' Restricting to @ZmenenaUbyt limits this to stays the first UPDATE really cancelled,
        ' skipping IDs blocked by billing; Pristylka rows never free an 'L' row.
        sbSQL.AppendLine("WHERE " & UbytovaniWhere & " AND U.Pristylka=0 AND U.ID IN (SELECT ID FROM @ZmenenaUbyt)")
        sbSQL.AppendLine("")

        'zruším nalezná neobsazená lůžka
        sbSQL.AppendLine("UPDATE Ubyt")
        ' Rows with NLID NULL match nothing in the join, so only found 'L' rows are cancelled, and
        ' their IDs are added for reloading.
        sbSQL.AppendLine("SET Ubyt.Zruseno=GETDATE(), Ubyt.IDUzivateleZrusil=@Logged, Ubyt.Zmeneno=GETDATE(), Ubyt.Zmenil=@Logged")
        sbSQL.AppendLine("OUTPUT inserted.ID INTO @ZmenenaUbyt")
        sbSQL.AppendLine("FROM Ubytovani Ubyt")
        sbSQL.AppendLine("INNER JOIN #RusenaNeobLuzka NeobLuzka ON NeobLuzka.NLID=Ubyt.ID")
        sbSQL.AppendLine("")

        'přepočítám ceny zbylých ubytování
        sbSQL.AppendLine("--Přepočítám cenu")
        ' Recomputes every non-cancelled R/U row without Pristylka in the same room overlapping a
        ' cancelled stay, including stays for which no 'L' row was found. Example: cancelled
        ' 1st–5th; a stay 4th–8th overlaps (4<5, 8>1), while 5th–9th does not (5<5 fails).
        sbSQL.AppendLine("UPDATE Ubyt")
        ' The price comes from dbo.VypoctiCenuUbytovani, rounded to the number of places in
        ' PocetMistZaokrouhleni.
        sbSQL.AppendLine("SET Ubyt.Zmeneno=GETDATE(), Ubyt.Zmenil=@Logged, Ubyt.Cena=ROUND(dbo.VypoctiCenuUbytovani(Ubyt.ID, Ubyt.Zacatek, Ubyt.Konec)," & clsSQLDatabase.NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & ")")
        sbSQL.AppendLine("OUTPUT inserted.ID INTO @ZmenenaUbyt")
        sbSQL.AppendLine("FROM Ubytovani Ubyt")
        sbSQL.AppendLine("INNER JOIN (")
        sbSQL.AppendLine("	SELECT RNL.NLID, U.ID")
        sbSQL.AppendLine("	FROM #RusenaNeobLuzka RNL")
        sbSQL.AppendLine("	OUTER APPLY (	SELECT U2.ID")
        sbSQL.AppendLine("					FROM Ubytovani U2")
        sbSQL.AppendLine("					WHERE U2.ID<>RNL.ID AND U2.Zruseno IS NULL AND U2.Pristylka=0 AND U2.IDkTypyUbytovani IN ('R', 'U') AND U2.IDPokoje=RNL.IDPokoje AND U2.Zacatek<RNL.Konec AND U2.Konec>RNL.Zacatek")
        sbSQL.AppendLine("					) U")
        sbSQL.AppendLine("			) PrepUbyt ON PrepUbyt.ID=Ubyt.ID")
        sbSQL.AppendLine("")
        ' An ID can enter @ZmenenaUbyt more than once when it overlaps several cancelled stays;
        ' the IN test still returns it once.
        sbSQL.AppendLine(colUbytovani.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @ZmenenaUbyt)")

        Dim dtUbyt As DataTable = RemoteDB.SQL(sbSQL.ToString)
        If (Not dtUbyt Is Nothing) Then
            colUbytovani.UpdateSharedTable(dtUbyt)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Computes a required deposit for each 'U' stay not billed by invoice and keeps the largest
    ''' one per payer. It inserts payment requests on account type 1 for payers with no open type-1
    ''' request, with the split depending on Inkasovat.
    ''' </summary>
    Friend Shared Function HromadnePredepisUbytovaciKauci(ByVal RezervaceIDs As String, ByVal MaxPocetDni As Integer, ByVal Procenta As Decimal, ByVal ZahrnoutSluzby As Boolean, ByVal Inkasovat As Boolean) As Boolean
        Dim sbSQL As New StringBuilder
        Dim RemoteDBCatalog As String = cz.solrovan.sys.clsPripojeni.ActualSystemCatalog

        ' Subscribers to the signaler may set Dotaz, which is pasted verbatim as the
        ' TerminSplatnosti value, so it must be a valid SQL scalar expression.
        Dim PoziadavekArgs As New cz.solrovan.sys.clsSystemSignaler.UpravDotazNaSplatnostUhradyKauceEventArgs
        cz.solrovan.sys.clsSystemSignaler.GetSignaler().OnUpravDotazNaSplatnostUhradyKauce(PoziadavekArgs)
        Dim UpravenyDotazNaSplatnostUhrady As String = PoziadavekArgs.Dotaz

        If String.IsNullOrEmpty(RezervaceIDs) Then RezervaceIDs = "''"
        Dim UbytovaniWhere = "U.ID IN(" & RezervaceIDs & ")"

        sbSQL.AppendLine("DECLARE @PocetDni AS INT = " & MaxPocetDni)
        ' Invariant culture keeps a decimal point; a Czech-formatted "50,5" would split into two
        ' SQL tokens.
        sbSQL.AppendLine("DECLARE @Procenta AS MONEY = " & Procenta.ToString(Globalization.CultureInfo.InvariantCulture))
        sbSQL.AppendLine("DECLARE @Logged AS SMALLINT = " & DBBase.Logged)
        sbSQL.AppendLine("DECLARE @Inkasovat AS BIT = " & IIf(Inkasovat, 1, 0))
        sbSQL.AppendLine("")

        ' ZahrnoutSluzby picks CelkovaCena instead of Cena as the basis. A fixed TypyOsob.Kauce
        ' wins; otherwise the deposit is the nightly rate × min(nights, PocetDni) × Procenta/100.
        ' Example: CelkovaCena 7000 over 7 nights, PocetDni 3, Procenta 50 gives 1000×3×0.5 =
        ' 1500. NULLIF makes a zero-night stay give NULL instead of dividing by zero.
        If ZahrnoutSluzby Then
            sbSQL.AppendLine("SELECT U.ID, ISNULL(U.IDKlientiPlatce, U.IDKlienti) AS Platce, K.IDUcty AS UcetPlatce, U.Zacatek, U.Konec, ISNULL(KON.Konto, 0) AS Konto, (U.Cena/NULLIF(DATEDIFF(d, U.Zacatek, U.Konec), 0)) AS CenaZaNoc, CASE WHEN TOS.Kauce IS NOT NULL THEN TOS.Kauce WHEN DATEDIFF(D, U.Zacatek, U.Konec)<@PocetDni THEN (U.CelkovaCena/NULLIF(DATEDIFF(d, U.Zacatek, U.Konec), 0))*DATEDIFF(D, U.Zacatek, U.Konec)*(@Procenta/100) ELSE (U.CelkovaCena/NULLIF(DATEDIFF(d, U.Zacatek, U.Konec), 0))*@PocetDni*(@Procenta/100) END AS PozadovanaKauce, ISNULL(PNU.Castka, 0) AS Pozadavky")
        Else
            sbSQL.AppendLine("SELECT U.ID, ISNULL(U.IDKlientiPlatce, U.IDKlienti) AS Platce, K.IDUcty AS UcetPlatce, U.Zacatek, U.Konec, ISNULL(KON.Konto, 0) AS Konto, (U.Cena/NULLIF(DATEDIFF(d, U.Zacatek, U.Konec), 0)) AS CenaZaNoc, CASE WHEN TOS.Kauce IS NOT NULL THEN TOS.Kauce WHEN DATEDIFF(D, U.Zacatek, U.Konec)<@PocetDni THEN (U.Cena/NULLIF(DATEDIFF(d, U.Zacatek, U.Konec), 0))*DATEDIFF(D, U.Zacatek, U.Konec)*(@Procenta/100) ELSE (U.Cena/NULLIF(DATEDIFF(d, U.Zacatek, U.Konec), 0))*@PocetDni*(@Procenta/100) END AS PozadovanaKauce, ISNULL(PNU.Castka, 0) AS Pozadavky")
        End If

        sbSQL.AppendLine("INTO #TmpUbytovani")
        sbSQL.AppendLine("FROM Ubytovani U")
        ' The inner joins drop stays with no matching person type or no payer row in Klienti.
        sbSQL.AppendLine("INNER JOIN TypyOsob TOS ON TOS.ID=U.IDTypyOsob")
        sbSQL.AppendLine("LEFT JOIN Skupiny SK ON SK.ID=U.IDSkupiny")
        sbSQL.AppendLine("LEFT JOIN " & RemoteDBCatalog & ".dbo.Objednavky O ON O.ID=SK.IDObjednavky")
        sbSQL.AppendLine("INNER JOIN " & RemoteDBCatalog & ".dbo.Klienti K ON K.ID=ISNULL(U.IDKlientiPlatce, U.IDKlienti)")
        sbSQL.AppendLine("LEFT JOIN " & RemoteDBCatalog & ".dbo.Konta KON ON KON.IDKlienti=K.ID AND KON.IDTypyKont=1")
        ' Sums the payer's open type-1 requests (neither cancelled nor processed); every stay of
        ' that payer carries the same sum.
        sbSQL.AppendLine("OUTER APPLY (	SELECT SUM(PNUhr.Castka) AS Castka")
        sbSQL.AppendLine("				FROM " & RemoteDBCatalog & ".dbo.PozadavkyNaUhrady PNUhr")
        sbSQL.AppendLine("				WHERE PNUhr.IDKlienti=ISNULL(U.IDKlientiPlatce, U.IDKlienti) AND PNUhr.IDTypyKont=1 AND PNUhr.Zruseno IS NULL AND PNUhr.Zpracovano IS NULL) PNU")
        ' Stays without a group or order count as PlatbaFakturou 0 and stay included.
        sbSQL.AppendLine("WHERE U.IDkTypyUbytovani='U' AND ISNULL(O.PlatbaFakturou,0)=0 AND " & UbytovaniWhere)
        sbSQL.AppendLine("")

        ' MAX per payer means several stays require the largest single deposit, not their sum.
        ' Example: 800 and 1500 give 1500. Konto and Pozadavky are identical per payer, so MAX
        ' just collapses them.
        sbSQL.AppendLine("SELECT Platce, MAX(UcetPlatce) AS UcetPlatce, MAX(Konto) AS Konto, MAX(PozadovanaKauce) AS PozadovanaKauce, MAX(Pozadavky) AS Pozadavky")
        sbSQL.AppendLine("INTO #TmpVkladanePozadavky")
        sbSQL.AppendLine("FROM #TmpUbytovani")
        sbSQL.AppendLine("GROUP BY Platce")
        sbSQL.AppendLine("")
        ' With Inkasovat on, payers with a UcetPlatce get Inkasovat=1 requests, payers without get
        ' Inkasovat=0, and surplus balances are handled too.
        sbSQL.AppendLine("IF @Inkasovat=1")
        sbSQL.AppendLine("BEGIN")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("   INSERT INTO " & RemoteDBCatalog & ".dbo.PozadavkyNaUhrady (IDKlienti, IDTypyKont, Inkasovat, TerminSplatnosti, Popis, Castka, Zmenil, Zmeneno)")
        ' Pozadavky=0 makes the subtraction of Pozadavky zero; required 1500 with Konto 400 yields
        ' a request of 1100.
        sbSQL.AppendLine("   SELECT Platce, 1, 1, " & UpravenyDotazNaSplatnostUhrady & ", '" & Roos.GRS(4965) & "', PozadovanaKauce-Konto-Pozadavky, @Logged, GETDATE()")
        sbSQL.AppendLine("   FROM #TmpVkladanePozadavky")
        sbSQL.AppendLine("   WHERE Konto < PozadovanaKauce AND UcetPlatce IS NOT NULL AND Pozadavky=0")
        sbSQL.AppendLine("")

        sbSQL.AppendLine("   INSERT INTO " & RemoteDBCatalog & ".dbo.PozadavkyNaUhrady (IDKlienti, IDTypyKont, Inkasovat, TerminSplatnosti, Popis, Castka, Zmenil, Zmeneno)")
        sbSQL.AppendLine("   SELECT Platce, 1, 0, " & UpravenyDotazNaSplatnostUhrady & ", '" & Roos.GRS(4965) & "', PozadovanaKauce-Konto-Pozadavky, @Logged, GETDATE()")
        sbSQL.AppendLine("   FROM #TmpVkladanePozadavky")
        sbSQL.AppendLine("   WHERE Konto  < PozadovanaKauce AND UcetPlatce IS NULL AND Pozadavky=0")
        sbSQL.AppendLine("")

        sbSQL.AppendLine("   INSERT INTO " & RemoteDBCatalog & ".dbo.PozadavkyNaUhrady (IDKlienti, IDTypyKont, Inkasovat, TerminSplatnosti, Popis, Castka, Zmenil, Zmeneno)")
        ' A balance above the requirement yields a negative request: Konto 2000, required 1500
        ' gives -500. Konto equal to the requirement produces no row in any branch.
        sbSQL.AppendLine("   SELECT Platce, 1, 1, " & UpravenyDotazNaSplatnostUhrady & ", '" & Roos.GRS(4965) & "', PozadovanaKauce-Konto, @Logged, GETDATE()")
        sbSQL.AppendLine("   FROM #TmpVkladanePozadavky")
        sbSQL.AppendLine("   WHERE Konto > PozadovanaKauce AND UcetPlatce IS NOT NULL AND Pozadavky=0")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("END")
        sbSQL.AppendLine("ELSE")
        sbSQL.AppendLine("BEGIN")

        sbSQL.AppendLine("   --vložím požadavek na úhradu ubytováním, které nemají dostatečnou ubytovací kauci")
        sbSQL.AppendLine("   INSERT INTO " & RemoteDBCatalog & ".dbo.PozadavkyNaUhrady (IDKlienti, IDTypyKont, Inkasovat, TerminSplatnosti, Popis, Castka, Zmenil, Zmeneno)")
        ' Without Inkasovat, every payer short of the deposit gets one Inkasovat=0 request and
        ' surpluses are left alone.
        sbSQL.AppendLine("   SELECT Platce, 1, 0,  " & UpravenyDotazNaSplatnostUhrady & ", '" & Roos.GRS(4965) & "', PozadovanaKauce-Konto-Pozadavky, @Logged, GETDATE()")
        sbSQL.AppendLine("   FROM #TmpVkladanePozadavky")
        sbSQL.AppendLine("   WHERE Konto < PozadovanaKauce AND Pozadavky=0")
        sbSQL.AppendLine("END")
        sbSQL.AppendLine("")
        ' Temp tables last for the session, so dropping them lets a later call on the same
        ' connection recreate them with SELECT INTO.
        sbSQL.AppendLine("DROP TABLE #TmpUbytovani")
        sbSQL.AppendLine("DROP TABLE #TmpVkladanePozadavky")

        Dim dtPoz As DataTable = RemoteDB.SQL(sbSQL.ToString)
        If (Not dtPoz Is Nothing) Then
            ' Only the cached payment-request collection is reloaded; dtPoz's contents are not
            ' used.
            TableBasedCollection(Of clsPozadavekNaUhradu, Integer).UpdateSharedTable()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Requires the fixed CastkaKauce2 amount from each payer of the listed 'R' stays on account
    ''' type 2, less the balance and open non-collection type-2 requests.
    ''' </summary>
    Friend Shared Function HromadnePredepisRezervacniKauci(ByVal RezervaceIDs As String) As Boolean
        Dim sbSQL As New StringBuilder
        Dim RemoteDBCatalog As String = cz.solrovan.sys.clsPripojeni.ActualSystemCatalog

        If String.IsNullOrEmpty(RezervaceIDs) Then RezervaceIDs = "''"
        Dim UbytovaniWhere = "U.ID IN(" & RezervaceIDs & ")"

        sbSQL.AppendLine("DECLARE @RezKauce AS MONEY = " & clsParametr.Hotel.CastkaKauce2.Hodnota)
        sbSQL.AppendLine("DECLARE @Logged AS SMALLINT = " & DBBase.Logged)
        sbSQL.AppendLine("")

        sbSQL.AppendLine("SELECT U.ID, ISNULL(U.IDKlientiPlatce, U.IDKlienti) AS Platce, K.IDUcty AS UcetPlatce, U.Zacatek, U.Konec, ISNULL(KON.Konto, 0) AS Konto, ISNULL(U.CenaZaNocRucne, (U.Cena/NULLIF(DATEDIFF(d, U.Zacatek, U.Konec), 0))) AS CenaZaNoc, @RezKauce AS PozadovanaKauce, ISNULL(PNU.Castka, 0) AS Pozadavky")
        sbSQL.AppendLine("INTO #TmpUbytovani")
        sbSQL.AppendLine("FROM Ubytovani U")
        sbSQL.AppendLine("INNER JOIN " & RemoteDBCatalog & ".dbo.Klienti K ON K.ID=ISNULL(U.IDKlientiPlatce, U.IDKlienti)")
        ' LEFT JOIN plus ISNULL treats a payer without a type-2 account as having balance 0.
        sbSQL.AppendLine("LEFT JOIN " & RemoteDBCatalog & ".dbo.Konta KON ON KON.IDKlienti=K.ID AND KON.IDTypyKont=2")
        sbSQL.AppendLine("OUTER APPLY (	SELECT SUM(PNUhr.Castka) AS Castka")
        sbSQL.AppendLine("				FROM " & RemoteDBCatalog & ".dbo.PozadavkyNaUhrady PNUhr")
        ' Only open requests with Inkasovat=0 count toward what the payer already owes.
        sbSQL.AppendLine("				WHERE PNUhr.IDKlienti=ISNULL(U.IDKlientiPlatce, U.IDKlienti) AND PNUhr.IDTypyKont=2 AND PNUhr.Zruseno IS NULL AND PNUhr.Zpracovano IS NULL AND PNUhr.Inkasovat=0) PNU")
        sbSQL.AppendLine("WHERE U.IDkTypyUbytovani='R' AND " & UbytovaniWhere)
        sbSQL.AppendLine("")

        sbSQL.AppendLine("SELECT Platce, MAX(UcetPlatce) AS UcetPlatce, MAX(Konto) AS Konto, MAX(PozadovanaKauce) AS PozadovanaKauce, MAX(Pozadavky) AS Pozadavky")
        sbSQL.AppendLine("INTO #TmpVkladanePozadavky")
        sbSQL.AppendLine("FROM #TmpUbytovani")
        sbSQL.AppendLine("GROUP BY Platce")
        sbSQL.AppendLine("")

        sbSQL.AppendLine("INSERT INTO " & RemoteDBCatalog & ".dbo.PozadavkyNaUhrady (IDKlienti, IDTypyKont, Inkasovat, TerminSplatnosti, Popis, Castka, Zmenil, Zmeneno)")
        ' Due date is the current time; text comes from Roos.GRS(4972).
        sbSQL.AppendLine("SELECT Platce, 2, 0, GETDATE(), '" & Roos.GRS(4972) & "', PozadovanaKauce-Konto-Pozadavky, @Logged, GETDATE()")
        sbSQL.AppendLine("FROM #TmpVkladanePozadavky")
        ' Unlike the accommodation deposit, open requests reduce the amount instead of blocking
        ' it. Example: deposit 1000, Konto 300, open 200 gives a request of 500.
        sbSQL.AppendLine("WHERE (Konto + Pozadavky) < PozadovanaKauce")
        sbSQL.AppendLine("")

        sbSQL.AppendLine("DROP TABLE #TmpUbytovani")
        sbSQL.AppendLine("DROP TABLE #TmpVkladanePozadavky")

        Dim dtPoz As DataTable = RemoteDB.SQL(sbSQL.ToString)
        If (Not dtPoz Is Nothing) Then
            TableBasedCollection(Of clsPozadavekNaUhradu, Integer).UpdateSharedTable()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' For payers of listed 'R' stays who have a UcetPlatce and a positive type-0 balance, inserts
    ''' a collection request for the negated balance with the caller's due date.
    ''' </summary>
    Friend Shared Function HromadneVratitPreplatekNaUcetInkasem(ByVal RezervaceIDs As String, ByVal Splatnost As Date) As Boolean
        Dim sbSQL As New StringBuilder
        Dim RemoteDBCatalog As String = cz.solrovan.sys.clsPripojeni.ActualSystemCatalog

        If String.IsNullOrEmpty(RezervaceIDs) Then RezervaceIDs = "''"
        Dim UbytovaniWhere = "U.ID IN(" & RezervaceIDs & ")"

        sbSQL.AppendLine("DECLARE @Splatnost AS DATETIME = " & clsSQLDatabase.NotNull(Splatnost))
        sbSQL.AppendLine("DECLARE @Logged AS SMALLINT = " & DBBase.Logged)
        sbSQL.AppendLine("")

        ' DISTINCT collapses a payer appearing in several stays into one row, so the balance is
        ' returned once.
        sbSQL.AppendLine("SELECT DISTINCT ISNULL(U.IDKlientiPlatce, U.IDKlienti) AS Platce, ISNULL(KON.Konto, 0) AS Konto")
        sbSQL.AppendLine("INTO #TmpUbytovani")
        sbSQL.AppendLine("FROM Ubytovani U")
        sbSQL.AppendLine("INNER JOIN " & RemoteDBCatalog & ".dbo.Klienti K ON K.ID=ISNULL(U.IDKlientiPlatce, U.IDKlienti)")
        sbSQL.AppendLine("LEFT JOIN " & RemoteDBCatalog & ".dbo.Konta KON ON KON.IDKlienti=K.ID AND KON.IDTypyKont=0")
        ' The KON.Konto>0 test also drops payers with no type-0 account, since their Konto is
        ' NULL.
        sbSQL.AppendLine("WHERE U.IDkTypyUbytovani='R' AND K.IDUcty IS NOT NULL AND KON.Konto IS NOT NULL AND KON.Konto>0 AND " & UbytovaniWhere)
        sbSQL.AppendLine("")

        sbSQL.AppendLine("INSERT INTO " & RemoteDBCatalog & ".dbo.PozadavkyNaUhrady (IDKlienti, IDTypyKont, Inkasovat, TerminSplatnosti, Popis, Castka, Zmenil, Zmeneno)")
        ' The amount is the balance negated: Konto 750 becomes Castka -750 with Inkasovat=1.
        sbSQL.AppendLine("SELECT Platce, 0, 1, @Splatnost, '" & Roos.GRS(1396) & "', (Konto * -1), @Logged, GETDATE()")
        sbSQL.AppendLine("FROM #TmpUbytovani")
        sbSQL.AppendLine("")

        sbSQL.AppendLine("DROP TABLE #TmpUbytovani")

        Dim dtPoz As DataTable = RemoteDB.SQL(sbSQL.ToString)
        If (Not dtPoz Is Nothing) Then
            TableBasedCollection(Of clsPozadavekNaUhradu, Integer).UpdateSharedTable()
            Return True
        End If
        Return False
    End Function

End Class
