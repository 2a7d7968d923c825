' Builds one T-SQL batch and runs it to move the passed requests of one waiting list into state P,
' each with an assigned college, without going over the college's free beds. The batch loads the
' IDs in the order they were passed and can keep only those in one state. It recomputes free beds
' per college and subtracts beds already promised to P/U requests that have no accommodation, plus
' reserves. It then cuts the list down to the total capacity and assigns in three passes: the
' IDProvozyPrefKolej college, then the IDProvozyNahrKolej college, then any college in configured
' order. The changed IDs come back as the batch's result and go to the shared request table.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Class HotelDB
    Inherits DBBase

    ''' <summary>
    ''' Převede žádosti daného pořadníku do stavu PŘEDBĚŽNĚ USPOKOJENO podle volné kapacity kolejí
    ''' </summary>
    ''' <param name="Poradnik">zpracovávaný pořadník</param>
    ''' <param name="ZadostiIDs">ID žádostí určených ke zpracování</param>
    ''' <param name="ZeStavu">pokud je zadán, zpracují se jen žádosti v tomto stavu</param>
    Friend Shared Sub ZadostiNaPredbezneUspokojene(ByVal Poradnik As clsPoradnik, ByVal ZadostiIDs As ObjectModel.ObservableCollection(Of Integer), ByVal ZeStavu As StavyZadosti?)
        ' Only the SQL text is built on the client; all of the work below runs on the server in a
        ' single RemoteDB.SQL call.
        Dim sql As New Text.StringBuilder

        ' Catalog of the other database that holds the Provozy and Klienti tables. It is put into
        ' the SQL text as a three-part name prefix, so it must be a valid database name.
        Dim currentCatalog As String = clsPripojeni.ActualSystemCatalog

        ' Single-letter state code matching Zadosti.IDkStavyZadosti. It is only used when ZeStavu
        ' has a value.
        Dim povoleneStavyZadosti As String = ""
        If ZeStavu.HasValue Then
            ' Maps each listed enum member to its letter: N undecided, P provisionally satisfied,
            ' U satisfied, X cancelled, Z rejected.
            Select Case ZeStavu
                Case StavyZadosti.Nerozhodnuta
                    povoleneStavyZadosti = "N"
                Case StavyZadosti.PredbezneUspokojena
                    povoleneStavyZadosti = "P"
                Case StavyZadosti.Uspokojena
                    povoleneStavyZadosti = "U"
                Case StavyZadosti.Zrusena
                    povoleneStavyZadosti = "X"
                Case StavyZadosti.Zamitnuta
                    povoleneStavyZadosti = "Z"
            End Select
        End If

        ' @IDUzivatele is written to Zmenil on every changed request and passed to the bed recount
        ' procedure. @IDPoradnik scopes every capacity and request query to this waiting list.
        sql.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " & clsSQLDatabase.NotNull(Logged))
        sql.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " & CStr(Poradnik.ID))
        ' The IDENTITY column C_RADKU records the position of each ID as passed. It later becomes
        ' Poradi, which decides who gets a bed first when capacity runs out.
        sql.AppendLine("DECLARE @PredaneZadosti AS TABLE(ID INT, C_RADKU INT IDENTITY(1,1))")
        ' Holds the subset of passed requests that fit into total capacity, with their original
        ' position. All three assignment passes read only from this table.
        sql.AppendLine("DECLARE @PredaneZadostiFiltrovane AS TABLE(ID INT, Poradi INT)")
        ' Collects every request ID that any pass moved to state P. Its contents form the batch's
        ' only returned rowset.
        sql.AppendLine("DECLARE @ZmeneneZadosti AS TABLE(ID INT)")
        sql.AppendLine("DECLARE @VolnychOstatni INT, @VolnychMuzi INT, @VolnychZeny INT")
        sql.AppendLine("")
        sql.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        ' The IDs are written as literal row constructors. Because they are Integers formatted
        ' with CStr, the text holds only digits and an optional minus sign.
        sql.AppendLine("INSERT INTO @PredaneZadosti(ID) VALUES")
        ' Counts items from 1 so that the 1000th, 2000th and later items each start a new INSERT.
        ' That keeps every VALUES list at or under SQL Server's limit of 1000 row constructors:
        ' the first statement gets 999 rows and each later one gets 1000.
        Dim currentN As Integer = 1
        For Each currentItem As Integer In ZadostiIDs
            ' Starting a new INSERT means the row is written without a leading comma.
            If currentN Mod 1000 = 0 Then
                sql.AppendLine("")
                sql.AppendLine("")
                sql.AppendLine("INSERT INTO @PredaneZadosti(ID) VALUES")
                sql.Append("(" & CStr(currentItem) & ")")
            ElseIf currentItem = ZadostiIDs.First Then
                sql.Append("(" & CStr(currentItem) & ")")
            Else
                sql.Append(",(" & CStr(currentItem) & ")")
            End If

            currentN += 1
        Next
        sql.AppendLine("")
        sql.AppendLine("")

        ' Applies the optional state filter before capacity is computed, so rows removed here are
        ' never counted against capacity and never assigned. The assignment passes below still
        ' require state N, whatever the filter.
        If ZeStavu.HasValue Then
            sql.AppendLine("--ponechám si jen žádosti, které mají zadaný stav")
            sql.AppendLine("DELETE PZ")
            sql.AppendLine("FROM @PredaneZadosti PZ")
            sql.AppendLine("INNER JOIN Zadosti Z ON PZ.ID=Z.ID")
            ' Deletes every passed ID whose request is in a different state. IDs with no row in
            ' Zadosti are not matched by the inner join and stay in the list.
            sql.AppendLine("WHERE Z.IDkStavyZadosti<>'" & povoleneStavyZadosti & "'")
            sql.AppendLine("")
        End If

        sql.AppendLine("--přepočtu si přehled volnych luzek")
        ' Runs before #ZbyvaVolnych is filled, so the SELECT below reads PoradnikyVolnaLuzka as
        ' left by this procedure for the current user.
        sql.AppendLine("EXEC dbo.PrepocetPoradnikyVolnaLuzka @IDUzivatele")
        sql.AppendLine("")

        sql.AppendLine("--podivam se, kolik mista na ktere koleji mam")
        ' Adds up free beds per college group: PR2 is the group of the block PR1 that the room
        ' belongs to. Free beds are split by room occupancy code: M to men, Z to women, P or X to
        ' the shared pool. NejvetsiPokoj is the largest bed count of a cell. The three Obsazeno
        ' columns start at 0 and are filled by the next UPDATE. Volnych is recomputed later, while
        ' VolnychCelkem keeps the original total.
        sql.AppendLine("SELECT PR2.ID AS IDKolej, MAX(PR2.Nazev) AS Nazev, MAX(PR2.PoradnikyPoradi) AS Poradi, SUM(PVL.VolnychLuzek) AS VolnychCelkem, SUM(PVL.VolnychLuzek) AS Volnych, SUM(CASE WHEN PVL.IDkObsazenostPoradniku='M' THEN PVL.VolnychLuzek ELSE 0 END) AS VolnychMuzi, SUM(CASE WHEN PVL.IDkObsazenostPoradniku='Z' THEN PVL.VolnychLuzek ELSE 0 END) AS VolnychZeny, SUM(CASE WHEN PVL.IDkObsazenostPoradniku IN ('P','X') THEN PVL.VolnychLuzek ELSE 0 END) AS VolnychOstatni, MAX(PVL.LuzekVBunce) AS NejvetsiPokoj, 0 AS ObsazenoMuzi, 0 AS ObsazenoZeny, 0 AS ObsazenoRezervy")
        ' #ZbyvaVolnych is the live capacity table. The passes below decrement it as they assign,
        ' so each later pass sees what is left.
        sql.AppendLine("INTO #ZbyvaVolnych")
        sql.AppendLine("FROM PoradnikyVolnaLuzka PVL")
        sql.AppendLine("INNER JOIN Pokoje POK ON POK.ID=PVL.IDPokoje")
        ' Rooms link to a block, and the block links to its group. Rooms whose block or group is
        ' missing in Provozy drop out of the capacity count.
        sql.AppendLine("INNER JOIN " & currentCatalog & ".dbo.Provozy PR1 ON POK.IDProvozyBlok=PR1.ID")
        sql.AppendLine("INNER JOIN " & currentCatalog & ".dbo.Provozy PR2 ON PR1.IDProvozySkupina=PR2.ID")
        sql.AppendLine("WHERE PVL.IDPoradniky=@IDPoradnik")
        sql.AppendLine("GROUP BY PR2.ID")
        sql.AppendLine("ORDER BY Poradi, Nazev")
        sql.AppendLine("")

        sql.AppendLine("UPDATE ZV")
        ' ObsazenoRezervy is one less than the largest cell plus the reserved beds. For example,
        ' NejvetsiPokoj 4 and 3 reserved beds in PoradnikyRezervy give 3 + 3 = 6 beds held back.
        ' With no reserve row, ISNULL turns the missing sum into 0.
        sql.AppendLine("SET ZV.ObsazenoMuzi=ISNULL(MBA.Pocet, 0), ZV.ObsazenoZeny=ISNULL(ZBA.Pocet, 0), ZV.ObsazenoRezervy=(ISNULL(ZV.NejvetsiPokoj,1)-1)+ISNULL(RE.Pocet,0)")
        sql.AppendLine("FROM #ZbyvaVolnych ZV")
        ' OUTER APPLY keeps every college row even when no reserves exist for it. SUM then yields
        ' NULL, which is handled above.
        sql.AppendLine("OUTER APPLY (" & vbTab & "SELECT SUM(ISNULL(PVR.PocetLuzek,0)) AS Pocet")
        sql.AppendLine(vbTab & vbTab & vbTab & vbTab & "FROM PoradnikyRezervy PVR")
        sql.AppendLine(vbTab & vbTab & vbTab & vbTab & "WHERE PVR.IDPoradniky=@IDPoradnik AND PVR.IDProvozyKolej=ZV.IDKolej")
        sql.AppendLine(vbTab & vbTab & vbTab & vbTab & "GROUP BY PVR.IDPoradniky, PVR.IDProvozyKolej) RE")
        ' Counts men already holding this college in state U or P without an active (Zruseno IS
        ' NULL) Ubytovani row. Those beds are promised but not yet taken, so they must not be
        ' handed out again.
        sql.AppendLine("OUTER APPLY (" & vbTab & "SELECT COUNT(*) AS Pocet")
        sql.AppendLine(vbTab & vbTab & vbTab & vbTab & "FROM Zadosti Z")
        sql.AppendLine(vbTab & vbTab & vbTab & vbTab & "LEFT JOIN Ubytovani U ON U.IDZadosti=Z.ID AND U.Zruseno IS NULL")
        sql.AppendLine(vbTab & vbTab & vbTab & vbTab & "LEFT JOIN " & currentCatalog & ".dbo.Klienti K ON K.ID=Z.IDKlienti")
        ' The test on K.Pohlavi drops requests with no matching client despite the LEFT JOIN, so
        ' only clients recorded as 'M' are counted.
        sql.AppendLine(vbTab & vbTab & vbTab & vbTab & "WHERE Z.IDkStavyZadosti IN ('U','P') AND Z.IDPoradniky=@IDPoradnik AND U.ID IS NULL AND Z.IDProvozyPridKolej=ZV.IDKolej AND K.Pohlavi='M') MBA")
        sql.AppendLine("OUTER APPLY (" & vbTab & "SELECT COUNT(*) AS Pocet")
        sql.AppendLine(vbTab & vbTab & vbTab & vbTab & "FROM Zadosti Z")
        sql.AppendLine(vbTab & vbTab & vbTab & vbTab & "LEFT JOIN Ubytovani U ON U.IDZadosti=Z.ID AND U.Zruseno IS NULL")
        sql.AppendLine(vbTab & vbTab & vbTab & vbTab & "LEFT JOIN " & currentCatalog & ".dbo.Klienti K ON K.ID=Z.IDKlienti")
        ' Same count for women ('Z'). COUNT(*) returns 0 rather than NULL when nothing matches,
        ' yet ISNULL still guards it in the SET.
        sql.AppendLine(vbTab & vbTab & vbTab & vbTab & "WHERE Z.IDkStavyZadosti IN ('U','P') AND Z.IDPoradniky=@IDPoradnik AND U.ID IS NULL AND Z.IDProvozyPridKolej=ZV.IDKolej AND K.Pohlavi='Z') ZBA")
        sql.AppendLine("")

        ' The KDispozici variables hold the free beds of one college, and the Odecet variables
        ' hold the beds to subtract from it. In this loop the overflow of each gender is passed on
        ' to the shared pool.
        sql.AppendLine("DECLARE @lKDispoziciM AS INT, @lKDispoziciZ AS INT, @lKDispoziciO AS INT")
        sql.AppendLine("DECLARE @lOdecetM AS INT, @lOdecetZ AS INT, @lOdecetO AS INT")
        sql.AppendLine("DECLARE @lIDKolej AS SMALLINT")
        sql.AppendLine("")

        ' The cursor reads from a copy because the loop body updates #ZbyvaVolnych. The fetched
        ' values therefore stay the starting figures for each college.
        sql.AppendLine("SELECT *")
        sql.AppendLine("INTO #ZbyvaVolnychPrepocetTmp")
        sql.AppendLine("FROM #ZbyvaVolnych")
        sql.AppendLine("")

        sql.AppendLine("DECLARE prepocetVolnych_cursor CURSOR FOR")
        sql.AppendLine(vbTab & "SELECT IDKolej, VolnychMuzi, VolnychZeny, VolnychOstatni, ObsazenoMuzi, ObsazenoZeny, ObsazenoRezervy")
        sql.AppendLine(vbTab & "FROM #ZbyvaVolnychPrepocetTmp")
        sql.AppendLine(vbTab)
        sql.AppendLine("OPEN prepocetVolnych_cursor")
        sql.AppendLine("")
        ' Each fetch loads one college: its men, women and shared free beds, then its promised
        ' men, promised women and held-back beds.
        sql.AppendLine("FETCH NEXT FROM prepocetVolnych_cursor")
        sql.AppendLine("INTO @lIDKolej, @lKDispoziciM, @lKDispoziciZ, @lKDispoziciO, @lOdecetM, @lOdecetZ, @lOdecetO")
        sql.AppendLine("")
        sql.AppendLine("WHILE @@FETCH_STATUS = 0")
        sql.AppendLine("BEGIN")
        sql.AppendLine("")
        sql.AppendLine(vbTab & "--Muži")
        ' If free men's beds exceed the promised ones, the promise is covered inside the men's
        ' beds and nothing overflows. On equality the ELSE branch runs, and it also leaves an
        ' overflow of 0.
        sql.AppendLine(vbTab & "IF @lKDispoziciM > @lOdecetM")
        sql.AppendLine(vbTab & "BEGIN")
        sql.AppendLine(vbTab & vbTab & "UPDATE #ZbyvaVolnych")
        sql.AppendLine(vbTab & vbTab & "SET VolnychMuzi = VolnychMuzi - @lOdecetM, ObsazenoMuzi = 0")
        sql.AppendLine(vbTab & vbTab & "WHERE IDKolej=@lIDKolej")
        sql.AppendLine(vbTab & vbTab)
        sql.AppendLine(vbTab & vbTab & "SET @lOdecetM = 0")
        sql.AppendLine(vbTab & "END")
        sql.AppendLine(vbTab & "ELSE")
        sql.AppendLine(vbTab & "BEGIN")
        sql.AppendLine(vbTab & vbTab & "UPDATE #ZbyvaVolnych")
        ' Inside one UPDATE, SQL Server evaluates the right side from the pre-update row, so
        ' ObsazenoMuzi is reduced by the old VolnychMuzi before it is zeroed.
        sql.AppendLine(vbTab & vbTab & "SET VolnychMuzi = 0, ObsazenoMuzi = ObsazenoMuzi - VolnychMuzi")
        sql.AppendLine(vbTab & vbTab & "WHERE IDKolej=@lIDKolej")
        sql.AppendLine("")
        ' The part of the promise not covered by men's beds carries over and is taken from the
        ' shared pool. For example, 2 free and 5 promised leave an overflow of 3.
        sql.AppendLine(vbTab & vbTab & "SET @lOdecetM = @lOdecetM - @lKDispoziciM")
        sql.AppendLine(vbTab & "END")
        sql.AppendLine("")
        sql.AppendLine(vbTab & "--Ženy")
        ' Women are handled exactly like men. Their overflow is kept in @lOdecetZ for the shared
        ' pool step.
        sql.AppendLine(vbTab & "IF @lKDispoziciZ > @lOdecetZ")
        sql.AppendLine(vbTab & "BEGIN")
        sql.AppendLine(vbTab & vbTab & "UPDATE #ZbyvaVolnych")
        sql.AppendLine(vbTab & vbTab & "SET VolnychZeny = VolnychZeny - @lOdecetZ, ObsazenoZeny = 0")
        sql.AppendLine(vbTab & vbTab & "WHERE IDKolej=@lIDKolej")
        sql.AppendLine("")
        sql.AppendLine(vbTab & vbTab & "SET @lOdecetZ = 0")
        sql.AppendLine(vbTab & "END")
        sql.AppendLine(vbTab & "ELSE")
        sql.AppendLine(vbTab & "BEGIN")
        sql.AppendLine(vbTab & vbTab & "UPDATE #ZbyvaVolnych")
        sql.AppendLine(vbTab & vbTab & "SET VolnychZeny = 0, ObsazenoZeny = ObsazenoZeny - VolnychZeny")
        sql.AppendLine(vbTab & vbTab & "WHERE IDKolej=@lIDKolej")
        sql.AppendLine("")
        sql.AppendLine(vbTab & vbTab & "SET @lOdecetZ = @lOdecetZ - @lKDispoziciZ")
        sql.AppendLine(vbTab & "END")
        sql.AppendLine("")
        sql.AppendLine(vbTab & "--Ostatní")
        sql.AppendLine(vbTab & "UPDATE #ZbyvaVolnych")
        ' The shared pool pays the overflow of both genders plus the held-back beds, and all
        ' Obsazeno counters are cleared. For example, pool 8, men overflow 0, women overflow 3 and
        ' held back 6 give 8 − 0 − 3 − 6 = −1.
        sql.AppendLine(vbTab & "SET ObsazenoMuzi=0, ObsazenoZeny=0, ObsazenoRezervy=0, VolnychOstatni = VolnychOstatni - @lOdecetM - @lOdecetZ - @lOdecetO")
        sql.AppendLine(vbTab & "WHERE IDKolej=@lIDKolej")
        sql.AppendLine("")
        sql.AppendLine(vbTab & "--upravím záporné zůstatky kapacity")
        sql.AppendLine(vbTab & "UPDATE #ZbyvaVolnych")
        ' A negative pool means a deficit d = −VolnychOstatni, which is split between the genders.
        ' Men lose FLOOR((d+1)/2) and women lose FLOOR(d/2), using integer division. With d = 5,
        ' men lose 3 and women lose 2. With d = 1, men lose 1 and women lose 0.
        sql.AppendLine(vbTab & "SET VolnychMuzi=VolnychMuzi-FLOOR(((-1*VolnychOstatni)+1)/2), VolnychZeny=VolnychZeny-FLOOR((-1*VolnychOstatni)/2)")
        sql.AppendLine(vbTab & "WHERE IDKolej=@lIDKolej AND VolnychOstatni<0")
        sql.AppendLine("")
        ' The next three updates clamp every count to at least 0. The TOP values used in later
        ' passes are therefore never negative.
        sql.AppendLine(vbTab & "UPDATE #ZbyvaVolnych")
        sql.AppendLine(vbTab & "SET VolnychMuzi=0")
        sql.AppendLine(vbTab & "WHERE IDKolej=@lIDKolej AND VolnychMuzi<0")
        sql.AppendLine("")
        sql.AppendLine(vbTab & "UPDATE #ZbyvaVolnych")
        sql.AppendLine(vbTab & "SET VolnychZeny=0")
        sql.AppendLine(vbTab & "WHERE IDKolej=@lIDKolej AND VolnychZeny<0")
        sql.AppendLine(vbTab)
        sql.AppendLine(vbTab & "UPDATE #ZbyvaVolnych")
        sql.AppendLine(vbTab & "SET VolnychOstatni=0")
        sql.AppendLine(vbTab & "WHERE IDKolej=@lIDKolej AND VolnychOstatni<0")
        sql.AppendLine("")
        sql.AppendLine(vbTab & "UPDATE #ZbyvaVolnych")
        ' Volnych becomes the corrected total. Continuing the example, men 6 − 1 = 5, women 0 and
        ' pool 0 give 5.
        sql.AppendLine(vbTab & "SET Volnych=VolnychMuzi+VolnychZeny+VolnychOstatni")
        sql.AppendLine(vbTab & "WHERE IDKolej=@lIDKolej")
        sql.AppendLine("")
        sql.AppendLine(vbTab & "FETCH NEXT FROM prepocetVolnych_cursor")
        sql.AppendLine(vbTab & "INTO @lIDKolej, @lKDispoziciM, @lKDispoziciZ, @lKDispoziciO, @lOdecetM, @lOdecetZ, @lOdecetO")
        sql.AppendLine("END")
        sql.AppendLine("")
        sql.AppendLine("CLOSE prepocetVolnych_cursor")
        sql.AppendLine("DEALLOCATE prepocetVolnych_cursor")
        sql.AppendLine("")
        ' From here on #ZbyvaVolnych holds the usable beds per college and gender, and every pass
        ' below decrements it.
        sql.AppendLine("DROP TABLE #ZbyvaVolnychPrepocetTmp")
        sql.AppendLine("")

        sql.AppendLine("--nechám si v předaných žádostech pouze ty, které se mi vlezou do kapacity")
        ' The totals are summed over all colleges. ISNULL gives 0 when the table is empty, so
        ' TOP(0) then selects nothing.
        sql.AppendLine("SELECT @VolnychMuzi=ISNULL(SUM(VolnychMuzi),0)")
        sql.AppendLine("FROM #ZbyvaVolnych")
        sql.AppendLine("")
        sql.AppendLine("SELECT @VolnychZeny=ISNULL(SUM(VolnychZeny),0)")
        sql.AppendLine("FROM #ZbyvaVolnych")
        sql.AppendLine("")
        sql.AppendLine("SELECT @VolnychOstatni=ISNULL(SUM(VolnychOstatni),0)")
        sql.AppendLine("FROM #ZbyvaVolnych ")
        sql.AppendLine("")
        ' The three inserts run in a fixed order: first men up to men's capacity, then women up to
        ' women's capacity, then anyone left up to the shared capacity. The NOT EXISTS in each
        ' insert stops a request from being taken twice.
        sql.AppendLine("INSERT INTO @PredaneZadostiFiltrovane(ID, Poradi)")
        ' TOP with ORDER BY C_RADKU takes men in the order passed. For example, with capacities
        ' men 2, women 1, shared 1 and the list M1, M2, M3, Z1, Z2, the inserts keep M1, M2, then
        ' Z1, then M3, and Z2 is left out.
        sql.AppendLine("SELECT TOP(@VolnychMuzi) PZ.ID, PZ.C_RADKU")
        sql.AppendLine("FROM @PredaneZadosti PZ")
        sql.AppendLine("INNER JOIN Zadosti Z ON PZ.ID=Z.ID")
        sql.AppendLine("INNER JOIN " & currentCatalog & ".dbo.Klienti K ON K.ID=Z.IDKlienti")
        sql.AppendLine("WHERE K.Pohlavi='M' AND NOT EXISTS (" & vbTab & "SELECT PZF.ID")
        sql.AppendLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "FROM @PredaneZadostiFiltrovane PZF")
        sql.AppendLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "WHERE PZF.ID=PZ.ID)")
        sql.AppendLine("ORDER BY PZ.C_RADKU")
        sql.AppendLine("")
        sql.AppendLine("INSERT INTO @PredaneZadostiFiltrovane(ID, Poradi)")
        sql.AppendLine("SELECT TOP(@VolnychZeny) PZ.ID, PZ.C_RADKU")
        sql.AppendLine("FROM @PredaneZadosti PZ")
        sql.AppendLine("INNER JOIN Zadosti Z ON Z.ID=PZ.ID")
        sql.AppendLine("INNER JOIN " & currentCatalog & ".dbo.Klienti K ON K.ID=Z.IDKlienti")
        sql.AppendLine("WHERE K.Pohlavi='Z' AND NOT EXISTS (" & vbTab & "SELECT PZF.ID")
        sql.AppendLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "FROM @PredaneZadostiFiltrovane PZF")
        sql.AppendLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "WHERE PZF.ID=PZ.ID)")
        sql.AppendLine("ORDER BY PZ.C_RADKU")
        sql.AppendLine("")
        sql.AppendLine("INSERT INTO @PredaneZadostiFiltrovane(ID, Poradi)")
        ' This last insert has no join to Klienti, so it can also take requests whose client has
        ' no gender or no client row at all.
        sql.AppendLine("SELECT TOP(@VolnychOstatni) PZ.ID, PZ.C_RADKU")
        sql.AppendLine("FROM @PredaneZadosti PZ")
        sql.AppendLine("WHERE NOT EXISTS (" & vbTab & "SELECT PZF.ID")
        sql.AppendLine(vbTab & vbTab & vbTab & vbTab & vbTab & "FROM @PredaneZadostiFiltrovane PZF")
        sql.AppendLine(vbTab & vbTab & vbTab & vbTab & vbTab & "WHERE PZF.ID=PZ.ID)")
        sql.AppendLine("ORDER BY PZ.C_RADKU")
        sql.AppendLine("")
        sql.AppendLine("")

        'primární koleje
        sql.AppendLine("--!!!začínám přidělovat koleje")
        ' Each of the three passes copies #ZbyvaVolnych into its own temporary table and iterates
        ' over that snapshot, while decrementing the live #ZbyvaVolnych. A later pass's snapshot
        ' therefore starts from what earlier passes left.
        sql.AppendLine("--Pridelim primarne vybrane koleje")
        sql.AppendLine("DECLARE @lVolnychM AS INT, @lVolnychZ AS INT, @lVolnychO AS INT")
        sql.AppendLine("DECLARE @lPocetZmenenychZadostiM AS INT, @lPocetZmenenychZadostiZ AS INT, @lPocetZmenenychZadostiO AS INT")

        ' These per-iteration tables receive OUTPUT rows from one college's updates. They are
        ' emptied at the end of every iteration, so the counts below cover only that college.
        sql.AppendLine("DECLARE @lUpraveneZadostiM AS TABLE(ID INT)")
        sql.AppendLine("DECLARE @lUpraveneZadostiZ AS TABLE(ID INT)")
        sql.AppendLine("DECLARE @lUpraveneZadostiO AS TABLE(ID INT) ")

        sql.AppendLine("")
        sql.AppendLine("SELECT *")
        sql.AppendLine("INTO #ZbyvaVolnychPrimarniTmp")
        sql.AppendLine("FROM #ZbyvaVolnych")
        sql.AppendLine("")
        ' This cursor has no ORDER BY. Here that is harmless, because a request names one primary
        ' college and is matched only by that college.
        sql.AppendLine("DECLARE primarniKolej_cursor CURSOR FOR")
        sql.AppendLine(vbTab & "SELECT IDKolej, VolnychMuzi, VolnychZeny, VolnychOstatni")
        sql.AppendLine(vbTab & "FROM #ZbyvaVolnychPrimarniTmp")
        sql.AppendLine(vbTab)
        sql.AppendLine("OPEN primarniKolej_cursor")
        sql.AppendLine("")
        sql.AppendLine("FETCH NEXT FROM primarniKolej_cursor")
        sql.AppendLine("INTO @lIDKolej, @lVolnychM, @lVolnychZ, @lVolnychO")
        sql.AppendLine("")
        sql.AppendLine("WHILE @@FETCH_STATUS = 0")
        sql.AppendLine("BEGIN")
        sql.AppendLine("")

        ' The updatable CTE picks the first @lVolnychM men, by Poradi, who are still in state N,
        ' have no assigned college, belong to this waiting list and name this college as primary.
        ' Updating the CTE changes those Zadosti rows.
        sql.AppendLine(vbTab & "WITH PrideleniPrimarni AS (")
        sql.AppendLine(vbTab & vbTab & "SELECT TOP(@lVolnychM) Z.*")
        sql.AppendLine(vbTab & vbTab & "FROM @PredaneZadostiFiltrovane PZF")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN Zadosti Z ON Z.ID=PZF.ID")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN " & currentCatalog & ".dbo.Klienti K ON Z.IDKlienti=K.ID")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN #ZbyvaVolnychPrimarniTmp ZV ON ZV.IDKolej=Z.IDProvozyPrefKolej")
        ' Requiring state N and IDProvozyPridKolej IS NULL means a request already moved in this
        ' run is skipped by every later statement. A request assigned here cannot be assigned
        ' again.
        sql.AppendLine(vbTab & vbTab & "WHERE Z.IDkStavyZadosti='N' AND Z.IDProvozyPrefKolej=@lIDKolej AND Z.IDPoradniky=@IDPoradnik AND Z.IDProvozyPridKolej IS NULL AND K.Pohlavi='M'")
        sql.AppendLine(vbTab & vbTab & "ORDER BY PZF.Poradi)")
        sql.AppendLine(vbTab & "UPDATE PrideleniPrimarni")
        ' Sets state P and the assigned college, clears Uspokojeno, and stamps the time and user
        ' on each chosen request.
        sql.AppendLine(vbTab & "SET IDkStavyZadosti='P', IDProvozyPridKolej=@lIDKolej, Uspokojeno=NULL, Zmeneno=GETDATE(), Zmenil=@IDUzivatele")
        ' The trailing semicolon is needed because the next statement begins with WITH, and T-SQL
        ' requires the statement before a CTE to be terminated.
        sql.AppendLine(vbTab & "OUTPUT inserted.ID INTO @lUpraveneZadostiM;")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "WITH PrideleniPrimarni AS (")
        sql.AppendLine(vbTab & vbTab & "SELECT TOP(@lVolnychZ) Z.*")
        sql.AppendLine(vbTab & vbTab & "FROM @PredaneZadostiFiltrovane PZF")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN Zadosti Z ON Z.ID=PZF.ID")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN " & currentCatalog & ".dbo.Klienti K ON Z.IDKlienti=K.ID")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN #ZbyvaVolnychPrimarniTmp ZV ON ZV.IDKolej=Z.IDProvozyPrefKolej")
        sql.AppendLine(vbTab & vbTab & "WHERE Z.IDkStavyZadosti='N' AND Z.IDProvozyPrefKolej=@lIDKolej AND Z.IDPoradniky=@IDPoradnik AND Z.IDProvozyPridKolej IS NULL AND K.Pohlavi='Z'")
        sql.AppendLine(vbTab & vbTab & "ORDER BY PZF.Poradi)")
        sql.AppendLine(vbTab & "UPDATE PrideleniPrimarni")
        sql.AppendLine(vbTab & "SET IDkStavyZadosti='P', IDProvozyPridKolej=@lIDKolej, Uspokojeno=NULL, Zmeneno=GETDATE(), Zmenil=@IDUzivatele")
        sql.AppendLine(vbTab & "OUTPUT inserted.ID INTO @lUpraveneZadostiZ;")
        sql.AppendLine("")

        ' The shared capacity has no gender test. Men and women left over after their own quotas,
        ' and requests with no client, can fill it. TOP(@lVolnychO) limits the count.
        sql.AppendLine(vbTab & "WITH PrideleniPrimarni AS (")
        sql.AppendLine(vbTab & vbTab & "SELECT TOP(@lVolnychO) Z.*")
        sql.AppendLine(vbTab & vbTab & "FROM @PredaneZadostiFiltrovane PZF")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN Zadosti Z ON Z.ID=PZF.ID")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN #ZbyvaVolnychPrimarniTmp ZV ON ZV.IDKolej=Z.IDProvozyPrefKolej")
        sql.AppendLine(vbTab & vbTab & "WHERE Z.IDkStavyZadosti='N' AND Z.IDProvozyPrefKolej=@lIDKolej AND Z.IDPoradniky=@IDPoradnik AND Z.IDProvozyPridKolej IS NULL")
        sql.AppendLine(vbTab & vbTab & "ORDER BY PZF.Poradi)")
        sql.AppendLine(vbTab & "UPDATE PrideleniPrimarni")
        sql.AppendLine(vbTab & "SET IDkStavyZadosti='P', IDProvozyPridKolej=@lIDKolej, Uspokojeno=NULL, Zmeneno=GETDATE(), Zmenil=@IDUzivatele")
        sql.AppendLine(vbTab & "OUTPUT inserted.ID INTO @lUpraveneZadostiO;")
        sql.AppendLine("")

        ' The counts of changed rows per group are the number of beds to take from this college in
        ' the live table.
        sql.AppendLine(vbTab & "SELECT @lPocetZmenenychZadostiM=COUNT(*)")
        sql.AppendLine(vbTab & "FROM @lUpraveneZadostiM")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "SELECT @lPocetZmenenychZadostiZ=COUNT(*)")
        sql.AppendLine(vbTab & "FROM @lUpraveneZadostiZ")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "SELECT @lPocetZmenenychZadostiO=COUNT(*)")
        sql.AppendLine(vbTab & "FROM @lUpraveneZadostiO")
        sql.AppendLine("")

        ' Only #ZbyvaVolnych is decremented. The cursor keeps reading the unchanged snapshot, and
        ' the substitute and other passes see the reduced figures when they copy the live table.
        sql.AppendLine(vbTab & "UPDATE ZV")
        sql.AppendLine(vbTab & "SET ZV.VolnychMuzi=ZV.VolnychMuzi-@lPocetZmenenychZadostiM, ZV.VolnychZeny=ZV.VolnychZeny-@lPocetZmenenychZadostiZ, ZV.VolnychOstatni=ZV.VolnychOstatni-@lPocetZmenenychZadostiO")
        sql.AppendLine(vbTab & "FROM #ZbyvaVolnych ZV")
        sql.AppendLine(vbTab & "WHERE ZV.IDKolej=@lIDKolej")
        sql.AppendLine("")

        ' Every changed ID is collected for the final result before the per-iteration tables are
        ' cleared.
        sql.AppendLine(vbTab & "INSERT INTO @ZmeneneZadosti(ID)")
        sql.AppendLine(vbTab & "SELECT ID")
        sql.AppendLine(vbTab & "FROM @lUpraveneZadostiM")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "INSERT INTO @ZmeneneZadosti(ID)")
        sql.AppendLine(vbTab & "SELECT ID")
        sql.AppendLine(vbTab & "FROM @lUpraveneZadostiZ")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "INSERT INTO @ZmeneneZadosti(ID)")
        sql.AppendLine(vbTab & "SELECT ID")
        sql.AppendLine(vbTab & "FROM @lUpraveneZadostiO")
        sql.AppendLine("")

        ' Clears the per-iteration tables. Without this, the next college's COUNT(*) would include
        ' this college's rows and subtract them again.
        sql.AppendLine("    DELETE FROM @lUpraveneZadostiM WHERE 1=1")
        sql.AppendLine(vbTab & "DELETE FROM @lUpraveneZadostiZ WHERE 1=1")
        sql.AppendLine(vbTab & "DELETE FROM @lUpraveneZadostiO WHERE 1=1")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "FETCH NEXT FROM primarniKolej_cursor")
        sql.AppendLine(vbTab & "INTO @lIDKolej, @lVolnychM, @lVolnychZ, @lVolnychO")
        sql.AppendLine("END")
        sql.AppendLine("")

        sql.AppendLine("CLOSE primarniKolej_cursor")
        sql.AppendLine("DEALLOCATE primarniKolej_cursor")
        sql.AppendLine("")
        sql.AppendLine("DROP TABLE #ZbyvaVolnychPrimarniTmp")
        sql.AppendLine("")

        'náhradní koleje
        sql.AppendLine("--Pridelim nahradni koleje")
        ' The substitute pass takes a new snapshot after the primary pass, so its TOP limits are
        ' the beds still free.
        sql.AppendLine("SELECT *")
        sql.AppendLine("INTO #ZbyvaVolnychNahradniTmp")
        sql.AppendLine("FROM #ZbyvaVolnych")
        sql.AppendLine("")

        ' Resets the per-iteration tables so this pass starts empty even when the previous cursor
        ' read no rows.
        sql.AppendLine("DELETE FROM @lUpraveneZadostiM WHERE 1=1")
        sql.AppendLine("DELETE FROM @lUpraveneZadostiZ WHERE 1=1")
        sql.AppendLine("DELETE FROM @lUpraveneZadostiO WHERE 1=1")
        sql.AppendLine("")

        sql.AppendLine("DECLARE nahradniKolej_cursor CURSOR FOR")
        sql.AppendLine(vbTab & "SELECT IDKolej, VolnychMuzi, VolnychZeny, VolnychOstatni")
        sql.AppendLine(vbTab & "FROM #ZbyvaVolnychNahradniTmp")
        sql.AppendLine("")
        sql.AppendLine("OPEN nahradniKolej_cursor")
        sql.AppendLine("")
        sql.AppendLine("FETCH NEXT FROM nahradniKolej_cursor")
        sql.AppendLine("INTO @lIDKolej, @lVolnychM, @lVolnychZ, @lVolnychO")
        sql.AppendLine("")
        sql.AppendLine("WHILE @@FETCH_STATUS = 0")
        sql.AppendLine("BEGIN")
        sql.AppendLine("")

        ' Same three-step assignment as the primary pass, but it matches requests whose substitute
        ' college (IDProvozyNahrKolej) is the current one. Requests already assigned in the
        ' primary pass fail the N and IDProvozyPridKolej IS NULL tests.
        sql.AppendLine(vbTab & "WITH PrideleniNahradni AS (")
        sql.AppendLine(vbTab & vbTab & "SELECT TOP(@lVolnychM) Z.*")
        sql.AppendLine(vbTab & vbTab & "FROM @PredaneZadostiFiltrovane PZF")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN Zadosti Z ON Z.ID=PZF.ID")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN " & currentCatalog & ".dbo.Klienti K ON Z.IDKlienti=K.ID")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN #ZbyvaVolnychNahradniTmp ZV ON ZV.IDKolej=Z.IDProvozyNahrKolej")
        sql.AppendLine(vbTab & vbTab & "WHERE Z.IDkStavyZadosti='N' AND Z.IDProvozyNahrKolej=@lIDKolej AND Z.IDPoradniky=@IDPoradnik AND Z.IDProvozyPridKolej IS NULL AND K.Pohlavi='M'")
        sql.AppendLine(vbTab & vbTab & "ORDER BY PZF.Poradi)")
        sql.AppendLine(vbTab & "UPDATE PrideleniNahradni")
        sql.AppendLine(vbTab & "SET IDkStavyZadosti='P', IDProvozyPridKolej=@lIDKolej, Uspokojeno=NULL, Zmeneno=GETDATE(), Zmenil=@IDUzivatele")
        sql.AppendLine(vbTab & "OUTPUT inserted.ID INTO @lUpraveneZadostiM;")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "WITH PrideleniNahradni AS (")
        sql.AppendLine(vbTab & vbTab & "SELECT TOP(@lVolnychZ) Z.*")
        sql.AppendLine(vbTab & vbTab & "FROM @PredaneZadostiFiltrovane PZF")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN Zadosti Z ON Z.ID=PZF.ID")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN " & currentCatalog & ".dbo.Klienti K ON Z.IDKlienti=K.ID")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN #ZbyvaVolnychNahradniTmp ZV ON ZV.IDKolej=Z.IDProvozyNahrKolej")
        sql.AppendLine(vbTab & vbTab & "WHERE Z.IDkStavyZadosti='N' AND Z.IDProvozyNahrKolej=@lIDKolej AND Z.IDPoradniky=@IDPoradnik AND Z.IDProvozyPridKolej IS NULL AND K.Pohlavi='Z'")
        sql.AppendLine(vbTab & vbTab & "ORDER BY PZF.Poradi)")
        sql.AppendLine(vbTab & "UPDATE PrideleniNahradni")
        sql.AppendLine(vbTab & "SET IDkStavyZadosti='P', IDProvozyPridKolej=@lIDKolej, Uspokojeno=NULL, Zmeneno=GETDATE(), Zmenil=@IDUzivatele")
        sql.AppendLine(vbTab & "OUTPUT inserted.ID INTO @lUpraveneZadostiZ;")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "WITH PrideleniNahradni AS (")
        sql.AppendLine(vbTab & vbTab & "SELECT TOP(@lVolnychO) Z.*")
        sql.AppendLine(vbTab & vbTab & "FROM @PredaneZadostiFiltrovane PZF")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN Zadosti Z ON Z.ID=PZF.ID")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN #ZbyvaVolnychNahradniTmp ZV ON ZV.IDKolej=Z.IDProvozyNahrKolej")
        sql.AppendLine(vbTab & vbTab & "WHERE Z.IDkStavyZadosti='N' AND Z.IDProvozyNahrKolej=@lIDKolej AND Z.IDPoradniky=@IDPoradnik AND Z.IDProvozyPridKolej IS NULL")
        sql.AppendLine(vbTab & vbTab & "ORDER BY PZF.Poradi)")
        sql.AppendLine(vbTab & "UPDATE PrideleniNahradni")
        sql.AppendLine(vbTab & "SET IDkStavyZadosti='P', IDProvozyPridKolej=@lIDKolej, Uspokojeno=NULL, Zmeneno=GETDATE(), Zmenil=@IDUzivatele")
        sql.AppendLine(vbTab & "OUTPUT inserted.ID INTO @lUpraveneZadostiO;")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "SELECT @lPocetZmenenychZadostiM=COUNT(*)")
        sql.AppendLine(vbTab & "FROM @lUpraveneZadostiM")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "SELECT @lPocetZmenenychZadostiZ=COUNT(*)")
        sql.AppendLine(vbTab & "FROM @lUpraveneZadostiZ")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "SELECT @lPocetZmenenychZadostiO=COUNT(*)")
        sql.AppendLine(vbTab & "FROM @lUpraveneZadostiO")
        sql.AppendLine("")

        ' Decrements the live capacity by what this college received in the substitute pass,
        ' keeping the figures right for the final pass.
        sql.AppendLine(vbTab & "UPDATE ZV")
        sql.AppendLine(vbTab & "SET ZV.VolnychMuzi=ZV.VolnychMuzi-@lPocetZmenenychZadostiM, ZV.VolnychZeny=ZV.VolnychZeny-@lPocetZmenenychZadostiZ, ZV.VolnychOstatni=ZV.VolnychOstatni-@lPocetZmenenychZadostiO")
        sql.AppendLine(vbTab & "FROM #ZbyvaVolnych ZV")
        sql.AppendLine(vbTab & "WHERE ZV.IDKolej=@lIDKolej")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "INSERT INTO @ZmeneneZadosti(ID)")
        sql.AppendLine(vbTab & "SELECT ID")
        sql.AppendLine(vbTab & "FROM @lUpraveneZadostiM")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "INSERT INTO @ZmeneneZadosti(ID)")
        sql.AppendLine(vbTab & "SELECT ID")
        sql.AppendLine(vbTab & "FROM @lUpraveneZadostiZ")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "INSERT INTO @ZmeneneZadosti(ID)")
        sql.AppendLine(vbTab & "SELECT ID")
        sql.AppendLine(vbTab & "FROM @lUpraveneZadostiO")
        sql.AppendLine("")

        sql.AppendLine("    DELETE FROM @lUpraveneZadostiM WHERE 1=1")
        sql.AppendLine(vbTab & "DELETE FROM @lUpraveneZadostiZ WHERE 1=1")
        sql.AppendLine(vbTab & "DELETE FROM @lUpraveneZadostiO WHERE 1=1")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "FETCH NEXT FROM nahradniKolej_cursor")
        sql.AppendLine(vbTab & "INTO @lIDKolej, @lVolnychM, @lVolnychZ, @lVolnychO")
        sql.AppendLine("END")
        sql.AppendLine("")

        sql.AppendLine("CLOSE nahradniKolej_cursor")
        sql.AppendLine("DEALLOCATE nahradniKolej_cursor")
        sql.AppendLine("")
        sql.AppendLine("DROP TABLE #ZbyvaVolnychNahradniTmp")
        sql.AppendLine("")

        'ostatní koleje
        sql.AppendLine("--Pridelim ostatni koleje")
        ' The final pass hands out any remaining capacity to requests still in state N, whatever
        ' college they asked for.
        sql.AppendLine("SELECT *")
        sql.AppendLine("INTO #ZbyvaVolnychOstatniTmp")
        sql.AppendLine("FROM #ZbyvaVolnych")
        sql.AppendLine("")

        sql.AppendLine("DELETE FROM @lUpraveneZadostiM WHERE 1=1")
        sql.AppendLine("DELETE FROM @lUpraveneZadostiZ WHERE 1=1")
        sql.AppendLine("DELETE FROM @lUpraveneZadostiO WHERE 1=1")
        sql.AppendLine("")

        ' Unlike the earlier passes, this cursor is ordered by Poradi and Nazev. The requests are
        ' not tied to a college here, so colleges earlier in that order are filled first.
        sql.AppendLine("DECLARE ostatniKolej_cursor CURSOR FOR")
        sql.AppendLine(vbTab & "SELECT IDKolej, VolnychMuzi, VolnychZeny, VolnychOstatni")
        sql.AppendLine(vbTab & "FROM #ZbyvaVolnychOstatniTmp")
        sql.AppendLine(vbTab & "ORDER BY Poradi, Nazev")
        sql.AppendLine("")
        sql.AppendLine("OPEN ostatniKolej_cursor")
        sql.AppendLine("")
        sql.AppendLine("FETCH NEXT FROM ostatniKolej_cursor")
        sql.AppendLine("INTO @lIDKolej, @lVolnychM, @lVolnychZ, @lVolnychO")
        sql.AppendLine("")
        sql.AppendLine("WHILE @@FETCH_STATUS = 0")
        sql.AppendLine("BEGIN")
        sql.AppendLine("")

        ' No college column is tested, so the first @lVolnychM remaining men by Poradi go to the
        ' current college. Whatever is left is offered to the next college.
        sql.AppendLine(vbTab & "WITH PrideleniOstatni AS (")
        sql.AppendLine(vbTab & vbTab & "SELECT TOP(@lVolnychM) Z.*")
        sql.AppendLine(vbTab & vbTab & "FROM @PredaneZadostiFiltrovane PZF")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN Zadosti Z ON Z.ID=PZF.ID")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN " & currentCatalog & ".dbo.Klienti K ON Z.IDKlienti=K.ID")
        sql.AppendLine(vbTab & vbTab & "WHERE Z.IDkStavyZadosti='N' AND Z.IDPoradniky=@IDPoradnik AND Z.IDProvozyPridKolej IS NULL AND K.Pohlavi='M'")
        sql.AppendLine(vbTab & vbTab & "ORDER BY PZF.Poradi)")
        sql.AppendLine(vbTab & "UPDATE PrideleniOstatni")
        sql.AppendLine(vbTab & "SET IDkStavyZadosti='P', IDProvozyPridKolej=@lIDKolej, Uspokojeno=NULL, Zmeneno=GETDATE(), Zmenil=@IDUzivatele")
        sql.AppendLine(vbTab & "OUTPUT inserted.ID INTO @lUpraveneZadostiM;")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "WITH PrideleniOstatni AS (")
        sql.AppendLine(vbTab & vbTab & "SELECT TOP(@lVolnychZ) Z.*")
        sql.AppendLine(vbTab & vbTab & "FROM @PredaneZadostiFiltrovane PZF")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN Zadosti Z ON Z.ID=PZF.ID")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN " & currentCatalog & ".dbo.Klienti K ON Z.IDKlienti=K.ID")
        sql.AppendLine(vbTab & vbTab & "WHERE Z.IDkStavyZadosti='N' AND Z.IDPoradniky=@IDPoradnik AND Z.IDProvozyPridKolej IS NULL AND K.Pohlavi='Z'")
        sql.AppendLine(vbTab & vbTab & "ORDER BY PZF.Poradi)")
        sql.AppendLine(vbTab & "UPDATE PrideleniOstatni")
        sql.AppendLine(vbTab & "SET IDkStavyZadosti='P', IDProvozyPridKolej=@lIDKolej, Uspokojeno=NULL, Zmeneno=GETDATE(), Zmenil=@IDUzivatele")
        sql.AppendLine(vbTab & "OUTPUT inserted.ID INTO @lUpraveneZadostiZ;")
        sql.AppendLine("")

        ' Remaining requests of any gender fill this college's shared beds, up to @lVolnychO, in
        ' Poradi order.
        sql.AppendLine(vbTab & "WITH PrideleniOstatni AS (")
        sql.AppendLine(vbTab & vbTab & "SELECT TOP(@lVolnychO) Z.*")
        sql.AppendLine(vbTab & vbTab & "FROM @PredaneZadostiFiltrovane PZF")
        sql.AppendLine(vbTab & vbTab & "INNER JOIN Zadosti Z ON Z.ID=PZF.ID")
        sql.AppendLine(vbTab & vbTab & "WHERE Z.IDkStavyZadosti='N' AND Z.IDPoradniky=@IDPoradnik AND Z.IDProvozyPridKolej IS NULL")
        sql.AppendLine(vbTab & vbTab & "ORDER BY PZF.Poradi)")
        sql.AppendLine(vbTab & "UPDATE PrideleniOstatni")
        sql.AppendLine(vbTab & "SET IDkStavyZadosti='P', IDProvozyPridKolej=@lIDKolej, Uspokojeno=NULL, Zmeneno=GETDATE(), Zmenil=@IDUzivatele")
        sql.AppendLine(vbTab & "OUTPUT inserted.ID INTO @lUpraveneZadostiO;")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "SELECT @lPocetZmenenychZadostiM=COUNT(*)")
        sql.AppendLine(vbTab & "FROM @lUpraveneZadostiM")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "SELECT @lPocetZmenenychZadostiZ=COUNT(*)")
        sql.AppendLine(vbTab & "FROM @lUpraveneZadostiZ")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "SELECT @lPocetZmenenychZadostiO=COUNT(*)")
        sql.AppendLine(vbTab & "FROM @lUpraveneZadostiO")
        sql.AppendLine("")

        ' Decrements the live table. No pass follows, so this only keeps the figures consistent
        ' until the table is dropped.
        sql.AppendLine(vbTab & "UPDATE ZV")
        sql.AppendLine(vbTab & "SET ZV.VolnychMuzi=ZV.VolnychMuzi-@lPocetZmenenychZadostiM, ZV.VolnychZeny=ZV.VolnychZeny-@lPocetZmenenychZadostiZ, ZV.VolnychOstatni=ZV.VolnychOstatni-@lPocetZmenenychZadostiO")
        sql.AppendLine(vbTab & "FROM #ZbyvaVolnych ZV")
        sql.AppendLine(vbTab & "WHERE ZV.IDKolej=@lIDKolej")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "INSERT INTO @ZmeneneZadosti(ID)")
        sql.AppendLine(vbTab & "SELECT ID")
        sql.AppendLine(vbTab & "FROM @lUpraveneZadostiM")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "INSERT INTO @ZmeneneZadosti(ID)")
        sql.AppendLine(vbTab & "SELECT ID")
        sql.AppendLine(vbTab & "FROM @lUpraveneZadostiZ")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "INSERT INTO @ZmeneneZadosti(ID)")
        sql.AppendLine(vbTab & "SELECT ID")
        sql.AppendLine(vbTab & "FROM @lUpraveneZadostiO")
        sql.AppendLine("")

        ' Clears the per-iteration tables so the next college in order counts only its own
        ' assignments.
        sql.AppendLine("    DELETE FROM @lUpraveneZadostiM WHERE 1=1")
        sql.AppendLine(vbTab & "DELETE FROM @lUpraveneZadostiZ WHERE 1=1")
        sql.AppendLine(vbTab & "DELETE FROM @lUpraveneZadostiO WHERE 1=1")
        sql.AppendLine("")

        sql.AppendLine(vbTab & "FETCH NEXT FROM ostatniKolej_cursor")
        sql.AppendLine(vbTab & "INTO @lIDKolej, @lVolnychM, @lVolnychZ, @lVolnychO")
        sql.AppendLine("END")
        sql.AppendLine("")

        sql.AppendLine("CLOSE ostatniKolej_cursor")
        sql.AppendLine("DEALLOCATE ostatniKolej_cursor")
        sql.AppendLine("")
        sql.AppendLine("DROP TABLE #ZbyvaVolnychOstatniTmp")
        sql.AppendLine("")

        ' All temporary tables and cursors are dropped or deallocated before the batch ends. A
        ' rerun on the same connection can then create them again without a name clash.
        sql.AppendLine("DROP TABLE #ZbyvaVolnych")
        sql.AppendLine("")

        ' Returns the IDs of every request this run moved to state P. The variable assignments and
        ' SELECT INTO statements above produce no rowsets.
        sql.AppendLine("SELECT ID FROM @ZmeneneZadosti")

        ' Runs the whole batch in one call. The returned table has one ID column with a row per
        ' changed request, and it is empty when nothing fit.
        Dim KOdezvaneZadosti As DataTable = RemoteDB.SQL(sql.ToString)
        ' Passes the changed IDs to the shared clsZadost table through UpdateSharedTable.
        TableBasedCollection(Of clsZadost, Integer).UpdateSharedTable(KOdezvaneZadosti)
    End Sub

End Class
