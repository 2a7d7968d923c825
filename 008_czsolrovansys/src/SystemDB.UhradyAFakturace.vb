' Builds T-SQL batches as text and runs each through RemoteDB.SQL, either for its effect on the
' database or to read back a DataTable. Receivables are settled by UhradPohledavky, which spreads
' client account balances over outstanding debts one account type at a time and then appends the
' batch from ZavolejVlozPlatbyAPohledavky. SmazUhradu undoes one payment by refunding the account
' and rebuilding the PohledavkyNeuhrazene row. KFakturaciDotaz produces the text that both
' KFakturaci overloads execute. Other members read account history with a running balance, keep
' TerminalyAktivni rows, replace task assignments and delete favourites, mostly stamping edits
' with Logged.
Imports cz.solrovan.common

Partial Friend Class SystemDB
    Inherits DBBase

#Region "Uhrady"

    Private Shared Sub UhradPohledavky(IDUlohyLogy As Integer, Splatne As Boolean)
        Dim SQL As New Text.StringBuilder

        ' SELECT INTO from the empty table variable creates #Uhrady with exactly the columns of
        ' the dbo.DoUhrady type, so the final INSERT ... SELECT * lines up column for column.
        SQL.AppendLine("DECLARE @Uhrady as dbo.DoUhrady")
        SQL.AppendLine("SELECT * INTO #Uhrady FROM @Uhrady")
        SQL.AppendLine("DECLARE TypyKontCur CURSOR FOR ")
        SQL.AppendLine("SELECT ID, ProTypySluzeb")
        SQL.AppendLine("FROM TypyKont")
        ' IDs 10 and above keep their value while IDs below 10 are shifted by 100, so those low
        ' types are tried last. For example, types 0, 3, 10 and 12 are visited as 10, 12, 0, 3.
        SQL.AppendLine("ORDER BY CASE WHEN ID>=10 THEN ID ELSE ID+100 END")
        SQL.AppendLine("")
        SQL.AppendLine("DECLARE @IDTypyKont INT")
        SQL.AppendLine("DECLARE @ProTypySluzeb VARCHAR(100)")
        SQL.AppendLine("")
        SQL.AppendLine("OPEN TypyKontCur")
        SQL.AppendLine("")
        SQL.AppendLine("FETCH NEXT FROM TypyKontCur ")
        SQL.AppendLine("INTO @IDTypyKont, @ProTypySluzeb")
        SQL.AppendLine("")
        SQL.AppendLine("WHILE @@FETCH_STATUS = 0")
        SQL.AppendLine("BEGIN")
        SQL.AppendLine("   INSERT INTO #Uhrady (ID, Castka, IDTypyKont, Uhrazeno)")

        ' The amount is the smaller of the account balance and the debt still open after earlier
        ' cursor passes. With Dluh 500 and 200 already planned, an account holding 1000 pays 300,
        ' while one holding 100 pays 100.
        SQL.AppendLine("   SELECT PN.ID, CASE WHEN K.Konto>PN.Dluh-ISNULL(U.Uhrady,0) THEN PN.Dluh-ISNULL(U.Uhrady,0) ELSE K.Konto END, K.IDTypyKont, GetDate()")
        SQL.AppendLine("   FROM PohledavkyNeuhrazene PN")
        SQL.AppendLine("   INNER JOIN Pohledavky P ON P.ID=PN.ID")
        SQL.AppendLine("   INNER JOIN PopisyPohledavek PP ON PP.ID=P.IDPopisyPohledavek")
        ' Only accounts of the current cursor type with a positive balance are joined, so each
        ' pass can draw from at most one account type per client.
        SQL.AppendLine("   INNER JOIN Konta K ON K.IDKlienti = PN.IDKlienti AND K.Konto>0 AND K.IDTypyKont=@IDTypyKont")
        ' Sums what earlier passes already put into #Uhrady for the same receivable. Without it, a
        ' later account type would pay the whole debt again.
        SQL.AppendLine("   LEFT JOIN (SELECT ID, SUM(Castka) as Uhrady FROM #Uhrady GROUP BY ID) U ON U.ID=P.ID")
        ' Splatne picks due or not-yet-due debts. Rows whose CastkaHotove is negative and whose
        ' Dluh is nonzero pass this filter whatever their due state.
        SQL.AppendLine("   WHERE ((PN.JeSplatna=" & If(Splatne, "1", "0") & " AND PN.Dluh>0 ) OR (P.CastkaHotove<0 AND PN.Dluh<>0))")
        ' Account type 0 accepts every service type. Any other type only covers receivables whose
        ' PP.TypSluzby occurs as a substring of its ProTypySluzeb list, and a NULL list is
        ' compared as empty text.
        SQL.AppendLine("       AND (@IDTypyKont=0 OR ISNULL(@ProTypySluzeb,'') LIKE '%' + PP.TypSluzby + '%' )")
        ' Skips receivables already fully covered within this batch, so no zero or negative rows
        ' are planned.
        SQL.AppendLine("       AND PN.Dluh-ISNULL(U.Uhrady,0)>0")


        SQL.AppendLine("    FETCH NEXT FROM TypyKontCur ")
        SQL.AppendLine("    INTO @IDTypyKont, @ProTypySluzeb")
        SQL.AppendLine("END ")
        SQL.AppendLine("CLOSE TypyKontCur;")
        SQL.AppendLine("DEALLOCATE TypyKontCur;")


        ' Copies the plan into the table variable whose name is handed to
        ' ZavolejVlozPlatbyAPohledavky below.
        SQL.AppendLine("INSERT INTO @Uhrady")
        SQL.AppendLine("SELECT * FROM #Uhrady")


        SQL.AppendLine("UPDATE UlohyLogy")
        ' Appends a line to the task log: a CR character, the time in style 108 (hh:mm:ss), and
        ' the number of planned payments.
        SQL.AppendLine("SET Zprava=ISNULL(Zprava,'') + CHAR(13) + CONVERT(VARCHAR,getdate(),108) + ' Pokusím se provést úhradu ' + CAST((SELECT COUNT(*) FROM #Uhrady) as VARCHAR(20)) + ' pohledávek.',Zmeneno=GetDate(),Zmenil=" & Logged & "")
        SQL.AppendLine("WHERE ID=" & clsSQLDatabase.NotNull(IDUlohyLogy))

        SQL.AppendLine(ZavolejVlozPlatbyAPohledavky(New NazvyTabulek With {.Uhrady = "@Uhrady"}))

        RemoteDB.SQL(SQL.ToString)
    End Sub

    ''' <summary>
    ''' Uhradí (pokud možno) neuhrazené a nesplatné pohledávky
    ''' </summary>
    ''' <param name="IDUlohyLogy">ID úlohy logy</param>
    Friend Shared Sub UhradNesplatnePohledavky(IDUlohyLogy As Integer)
        UhradPohledavky(IDUlohyLogy, False)
    End Sub

    ''' <summary>
    ''' Uhradí (pokud možno) neuhrazené a splatné pohledávky
    ''' </summary>
    ''' <param name="IDUlohyLogy">ID úlohy logy</param>
    Friend Shared Sub UhradSplatnePohledavky(IDUlohyLogy As Integer)
        UhradPohledavky(IDUlohyLogy, True)
    End Sub

