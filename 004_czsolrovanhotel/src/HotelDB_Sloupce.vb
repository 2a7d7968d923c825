' Builds T-SQL batches as text and runs them through RemoteDB.SQL, returning the resulting
' DataTable. One batch works out, day by day, how many rooms an allotment can still offer for its
' capacity and block. It subtracts assigned stays, out-of-service periods, stays without a room
' and all allotment holds, and then limits the result to the selected allotment's own quota. The
' other batch walks a group's stays that have no room and gives each one a free room of the
' group's capacity and block. It returns the rows it changed. Block lists are normalized before
' they are spliced into the SQL.
Imports System.Text
Imports cz.solrovan.sys
Imports cz.solrovan.common

Partial Public Class HotelDB
Inherits DBBase


    ''' <summary>
    ''' Re-formats a comma-separated list of block IDs so that only parsed integers and commas come
    ''' back. For example, "1, 02,3" becomes "1,2,3". A part that is not an integer, including an
    ''' empty part as in "1,,2", makes Integer.Parse throw, and nothing is built.
    ''' </summary>
    Private Shared Function NormalizujSeznamBloku(ByVal Bloky As String) As String
        ' An empty list is returned unchanged, and callers then emit "AND 0=1" instead of an IN
        ' list.
        If Bloky = "" Then Return Bloky
        Dim casti As String() = Bloky.Split(","c)
        Dim cisla(casti.Length - 1) As String
        For i As Integer = 0 To casti.Length - 1
            cisla(i) = Integer.Parse(casti(i), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", cisla)
    End Function


    ''' <summary>
    ''' Returns rows (Den, IDKapacity, IDProvozyBlok, Volnych) for the allotment's capacity and
    ''' block. Each Den is a breakpoint between Zacatek and Konec from which the count holds until
    ''' the next returned day. All intermediate state lives in temp tables created inside this one
    ''' batch.
    ''' </summary>
    Friend Shared Function DejVolnePokojeProKapacitatorAllotment(ByVal Zacatek As Date, ByVal Konec As Date, ByVal Allotment As clsAllotment, ByVal Bloky As String) As DataTable

        ' Every "IN (" & Bloky & ")" below relies on this re-formatted list.
        Bloky = NormalizujSeznamBloku(Bloky)
        Dim query As New StringBuilder

        query.AppendLine("DECLARE @Zacatek as DATE")
        query.AppendLine("DECLARE @Konec as DATE")
        query.AppendLine("")
        query.AppendLine("DECLARE @ZacatekAllotmentu as DATE")
        query.AppendLine("DECLARE @KonecAllotmentu as DATE")
        ' The allotment ID and the dates are written into the SQL as literal text produced by
        ' RemoteDB.NotNull, not as command parameters.
        query.AppendLine("DECLARE @VybranyAllotment as INT = " & RemoteDB.NotNull(Allotment.ID))
        query.AppendLine("DECLARE @KapacitaAllotmentu INT")
        query.AppendLine("DECLARE @ProvozAllotmetu INT")
        query.AppendLine("")
        query.AppendLine("")
        query.AppendLine("SELECT @Zacatek=" & RemoteDB.NotNull(Zacatek) & ", @Konec=" & RemoteDB.NotNull(Konec))
        query.AppendLine("")
        query.AppendLine("-- nachystám si tabulku pro výsledek (pro první den tam musí být všechny kombinace Kapacity a Bloků, ")
        query.AppendLine("-- pro ostatní už jen v případě, že tam začíná nějaké ubytování)")
        query.AppendLine("CREATE TABLE #Ret (Den DATE, IDKapacity INT, IDProvozyBlok SMALLINT, Volnych INT)")
        query.AppendLine("")
        query.AppendLine("--Vyberiem Obdobie Allotmentu, ktore ma zaujima")
        ' Clips the allotment's span to the requested range, giving the later of the two starts
        ' and the earlier of the two ends. If the allotment has no uncancelled rows in the blocks,
        ' MIN and MAX are NULL, the CASE comparison is unknown, and the requested dates are used.
        ' In that case @KapacitaAllotmentu stays NULL, and the final WHERE returns no rows.
        query.AppendLine("SELECT @ZacatekAllotmentu = CASE WHEN MIN(AK.Zacatek) > @Zacatek THEN MIN(AK.Zacatek) ELSE @Zacatek END, @KonecAllotmentu = CASE WHEN MAX(AK.Konec) < @Konec THEN MAX(AK.Konec) ELSE @Konec END")
        ' MAX reduces the allotment's capacity rows to a single capacity and block, and only that
        ' pair is reported at the end.
        query.AppendLine(", @KapacitaAllotmentu = MAX(AK.IDKapacity), @ProvozAllotmetu = MAX(AK.IDProvozyBlok)")
        query.AppendLine("FROM AllotmentyKapacity AK")
        query.AppendLine("WHERE IDAllotmenty = @VybranyAllotment AND AK.Zruseno IS NULL  ")
        ' With no blocks, "0=1" empties the statement instead of producing an invalid "IN ()". The
        ' same pattern repeats for every block filter below.
        If Bloky = "" Then
            query.AppendLine("   AND 0=1")
        Else
            query.AppendLine("   AND AK.IDProvozyBlok IN (" & Bloky & ")")
        End If
        query.AppendLine("")
        query.AppendLine("")
        query.AppendLine("--Tabulka pro Allotmenty rezervace v zadanem obdobi")
        query.AppendLine("CREATE TABLE #Allot (Den DATE, Zacatek DATE, Konec DATE, IDKapacity INT, IDAllotmentyKapacity INT,IDAllotmenty INT, IDProvozyBloky SMALLINT, PocetPokoju INT)")
        query.AppendLine("")
        query.AppendLine("--Vyplnim si Allotmenty v obdobi")
        query.AppendLine("INSERT INTO #Allot")
        ' Den is the later of the capacity's start and today plus the allotment's option days.
        ' From Den onward, the allotment's rooms are subtracted as held, whether or not they are
        ' booked.
        query.AppendLine("SELECT CASE WHEN DATEADD(d, A.OpceDny, GetDate()) < AK.Zacatek THEN AK.Zacatek ELSE DATEADD(d, A.OpceDny, GetDate()) END AS Den, ")
        query.AppendLine("AK.Zacatek, AK.Konec, AK.IDKapacity, AK.ID, A.ID, AK.IDProvozyBlok,  ")
        query.AppendLine("AK.PocetPokoju")
        query.AppendLine("FROM AllotmentyKapacity AK")
        query.AppendLine("INNER JOIN Allotmenty A ON AK.IDAllotmenty = A.ID")
        query.AppendLine("WHERE AK.Zruseno IS NULL AND AK.Zacatek<=@Konec AND AK.Konec>=@Zacatek")
        If Bloky = "" Then
            query.AppendLine("   AND 0=1")
        Else
            query.AppendLine("   AND AK.IDProvozyBlok IN (" & Bloky & ")")
        End If

        ' Every (capacity, block) pair that has a live room gets a zero row on the first day, so
        ' the result always starts at @Zacatek.
        query.AppendLine("-- ********* naplním nulami *********")
        query.AppendLine("-- všechny existující kombinace pro první den")
        query.AppendLine("INSERT INTO #Ret (Den, IDKapacity, IDProvozyBlok, Volnych)")
        query.AppendLine("SELECT D.Den, P.IDKapacity, P.IDProvozyBlok, 0")
        query.AppendLine("FROM (SELECT @Zacatek as Den) D")
        query.AppendLine("CROSS JOIN Pokoje P ")
        query.AppendLine("WHERE P.Zruseno IS NULL")
        If Bloky = "" Then
            query.AppendLine("   AND 0=1")
        Else
            query.AppendLine("   AND P.IDProvozyBlok IN (" & Bloky & ")")
        End If
        query.AppendLine("GROUP BY D.Den, P.IDKapacity, P.IDProvozyBlok ")
        query.AppendLine("")
        query.AppendLine("-- nejprve si dám do pomocné tabulky ubytování, která zasahují do uvedeného období. Bez tohoto opatření to bylo třeba pro jeden blok na QUANORO nepoužitelné")
        query.AppendLine("CREATE TABLE #Ub (Zacatek DATE, Konec DATE, IDPokoje INT, IDSkupiny INT, IDKapacity SMALLINT, PoradiPokojeSkupina SMALLINT)")
        query.AppendLine("")
        query.AppendLine("INSERT INTO #Ub (Zacatek, Konec, IDPokoje, IDSkupiny, IDKapacity, PoradiPokojeSkupina)")
        ' DISTINCT collapses identical stay rows. Only stays touching the clipped allotment span
        ' are kept, which limits how much the later joins have to scan.
        query.AppendLine("SELECT DISTINCT U.Zacatek, U.Konec, U.IDPokoje, U.IDSkupiny, U.IDKapacity, U.PoradiPokojeSkupina")
        query.AppendLine("FROM Ubytovani U WITH (NOLOCK)")
        query.AppendLine("WHERE U.Zacatek<=@KonecAllotmentu AND U.Konec>=@ZacatekAllotmentu AND U.Zruseno IS NULL")
        If Bloky = "" Then
            query.AppendLine("   AND 0=1")
        Else
            query.AppendLine("   AND U.IDProvozyBlok IN (" & Bloky & ")")
        End If

        query.AppendLine("--Zkratim ubytovania, ktore uz nie su v platnom allotmente")
        ' A stay of another allotment's group that runs across that allotment's Den is cut to end
        ' at Den. From that day on, the whole PocetPokoju of that allotment is subtracted anyway,
        ' so the stay would otherwise be counted twice.
        query.AppendLine("UPDATE #Ub")
        query.AppendLine("SET Konec = A.Den")
        query.AppendLine("FROM #Ub Ub")
        query.AppendLine("INNER JOIN Skupiny S ON S.ID = Ub.IDSkupiny")
        query.AppendLine("INNER JOIN #Allot A ON A.IDAllotmenty = S.IDAllotmenty AND Ub.Zacatek < A.Den AND Ub.Konec > A.Den AND A.IDAllotmenty <> @VybranyAllotment")
        query.AppendLine("")
        query.AppendLine("")
        query.AppendLine("--Odstranim ubytovania, ktore su v platnom ubytovani, pretoze ich aj tak odpocitam v allotmente na zaver")
        ' For the same reason, stays of other allotments' groups that start on or after their
        ' allotment's Den are dropped entirely. The selected allotment is excluded from both steps
        ' because its own usage is handled in the final SELECT.
        query.AppendLine("DELETE FROM #Ub")
        query.AppendLine("FROM #Ub Ub")
        query.AppendLine("INNER JOIN Skupiny S ON S.ID = Ub.IDSkupiny")
        query.AppendLine("INNER JOIN #Allot A ON A.IDAllotmenty = S.IDAllotmenty AND Ub.Zacatek >= A.Den AND A.IDAllotmenty <> @VybranyAllotment")
        query.AppendLine("")
        query.AppendLine("-- pro ostatní dny jen ty, kde začíná nebo končí nějaké ubytování (postupně pro ubytování s pokojem a ubytování bez pokoje)")
        ' Adds breakpoint days strictly inside the range where a stay starts or ends. Stays with a
        ' room take capacity and block from the room. Stays without a room take capacity from the
        ' stay and block from the group. UNION removes duplicate days, and every row starts at
        ' zero.
        query.AppendLine("INSERT INTO #Ret (Den, IDKapacity, IDProvozyBlok, Volnych)")
        query.AppendLine("SELECT DISTINCT Zacatek, P.IDKapacity, P.IDProvozyBlok, 0")
        query.AppendLine("FROM #Ub U")
        query.AppendLine("INNER JOIN Pokoje P ON P.ID=U.IDPokoje ")
        query.AppendLine("WHERE U.Zacatek>@Zacatek AND U.Zacatek<@Konec")
        If Bloky = "" Then
            query.AppendLine("   AND 0=1")
        Else
            query.AppendLine("   AND P.IDProvozyBlok IN (" & Bloky & ")")
        End If
        query.AppendLine("UNION -- tady není UNION ALL, takže mi to zajistí, že nebudou duplicity")
        query.AppendLine("SELECT DISTINCT Konec, P.IDKapacity, P.IDProvozyBlok, 0")
        query.AppendLine("FROM #Ub U")
        query.AppendLine("INNER JOIN Pokoje P ON P.ID=U.IDPokoje ")
        query.AppendLine("WHERE U.Konec>@Zacatek AND U.Konec<@Konec")
        If Bloky = "" Then
            query.AppendLine("   AND 0=1")
        Else
            query.AppendLine("   AND P.IDProvozyBlok IN (" & Bloky & ")")
        End If
        query.AppendLine("UNION -- tady není UNION ALL, takže mi to zajistí, že nebudou duplicity")
        query.AppendLine("SELECT DISTINCT U.Zacatek, U.IDKapacity, S.IDProvozyBlok, 0")
        query.AppendLine("FROM #Ub U")
        query.AppendLine("INNER JOIN Skupiny S ON S.ID=U.IDSkupiny ")
        query.AppendLine("WHERE U.Zacatek>@Zacatek AND U.Zacatek<@Konec AND U.IDPokoje IS NULL")
        If Bloky = "" Then
            query.AppendLine("   AND 0=1")
        Else
            query.AppendLine("   AND S.IDProvozyBlok IN (" & Bloky & ")")
        End If
        query.AppendLine("UNION -- tady není UNION ALL, takže mi to zajistí, že nebudou duplicity")
        query.AppendLine("SELECT DISTINCT U.Konec, U.IDKapacity, S.IDProvozyBlok, 0")
        query.AppendLine("FROM #Ub U")
        query.AppendLine("INNER JOIN Skupiny S ON S.ID=U.IDSkupiny ")
        query.AppendLine("WHERE U.Konec>@Zacatek AND U.Konec<@Konec  AND U.IDPokoje IS NULL")
        If Bloky = "" Then
            query.AppendLine("   AND 0=1")
        Else
            query.AppendLine("   AND S.IDProvozyBlok IN (" & Bloky & ")")
        End If

        query.AppendLine("UNION -- tady není UNION ALL, takže mi to zajistí, že nebudou duplicity")
        ' Allotment boundaries are also breakpoints: each hold's Den, each end before @Konec, and
        ' the selected allotment's own start, which the final CASE needs as a separate day.
        query.AppendLine("SELECT DISTINCT A.Den, A.IDKapacity, A.IDProvozyBloky, 0  ")
        query.AppendLine("FROM #Allot A")
        query.AppendLine("UNION -- tady není UNION ALL, takže mi to zajistí, že nebudou duplicity")
        query.AppendLine("SELECT DISTINCT A.Konec, A.IDKapacity, A.IDProvozyBloky, 0")
        query.AppendLine("FROM #Allot A")
        query.AppendLine("WHERE A.Konec < @Konec")
        query.AppendLine("UNION -- tady není UNION ALL, takže mi to zajistí, že nebudou duplicity")
        query.AppendLine("SELECT DISTINCT A.Zacatek, A.IDKapacity, A.IDProvozyBloky, 0")
        query.AppendLine("FROM #Allot A")
        query.AppendLine("WHERE A.IDAllotmenty = @VybranyAllotment")
        query.AppendLine("UNION")
        ' Starts and ends of out-of-service periods inside the range are breakpoints as well.
        query.AppendLine("SELECT Zacatek, IDKapacity, IDProvozyBlok,0")
        query.AppendLine("FROM ObdobiMimoProvozPokoju OMPP")
        query.AppendLine("INNER JOIN Pokoje P ON P.ID = OMPP.IDPokoje")
        query.AppendLine("WHERE  OMPP.Zruseno IS NULL AND P.Zruseno IS NULL AND Zacatek BETWEEN @Zacatek AND @Konec")
        If Bloky = "" Then
            query.AppendLine("   AND 0=1")
        Else
            query.AppendLine("   AND P.IDProvozyBlok IN (" & Bloky & ")")
        End If
        query.AppendLine("UNION")
        query.AppendLine("SELECT Konec, IDKapacity, IDProvozyBlok,0")
        query.AppendLine("FROM ObdobiMimoProvozPokoju OMPP")
        query.AppendLine("INNER JOIN Pokoje P ON P.ID = OMPP.IDPokoje")
        query.AppendLine("WHERE OMPP.Zruseno IS NULL AND P.Zruseno IS NULL AND Konec BETWEEN @Zacatek AND @Konec")
        If Bloky = "" Then
            query.AppendLine("   AND 0=1")
        Else
            query.AppendLine("   AND P.IDProvozyBlok IN (" & Bloky & ")")
        End If
        query.AppendLine("")
        query.AppendLine("-- volné pokoje si musím napřed spočítat do pomocné tabulky, jinak to dopadne třeba na QUANORO hodně bledě...")
        ' Pairs each breakpoint with every live room of the same capacity. Block is taken from the
        ' room and is not matched to R. A capacity with no room yields a NULL row, which counts as
        ' zero and never matches in the update below.
        query.AppendLine("SELECT R.Den, R.IDKapacity, P.IDProvozyBlok, P.ID ")
        query.AppendLine("INTO #PokojoTerminy")
        query.AppendLine("FROM #Ret R")
        query.AppendLine("LEFT JOIN Pokoje P ON P.IDKapacity=R.IDKapacity AND P.Zruseno IS NULL")
        If Bloky = "" Then
            query.AppendLine("   AND 0=1")
        Else
            query.AppendLine("   AND P.IDProvozyBlok IN (" & Bloky & ")")
        End If
        ' Removes rooms occupied on that day. A stay covers Den when Zacatek <= Den < Konec, so a
        ' departure day counts as free.
        query.AppendLine("DELETE FROM #PokojoTerminy ")
        query.AppendLine("FROM #PokojoTerminy PT")
        query.AppendLine("WHERE EXISTS(SELECT * FROM #Ub U WHERE U.Zacatek <= Den AND U.Konec>Den AND U.IDPokoje=PT.ID)")
        query.AppendLine("DELETE FROM #PokojoTerminy ")
        query.AppendLine("FROM #PokojoTerminy PT")
        ' Rooms whose out-of-service period covers the day are removed with the same half-open
        ' test.
        query.AppendLine("WHERE EXISTS(SELECT * FROM ObdobiMimoProvozPokoju OMPP WHERE OMPP.Zacatek <= Den AND OMPP.Konec>Den AND OMPP.IDPokoje=PT.ID AND OMPP.Zruseno IS NULL)")
        query.AppendLine("")
        ' COUNT(DISTINCT) counts each remaining room once per day, capacity and block.
        query.AppendLine("SELECT R.Den, R.IDKapacity, R.IDProvozyBlok, COUNT(DISTINCT R.ID) as Volnych")
        query.AppendLine("INTO #VolnePokoje")
        query.AppendLine("FROM #PokojoTerminy R")
        query.AppendLine("GROUP BY R.Den, R.IDKapacity,R.IDProvozyBlok")
        query.AppendLine("")
        query.AppendLine("-- nastavím počet volných pokojů podle toho, že spočítám nezrušené pokoje, na nichž není konkrétně ubytování (tj. ubytování ")
        query.AppendLine("-- s nastaveným pokojem)")
        ' Rows with no free room find no match here and keep their zero.
        query.AppendLine("UPDATE #Ret ")
        query.AppendLine("SET Volnych = T.Volnych ")
        query.AppendLine("FROM #Ret R")
        query.AppendLine("INNER JOIN #VolnePokoje T ON T.Den=R.Den AND T.IDKapacity=R.IDKapacity AND T.IDProvozyBlok=R.IDProvozyBlok ")
        query.AppendLine("")
        query.AppendLine("-- odečtu v jednotlivých dnech tolik pokojů, kolik je jich v rezervacích na kapacitu bez zadaného pokoje")
        ' Stays without a room are counted per (group, PoradiPokojeSkupina) pair, so several stay
        ' rows for the same room slot use up one room. The block comes from the group.
        query.AppendLine("UPDATE #Ret ")
        query.AppendLine("SET Volnych=R.Volnych-S.Pocet")
        query.AppendLine("FROM #Ret R")
        query.AppendLine("INNER JOIN (")
        query.AppendLine("	SELECT T.Den, T.IDKapacity, T.IDProvozyBlok, COUNT(*) as Pocet")
        query.AppendLine("	FROM")
        query.AppendLine("		(SELECT R.Den, R.IDKapacity, R.IDProvozyBlok, U.IDSkupiny, U.PoradiPokojeSkupina ")
        query.AppendLine("		FROM #Ret R")
        query.AppendLine("		INNER JOIN #Ub U ON U.IDPokoje IS NULL AND U.Zacatek<=R.Den AND U.Konec>R.Den AND U.IDKapacity=R.IDKapacity ")
        query.AppendLine("		INNER JOIN Skupiny S ON S.ID=U.IDSkupiny AND S.IDProvozyBlok=R.IDProvozyBlok ")
        query.AppendLine("       WHERE S.Zruseno IS NULL")
        If Bloky = "" Then
            query.AppendLine("   AND 0=1")
        Else
            query.AppendLine("   AND S.IDProvozyBlok IN (" & Bloky & ")")
        End If
        query.AppendLine("		GROUP BY R.Den, R.IDKapacity, R.IDProvozyBlok, U.IDSkupiny, U.PoradiPokojeSkupina ) T ")
        query.AppendLine("	GROUP BY  T.Den, T.IDKapacity, T.IDProvozyBlok) S ON S.Den=R.Den AND S.IDKapacity=R.IDKapacity AND S.IDProvozyBlok = R.IDProvozyBlok ")
        query.AppendLine("	")
        query.AppendLine("")
        query.AppendLine("--Teraz odcitam este allotmenty")
        ' Subtracts PocetPokoju of every allotment whose hold [Den, Konec) covers the day,
        ' including the selected one. Volnych can therefore fall below zero.
        query.AppendLine("UPDATE #Ret")
        query.AppendLine("SET Volnych = R.Volnych - S.Pocet")
        query.AppendLine("FROM #Ret R")
        query.AppendLine("INNER JOIN (SELECT R.Den, R.IDKapacity, R.IDProvozyBlok, SUM(PocetPokoju) as Pocet")
        query.AppendLine("           FROM #Ret R")
        query.AppendLine("           INNER JOIN #Allot A ON R.IDKapacity = A.IDKapacity AND R.IDProvozyBlok = A.IDProvozyBloky ")
        query.AppendLine("           WHERE R.Den >= A.Den AND R.Den < A.Konec")
        query.AppendLine("           GROUP BY R.Den, R.IDKapacity, R.IDProvozyBlok) S ON S.Den=R.Den AND S.IDKapacity=R.IDKapacity AND S.IDProvozyBlok = R.IDProvozyBlok ")
        query.AppendLine("")

        query.AppendLine("-- vrátím výsledek")
        ' S counts the selected allotment's used room slots, A its quota from Den, and AL its
        ' quota from its start. With A present: A=10, S=3, Volnych=4 gives 10-3=7, while
        ' Volnych=-2 gives 10-2-3=5. Without A: AL=10 and Volnych=6 gives 6, while Volnych=12
        ' gives 10-S.
        query.AppendLine("SELECT R.Den, R.IDKapacity, R.IDProvozyBlok, --CASE WHEN R.Den < A.Den THEN ")
        query.AppendLine("                CASE WHEN A.Pocet IS NOT NULL THEN")
        query.AppendLine("                  CASE WHEN Volnych < 0 THEN ISNULL(A.Pocet,0) + R.Volnych - ISNULL(S.Pocet,0) ELSE ISNULL(A.Pocet,0) - ISNULL(S.Pocet, 0) END")
        query.AppendLine("			 ELSE")
        query.AppendLine("			    CASE WHEN Volnych < ISNULL(AL.Pocet,0) THEN Volnych ELSE ISNULL(AL.Pocet,0) - ISNULL(S.Pocet, 0) END")
        query.AppendLine("			 END as Volnych")
        query.AppendLine("")
        query.AppendLine("")
        query.AppendLine("FROM #Ret R")
        query.AppendLine("LEFT JOIN (")
        query.AppendLine("	SELECT T.Den, T.IDKapacity, T.IDProvozyBlok, COUNT(*) as Pocet")
        query.AppendLine("	FROM")
        query.AppendLine("		(SELECT R.Den, R.IDKapacity, R.IDProvozyBlok, U.IDSkupiny, U.PoradiPokojeSkupina ")
        query.AppendLine("		FROM #Ret R")
        ' Unlike the earlier subtraction, this count includes the selected allotment's stays both
        ' with and without a room, because its quota is reduced by every slot it has used.
        query.AppendLine("		INNER JOIN #Ub U ON U.Zacatek<=R.Den AND U.Konec>R.Den AND U.IDKapacity=R.IDKapacity ")
        query.AppendLine("		INNER JOIN Skupiny S ON S.ID=U.IDSkupiny AND S.IDProvozyBlok=R.IDProvozyBlok AND S.IDAllotmenty = @VybranyAllotment ")
        query.AppendLine("       WHERE S.Zruseno IS NULL")
        If Bloky = "" Then
            query.AppendLine("   AND 0=1")
        Else
            query.AppendLine("   AND S.IDProvozyBlok IN (" & Bloky & ")")
        End If
        query.AppendLine("		GROUP BY R.Den, R.IDKapacity, R.IDProvozyBlok, U.IDSkupiny, U.PoradiPokojeSkupina ) T ")
        query.AppendLine("	GROUP BY  T.Den, T.IDKapacity, T.IDProvozyBlok) S ON S.Den=R.Den AND S.IDKapacity=R.IDKapacity AND S.IDProvozyBlok = R.IDProvozyBlok ")
        ' A is non-NULL only on days inside [Den, Konec) of the selected allotment, which are the
        ' days already subtracted from Volnych.
        query.AppendLine("LEFT JOIN (SELECT R.Den, R.IDKapacity, R.IDProvozyBlok, SUM(PocetPokoju) as Pocet")
        query.AppendLine("           FROM #Ret R")
        query.AppendLine("           INNER JOIN #Allot A ON R.IDKapacity = A.IDKapacity AND R.IDProvozyBlok = A.IDProvozyBloky ")
        query.AppendLine("           WHERE (R.Den >= A.Den AND R.Den < A.Konec AND A.IDAllotmenty = @VybranyAllotment)")
        query.AppendLine("				")
        query.AppendLine("           GROUP BY R.Den, R.IDKapacity, R.IDProvozyBlok) A ON A.Den=R.Den AND A.IDKapacity=R.IDKapacity AND A.IDProvozyBlok = R.IDProvozyBlok")

        ' AL covers [Zacatek, Konec), so it also includes the option days before Den, when the
        ' quota has not yet been subtracted from Volnych.
        query.AppendLine("LEFT JOIN (SELECT R.Den, R.IDKapacity, R.IDProvozyBlok, SUM(PocetPokoju) as Pocet")
        query.AppendLine("           FROM #Ret R")
        query.AppendLine("           INNER JOIN #Allot A ON R.IDKapacity = A.IDKapacity AND R.IDProvozyBlok = A.IDProvozyBloky ")
        query.AppendLine("           WHERE ")
        query.AppendLine("				 (R.Den >= A.Zacatek AND R.Den < A.Konec AND A.IDAllotmenty = @VybranyAllotment) ")
        query.AppendLine("           GROUP BY R.Den, R.IDKapacity, R.IDProvozyBlok) AL ON AL.Den=R.Den AND AL.IDKapacity=R.IDKapacity AND AL.IDProvozyBlok = R.IDProvozyBlok")
        query.AppendLine("")
        query.AppendLine("")
        ' Of all the computed rows, only the allotment's single capacity and block are returned.
        query.AppendLine("WHERE R.IDKapacity= @KapacitaAllotmentu AND R.IDProvozyBlok = @ProvozAllotmetu")
        query.AppendLine("")

        Return RemoteDB.SQL(query.ToString)
    End Function


    ''' <summary>
    ''' Assigns rooms to the group's stays that have none, one room slot (PoradiPokojeSkupina) at a
    ''' time, and returns the Ubytovani rows it changed. A slot for which no room is free is left
    ''' without a room.
    ''' </summary>
    Friend Shared Function AutomatickyAlokujPokoje(ByVal Skupina As clsSkupina) As DataTable
        Dim query As New StringBuilder

        query.AppendLine("DECLARE @IDSkupiny INT")
        query.AppendLine("DECLARE @PoradiPokojeSkupina INT")
        query.AppendLine("DECLARE @Zac DATE")
        query.AppendLine("DECLARE @Kon DATE")
        query.AppendLine("DECLARE @IDPokoje INT")
        query.AppendLine("")
        query.AppendLine("SET @IDSkupiny=" & RemoteDB.NotNull(Skupina.ID))
        query.AppendLine("")
        ' Collects the IDs updated by each iteration for the final load.
        query.AppendLine("CREATE TABLE #ZmenenaUbytovani (ID INT)")
        query.AppendLine("")
        ' A STATIC cursor works on a snapshot, so the updates inside the loop do not change the
        ' set of slots it iterates. Slots are served by earliest start, then longest end, then
        ' slot number.
        query.AppendLine("DECLARE Poradi CURSOR STATIC FOR")
        query.AppendLine("SELECT U.PoradiPokojeSkupina, MIN(U.Zacatek) as Zac, MAX(U.Konec) as Kon")
        query.AppendLine("FROM Ubytovani U ")
        query.AppendLine("WHERE U.IDSkupiny=@IDSkupiny AND U.IDPokoje IS NULL AND U.Zruseno IS NULL")
        query.AppendLine("GROUP BY U.PoradiPokojeSkupina ")
        query.AppendLine("ORDER BY Zac, Kon DESC,PoradiPokojeSkupina ")
        query.AppendLine("")
        query.AppendLine("OPEN Poradi")
        query.AppendLine("")
        query.AppendLine("FETCH NEXT FROM Poradi ")
        query.AppendLine("INTO @PoradiPokojeSkupina, @Zac, @Kon")
        query.AppendLine("")
        query.AppendLine("WHILE @@FETCH_STATUS = 0")
        query.AppendLine("BEGIN")
        ' SELECT TOP 1 into a variable leaves it unchanged when no row matches, so it must be
        ' reset. Otherwise the previous slot's room would be reused.
        query.AppendLine("	SET @IDPokoje=NULL")
        query.AppendLine("	-- najdu pokoj, který je volný a současně byl uvolněn co možná nejpozději a popř. co možná nejdříve začíná další ubytování,")
        query.AppendLine("	-- tj. ideálně se snažím zaplácnout přesně díru, kam se akorát vejde.")
        query.AppendLine("	SELECT TOP 1 @IDPokoje=P.ID")
        query.AppendLine("	FROM Skupiny  S")
        query.AppendLine("	INNER JOIN Pokoje P ON P.IDKapacity=S.IDKapacity AND P.IDProvozyBlok=S.IDProvozyBlok AND P.Zruseno IS NULL --AND (P.MimoProvozOd IS NULL OR P.MimoProvozOd>=@Kon OR P.MimoProvozDo<=@Zac)")
        ' An out-of-service period or a stay collides when Konec > @Zac and Zacatek < @Kon. A room
        ' whose previous stay ends exactly on @Zac is still eligible.
        query.AppendLine("   LEFT JOIN ObdobiMimoProvozPokoju OMPP ON OMPP.Zruseno IS NULL AND OMPP.IDPokoje = P.ID AND OMPP.Konec>@Zac AND OMPP.Zacatek<@Kon --mimo provoz")
        query.AppendLine("	LEFT JOIN Ubytovani U ON U.Zruseno IS NULL AND U.IDPokoje=P.ID AND U.Konec>@Zac AND U.Zacatek<@Kon -- kolidující ubytování")
        query.AppendLine("	WHERE S.ID=@IDSkupiny AND U.ID IS NULL AND OMPP.ID IS NULL")
        ' Prefers the room whose last stay ended latest within the month before @Zac, then the
        ' room whose next stay starts earliest within the month after @Kon, then the room name. In
        ' SQL Server, NULL sorts last under DESC and first under ASC.
        query.AppendLine("	ORDER BY (SELECT MAX(Konec) FROM Ubytovani UPred WHERE UPred.Zruseno IS NULL AND UPred.IDPokoje=P.ID AND UPred.Konec<=@Zac AND UPred.Konec>DATEADD(m,-1,@Zac)) DESC,")
        query.AppendLine("		(SELECT MIN(Zacatek) FROM Ubytovani UPo WHERE UPo.Zruseno IS NULL AND UPo.IDPokoje=P.ID AND UPo.Zacatek>=@Kon AND UPo.Zacatek<DATEADD(m,1,@Kon)) ASC,")
        query.AppendLine("       P.Nazev")
        query.AppendLine("")
        query.AppendLine("	IF (@IDPokoje IS NOT NULL)")
        query.AppendLine("	BEGIN")
        ' The update takes effect on Ubytovani immediately, so the collision join in later
        ' iterations already sees this room as occupied for these dates.
        query.AppendLine("		UPDATE Ubytovani")
        query.AppendLine("		SET IDPokoje=@IDPokoje, Zmenil=" & Logged & ", Zmeneno=GETDATE()")
        query.AppendLine("		OUTPUT inserted.ID INTO #ZmenenaUbytovani ")
        query.AppendLine("		FROM Ubytovani")
        query.AppendLine("		WHERE IDSkupiny=@IDSkupiny AND PoradiPokojeSkupina=@PoradiPokojeSkupina ")
        ' Only rows still without a room and not cancelled are assigned.
        query.AppendLine("			AND Zruseno IS NULL AND IDPokoje IS NULL  -- pro jistotu")
        query.AppendLine("	")
        query.AppendLine("	END")

        query.AppendLine("")

        query.AppendLine("    FETCH NEXT FROM Poradi ")
        query.AppendLine("    INTO @PoradiPokojeSkupina, @Zac, @Kon")
        query.AppendLine("END ")
        query.AppendLine("CLOSE Poradi")
        query.AppendLine("DEALLOCATE Poradi")
        query.AppendLine("")
        ' The appended "AND" assumes that the load command text ends inside a WHERE clause. It
        ' narrows the load to the rows changed above.
        query.AppendLine(colUbytovani.LoadCommandForAllMembers)
        query.AppendLine("   AND ID IN (SELECT ID FROM #ZmenenaUbytovani)")

        Return RemoteDB.SQL(query.ToString)
    End Function

End Class
