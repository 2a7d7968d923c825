' Maintains client and card data in SQL Server by building whole T-SQL batches in a StringBuilder
' and sending each one in a single RemoteDB.SQL call. The client-cleanup and client-merge methods
' loop over every non-special catalog from colPripojeni.Catalogs and emit a USE block for each.
' Inside each block a cursor over INFORMATION_SCHEMA finds base-table columns whose names start
' with IDKlienti. Temporary tables such as #Kandidati and #NoveStavy belong to the batch's
' session, so they stay visible across those USE switches. The card import writes a running report
' into one UlohyLogy row after each step.
Imports System.Text
Imports cz.solrovan.common
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Partial Friend Class SystemDB
    Inherits DBBase

    ''' <summary> Inventarizuje databáze klientů a vyřadí z ní ty, kteří již zřejmě nejsou použiváni. </summary>
    Friend Shared Function OdstranNepouziteKlienty() As Integer
        ' The batch cancels clients that nothing references any more. It works on a candidate
        ' list: every catalog removes from it the clients it still uses, and only the ones left
        ' are cancelled.
        Dim sb As New StringBuilder
        sb.AppendLine("USE GarmeNixSystem4")
        sb.AppendLine("BEGIN TRAN")
        sb.AppendLine("")
        ' This guard aborts the whole run unless KlientiZImportuUpr was created within the last
        ' day, so a stale import table can never decide which clients survive.
        sb.AppendLine("IF NOT EXISTS(SELECT create_date")
        sb.AppendLine("	FROM sys.tables")
        sb.AppendLine("	WHERE name='KlientiZImportuUpr' AND create_date>dateadd(d,-1,getdate()))")
        sb.AppendLine("BEGIN")
        sb.AppendLine("	ROLLBACK TRAN")
        sb.AppendLine("	RETURN")
        sb.AppendLine("END")
        sb.AppendLine("")
        ' The second guard needs at least 1000 rows with a non-null ID. An empty or partial import
        ' would otherwise turn almost every client into a candidate, because the LEFT JOIN below
        ' keeps clients that are missing from the import.
        sb.AppendLine("IF ((SELECT COUNT(*) FROM KlientiZImportuUpr WHERE ID IS NOT NULL)<1000)")
        sb.AppendLine("BEGIN")
        sb.AppendLine("    -- příliš málo dat")
        sb.AppendLine("	ROLLBACK TRAN")
        sb.AppendLine("	RETURN ")
        sb.AppendLine("END")
        sb.AppendLine("")
        sb.AppendLine("DECLARE @Tabulka VARCHAR(100)")
        sb.AppendLine("DECLARE @Sloupec VARCHAR(100)")
        sb.AppendLine("DECLARE @Dotaz VARCHAR(MAX)")
        sb.AppendLine("")
        sb.AppendLine("SELECT K.ID")
        sb.AppendLine("INTO #Kandidati")
        sb.AppendLine("FROM Klienti K")
        sb.AppendLine("LEFT JOIN KlientiZImportuUpr KI ON KI.ID=K.ID")
        ' Candidates are clients that are absent from the import and not already cancelled. A
        ' client qualifies either when it was last changed more than 100 days ago, or when it was
        ' changed more than one day ago by Zmenil=-6 and still has no Heslo. For example, a record
        ' changed 2 days ago by -6 with a NULL Heslo qualifies, while the same record with a Heslo
        ' set needs the 100 days.
        sb.AppendLine("WHERE ((K.Zmeneno<dateadd(d,-100,getdate())) OR (K.Zmeneno<dateadd(d,-1,getdate()) AND K.Zmenil=-6 AND K.Heslo IS NULL))")
        sb.AppendLine("AND KI.ID IS NULL AND K.Zruseno IS NULL")
        ' Any web-log event keeps the client, except REGISTRACE and LOGIN rows whose Data starts
        ' with NEW PASSWORD. A client who only registered or only set a password is therefore
        ' still removable.
        sb.AppendLine("DELETE FROM #Kandidati WHERE ID IN (SELECT DISTINCT IDKlienti FROM LogWebu WHERE IDKlienti IS NOT NULL AND Udalost<>'REGISTRACE' AND NOT (Udalost='LOGIN' AND (Data LIKE 'NEW PASSWORD%')))")
        For Each p As clsPripojeni In colPripojeni.Catalogs(clsJadroISKAM.GetJadro().TestMode)
            If p.IsSpecial Then Continue For
            ' The cursor is always named Sloupce, so it has to be closed and deallocated at the
            ' end of each catalog block. Otherwise the DECLARE in the next catalog would collide
            ' with the existing cursor.
            sb.AppendLine("USE [" & p.ValueDecoded & "]")
            sb.AppendLine("")
            sb.AppendLine("DECLARE Sloupce CURSOR  FOR")
            sb.AppendLine("SELECT C.TABLE_NAME, C.COLUMN_NAME")
            sb.AppendLine("FROM INFORMATION_SCHEMA.COLUMNS C")
            sb.AppendLine("INNER JOIN INFORMATION_SCHEMA.TABLES T ON T.TABLE_NAME = C.TABLE_NAME")
            sb.AppendLine("WHERE COLUMN_NAME LIKE 'IDKlienti%' AND TABLE_TYPE='BASE TABLE' ")
            sb.AppendLine("AND T.TABLE_NAME NOT IN ('Konta','Klienti','OmezeniOdberu','Karty','LogWebu') -- konta mě nezajímají, pokud nemají pohyby, klienty oddělávám kvůli smazaným klientům, omezení odběrů a karty taky nejsou zajímavé")
            sb.AppendLine("       -- LogWebu jsem si vyřešil zvláštním dotazem výše")
            sb.AppendLine("")
            sb.AppendLine("OPEN Sloupce")
            sb.AppendLine("")
            sb.AppendLine("FETCH NEXT FROM Sloupce")
            sb.AppendLine("INTO @Tabulka, @Sloupec")
            sb.AppendLine("")
            sb.AppendLine("WHILE @@FETCH_STATUS = 0")
            sb.AppendLine("BEGIN")
            ' For each column found, the dynamic DELETE drops every candidate whose ID appears in
            ' that column. Example: @Tabulka='X' and @Sloupec='IDKlienti' give DELETE FROM
            ' #Kandidati WHERE ID IN (SELECT DISTINCT IDKlienti FROM X WHERE IDKlienti IS NOT
            ' NULL).
            sb.AppendLine("	SET @Dotaz='DELETE FROM #Kandidati WHERE ID IN (SELECT DISTINCT ' + @Sloupec+ ' FROM ' + @Tabulka + ' WHERE ' + @Sloupec + ' IS NOT NULL)'")
            sb.AppendLine("	EXEC(@Dotaz)")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("	FETCH NEXT FROM Sloupce")
            sb.AppendLine("	INTO @Tabulka, @Sloupec")
            sb.AppendLine("")
            sb.AppendLine("END")
            sb.AppendLine("")
            sb.AppendLine("CLOSE Sloupce")
            sb.AppendLine("DEALLOCATE Sloupce")
            sb.AppendLine("")
        Next
        ' The batch switches back to the system catalog before touching Klienti, Karty and Konta,
        ' because the unqualified names below resolve in the current database.
        sb.AppendLine("USE [" & clsPripojeni.ActualSystemCatalog & "]")
        sb.AppendLine("DELETE FROM #Kandidati")
        sb.AppendLine("WHERE ID IN (SELECT DISTINCT IDKlienti FROM Konta WHERE Konto<>0)") ' konta chci nechat a nezrušovat klienty, kteří ještě mají nějaký stav
        sb.AppendLine("UPDATE K")
        sb.AppendLine("SET Zruseno=GetDate(), Zrusil=" & Logged & ", Zmeneno=GetDate(), Zmenil=" & Logged)
        sb.AppendLine("FROM Klienti K")
        sb.AppendLine("INNER JOIN #Kandidati KA ON KA.ID=K.ID")
        ' This SELECT is the only statement in the batch that returns a result set, so its value,
        ' the number of clients just cancelled, is what the method returns.
        sb.AppendLine("SELECT @@ROWCOUNT")
        sb.AppendLine("UPDATE K")
        ' Cards of cancelled clients are cancelled too, but only cards that are still active, so
        ' an existing cancellation date is kept.
        sb.AppendLine("SET Zruseno=GetDate(), IDUzivateleZrusil=" & Logged & ", Zmeneno=GetDate(), Zmenil=" & Logged)
        sb.AppendLine("FROM Karty K")
        sb.AppendLine("INNER JOIN #Kandidati KA ON KA.ID=K.IDKlienti")
        sb.AppendLine("WHERE K.Zruseno IS NULL")
        ' Konto in the subquery has no column in #Kandidati to bind to, so it refers to the Konta
        ' row being deleted. Only the zero-balance accounts of the cancelled clients are removed.
        sb.AppendLine("DELETE FROM Konta")
        sb.AppendLine("WHERE IDKlienti IN (SELECT ID FROM #Kandidati WHERE Konto=0)")
        sb.AppendLine("COMMIT TRAN")
        ' XActAbort is requested so the batch runs under XACT_ABORT. Either all cancellations are
        ' committed or none are.
        Dim t As DataTable = RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams With {.XActAbort = True})
        ' When a guard has rolled back and returned early, no count row is produced and the method
        ' returns 0.
        If t.Rows.Count > 0 Then Return t.Rows(0).Item(0)
        Return 0
    End Function

    ''' <summary> Sjednotí v databázi automatickou opravu dat, která začala používat nového klienta IDKym místo IDKoho, tj. nahradí klienta klientem. (Musí být na uživateli, aby to smysluplně řešil.) </summary>
    Friend Shared Sub NahradKlientaKlientem(ByVal IDKoho As Integer, ByVal IDKym As Integer)
        ' The batch moves every reference from client IDKoho to client IDKym in all non-special
        ' catalogs, with special handling for some tables. All of it runs inside one transaction.
        Dim sb As New StringBuilder
        ' XACT_ABORT makes any runtime error roll back the whole transaction, so catalogs are
        ' never left partly rewritten to the new client.
        sb.AppendLine("SET XACT_ABORT ON")
        sb.AppendLine("BEGIN TRAN")
        sb.AppendLine("")
        sb.AppendLine("DECLARE @IDKoho INT = " & clsSQLDatabase.NotNull(IDKoho))
        sb.AppendLine("DECLARE @IDKym INT = " & clsSQLDatabase.NotNull(IDKym))
        sb.AppendLine("")
        sb.AppendLine("DECLARE @Tabulka VARCHAR(100)")
        sb.AppendLine("DECLARE @Sloupec VARCHAR(100)")
        sb.AppendLine("DECLARE @MaZmeneno INT")
        sb.AppendLine("DECLARE @Dotaz VARCHAR(MAX)")
        For Each p As clsPripojeni In colPripojeni.Catalogs(clsJadroISKAM.GetJadro().TestMode)
            If p.IsSpecial Then Continue For
            sb.AppendLine("USE [" & p.ValueDecoded & "]")
            sb.AppendLine("DECLARE Sloupce CURSOR  FOR")
            ' The third cursor column is 1 when the table has a Zmeneno column and 0 otherwise.
            ' Pruchody is forced to 0 so its Zmeneno is never touched by the generic update.
            sb.AppendLine("SELECT C.TABLE_NAME, C.COLUMN_NAME, (SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS CZM WHERE CZM.TABLE_NAME= C.TABLE_NAME AND COLUMN_NAME = 'Zmeneno' AND CZM.TABLE_NAME<>'Pruchody') as Zmeneno")
            sb.AppendLine("FROM INFORMATION_SCHEMA.COLUMNS C")
            sb.AppendLine("INNER JOIN INFORMATION_SCHEMA.TABLES T ON T.TABLE_NAME = C.TABLE_NAME")
            ' LogWebu is left out so that web-log history stays attached to the old client.
            sb.AppendLine("WHERE COLUMN_NAME LIKE 'IDKlienti%' AND TABLE_TYPE='BASE TABLE' AND C.TABLE_NAME NOT IN ('LogWebu')")
            ' pozor pokud se mi podaří u všech tabulek to tak zadefinovat tak, že se prostě zkopírují pouze pokud to existuje, pak celý cyklus bude jednoduchý
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("OPEN Sloupce")
            sb.AppendLine("")
            sb.AppendLine("FETCH NEXT FROM Sloupce")
            sb.AppendLine("INTO @Tabulka, @Sloupec, @MaZmeneno")
            sb.AppendLine("")
            sb.AppendLine("WHILE @@FETCH_STATUS = 0")
            sb.AppendLine("BEGIN")
            ' OmezeniOdberu rows of the old client are deleted rather than moved, so the new
            ' client keeps its own limits unchanged.
            sb.AppendLine("	IF (@Tabulka='OmezeniOdberu')")
            sb.AppendLine("	BEGIN")
            sb.AppendLine("		-- omezení odběru se nechají beze změny, tj. pouze smažu již nepotřebný záznam")
            sb.AppendLine("		DELETE FROM OmezeniOdberu WHERE IDKlienti=@IDKoho")
            sb.AppendLine("")
            ' The Konta and Klienti branches are emitted only for the system catalog. In every
            ' other catalog those tables, if they have an IDKlienti column, fall through to the
            ' generic update.
            If p.ValueDecoded = clsPripojeni.ActualSystemCatalog Then
                ' není to pěkné, ale tady tu systémovou databázi musím zdědit přímo z importu, protože na ni nejsou adekvátní ID, která by to přímo řídila
                sb.AppendLine("	END ELSE IF (@Tabulka = 'Konta')")
                sb.AppendLine("	BEGIN")
                sb.AppendLine("		-- konta musím sečíst")
                ' Balances are summed per account type across both clients. Example: old type 1 =
                ' 50, new type 1 = 20, old type 2 = 30 gives #NoveStavy rows (1, 70) and (2, 30).
                ' The new client's type 1 is then updated to 70, a type 2 account with 30 is
                ' inserted for it, and the old client's accounts are set to 0.
                sb.AppendLine("		SELECT IDTypyKont, SUM(Konto) as Konto")
                sb.AppendLine("		INTO #NoveStavy")
                sb.AppendLine("		FROM Konta")
                sb.AppendLine("		WHERE IDKlienti IN (@IDKoho, @IDKym)")
                sb.AppendLine("		GROUP BY IDTypyKont")
                sb.AppendLine("       -- u rušeného klienta vynuluji (nejraději bych smazal, ale mám strach, že by se to pak nedostalo na klienty)")
                sb.AppendLine("		UPDATE Konta")
                sb.AppendLine("		SET Konto=0, Zmeneno=GetDate()")
                sb.AppendLine("		WHERE IDKlienti=@IDKoho")
                sb.AppendLine("       -- zaktualizuji konta náhradního klienta, která existují a mění se")
                sb.AppendLine("		UPDATE Konta")
                sb.AppendLine("		SET Konto=NS.Konto, Zmeneno=GetDate(), Zmenil=" & Logged)
                sb.AppendLine("		FROM Konta K")
                sb.AppendLine("		INNER JOIN #NoveStavy NS ON NS.IDTypyKont=K.IDTypyKont")
                ' The update skips accounts whose balance would not change, so their Zmeneno stays
                ' as it was.
                sb.AppendLine("		WHERE K.IDKlienti=@IDKym AND K.Konto<>NS.Konto")
                sb.AppendLine("       -- vložím nová konta, která nebyla")
                sb.AppendLine("		INSERT INTO Konta (IDKlienti, IDTypyKont, Konto, SessID, Zmenil, Zmeneno)")
                sb.AppendLine("		SELECT @IDKym, NS.IDTypyKont, NS.Konto, 0, " & Logged & ", GetDate()")
                sb.AppendLine("		FROM #NoveStavy NS")
                sb.AppendLine("		LEFT JOIN Konta K ON K.IDKlienti=@IDKym AND K.IDTypyKont=NS.IDTypyKont")
                ' Only account types the new client does not have yet get inserted. This keeps one
                ' Konta row per client and type.
                sb.AppendLine("		WHERE K.ID IS NULL")
                sb.AppendLine("")
                sb.AppendLine("	END ELSE IF (@Tabulka = 'Klienti')")
                sb.AppendLine("	BEGIN")
                sb.AppendLine("		-- musím zneplatnit záznam a dát odkaz na náhradu")
                sb.AppendLine("		UPDATE Klienti")
                ' The old client record is kept, but it is cancelled and points to its replacement
                ' through IDKlientiNahrada.
                sb.AppendLine("		SET IDKlientiNahrada=@IDKym, Zmeneno=GetDate(), Zruseno=GetDate(), Zrusil=" & Logged & ", Zmenil=" & Logged)
                sb.AppendLine("		WHERE ID = @IDKoho")
                sb.AppendLine("")
            End If
            sb.AppendLine("	END ELSE")
            sb.AppendLine("	BEGIN")
            ' The generic branch builds an UPDATE that rewrites the column from the old ID to the
            ' new one. Example: IDKym=7, IDKoho=5, @Sloupec='IDKlienti' on a table with Zmeneno
            ' gives UPDATE X SET IDKlienti = 7, Zmeneno=GetDate() WHERE IDKlienti = 5, with line
            ' breaks between the parts.
            sb.AppendLine("		SET @Dotaz= 'UPDATE ' + @Tabulka + CHAR(10) + 'SET ' + @Sloupec + ' = ' + cast(@IDKym as VARCHAR) ")
            sb.AppendLine("		IF (@MaZmeneno=1) ")
            sb.AppendLine("			SET @Dotaz=@Dotaz+ ',' + CHAR(10) + '    Zmeneno=GetDate()' + CHAR(10)")
            sb.AppendLine("		ELSE")
            sb.AppendLine("			SET @Dotaz=@Dotaz+ CHAR(10)")
            sb.AppendLine("")
            sb.AppendLine("		SET @Dotaz=@Dotaz + 'WHERE ' + @Sloupec +  ' = ' + cast(@IDKoho as VARCHAR) + CHAR(10)")
            sb.AppendLine("")
            sb.AppendLine("		EXEC(@Dotaz)")
            sb.AppendLine("	END")
            sb.AppendLine("")
            sb.AppendLine("	FETCH NEXT FROM Sloupce")
            sb.AppendLine("	INTO @Tabulka, @Sloupec, @MaZmeneno")
            sb.AppendLine("END")
            sb.AppendLine("")
            sb.AppendLine("CLOSE Sloupce")
            sb.AppendLine("DEALLOCATE Sloupce")
        Next
        sb.AppendLine("COMMIT TRAN")
        RemoteDB.SQL(sb.ToString)
    End Sub

    ''' <summary> Vrátí existující název financování. (Obvykle to používali školky a je to pohozené všude možně. Nemá cenu to řešit klasicky ID.) </summary>
    Friend Shared Function DejFinancovaniString(ByVal IDFinancovani As Integer?) As String
        ' A missing ID returns an empty string without querying the database.
        If Not IDFinancovani.HasValue Then Return ""
        Dim sb As New Text.StringBuilder
        ' The result looks like "ID - Zobrazit - Popis". If Zobrazit or Popis is NULL, the
        ' concatenation is normally NULL, and DBNull.ToString then gives an empty string as well.
        sb.AppendLine("SELECT CAST(ID AS VARCHAR) + ' - ' + Zobrazit + ' - '  + Popis FROM Financovani WHERE ID=" & clsSQLDatabase.NotNull(IDFinancovani))
        Dim t As DataTable = RemoteDB.SQL(sb.ToString)
        If t IsNot Nothing AndAlso t.Rows.Count > 0 Then Return t.Rows(0).Item(0).ToString()
        Return ""
    End Function

    ''' <summary>
    ''' Appends a CisloCipu condition with " AND", so it relies on LoadCommandForAllMembers
    ''' producing a command that accepts an extra AND condition. Any number of cards, cancelled ones
    ''' included, may come back.
    ''' </summary>
    Public Shared Function KartyDleCislaCipu(ByVal CisloCipu As String) As DataTable
        Return RemoteDB.SQL(TableBasedCollection(Of clsKarta, Integer).LoadCommandForAllMembers & " AND CisloCipu=" & clsSQLDatabase.NotNull(CisloCipu))
    End Function


    ''' <summary>
    ''' A card counts as valid when it started before now and its Konec date is today or later, or
    ''' Konec is NULL. For example, a card ending today is still returned until midnight.
    ''' </summary>
    Public Shared Function KartaKlienta(ByVal IDKlienta As Integer) As DataTable
        Return RemoteDB.SQL(TableBasedCollection(Of clsKarta, Integer).LoadCommandForAllMembers & " AND IDKlienti=" & clsSQLDatabase.NotNull(IDKlienta) & "AND Blokovano = 0 AND Zrus = 0 AND Zacatek<GetDate() AND CAST(ISNULL(Konec,GetDate()) as DATE)>= CAST(GetDate() as DATE) AND Zruseno IS NULL ORDER BY Vydano DESC")
        ' Vyberou se nejnovější nezrušené, nezablokované a platné (aktuální) karty klienta.
    End Function

    ''' <summary> Vrátí ID nějaké karty, která je vhodná pro testovací účely. </summary>
    Public Shared Function DejRandomKartu() As Integer?
        ' Only cards that are unblocked, not cancelled, valid on today's date and owned by a
        ' client can be picked.
        Dim sb As New Text.StringBuilder
        sb.AppendLine("SELECT TOP 1 ID")
        sb.AppendLine("FROM Karty")
        sb.AppendLine("WHERE Blokovano=0 AND Zruseno IS NULL AND Zacatek <= CONVERT(DATE,GETDATE(), 120) AND ISNULL(Konec, CONVERT(DATE, GETDATE(), 120)) >= CONVERT(DATE, GETDATE(), 120) AND IDKlienti IS NOT NULL")
        ' Ordering by NEWID returns a different qualifying card on each call.
        sb.AppendLine("ORDER BY NEWID()")
        Dim t As DataTable = RemoteDB.SQL(sb.ToString)
        ' Returns Nothing when no card qualifies.
        If t.Rows.Count > 0 Then Return t.Rows(0).Item("ID")
        Return Nothing
    End Function

    ''' <summary> Importuje data karet z tabulky KartyImport a loguje jako úlohu, ID log úlohy lze získat, budu-li to chtít. </summary>
    Friend Shared Sub ImportujKarty(ByVal IDUlohaLogy As Integer)
        ' The import loads KartyImport into a temporary table and removes conflicting duplicates.
        ' It then resolves clients, existing cards and firms, updates the cards that changed and
        ' inserts the rest. Each UlohyLogy update sits directly after the statement it reports,
        ' because @@ROWCOUNT only holds the count of the preceding statement.
        Dim sb As New StringBuilder
        sb.AppendLine("DECLARE @IDLogu int=" & clsSQLDatabase.NotNull(IDUlohaLogy))
        ' In this table ID stays NULL until the row is matched to an existing Karty row. NULL
        ' means the row will be inserted as a new card.
        sb.AppendLine("CREATE TABLE #KartyImport")
        sb.AppendLine("(")
        sb.AppendLine("	ID int NULL,")
        sb.AppendLine("	IDInternal int PRIMARY KEY IDENTITY(1,1),")
        sb.AppendLine("	IDIS varchar(20) COLLATE CZECH_CI_AS NOT NULL,")
        sb.AppendLine("	ESID varchar(10) COLLATE CZECH_CI_AS NULL,")
        sb.AppendLine("	TypKarty varchar(3) COLLATE CZECH_CI_AS NOT NULL,")
        sb.AppendLine("	CisloKarty varchar(20) COLLATE CZECH_CI_AS NOT NULL,")
        sb.AppendLine("	CisloCipu varchar(70) COLLATE CZECH_CI_AS NULL,")
        sb.AppendLine("	Vydal varchar(30) COLLATE CZECH_CI_AS NOT NULL,")
        sb.AppendLine("	Vydano datetime NOT NULL,")
        sb.AppendLine("	Od Date NULL,")
        sb.AppendLine("	Do Date NULL,")
        sb.AppendLine("	Blokovano bit NOT NULL DEFAULT(0),")
        sb.AppendLine("	Zruseno bit NOT NULL DEFAULT(0),")
        sb.AppendLine("	IDKlienti int NULL,")
        sb.AppendLine("	IDFirmy int NULL")
        sb.AppendLine(")")
        sb.AppendLine("")
        ' Blokovano is not copied from the import, so every row keeps the default 0 and only the
        ' Zruseno flag carries the import's cancellations.
        sb.AppendLine("INSERT INTO #KartyImport(IDIS,ESID,TypKarty,CisloKarty,CisloCipu,Vydal,Vydano,Od,Do,Zruseno) ")
        sb.AppendLine("SELECT KI.IDIS,KI.ESID,KI.TypKarty,KI.CisloKarty,KI.CisloCipu,KI.Vydal,KI.Vydano,KI.Od,KI.Do,KI.Zruseno")
        sb.AppendLine("FROM [" & clsPripojeni.ImportExportCatalog & "].dbo.KartyImport KI") 'dočasně pro čas testování
        sb.AppendLine("")
        sb.AppendLine("-- odstraním karty, které jsou v importu 2* jednou jako zrušené a po 2. jako nové (upraveno tak, že si to poradí se stejným číslem karty u více různých klientů)")
        ' A cancelled or blocked row is deleted when an active row has the same chip number, or
        ' the same card number and IDIS. Because Blokovano is 0 here, in practice only Zruseno
        ' rows are removed. Rows with an empty card number are never removed.
        sb.AppendLine("DELETE #KartyImport ")
        sb.AppendLine("FROM #KartyImport KI1")
        sb.AppendLine("INNER JOIN (SELECT * FROM #KartyImport) KI2 ON (KI1.CisloCipu=KI2.CisloCipu OR (KI1.CisloKarty=KI2.CisloKarty AND KI1.IDIS=KI2.IDIS)) AND KI2.Blokovano=0 AND KI2.Zruseno=0 AND (KI1.Zruseno=1 OR KI1.Blokovano=1) AND KI1.CisloKarty<>''")
        sb.AppendLine("")
        sb.AppendLine("UPDATE UlohyLogy")
        sb.AppendLine("SET Zprava=Zprava + CHAR(13) + 'Bylo odstraněno ' + CAST(@@ROWCOUNT as varchar) + ' záznamů, které jsou v importu jako zrušené i jako nové (odstraněny pouze zrušené záznamy).',Zmeneno=GetDate(),Zmenil=" & Logged)
        sb.AppendLine("WHERE ID=@IDLogu")
        sb.AppendLine("")
        sb.AppendLine("-- přiřadím klienta ke kartě podle IDIS")
        ' Clients are matched by IDIS against non-cancelled clients only. Unmatched rows keep
        ' IDKlienti NULL.
        sb.AppendLine("UPDATE #KartyImport")
        sb.AppendLine("SET IDKlienti=K.ID ")
        sb.AppendLine("FROM #KartyImport KI")
        sb.AppendLine("INNER JOIN Klienti K ON K.IDIS=KI.IDIS AND K.Zruseno IS NULL")
        sb.AppendLine("")
        sb.AppendLine("UPDATE UlohyLogy")
        sb.AppendLine("SET Zprava=Zprava + CHAR(13) + 'Přiřazeno ' + CAST(@@ROWCOUNT as varchar) + ' klientů ke kartám podle IDISu.',Zmeneno=GetDate(),Zmenil=" & Logged)
        sb.AppendLine("WHERE ID=@IDLogu")
        sb.AppendLine("")
        sb.AppendLine("UPDATE UlohyLogy")
        sb.AppendLine("SET Zprava=Zprava + CHAR(13) +'Neznámé IDISy: ' + ")
        ' FOR XML PATH('') joins the unknown-IDIS entries into one string with '~' separators,
        ' which REPLACE turns into line breaks. ISNULL keeps Zprava from becoming NULL when there
        ' are none.
        sb.AppendLine(" ISNULL(REPLACE(SUBSTRING(")
        sb.AppendLine("(SELECT  '~'+ 'IDIS: ' + KI.IDIS + ', Číslo karty: ' + KI.CisloKarty + ', Číslo čipu: ' + KI.CisloCipu ")
        sb.AppendLine("FROM #KartyImport KI")
        sb.AppendLine("WHERE KI.IDKlienti IS NULL AND ISNULL(KI.IDIS,'')<>''")
        sb.AppendLine("   AND Zruseno=0 ") 'Karty s neznámým klientem pro jistotu nepřidávám
        sb.AppendLine("FOR XML PATH('')),1,10000000),'~',CHAR(13)),''),Zmeneno=GetDate(),Zmenil=" & Logged)
        sb.AppendLine("WHERE ID=@IDLogu")
        sb.AppendLine("-- spáruju podle čísla čipu")
        ' Chip matching runs first. Card-number matching then only fills rows still without an ID.
        sb.AppendLine("UPDATE #KartyImport")
        sb.AppendLine("SET ID=K.ID")
        sb.AppendLine("FROM #KartyImport KI")
        sb.AppendLine("INNER JOIN Karty K ON K.CisloCipu=KI.CisloCipu AND K.Zruseno IS NULL")
        sb.AppendLine("")
        sb.AppendLine("UPDATE UlohyLogy")
        sb.AppendLine("SET Zprava=Zprava + CHAR(13) + 'Přiřazeno ' + CAST(@@ROWCOUNT as varchar) + ' karet podle čísla čipů.',Zmeneno=GetDate(),Zmenil=" & Logged)
        sb.AppendLine("WHERE ID=@IDLogu")
        sb.AppendLine("-- spáruju podle čísla karty")
        sb.AppendLine("UPDATE #KartyImport ")
        sb.AppendLine("SET ID=K.ID")
        sb.AppendLine("FROM #KartyImport KI")
        sb.AppendLine("INNER JOIN Karty K ON K.CisloKarty=KI.CisloKarty AND KI.ID IS NULL AND K.Zruseno IS NULL")
        ' A card already claimed by another import row is not matched a second time, so two import
        ' rows cannot update the same card.
        sb.AppendLine("WHERE K.ID NOT IN (SELECT ID FROM #KartyImport WHERE ID IS NOT NULL ) -- nespáruji to s jiným záznamem z tabulky ")
        sb.AppendLine("")
        sb.AppendLine("UPDATE UlohyLogy")
        sb.AppendLine("SET Zprava=Zprava + CHAR(13) + 'Přiřazeno ' + CAST(@@ROWCOUNT as varchar) + ' karet podle čísla karty.',Zmeneno=GetDate(),Zmenil=" & Logged)
        sb.AppendLine("WHERE ID=@IDLogu")
        sb.AppendLine("")
        sb.AppendLine("")
        sb.AppendLine("UPDATE #KartyImport ")
        sb.AppendLine("SET IDFirmy=F.ID")
        sb.AppendLine("FROM #KartyImport KI")
        ' Rows with an empty or NULL ESID are left without a firm.
        sb.AppendLine("INNER JOIN Firmy F ON F.ESID=KI.ESID AND ISNULL(KI.ESID,'')<>''")
        sb.AppendLine("")
        sb.AppendLine("UPDATE UlohyLogy")
        sb.AppendLine("SET Zprava=Zprava + CHAR(13) + 'Přiřazeno ' + CAST(@@ROWCOUNT as varchar) + ' firem/fakult ke kartám.',Zmeneno=GetDate(),Zmenil=" & Logged)
        sb.AppendLine("WHERE ID=@IDLogu")
        sb.AppendLine("")
        sb.AppendLine("UPDATE UlohyLogy")
        ' SUBSTRING from position 2 drops the leading comma of the joined list.
        sb.AppendLine("SET Zprava=Zprava + CHAR(13) +'Neznámé ESID: ' + ")
        sb.AppendLine(" SUBSTRING(")
        sb.AppendLine("(SELECT DISTINCT ', ' + KI.ESID ")
        sb.AppendLine("FROM #KartyImport KI")
        sb.AppendLine("WHERE KI.IDFirmy IS NULL")
        sb.AppendLine("ORDER BY ', ' + KI.ESID ")
        sb.AppendLine("FOR XML PATH('')),2,10000000),Zmeneno=GetDate(),Zmenil=" & Logged)
        ' The EXISTS guard runs the update only when some row has no firm. Otherwise the SUBSTRING
        ' over a NULL list would set Zprava to NULL.
        sb.AppendLine("WHERE ID=@IDLogu AND EXISTS(SELECT *")
        sb.AppendLine("FROM #KartyImport KI")
        sb.AppendLine("WHERE KI.IDFirmy IS NULL)")
        sb.AppendLine("")
        sb.AppendLine("UPDATE Karty ")
        ' A NULL Od or Do keeps the card's current Zacatek or Konec. Zruseno=1 sets the cancel
        ' date and user, and any other value clears both to NULL, because the CASE has no ELSE.
        sb.AppendLine("SET IDKlienti=KI.IDKlienti,IDFirmy=KI.IDFirmy,IDTypyKaret=TK.ID,CisloCipu=KI.CisloCipu,CisloKarty=KI.CisloKarty,")
        sb.AppendLine("	Vydal=KI.Vydal,Vydano=KI.Vydano,Zacatek=CASE WHEN KI.Od IS NULL THEN K.Zacatek ELSE KI.Od END,")
        sb.AppendLine("	Konec=CASE WHEN KI.DO IS NULL THEN K.Konec ELSE KI.Do END,Blokovano=KI.Blokovano,")
        sb.AppendLine("	IDUzivateleZrusil=CASE WHEN KI.Zruseno=1 THEN " & Logged & " END,Zruseno=CASE WHEN KI.Zruseno=1 THEN GETDATE() END,")
        sb.AppendLine("   Zmenil=" & Logged & ",Zmeneno=GETDATE()")
        sb.AppendLine("FROM Karty K")
        sb.AppendLine("INNER JOIN #KartyImport KI ON K.ID=KI.ID ")
        ' The inner join on TypyKaret.Zkratka skips rows whose type code is unknown, both here and
        ' in the insert below.
        sb.AppendLine("INNER JOIN TypyKaret TK ON  TK.Zkratka=KI.TypKarty")
        ' Cards are only updated when a field differs. ISNULL sentinels (-1, '', 1900-01-01) let
        ' NULL-versus-value differences count as changes.
        sb.AppendLine("WHERE ISNULL(K.IDKlienti,-1)<>ISNULL(KI.IDKlienti,-1)")
        sb.AppendLine("	  OR ISNULL(K.IDFirmy,-1)<>ISNULL(KI.IDFirmy,-1)")
        sb.AppendLine("	  OR K.IDTypyKaret<>TK.ID")
        sb.AppendLine("	  OR K.CisloKarty<>KI.CisloKarty")
        sb.AppendLine("	  OR ISNULL(K.CisloCipu,'')<>ISNULL(KI.CisloCipu,'')")
        sb.AppendLine("	  OR K.Vydal<>KI.Vydal")
        sb.AppendLine("	  OR K.Vydano<>KI.Vydano")
        sb.AppendLine("	  OR K.Zacatek<>CASE WHEN KI.Od IS NULL THEN K.Zacatek ELSE KI.Od END")
        sb.AppendLine("	  OR ISNULL(K.Konec ,CONVERT(date,'1900-01-01',120))<>CASE WHEN KI.DO IS NULL THEN K.Konec ELSE ISNULL(KI.Do,CONVERT(date,'1900-01-01',120)) END")
        sb.AppendLine("	  OR K.Blokovano<>KI.Blokovano ")
        sb.AppendLine("	  OR CASE WHEN K.Zruseno IS NULL THEN 0 ELSE 1 END<>KI.Zruseno ")
        sb.AppendLine("UPDATE UlohyLogy")
        sb.AppendLine("SET Zprava=Zprava + CHAR(13) + 'Změněno ' + CAST(@@ROWCOUNT as varchar) + ' karet.',Zmeneno=GetDate(),Zmenil=" & Logged)
        sb.AppendLine("WHERE ID=@IDLogu")
        sb.AppendLine("	  ")
        sb.AppendLine("INSERT INTO Karty(IDKlienti,IDFirmy,IDTypyKaret,CisloKarty,CisloCipu,Vydal,Vydano,Zacatek,Konec,Blokovano,Zrus,IDUzivateleZrusil,Zruseno,Zmenil,Zmeneno)")
        ' New cards start now when Od is NULL. The import's Zruseno flag also fills Zrus, and they
        ' are recorded as changed by -2.
        sb.AppendLine("SELECT IDKlienti,IDFirmy,TK.ID,CisloKarty,CisloCipu,Vydal,Vydano,CASE WHEN Od IS NULL THEN GETDATE() ELSE Od END,Do,Blokovano,Zruseno,")
        sb.AppendLine("       CASE WHEN Zruseno=1 THEN " & Logged & " END,CASE WHEN Zruseno=1 THEN GETDATE() END,-2,GETDATE()")
        sb.AppendLine("FROM #KartyImport KI")
        sb.AppendLine("INNER JOIN TypyKaret TK ON  TK.Zkratka=KI.TypKarty ")
        sb.AppendLine("WHERE KI.ID IS NULL")
        sb.AppendLine("UPDATE UlohyLogy")
        sb.AppendLine("SET Zprava=Zprava + CHAR(13) + 'Vloženo ' + CAST(@@ROWCOUNT as varchar) + ' nových karet.',Zmeneno=GetDate(),Zmenil=" & Logged)
        sb.AppendLine("WHERE ID=@IDLogu")
        RemoteDB.SQL(sb.ToString, 1200)
        ' This runs only after the batch has returned, so the shared card collection is refreshed
        ' with the card changes already in Karty.
        TableBasedCollection(Of clsKarta, Integer).UpdateSharedTable()
    End Sub

End Class