#End Region

    ''' <summary>
    ''' Appends to the collection's load command, so that command must already end inside a WHERE
    ''' clause. A receivable matches if the document is either its cash document or its invoice
    ''' document.
    ''' </summary>
    Friend Shared Function DejPohledavkyKDokladu(Doklad As clsDoklad) As DataTable
        Dim SQL As New Text.StringBuilder
        SQL.AppendLine(TableBasedCollection(Of clsPohledavka, Guid).LoadCommandForAllMembers & " AND ((IDDokladyHotove IS NOT NULL AND IDDokladyHotove=" & clsSQLDatabase.NotNull(Doklad.ID) & ") OR (IDDokladyFaktura IS NOT NULL AND IDDokladyFaktura=" & clsSQLDatabase.NotNull(Doklad.ID) & "))")
        Return RemoteDB.SQL(SQL.ToString, 0)
    End Function

    ''' <summary>
    ''' Reverses one payment and recomputes what the receivable still owes.
    ''' </summary>
    Friend Shared Sub SmazUhradu(Uhrada As clsUhrada)
        Dim SQL As New Text.StringBuilder
        SQL.AppendLine("DECLARE @IDUhrady AS INT=" & clsSQLDatabase.NotNull(Uhrada.ID))
        SQL.AppendLine("DECLARE @IDKlienti as INT")
        SQL.AppendLine("DECLARE @IDPohledavky AS UNIQUEIDENTIFIER")

        ' The client and receivable are read before the DELETE, because the join through Uhrady
        ' finds nothing afterwards.
        SQL.AppendLine("SELECT @IDKlienti=P.IDKlienti, @IDPohledavky=P.ID")
        SQL.AppendLine("FROM Pohledavky P ")
        SQL.AppendLine("INNER JOIN Uhrady U ON U.IDPohledavky=P.ID")
        SQL.AppendLine("WHERE U.ID=@IDUhrady ")

        'smazání úhrady
        SQL.AppendLine("CREATE TABLE #Uhrady (ID INT, IDTypyKont TINYINT, Castka MONEY)")
        SQL.AppendLine("DELETE FROM Uhrady")
        ' OUTPUT keeps the deleted amount and account type, so the refund below uses the values
        ' that were actually removed.
        SQL.AppendLine("OUTPUT deleted.ID, deleted.IDTypyKont, deleted.Castka INTO #Uhrady (ID, IDTypyKont, Castka)")
        SQL.AppendLine("WHERE ID=@IDUhrady")

        'vrácení na kontě
        SQL.AppendLine("UPDATE Konta")
        SQL.AppendLine("SET Konto=Konto+ISNULL(Uhrada,0), Zmeneno=GetDate()")
        SQL.AppendLine("FROM Konta K")

        ' Groups the deleted amounts per account type and adds the fixed client ID so they can
        ' join to Konta. A deleted 150 on type 2 raises that client's type 2 balance by 150.
        SQL.AppendLine("INNER JOIN (SELECT IDTypyKont, @IDKlienti as IDKlienti, SUM(Castka) as Uhrada FROM #Uhrady U GROUP BY IDTypyKont ) U ON U.IDKlienti=K.IDKlienti AND U.IDTypyKont=K.IDTypyKont")

        ' The row is deleted and inserted again instead of updated, which also restores it if it
        ' had been removed. output inserted.* returns the new row to the caller.
        SQL.AppendLine("DELETE FROM PohledavkyNeuhrazene WHERE ID=@IDPohledavky")
        SQL.AppendLine("INSERT INTO PohledavkyNeuhrazene (ID, IDKlienti, Dluh, Uhrazeno, Splatnost, Zmenil, Zmeneno)")
        SQL.AppendLine("output inserted.*")
        ' Debt equals CastkaHotove minus the payments that remain. With 1000 and remaining
        ' payments of 400, Dluh is 600 and Uhrazeno is 400.
        SQL.AppendLine("SELECT P.ID, P.IDKlienti, P.CastkaHotove-ISNULL(U.Uhrazeno,0), ISNULL(U.Uhrazeno,0), P.Splatnost, -1, GetDate()")
        SQL.AppendLine("FROM Pohledavky P")
        ' The CROSS JOIN against a bare aggregate always yields exactly one row. With no payments
        ' left, SUM is NULL, which ISNULL turns into 0.
        SQL.AppendLine("CROSS JOIN (SELECT SUM(Castka) as Uhrazeno FROM Uhrady WHERE IDPohledavky=@IDPohledavky) U" & vbTab & " ")
        SQL.AppendLine("WHERE P.ID=@IDPohledavky")

        SQL.AppendLine("UPDATE Pohledavky")
        ' A fully paid receivable gets the date of its latest remaining payment. Any other
        ' receivable has Uhrazeno cleared to NULL.
        SQL.AppendLine("SET Uhrazeno=CASE WHEN EXISTS(SELECT * FROM PohledavkyNeuhrazene WHERE ID=@IDPohledavky AND Dluh=0) THEN (SELECT MAX(Datum) FROM Uhrady WHERE IDPohledavky=@IDPohledavky) ELSE NULL END, Zmeneno=GetDate()")
        SQL.AppendLine("WHERE ID=@IDPohledavky")

        RemoteDB.SQL(SQL.ToString)
    End Sub

    ''' <summary>
    ''' Single-day variant that passes DatumDo as both bounds of the DUZP range.
    ''' </summary>
    Friend Shared Function KFakturaci(DatumDo As DateTime, Optional Hotelove As Boolean? = Nothing) As DataTable
        Return RemoteDB.SQL(KFakturaciDotaz(DatumDo, DatumDo, Hotelove))
    End Function

    Friend Shared Function KFakturaci(DatumOd As DateTime, DatumDo As DateTime, Optional Hotelove As Boolean? = Nothing) As DataTable
        Return RemoteDB.SQL(KFakturaciDotaz(DatumOd, DatumDo, Hotelove))
    End Function

    ''' <summary>
    ''' Returns SQL text without running it. The first statement aggregates un-invoiced receivables
    ''' per order into #TEMP, and the second adds open advice amounts.
    ''' </summary>
    Friend Shared Function KFakturaciDotaz(DatumOd As DateTime, DatumDo As DateTime, Optional Hotelove As Boolean? = Nothing) As String
        Dim SQL As New System.Text.StringBuilder
        Dim HotelCatalog As String = clsPripojeni.HotelCatalog
        Dim StravovaniCatalog As String = clsPripojeni.StravovaniCatalog

        ' The orderer is shown as the company name when there is one, otherwise the client's full
        ' name, and an empty string when neither exists.
        SQL.AppendLine("SELECT P.IDObjednavky AS ID, " &
                                           "ISNULL(ISNULL(MAX(F.Nazev), MAX(K.Jmeno + ' ' + K.Prijmeni)) , '') AS Objednatel, " &
                                           "ISNULL(MAX(F.ZkratkaFakulty),'') AS ZkratkaFakulty, " &
                                           "ISNULL(SUM(P.CastkaFaktura),0) AS CastkaFaktura," &
                                           "MIN(P.DUZP) AS DUZP," &
                                           "MIN(P.Splatnost) AS Splatnost," &
                                           "MAX(P.Zmeneno) Zmeneno,")
        SQL.AppendLine("MAX(UZ.Jmeno + ' ' + UZ.Prijmeni) as Zadal")

        SQL.AppendLine("INTO #TEMP")

        SQL.AppendLine("FROM Pohledavky P")
        SQL.AppendLine("INNER JOIN Objednavky O ON P.IDObjednavky=O.ID ")
        ' Without the FakturovatVsechnyBloky permission, only receivables of operations returned
        ' by dbo.ProvozyProCteni for the logged user are kept.
        If Not clsOpravneni.Jadro.FakturovatVsechnyBloky Then
            SQL.AppendLine("INNER JOIN dbo.ProvozyProCteni(" & Logged & ") PPC ON PPC.IDProvoz = P.IDProvozy")
        End If

        SQL.AppendLine("LEFT JOIN Firmy F ON F.ID=O.IDFirmy")
        SQL.AppendLine("LEFT JOIN Klienti K ON K.ID=O.IDKlienti")
        SQL.AppendLine("LEFT JOIN Uzivatele UZ ON UZ.ID = O.IDUzivateleZadal")


        ' Only orders paid by invoice, with receivables not yet on an invoice document and a DUZP
        ' inside the inclusive range, are included.
        SQL.AppendLine("WHERE O.PlatbaFakturou=1 AND P.IDDokladyFaktura IS NULL AND P.DUZP BETWEEN " & clsSQLDatabase.NotNull(DatumOd) & " AND " & clsSQLDatabase.NotNull(DatumDo))
        ' Nothing adds no filter, and True limits the result to orders present in the hotel
        ' catalog. False limits it to the catalog table StravovaniCatalog names, but adds no
        ' filter at all when that value is empty.
        If Hotelove IsNot Nothing Then
            If Hotelove Then
                SQL.AppendLine("AND O.ID IN (SELECT IDObjednavky FROM " & HotelCatalog & ".dbo.ObjednavkyHotel )")
            Else
                If StravovaniCatalog <> "" Then
                    SQL.AppendLine("AND O.ID IN (SELECT IDObjednavky FROM " & StravovaniCatalog & ".dbo.ObjednavkyStravovani)")
                End If
            End If
        End If
        SQL.AppendLine("GROUP BY P.IDObjednavky")
        ' Drops orders whose invoiced total is zero or negative.
        SQL.AppendLine("HAVING ISNULL(SUM(P.CastkaFaktura),0)>0")
        SQL.AppendLine("ORDER BY DUZP DESC")
        SQL.AppendLine("")
        SQL.AppendLine("")

        ' The LEFT JOIN keeps orders without advices and reports 0 for them. Only advices with no
        ' IDDokladyKonecny are summed.
        SQL.AppendLine("SELECT T.* , ISNULL(SUM(A.Castka),0) Aviza")
        SQL.AppendLine("FROM #TEMP T")
        SQL.AppendLine("LEFT JOIN Aviza A ON A.IDObjednavky = T.ID AND A.IDDokladyKonecny IS NULL")
        ' Groups by every #TEMP column. Each #TEMP row already has a distinct ID, so this only
        ' collapses the advice rows.
        SQL.AppendLine("GROUP BY T.ID, T.Objednatel, T.ZkratkaFakulty, T.CastkaFaktura, T.DUZP, T.Splatnost, T.Zmeneno, T.Zadal")
        SQL.AppendLine("ORDER BY DUZP DESC")

        Return SQL.ToString
    End Function

    ''' <summary>
    ''' Applies the same invoicing criteria to one order, but sums only rows with a positive
    ''' CastkaFaktura. The DATE variables drop any time part from the bounds.
    ''' </summary>
    Friend Shared Function KFakturaciProObjednavku(Objednavka As clsObjednavka, DatumOd As DateTime, DatumDo As DateTime) As Decimal
        Dim SQL As New System.Text.StringBuilder
        Dim Castka As Decimal = 0
        SQL.AppendLine("DECLARE @IDObjednavky AS INT = " & clsSQLDatabase.NotNull(Objednavka.ID))
        SQL.AppendLine("DECLARE @DUZPZacatek AS DATE = " & clsSQLDatabase.NotNull(DatumOd))
        SQL.AppendLine("DECLARE @DUZPKonec AS DATE = " & clsSQLDatabase.NotNull(DatumDo))
        SQL.AppendLine("")
        SQL.AppendLine("SELECT SUM(P.CastkaFaktura) AS Castka")
        SQL.AppendLine("FROM Pohledavky P")
        SQL.AppendLine("WHERE P.IDObjednavky=@IDObjednavky AND P.IDDokladyFaktura IS NULL AND P.CastkaFaktura>0 AND P.DUZP BETWEEN @DUZPZacatek AND @DUZPKonec")

        Dim DT As DataTable = RemoteDB.SQL(SQL.ToString)


        ' SUM over no matching rows returns NULL, so the method returns 0 in that case.
        If DT IsNot Nothing AndAlso DT.Rows.Count > 0 AndAlso Not IsDBNull(DT.Rows(0)("Castka")) Then
            Castka = CDec(DT.Rows(0)("Castka"))
        End If

        Return Castka
    End Function


#Region "spravovacka kont vice rocnich"


    ''' <summary>
    ''' Vrati podkonto
    ''' </summary>
    ''' <param name="IDKlienti">ID objektu kontaktni osoba nebo firma akceptujici</param>
    ''' <param name="IDTypyKont">podle TypyKont.ID</param>
    Friend Shared Function DejIDKonta(IDKlienti As Integer, IDTypyKont As Short) As Integer
        Dim SQL As New Text.StringBuilder

        SQL.AppendLine("DECLARE @Ret as INT")
        ' Passes the client, the account type and the logged-in user to dbo.DejKonto, and returns
        ' that procedure's return value.
        SQL.AppendLine("EXEC @Ret= dbo.DejKonto " & clsSQLDatabase.NotNull(IDKlienti) & "," & clsSQLDatabase.NotNull(IDTypyKont) & "," & clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID))
        SQL.AppendLine("SELECT @Ret")

        Dim DT As DataTable = RemoteDB.SQL(SQL.ToString)

        Return CInt(DT.Rows(0)(0))
    End Function

    ''' <summary>
    ''' Vrati prehled obratu
    ''' </summary>
    Friend Shared Function DejHistoriiPodkonta(IDKonta As Integer, DatumOd As Date) As DataTable
        Dim SQL As New Text.StringBuilder

        SQL.AppendLine("DECLARE @IDKlienti as INT")
        SQL.AppendLine("DECLARE @IDTypyKont as SMALLINT")
        SQL.AppendLine("DECLARE @DatumOd as DATE")
        SQL.AppendLine("DECLARE @Konto as MONEY ")
        ' Reads the account's client, type and current balance. The balance is the starting point
        ' for walking the history backwards.
        SQL.AppendLine("SELECT @IDKlienti=IDKlienti, @IDTypyKont=IDTypyKont, @DatumOd=" & clsSQLDatabase.NotNull(DatumOd) & ", @Konto=Konto")
        SQL.AppendLine("FROM Konta WHERE ID=" & clsSQLDatabase.NotNull(IDKonta))


        SQL.AppendLine("SELECT *")
        SQL.AppendLine("INTO #Vypis")
        SQL.AppendLine("FROM (")
        ' Payments are listed only when the account is type 0. DruhPohybu is 0 for a non-negative
        ' amount and 1 for a negative one.
        SQL.AppendLine("SELECT P.Uhrazeno as Datum, P.Vlozeno as Zmeneno,PP.Popis, Castka as Nabijeni, CAST(NULL as MONEY) as Uhrady, CAST(NULL as MONEY) as Zustatek, CAST('IDPlatby=' + CAST(P.ID as VARCHAR(100)) as VARCHAR(100)) as URL,")
        SQL.AppendLine("   CAST((CASE WHEN Castka>=0 THEN 0 ELSE 1 END) as TINYINT) as DruhPohybu")
        SQL.AppendLine("FROM Platby P")
        SQL.AppendLine("LEFT JOIN PopisyPohledavek PP ON PP.ID=P.IDPopisyPohledavek ")
        SQL.AppendLine("WHERE P.IDKlienti=@IDKlienti AND @IDTypyKont=0")
        SQL.AppendLine("AND P.Uhrazeno>=@DatumOd")

        SQL.AppendLine("UNION ALL")
        ' Transfers out of this account type go in the Uhrady column, and transfers into it (next
        ' part) go in Nabijeni. Both use DruhPohybu 3.
        SQL.AppendLine("SELECT PKP.Zmeneno, PKP.Zmeneno, 'Převod na ' + TK.Nazev, NULL, PKP.Castka, NULL, 'IDPodKontaPrevody=' + CAST(PKP.ID  as VARCHAR),")
        SQL.AppendLine("   3 as DruhPohybu")
        SQL.AppendLine("FROM PodKontaPrevody PKP")
        SQL.AppendLine("LEFT JOIN TypyKont TK ON TK.ID=PKP.IDTypyKontCil ")
        SQL.AppendLine("WHERE PKP.IDTypyKontZdroj = @IDTypyKont AND PKP.IDKlienti = @IDKlienti ")
        SQL.AppendLine("AND PKP.Zmeneno>=@DatumOd")


        SQL.AppendLine("UNION ALL")
        SQL.AppendLine("SELECT PKP.Zmeneno, PKP.Zmeneno, 'Převod z ' + TK.Nazev, PKP.Castka, NULL, NULL, 'IDPodKontaPrevody=' + CAST(PKP.ID  as VARCHAR),")
        SQL.AppendLine("   3 as DruhPohybu")
        SQL.AppendLine("FROM PodKontaPrevody PKP")
        SQL.AppendLine("LEFT JOIN TypyKont TK ON TK.ID=PKP.IDTypyKontZdroj ")
        SQL.AppendLine("WHERE PKP.IDTypyKontCil = @IDTypyKont AND PKP.IDKlienti = @IDKlienti ")
        SQL.AppendLine("AND PKP.Zmeneno>=@DatumOd")

        SQL.AppendLine("UNION ALL")
        ' A payment whose sign differs from the receivable's CastkaHotove gets the STORNO prefix,
        ' and one with a different size gets the partial suffix. For example, -200 against 500
        ' produces both.
        SQL.AppendLine("SELECT U.Datum, U.Zmeneno, CASE WHEN SIGN(U.Castka)<>SIGN(P.CastkaHotove) THEN 'STORNO ' ELSE '' END +  PP.Popis + CASE WHEN ABS(U.Castka)<>ABS(P.CastkaHotove) THEN ' (částečně)' ELSE '' END,")
        SQL.AppendLine(vbTab & " NULL, U.Castka, NULL,'IDUhrady=' + CAST(U.ID  as VARCHAR),")
        SQL.AppendLine("   2 as DruhPohybu")
        SQL.AppendLine("FROM Uhrady U")
        SQL.AppendLine("INNER JOIN Pohledavky P ON P.IDKlienti=@IDKlienti AND P.ID=U.IDPohledavky ")
        SQL.AppendLine("LEFT JOIN PopisyPohledavek PP ON PP.ID=P.IDPopisyPohledavek ")

        SQL.AppendLine("WHERE U.IDTypyKont=@IDTypyKont")
        SQL.AppendLine("AND U.Datum>=@DatumOd ) T")
        SQL.AppendLine("ORDER BY  Zmeneno DESC, Datum DESC, ISNULL(Nabijeni,0)-ISNULL(Uhrady,0) ")
        SQL.AppendLine("")
        ' The clustered index orders #Vypis newest first. The following UPDATE assigns @Konto row
        ' by row on the assumption that rows are visited in that order.
        SQL.AppendLine("CREATE CLUSTERED INDEX Zm ON #Vypis (Zmeneno DESC)")
        SQL.AppendLine("UPDATE #Vypis")
        ' Starting from the current balance, @Konto steps back through history by subtracting each
        ' charge and adding back each payment. From 1000, a row charging 200 leaves 800, and a
        ' following row paying 50 gives 850.
        SQL.AppendLine("SET Zustatek=ISNULL(@Konto,0)+ISNULL(Nabijeni,0)-ISNULL(Uhrady,0),")
        SQL.AppendLine(vbTab & "@Konto=ISNULL(@Konto,0)-ISNULL(Nabijeni,0)+ISNULL(Uhrady,0)")
        SQL.AppendLine("")
        SQL.AppendLine("")

        SQL.AppendLine("SELECT *")
        SQL.AppendLine("FROM #Vypis")
        SQL.AppendLine("UNION ALL")
        ' Appends a CELKEM totals row with DruhPohybu 6, summing charges and payments over all
        ' listed movements.
        SQL.AppendLine("SELECT NULL, NULL, 'CELKEM', SUM(Nabijeni), SUM(Uhrady), NULL, NULL,6")
        SQL.AppendLine("FROM #Vypis")


        Return RemoteDB.SQL(SQL.ToString)
    End Function

#End Region
#Region "TerminalProvozuSluzeb"


    ''' <summary>
    ''' Vrací aktivní terminál a pokud neexistuje, založí nový
    ''' </summary>
    Friend Shared Function DejIDTerminalAktivni(IDTerminaly As Integer) As Integer
        Dim SQL As New Text.StringBuilder()
        SQL.AppendLine("DECLARE @IDTerminaly AS INT")
        SQL.AppendLine("SET @IDTerminaly=" & clsSQLDatabase.NotNull(IDTerminaly))
        ' Creates the row on first use with Zmenil 0, so the SELECT below always finds an ID.
        SQL.AppendLine("IF NOT EXISTS(SELECT * FROM TerminalyAktivni WHERE IDTerminaly=@IDTerminaly)")
        SQL.AppendLine("BEGIN")
        SQL.AppendLine("   INSERT INTO TerminalyAktivni (IDTerminaly, Zmenil) VALUES (@IDTerminaly, 0)")
        SQL.AppendLine("END")
        SQL.AppendLine("SELECT ID FROM TerminalyAktivni WHERE IDTerminaly=@IDTerminaly")

        Dim DT As DataTable = RemoteDB.SQL(SQL.ToString)

        Return CInt(DT.Rows(0)(0))
    End Function

    Friend Shared Sub NastavAktivniTerminal(IDTerminaly As Integer, Prihlasen As Boolean, IDUzivatele As Integer?)
        ' Passes Nothing for Aktualni, so the update leaves Aktualizovan, LastChecked and
        ' SoucasnaVerze untouched.
        NastavAktivniTerminal(IDTerminaly, Prihlasen, IDUzivatele, Nothing, Nothing)
    End Sub


    ''' <summary>
    ''' Nastaví aktivního terminálu přihlášeného uživatele
    ''' </summary>
    ''' <param name="IDTerminaly">ID terminálu</param>
    ''' <param name="Prihlasen">Je terminál přihlášen?</param>
    ''' <param name="IDUzivatele">Jeli přihlášen, tak kterým uživatelem?</param>
    Friend Shared Sub NastavAktivniTerminal(IDTerminaly As Integer, Prihlasen As Boolean, IDUzivatele As Integer?, Aktualni As Boolean?, SoucasnaVerze As Date)
        Dim SQL As New Text.StringBuilder()
        SQL.AppendLine("DECLARE @IDTerminaly AS INT")
        SQL.AppendLine("SET @IDTerminaly=" & clsSQLDatabase.NotNull(IDTerminaly))
        ' Ensures the row exists, so the UPDATE below always has a target.
        SQL.AppendLine("IF NOT EXISTS(SELECT * FROM TerminalyAktivni WHERE IDTerminaly=@IDTerminaly)")
        SQL.AppendLine("BEGIN")
        SQL.AppendLine("   INSERT INTO TerminalyAktivni (IDTerminaly, Zmenil) VALUES (@IDTerminaly, 0)")
        SQL.AppendLine("END")
        SQL.AppendLine("UPDATE TerminalyAktivni")
        SQL.AppendLine("SET Prihlasen=" & clsSQLDatabase.NotNull(Prihlasen) & ", IDUzivatelePrihlasen=" & clsSQLDatabase.AllowNull(IDUzivatele))
        ' When Aktualni is Nothing, the version columns keep their values. False records the flag
        ' and check time only, and True also stores SoucasnaVerze.
        If Aktualni IsNot Nothing Then
            SQL.AppendLine("   , Aktualizovan=" & clsSQLDatabase.NotNull(Aktualni) & ", LastChecked=GETDATE()")
            If Aktualni Then
                SQL.AppendLine("   , SoucasnaVerze= " & clsSQLDatabase.NotNull(SoucasnaVerze))
            End If
        End If
        SQL.AppendLine("   , Zmenil=" & clsSQLDatabase.NotNull(Logged) & ", Zmeneno=GETDATE()")
        SQL.AppendLine("WHERE IDTerminaly=@IDTerminaly")
        RemoteDB.SQL(SQL.ToString)
    End Sub
