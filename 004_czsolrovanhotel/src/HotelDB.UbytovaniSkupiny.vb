' Builds T-SQL batches in a StringBuilder and runs them through RemoteDB, to read and change the
' accommodation (Ubytovani), service (Sluzby) and group (Skupiny) rows of hotel orders. Values are
' written straight into the SQL text, mostly through clsSQLDatabase.NotNull. Client and operation
' tables are reached in the catalog named by clsPripojeni.ActualSystemCatalog. Temporary # tables
' pass rows from one statement to the next within a single batch, so each batch must be sent as
' one string with its statements in the order given.
Imports System.Data.Common
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports System.Text


Partial Public Class HotelDB
    Inherits DBBase

    ''' <summary>
    ''' Returns one row per room line of the order. With an empty WherePohledavky it reads the live,
    ''' non-cancelled Ubytovani rows. Otherwise it starts from the receivables that pass the filter,
    ''' traces each one back to an accommodation and sums the billed amounts.
    ''' </summary>
    Friend Shared Function DejUbytovaniSkupiny(ObjednavkaHotel As clsObjednavkaHotel, Optional ZobrazitNeobsazenaLuzka As Boolean = True, Optional WherePohledavky As String = "") As DataTable
        Dim Sql As New StringBuilder
        ' @Objednavka is declared once, ahead of both branches, so that each branch's query can
        ' use it.
        Sql.AppendLine("DECLARE @Objednavka as INT = " & clsSQLDatabase.NotNull(ObjednavkaHotel.Objednavka.ID))

        If WherePohledavky = "" Then

            Sql.AppendLine("SELECT ISNULL(Pr.Nazev,'') AS Blok, ISNULL(P.Nazev, CS.Nazev) AS Pokoj,")
            ' Rows of type 'L' show the text from Roos.GRS(634) between asterisks instead of a
            ' name. Other rows join first and last name with a space, so a row without a client
            ' yields a single space.
            Sql.AppendLine("   CASE WHEN U.IDkTypyUbytovani='L' THEN '*' + " & clsSQLDatabase.NotNull(Roos.GRS(634)) & " + '*' ELSE ISNULL(Kl.Jmeno,'') + ' ' + ISNULL(Kl.Prijmeni,'') END AS Klient,")
            Sql.AppendLine("   U.Zacatek, U.Konec, ISNULL(U.CelkovaCena, 0) AS CelkovaCena")
            Sql.AppendLine("FROM Ubytovani U")
            ' These joins are LEFT, but the WHERE test on S.IDObjednavky drops any accommodation
            ' that has no matching group.
            Sql.AppendLine("LEFT JOIN Skupiny S ON U.IDSkupiny=S.ID")
            Sql.AppendLine("LEFT JOIN Pokoje P ON U.IDPokoje=P.ID")
            Sql.AppendLine("LEFT JOIN Kapacity K ON U.IDKapacity=K.ID")
            Sql.AppendLine("LEFT JOIN CenoveSkupiny CS ON K.IDCenoveSkupiny=CS.ID")
            Sql.AppendLine("LEFT JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Provozy Pr ON U.IDProvozyBlok=Pr.ID")
            Sql.AppendLine("LEFT JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Klienti Kl ON U.IDKlienti=Kl.ID")
            Sql.AppendLine("WHERE S.IDObjednavky=@Objednavka AND U.Zruseno IS NULL")

            ' Nothing means no group filter. Otherwise only the IDs of the groups in
            ' SkupinyProTisk are kept.
            If ObjednavkaHotel.SkupinyProTisk IsNot Nothing Then
                Sql.AppendLine("AND S.ID IN (" & String.Join(", ", ObjednavkaHotel.SkupinyProTisk.Select(Function(sk) sk.ID)) & ")")
            End If

            ' When ZobrazitNeobsazenaLuzka is False, rows of type 'L' are left out.
            If Not ZobrazitNeobsazenaLuzka Then
                Sql.AppendLine("   AND U.IDkTypyUbytovani<>'L'")
            End If

            Sql.AppendLine("ORDER BY Blok, U.Zacatek, U.Konec,  Pokoj")
        Else

            ' WherePohledavky is appended after AND as raw SQL, so it must be a boolean expression
            ' over Pohledavky columns. The date, ID and money columns start as typed NULLs so that
            ' the following UPDATEs can fill them in.
            Sql.AppendLine("SELECT ID, cast(NULL as Date) as Zacatek,cast(NULL as Date) as Konec, CAST(NULL as INT) as IDUbytovani, CAST(NULL as Money) as Castka INTO #P FROM [" & clsPripojeni.ActualSystemCatalog & "].dbo.Pohledavky WITH (NOLOCK)  WHERE IDObjednavky=@Objednavka AND " & WherePohledavky)

            ' First pass: receivables billed directly on an accommodation take their dates, amount
            ' and accommodation ID from VyuctovaniUbytovani.
            Sql.AppendLine("UPDATE P")
            Sql.AppendLine("SET Zacatek=VU.zacatek, Konec=VU.Konec, IDUbytovani=VU.IDUbytovani, Castka=VU.Castka")
            Sql.AppendLine("FROM #P P")
            Sql.AppendLine("INNER JOIN VyuctovaniUbytovani VU WITH (NOLOCK) ON VU.IDPohledavky=P.ID")

            ' Second pass: this touches only rows still without an accommodation and takes the
            ' accommodation ID from the billed service. A receivable that appears in both billing
            ' tables therefore keeps its accommodation billing.
            Sql.AppendLine("UPDATE P")
            Sql.AppendLine("SET Zacatek=VS.zacatek, Konec=VS.Konec, IDUbytovani=S.IDUbytovani, Castka=VS.Castka")
            Sql.AppendLine("FROM #P P")
            Sql.AppendLine("INNER JOIN VyuctovaniSluzeb VS WITH (NOLOCK) ON VS.IDPohledavky=P.ID")
            Sql.AppendLine("INNER JOIN Sluzby S WITH (NOLOCK) ON S.ID=VS.IDSluzby")
            Sql.AppendLine("WHERE P.IDUbytovani IS NULL")

            ' Several receivables of one accommodation collapse into one row. For example,
            ' receivables covering the 1st–3rd for 100 and the 3rd–5th for 50 give Zacatek 1st,
            ' Konec 5th and CelkovaCena 150.
            Sql.AppendLine("SELECT ISNULL(Pr.Nazev,'') AS Blok, ISNULL(P.Nazev, CS.Nazev) AS Pokoj,")
            Sql.AppendLine("   CASE WHEN U.IDkTypyUbytovani='L' THEN '*' + " & clsSQLDatabase.NotNull(Roos.GRS(634)) & " + '*' ELSE ISNULL(Kl.Jmeno,'') + ' ' + ISNULL(Kl.Prijmeni,'') END AS Klient,")
            Sql.AppendLine("   MIN(#P.Zacatek) as Zacatek, MAX(#P.Konec) as Konec, SUM(#P.Castka) AS CelkovaCena")
            Sql.AppendLine("FROM #P")
            ' The LEFT JOIN keeps receivables that neither pass resolved. They end up grouped
            ' together under a NULL U.ID with an empty Blok.
            Sql.AppendLine("LEFT JOIN Ubytovani U WITH (NOLOCK) ON U.ID=#P.IDUbytovani")
            Sql.AppendLine("LEFT JOIN Pokoje P WITH (NOLOCK) ON U.IDPokoje=P.ID")
            Sql.AppendLine("LEFT JOIN Kapacity K WITH (NOLOCK) ON U.IDKapacity=K.ID")
            Sql.AppendLine("LEFT JOIN CenoveSkupiny CS WITH (NOLOCK) ON K.IDCenoveSkupiny=CS.ID")
            Sql.AppendLine("LEFT JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Provozy Pr WITH (NOLOCK) ON U.IDProvozyBlok=Pr.ID")
            Sql.AppendLine("LEFT JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Klienti Kl WITH (NOLOCK) ON U.IDKlienti=Kl.ID")
            ' T-SQL cannot use the SELECT alias in GROUP BY, so the Klient CASE expression is
            ' repeated here. It must match the SELECT text exactly.
            Sql.AppendLine("GROUP BY U.ID, Pr.Nazev, ISNULL(P.Nazev, CS.Nazev),CASE WHEN U.IDkTypyUbytovani='L' THEN '*' + " & clsSQLDatabase.NotNull(Roos.GRS(634)) & " + '*' ELSE ISNULL(Kl.Jmeno,'') + ' ' + ISNULL(Kl.Prijmeni,'') END ")
            Sql.AppendLine("ORDER BY Blok, Zacatek, Konec, Pokoj ")

        End If

        Return RemoteDB.SQL(Sql.ToString)
    End Function

    ''' <summary>
    ''' Returns the distinct service types, with their Zmeneno values, used by non-cancelled
    ''' services on the group's non-cancelled accommodations.
    ''' </summary>
    Friend Shared Function DejTypyUbytovacichSluzebSkupiny(Skupina As clsSkupina) As DataTable
        Dim Sql As New StringBuilder
        Sql.AppendLine("SELECT DISTINCT TUS.ID, TUS.Zmeneno")
        Sql.AppendLine("FROM TypyUbytovacichSluzeb TUS")
        Sql.AppendLine("INNER JOIN Sluzby S ON TUS.ID = S.IDTypyUbytovacichSluzeb AND S.Zruseno IS NULL")
        Sql.AppendLine("INNER JOIN Ubytovani U ON U.ID = S.IDUbytovani AND U.Zruseno IS NULL")
        Sql.AppendLine("WHERE U.IDSkupiny  =" & clsSQLDatabase.NotNull(Skupina.ID))
        Sql.AppendLine("")

        Return RemoteDB.SQL(Sql.ToString)
    End Function

    ''' <summary>
    ''' The caller's SQL must create and fill #KlientPokoj and #PokojSluzby, because every later
    ''' statement reads them. The batch then matches or creates clients, assigns them to the group's
    ''' accommodations by position, adds services and recalculates prices.
    ''' </summary>
    Friend Shared Sub ZadajKlientyKUbytovanimProBooking(Skupina As clsSkupina, SQL As String)
        Dim SqlBuilder As New StringBuilder
        SqlBuilder.AppendLine("DECLARE @IDSkupiny INT = " & clsSQLDatabase.NotNull(Skupina.ID))
        SqlBuilder.AppendLine("")
        ' The table is created before the caller's SQL runs, so that it exists as the target of
        ' the OUTPUT clause on the client INSERT.
        SqlBuilder.AppendLine("CREATE TABLE #TmpKlientiInsert (ID INT, Jmeno NVARCHAR(50), Prijmeni NVARCHAR(50), IDIS VARCHAR(20))")
        SqlBuilder.AppendLine("")
        SqlBuilder.AppendLine(SQL)

        ' Existing clients are matched only on an exact first and last name with IDIS 'BOOKING'.
        ' Rows missing either name are never matched or created.
        SqlBuilder.AppendLine("UPDATE KP")
        SqlBuilder.AppendLine("SET KP.IDKlienti = K.ID")
        SqlBuilder.AppendLine("FROM #KlientPokoj KP")
        SqlBuilder.AppendLine("INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Klienti K ON K.Jmeno = KP.Jmeno AND K.Prijmeni = KP.Prijmeni AND K.IDIS = 'BOOKING'")
        SqlBuilder.AppendLine("WHERE K.Zruseno IS NULL AND KP.Jmeno IS NOT NULL AND KP.Prijmeni IS NOT NULL")
        SqlBuilder.AppendLine("")
        ' Each remaining named row gets its own new client, so two rows with the same name insert
        ' two clients. The new IDs are captured through OUTPUT.
        SqlBuilder.AppendLine("INSERT INTO " & clsPripojeni.ActualSystemCatalog & ".dbo.Klienti (Jmeno, Prijmeni, IDIS, Zmenil)")
        SqlBuilder.AppendLine("OUTPUT inserted.ID, inserted.Jmeno, inserted.Prijmeni, inserted.IDIS INTO #TmpKlientiInsert")
        SqlBuilder.AppendLine("SELECT Jmeno, Prijmeni, 'BOOKING', " & Logged)
        SqlBuilder.AppendLine("FROM #KlientPokoj")
        SqlBuilder.AppendLine("WHERE IDKlienti IS NULL AND Jmeno IS NOT NULL AND Prijmeni IS NOT NULL")
        SqlBuilder.AppendLine("")
        SqlBuilder.AppendLine("")
        ' The new client IDs are linked back to #KlientPokoj by name, because the INSERT's OUTPUT
        ' does not carry the source row.
        SqlBuilder.AppendLine("UPDATE KP")
        SqlBuilder.AppendLine("SET KP.IDKlienti = K.ID")
        SqlBuilder.AppendLine("FROM #KlientPokoj KP")
        SqlBuilder.AppendLine("INNER JOIN #TmpKlientiInsert K ON K.Jmeno = KP.Jmeno AND K.Prijmeni = KP.Prijmeni AND K.IDIS = 'BOOKING'")
        SqlBuilder.AppendLine("WHERE KP.IDKlienti IS NULL")
        SqlBuilder.AppendLine("")

        ' Guests are numbered 1..n within each room ordinal, and the group's accommodations are
        ' numbered 1..n within each PoradiPokojeSkupina by ID. The nth guest goes to the nth
        ' accommodation: for room 2 with guests A (1st–3rd) and B (3rd–5th) and accommodations 40
        ' and 41, A goes to 40 and B to 41. Anything left over on either side is not paired.
        SqlBuilder.AppendLine("SELECT *, ROW_NUMBER() OVER (PARTITION BY PoradiPokoje ORDER BY Zacatek, Konec, Prijmeni, Jmeno, Cena) as CisloRadku")
        SqlBuilder.AppendLine("INTO #TmpKlientiPokoje1")
        SqlBuilder.AppendLine("FROM #KlientPokoj")
        SqlBuilder.AppendLine("")
        SqlBuilder.AppendLine("SELECT *, ROW_NUMBER() OVER (PARTITION BY PoradiPokojeSkupina ORDER BY U.ID) as CisloRadku")
        SqlBuilder.AppendLine("INTO #TmpUbytovani")
        SqlBuilder.AppendLine("FROM Ubytovani U")
        SqlBuilder.AppendLine("WHERE U.IDSkupiny = @IDSkupiny AND U.Zruseno IS NULL")
        SqlBuilder.AppendLine("")
        ' The client and dates are overwritten only on accommodations that got a paired guest row.
        SqlBuilder.AppendLine("Update U")
        SqlBuilder.AppendLine("SET IDKlienti = KP.IDKlienti, Zacatek = KP.Zacatek, Konec = KP.Konec, Zmeneno = GETDATE(), Zmenil = " & Logged)
        SqlBuilder.AppendLine("FROM Ubytovani U")
        SqlBuilder.AppendLine("INNER JOIN #TmpUbytovani UT ON UT.ID = U.ID")
        SqlBuilder.AppendLine("INNER JOIN #TmpKlientiPokoje1 KP ON KP.CisloRadku = UT.CisloRadku AND KP.PoradiPokoje = UT.PoradiPokojeSkupina")
        SqlBuilder.AppendLine("WHERE U.IDSkupiny = @IDSkupiny AND U.Zruseno IS NULL")
        SqlBuilder.AppendLine("")
        SqlBuilder.AppendLine("Update U")
        SqlBuilder.AppendLine("SET CenaZaNocRucne = KP.Cena, Zmeneno = GETDATE(), Zmenil = " & Logged)
        SqlBuilder.AppendLine("FROM Ubytovani U")
        SqlBuilder.AppendLine("INNER JOIN #TmpUbytovani UT ON UT.ID = U.ID")
        SqlBuilder.AppendLine("INNER JOIN #TmpKlientiPokoje1 KP ON KP.CisloRadku = UT.CisloRadku AND KP.PoradiPokoje = UT.PoradiPokojeSkupina")
        SqlBuilder.AppendLine("WHERE U.IDSkupiny = @IDSkupiny AND U.Zruseno IS NULL")
        SqlBuilder.AppendLine("")
        ' Services from #PokojSluzby attach by room ordinal and CisloRadku. Their numbering must
        ' therefore follow the same order as #TmpUbytovani. The given price is written to both
        ' CenaRucne and Cena.
        SqlBuilder.AppendLine("INSERT INTO Sluzby (IDTypyUbytovacichSluzeb, IDUbytovani, Zacatek, Konec, Skryt,CenaRucne, Cena, Zadano, IDUzivateleZadal, Zmenil )")
        SqlBuilder.AppendLine("SELECT PS.IDTypyUbytovacichSluzeb, U.ID, PS.Zacatek, PS.Konec, 0, PS.Cena, PS.Cena, GETDATE()," & Logged & ", " & Logged)
        SqlBuilder.AppendLine("FROM #TmpUbytovani U")
        SqlBuilder.AppendLine("INNER JOIN #PokojSluzby PS ON U.PoradiPokojeSkupina = PS.PoradiPokoje AND U.CisloRadku = PS.CisloRadku")
        SqlBuilder.AppendLine("")
        ' Prices are recomputed only after the dates above have changed, because both date columns
        ' are passed to VypoctiCenuUbytovani.
        SqlBuilder.AppendLine("Update U")
        SqlBuilder.AppendLine("SET Cena = dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, U.Konec), Zmeneno = GETDATE(), Zmenil = " & Logged)
        SqlBuilder.AppendLine("FROM Ubytovani U")
        SqlBuilder.AppendLine("INNER JOIN #TmpUbytovani UT ON UT.ID = U.ID")
        SqlBuilder.AppendLine("INNER JOIN #TmpKlientiPokoje1 KP ON KP.CisloRadku = UT.CisloRadku AND KP.PoradiPokoje = UT.PoradiPokojeSkupina")
        SqlBuilder.AppendLine("WHERE U.IDSkupiny = @IDSkupiny AND U.Zruseno IS NULL")
        SqlBuilder.AppendLine("")
        ' This recomputes every non-cancelled service on the group's accommodations, not only the
        ' services inserted above.
        SqlBuilder.AppendLine("Update S")
        SqlBuilder.AppendLine("SET Cena = dbo.VypoctiCenuSluzby(S.ID, S.Zacatek, S.Konec), Zmeneno = GETDATE(), Zmenil = " & Logged)
        SqlBuilder.AppendLine("FROM Sluzby S")
        SqlBuilder.AppendLine("INNER JOIN #TmpUbytovani UT ON UT.ID = S.IDUbytovani")
        SqlBuilder.AppendLine("WHERE S.Zruseno IS NULL")
        SqlBuilder.AppendLine("")
        ' CelkovaCena is computed after the accommodation and service prices have been rewritten.
        ' It covers all active accommodations of the group.
        SqlBuilder.AppendLine("Update U")
        SqlBuilder.AppendLine("SET CelkovaCena = dbo.CelkovaCenaUbytovani(U.ID), Zmeneno = GETDATE(), Zmenil = " & Logged)
        SqlBuilder.AppendLine("FROM Ubytovani U")
        SqlBuilder.AppendLine("INNER JOIN #TmpUbytovani UT ON UT.ID = U.ID")
        SqlBuilder.AppendLine("WHERE U.IDSkupiny = @IDSkupiny AND U.Zruseno IS NULL")
        SqlBuilder.AppendLine("")
        SqlBuilder.AppendLine("UPDATE Skupiny")
        SqlBuilder.AppendLine("SET Zmeneno = GETDATE()")
        SqlBuilder.AppendLine("WHERE ID = @IDSkupiny")
        SqlBuilder.AppendLine("")

        ' Transaction is set on the QueryParams for the whole batch. Later statements depend on
        ' the temp tables and values written by earlier ones.
        Dim Params As New clsSQLDatabase.QueryParams With {.Transaction = True}
        RemoteDB.SQL(SqlBuilder.ToString, Params)
    End Sub

    ''' <summary>
    ''' For accommodations matching Where (a SQL fragment over alias U, excluding type 'O'), this
    ''' cancels or trims the services of one type on one day. Services with an active
    ''' VyuctovaniSluzeb row are excluded from every step. It returns the touched services and
    ''' refreshes the shared accommodation and group tables.
    ''' </summary>
    Friend Shared Function SmazVsechnySluzby(Where As String, TypSluzby As clsTypUbytovaciSluzby, Datum As Date) As DataTable
        Dim Sql As New StringBuilder
        Sql.AppendLine("DECLARE @Datum DATE = " & clsSQLDatabase.NotNull(Datum) & ",")
        Sql.AppendLine("	@IDTypyUbytovacichSluzeb INT = " & clsSQLDatabase.NotNull(TypSluzby.ID) & ",")
        Sql.AppendLine("	@Logged SMALLINT =" & clsSQLDatabase.NotNull(Logged))

        Sql.AppendLine("CREATE TABLE #Ubyt (ID INT)")
        ' Where is wrapped in parentheses, so that an OR inside it cannot bypass the Zruseno and
        ' type conditions.
        Sql.AppendLine("INSERT INTO #Ubyt (ID) SELECT ID FROM Ubytovani U WHERE U.Zruseno IS NULL AND (" & Where & ") AND U.IDkTypyUbytovani<>'O'")
        Sql.AppendLine("CREATE TABLE #IDs (ID INT)")
        Sql.AppendLine("")
        ' One-off service types (Jednorazova=1) are cancelled only when they start exactly on
        ' @Datum. No trimming is needed for them.
        Sql.AppendLine("IF EXISTS(SELECT * FROM TypyUbytovacichSluzeb WHERE ID=@IDTypyUbytovacichSluzeb AND Jednorazova=1)")
        Sql.AppendLine("BEGIN")
        Sql.AppendLine("	UPDATE Sluzby")
        Sql.AppendLine("	SET IDUzivateleZrusil=@Logged, Zruseno=GetDate(), Zmenil=@Logged, Zmeneno=GetDate()")
        Sql.AppendLine("	OUTPUT inserted.ID INTO #IDs")
        Sql.AppendLine("	FROM Sluzby S")
        Sql.AppendLine("   INNER JOIN #Ubyt U ON U.ID=S.IDUbytovani")
        Sql.AppendLine("	WHERE S.IDTypyUbytovacichSluzeb=@IDTypyUbytovacichSluzeb ")
        Sql.AppendLine("	   AND S.Zacatek=@Datum AND Zruseno IS NULL AND NOT EXISTS(SELECT * FROM VyuctovaniSluzeb VS WHERE VS.IDSluzby=S.ID AND VS.Zruseno IS NULL)")
        Sql.AppendLine("END")
        Sql.AppendLine("ELSE")
        Sql.AppendLine("BEGIN")

        Sql.AppendLine("	DECLARE @Zacatek DATE, @Konec DATE")
        ' With ZobrazitRano=1 the day is taken as the night before. For @Datum on the 10th, the
        ' window is the 9th–10th; otherwise it is the 10th–11th. If the type ID does not exist,
        ' both variables stay NULL and none of the following comparisons match.
        Sql.AppendLine("	SELECT @Zacatek=CASE WHEN ZobrazitRano=1 THEN DATEADD(D,-1,@Datum) ELSE @Datum END,")
        Sql.AppendLine("		   @Konec=CASE WHEN ZobrazitRano=1 THEN @Datum ELSE DATEADD(D,1,@Datum) END")
        Sql.AppendLine("	FROM TypyUbytovacichSluzeb WHERE ID=@IDTypyUbytovacichSluzeb")

        ' nejdriv mazu vsechny, jejich2 zacatek i konec se presne shoduje s tim, co zrovna mazu
        Sql.AppendLine("")
        ' Cancelling sets Zruseno and IDUzivateleZrusil; the row itself stays in Sluzby.
        Sql.AppendLine("	UPDATE Sluzby")
        Sql.AppendLine("	SET IDUzivateleZrusil=@Logged, Zruseno=GetDate(), Zmenil=@Logged, Zmeneno=GetDate()")
        Sql.AppendLine("	OUTPUT inserted.ID INTO #IDs")
        Sql.AppendLine("	FROM Sluzby S")
        Sql.AppendLine("   INNER JOIN #Ubyt U ON U.ID=S.IDUbytovani")
        Sql.AppendLine("	WHERE S.IDTypyUbytovacichSluzeb=@IDTypyUbytovacichSluzeb ")
        Sql.AppendLine("	   AND S.Zacatek=@Zacatek AND S.Konec=@Konec AND Zruseno IS NULL  AND NOT EXISTS(SELECT * FROM VyuctovaniSluzeb VS WHERE VS.IDSluzby=S.ID AND VS.Zruseno IS NULL)")

        ' A ted priradim novy dny "serizovanym" vsem, kde neco zbylo, orizl jsem to od zacatku i/nebo od konce

        ' A) Orizl jsem i pocatektni i koncovou -> neni treba nic prirazovat

        ' B) Orizl jsem pouze pocatectni ->  musim pridat sluzbu ode dneska do konce, co zbylo
        Sql.AppendLine("	UPDATE Sluzby")
        ' For example, a service running from the 9th to the 14th with a window of the 9th–10th
        ' becomes the 10th–14th. It no longer satisfies the Zacatek conditions of the later steps.
        Sql.AppendLine("	SET Zacatek=@Konec, Zmenil=@Logged, Zmeneno=GetDate()")
        Sql.AppendLine("	OUTPUT inserted.ID INTO #IDs")
        Sql.AppendLine("	FROM Sluzby S")
        Sql.AppendLine("   INNER JOIN #Ubyt U ON U.ID=S.IDUbytovani")
        Sql.AppendLine("	WHERE S.IDTypyUbytovacichSluzeb=@IDTypyUbytovacichSluzeb ")
        Sql.AppendLine("	   AND S.Zacatek=@Zacatek AND S.Konec>@Konec AND Zruseno IS NULL AND NOT EXISTS(SELECT * FROM VyuctovaniSluzeb VS WHERE VS.IDSluzby=S.ID AND VS.Zruseno IS NULL)")

        ' C) Orizl jsem pouze koncovou ->  musim pridat sluzbu od pocatku do vceraska
        Sql.AppendLine("	UPDATE Sluzby")
        ' For example, a service running from the 5th to the 10th with a window of the 9th–10th
        ' becomes the 5th–9th.
        Sql.AppendLine("	SET Konec=@Zacatek, Zmenil=@Logged, Zmeneno=GetDate()")
        Sql.AppendLine("	OUTPUT inserted.ID INTO #IDs")
        Sql.AppendLine("	FROM Sluzby S")
        Sql.AppendLine("   INNER JOIN #Ubyt U ON U.ID=S.IDUbytovani")
        Sql.AppendLine("	WHERE S.IDTypyUbytovacichSluzeb=@IDTypyUbytovacichSluzeb ")
        Sql.AppendLine("	   AND S.Zacatek<@Zacatek AND S.Konec=@Konec AND Zruseno IS NULL AND NOT EXISTS(SELECT * FROM VyuctovaniSluzeb VS WHERE VS.IDSluzby=S.ID AND VS.Zruseno IS NULL)")

        ' Musim prave vlozit uprostred nove nove sluzby, pokud jsme serizli uprostred (tj. 2 novny rozsahy)
        Sql.AppendLine("	INSERT INTO Sluzby (IDTypyUbytovacichSluzeb, IDUbytovani, Zacatek, Konec, Sleva, Skryt, IDProvozy, CenaRucne, Cena, Poznamka, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
        Sql.AppendLine("	OUTPUT inserted.ID INTO #IDs")
        Sql.AppendLine("	SELECT S.IDTypyUbytovacichSluzeb, S.IDUbytovani, @Konec, S.Konec, S.Sleva, S.Skryt, S.IDProvozy, S.CenaRucne, 0, S.Poznamka, @Logged, GETDATE(), @Logged, GETDATE()")
        Sql.AppendLine("	FROM Sluzby S")
        Sql.AppendLine("   INNER JOIN #Ubyt U ON U.ID=S.IDUbytovani")
        Sql.AppendLine("	WHERE S.IDTypyUbytovacichSluzeb=@IDTypyUbytovacichSluzeb ")
        Sql.AppendLine("	   AND S.Zacatek<@Zacatek AND S.Konec>@Konec AND Zruseno IS NULL AND NOT EXISTS(SELECT * FROM VyuctovaniSluzeb VS WHERE VS.IDSluzby=S.ID AND VS.Zruseno IS NULL)")
        Sql.AppendLine("	UPDATE Sluzby")
        Sql.AppendLine("	SET Konec=@Zacatek, Zmenil=@Logged, Zmeneno=GetDate()")
        Sql.AppendLine("	OUTPUT inserted.ID INTO #IDs")
        Sql.AppendLine("	FROM Sluzby S")
        Sql.AppendLine("   INNER JOIN #Ubyt U ON U.ID=S.IDUbytovani")
        Sql.AppendLine("	WHERE S.IDTypyUbytovacichSluzeb=@IDTypyUbytovacichSluzeb ")
        Sql.AppendLine("	   AND S.Zacatek<@Zacatek AND S.Konec>@Konec AND Zruseno IS NULL AND NOT EXISTS(SELECT * FROM VyuctovaniSluzeb VS WHERE VS.IDSluzby=S.ID AND VS.Zruseno IS NULL)")
        Sql.AppendLine("")
        Sql.AppendLine("END")

        Sql.AppendLine("UPDATE Sluzby ")
        ' Every touched service that is still active is repriced and rounded to the number of
        ' places given by the PocetMistZaokrouhleni parameter. Cancelled IDs in #IDs are skipped.
        Sql.AppendLine("SET Cena=ROUND(ISNULL(dbo.VypoctiCenuSluzby(S.ID, S.Zacatek, S.Konec),0)," & clsSQLDatabase.NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & ")")
        Sql.AppendLine("FROM Sluzby S")
        Sql.AppendLine("INNER JOIN #IDs I ON S.ID=I.ID ")
        Sql.AppendLine("WHERE S.Zruseno IS NULL")

        ' The three SELECTs run after all changes and become tables 0, 1 and 2 of the DataSet:
        ' services, accommodations and groups. The index use below depends on this order.
        Sql.AppendLine(colSluzby.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM #IDs)")
        Sql.AppendLine(colUbytovani.LoadCommandForAllMembers & " AND ID IN (SELECT S.IDUbytovani FROM Sluzby S INNER JOIN #IDs I ON I.ID=S.ID)")
        Sql.AppendLine(colSkupiny.LoadCommandForAllMembers & " AND ID IN (SELECT U.IDSkupiny FROM Ubytovani U INNER JOIN Sluzby S ON S.IDUbytovani=U.ID INNER JOIN #IDs I ON I.ID=S.ID WHERE U.IDSkupiny IS NOT NULL)")

        Dim Out As DataSet = RemoteDB.SQLDS(Sql.ToString)

        ' The accommodation table is always merged into colUbytovani. Groups are merged only when
        ' any were returned. The service table goes back to the caller.
        colUbytovani.UpdateSharedTable(Out.Tables(1))
        If Out.Tables(2).Rows.Count > 0 Then colSkupiny.UpdateSharedTable(Out.Tables(2))

        Return Out.Tables(0)

    End Function

End Class
