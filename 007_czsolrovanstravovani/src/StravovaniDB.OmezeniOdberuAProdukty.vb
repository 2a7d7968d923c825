' Builds T-SQL batches as text and runs them either on the local database through LocalDB or on
' the remote one through RemoteDB, returning the DataTable or scalar they produce. The batches
' cover several tasks: storing a manual receivable locally, rebuilding the per-client
' OmezeniOdberu table, computing what is left of a limit for a given day or month, reporting
' receivables by card and by source, looking up products, and copying products into the warehouse
' catalog. The catalog names come from clsPripojeni and the acting user from Logged. The methods
' keep no state between calls, so the only shared state is in the databases. Some batches must
' keep their statements in order, because temporary tables, the working-day rows and
' SCOPE_IDENTITY depend on earlier statements in the same batch.
Imports cz.solrovan.sys
Imports cz.solrovan.common
Imports cz.solrovan.common.clsSQLDatabase
Imports System.Text
Imports System.Collections.Generic
Imports System.Globalization
Imports cz.solrovan.stravovani.StravovaniDB

''' <summary>
''' DB kolekce pro modul Strávování 
''' </summary>
Partial Public Class StravovaniDB
    Inherits DBBase

    ''' <summary>
    ''' Ulož položku pohledávky jako ručně zadanou položku v lokální DB 
    ''' </summary>
    Friend Shared Function UlozRucniPohledavku(ByVal Polozka As clsLOCRucniPohledavka, Klient As clsLOCKlient) As Guid
        ' Two separate GUIDs are made. ID is the key of the new LOCOdberyAPohledavky row and is
        ' the value returned. IDPohledavky only fills the PohledavkyID column, so callers cannot
        ' get it back from this method.
        Dim ID As Guid = Guid.NewGuid
        Dim IDPohledavky As Guid = Guid.NewGuid
        Dim query As New StringBuilder
        query.AppendLine("DECLARE @IDLOCKlienti as INT = " & NotNull(Klient.ID))
        query.AppendLine("DECLARE @PohledavkyID as uniqueidentifier = " & NotNull(IDPohledavky))
        query.AppendLine("DECLARE @ID as uniqueidentifier = " & NotNull(ID))
        query.AppendLine("DECLARE @DatumOdberu as DATETIME =  GETDATE()")
        ' Type 'MAN' marks the row as a manual entry. The whole amount goes to CastkaHotove, and
        ' CastkaFaktura is fixed at 0, so nothing is invoiced.
        query.AppendLine("DECLARE @TypSluzby as VARCHAR(3) = 'MAN'")
        query.AppendLine("DECLARE @Popis as VARCHAR(50) = " & NotNull(Polozka.Popis))
        query.AppendLine("DECLARE @Zkratka as VARCHAR(5) = " & NotNull(Polozka.Zkratka))
        query.AppendLine("DECLARE @IDZdroje as SMALLINT = " & NotNull(Polozka.ZdrojeID))
        query.AppendLine("DECLARE @CastkaHotove as MONEY = " & NotNull(Polozka.Castka))
        query.AppendLine("DECLARE @CastkaFaktura as MONEY = 0.0")
        query.AppendLine("DECLARE @DUZP as DATE = GETDATE()")
        ' The numeric IDkSazbyDPH is turned into a character with ChrW before DejSazbuDPH looks up
        ' the rate. The resulting number is stored in a TINYINT column.
        query.AppendLine("DECLARE @SazbaDPH as TINYINT = " & NotNull(DejSazbuDPH(ChrW(Polozka.IDkSazbyDPH))))
        query.AppendLine("DECLARE @IDUzivateleZadal as SMALLINT = " & NotNull(Logged))
        query.AppendLine("")
        ' Columns for product, card, order, passage and limit are written as NULL, so the row is
        ' tied only to the client. IDTypKontaUhrazeno is 0, and JePreneseno is 0, which leaves the
        ' row flagged as not transferred.
        query.AppendLine("INSERT INTO LOCOdberyAPohledavky (ID, IDLOCProdukty, IDLOCKlienti, IDLOCKarty, IDLOCObjednavkyStravovani, PohledavkyID, IDLOCPruchody, IDOmezeni, DatumOdberu, TypSluzby,")
        query.AppendLine("                                  Zkratka, Popis, ZdrojeID, CastkaHotove, CastkaFaktura, DUZP, SazbaDPH, KartaRucne, IDTypKontaUhrazeno, IDUzivateleZadal, JePreneseno)")
        query.AppendLine("VALUES (")
        query.AppendLine("@ID, ")
        query.AppendLine("NULL, ")
        query.AppendLine("@IDLOCKlienti, ")
        query.AppendLine("NULL, ")
        query.AppendLine("NULL, @PohledavkyID, ")
        query.AppendLine("NULL, ")
        query.AppendLine("NULL, ")
        query.AppendLine("@DatumOdberu, @TypSluzby, @Zkratka, @Popis, @IDZdroje, @CastkaHotove,  @CastkaFaktura,")
        query.AppendLine("@DUZP, @SazbaDPH, NULL, 0 , @IDUzivateleZadal, 0)")

        ' The insert runs on LocalDB, not the remote database, which is why the client is a
        ' clsLOCKlient.
        LocalDB.SQL(query.ToString)

        Return ID
    End Function

    Friend Shared Sub NaplnTabulkuOmezeniOdberu(ByVal IDUlohyLogy As Integer)

        ' The time is captured once, so that both month computations and the working-day counts
        ' refer to the same moment even if the call crosses midnight.
        Dim timeStart As Date = Date.Now
        Dim sysCatalog As String = clsPripojeni.ActualSystemCatalog
        Dim query As New StringBuilder
        query.AppendLine("--00. vytvorim pocty pracovnych dni, pokial nie su")
        ' PocetPracDnu rows are keyed by the first day of a month. On the 15th of a month, rows
        ' for the 1st of that month and the 1st of the next are created if missing. In December,
        ' AddMonths(1) rolls over to January of the following year.
        query.AppendLine("IF NOT EXISTS (SELECT Datum FROM PocetPracDnu WHERE Datum = " & NotNull(New Date(timeStart.Year, timeStart.Month, 1)) & ")")
        query.AppendLine("INSERT INTO PocetPracDnu(Datum, Pocet) VALUES (" & NotNull(New Date(timeStart.Year, timeStart.Month, 1)) & ", " & clsKalendar.DejPocetPracovnichDnuVMesici(timeStart) & ")")
        query.AppendLine("IF NOT EXISTS (SELECT Datum FROM PocetPracDnu WHERE Datum = " & NotNull(New Date(timeStart.AddMonths(1).Year, timeStart.AddMonths(1).Month, 1)) & ")")
        query.AppendLine("INSERT INTO PocetPracDnu(Datum, Pocet) VALUES (" & NotNull(New Date(timeStart.AddMonths(1).Year, timeStart.AddMonths(1).Month, 1)) & ", " & clsKalendar.DejPocetPracovnichDnuVMesici(timeStart.AddMonths(1)) & ")")

        query.AppendLine("DECLARE @PocetPracDnu INT")
        query.AppendLine("DECLARE @Zmenil as SMALLINT = " & NotNull(Logged))
        ' datediff(m, Datum, GetDate()) = 0 picks the current month's row. The inserts just above
        ' make sure that row exists, so @PocetPracDnu is set before the monthly formula uses it.
        query.AppendLine("SELECT @PocetPracDnu = Pocet FROM PocetPracDnu")
        query.AppendLine("WHERE datediff(m,Datum,GetDate())=0")
        query.AppendLine("")
        ' #Odebrano counts, per client and limit, the non-cancelled withdrawals in the current
        ' month (Mesic) and how many of them happened today (Den). Withdrawals without a limit are
        ' ignored.
        query.AppendLine("SELECT IDKlienti, IDOmezeni, COUNT(*) as Mesic, SUM(CASE WHEN datediff(d,DatumOdberu,GetDate())=0 THEN 1 ELSE 0 END) as Den")
        query.AppendLine("INTO #Odebrano")
        query.AppendLine("FROM Odbery")
        query.AppendLine("WHERE datediff(m,DatumOdberu,GetDate())=0 AND Stornovano IS NULL AND IDOmezeni IS NOT NULL")
        query.AppendLine("GROUP BY IDKlienti, IDOmezeni")
        query.AppendLine("")
        query.AppendLine("")
        ' #ObjednavkySOmezenimi links each order valid today to the limits reachable through its
        ' price list. For each price list and product, VC2 keeps only the VzorceCen row with the
        ' latest non-cancelled PlatiOd, and only formulas that carry a limit pass the join with
        ' Vzorce. Orders with no such formula get a NULL limit from the LEFT JOIN.
        query.AppendLine("CREATE TABLE #ObjednavkySOmezenimi(IDObjednavkyStravovani INT, IDOmezeni INT)")
        query.AppendLine("")
        query.AppendLine("INSERT INTO #ObjednavkySOmezenimi(IDObjednavkyStravovani, IDOmezeni)")
        query.AppendLine("SELECT AOS.ID, VCO.IDOmezeni")
        query.AppendLine("FROM dbo.AktualniObjednavkyStravovaniKeDni(GETDATE()) AOS")
        query.AppendLine("LEFT JOIN (SELECT DISTINCT VC1.IDCeniky, IDOmezeni FROM VzorceCen VC1")
        query.AppendLine("					INNER JOIN (SELECT IDCeniky, IDProdukty, MAX(PlatiOd) as PlatiOd FROM VzorceCen WHERE Zruseno IS NULL GROUP BY IDCeniky, IDProdukty)")
        query.AppendLine("					AS VC2  ON VC2.IDCeniky = VC1.IDCeniky AND VC2.IDProdukty = VC1.IDProdukty AND VC2.PlatiOd = VC1.PlatiOd AND VC1.Zruseno IS NULL")
        query.AppendLine("					INNER JOIN Vzorce V ON V.ID = VC1.IDVzorce AND V.IDOmezeni IS NOT NULL) AS VCO ON AOS.IDCeniky = VCO.IDCeniky")
        query.AppendLine("")
        query.AppendLine("")
        ' The remaining allowance depends on the limit's interval. For 'd' it is PocetOdberu minus
        ' today's count, for example 3 − 1 = 2. For 'm' it is NasobekPracDnu × working days +
        ' PocetOdberu − this month's count, for example 1 × 21 + 2 − 10 = 13. Any other interval
        ' gives 0, and a client with no withdrawals counts as 0 through ISNULL.
        query.AppendLine(" SELECT KA.IDKlienti, OSO.IDOmezeni, (CASE O.IDkIntervaly")
        query.AppendLine("														WHEN 'd' THEN O.PocetOdberu - ISNULL(OB.Den, 0)")
        query.AppendLine("														WHEN  'm' THEN  O.NasobekPracDnu * @PocetPracDnu + O.PocetOdberu - ISNULL(OB.Mesic, 0) ")
        query.AppendLine("														ELSE 0")
        query.AppendLine("														END) as Pocet")
        query.AppendLine("INTO #Omezeni")
        query.AppendLine("FROM SpocteneObjednavkyKaret SOK")
        query.AppendLine("INNER JOIN (SELECT IDKarty, MAX(PlatiOd) as PlatiOd FROM SpocteneObjednavkyKaret")
        query.AppendLine("			WHERE PlatiOd <= GETDATE() GROUP BY IDKarty, PlatiOd) as SOKF ON SOKF.IDKarty = SOK.IDKarty AND SOKF.PlatiOd = SOK.PlatiOd")
        ' Karty lives in the system catalog, so its database name is spliced in to make a
        ' cross-database join that maps each card to its client.
        query.AppendLine("LEFT JOIN " & sysCatalog & ".dbo.Karty KA ON KA.ID = SOK.IDKarty")
        query.AppendLine("LEFT JOIN #ObjednavkySOmezenimi OSO ON OSO.IDObjednavkyStravovani = SOK.IDObjednavkyStravovani AND OSO.IDOmezeni IS NOT NULL")
        query.AppendLine("LEFT JOIN Omezeni O ON OSO.IDOmezeni = O.ID")
        query.AppendLine("LEFT JOIN #Odebrano as OB ON OB.IDKlienti  = KA.IDKlienti AND OB.IDOmezeni = O.ID")
        ' These conditions drop cards with no client and orders without a limit, which turns the
        ' LEFT JOINs above into inner filters for the final result.
        query.AppendLine("WHERE KA.IDKlienti IS NOT NULL AND OSO.IDOmezeni IS NOT NULL")
        query.AppendLine("")
        query.AppendLine("")
        ' The table is emptied and refilled in full on every run. A client or limit that no longer
        ' appears in #Omezeni loses its row, and every remaining row gets the current user and
        ' time.
        query.AppendLine("TRUNCATE TABLE OmezeniOdberu")
        query.AppendLine("INSERT INTO OmezeniOdberu(IDKlienti, IDOmezeni, Narok, Zmenil, Zmeneno)")
        query.AppendLine("SELECT IDKlienti, IDOmezeni, Pocet, @Zmenil , GETDATE()")
        query.AppendLine(" FROM #Omezeni")
        ' The temporary tables are dropped at the end of the batch, so a later run in the same
        ' session can create them again under the same names.
        query.AppendLine("DROP TABLE #Omezeni")
        query.AppendLine("DROP TABLE #Odebrano")
        query.AppendLine("DROP TABLE #ObjednavkySOmezenimi")
        query.AppendLine("")
        RemoteDB.SQL(query.ToString)

    End Sub

    ' Zistí zbývajúci počet na daný omezení (narok - odberu). Na škole ide aj o prebiehajúce objednávky. 
    ' Majú prednosť pred skutočnými nákupmi
    Public Shared Function ZbyvajiciPocetNaOmezeniProObjednavky(ByVal Datum As Date, ByVal Klient As clsKlient, ByVal Omezeni As clsOmezeni) As Integer
        Dim query As New System.Text.StringBuilder
        ' @TypOmezeni chooses the branch below. If no Omezeni row has the given ID, it stays NULL,
        ' the ELSE branch runs, its SELECT from Omezeni yields nothing, and the method returns 0.
        query.AppendLine("DECLARE @TypOmezeni as CHAR(1) ")
        query.AppendLine("DECLARE @Datum as DATE = " & NotNull(Datum))
        query.AppendLine("DECLARE @IDOmezeni as SMALLINT = " & NotNull(Omezeni.ID))
        query.AppendLine("DECLARE @IDKlient as INT = " & NotNull(Klient.ID))
        query.AppendLine("")
        query.AppendLine("CREATE TABLE #NarokNaDen(Pocet smallint)")
        query.AppendLine("")

        ' vytvorim pocty pracovnych dni, pokial nie su
        query.AppendLine("SELECT @TypOmezeni = IDkIntervaly")
        query.AppendLine("FROM Omezeni WHERE ID = @IDOmezeni")
        query.AppendLine("")
        ' The working-day row is created for the month of the requested date, not the current
        ' month. This lets the monthly branch look up @PocetPracDnu for any month that is asked
        ' about.
        query.AppendLine("IF NOT EXISTS (SELECT Datum FROM PocetPracDnu WHERE Datum = " & NotNull(New Date(Datum.Year, Datum.Month, 1)) & ")")
        query.AppendLine("INSERT INTO PocetPracDnu(Datum, Pocet) VALUES (" & NotNull(New Date(Datum.Year, Datum.Month, 1)) & ", " & clsKalendar.DejPocetPracovnichDnuVMesici(Datum) & ")")
        query.AppendLine("")

        query.AppendLine("DECLARE @Odebrano as INT")
        query.AppendLine("DECLARE @Objednano as INT")
        query.AppendLine("")
        ' Monthly limits count withdrawals and orders anywhere in the calendar month of @Datum.
        ' The ELSE branch compares exact dates, so it treats every other interval as a single day.
        query.AppendLine("IF @TypOmezeni = 'm'")
        query.AppendLine("BEGIN")
        query.AppendLine("   DECLARE @PocetPracDnu INT")
        query.AppendLine("")
        query.AppendLine("	SELECT @PocetPracDnu = Pocet FROM PocetPracDnu")
        query.AppendLine("	WHERE datediff(m,Datum,@Datum)=0")
        query.AppendLine("")
        query.AppendLine("	SELECT @Odebrano = COUNT(*)")
        query.AppendLine("	FROM Odbery")
        query.AppendLine("	WHERE datediff(m,DatumOdberu,@Datum)=0 AND Stornovano IS NULL AND IDOmezeni = @IDOmezeni AND IDKlienti = @IDKlient")
        query.AppendLine("")
        ' Pending one-off orders (not yet picked up and not cancelled) whose menu is served in the
        ' same month are subtracted too. This way ordered meals use up the allowance before any
        ' purchase at the counter.
        query.AppendLine("	SELECT @Objednano = COUNT(*)")
        query.AppendLine("	FROM ObjednavkyJednorazove as O")
        query.AppendLine("	INNER JOIN KatalogObjednavek K ON O.IDKatalogObjednavek  = K.ID")
        query.AppendLine("	INNER JOIN Jidelnicky J ON K.IDJidelnicky = J.ID")
        query.AppendLine("	WHERE O.IDKlienti = @IDKlient AND O.IDOmezeni = @IDOmezeni AND datediff(m,J.DatumVydeje,@Datum)=0 AND O.Odebrano IS NULL AND O.Zruseno IS NULL")
        query.AppendLine("")
        query.AppendLine("	INSERT INTO #NarokNaDen(Pocet)")
        ' Example: NasobekPracDnu 1, 20 working days, PocetOdberu 0, 5 withdrawn and 3 ordered
        ' gives 1 × 20 + 0 − 5 − 3 = 12. The result can be negative when usage exceeds the
        ' allowance.
        query.AppendLine("	SELECT NasobekPracDnu * @PocetPracDnu + PocetOdberu - @Odebrano - @Objednano as Pocet")
        query.AppendLine("	FROM Omezeni WHERE ID = @IDOmezeni")
        query.AppendLine("")
        query.AppendLine("	SELECT * FROM #NarokNaDen")
        query.AppendLine("END")
        query.AppendLine("ELSE")
        query.AppendLine("BEGIN")
        query.AppendLine("")
        query.AppendLine("	SELECT @Odebrano = COUNT(*)")
        query.AppendLine("	FROM Odbery")
        query.AppendLine("	WHERE DatumOdberu = @Datum AND Stornovano IS NULL AND IDOmezeni = @IDOmezeni AND IDKlienti = @IDKlient")
        query.AppendLine("")
        query.AppendLine("	SELECT @Objednano = COUNT(*)")
        query.AppendLine("	FROM ObjednavkyJednorazove as O")
        query.AppendLine("	INNER JOIN KatalogObjednavek K ON O.IDKatalogObjednavek  = K.ID")
        query.AppendLine("	INNER JOIN Jidelnicky J ON K.IDJidelnicky = J.ID")
        query.AppendLine("	WHERE O.IDKlienti = @IDKlient AND O.IDOmezeni = @IDOmezeni AND J.DatumVydeje = @Datum AND O.Odebrano IS NULL AND O.Zruseno IS NULL")
        query.AppendLine("")
        query.AppendLine("	INSERT INTO #NarokNaDen(Pocet)")
        ' For a daily limit, PocetOdberu 2 with 1 withdrawn and 1 ordered on that date leaves 0.
        query.AppendLine("	SELECT PocetOdberu - @Odebrano - @Objednano as Pocet")
        query.AppendLine("	FROM Omezeni WHERE ID = @IDOmezeni")
        query.AppendLine("")
        query.AppendLine("	SELECT * FROM #NarokNaDen")
        query.AppendLine("END")
        query.AppendLine("")
        query.AppendLine("DROP TABLE #NarokNaDen")

        Dim dt As DataTable = RemoteDB.SQL(query.ToString)

        ' Only the first column of the first row is read. An empty result turns into 0, so a
        ' missing limit and a fully used one look the same to the caller.
        If dt.Rows.Count > 0 Then
            Return CInt(dt.Rows(0)(0))
        End If

        Return 0
    End Function


    Friend Shared Function DejOmezeniOdberu(ByVal Klient As clsLOCKlient, ByVal IDOmezeni As Short) As Integer?
        Dim query As New StringBuilder
        query.AppendLine("DECLARE @IDKlient INT = " & NotNull(Klient.ID))
        query.AppendLine("DECLARE @IDOmezeni SMALLINT = " & NotNull(IDOmezeni))
        query.AppendLine("")
        ' The lookup is made in the local copy, keyed by local client and limit.
        query.AppendLine("SELECT ID FROM LOCOmezeniOdberu WHERE IDLOCKlienti=@IDKlient AND IDOmezeni=@IDOmezeni")
        Dim dt As DataTable = LocalDB.SQL(query.ToString)
        If dt.Rows.Count > 0 Then
            Return CInt(dt.Rows(0)(0))
        Else
            ' Nothing in a function returning Integer? yields a value without HasValue, which is
            ' how callers can tell that no local limit row exists.
            Return Nothing
        End If
    End Function



    Friend Shared Function DejSouctyOdberuNaKartachPoDnes(ByVal DatumOd As Date, ByVal DatumDo As Date, Objednavka As clsObjednavka) As DataTable
        Dim query As New StringBuilder
        ' The USE statement switches the whole batch to the system catalog, so Pohledavky, Karty,
        ' Klienti and the other tables below resolve there.
        query.AppendLine("USE [" & clsPripojeni.ActualSystemCatalog & "]")

        query.AppendLine("")
        query.AppendLine("DECLARE @DatumOD as DATE = " & NotNull(DatumOd))
        query.AppendLine("DECLARE @DatumDO as DATE = " & NotNull(DatumDo))
        query.AppendLine("DECLARE @IDObjednavky as INT = " & NotNull(Objednavka.ID))
        query.AppendLine("")
        ' Client name and terminal or site names fall back to an empty string when the LEFT JOIN
        ' finds nothing. Receivables without a card are dropped by the INNER JOIN on Karty.
        query.AppendLine("SELECT P.IDKarty, K.CisloKarty, P.IDKlienti, ISNULL(KL.Jmeno + ' ' +  KL.Prijmeni,'') as Jmeno, ISNULL(T.Nazev, '') AS Terminal, ")
        query.AppendLine("ISNULL(Pr.Nazev, '') AS Provoz, P.CastkaHotove, P.CastkaFaktura, P.DUZP,  U.[Login]")
        query.AppendLine("FROM Pohledavky P")
        query.AppendLine("INNER JOIN Karty K ON P.IDKarty = K.ID")
        query.AppendLine("LEFT JOIN Klienti KL ON KL.ID = P.IDKlienti")
        query.AppendLine("LEFT JOIN Terminaly T ON T.ID = P.IDTerminaly")
        query.AppendLine("LEFT JOIN Provozy PR ON PR.ID = T.IDProvozy")
        query.AppendLine("LEFT JOIN Uzivatele U ON U.ID = P.Zmenil")
        query.AppendLine("WHERE  P.DUZP BETWEEN @DatumOD AND @DatumDO AND P.IDObjednavky = @IDObjednavky ")
        ' Rows whose IDDokladyHotove is -1 are excluded, while rows with NULL or any other value
        ' stay. Results are sorted by card and then DUZP, so each card's receivables come
        ' together.
        query.AppendLine("AND (P.IDDokladyHotove IS NULL OR P.IDDokladyHotove <> -1)")
        query.AppendLine("ORDER BY P.IDKarty, DUZP")
        query.AppendLine("")
        Return RemoteDB.SQL(query.ToString())
    End Function

    Friend Shared Function DejPrehledPoctuOdberuDleTypuProduktu(ByVal DatumOd As Date, ByVal DatumDo As Date, Objednavka As clsObjednavka) As DataTable

        Dim query As New StringBuilder
        query.AppendLine("USE [" & clsPripojeni.ActualSystemCatalog & "]")
        query.AppendLine("")
        query.AppendLine("DECLARE @DatumOD as DATE = " & NotNull(DatumOd))
        query.AppendLine("DECLARE @DatumDO as DATE = " & NotNull(DatumDo))
        query.AppendLine("DECLARE @IDObjednavky as INT = " & NotNull(Objednavka.ID))
        query.AppendLine("")
        query.AppendLine("")
        ' ROLLUP over (IDZdroje, SazbaDPH) produces detail rows, per-source subtotals and one
        ' grand total. The HAVING clause keeps detail rows and the grand total labelled 'CELKEM'
        ' and drops the subtotals. For example, source A at two VAT rates gives two A rows plus
        ' one CELKEM row.
        query.AppendLine("SELECT CASE WHEN GROUPING(P.IDZdroje) = 1 THEN 'CELKEM' ELSE MIN(Z.Zdroj) END AS Zdroj,")
        query.AppendLine("       ISNULL(MIN(Z.Popis),'') as Popis,")
        query.AppendLine("       COUNT(P.ID) as Pocet")
        query.AppendLine("FROM Pohledavky P")
        query.AppendLine("LEFT JOIN Zdroje Z ON P.IDZdroje = Z.ID")
        ' Only receivables with a positive invoiced amount are counted, and rows whose
        ' IDDokladyFaktura is -1 are skipped.
        query.AppendLine("WHERE DUZP BETWEEN @DatumOD AND @DatumDO AND P.IDObjednavky = @IDObjednavky AND CastkaFaktura > 0")
        query.AppendLine("	AND (P.IDDokladyFaktura IS NULL OR P.IDDokladyFaktura <> -1)")
        query.AppendLine("GROUP BY P.IDZdroje, P.SazbaDPH WITH ROLLUP")
        query.AppendLine("HAVING GROUPING(P.IDZdroje) = 1 OR GROUPING(P.SazbaDPH) = 0")
        ' Sorting by GROUPING(IDZdroje) first puts the CELKEM row last. Detail rows are ordered by
        ' source description.
        query.AppendLine("ORDER BY GROUPING (P.IDZdroje), MIN(Z.Popis)")

        Return RemoteDB.SQL(query.ToString())
    End Function

    Friend Shared Function JeNaplanovanaVJidelnicku(ByVal Produkt As clsProdukt)
        Dim query As New StringBuilder
        query.AppendLine("DECLARE @Produkt AS INT = " & NotNull(Produkt.ID))
        ' GetDate() is cast to DATE, so menu entries dated today count as planned along with later
        ' ones.
        query.AppendLine("DECLARE @Datum AS DATE = GetDate()")
        query.AppendLine("")
        query.AppendLine("SELECT J.ID AS ID")
        query.AppendLine("FROM Jidelnicky J")
        query.AppendLine("WHERE J.Zruseno IS NULL AND J.IDProdukty=@Produkt AND J.DatumVydeje>=@Datum")
        Dim dt As DataTable = RemoteDB.SQL(query.ToString, New clsSQLDatabase.QueryParams)
        ' The answer is True when at least one non-cancelled menu entry uses the product from
        ' today on.
        If dt.Rows.Count > 0 Then Return True Else Return False
    End Function

    Friend Shared Function DejProduktyVJidelnicku(ByVal Datum As Date, ByVal Provoz As clsProvoz, ByVal JeZobrazovano As Boolean) As DataTable
        Dim query As New StringBuilder
        query.AppendLine("DECLARE @Provoz AS SMALLINT = " & NotNull(Provoz.ID))
        query.AppendLine("DECLARE @Datum AS DATE = " & NotNull(Datum))
        query.AppendLine("SELECT DISTINCT IDProdukty AS ID")
        query.AppendLine("FROM Jidelnicky")
        query.AppendLine("WHERE DatumVydeje=@Datum AND IDProvozy=@Provoz")
        ' With JeZobrazovano False no filter is added, so both displayed and hidden entries come
        ' back. With True, only displayed ones are returned.
        If JeZobrazovano Then query.AppendLine("AND JeZobrazovano=1")
        Return RemoteDB.SQL(query.ToString)
    End Function

    Friend Shared Function DejProduktyRazenyDleTypu() As DataTable
        Dim query As New StringBuilder
        ' Only IDs and change stamps are returned, ordered by the product tree's Sort value and
        ' then by name. JeSlozen = 0 leaves out composed products, and the AndMenu variant below
        ' drops that filter.
        query.AppendLine("SELECT P.ID,  P.Zmeneno")
        query.AppendLine("FROM Produkty as P")
        query.AppendLine("JOIN StromProduktuHierarchie as SPH ON SPH.ID = P.IDStromProduktu")
        query.AppendLine("WHERE Zruseno IS NULL AND JeSlozen=0 ORDER BY SPH.Sort, P.Nazev")
        Return RemoteDB.SQL(query.ToString())
    End Function

    Friend Shared Function DejProduktyAMenuRazenyDleTypu() As DataTable

        Dim query As New StringBuilder
        query.AppendLine("SELECT P.ID,  P.Zmeneno")
        query.AppendLine("FROM Produkty as P")
        query.AppendLine("JOIN StromProduktuHierarchie as SPH ON SPH.ID = P.IDStromProduktu")
        query.AppendLine("WHERE Zruseno IS NULL  ORDER BY SPH.Sort, P.Nazev")
        Return RemoteDB.SQL(query.ToString())
    End Function

    Friend Shared Function DejProduktyFiltrStromProduktu(ByVal Produkty As String) As DataTable
        Dim query As New StringBuilder
        query.AppendLine("SELECT P.ID,  P.Zmeneno")
        query.AppendLine("FROM Produkty as P")
        query.AppendLine("JOIN StromProduktuHierarchie as SPH ON SPH.ID = P.IDStromProduktu")
        ' The tree IDs pass through SeznamCiselnychID before being put into the IN list, so only
        ' integers reach the SQL text.
        query.AppendLine("WHERE Zruseno IS NULL AND JeSlozen=0 AND IDStromProduktu IN (" & SeznamCiselnychID(Produkty) & ")")
        query.AppendLine("ORDER BY SPH.Sort, P.Nazev")
        Return RemoteDB.SQL(query.ToString())
    End Function

    Friend Shared Function DejProduktyAMenuFiltrStromProduktu(ByVal Produkty As String) As DataTable
        Dim query As New StringBuilder
        query.AppendLine("SELECT P.ID,  P.Zmeneno")
        query.AppendLine("FROM Produkty as P")
        query.AppendLine("JOIN StromProduktuHierarchie as SPH ON SPH.ID = P.IDStromProduktu")
        query.AppendLine("WHERE Zruseno IS NULL AND IDStromProduktu IN (" & SeznamCiselnychID(Produkty) & ")")
        query.AppendLine("ORDER BY SPH.Sort, P.Nazev")
        Return RemoteDB.SQL(query.ToString())
    End Function

    ''' <summary>
    ''' Each comma-separated item is trimmed and parsed as a Long, then written back in invariant
    ''' form, so " 3, 7,12" becomes "3,7,12". An empty string or a non-numeric item throws
    ''' FormatException, a value outside the Long range throws OverflowException, and a null list
    ''' throws before any parsing.
    ''' </summary>
    Private Shared Function SeznamCiselnychID(ByVal Seznam As String) As String
        Dim casti As New List(Of String)
        For Each cast As String In Seznam.Split(","c)
            casti.Add(Long.Parse(cast.Trim(), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", casti)
    End Function

    ''' <summary>
    ''' do DB StravovaniIS vloží nově vytvořený produkt
    ''' </summary>
    Friend Shared Sub VlozProduktDoSkladu(Produkt As clsProdukt)
        Dim query As New StringBuilder
        Dim SkladyCatalog As String = clsPripojeni.SkladyCatalog
        query.AppendLine("DECLARE @IDProdukt INT = " & NotNull(Produkt.ID))
        ' Logged is concatenated directly rather than through NotNull as in the other methods.
        query.AppendLine("DECLARE @IDUzivatele INT = " & Logged)
        query.AppendLine("DECLARE @IDJednotky TINYINT = " & NotNull(clsParametr.Sklady.VychoziJednotkaProProdukt.Hodnota))
        query.AppendLine("")
        query.AppendLine("INSERT INTO " & SkladyCatalog & ".dbo.Komodity(Zkratka, Nazev, IDKategorie, IDJednotky, IDImportovaneKomodity, JeZbozi, Zmenil, Zmeneno)")
        ' The new product ID is stored as IDImportovaneKomodity, which UpravProduktVeSkladu later
        ' joins on. If no warehouse category has IDImportovaneKategorie equal to the product's
        ' IDStromProduktu, no commodity row is inserted.
        query.AppendLine("SELECT p.Zkratka, P.Nazev, K.ID, @IDJednotky, P.ID, P.Zbozi, @IDUzivatele, GETDATE()")
        query.AppendLine("FROM Produkty P")
        query.AppendLine("INNER JOIN " & SkladyCatalog & ".dbo.Kategorie K ON K.IDImportovaneKategorie = P.IDStromProduktu")
        query.AppendLine("WHERE P.ID = @IDProdukt")
        query.AppendLine("-- vytvorim rovnou skladovou polozku s jednotkovym balenim")
        ' SCOPE_IDENTITY returns the key generated by the Komodity insert in this same batch. That
        ' insert must therefore stay directly before this line and in the same RemoteDB call.
        query.AppendLine("DECLARE @IDNew INT = (SELECT SCOPE_IDENTITY())")
        query.AppendLine("INSERT INTO " & SkladyCatalog & ".dbo.SkladovePolozky(IDKomodity, Baleni, Skryt)")
        ' Every new commodity gets one stock item with package size 1 and Skryt 0.
        query.AppendLine("VALUES(@IDNew, 1, 0)")

        RemoteDB.SQL(query.ToString)
    End Sub

    ''' <summary>
    ''' Upraví položku skladu dle aktuálních údajů nebo zruší vazbu, pokud je produkt v tabulce produkty již zrušen
    ''' </summary>
    Friend Shared Sub UpravProduktVeSkladu(Produkt As clsProdukt)
        Dim query As New StringBuilder
        Dim SkladyCatalog As String = clsPripojeni.SkladyCatalog
        query.AppendLine("DECLARE @IDProdukt INT = " & NotNull(Produkt.ID))
        query.AppendLine("DECLARE @IDUzivatele INT = " & Logged)
        query.AppendLine("")
        query.AppendLine("UPDATE " & SkladyCatalog & ".dbo.Komodity ")
        query.AppendLine("SET ")
        query.AppendLine("	Zkratka = P.Zkratka,")
        query.AppendLine("	Nazev = P.Nazev,")
        query.AppendLine("	IDKategorie = KAT.ID,")
        query.AppendLine("	JeZbozi = P.Zbozi,")
        query.AppendLine("	Zmenil = @IDUzivatele,")
        query.AppendLine("	Zmeneno = GETDATE(),")
        ' When the product is cancelled, the link is set to NULL. Because the join below matches
        ' on IDImportovaneKomodity, later calls for that product no longer find the commodity, so
        ' the details are updated one last time and the link is cut.
        query.AppendLine("	IDImportovaneKomodity = (CASE WHEN P.Zruseno IS NOT NULL THEN NULL ELSE P.ID END)")
        query.AppendLine("FROM " & SkladyCatalog & ".dbo.Komodity K")
        ' Both joins must match. A product never copied to the warehouse, or one whose tree node
        ' has no mapped category, leaves Komodity unchanged.
        query.AppendLine("INNER JOIN Produkty P ON P.ID = K.IDImportovaneKomodity AND P.ID = @IDProdukt")
        query.AppendLine("INNER JOIN " & SkladyCatalog & ".dbo.Kategorie KAT ON KAT.IDImportovaneKategorie = P.IDStromProduktu ")
        query.AppendLine("")

        RemoteDB.SQL(query.ToString)
    End Sub

    Friend Shared Function ExistujeCarovyKodVDB(Kod As String) As Boolean
        Dim query As New StringBuilder
        query.AppendLine("SELECT *")
        query.AppendLine("FROM Produkty")
        ' Cancelled products are ignored, so a barcode freed by cancelling a product counts as
        ' available. The result is True if any other row still has it.
        query.AppendLine("WHERE Zruseno IS NULL AND CarovyKod =" & NotNull(Kod))
        Dim dt As DataTable = RemoteDB.SQL(query.ToString)
        If dt.Rows.Count > 0 Then Return True Else Return False
    End Function
End Class
