' Builds T-SQL batches in StringBuilders and runs each one through RemoteDB.SQL, returning a
' DataTable, a count or a loaded object. Read functions summarise VAT per rate for a document and
' list the clients, stays, services and guests of an order, mostly from the hotel catalog named by
' clsPripojeni. Consistency checks recompute account balances, paid amounts, unbilled
' accommodation and stock levels from their source rows and return how many stored values
' disagree. Writers record letters, VAT rate values and task runs, then refresh the shared
' TableBasedCollection caches from rows returned by the same batch. Values are written into the
' SQL text through clsSQLDatabase.NotNull, and filters or catalog names are concatenated as given.
Imports System.Text
Imports cz.solrovan.common

Partial Friend Class SystemDB
    Inherits DBBase

    ''' <summary>
    ''' Builds the VAT summary per rate for one document. Tax documents of claims and documents of
    ''' use are read through the IDDokladyHotove link and the CastkaHotove amounts. Advance
    ''' invoices, documents for received payments and invoices use IDDokladyFaktura and
    ''' CastkaFaktura. Any other document type gets Nothing.
    ''' </summary>
    Friend Shared Function DejRekapitulaciDPH(ByVal Doklad As clsDoklad) As DataTable
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("DECLARE @Doklad as INT = " & clsSQLDatabase.NotNull(Doklad.ID))
        Select Case Doklad.IDkTypyDokladu
            Case TypyDokladu.DanovyDokladVPredpisu, TypyDokladu.DokladOPouziti
                ' The outer query regroups the per-claim totals by VAT rate, calling
                ' dbo.DejZakladDPH once per claim before summing, so ZakladDPH is the sum of
                ' per-claim results rather than one result on the rate total.
                sb.AppendLine("SELECT P.Sazba as SazbaDPH,SUM(dbo.DejZakladDPH(P.Castka, P.Sazba)) as ZakladDPH, SUM(P.Castka) as Celkem")
                sb.AppendLine("FROM")
                ' Only claims not hidden in another claim are listed, and each adds the amounts of
                ' the claims hidden in it through the self-join. Grouping by P.ID repeats the
                ' parent's columns once per child, so MIN takes the parent value once. Example:
                ' parent 100 with hidden children 20 and 30 gives 150; with no children the SUM is
                ' NULL and ISNULL gives 100 + 0.
                sb.AppendLine("(SELECT P.ID,MIN(P.CastkaHotove)+ISNULL(SUM(SP.CastkaHotove),0) as Castka,MIN(P.SazbaDPH) as Sazba")
                sb.AppendLine("FROM Pohledavky P")
                sb.AppendLine("LEFT JOIN Pohledavky SP ON P.ID=SP.IDPohledavkySkrytaV ")
                sb.AppendLine("WHERE P.IDDokladyHotove=@Doklad AND P.CastkaHotove<>0 AND P.IDPohledavkySkrytaV IS NULL")
                sb.AppendLine("GROUP BY P.ID) P")
                sb.AppendLine("GROUP BY P.Sazba")
                sb.AppendLine("ORDER BY P.Sazba ")
            Case TypyDokladu.ZalohovaFaktura, TypyDokladu.DokladNaPrijatouPlatbu, TypyDokladu.Faktura
                sb.AppendLine("SELECT P.Sazba as SazbaDPH,SUM(dbo.DejZakladDPH(P.Castka, P.Sazba)) as ZakladDPH, SUM(P.Castka) as Celkem")
                sb.AppendLine("FROM")
                ' Same per-claim roll-up as the branch above, but it follows the invoice link and
                ' invoice amounts instead of the finished-document ones.
                sb.AppendLine("(SELECT P.ID,MIN(P.CastkaFaktura)+ISNULL(SUM(SP.CastkaFaktura),0) as Castka,MIN(P.SazbaDPH) as Sazba")
                sb.AppendLine("FROM Pohledavky P")
                sb.AppendLine("LEFT JOIN Pohledavky SP ON P.ID=SP.IDPohledavkySkrytaV ")
                sb.AppendLine("WHERE P.IDDokladyFaktura=@Doklad AND P.CastkaFaktura<>0 AND P.IDPohledavkySkrytaV IS NULL")
                sb.AppendLine("GROUP BY P.ID) P")
                sb.AppendLine("GROUP BY P.Sazba")
                sb.AppendLine("ORDER BY P.Sazba ")
            Case Else
                Return Nothing  'nenamapovaný typ dokladu, takže nemohu načíst rekapitulaci 
        End Select
        Return RemoteDB.SQL(sb.ToString)
    End Function

    ''' <summary>
    ''' DUZPFiltr is raw SQL placed straight after WHERE, so it must be a complete boolean
    ''' expression over Pohledavky. The query returns each client that has a nonzero CastkaHotove
    ''' claim not yet tied to a document through IDDokladyHotove.
    ''' </summary>
    Friend Shared Function DejKlientyProDoklady(ByVal DUZPFiltr As String) As DataTable
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("SELECT DISTINCT IDKlienti")
        sb.AppendLine("FROM Pohledavky")
        sb.AppendLine("WHERE " & DUZPFiltr & " AND IDDokladyHotove IS NULL AND CastkaHotove<>0")

        Return RemoteDB.SQL(sb.ToString)
    End Function

    ''' <summary>
    ''' Stays of the order are grouped by effective price, dates, person type, capacity name and
    ''' price group name. Each row counts person records and distinct rooms. Example: two people
    ''' sharing one room at 500 each, with a hidden service of 100 each, give one row with PocetOsob
    ''' 2, PocetPokoju 1 and Cena 600, which is the per-stay price, not the total.
    ''' </summary>
    Friend Shared Function DejUbytovaniObjednavky(ByVal Objednavka As clsObjednavka) As DataTable
        Dim sb As New System.Text.StringBuilder
        Dim CatHotels As String = clsPripojeni.HotelCatalog
        sb.AppendLine("DECLARE @Objednavka as INT = " & clsSQLDatabase.NotNull(Objednavka.ID))

        sb.AppendLine("SELECT COUNT(*) AS PocetOsob, COUNT(DISTINCT P.ID) AS PocetPokoju, MIN(U.Zacatek) AS Zacatek, MAX(U.Konec) AS Konec, ISNULL(T.Nazev,'') AS TypOsoby, ISNULL(CS.Nazev,'') AS TypPokoje, U.Cena + ISNULL(SL.CenaSluzeb,0) as Cena")
        sb.AppendLine("FROM [" & CatHotels & "].[dbo].Ubytovani U")
        sb.AppendLine("LEFT JOIN [" & CatHotels & "].[dbo].Skupiny S ON U.IDSkupiny=S.ID")
        sb.AppendLine("LEFT JOIN [" & CatHotels & "].[dbo].TypyOsob T ON U.IDTypyOsob=T.ID")
        sb.AppendLine("LEFT JOIN [" & CatHotels & "].[dbo].Pokoje P ON U.IDPokoje=P.ID")
        sb.AppendLine("LEFT JOIN [" & CatHotels & "].[dbo].Kapacity K ON P.IDKapacity=K.ID")
        sb.AppendLine("LEFT JOIN [" & CatHotels & "].[dbo].CenoveSkupiny CS ON K.IDCenoveSkupiny=CS.ID")
        ' Services marked Skryt = 1 are folded into the stay price here.
        ' DejSluzbyUbytovaniObjednavky lists only services with Skryt <> 1, so a service is shown
        ' in one list or the other, depending on that flag.
        sb.AppendLine("LEFT JOIN ( SELECT S.IDUbytovani, SUM(ISNULL(S.CenaRucne,S.Cena)) AS CenaSluzeb FROM [" & CatHotels & "].dbo.Sluzby S WHERE S.Skryt = 1 AND S.Zruseno IS NULL GROUP BY S.IDUbytovani) AS SL ON SL.IDUbytovani = U.ID ")
        ' Filtering on S.IDObjednavky drops stays with no matching group despite the LEFT JOIN.
        ' Stays of type 'L' and cancelled stays are left out.
        sb.AppendLine("WHERE S.IDObjednavky=@Objednavka AND U.IDkTypyUbytovani<>'L' AND U.Zruseno IS NULL")
        ' K.Nazev is grouped but not selected, so stays with the same price group but different
        ' capacity names come out as separate rows that can look identical.
        sb.AppendLine("GROUP BY (U.Cena + ISNULL(SL.CenaSluzeb,0)), U.Zacatek, U.Konec, T.Nazev, K.Nazev, CS.Nazev")
        sb.AppendLine("ORDER BY U.Zacatek, U.Konec, T.Nazev, PocetOsob")

        Return RemoteDB.SQL(sb.ToString)
    End Function

    ''' <summary>
    ''' Counts the non-hidden, non-cancelled services per service type for the order's live stays
    ''' and groups. Each service is priced by CenaRucne when it is set, else by Cena, and a service
    ''' with neither counts as 0.
    ''' </summary>
    Friend Shared Function DejSluzbyUbytovaniObjednavky(ByVal Objednavka As clsObjednavka) As DataTable
        Dim sb As New System.Text.StringBuilder
        Dim CatHotels As String = clsPripojeni.HotelCatalog
        sb.AppendLine("DECLARE @Objednavka as INT = " & clsSQLDatabase.NotNull(Objednavka.ID))
        sb.AppendLine("SELECT COUNT(*) AS Pocet, SUM(ISNULL(ISNULL(S.CenaRucne,S.Cena),0)) AS Cena, TUS.Nazev")
        sb.AppendLine("FROM [" & CatHotels & "].[dbo].Ubytovani U")
        sb.AppendLine("INNER JOIN [" & CatHotels & "].[dbo].Skupiny SK ON SK.ID = U.IDSkupiny")
        sb.AppendLine("INNER JOIN [" & CatHotels & "].[dbo].Sluzby S ON S.IDUbytovani = U.ID")
        sb.AppendLine("INNER JOIN [" & CatHotels & "].[dbo].TypyUbytovacichSluzeb TUS ON TUS.ID = S.IDTypyUbytovacichSluzeb")
        sb.AppendLine("WHERE IDObjednavky = @Objednavka AND U.IDkTypyUbytovani<>'L' ANd U.Zruseno Is NULL AND S.Zruseno IS NULL AND SK.Zruseno IS NULL AND S.Skryt <> 1")
        sb.AppendLine("GROUP BY S.IDTypyUbytovacichSluzeb, TUS.Nazev")

        Return RemoteDB.SQL(sb.ToString)
    End Function

    ''' <summary>
    ''' Klienti is read from the current database while stays and groups come from the hotel
    ''' catalog. Guests missing either name part are excluded, and DISTINCT collapses a guest with
    ''' several stays into one row.
    ''' </summary>
    Friend Shared Function DejSeznamHostuObjednavky(ByVal Objednavka As clsObjednavka) As DataTable
        Dim sb As New System.Text.StringBuilder
        Dim CatHotels As String = clsPripojeni.HotelCatalog
        sb.AppendLine("DECLARE @Objednavka AS INT = " & clsSQLDatabase.NotNull(Objednavka.ID))
        sb.AppendLine("SELECT DISTINCT U.IDKlienti, ISNULL(K.Prijmeni, '')  + ' ' + ISNULL(K.Jmeno, '') AS CeleJmeno ")
        sb.AppendLine("FROM [" & CatHotels & "].[dbo].Ubytovani U")
        sb.AppendLine("LEFT JOIN [" & CatHotels & "].[dbo].Skupiny S ON U.IDSkupiny=S.ID")
        sb.AppendLine("LEFT JOIN Klienti K ON U.IDKlienti=K.ID")
        sb.AppendLine("WHERE S.IDObjednavky=@Objednavka AND U.IDkTypyUbytovani<>'L' AND U.Zruseno IS NULL AND U.IDKlienti IS NOT NULL")
        sb.AppendLine("   AND K.Jmeno IS NOT NULL AND K.Prijmeni IS NOT NULL")
        sb.AppendLine("ORDER BY CeleJmeno")

        Return RemoteDB.SQL(sb.ToString)
    End Function

    Friend Shared Function UlozDopis(ByVal Sablona As clsDopisSablona, ByVal Data As clsDataProSablonu) As clsDopis
        ' The batch copies the template text as stored in DopisySablony, so an unsaved in-memory
        ' edit would not reach the letter; refusing here keeps the letter matched to what the user
        ' sees.
        If Sablona.HasChanged Then Throw New ArgumentException("Nelze vytvořit dopis z právě editované šablony. Šablonu uložte, nebo vraťe změny.")
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("DECLARE @IDSablony int")
        sb.AppendLine("DECLARE @Zmenil smallint")
        sb.AppendLine("DECLARE @Data varchar(MAX)")
        sb.AppendLine("DECLARE @IDSablonyPouzite int")
        sb.AppendLine("")
        sb.AppendLine("SELECT @IDSablony=" & clsSQLDatabase.NotNull(Sablona.ID) _
                              & ",@Zmenil=" & clsSQLDatabase.NotNull(Logged) _
                              & ",@Data=" & clsSQLDatabase.NotNull(Data.getXML))

        sb.AppendLine("")
        sb.AppendLine("-- Zkontroluju, zda už byla šablona použita")
        ' Looks for the newest recorded snapshot whose text still equals the current template
        ' text. If the template was changed since, no row matches, @IDSablonyPouzite stays NULL
        ' and a new snapshot is made below.
        sb.AppendLine("SELECT TOP 1 @IDSablonyPouzite=DSP.ID")
        sb.AppendLine("FROM DopisySablony DS")
        sb.AppendLine("LEFT JOIN DopisySablonyPouzite DSP ON DS.ID=DSP.IDDopisySablony ")
        sb.AppendLine("WHERE DS.ID=@IDSablony AND DS.Sablona=DSP.Sablona  ")
        sb.AppendLine("ORDER BY DSP.Zmeneno DESC")
        sb.AppendLine("")
        sb.AppendLine("-- Pokud šablona ještě nebyla aplikovaná, nebo byla změněna, pak se vytvoří kopie v tabulce šablony použité")
        sb.AppendLine("IF @IDSablonyPouzite IS NULL ")
        sb.AppendLine("BEGIN")
        sb.AppendLine("	INSERT INTO DopisySablonyPouzite (Sablona,IDDopisySablony,Zmenil,Zmeneno)")
        sb.AppendLine("	SELECT Sablona,ID,@Zmenil,GETDATE()")
        sb.AppendLine("	FROM DopisySablony ")
        sb.AppendLine("	WHERE ID=@IDSablony ")
        sb.AppendLine("")
        sb.AppendLine("	SET @IDSablonyPouzite=SCOPE_IDENTITY() ")
        sb.AppendLine("END")
        sb.AppendLine("")
        ' The letter keeps its own data XML and points at the snapshot rather than the live
        ' template, so later template edits do not alter letters already created.
        sb.AppendLine("INSERT INTO Dopisy (Data,IDDopisySablonyPouzite,Zmenil,Zmeneno)")
        sb.AppendLine("SELECT @Data,@IDSablonyPouzite,@Zmenil,GETDATE()")
        sb.AppendLine("")
        sb.AppendLine("SELECT SCOPE_IDENTITY() AS ID ")

        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        ' The final SELECT returns the new letter's identity; the object is then loaded through
        ' the shared cache. Any other row count yields Nothing.
        If Not dt Is Nothing AndAlso dt.Rows.Count = 1 Then
            Return TableBasedCollection(Of clsDopis, Integer).GetItem(CInt(dt.Rows(0)("ID")))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Recomputes every client's account balances from source rows and returns how many stored
    ''' Konta rows disagree. Payments all land in account type 0. Settlements subtract from their
    ''' account type. Transfers subtract from the source type and add to the target type.
    ''' </summary>
    Friend Shared Function KontrolaStavuKontSouctem() As Integer
        Dim sb As New StringBuilder
        ' do tabulky temp ulozim položky všech kont
        sb.AppendLine("SELECT IDKlienti, 0 as IDTypyKont, SUM(Castka)  as Castka")
        sb.AppendLine("INTO #Temp")
        sb.AppendLine("FROM Platby")
        sb.AppendLine("GROUP BY IDKlienti")
        sb.AppendLine("UNION ALL")
        sb.AppendLine("SELECT IDklienti, U.IDTypyKont, -SUM(Castka) ")
        sb.AppendLine("FROM Uhrady U")
        sb.AppendLine("INNER JOIN Pohledavky P ON P.ID=U.IDPohledavky")
        sb.AppendLine("GROUP BY P.IDKlienti, U.IDTypyKont")
        sb.AppendLine("UNION ALL ")
        sb.AppendLine("SELECT IDKlienti, IDTypyKontZdroj, -SUM(Castka)")
        sb.AppendLine("FROM PodKontaPrevody")
        sb.AppendLine("GROUP BY IDKlienti, IDTypyKontZdroj")
        sb.AppendLine("UNION ALL")
        sb.AppendLine("SELECT IDKlienti, IDTypyKontCil, SUM(Castka)")
        sb.AppendLine("FROM PodKontaPrevody")
        sb.AppendLine("GROUP BY IDKlienti, IDTypyKontCil")
        sb.AppendLine("")
        ' Collapses the stacked partial sums into one expected balance per client and account
        ' type. Example: payments 1000, a settlement of 300 from type 0 and a transfer of 200 from
        ' type 0 to type 2 give type 0 = 500 and type 2 = 200.
        sb.AppendLine("SELECT IDKlienti, IDTypyKont, SUM(Castka) as Konto")
        sb.AppendLine("INTO #SpravnaKonta")
        sb.AppendLine("FROM #Temp")
        sb.AppendLine("GROUP BY IDKlienti, IDTypyKont")
        sb.AppendLine("")
        sb.AppendLine("")
        sb.AppendLine("SELECT COUNT(*)")
        sb.AppendLine("FROM Konta K")
        ' The FULL JOIN treats a balance missing on either side as 0. A stored account with no
        ' movements and balance 0 therefore passes, while an expected balance with no Konta row
        ' counts as a mismatch unless it is 0.
        sb.AppendLine("FULL JOIN #SpravnaKonta SK ON SK.IDKlienti=K.IDKlienti AND SK.IDTypyKont=K.IDTypyKont")
        sb.AppendLine("WHERE ISNULL(K.Konto ,0)<>ISNULL(SK.Konto,0)")

        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        ' COUNT(*) with no GROUP BY always yields exactly one row, so row 0 is present even when
        ' there are no mismatches.
        Return CInt(dt.Rows(0)(0))
    End Function

    ''' <summary>
    ''' Counts claims marked as paid whose CastkaHotove differs from the sum of their settlements. A
    ''' paid claim with no settlements compares against 0. Example: 500 paid with settlements of 200
    ''' and 200 is counted.
    ''' </summary>
    Friend Shared Function ChybneUhrazenePohledavky() As Integer
        Dim sb As New StringBuilder
        sb.AppendLine("SELECT COUNT(*)")
        sb.AppendLine("FROM Pohledavky P ")
        sb.AppendLine("LEFT JOIN (SELECT IDPohledavky, SUM(Castka) as Uhrazeno FROM Uhrady U GROUP BY IDPohledavky) U ON U.IDPohledavky=P.ID")
        sb.AppendLine("WHERE P.Uhrazeno IS NOT NULL AND P.CastkaHotove<>ISNULL(U.Uhrazeno,0)")

        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        Return CInt(dt.Rows(0)(0))
    End Function

    Friend Shared Function VyuctovaniBezPohledavky() As Integer
        ' Without a configured hotel catalog the check returns 0 instead of building a query with
        ' an empty catalog name.
        If clsPripojeni.HotelCatalog = "" Then Return 0
        Dim sb As New StringBuilder
        ' Counts live, nonzero service and accommodation billing rows whose IDPohledavky does not
        ' resolve to a claim, whether it is NULL or points to a missing row. UNION ALL keeps both
        ' sources even when their IDs coincide.
        sb.AppendLine("SELECT COUNT(*)")
        sb.AppendLine("FROM (")
        sb.AppendLine("SELECT VS.ID")
        sb.AppendLine("FROM [" & clsPripojeni.HotelCatalog & "].dbo.VyuctovaniSluzeb VS")
        sb.AppendLine("LEFT JOIN Pohledavky P ON P.ID=VS.IDPohledavky")
        sb.AppendLine("WHERE P.ID IS NULL AND VS.Zruseno IS NULL AND VS.Castka<>0")
        sb.AppendLine("UNION ALL")
        sb.AppendLine("SELECT VU.ID")
        sb.AppendLine("FROM [" & clsPripojeni.HotelCatalog & "].dbo.VyuctovaniUbytovani VU")
        sb.AppendLine("LEFT JOIN Pohledavky P ON P.ID=VU.IDPohledavky")
        sb.AppendLine("WHERE P.ID IS NULL AND VU.Zruseno IS NULL AND VU.Castka<>0) T")

        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        Return CInt(dt.Rows(0)(0))
    End Function

    Friend Shared Function KontrolaStavuSkladu() As Integer
        ' Returns 0 when no warehouse catalog is configured, so the check is skipped.
        If clsPripojeni.SkladyCatalog = "" Then Return 0
        Dim sb As New StringBuilder
        sb.AppendLine("SELECT COUNT(*)")
        sb.AppendLine("FROM [" & clsPripojeni.SkladyCatalog & "].dbo.StavySkladu SS")
        sb.AppendLine("FULL JOIN")
        sb.AppendLine("(")
        ' Expected stock per warehouse and item is executed receipts into the target warehouse
        ' minus executed issues from the source warehouse, in quantity and in value without VAT. A
        ' document with both warehouses set counts on both sides, like a transfer. Example: 10
        ' received for 1000 and 4 issued for 400 expect 6 and 600.
        sb.AppendLine("	SELECT ISNULL(Prijem.Sklad, Vydej.Sklad) AS IDSklady, ISNULL(Prijem.IDSkladovePolozky, Vydej.IDSkladovePolozky) AS IDSkladovePolozky,")
        sb.AppendLine("	    ISNULL(Prijem.Mnozstvi,0) - ISNULL(Vydej.Mnozstvi,0) AS Mnozstvi, ISNULL(Prijem.Cena,0) - ISNULL(Vydej.Cena,0) AS Cena")
        sb.AppendLine("	FROM")
        sb.AppendLine("	(")
        sb.AppendLine("		SELECT D.IDSkladyCil AS Sklad, PD.IDSkladovePolozky, SUM(PD.Mnozstvi) AS Mnozstvi, SUM(PD.CelkovaCenaBezDPH) AS Cena")
        sb.AppendLine("		FROM [" & clsPripojeni.SkladyCatalog & "].dbo.PolozkySkladovychDokladu PD")
        sb.AppendLine("		JOIN [" & clsPripojeni.SkladyCatalog & "].dbo.SkladoveDoklady D ON PD.IDSkladoveDoklady=D.ID")
        sb.AppendLine("		WHERE D.IDSkladyCil IS NOT NULL AND D.zruseno IS NULL AND PD.Zruseno IS NULL AND PD.Stornovano IS NULL AND PD.Provedeno IS NOT NULL")
        sb.AppendLine("		GROUP BY D.IDSkladyCil, PD.IDSkladovePolozky")
        sb.AppendLine("	) Prijem")
        sb.AppendLine("	FULL JOIN")
        sb.AppendLine("	(")
        sb.AppendLine("		SELECT D.IDSkladyZdroj AS Sklad, PD.IDSkladovePolozky, SUM(PD.Mnozstvi) AS Mnozstvi, SUM(PD.CelkovaCenaBezDPH) AS Cena")
        sb.AppendLine("		FROM [" & clsPripojeni.SkladyCatalog & "].dbo.PolozkySkladovychDokladu PD")
        sb.AppendLine("		JOIN [" & clsPripojeni.SkladyCatalog & "].dbo.SkladoveDoklady D ON PD.IDSkladoveDoklady=D.ID")
        sb.AppendLine("		WHERE D.IDSkladyZdroj IS NOT NULL AND D.zruseno IS NULL AND PD.Zruseno IS NULL AND PD.Stornovano IS NULL AND PD.Provedeno IS NOT NULL")
        sb.AppendLine("		GROUP BY D.IDSkladyZdroj, PD.IDSkladovePolozky")
        sb.AppendLine("	) Vydej")
        sb.AppendLine("	ON Prijem.Sklad=Vydej.Sklad AND Prijem.IDSkladovePolozky=Vydej.IDSkladovePolozky")
        ' The outer FULL JOIN also catches stored states with no movements and movements with no
        ' stored state, treating the missing side as 0. A row is counted when either quantity or
        ' value differs.
        sb.AppendLine(") AktSS ON SS.IDSklady=AktSS.IDSklady AND SS.IDSkladovePolozky=AktSS.IDSkladovePolozky")
        sb.AppendLine("WHERE ISNULL(SS.Mnozstvi,0) <> ISNULL(AktSS.Mnozstvi,0) OR ISNULL(SS.Cena,0) <> ISNULL(AktSS.Cena,0)")

        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        Return CInt(dt.Rows(0)(0))
    End Function

    Friend Shared Function DataProHlaseniJobworkeru() As DataTable
        Dim sb As New StringBuilder
        ' Returns a single row: error-log entries from the last hour and the last five minutes,
        ' the status of the latest diagnostics run that ended within 25 hours (-1 if none), the
        ' newest Updater date, logged-in terminals in total and those not up to date, and the
        ' server version. ISNULL is needed because SUM over no rows is NULL, while COUNT gives 0.
        sb.AppendLine("SELECT COUNT(*) as ZaHodinu, ISNULL(SUM(CASE WHEN Zmeneno>dateadd(mi,-5,getdate()) THEN 1 ELSE 0 END),0) as ZaPetMinut,")
        sb.AppendLine("	ISNULL((SELECT TOP 1 Status")
        sb.AppendLine("		FROM UlohyProvedene UP")
        sb.AppendLine("		INNER JOIN UlohyPlan UPl ON UPl.ID=UP.IDUlohyPlan")
        sb.AppendLine("		INNER JOIN Ulohy U ON U.ID=UPl.IDUlohy")
        sb.AppendLine("		WHERE U.Nazev='Diagnostika aplikace'")
        sb.AppendLine("			AND Konec>dateadd(hh,-25,GetDate())")
        sb.AppendLine("		ORDER BY Konec DESC),-1) as ChybyDiagnostika,")
        sb.AppendLine("	(SELECT MAX(DatumZmeny) FROM Updater) as Verze,")
        sb.AppendLine("	(SELECT COUNT(*) FROM TerminalyAktivni TA WHERE IDUzivatelePrihlasen IS NOT NULL AND Aktualizovan=0) as NeaktualniTerm,")
        sb.AppendLine("	(SELECT COUNT(*) FROM TerminalyAktivni TA WHERE IDUzivatelePrihlasen IS NOT NULL) as BeziciTerminaly,")
        sb.AppendLine("	SERVERPROPERTY('ProductVersion') as SQLVerze")
        ' NOLOCK lets the error-log read proceed without waiting on writers' locks, at the cost of
        ' possibly seeing uncommitted rows.
        sb.AppendLine("FROM LogChyb WITH (NOLOCK)")
        sb.AppendLine("WHERE Zmeneno>dateadd(hh,-1,getdate())")
        Return RemoteDB.SQL(sb.ToString)
    End Function

#Region "Hodnoty sazby DPH - Hromadné aktualizace"

    Friend Shared Sub HromadneUlozeniZmenHodnotSazebDPH(ByVal NaplneniTabulkyZmeny As String, ByVal Datum As Date)
        Dim sb As New StringBuilder

        sb.AppendLine("BEGIN TRAN")
        sb.AppendLine(NaplneniTabulkyZmeny)
        sb.AppendLine("DECLARE @Datum as DATE=" & clsSQLDatabase.NotNull(Datum))
        sb.AppendLine("DECLARE @Logged as SMALLINT =" & clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("DECLARE @Zmeny2 TABLE (ID INT) ")
        sb.AppendLine("UPDATE HodnotySazbyDPH")
        sb.AppendLine("SET Zruseno=GETDATE(), IDUzivateleZrusil = @Logged, Zmeneno=GETDATE(), Zmenil=@Logged")
        sb.AppendLine("OUTPUT inserted.ID INTO @Zmeny2 ")
        sb.AppendLine("FROM HodnotySazbyDPH H")
        ' Only active values starting exactly on Datum are cancelled before the new ones are
        ' inserted, so values starting on other dates remain. Example: if rate X already has a
        ' value from Datum, it is cancelled and replaced; if its value starts earlier, it stays
        ' and the new value applies from Datum on.
        sb.AppendLine("INNER JOIN (SELECT DISTINCT IDkSazbyDPH, @Datum AS Datum FROM @Zmeny ) Z ON Z.IDkSazbyDPH=H.IDkSazbyDPH AND Z.Datum=H.Zacatek ")
        sb.AppendLine("WHERE H.Zruseno IS NULL")
        sb.AppendLine("INSERT INTO HodnotySazbyDPH (IDkSazbyDPH, Zacatek, Sazba, Zmeneno, Zmenil )")
        sb.AppendLine("OUTPUT inserted.ID INTO @Zmeny2 ")
        sb.AppendLine("SELECT IDkSazbyDPH, Datum, Sazba, GETDATE(), @Logged ")
        ' DISTINCT removes duplicate rate and value pairs from @Zmeny. Two different values for
        ' one rate would both be inserted.
        sb.AppendLine("FROM (SELECT DISTINCT IDkSazbyDPH, @Datum AS Datum, Sazba FROM @Zmeny ) Z ")
        sb.AppendLine("COMMIT TRAN")
        ' Both cancelled and inserted IDs were collected in @Zmeny2, so the reload after the
        ' commit refreshes both kinds of rows. The same DataTable is passed to the Short-keyed and
        ' the Integer-keyed cache of clsHodnotaSazbyDPH.
        sb.AppendLine(TableBasedCollection(Of clsHodnotaSazbyDPH, Short).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny2)")
        sb.AppendLine(TableBasedCollection(Of clsHodnotaSazbyDPH, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny2)")
        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)

        TableBasedCollection(Of clsHodnotaSazbyDPH, Short).UpdateSharedTable(dt)
        TableBasedCollection(Of clsHodnotaSazbyDPH, Integer).UpdateSharedTable(dt)
    End Sub

    ''' <summary>
    ''' Cancels every active row with the same rate, value and start date as the given object, so
    ''' duplicates go with it, and pushes the changed rows to both caches.
    ''' </summary>
    Friend Shared Sub OdstranZHistorie(ByVal HodnotaSazbyDPH As clsHodnotaSazbyDPH)
        Dim sb As New StringBuilder
        sb.AppendLine("DECLARE @Zmeny TABLE (ID INT) ")
        sb.AppendLine("UPDATE HodnotySazbyDPH ")
        sb.AppendLine("SET IDUzivateleZrusil =" & clsSQLDatabase.NotNull(Logged) _
                      & ", Zruseno = GETDATE(), Zmenil =" & clsSQLDatabase.NotNull(Logged) _
                      & ", Zmeneno = GETDATE() ")
        sb.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        sb.AppendLine("WHERE IDkSazbyDPH =" & clsSQLDatabase.NotNull(HodnotaSazbyDPH.IDkSazbyDPH))
        sb.AppendLine("   AND Sazba =" & clsSQLDatabase.NotNull(HodnotaSazbyDPH.Sazba))
        sb.AppendLine("   AND Zacatek =" & clsSQLDatabase.NotNull(HodnotaSazbyDPH.Zacatek))
        sb.AppendLine("   AND Zruseno IS NULL")
        sb.AppendLine(TableBasedCollection(Of clsHodnotaSazbyDPH, Short).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")
        sb.AppendLine(TableBasedCollection(Of clsHodnotaSazbyDPH, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")
        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        TableBasedCollection(Of clsHodnotaSazbyDPH, Short).UpdateSharedTable(dt)
        TableBasedCollection(Of clsHodnotaSazbyDPH, Integer).UpdateSharedTable(dt)

    End Sub
#End Region

    ''' <summary>
    ''' Creates a run record for the plan unless another terminal has an unfinished run of it that
    ''' reported within the last five minutes. A stale run or a run on this terminal does not block.
    ''' The log row is inserted first, so its ID can be stored on the run.
    ''' </summary>
    Friend Shared Function OverAZapisStartUlohy(ByVal UlohaPlan As clsUlohaPlan, ByVal Ted As Boolean) As clsUlohaProvedena
        Dim sb As New StringBuilder
        sb.AppendLine("BEGIN TRAN")
        sb.AppendLine("DECLARE @IDLogu int")
        sb.AppendLine("INSERT INTO UlohyLogy(Zprava,Zmenil)")
        sb.AppendLine("VALUES(''," & clsSQLDatabase.NotNull(Logged) & ")")
        sb.AppendLine("SET @IDLogu=scope_identity()")
        sb.AppendLine("INSERT INTO UlohyProvedene (IDUlohyPlan,IDTerminaly,Zacatek,PosledniInfo,Status,Varovani,IDUzivateleNaplanoval,Naplanovano,IDTerminalyNaplanovanoZ,IDUlohyLogy,Zmenil,Zmeneno)")
        sb.AppendLine("SELECT " & clsSQLDatabase.NotNull(UlohaPlan.ID) & "," & clsSQLDatabase.NotNull(Jadro.Terminal.ID))
        sb.AppendLine(",getdate(),getdate(),0,0," & clsSQLDatabase.NotNull(Logged))
        sb.AppendLine(",getdate()," & clsSQLDatabase.NotNull(Jadro.Terminal.ID) & ",@IDLogu," & clsSQLDatabase.NotNull(Logged) & ",getdate()")
        sb.AppendLine("WHERE NOT EXISTS (SELECT * FROM UlohyProvedene WHERE IDUlohyPlan=" & clsSQLDatabase.NotNull(UlohaPlan.ID))
        sb.AppendLine("      AND Konec IS NULL AND (DATEADD(mi,-5,getdate())<PosledniInfo)")
        sb.AppendLine("      AND IDTerminaly<>" & clsSQLDatabase.NotNull(Jadro.Terminal.ID) & ")")
        ' When the guarded INSERT adds no row, the identity read here is expected to be NULL; the
        ' DBNull check below treats that as the plan being busy elsewhere and returns Nothing.
        sb.AppendLine("SELECT @@IDENTITY")
        sb.AppendLine("COMMIT TRAN")
        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        If dt Is Nothing OrElse IsDBNull(dt.Rows(0)(0)) Then
            Return Nothing
        Else
            Dim UlohaProvedena = TableBasedCollection(Of clsUlohaProvedena, Integer).GetItem(CInt(dt.Rows(0)(0)))
            Dim PlanUlohy = UlohaProvedena.UlohaPlan
            ' One-shot frequencies cancel their plan as soon as a run starts, so the plan is not
            ' picked up again.
            If PlanUlohy.IDkFrekvence = Frekvence.JednouASmaz OrElse PlanUlohy.IDkFrekvence = Frekvence.TedASmaz Then
                PlanUlohy.UzivatelZrusil = clsJadroISKAM.GetJadro.PrihlasenyUzivatel
                PlanUlohy.Zruseno = Now
                PlanUlohy.SaveMe()
            End If
            ' With Ted, the scheduling terminal, time and user are set again on the loaded object,
            ' using the client clock, and saved through SaveMe.
            If Ted Then
                UlohaProvedena.TerminalNaplanovanoZ = DBBase.Jadro.Terminal
                UlohaProvedena.Naplanovano = Date.Now
                UlohaProvedena.UzivatelNaplanoval = DBBase.Jadro.PrihlasenyUzivatel
                UlohaProvedena.SaveMe()
            End If
            Return UlohaProvedena
        End If
    End Function

    Friend Shared Sub ZapisKonecUlohy(ByVal UlohaProvedena As clsUlohaProvedena)
        ' Pending changes of the run are saved first. The UPDATE below then sets Konec and Zmeneno
        ' from the server clock, and the returned ID and Zmeneno refresh the cached run without a
        ' full reload.
        UlohaProvedena.SaveMe()

        Dim sb As New StringBuilder
        sb.AppendLine("UPDATE UlohyProvedene")
        sb.AppendLine("SET Konec=GetDate(), Zmeneno=GetDate()")
        sb.AppendLine("OUTPUT inserted.id, inserted.Zmeneno")
        sb.AppendLine("WHERE ID=" & clsSQLDatabase.NotNull(UlohaProvedena.ID))
        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        TableBasedCollection(Of clsUlohaProvedena, Integer).UpdateSharedTable(dt)
    End Sub

End Class