#End Region

    Friend Shared Sub UlozPrirazeniUkolu(IDUkoly As Integer, IDsUzivatele As Short())
        Try
            Dim SQL As New Text.StringBuilder

            ' Assignments are replaced wholesale: every existing row for the task is deleted
            ' first. An empty array therefore leaves the task unassigned and only touches its
            ' timestamp.
            SQL.AppendLine("DELETE FROM UkolyPrirazeni WHERE IDUkoly=" & clsSQLDatabase.NotNull(IDUkoly))

            If IDsUzivatele.Length > 0 Then
                SQL.AppendLine("INSERT INTO UkolyPrirazeni (IDUkoly, IDUzivatele)")
                SQL.Append("VALUES ")
                Dim Oddelovac As String = ""
                For Each ID As Short In IDsUzivatele
                    ' Builds one multi-row VALUES list, using the separator to place commas
                    ' between tuples only.
                    SQL.Append(Oddelovac & "(" & clsSQLDatabase.NotNull(IDUkoly) & "," & clsSQLDatabase.NotNull(ID) & ")")
                    Oddelovac = ","
                Next
            End If

            SQL.AppendLine("")
            SQL.AppendLine("UPDATE Ukoly SET Zmeneno=GETDATE(), Zmenil= " & clsSQLDatabase.NotNull(Logged) & " WHERE ID= " & clsSQLDatabase.NotNull(IDUkoly))

            RemoteDB.SQL(SQL.ToString)
        Catch ex As Exception
            ' The error is logged and then rethrown with Throw, so callers still see the original
            ' exception.
            clsLogError.LogError(ex)
            Throw
        End Try

    End Sub

    Friend Shared Sub SmazOblibne(Oblibene As clsOblibene)
        RemoteDB.SQL("DELETE FROM Oblibene WHERE ID=" & clsSQLDatabase.NotNull(Oblibene.ID))
    End Sub

    Friend Shared Sub SmazOblibenePodleURL(URL As clsISKAMURL)
        ' Deletes only favourites that the logged user last changed and whose stored window URL
        ' equals the text of the URL.
        RemoteDB.SQL("DELETE FROM Oblibene WHERE Zmenil=" & clsSQLDatabase.NotNull(Logged) & " AND URLOkna=" & clsSQLDatabase.NotNull(URL.ToString))
    End Sub

End Class
