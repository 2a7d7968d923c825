' Builds T-SQL batches as text and runs each through RemoteDB.SQL to maintain warehouse prices in
' SkladoveCeny, report warehouse stock, mirror product-tree categories into the warehouse catalog,
' and query closing data. The three price-copy methods share one pattern. They snapshot the
' source's active rows, cancel the target's active rows by stamping Zruseno, and insert copies for
' the target. They collect every touched ID in a change table and append a load command that
' re-reads those rows, so colSkladoveCeny.UpdateSharedTable receives both the cancelled and the
' new rows. Values are embedded as literals via clsSQLDatabase.NotNull, and DBBase.Logged is
' written as the acting user on every write.
Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Public Class StravovaniDB
    Inherits DBBase

#Region "Skladové ceny"

    Friend Shared Sub ZkopirovatZRadku(Odkud As clsProdukt, Kam As clsProdukt)
        Dim SQLtext As New StringBuilder

        SQLtext.AppendLine("BEGIN TRAN")

        ' Collects the IDs of both the cancelled rows and the newly inserted rows, so the final
        ' read-back returns the old rows with their new Zruseno values as well as the copies.
        SQLtext.AppendLine("DECLARE @Zmeny TABLE (ID INT)")

        '-----------FILTR---------------
        SQLtext.AppendLine("DECLARE @IDOdkud AS INT =" & clsSQLDatabase.NotNull(Odkud.ID))
        SQLtext.AppendLine("DECLARE @IDKam AS INT =" & clsSQLDatabase.NotNull(Kam.ID))
        SQLtext.AppendLine("DECLARE @Uzivatel AS INT =" & clsSQLDatabase.NotNull(DBBase.Logged))

        'Zkopírovat data
        SQLtext.AppendLine("DECLARE @Zkopiruj TABLE (ID INT, IDProvozy INT, Cena MONEY, Zacatek DATE)")
        ' Only active rows (Zruseno IS NULL) of the source product are taken; cancelled history is
        ' never copied.
        SQLtext.AppendLine("INSERT INTO @Zkopiruj ")
        SQLtext.AppendLine("   SELECT ID, IDProvozy, Cena, Zacatek ")
        SQLtext.AppendLine("   FROM SkladoveCeny ")
        SQLtext.AppendLine("   WHERE IDProdukty = @IDOdkud ")
        SQLtext.AppendLine("       AND Zruseno IS NULL ")

        'Originální záznamy zjevně zrušit
        SQLtext.AppendLine("UPDATE SkladoveCeny ")
        ' In an UPDATE, OUTPUT inserted.ID yields the IDs of the rows just changed, which is how
        ' the cancelled rows reach @Zmeny.
        SQLtext.AppendLine("SET IDUzivateleZrusil = @Uzivatel, Zruseno = GETDATE(), Zmenil = @Uzivatel, Zmeneno = GETDATE() ")
        SQLtext.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        SQLtext.AppendLine("WHERE IDProdukty = @IDKam ")
        SQLtext.AppendLine("   AND Zruseno IS NULL")

        '- zkopírovat nové záznamy

        'kursor pro zkopírování
        SQLtext.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @Zkopiruj) ")
        SQLtext.AppendLine("DECLARE @Counter AS INT = 0 ")
        SQLtext.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Zkopiruj ")
        'Deklarace hodnot
        SQLtext.AppendLine("DECLARE @IDProvozy AS INT ")
        SQLtext.AppendLine("DECLARE @Cena AS MONEY ")
        SQLtext.AppendLine("DECLARE @Zacatek AS DATE ")
        SQLtext.AppendLine("DECLARE @ID AS INT")

        'Loop
        SQLtext.AppendLine("OPEN Kursor ")
        SQLtext.AppendLine("WHILE(@Counter < @Length) ")
        SQLtext.AppendLine("BEGIN ")
        SQLtext.AppendLine("   FETCH NEXT FROM Kursor INTO @ID ")

        ' Each pass inserts one copy of the fetched row. It keeps provoz, price and start date,
        ' replaces the product with @IDKam, and stamps the user and current time as creator and
        ' editor.
        SQLtext.AppendLine("   INSERT INTO SkladoveCeny(IDProdukty, IDProvozy, Cena, Zacatek, IDUzivateleZadal, Zadano, Zmenil, Zmeneno) ")
        SQLtext.AppendLine("   OUTPUT inserted.ID INTO @Zmeny ")
        SQLtext.AppendLine("   SELECT @IDKam, IDProvozy, Cena, Zacatek, @Uzivatel, GETDATE(), @Uzivatel, GETDATE() ")
        SQLtext.AppendLine("   FROM @Zkopiruj WHERE ID=@ID")
        'Inkrentace cyklu
        SQLtext.AppendLine("   SET @Counter += 1 ")
        SQLtext.AppendLine("END")
        SQLtext.AppendLine("CLOSE Kursor")
        SQLtext.AppendLine("DEALLOCATE Kursor")

        ' The commit comes before the read-back. @Zmeny is a table variable, so it is still
        ' readable by the SELECT appended after the commit in the same batch.
        SQLtext.AppendLine("COMMIT TRAN")

        ' The suffix starts with AND, so the load command must already end in a WHERE condition.
        ' It restricts the reload to the rows this batch touched.
        SQLtext.AppendLine(TableBasedCollection(Of clsSkladovaCena, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")
        Dim result As DataTable = RemoteDB.SQL(SQLtext.ToString)
        colSkladoveCeny.UpdateSharedTable(result)
    End Sub

    ''' <summary>
    ''' Same copy as ZkopirovatZRadku, but along the provoz axis: Odkud's active prices for every
    ''' product are copied to provoz Kam. It uses #temp tables and one set-based INSERT…SELECT
    ''' instead of a cursor.
    ''' </summary>
    Friend Shared Sub ZkopirovatZeSloupce(Odkud As clsProvoz, Kam As clsProvoz)
        Dim SQLtext As New StringBuilder

        SQLtext.AppendLine("BEGIN TRAN")

        SQLtext.AppendLine("CREATE TABLE #Zmeny (ID INT)")

        SQLtext.AppendLine("DECLARE @IDOdkud AS INT =" & clsSQLDatabase.NotNull(Odkud.ID))
        SQLtext.AppendLine("DECLARE @IDKam AS INT =" & clsSQLDatabase.NotNull(Kam.ID))
        SQLtext.AppendLine("DECLARE @Uzivatel AS INT =" & clsSQLDatabase.NotNull(DBBase.Logged))

        'Zkopírovat data
        SQLtext.AppendLine("CREATE TABLE #Zkopiruj  (ID INT, IDProdukty INT, Cena MONEY, Zacatek DATE)")
        SQLtext.AppendLine("INSERT INTO #Zkopiruj ")
        SQLtext.AppendLine("   SELECT ID, IDProdukty, Cena, Zacatek ")
        SQLtext.AppendLine("   FROM SkladoveCeny ")
        SQLtext.AppendLine("   WHERE IDProvozy = @IDOdkud ")
        SQLtext.AppendLine("       AND Zruseno IS NULL ")

        'Originální záznamy zjevně zrušit
        SQLtext.AppendLine("UPDATE SkladoveCeny ")
        SQLtext.AppendLine("SET IDUzivateleZrusil = @Uzivatel, Zruseno = GETDATE(), Zmenil = @Uzivatel, Zmeneno = GETDATE() ")
        SQLtext.AppendLine("OUTPUT inserted.ID INTO #Zmeny ")
        SQLtext.AppendLine("WHERE IDProvozy = @IDKam ")
        SQLtext.AppendLine("   AND Zruseno IS NULL")

        '- zkopírovat nové záznamy 
        SQLtext.AppendLine("INSERT INTO SkladoveCeny (IDProdukty, IDProvozy, Cena, Zacatek, IDUzivateleZadal, Zadano, Zmenil, Zmeneno) ")
        SQLtext.AppendLine("OUTPUT inserted.ID INTO #Zmeny ")
        SQLtext.AppendLine("SELECT IDProdukty, @IDKam, Cena, Zacatek, @Uzivatel, GETDATE(), @Uzivatel, GETDATE()")
        SQLtext.AppendLine("FROM #Zkopiruj ")
        SQLtext.AppendLine("COMMIT TRAN")

        SQLtext.AppendLine(TableBasedCollection(Of clsSkladovaCena, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM #Zmeny)")
        ' The temp tables are dropped only after the read-back, because the appended SELECT still
        ' reads #Zmeny.
        SQLtext.AppendLine("DROP TABLE #Zkopiruj")
        SQLtext.AppendLine("DROP TABLE #Zmeny")
        Dim result As DataTable = RemoteDB.SQL(SQLtext.ToString)
        colSkladoveCeny.UpdateSharedTable(result)
    End Sub

    Friend Shared Sub ZkopirovatZeSloupceFiltr(Odkud As clsProvoz, Kam As clsProvoz, TabulkaProduktuFiltr As String)
        Dim SQLtext As New StringBuilder
        SQLtext.AppendLine("BEGIN TRAN")
        SQLtext.AppendLine("CREATE TABLE #Zmeny (ID INT)")
        SQLtext.AppendLine("DECLARE @IDOdkud AS INT =" & clsSQLDatabase.NotNull(Odkud.ID))
        SQLtext.AppendLine("DECLARE @IDKam AS INT =" & clsSQLDatabase.NotNull(Kam.ID))
        SQLtext.AppendLine("DECLARE @Uzivatel AS INT =" & clsSQLDatabase.NotNull(DBBase.Logged))
        SQLtext.AppendLine("CREATE TABLE #Zkopiruj  (ID INT, IDProdukty INT, Cena MONEY, Zacatek DATE)")
        ' The empty lines around the spliced text keep its last statement from running into the
        ' next appended line.
        SQLtext.AppendLine("")

        SQLtext.Append(TabulkaProduktuFiltr)

        SQLtext.AppendLine("")
        SQLtext.AppendLine("INSERT INTO #Zkopiruj ")
        SQLtext.AppendLine("   SELECT SC.ID, IDProdukty, Cena, Zacatek ")
        SQLtext.AppendLine("   FROM SkladoveCeny SC ")
        SQLtext.AppendLine("   INNER JOIN @TabulkaProduktyFiltr TF ON SC.IDProdukty = TF.ID")
        SQLtext.AppendLine("   WHERE IDProvozy = @IDOdkud ")
        SQLtext.AppendLine("       AND Zruseno IS NULL ")

        'Originální záznamy zjevně zrušit
        SQLtext.AppendLine("UPDATE SkladoveCeny ")
        SQLtext.AppendLine("SET IDUzivateleZrusil = @Uzivatel, Zruseno = GETDATE(), Zmenil = @Uzivatel, Zmeneno = GETDATE() ")
        SQLtext.AppendLine("OUTPUT inserted.ID INTO #Zmeny ")
        SQLtext.AppendLine("WHERE IDProvozy = @IDKam ")
        SQLtext.AppendLine("   AND Zruseno IS NULL")
        ' Cancellation is restricted to the filtered products, so Kam's active prices for other
        ' products stay untouched.
        SQLtext.AppendLine("   AND IDProdukty IN ( SELECT * FROM @TabulkaProduktyFiltr)")

        '- zkopírovat nové záznamy 
        SQLtext.AppendLine("INSERT INTO SkladoveCeny (IDProdukty, IDProvozy, Cena, Zacatek, IDUzivateleZadal, Zadano, Zmenil, Zmeneno) ")
        SQLtext.AppendLine("OUTPUT inserted.ID INTO #Zmeny ")
        SQLtext.AppendLine("SELECT IDProdukty, @IDKam, Cena, Zacatek, @Uzivatel, GETDATE(), @Uzivatel, GETDATE()")
        SQLtext.AppendLine("FROM #Zkopiruj ")
        SQLtext.AppendLine("COMMIT TRAN")

        'Načtení změněných záznamů
        SQLtext.AppendLine(TableBasedCollection(Of clsSkladovaCena, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM #Zmeny)")
        SQLtext.AppendLine("DROP TABLE #Zkopiruj")
        SQLtext.AppendLine("DROP TABLE #Zmeny")
        Dim result As DataTable = RemoteDB.SQL(SQLtext.ToString)
        colSkladoveCeny.UpdateSharedTable(result)
    End Sub
    ''' <summary>
    ''' Derives stock prices from the view _StavSkladuSPrijmy and records them in SkladoveCeny date
    ''' by date. The whole batch is skipped when the view does not exist. Errors are logged and
    ''' rethrown.
    ''' </summary>
    Friend Shared Sub NactiSkladoveCenyZPohledu()
        Try
            Dim SQLtext As New StringBuilder
            SQLtext.AppendLine("IF EXISTS(SELECT * ")
            SQLtext.AppendLine("   FROM INFORMATION_SCHEMA.VIEWS ")
            SQLtext.AppendLine("   WHERE TABLE_NAME='_StavSkladuSPrijmy')")
            SQLtext.AppendLine("BEGIN")
            ' Unit price is Cena/Mnozstvi rounded to 2 places; for example, Cena 100 and Mnozstvi
            ' 3 give 33.33. Rows with zero quantity are excluded to avoid division by zero.
            ' IDENTITY gives each temp row a key for the deletes below.
            SQLtext.AppendLine("   SELECT IDENTITY(int,1,1) as ID, IDProvozy, IDProdukty, Datum, CAST(ROUND(Cena/Mnozstvi,2) as Money) as SkladovaCena")
            SQLtext.AppendLine("   INTO #Temp")
            SQLtext.AppendLine("   FROM _StavSkladuSPrijmy")
            SQLtext.AppendLine("   WHERE Mnozstvi<>0;")
            ' Deletes a row when its immediate predecessor (earlier date, same product and provoz,
            ' no T3 in between) has the same price. For dates 1, 2, 3 with prices 10, 10, 12, only
            ' day 2 is removed.
            SQLtext.AppendLine("   DELETE FROM #Temp WHERE ID IN (")
            SQLtext.AppendLine("   SELECT T.ID FROM #Temp T")
            SQLtext.AppendLine("   INNER JOIN #Temp T2 ON T2.IDProdukty=T.IDProdukty")
            SQLtext.AppendLine("       AND T2.IDProvozy=T.IDProvozy AND T2.Datum<T.Datum")
            SQLtext.AppendLine("   WHERE T2.SkladovaCena=T.SkladovaCena AND NOT EXISTS(SELECT * FROM #Temp T3")
            SQLtext.AppendLine("       WHERE T3.IDProdukty=T.IDProdukty")
            SQLtext.AppendLine("       AND T3.IDProvozy=T.IDProvozy AND T3.Datum<T.Datum")
            SQLtext.AppendLine("       AND T3.Datum>T2.Datum));")

            SQLtext.AppendLine("   DECLARE @Datum as DATETIME")
            ' Dates are processed in ascending order, so each date's comparison with the currently
            ' valid price already sees prices inserted for earlier dates.
            SQLtext.AppendLine("   DECLARE Datumy CURSOR FOR")
            SQLtext.AppendLine("   SELECT DISTINCT Datum FROM #Temp ORDER BY Datum;")
            SQLtext.AppendLine("   OPEN Datumy")
            SQLtext.AppendLine("   FETCH NEXT FROM Datumy INTO @Datum")
            SQLtext.AppendLine("   WHILE @@FETCH_STATUS = 0")
            SQLtext.AppendLine("   BEGIN")
            ' část pro vložení dat
            SQLtext.AppendLine("       UPDATE SkladoveCeny")
            SQLtext.AppendLine("       SET Zruseno=GetDate(), IDUzivateleZrusil=" & clsSQLDatabase.NotNull(DBBase.Logged))
            'Updatuji jen ceny u kterých došlo ke změně
            SQLtext.AppendLine("       FROM SkladoveCeny SC")
            SQLtext.AppendLine("       INNER JOIN #Temp T ON T.IDProdukty=SC.IDProdukty")
            SQLtext.AppendLine("           AND T.IDProvozy=SC.IDProvozy AND T.Datum=@Datum")
            SQLtext.AppendLine("       WHERE Zacatek>=@Datum AND SC.Zruseno IS NULL")
            SQLtext.AppendLine("       AND NOT EXISTS(SELECT * FROM #Temp T2 WHERE T2.IDProdukty=SC.IDProdukty")
            SQLtext.AppendLine("           AND T2.IDProvozy=SC.IDProvozy AND T2.Datum=SC.Zacatek")
            SQLtext.AppendLine("           AND T2.SkladovaCena=SC.Cena);")
            'Část pro odstranění redundatních hodnot
            SQLtext.AppendLine("       DELETE FROM #Temp")
            SQLtext.AppendLine("       FROM #Temp")
            SQLtext.AppendLine("       INNER JOIN ")
            SQLtext.AppendLine("       (SELECT SkladoveCeny.IDProvozy, SkladoveCeny.IDProdukty, ")
            SQLtext.AppendLine("          Cena")
            SQLtext.AppendLine("       FROM SkladoveCeny")
            SQLtext.AppendLine("       INNER JOIN (SELECT IDProvozy, IDProdukty, MAX(Zacatek) as Zacatek")
            SQLtext.AppendLine("           FROM SkladoveCeny")
            SQLtext.AppendLine("           WHERE Zruseno Is NULL")
            SQLtext.AppendLine("           AND Zacatek<=@Datum")
            SQLtext.AppendLine("           GROUP BY IDProvozy, IDProdukty) as DP")
            SQLtext.AppendLine("               ON DP.IDProvozy=SkladoveCeny.IDProvozy AND DP.IDProdukty=SkladoveCeny.IDProdukty AND DP.Zacatek=SkladoveCeny.Zacatek")
            SQLtext.AppendLine("       WHERE Zruseno Is NULL) PlatneCeny")
            SQLtext.AppendLine("           ON PlatneCeny.IDProvozy=#Temp.IDProvozy")
            SQLtext.AppendLine("               AND PlatneCeny.IDProdukty=#Temp.IDProdukty")
            SQLtext.AppendLine("               AND #Temp.Datum=@Datum")
            SQLtext.AppendLine("       WHERE #Temp.SkladovaCena=PlatneCeny.Cena;")
            'Vložení dat 
            SQLtext.AppendLine("       INSERT INTO SkladoveCeny (IDProdukty, IDProvozy, Cena, Zacatek, Zadano, IDUzivateleZadal, Zmenil, Zmeneno)")
            SQLtext.AppendLine("       SELECT IDProdukty, IDProvozy, SkladovaCena, Datum, GetDate()," & clsSQLDatabase.NotNull(DBBase.Logged) & ", " & clsSQLDatabase.NotNull(DBBase.Logged) & ", GetDate()")
            SQLtext.AppendLine("       FROM #Temp WHERE Datum=@Datum;")

            SQLtext.AppendLine("       FETCH NEXT FROM Datumy INTO @Datum")
            SQLtext.AppendLine("   END")
            SQLtext.AppendLine("   CLOSE Datumy")
            SQLtext.AppendLine("   DEALLOCATE Datumy")
            SQLtext.AppendLine("   DROP TABLE #Temp")
            SQLtext.AppendLine("END")

            ' The batch returns nothing that is read back, so colSkladoveCeny is not refreshed by
            ' this method.
            RemoteDB.SQL(SQLtext.ToString)
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw

        End Try
    End Sub

#End Region

#Region "Načtení stavu"
    ''' <summary>
    ''' Returns per-product stock for one provoz. PuvodneNa is stock minus consumption in
    ''' unprocessed closings, Neuzavrene counts unclosed odbery, and NaSkladu is the difference. StS
    ''' 10, NU 2 and BU 3 give PuvodneNa 8, Neuzavrene 3 and NaSkladu 5.
    ''' </summary>
    Public Shared Function DejTabulkuStavuVydejnihoSkladu(FiltrTable As String, JeFiltr As Boolean, Provoz As clsProvoz) As DataTable
        Dim SQLtext As New StringBuilder
        SQLtext.AppendLine("DECLARE @Provoz INT=" & clsSQLDatabase.NotNull(Provoz.ID))
        ' When JeFiltr is set, FiltrTable must declare @VybranyStromProduktu, which both branches
        ' use to limit product-tree nodes. When it is not set, neither the declaration nor the
        ' condition is added.
        If JeFiltr Then SQLtext.AppendLine(FiltrTable)
        ' The result's columns depend on this test: if any non-cancelled one-time order exists for
        ' today's menus, an extra Objednano column is returned. The test is not limited to
        ' @Provoz, so the column can appear with only zeros for this provoz.
        SQLtext.AppendLine("IF EXISTS (SELECT O.ID FROM ObjednavkyJednorazove AS O")
        SQLtext.AppendLine("			INNER JOIN KatalogObjednavek as KO ON KO.ID = O.IDKatalogObjednavek")
        SQLtext.AppendLine("			INNER JOIN Jidelnicky AS J ON J.ID = KO.IDJidelnicky")
        SQLtext.AppendLine("			WHERE O.Zruseno IS NULL AND DATEDIFF(d, J.DatumVydeje, GETDATE())=0)")
        SQLtext.AppendLine("SELECT P.ID as ID, P.Nazev as Nazev,")
        SQLtext.AppendLine("	   CAST(ISNULL(StS.Mnozstvi,0) - ISNULL(NU.Mnozstvi,0) as INT) as PuvodneNa,")
        SQLtext.AppendLine("	   CAST(ISNULL(BU.Mnozstvi, 0) as INT) as Neuzavrene,")
        SQLtext.AppendLine("	   CAST(ISNULL(StS.Mnozstvi,0) - ISNULL(NU.Mnozstvi,0) - ISNULL(BU.Mnozstvi, 0) as INT) as NaSkladu,")
        SQLtext.AppendLine("      ISNULL(OB.Objednano,0) Objednano")
        SQLtext.AppendLine("FROM Produkty AS P")
        SQLtext.AppendLine("LEFT JOIN dbo._StavSkladu StS On StS.IDProdukty = P.ID AND StS.IDProvozy = @Provoz")
        SQLtext.AppendLine("LEFT JOIN dbo._OdberyVNezpracovanychUzaverkach NU ON NU.ID = P.ID AND NU.IDProvozy = @Provoz")
        ' Counts unclosed, non-cancelled odbery per product. Composite issues are counted against
        ' their component products through SlozeneVydeje, and every row counts as one unit.
        SQLtext.AppendLine("LEFT JOIN (SELECT ISNULL(SV.IDProdukty, O.IDProdukty) as IDProdukty, COUNT(*) as Mnozstvi")
        SQLtext.AppendLine("           FROM OdberyNeuzavrene AS ONe")
        SQLtext.AppendLine("           INNER JOIN Odbery O ON O.ID = ONe.ID")
        SQLtext.AppendLine("           LEFT JOIN SlozeneVydeje AS SV ON SV.IDOdbery = O.ID")
        SQLtext.AppendLine("           WHERE ONe.IDProvozy = @Provoz AND O.Stornovano IS NULL")
        SQLtext.AppendLine("           GROUP BY ISNULL(SV.IDProdukty, O.IDProdukty)) AS  BU ON BU.IDProdukty=P.ID")
        ' Today's one-time orders that are neither picked up nor cancelled, counted per product
        ' and provoz.
        SQLtext.AppendLine("LEFT JOIN (SELECT J.IDProdukty, J.IDProvozy, J.DatumVydeje, COUNT(J.IDProdukty) as Objednano")
        SQLtext.AppendLine("           FROM ObjednavkyJednorazove AS O")
        SQLtext.AppendLine("           INNER JOIN KatalogObjednavek as KO ON KO.ID = O.IDKatalogObjednavek")
        SQLtext.AppendLine("           INNER JOIN Jidelnicky AS J ON J.ID = KO.IDJidelnicky")
        SQLtext.AppendLine("           WHERE O.Odebrano IS NULL AND O.Zruseno IS NULL AND DATEDIFF(d, J.DatumVydeje, GETDATE())=0")
        SQLtext.AppendLine("           GROUP BY J.IDProdukty, J.IDProvozy, J.DatumVydeje) AS OB ON OB.IDProdukty = P.ID AND OB.IDProvozy=@Provoz")
        ' Only products with stock, closing consumption or unclosed odbery are listed. A product
        ' that is only ordered does not appear.
        SQLtext.AppendLine("WHERE (StS.IDProdukty IS NOT NULL OR NU.ID IS NOT NULL OR BU.IDProdukty IS NOT NULL)")
        If JeFiltr Then SQLtext.AppendLine("AND P.IDStromProduktu IN (SELECT * FROM @VybranyStromProduktu)")
        SQLtext.AppendLine("ORDER BY P.Nazev")
        ' This branch repeats the query above without the orders join and without the Objednano
        ' column.
        SQLtext.AppendLine("ELSE")
        SQLtext.AppendLine("SELECT P.ID as ID, P.Nazev as Nazev,")
        SQLtext.AppendLine("	   CAST(ISNULL(StS.Mnozstvi,0) - ISNULL(NU.Mnozstvi,0) as INT) as PuvodneNa,")
        SQLtext.AppendLine("	   CAST(ISNULL(BU.Mnozstvi, 0) as INT) as Neuzavrene,")
        SQLtext.AppendLine("	   CAST(ISNULL(StS.Mnozstvi,0) - ISNULL(NU.Mnozstvi,0) - ISNULL(BU.Mnozstvi, 0) as INT) as NaSkladu")
        SQLtext.AppendLine("FROM Produkty AS P")
        SQLtext.AppendLine("LEFT JOIN dbo._StavSkladu StS On StS.IDProdukty = P.ID AND StS.IDProvozy = @Provoz")
        SQLtext.AppendLine("LEFT JOIN dbo._OdberyVNezpracovanychUzaverkach NU ON NU.ID = P.ID AND NU.IDProvozy = @Provoz")
        SQLtext.AppendLine("LEFT JOIN (SELECT ISNULL(SV.IDProdukty, O.IDProdukty) as IDProdukty, COUNT(*) as Mnozstvi")
        SQLtext.AppendLine("           FROM OdberyNeuzavrene AS ONe")
        SQLtext.AppendLine("           INNER JOIN Odbery O ON O.ID = ONe.ID")
        SQLtext.AppendLine("           LEFT JOIN SlozeneVydeje AS SV ON SV.IDOdbery = O.ID")
        SQLtext.AppendLine("           WHERE ONe.IDProvozy = @Provoz AND O.Stornovano IS NULL")
        SQLtext.AppendLine("           GROUP BY ISNULL(SV.IDProdukty, O.IDProdukty)) AS  BU ON BU.IDProdukty=P.ID")
        SQLtext.AppendLine("WHERE (StS.IDProdukty IS NOT NULL OR NU.ID IS NOT NULL OR BU.IDProdukty IS NOT NULL)")
        If JeFiltr Then SQLtext.AppendLine("AND P.IDStromProduktu IN (SELECT * FROM @VybranyStromProduktu)")
        SQLtext.AppendLine("ORDER BY P.Nazev")

        Return RemoteDB.SQL(SQLtext.ToString)
    End Function

#End Region

#Region "Výdejky"

#Region "Produkty - Kategorie"
    ''' <summary>
    ''' Inserts a warehouse-catalog category mirroring one StromProduktu node, with
    ''' IDImportovaneKategorie linking it back. A node without a group gets the default import
    ''' category as parent. If the parent group has not been mirrored yet, K.ID is NULL and so is
    ''' the parent.
    ''' </summary>
    Friend Shared Sub UlozNovyStromProduktuDoSkladu(StromProduktu As clsStromProduktu)
        Dim SQLTEXT As New StringBuilder
        Dim SkladCatalog As String = clsPripojeni.SkladyCatalog
        SQLTEXT.AppendLine("DECLARE @IDStromProduktu INT = " & clsSQLDatabase.NotNull(StromProduktu.ID))
        SQLTEXT.AppendLine("DECLARE @IDUzivatele INT = " & Logged)
        SQLTEXT.AppendLine("DECLARE @IDVychozi INT = " & clsSQLDatabase.NotNull(clsParametr.Sklady.VychoziKategorieImport.Hodnota))
        SQLTEXT.AppendLine("")
        SQLTEXT.AppendLine("INSERT INTO " & SkladCatalog & ".dbo.Kategorie(Zkratka, Nazev, IDKategorieRodic, IDImportovaneKategorie, Poradi, Zmenil, Zmeneno)")
        SQLTEXT.AppendLine("SELECT SP.Zkratka, SP.Nazev, (CASE WHEN SP.IDStromProduktuSkupina IS NULL THEN @IDVychozi ELSE K.ID END), SP.ID, SP.Poradi, @IDUzivatele, GETDATE()")
        SQLTEXT.AppendLine("FROM StromProduktu SP")
        SQLTEXT.AppendLine("LEFT JOIN " & SkladCatalog & ".dbo.Kategorie K ON K.IDImportovaneKategorie = SP.IDStromProduktuSkupina")
        SQLTEXT.AppendLine("WHERE SP.ID = @IDStromProduktu")
        RemoteDB.SQL(SQLTEXT.ToString)

    End Sub

    ''' <summary>
    ''' Refreshes an already mirrored category, including its cancellation fields. If the node was
    ''' never imported, the inner join matches nothing and no row changes. Unlike the insert, an
    ''' unmirrored parent falls back to the default import category.
    ''' </summary>
    Friend Shared Sub AktualizujStromProduktuVeSklade(StromProduktu As clsStromProduktu)
        Dim SQLtext As New StringBuilder
        Dim SkladCatalog As String = clsPripojeni.SkladyCatalog
        SQLtext.AppendLine("DECLARE @IDStromProduktu INT = " & clsSQLDatabase.NotNull(StromProduktu.ID))
        SQLtext.AppendLine("DECLARE @IDVychozi INT = " & clsSQLDatabase.NotNull(clsParametr.Sklady.VychoziKategorieImport.Hodnota))
        SQLtext.AppendLine("DECLARE @IDUzivatele INT = " & Logged)
        SQLtext.AppendLine("")
        SQLtext.AppendLine("UPDATE K ")
        SQLtext.AppendLine("SET ")
        SQLtext.AppendLine("	Zkratka = SP.Zkratka,")
        SQLtext.AppendLine("	Nazev = SP.Nazev,")
        SQLtext.AppendLine("	IDKategorieRodic = (ISNULL(KAT.ID, @IDVychozi)),")
        SQLtext.AppendLine("	Poradi = SP.Poradi,")
        SQLtext.AppendLine("	Zmenil = @IDUzivatele,")
        SQLtext.AppendLine("	Zmeneno = GETDATE(),")
        SQLtext.AppendLine("	IDUzivateleZrusil = SP.IDUzivateleZrusil,")
        SQLtext.AppendLine("	Zruseno = SP.Zruseno")
        SQLtext.AppendLine("FROM " & SkladCatalog & ".dbo.Kategorie K")
        SQLtext.AppendLine("INNER JOIN StromProduktu SP ON SP.ID = K.IDImportovaneKategorie AND SP.ID = @IDStromProduktu")
        SQLtext.AppendLine("LEFT JOIN " & SkladCatalog & ".dbo.Kategorie KAT ON KAT.IDImportovaneKategorie = SP.IDStromProduktuSkupina ")
        SQLtext.AppendLine("")
        RemoteDB.SQL(SQLtext.ToString)
    End Sub
#End Region

#Region "Testovací karty"
    ''' <summary>
    ''' Picks one card at random (ORDER BY NEWID()) among cards with computed orders that belong to
    ''' a client. The card table lives in the catalog named by clsPripojeni.ActualSystemCatalog.
    ''' </summary>
    Public Shared Function DejRandomObjednavkuKarty() As Integer
        Dim result As DataTable
        result = RemoteDB.SQL("SELECT TOP 1  S.IDKarty FROM " &
        " SpocteneObjednavkyKaret AS S" &
        " INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Karty AS K ON K.ID= S.IDKarty" &
        " WHERE K.IDKlienti IS NOT NULL " &
        "  ORDER BY NEWID()")
        If result.Rows.Count > 0 Then
            Return result.Rows(0)(0)
        Else
            ' With no qualifying card, the fixed value 2 is returned instead.
            Return 2
        End If
    End Function
#End Region

#Region "Výdejky - odběry"
    ''' <summary>
    ''' Lists a closing's items summed per product and pickup date. Composite items are broken into
    ''' their components via SlozenePolozkyUzaverky. Otherwise the item's own product and quantity
    ''' are used.
    ''' </summary>
    Friend Shared Function DejPolozkyUzaverkyOdberu(IDUzaverkyOdberu As Integer) As DataTable
        Dim SQLTEXT As New StringBuilder
        SQLTEXT.AppendLine("DECLARE @IDUzaverkyOdberu AS INT =" & clsSQLDatabase.NotNull(IDUzaverkyOdberu))
        SQLTEXT.AppendLine("")
        SQLTEXT.AppendLine("SELECT P.ID, P.Nazev, PUO.DatumOdberu, SUM(ISNULL(SPUO.Mnozstvi, PUO.Mnozstvi)) AS Mnozstvi")
        SQLTEXT.AppendLine("FROM PolozkyUzaverkyOdberu PUO")
        SQLTEXT.AppendLine("LEFT JOIN SlozenePolozkyUzaverky SPUO ON SPUO.IDPolozkyUzaverkyOdberu = PUO.ID")
        SQLTEXT.AppendLine("INNER JOIN Produkty P ON P.ID = ISNULL(SPUO.IDProdukty, PUO.IDProdukty)")
        SQLTEXT.AppendLine("WHERE PUO.IDUzaverkyOdberu = @IDUzaverkyOdberu")
        SQLTEXT.AppendLine("GROUP BY P.ID, P.Nazev, PUO.DatumOdberu")
        SQLTEXT.AppendLine("ORDER BY PUO.DatumOdberu, P.Nazev")
        SQLTEXT.AppendLine("")
        Dim result As DataTable = RemoteDB.SQL(SQLTEXT.ToString)
        ' An empty result yields Nothing rather than an empty table, so callers must check for
        ' Nothing.
        If result.Rows.Count > 0 Then Return result
        Return Nothing
    End Function

    ''' <summary>
    ''' True when the provoz has any closing or any unclosed odber. Both sources are gathered into
    ''' one table variable, and only its row count matters.
    ''' </summary>
    Friend Shared Function MaProvozUzaverkyNeboLzeUzaverkuVytvorit(IDProvozy As Integer) As Boolean
        Dim SQLTEXT As New StringBuilder
        SQLTEXT.AppendLine("DECLARE @IDProvozy AS INT =" & clsSQLDatabase.NotNull(IDProvozy))
        SQLTEXT.AppendLine("DECLARE @Table AS TABLE (IDProvozy INT)")
        SQLTEXT.AppendLine("INSERT INTO @TABLE")
        SQLTEXT.AppendLine("   SELECT IDProvozy")
        SQLTEXT.AppendLine("   FROM UzaverkyOdberu")
        SQLTEXT.AppendLine("   WHERE IDProvozy = @IDProvozy")
        SQLTEXT.AppendLine("INSERT INTO @Table")
        SQLTEXT.AppendLine("   SELECT IDProvozy")
        SQLTEXT.AppendLine("   FROM OdberyNeuzavrene")
        SQLTEXT.AppendLine("   WHERE IDProvozy = @IDProvozy")
        SQLTEXT.AppendLine("SELECT *")
        SQLTEXT.AppendLine("FROM @Table")
        Dim result As DataTable = RemoteDB.SQL(SQLTEXT.ToString)
        If result.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' True only when the provoz has unclosed odbery, which is the material a new closing would
    ''' take in.
    ''' </summary>
    Friend Shared Function LzeVytvoritUzaverku(IDProvozy As Integer) As Boolean
        Dim SQLTEXT As New StringBuilder
        SQLTEXT.AppendLine("DECLARE @IDProvozy AS INT =" & clsSQLDatabase.NotNull(IDProvozy))
        SQLTEXT.AppendLine("DECLARE @Table AS TABLE (IDProvozy INT)")
        SQLTEXT.AppendLine("INSERT INTO @Table")
        SQLTEXT.AppendLine("   SELECT IDProvozy")
        SQLTEXT.AppendLine("   FROM OdberyNeuzavrene")
        SQLTEXT.AppendLine("   WHERE IDProvozy = @IDProvozy")
        SQLTEXT.AppendLine("SELECT *")
        SQLTEXT.AppendLine("FROM @Table")
        Dim result As DataTable = RemoteDB.SQL(SQLTEXT.ToString)
        If result.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region
#End Region

End Class
