' Computes how many rooms are free per day, room capacity and operating block by generating one
' SQL Server batch that builds temporary tables and leaves the result in #Ret.
' DejVolnePokojeProKapacitatorDotaz only produces that text. Each public caller appends its own
' final SELECT to the same string and sends it in a single RemoteDB.SQL call, so the # tables are
' still there when it is read. #Ret holds rows only for the first day and for days where something
' starts or ends, so a row's count also holds until the next listed day. The check of planned
' stays inserts them inside a transaction, runs the same calculation and rolls back.
Imports cz.solrovan.common

Partial Public Class HotelDB
    Inherits sys.DBBase

#Region "Declarations"

#End Region

#Region "Properties"

#Region "Database"

#End Region


#End Region


#Region "Functions"

    ''' <summary>
    ''' Vrací seznam ID oddělených čárkou, ve kterém jsou pouze celá čísla.
    ''' </summary>
    ''' <param name="Seznam">Stringové vyjádření ID oddělených čárkou.</param>
    ''' <returns>Seznam čísel oddělených čárkou; NULL, pokud v neprázdném seznamu není žádné číslo.</returns>
    Private Shared Function DejCiselnySeznam(ByVal Seznam As String) As String
        ' An empty input stays empty rather than becoming "NULL", because callers treat an empty
        ' list specially: an empty Kapacity list means no capacity filter, while an empty Bloky
        ' list turns every filter into 0=1.
        If Seznam = "" Then Return Seznam
        Dim Cisla As New List(Of String)
        For Each Polozka As String In Seznam.Split(","c)
            Dim Cislo As Long
            ' Items that are not whole numbers are dropped and the rest are re-emitted in
            ' invariant form, so only digits and minus signs reach the SQL; for example " 3, x ,5"
            ' becomes "3,5".
            If Long.TryParse(Trim(Polozka), Cislo) Then Cisla.Add(Cislo.ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        ' A non-empty list with no number, such as "x", yields "NULL", so IN (NULL) matches no row
        ' instead of producing broken SQL or dropping the filter.
        If Cisla.Count = 0 Then Return "NULL"
        Return Join(Cisla.ToArray, ",")
    End Function

    ''' <summary>
    ''' Funkce vrací SQL dotaz, který naplní dočasnou tabulku #Ret volnými pokoji v daném období.
    ''' Řádky obsahují dny v období a volné pokoje.
    ''' </summary>
    ''' <param name="Zacatek">Začátek období, pro které hledám pokoje.</param>
    ''' <param name="Konec">Konec období, pro které hledám pokoje.</param>
    ''' <param name="Bloky">Stringové vyjádření ID bloků, pro které hledám pokoje.</param>
    ''' <param name="Kapacity">Stringové vyjádření ID kapacit, pro které hledám pokoje.</param>
    ''' <returns>SQL dotaz, který připraví tabulku #Ret s volnými pokoji v daném období</returns>
    Private Shared Function DejVolnePokojeProKapacitatorDotaz(ByVal Zacatek As DateTime, _
                                                             ByVal Konec As DateTime, _
                                                             ByVal Bloky As String, _
                                                             ByVal Kapacity As String) As String
        Dim sb As New System.Text.StringBuilder()

        ' From here on the lists are either empty or digits joined by commas, and they are pasted
        ' straight into the IN clauses below.
        Bloky = DejCiselnySeznam(Bloky)
        Kapacity = DejCiselnySeznam(Kapacity)

        sb.AppendLine("DECLARE @Zacatek as DATE")
        sb.AppendLine("DECLARE @Konec as DATE")
        sb.AppendLine("")
        ' Both bounds become DATE variables, so any time part of the arguments is cut off and the
        ' whole batch works in whole days.
        sb.AppendLine("SELECT @Zacatek=" & clsSQLDatabase.NotNull(Zacatek) & ", @Konec=" & clsSQLDatabase.NotNull(Konec))
        sb.AppendLine("")
        sb.AppendLine("-- nachystám si tabulku pro výsledek (pro první den tam musí být všechny kombinace Kapacity a Bloků, ")
        sb.AppendLine("-- pro ostatní už jen v případě, že tam začíná nějaké ubytování)")
        ' Den is the day a row applies from. Volnych starts at 0 and is later set to the number of
        ' free rooms, then reduced by room-less bookings and allotments, so it can end up
        ' negative.
        sb.AppendLine("CREATE TABLE #Ret (Den DATE, IDKapacity INT, IDProvozyBlok SMALLINT, Volnych INT)")
        sb.AppendLine("")
        sb.AppendLine("")
        sb.AppendLine("--Tabulka pro Allotmenty rezervace v zadanem obdobi")
        sb.AppendLine("CREATE TABLE #Allot (Den DATE, Konec DATE, IDKapacity INT, IDAllotmentyKapacity INT, IDAllotmenty INT, IDProvozyBloky SMALLINT, PocetPokoju INT)")
        sb.AppendLine("")
        sb.AppendLine("--Vyplnim si Allotmenty v obdobi")
        sb.AppendLine("INSERT INTO #Allot")
        ' The allotment counts from the later of today plus its OpceDny and the allotment's own
        ' start. For example, if today plus OpceDny is day 15 and the allotment runs from day 10
        ' to day 20, Den is day 15.
        sb.AppendLine("SELECT CASE WHEN DATEADD(d, A.OpceDny, GetDate()) < AK.Zacatek THEN AK.Zacatek ELSE DATEADD(d, A.OpceDny, GetDate()) END AS Den, ")
        sb.AppendLine("AK.Konec, AK.IDKapacity, AK.ID, A.ID, AK.IDProvozyBlok,  ")
        ' The rooms are kept only while that day is before the start or strictly inside the
        ' allotment. If today plus OpceDny falls on or after the end, or exactly on the start,
        ' PocetPokoju is 0, though the row still exists and its days still get rows in #Ret.
        sb.AppendLine("CASE WHEN ((DATEADD(d, A.OpceDny, GetDate()) > AK.Zacatek) AND (DATEADD(d, A.OpceDny, GetDate()) < AK.Konec)) OR (DATEADD(d, A.OpceDny, GetDate()) < AK.Zacatek) THEN AK.PocetPokoju ELSE 0 END AS PocetPokoju")
        sb.AppendLine("FROM AllotmentyKapacity AK")
        sb.AppendLine("INNER JOIN Allotmenty A ON AK.IDAllotmenty = A.ID")
        sb.AppendLine("WHERE AK.Zruseno IS NULL AND AK.Zacatek<=@Konec AND AK.Konec>=@Zacatek")
        ' The capacity filter is optional: an empty Kapacity adds no condition. Blocks are
        ' required: an empty Bloky makes this and each later query return nothing.
        If Kapacity <> "" Then
            sb.AppendLine("   AND AK.IDKapacity IN (" & Kapacity & ")")
        End If
        If Bloky = "" Then
            sb.AppendLine("   AND 0=1")
        Else
            sb.AppendLine("   AND AK.IDProvozyBlok IN (" & Bloky & ")")
        End If
        sb.AppendLine("-- ********* naplním nulami *********")
        sb.AppendLine("-- všechny existující kombinace pro první den")
        ' Every capacity and block pair of non-cancelled rooms gets a row for the first day, so
        ' each pair has a value even when nothing changes in the period.
        sb.AppendLine("INSERT INTO #Ret (Den, IDKapacity, IDProvozyBlok, Volnych)")
        sb.AppendLine("SELECT D.Den, P.IDKapacity, P.IDProvozyBlok, 0")
        sb.AppendLine("FROM (SELECT @Zacatek as Den) D")
        sb.AppendLine("CROSS JOIN Pokoje P ")
        sb.AppendLine("WHERE P.Zruseno IS NULL")
        If Kapacity <> "" Then sb.AppendLine("   AND P.IDKapacity IN (" & Kapacity & ")")
        If Bloky = "" Then
            sb.AppendLine("   AND 0=1")
        Else
            sb.AppendLine("   AND P.IDProvozyBlok IN (" & Bloky & ")")
        End If
        ' The grouping leaves one row per pair, however many rooms share it.
        sb.AppendLine("GROUP BY D.Den, P.IDKapacity, P.IDProvozyBlok ")

        sb.AppendLine("")

        sb.AppendLine("-- nejprve si dám do pomocné tabulky ubytování, která zasahují do uvedeného období. Bez tohoto opatření to bylo třeba pro jeden blok na XYZ nepoužitelné")
        sb.AppendLine("CREATE TABLE #Ub (Zacatek DATE, Konec DATE, IDPokoje INT, IDSkupiny INT, IDKapacity SMALLINT, PoradiPokojeSkupina SMALLINT)")
        sb.AppendLine("")
        ' Copying only stays that overlap the period into #Ub keeps the later correlated EXISTS
        ' and join steps small. The NOLOCK hint reads Ubytovani without waiting for other
        ' transactions' locks.
        sb.AppendLine("INSERT INTO #Ub (Zacatek, Konec, IDPokoje, IDSkupiny, IDKapacity, PoradiPokojeSkupina)")
        sb.AppendLine("SELECT DISTINCT U.Zacatek, U.Konec, U.IDPokoje, U.IDSkupiny, U.IDKapacity, U.PoradiPokojeSkupina")
        sb.AppendLine("FROM Ubytovani U WITH (NOLOCK)")
        sb.AppendLine("WHERE U.Zacatek<=@Konec AND U.Konec>=@Zacatek AND U.Zruseno IS NULL")
        If Kapacity <> "" Then sb.AppendLine("   AND U.IDKapacity IN (" & Kapacity & ")")
        If Bloky = "" Then
            sb.AppendLine("   AND 0=1")
        Else
            sb.AppendLine("   AND U.IDProvozyBlok IN (" & Bloky & ")")
        End If

        sb.AppendLine("--Zkratim ubytovania, ktore uz nie su v platnom allotmente")
        ' A group stay tied to an allotment is cut to end on the allotment's Den when that day
        ' falls strictly inside the stay. From that day on, the room is counted through the
        ' allotment's PocetPokoju instead.
        sb.AppendLine("UPDATE #Ub")
        sb.AppendLine("SET Konec = A.Den")
        sb.AppendLine("FROM #Ub Ub")
        sb.AppendLine("INNER JOIN Skupiny S ON S.ID = Ub.IDSkupiny")
        sb.AppendLine("INNER JOIN #Allot A ON A.IDAllotmenty = S.IDAllotmenty AND Ub.Zacatek < A.Den AND Ub.Konec > A.Den")
        sb.AppendLine("")
        sb.AppendLine("")
        sb.AppendLine("--Odstranim ubytovania, ktore su v platnom ubytovani, pretoze ich aj tak odpocitam v allotmente na zaver")
        ' Group stays that start on or after their allotment's Den are dropped entirely, since the
        ' allotment subtraction at the end already covers those days.
        sb.AppendLine("DELETE FROM #Ub")
        sb.AppendLine("FROM #Ub Ub")
        sb.AppendLine("INNER JOIN Skupiny S ON S.ID = Ub.IDSkupiny")
        sb.AppendLine("INNER JOIN #Allot A ON A.IDAllotmenty = S.IDAllotmenty AND Ub.Zacatek >= A.Den")
        sb.AppendLine("")

        sb.AppendLine("-- pro ostatní dny jen ty, kde začíná nebo končí nějaké ubytování (postupně pro ubytování s pokojem a ubytování bez pokoje)")
        ' Between event days the occupancy does not change. Adding a row for each day where a
        ' room-bound stay starts or ends strictly inside the period gives every change point its
        ' own row.
        sb.AppendLine("INSERT INTO #Ret (Den, IDKapacity, IDProvozyBlok, Volnych)")
        sb.AppendLine("SELECT DISTINCT Zacatek, P.IDKapacity, P.IDProvozyBlok, 0")
        sb.AppendLine("FROM #Ub U")
        sb.AppendLine("INNER JOIN Pokoje P ON P.ID=U.IDPokoje ")
        sb.AppendLine("WHERE U.Zacatek>@Zacatek AND U.Zacatek<@Konec")
        If Bloky = "" Then
            sb.AppendLine("   AND 0=1")
        Else
            sb.AppendLine("   AND P.IDProvozyBlok IN (" & Bloky & ")")
        End If
        ' UNION removes duplicate rows across these selects only. It does not compare them with
        ' the first-day rows inserted earlier.
        sb.AppendLine("UNION -- tady není UNION ALL, takže mi to zajistí, že nebudou duplicity")
        sb.AppendLine("SELECT DISTINCT Konec, P.IDKapacity, P.IDProvozyBlok, 0")
        sb.AppendLine("FROM #Ub U")
        sb.AppendLine("INNER JOIN Pokoje P ON P.ID=U.IDPokoje ")
        sb.AppendLine("WHERE U.Konec>@Zacatek AND U.Konec<@Konec")
        If Bloky = "" Then
            sb.AppendLine("   AND 0=1")
        Else
            sb.AppendLine("   AND P.IDProvozyBlok IN (" & Bloky & ")")
        End If
        sb.AppendLine("UNION -- tady není UNION ALL, takže mi to zajistí, že nebudou duplicity")
        ' Stays without an assigned room take their block from the group, because no room row
        ' exists to supply it.
        sb.AppendLine("SELECT DISTINCT U.Zacatek, U.IDKapacity, S.IDProvozyBlok, 0")
        sb.AppendLine("FROM #Ub U")
        sb.AppendLine("INNER JOIN Skupiny S ON S.ID=U.IDSkupiny ")
        sb.AppendLine("WHERE U.Zacatek>@Zacatek AND U.Zacatek<@Konec AND U.IDPokoje IS NULL")
        If Bloky = "" Then
            sb.AppendLine("   AND 0=1")
        Else
            sb.AppendLine("   AND S.IDProvozyBlok IN (" & Bloky & ")")
        End If
        sb.AppendLine("UNION -- tady není UNION ALL, takže mi to zajistí, že nebudou duplicity")
        sb.AppendLine("SELECT DISTINCT U.Konec, U.IDKapacity, S.IDProvozyBlok, 0")
        sb.AppendLine("FROM #Ub U")
        sb.AppendLine("INNER JOIN Skupiny S ON S.ID=U.IDSkupiny ")
        sb.AppendLine("WHERE U.Konec>@Zacatek AND U.Konec<@Konec  AND U.IDPokoje IS NULL")
        If Bloky = "" Then
            sb.AppendLine("   AND 0=1")
        Else
            sb.AppendLine("   AND S.IDProvozyBlok IN (" & Bloky & ")")
        End If


        ' Allotment start and end days are change points too, because the subtraction at the end
        ' uses A.Den <= Den < A.Konec.
        sb.AppendLine("UNION -- tady není UNION ALL, takže mi to zajistí, že nebudou duplicity")
        sb.AppendLine("SELECT DISTINCT A.Den, A.IDKapacity, A.IDProvozyBloky, 0  ")
        sb.AppendLine("FROM #Allot A")
        sb.AppendLine("WHERE A.Den > @Zacatek AND A.Den < @Konec")

        sb.AppendLine("UNION -- tady není UNION ALL, takže mi to zajistí, že nebudou duplicity")
        sb.AppendLine("SELECT DISTINCT A.Konec, A.IDKapacity, A.IDProvozyBloky, 0")
        sb.AppendLine("FROM #Allot A")
        sb.AppendLine("WHERE A.Konec < @Konec")

        ' Start and end days of out-of-service periods that fall within the period, bounds
        ' included, add rows so that a room's removal and return are both counted.
        sb.AppendLine("UNION")
        sb.AppendLine("SELECT Zacatek, IDKapacity, IDProvozyBlok,0")
        sb.AppendLine("FROM ObdobiMimoProvozPokoju OMPP")
        sb.AppendLine("INNER JOIN Pokoje P ON P.ID = OMPP.IDPokoje")
        sb.AppendLine("WHERE  OMPP.Zruseno IS NULL AND P.Zruseno IS NULL AND Zacatek BETWEEN @Zacatek AND @Konec")
        If Kapacity <> "" Then sb.AppendLine("   AND P.IDKapacity IN (" & Kapacity & ")")
        If Bloky = "" Then
            sb.AppendLine("   AND 0=1")
        Else
            sb.AppendLine("   AND P.IDProvozyBlok IN (" & Bloky & ")")
        End If

        sb.AppendLine("UNION")
        sb.AppendLine("SELECT Konec, IDKapacity, IDProvozyBlok,0")
        sb.AppendLine("FROM ObdobiMimoProvozPokoju OMPP")
        sb.AppendLine("INNER JOIN Pokoje P ON P.ID = OMPP.IDPokoje")
        sb.AppendLine("WHERE OMPP.Zruseno IS NULL AND P.Zruseno IS NULL AND Konec BETWEEN @Zacatek AND @Konec")
        If Kapacity <> "" Then sb.AppendLine("   AND P.IDKapacity IN (" & Kapacity & ")")
        If Bloky = "" Then sb.AppendLine("   AND 0=1") Else sb.AppendLine("   AND P.IDProvozyBlok IN (" & Bloky & ")")

        sb.AppendLine("")
        sb.AppendLine("-- volné pokoje si musím napřed spočítat do pomocné tabulky, jinak to dopadne třeba na XYZ hodně bledě...")
        ' Each #Ret row is paired with every non-cancelled room of the same capacity in the
        ' requested blocks. Both steps that follow delete the rooms that are not free on that day.
        sb.AppendLine("SELECT R.Den, R.IDKapacity, P.IDProvozyBlok, P.ID ")
        sb.AppendLine("INTO #PokojoTerminy")
        sb.AppendLine("FROM #Ret R")
        ' The WHERE on P discards the rows where no room matched, and the block in the result
        ' comes from the room.
        sb.AppendLine("LEFT JOIN Pokoje P ON P.IDKapacity=R.IDKapacity AND P.Zruseno IS NULL")
        If Bloky = "" Then
            sb.AppendLine("WHERE 0=1")
        Else
            sb.AppendLine("WHERE P.IDProvozyBlok IN (" & Bloky & ")")
        End If

        ' A room is taken on Den if a room-bound stay covers it, with the arrival day counted and
        ' the departure day not.
        sb.AppendLine("DELETE FROM #PokojoTerminy ")
        sb.AppendLine("FROM #PokojoTerminy PT")
        sb.AppendLine("WHERE EXISTS(SELECT * FROM #Ub U WHERE U.Zacatek <= Den AND U.Konec>Den AND U.IDPokoje=PT.ID)")
        ' Rooms in a non-cancelled out-of-service period covering Den are removed under the same
        ' inclusive-start, exclusive-end rule.
        sb.AppendLine("DELETE FROM #PokojoTerminy ")
        sb.AppendLine("FROM #PokojoTerminy PT")
        sb.AppendLine("WHERE EXISTS(SELECT * FROM ObdobiMimoProvozPokoju OMPP WHERE OMPP.Zacatek <= Den AND OMPP.Konec>Den AND OMPP.IDPokoje=PT.ID AND OMPP.Zruseno IS NULL)")
        sb.AppendLine("")
        ' DISTINCT stops a room from being counted twice for the same day and pair.
        sb.AppendLine("SELECT R.Den, R.IDKapacity, R.IDProvozyBlok, COUNT(DISTINCT R.ID) as Volnych")
        sb.AppendLine("INTO #VolnePokoje")
        sb.AppendLine("FROM #PokojoTerminy R")
        sb.AppendLine("GROUP BY R.Den, R.IDKapacity,R.IDProvozyBlok")
        sb.AppendLine("")
        sb.AppendLine("-- nastavím počet volných pokojů podle toho, že spočítám nezrušené pokoje, na nichž není konkrétně ubytování (tj. ubytování ")
        sb.AppendLine("-- s nastaveným pokojem)")
        ' Only rows with at least one free room are matched here. The others keep Volnych = 0
        ' before the subtractions below.
        sb.AppendLine("UPDATE #Ret ")
        sb.AppendLine("SET Volnych = T.Volnych ")
        sb.AppendLine("FROM #Ret R")
        sb.AppendLine("INNER JOIN #VolnePokoje T ON T.Den=R.Den AND T.IDKapacity=R.IDKapacity AND T.IDProvozyBlok=R.IDProvozyBlok ")
        sb.AppendLine("")

        sb.AppendLine("-- odečtu v jednotlivých dnech tolik pokojů, kolik je jich v rezervacích na kapacitu bez zadaného pokoje")
        sb.AppendLine("UPDATE #Ret ")
        sb.AppendLine("SET Volnych=R.Volnych-S.Pocet")
        sb.AppendLine("FROM #Ret R")
        sb.AppendLine("INNER JOIN (")
        ' Each room-less booking is counted once per group and PoradiPokojeSkupina. For example,
        ' three rows of one group with orders 1, 1 and 2 on a day subtract 2 rooms.
        sb.AppendLine(vbTab & "SELECT T.Den, T.IDKapacity, T.IDProvozyBlok, COUNT(*) as Pocet")
        sb.AppendLine(vbTab & "FROM")
        sb.AppendLine(vbTab & vbTab & "(SELECT R.Den, R.IDKapacity, R.IDProvozyBlok, U.IDSkupiny, U.PoradiPokojeSkupina ")
        sb.AppendLine(vbTab & vbTab & "FROM #Ret R")
        sb.AppendLine(vbTab & vbTab & "INNER JOIN #Ub U ON U.IDPokoje IS NULL AND U.Zacatek<=R.Den AND U.Konec>R.Den AND U.IDKapacity=R.IDKapacity ")
        sb.AppendLine(vbTab & vbTab & "INNER JOIN Skupiny S ON S.ID=U.IDSkupiny AND S.IDProvozyBlok=R.IDProvozyBlok ")
        If Bloky = "" Then
            sb.AppendLine("   WHERE 0=1")
        Else
            sb.AppendLine("   WHERE S.IDProvozyBlok IN (" & Bloky & ")")
        End If
        sb.AppendLine(vbTab & vbTab & "GROUP BY R.Den, R.IDKapacity, R.IDProvozyBlok, U.IDSkupiny, U.PoradiPokojeSkupina ) T ")
        sb.AppendLine(vbTab & "GROUP BY  T.Den, T.IDKapacity, T.IDProvozyBlok) S ON S.Den=R.Den AND S.IDKapacity=R.IDKapacity AND S.IDProvozyBlok = R.IDProvozyBlok ")
        sb.AppendLine(vbTab)

        sb.AppendLine("")
        sb.AppendLine("--Teraz odcitam este allotmenty")
        ' The subtraction is the sum of PocetPokoju over all allotments whose [Den, Konec) range
        ' covers the row's day for the same capacity and block, and it is done after the booking
        ' subtraction.
        sb.AppendLine("UPDATE #Ret")
        sb.AppendLine("SET Volnych = R.Volnych - S.Pocet")
        sb.AppendLine("FROM #Ret R")
        sb.AppendLine("INNER JOIN (SELECT R.Den, R.IDKapacity, R.IDProvozyBlok, SUM(PocetPokoju) as Pocet")
        sb.AppendLine("           FROM #Ret R")
        sb.AppendLine("           INNER JOIN #Allot A ON R.IDKapacity = A.IDKapacity AND R.IDProvozyBlok = A.IDProvozyBloky ")
        sb.AppendLine("           WHERE R.Den >= A.Den AND R.Den < A.Konec")
        sb.AppendLine("           GROUP BY R.Den, R.IDKapacity, R.IDProvozyBlok) S ON S.Den=R.Den AND S.IDKapacity=R.IDKapacity AND S.IDProvozyBlok = R.IDProvozyBlok ")
        sb.AppendLine("")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Funkce vrací DataTable s volnými pokoji naplánovanými v daném období pro zadané bloky
    ''' Řádky obsahují dny v období a volné pokoje.
    ''' </summary>
    ''' <param name="Zacatek">Začátek období, pro které hledám pokoje.</param>
    ''' <param name="Konec">Konec období, pro které hledám pokoje.</param>
    ''' <param name="Bloky">Stringové vyjádření ID bloků, pro které hledám pokoje.</param>
    ''' <returns>DataTable s volnými pokoji v daném období</returns>
    Friend Shared Function DejVolnePokojeProKapacitator(ByVal Zacatek As DateTime, _
                                                             ByVal Konec As DateTime, _
                                                             ByVal Bloky As String) As DataTable
        Dim sb As New System.Text.StringBuilder

        ' An empty capacity list means all capacities of the given blocks are included.
        sb.AppendLine(DejVolnePokojeProKapacitatorDotaz(Zacatek, Konec, Bloky, ""))
        sb.AppendLine("-- vrátím výsledek")
        sb.AppendLine("SELECT *")
        sb.AppendLine("FROM #Ret")

        ' Creating the temporary tables and reading #Ret happen in this one call.
        Return RemoteDB.SQL(sb.ToString)
    End Function

    ''' <summary>
    ''' Kontroluje, že dostatek volných pokojů je ke každé z ubytování ve vstupní kolekci. 
    ''' Bere v úvahu ubytování, která jsou již do hotelu promítnuta, a kontroluje, že pro každou 
    ''' ubytovanou noc je k dispozici odpovídající pokoj.
    ''' </summary>
    ''' <param name="KolekceUbytovani">Kolekce ubytování, pro které jsou již vybrány pokoje.</param>
    ''' <returns>DataTable - má nulový počet řádků, pokud pro všechna ubytování v KolekceUbytovani 
    ''' je dost pokojů. Vrací ID pokojů, pro které dotyčný pokoj nestačí.</returns>
    Public Shared Function OverVolnePokojeProVytvarenaUbytovani(ByVal KolekceUbytovani As List(Of clsUbytovani)) As DataTable
        ' The range starts inverted, so the first accepted stay sets both bounds; the bounds then
        ' widen to the earliest arrival and the latest departure.
        Dim PocatekObdobi As Date = Today.AddYears(+10)
        Dim KonecObdobi As Date = Today.AddYears(-10)
        Dim SeznamBloku As New HashSet(Of String)
        Dim SeznamKapacit As New HashSet(Of String)

        Dim sb As New Text.StringBuilder

        sb.AppendLine("BEGIN TRAN")
        sb.AppendLine("   CREATE TABLE #PomUbyt (Zacatek DATE, Konec Date, IDPokoje INT)")

        For Each Ub As clsUbytovani In KolekceUbytovani
            ' Only stays with a room, both dates and no extra-bed flag take part. The others are
            ' neither inserted nor checked.
            If Ub.Pokoj Is Nothing Or Ub.Pristylka Or Not Ub.Zacatek.HasValue Or Not Ub.Konec.HasValue Then Continue For
            sb.AppendLine("INSERT INTO #PomUbyt (Zacatek, Konec, IDPokoje) ")
            sb.AppendLine("VALUES (" & clsSQLDatabase.NotNull(Ub.Zacatek.Value) & "," & _
                                  clsSQLDatabase.NotNull(Ub.Konec.Value) & "," & _
                                  clsSQLDatabase.NotNull(Ub.Pokoj.ID) & ")")
            If PocatekObdobi > Ub.Zacatek Then PocatekObdobi = Ub.Zacatek
            If KonecObdobi < Ub.Konec Then KonecObdobi = Ub.Konec
            ' The HashSets hold each block and capacity ID once, so the IN lists carry no repeats.
            SeznamBloku.Add(Ub.Pokoj.ProvozBlok.ID)
            SeznamKapacit.Add(Ub.Pokoj.Kapacita.ID)
        Next

        ' When no stay qualifies, no SQL is sent at all and the caller gets Nothing rather than an
        ' empty table.
        If SeznamBloku.Count = 0 Then Return Nothing

        ' The planned stays are written into Ubytovani inside the open transaction, so the
        ' calculation below sees them as occupying their rooms alongside the existing bookings.
        sb.AppendLine("INSERT INTO Ubytovani (Zacatek, Konec, IDPokoje, IDKapacity, IDProvozyBlok, Cena, IDkTypyUbytovani, Zmenil)")
        sb.AppendLine("SELECT Zacatek, Konec, P.ID, P.IDKapacity, P.IDProvozyBlok, 0, 'R', 0 ")
        sb.AppendLine("FROM #PomUbyt U")
        sb.AppendLine("INNER JOIN Pokoje P ON P.ID=U.IDPokoje")

        ' Both lists come from this loop, so the calculation covers only the blocks and capacities
        ' of the planned rooms over the span they occupy.
        sb.AppendLine(DejVolnePokojeProKapacitatorDotaz(PocatekObdobi, KonecObdobi, Join(SeznamBloku.ToArray, ","), Join(SeznamKapacit.ToArray, ",")))

        sb.AppendLine("SELECT DISTINCT U.IDPokoje, U.Zacatek, U.Konec")
        sb.AppendLine("FROM #PomUbyt U")
        sb.AppendLine("INNER JOIN Pokoje P ON P.ID=U.IDPokoje")
        ' The arrival day is included, the departure day of the planned stay is not.
        sb.AppendLine("INNER JOIN #Ret R ON P.IDKapacity=R.IDKapacity AND P.IDProvozyBlok=R.IDProvozyBlok AND R.Den >= U.Zacatek AND R.Den < U.Konec")
        ' A stay is reported if any event day in its nights shows more rooms used than exist for
        ' its room's capacity and block. Its arrival day always has a row, either as the first day
        ' or as a start inside the period.
        sb.AppendLine("WHERE R.Volnych<0")

        ' The rollback removes the inserted test rows, so the check leaves Ubytovani unchanged
        ' whatever it finds.
        sb.AppendLine("ROLLBACK TRAN") 'kvůli tomu, že jsem tam přidal testovací řádky do ubytování

        ' The batch runs with the XActAbort option set.
        Return RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams With {.XActAbort = True})

    End Function

    ''' <summary>
    ''' Funkce vrací nejmenší počet volných pokojů v daném období
    ''' pro zadaný provozní blok a kapacitu.
    ''' </summary>
    ''' <param name="Zacatek">Začátek období, pro které hledám pokoje.</param>
    ''' <param name="Konec">Konec období, pro které hledám pokoje.</param>
    ''' <param name="IDProvozyBlok">Kód provozního bloku, pro který hledám pokoje.</param>
    ''' <param name="IDKapacity">Kód kapacity, pro kterou hledám pokoje.</param>
    ''' <returns>Nejmenší počet volných pokojů v daném období</returns>
    Public Shared Function DejPocetVolnychPokojuVObdobi(ByVal Zacatek As DateTime, _
                                                       ByVal Konec As DateTime, _
                                                       ByVal IDProvozyBlok As Short, _
                                                       ByVal IDKapacity As Integer) As Integer
        Dim sb As New System.Text.StringBuilder
        Dim dt As DataTable

        ' The block and capacity numbers are converted to strings here, so each becomes a one-item
        ' list such as "3".
        sb.AppendLine(DejVolnePokojeProKapacitatorDotaz(Zacatek, Konec, IDProvozyBlok, IDKapacity))
        sb.AppendLine("SELECT MIN(Volnych) FROM #Ret")
        dt = RemoteDB.SQL(sb.ToString)

        ' MIN is NULL when #Ret has no rows, for example when no non-cancelled room has this block
        ' and capacity, and the function then returns 0.
        If IsDBNull(dt.Rows(0)(0)) Then Return 0
        Return CInt(dt.Rows(0)(0))
    End Function

#End Region


End Class
