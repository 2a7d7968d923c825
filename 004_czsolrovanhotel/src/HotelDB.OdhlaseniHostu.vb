' Builds and runs the T-SQL batches that bill stays and services, check guests out, and convert a
' stay between a reservation ('R') and an unoccupied bed ('L') or pad a group's room with 'L'
' rows. Most methods build one large script in a StringBuilder, send it to RemoteDB in a single
' call, and then refresh the affected shared collections. Where a script ends with a
' LoadCommandForAllMembers query, the returned table is passed to UpdateSharedTable so only the
' touched rows are reloaded. The private query builders depend on each other through temp tables
' (#U, #Ubyt) and table variables (@IDs, @VS_IDs) that must exist earlier in the same batch.
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports cz.solrovan.common.clsGlobalTools
Partial Public Class HotelDB
    Inherits DBBase

#Region "Vyuctovani ubytovani"
    ''' <summary>
    ''' Runs the billing query for the stays matched by Where inside one transaction; XActAbort
    ''' makes any SQL error roll back the whole batch.
    ''' </summary>
    Friend Shared Sub VyuctujUbytovani(ByVal Where As String, ByVal Konec As Date, ByVal Parametry As ParametryVyuctovani)
        If Parametry Is Nothing Then Parametry = New ParametryVyuctovani
        Dim sb As New Text.StringBuilder
        ' Captured before the script is built so the merge step can switch back with USE in case
        ' the appended billing query changed the current database.
        Dim SourceCatalog As String = RemoteDB.InitCatalog
        sb.AppendLine("BEGIN TRAN")
        sb.Append(VyuctujUbytovaniDotaz(Where, Konec, Parametry))
        sb.AppendLine("COMMIT TRAN")
        If Parametry.MergeResultsBack Then
            sb.AppendLine("USE [" & SourceCatalog & "] ")
            ' Reads only the billing rows whose IDs were collected in @IDs; a table variable lives
            ' only within one batch, so the appended billing query must have declared and filled
            ' it.
            sb.AppendLine(colVyuctovaniUbytovani.LoadCommandForAllMembers & "AND ID IN (SELECT ID FROM @IDs)")
        End If
        Dim tbl As DataTable = RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams With {.XActAbort = True})
        If Parametry.MergeResultsBack Then
            colVyuctovaniUbytovani.UpdateSharedTable(tbl)
        End If
    End Sub
    ''' <summary>
    ''' Same flow as VyuctujUbytovani, but first moves the matched stays to the accommodated state
    ''' and then bills their services too, all in one transaction.
    ''' </summary>
    Friend Shared Sub VyuctujUbytovaniASluzby(ByVal Where As String, ByVal Konec As Date, ByVal Parametry As ParametryVyuctovani)
        If Parametry Is Nothing Then Parametry = New ParametryVyuctovani
        Dim sb As New Text.StringBuilder
        Dim SourceCatalog As String = RemoteDB.InitCatalog
        sb.AppendLine("USE [" & SourceCatalog & "] ")
        sb.AppendLine("BEGIN TRAN")
        sb.Append(ZmenStavUbytovaniNaUbytovanDotaz(Where))
        sb.Append(VyuctujUbytovaniDotaz(Where, Konec, Parametry))
        ' The "VS_" prefix keeps the service query's variables apart from the stay query's; the
        ' merge below reads @VS_IDs accordingly.
        sb.Append(VyuctujSluzbyDotaz(Where, Konec, Parametry, "VS_"))
        sb.AppendLine("COMMIT TRAN")
        If Parametry.MergeResultsBack Then
            sb.AppendLine("USE [" & SourceCatalog & "] ")
            sb.AppendLine(colVyuctovaniUbytovani.LoadCommandForAllMembers & "AND ID IN (SELECT ID FROM @IDs)")
            sb.AppendLine(colVyuctovaniSluzeb.LoadCommandForAllMembers & "AND ID IN (SELECT ID FROM @VS_IDs)")
        End If
        Dim tbls As DataSet = RemoteDB.SQLDS(sb.ToString, New clsSQLDatabase.QueryParams With {.XActAbort = True})
        If Parametry.MergeResultsBack Then
            ' Tables(0) and Tables(1) follow the order of the two SELECTs appended above, so that
            ' order must stay in step with these two lines.
            colVyuctovaniUbytovani.UpdateSharedTable(tbls.Tables(0))
            colVyuctovaniSluzeb.UpdateSharedTable(tbls.Tables(1))
        End If
    End Sub
#End Region


#Region "Odhlašování hostů"
    ''' <summary>
    ''' Narrows the checkout to one stay by ID, skipping cancelled rows, and delegates to the Where
    ''' overload.
    ''' </summary>
    Private Shared Function OdhlasUbytovaniDotaz(ByVal Ubytovani As clsUbytovani, ByVal KDatu As Date, ByVal Parametry As ParametryVyuctovani) As String
        Return OdhlasUbytovaniDotaz("U.ID=" & Ubytovani.ID & " AND U.Zruseno IS NULL", KDatu, Parametry)
    End Function
    ''' <param name="Where">Podmínka WHERE, která identifikuje ubytování. Musí to být podmínka s aliasem 'U' na tabulku ubytování. </param>
    ''' <param name="KDatu">Datum a čas, ke kterémů se ubytování odhlašuje. Typicky tedy aktuální datum a čas.</param>
    ''' <param name="Parametry">Parametry zpracování</param>
    Private Shared Function OdhlasUbytovaniDotaz(ByVal Where As String, ByVal KDatu As Date, ByVal Parametry As ParametryVyuctovani) As String
        ' Steps run in this order: cancel billings past the checkout, mark stays 'O', add
        ' automatic services, shorten stays and reprice them, cancel and shorten services, bill,
        ' then pay due receivables.
        If Parametry Is Nothing Then Parametry = New ParametryVyuctovani
        Dim sb As New Text.StringBuilder
        Dim SourceCatalog As String = RemoteDB.InitCatalog
        Dim SOdhl As String     ' Datum a čas, k němuž se provádí odhlášení, připravený pro použití v SQL dotazech
        ' With MaxDate every comparison uses each stay's own end, so "U.Konec>U.Konec" is false
        ' and stays are not shortened, while services starting after that end are still cancelled.
        If KDatu = MaxDate Then
            SOdhl = "U.Konec"   ' v případě MaxDate se odhlášení provádí bez zadání data. 
        Else
            SOdhl = clsSQLDatabase.NotNull(KDatu)
        End If
        ' Billings reaching past the checkout must be cancelled before the stay is shortened and
        ' billed again.
        sb.Append(ZrusVyuctovaniUbytovaniDotaz("VU.Konec>" & SOdhl & " AND " & Where, ""))
        sb.AppendLine("USE [" & SourceCatalog & "]")
        sb.AppendLine("UPDATE U")
        ' Only rows still 'U' become 'O', so running the checkout twice does not touch stays that
        ' are already checked out.
        sb.AppendLine("SET IDkTypyUbytovani='O', Zmeneno=GETDATE(), Zmenil=" & Logged)
        sb.AppendLine("FROM Ubytovani U")
        sb.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny")
        sb.AppendLine("WHERE (" & Where & ") AND IDkTypyUbytovani='U'")
        ' Následuje kód pro vložení automatických služeb
        sb.AppendLine(AutomatickeSluzbyVlozeniDotaz(SOdhl, "(" & Where & ") AND U.IDkTypyUbytovani='O'"))
        ' provede zakončení cen a služeb
        sb.AppendLine("UPDATE U")
        ' Example: a stay booked to the 15th, checked out on the 12th at 10:00, gets Konec of the
        ' 12th 10:00 and a price from dbo.VypoctiCenuUbytovani over the shortened span, rounded to
        ' the configured number of places.
        sb.AppendLine("SET Konec=" & SOdhl & ", Zmeneno=GETDATE(), Cena=ROUND(dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, " & SOdhl & ")," & NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & "), Zmenil=" & Logged)
        sb.AppendLine("FROM Ubytovani U")
        sb.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny")
        ' Only stays that end after the checkout moment are shortened; an earlier end is kept.
        sb.AppendLine("WHERE (" & Where & ") AND U.Konec>" & SOdhl)
        ' Service billings that end after the checkout are cancelled before the services are cut,
        ' in the same way as stays.
        sb.AppendLine(ZrusVyuctovaniSluzebDotaz("VS.Konec>" & SOdhl & " AND (" & Where & ")"))

        sb.AppendLine("USE [" & SourceCatalog & "]")
        sb.AppendLine("UPDATE SL")
        sb.AppendLine("SET Zruseno=GetDate(), IDUzivateleZrusil=" & Logged & ", Zmeneno=GetDate(), Zmenil=" & Logged)
        sb.AppendLine("FROM Ubytovani U")
        sb.AppendLine("INNER JOIN Sluzby SL ON SL.IDUbytovani=U.ID")
        sb.AppendLine("INNER JOIN TypyUbytovacichSluzeb TS ON TS.ID=SL.IDTypyUbytovacichSluzeb ")
        sb.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny")
        sb.AppendLine("WHERE (" & Where & ") AND SL.Zruseno IS NULL ")
        sb.AppendLine("AND ((SL.Zacatek>" & SOdhl & ")")      ' všechny budoucí služby musí být zrušeny
        sb.AppendLine("	OR")
        ' A one-off service starting exactly at the checkout moment is kept; a recurring one
        ' starting then would have zero length, so it is cancelled.
        sb.AppendLine("	(TS.Jednorazova=0 AND SL.Zacatek>=" & SOdhl & "))")    ' nebo nejednorázové služby začínající v okamžiku odhlášení musí být zrušeny
        sb.AppendLine("UPDATE SL")
        sb.AppendLine("SET Konec=" & SOdhl & ", Cena=ROUND(dbo.VypoctiCenuSluzby(SL.ID, SL.Zacatek, " & SOdhl & ")," & clsSQLDatabase.NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & "), Zmeneno=GetDate(), Zmenil=" & Logged)
        sb.AppendLine("FROM Ubytovani U")
        sb.AppendLine("INNER JOIN Sluzby SL ON SL.IDUbytovani=U.ID")
        sb.AppendLine("INNER JOIN TypyUbytovacichSluzeb TS ON TS.ID=SL.IDTypyUbytovacichSluzeb ")
        sb.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny")
        sb.AppendLine("WHERE (" & Where & ") AND SL.Zruseno IS NULL ")
        ' Recurring services left active after the cancellation step are cut to the checkout and
        ' repriced with dbo.VypoctiCenuSluzby.
        sb.AppendLine("AND TS.Jednorazova=0 AND SL.Konec>" & SOdhl)    ' nejednorázové služby končící později se zkrátí k okamžiku odhlášení (včetně nezúčtovaných)
        ' Následuje část kódu, která vyúčtuje ubytování a služby
        sb.Append(VyuctujUbytovaniDotaz(Where, KDatu, Parametry))
        sb.Append(VyuctujSluzbyDotaz(Where, KDatu, Parametry, "VS_"))

        Dim Temptables As New DBBase.NazvyTabulek     ' Proměnné představující dočasné tabulky
        ' The random suffix keeps this table variable's name from clashing with others declared in
        ' the same combined batch.
        Temptables.Uhrady = "@DU_ProUhradySplatnychPohledavek" & DBBase.DejRandNumber()

        sb.AppendLine("DECLARE " & Temptables.Uhrady & " as dbo.DoUhrady")
        sb.AppendLine("")
        sb.AppendLine("INSERT INTO " & Temptables.Uhrady & " (ID, IDTypyKont, Castka, Uhrazeno)")
        sb.AppendLine("SELECT PN.ID, K.IDTypyKont, PN.Dluh, GetDate()")
        sb.AppendLine("FROM Konta K")
        sb.AppendLine("INNER JOIN PohledavkyNeuhrazene PN ON PN.IDKlienti = K.IDKlienti AND PN.JeSplatna = 1 AND PN.Dluh<>0")
        ' Pays the full Dluh of each due, non-zero receivable on type-0 accounts for the payer of
        ' each stay, or for the guest when no payer is set; #Ubyt is not created in this function,
        ' so the queries appended earlier must create it.
        sb.AppendLine("WHERE K.IDTypyKont = 0 AND PN.IDKlienti IN (SELECT DISTINCT ISNULL(U.IDKlientiPlatce, U.IDKlienti) FROM [" & SourceCatalog & "].dbo.Ubytovani U INNER JOIN #Ubyt Ub ON Ub.ID=U.ID WHERE ISNULL(U.IDKlientiPlatce, U.IDKlienti) IS NOT NULL)")
        sb.AppendLine(DBBase.ZavolejVlozPlatbyAPohledavky(Temptables))

        Return sb.ToString

    End Function


    ''' <summary>
    ''' Ends the 'L' rows in the same room that overlap the given stay at the latest end of the
    ''' other overlapping non-'L' stays; an 'L' row with no such overlap is cancelled.
    ''' </summary>
    Friend Shared Sub ZkratSamotnaNeobsazenaLuzka(ByVal Ubytovani As clsUbytovani)
        Dim sb As New Text.StringBuilder
        sb.AppendLine("DECLARE @ID INT = " & NotNull(Ubytovani.ID))
        sb.AppendLine("DECLARE @Logged as smallint=" & DBBase.Logged)
        sb.AppendLine("UPDATE L")
        ' Example: an 'L' row from the 1st to the 20th, where the overlapping stays now end no
        ' later than the 12th, is cut to the 12th.
        sb.AppendLine("SET Konec=ISNULL(U2.Konec, L.Konec), ") ' Pokud není ubytování, které by lůžko překrývalo, zůstává konec beze změny. Jinak končí společně s nejpozdějším překrývajícím ubytováním.
        sb.AppendLine("	Zruseno=CASE WHEN U2.Konec IS NULL THEN GetDate() END, ") ' Pokud není ubytování, které by lůžko překrývalo, je zrušeno.
        sb.AppendLine("	IDUzivateleZrusil=CASE WHEN U2.Konec IS NULL THEN @Logged END,")
        sb.AppendLine("	Zmenil=@Logged,")
        sb.AppendLine("	Zmeneno=GetDate()")
        sb.AppendLine("FROM Ubytovani U")
        sb.AppendLine("INNER JOIN Ubytovani L ON L.IDPokoje=U.IDPokoje AND L.Zruseno IS NULL AND L.Zacatek<U.Konec AND L.Konec>U.Zacatek AND L.IDkTypyUbytovani='L'")
        sb.AppendLine("OUTER APPLY (SELECT MAX(U2.Konec) as Konec FROM Ubytovani U2 WITH (NOLOCK) WHERE U2.IDPokoje=U.IDPokoje AND U2.Zruseno IS NULL AND U2.Zacatek<L.Konec AND U2.Konec>L.Zacatek AND U2.IDkTypyUbytovani<>'L') U2")
        ' 'L' rows that already end no later than the latest overlapping stay are left alone.
        sb.AppendLine("WHERE U.ID=@ID AND (U2.Konec IS NULL OR L.Konec>U2.Konec)")
        RemoteDB.SQL(sb.ToString)
    End Sub

    ''' <summary>
    ''' The bed trimming runs as a separate call after the checkout transaction, so it sees the
    ''' shortened stay; the caches are then refreshed.
    ''' </summary>
    Friend Shared Sub OdhlasUbytovani(ByVal Ubytovani As clsUbytovani, ByVal KDatu As Date, ByVal Parametry As ParametryVyuctovani)
        RemoteDB.SQL(OdhlasUbytovaniDotaz(Ubytovani, KDatu, Parametry), New clsSQLDatabase.QueryParams With {.Transaction = True})
        ZkratSamotnaNeobsazenaLuzka(Ubytovani)
        colUbytovani.UpdateSharedTable()
        colCelkoveDluhyKlientu.UpdateSharedTable()
        colVyuctovaniUbytovani.UpdateSharedTable()
        colVyuctovaniSluzeb.UpdateSharedTable()
        colKonta.UpdateSharedTable()
        colSluzby.UpdateSharedTable()
    End Sub

    ''' <summary>
    ''' Unlike the single-stay overload, this one does not trim unoccupied beds.
    ''' </summary>
    Friend Shared Sub OdhlasUbytovani(ByVal Where As String, ByVal KDatu As Date, ByVal Parametry As ParametryVyuctovani)
        RemoteDB.SQL(OdhlasUbytovaniDotaz(Where, KDatu, Parametry), New clsSQLDatabase.QueryParams With {.Transaction = True})
        colUbytovani.UpdateSharedTable()
        colCelkoveDluhyKlientu.UpdateSharedTable()
        colVyuctovaniUbytovani.UpdateSharedTable()
        colVyuctovaniSluzeb.UpdateSharedTable()
        colKonta.UpdateSharedTable()
        colSluzby.UpdateSharedTable()
    End Sub

    ''' <summary>
    ''' Pokud rezervace není vyúčtována a nemá žádné platné služby, změní kategorii ubytování na neobsazené lůžko
    ''' </summary>
    Friend Shared Sub ZmenNaNeobsazeneLuzko(ByVal Ubytovani As clsUbytovani)
        ' Converts the stay only when it has no active billing and is a reservation; services are
        ' deleted first, and the type changes only if none remain.
        Dim sb As New Text.StringBuilder
        sb.AppendLine("DECLARE @StartTime AS DATETIME=GetDate()")
        sb.AppendLine("SELECT * INTO #PuvodniData FROM Ubytovani U WHERE U.ID=" & NotNull(Ubytovani.ID))
        sb.AppendLine("BEGIN TRAN")
        sb.AppendLine("DECLARE @ID as INT=" & NotNull(Ubytovani.ID))
        ' #Ubyt collects the converted ID; the final check uses it to decide between commit and
        ' rollback.
        sb.AppendLine("CREATE TABLE #Ubyt (ID INT)")
        sb.AppendLine("IF NOT EXISTS(SELECT * FROM VyuctovaniUbytovani WHERE IDUbytovani=@ID AND Zruseno IS NULL)")
        sb.AppendLine("BEGIN")
        sb.AppendLine("DECLARE @Logged as SMALLINT=" & NotNull(Logged))
        sb.AppendLine(SmazSluzbyDotaz("U.ID=@ID AND U.IDkTypyUbytovani='R' AND U.Zruseno IS NULL"))
        sb.AppendLine("IF NOT EXISTS(SELECT * FROM Sluzby WHERE IDUbytovani=@ID AND Zruseno IS NULL)")
        sb.AppendLine("BEGIN")
        sb.AppendLine("UPDATE Ubytovani")
        sb.AppendLine("SET IDkTypyUbytovani='L', Cena=0, Pristylka=0, Zmenil=@Logged, Zmeneno=GetDate()")
        sb.AppendLine("OUTPUT inserted.ID INTO #Ubyt")
        sb.AppendLine("WHERE ID=@ID AND IDkTypyUbytovani='R' AND Zruseno IS NULL")
        sb.AppendLine("SELECT U2.ID, ROUND(dbo.VypoctiCenuUbytovani(U2.ID, U2.Zacatek, U2.Konec)," & clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota & ") as NovaCena")
        sb.AppendLine("INTO #NoveCenyUbytovani")
        sb.AppendLine("FROM Ubytovani U")
        sb.AppendLine("INNER JOIN #Ubyt ZU ON ZU.ID=U.ID")
        ' The ISNULL defaults differ (-1 vs 0), so NULL room or group keys never match each other;
        ' only real shared keys count as overlap.
        sb.AppendLine("INNER JOIN Ubytovani U2 ON (ISNULL(U2.IDPokoje,-1)=ISNULL(U.IDPokoje,0) OR (ISNULL(U2.IDSkupiny,-1)=ISNULL(U.IDSkupiny,0) AND ISNULL(U2.PoradiPokojeSkupina,-1)=ISNULL(U.PoradiPokojeSkupina,0)))")
        ' Other 'L' rows are excluded from repricing; occupied stays overlapping the freed bed get
        ' recalculated prices.
        sb.AppendLine("       AND U2.Zacatek<U.Konec AND U2.Konec>U.Zacatek AND U2.Zruseno IS NULL AND U2.IDkTypyUbytovani<>'L'")
        sb.AppendLine("UPDATE U")
        sb.AppendLine("SET Cena=NovaCena, Zmeneno=GetDate(), Zmenil=@Logged")
        sb.AppendLine("FROM Ubytovani U")
        sb.AppendLine("INNER JOIN #NoveCenyUbytovani NC ON NC.ID=U.ID AND NC.NovaCena<>U.Cena")
        sb.AppendLine("END")
        sb.AppendLine("END")
        ' Without a converted row, everything is rolled back, including services that
        ' SmazSluzbyDotaz deleted.
        sb.AppendLine("IF NOT EXISTS(SELECT * FROM #Ubyt WHERE ID=@ID)")
        sb.AppendLine("   ROLLBACK TRAN")
        sb.AppendLine("ELSE")
        sb.AppendLine("   COMMIT TRAN")
        ' Reloads every stay changed since the batch started, which includes the repriced
        ' neighbours that #Ubyt does not list.
        sb.AppendLine(colUbytovani.LoadCommandForAllMembers & " AND Zmeneno>=@StartTime ")
        Dim DTT As DataTable = RemoteDB.SQL(sb.ToString)
        colUbytovani.UpdateSharedTable(DTT)
        colSluzby.UpdateSharedTable()
        colSkupiny.UpdateSharedTable()
    End Sub

    ''' <summary>
    ''' Turns an active 'L' row back into 'R' and reprices every stay that overlaps it in the same
    ''' room or group slot.
    ''' </summary>
    Friend Shared Sub ZmenNaRezervaci(ByVal Ubytovani As clsUbytovani)
        Dim sb As New Text.StringBuilder
        sb.AppendLine("BEGIN TRAN")
        sb.AppendLine("DECLARE @ID as INT=" & NotNull(Ubytovani.ID))
        sb.AppendLine("DECLARE @Logged as SMALLINT=" & NotNull(DBBase.Logged))
        sb.AppendLine("CREATE TABLE #Ubyt (ID INT)")
        sb.AppendLine("UPDATE Ubytovani")
        ' Cena is reset to 0 here, but the converted row overlaps itself, so the repricing below
        ' recalculates its own price too.
        sb.AppendLine("SET IDkTypyUbytovani='R', Cena=0, Zmenil=@Logged, Zmeneno=GetDate()")
        sb.AppendLine("OUTPUT inserted.ID INTO #Ubyt")
        sb.AppendLine("WHERE ID=@ID AND IDkTypyUbytovani='L' AND Zruseno IS NULL")
        sb.AppendLine("SELECT U.ID, ROUND(dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, U.Konec)," & NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & ") as NovaCena")
        sb.AppendLine("INTO #NoveCeny")
        sb.AppendLine("       FROM Ubytovani U")
        sb.AppendLine("   INNER JOIN Ubytovani U2 ON U2.Zacatek<U.Konec AND U2.Konec>U.Zacatek AND ((U2.IDPokoje IS NOT NULL AND  U.IDPokoje=U2.IDPokoje) OR (U2.IDSkupiny=U.IDSkupiny AND U2.PoradiPokojeSkupina=U.PoradiPokojeSkupina)) ")
        sb.AppendLine("   WHERE U.Zruseno IS NULL AND U2.ID IN (SELECT ID FROM #Ubyt)")
        sb.AppendLine("UPDATE U")
        sb.AppendLine("SET Cena=NovaCena, Zmeneno=GetDate(), Zmenil=@Logged")
        ' Repriced IDs are added to #Ubyt so the final SELECT reloads them along with the
        ' converted row; if nothing matched, #Ubyt stays empty and nothing changes.
        sb.AppendLine("OUTPUT inserted.ID INTO #Ubyt")
        sb.AppendLine("FROM #NoveCeny T")
        sb.AppendLine("INNER JOIN Ubytovani U ON U.ID=T.ID AND U.Cena<>T.NovaCena")
        sb.AppendLine("   COMMIT TRAN")
        sb.AppendLine(colUbytovani.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM #Ubyt)")
        Dim tbl As DataTable = RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams)
        colUbytovani.UpdateSharedTable(tbl)
        colSkupiny.UpdateSharedTable()
    End Sub
    ''' <summary>
    ''' Vrací dotaz na automatické doplnění chybějících neobsazených lůžek a korekce cen.
    ''' Pro korektní funkci potřebuje mít vytvořenou tabulku #U s daty ubytování
    ''' a to s alespoň následujícími sloupci: ID, Zacatek, Konec, IDkTypyUbytovani.
    ''' </summary>
    Private Shared Function DotazProDoplneniNeobLuzek() As String
        ' Besides #U, the caller must declare @PocetLuzek, @IDSkupiny, @IDProvozyBlok,
        ' @IDKapacity, @PoradiPokoje, @IDPokoje and @Logged.
        Dim sb As New Text.StringBuilder
        sb.AppendLine("DECLARE @Zacatek DATE, @Konec DATE")
        sb.AppendLine("SELECT @Zacatek=MIN(Zacatek) , @Konec=MAX(Konec) ")
        sb.AppendLine("FROM #U")
        sb.AppendLine("CREATE TABLE #Dny (ID int identity(1,1), Den DATE, PocetVolnych INT)")
        ' UNION removes duplicate dates, and ORDER BY assigns identity IDs in date order, so ID-1
        ' is the previous boundary date.
        sb.AppendLine("INSERT INTO #Dny (Den)")
        sb.AppendLine("SELECT Zacatek")
        sb.AppendLine("FROM #U")
        sb.AppendLine("UNION ")
        sb.AppendLine("SELECT Konec")
        sb.AppendLine("FROM #U")
        sb.AppendLine("ORDER BY 1")
        sb.AppendLine("UPDATE #Dny")
        ' Free beds on a date are the bed count minus the #U rows covering it
        ' (Zacatek<=Den<Konec); existing 'L' rows count as occupied.
        sb.AppendLine("SET PocetVolnych=@PocetLuzek-Obsazeno")
        sb.AppendLine("FROM #Dny")
        sb.AppendLine("INNER JOIN (")
        sb.AppendLine("SELECT D.Den, COUNT(DISTINCT U.ID) as Obsazeno")
        sb.AppendLine("FROM #Dny D")
        sb.AppendLine("LEFT JOIN #U U ON U.Zacatek<=D.Den AND U.Konec>D.Den")
        sb.AppendLine("GROUP BY D.Den) O ON O.Den=#Dny.Den")
        sb.AppendLine("CREATE TABLE #NeobsLuzTmp (Zacatek DATE, Konec DATE)")
        ' Each pass inserts one interval for every run of dates with free beds, then lowers all
        ' positive counts by one, so the number of passes equals the largest free count.
        sb.AppendLine("WHILE EXISTS(SELECT * FROM #Dny WHERE PocetVolnych>0)")
        sb.AppendLine("BEGIN")
        sb.AppendLine("	-- určím intervaly pro vytvoření neobsazeného lůžka. Interval začíná prvním nenulovým a končí nulou nebo koncem.")
        sb.AppendLine("	INSERT INTO #NeobsLuzTmp (Zacatek, Konec)")
        sb.AppendLine("	SELECT Dzac.Den, ISNULL(Dkonec.Den, @Konec)")
        sb.AppendLine("	FROM #Dny Dzac ")
        sb.AppendLine("	LEFT JOIN #Dny Dpredzac ON Dpredzac.ID=Dzac.ID-1")
        sb.AppendLine("	LEFT JOIN #Dny Dkonec ON Dkonec.Den>Dzac.Den AND Dkonec.PocetVolnych=0")
        sb.AppendLine("	LEFT JOIN #Dny Dmezi ON Dmezi.Den>Dzac.Den AND Dmezi.Den<Dkonec.Den AND Dmezi.PocetVolnych=0")
        sb.AppendLine("	WHERE Dzac.PocetVolnych>0 AND ISNULL(Dpredzac.PocetVolnych,0)=0 AND Dmezi.ID IS NULL ")
        ' Example: 2 beds and one stay from the 1st to the 5th give free counts 1 and 2; pass one
        ' makes the 1st–5th interval, and pass two finds the 5th alone, which fails this test
        ' because its start equals @Konec.
        sb.AppendLine("	AND Dzac.Den < ISNULL(Dkonec.Den, @Konec)")
        sb.AppendLine("	UPDATE #Dny")
        sb.AppendLine("	SET PocetVolnych=PocetVolnych-1")
        sb.AppendLine("	WHERE PocetVolnych>0")
        sb.AppendLine("END")
        sb.AppendLine("CREATE TABLE #Ubyt (ID INT)")
        sb.AppendLine("INSERT INTO Ubytovani (IDSkupiny, IDTypyOsob, IDProvozyBlok, IDKapacity, PoradiPokojeSkupina, IDPokoje, Pristylka, Zacatek, Konec, Cena, IDkTypyUbytovani, IDUzivateleZadal, Zadano,")
        sb.AppendLine("	    Zmenil, Zmeneno)")
        sb.AppendLine("OUTPUT inserted.ID INTO #Ubyt")
        ' New rows are 'L' with price 0; their real price and the prices of the overlapping stays
        ' are recalculated below.
        sb.AppendLine("SELECT @IDSkupiny, NULL, @IDProvozyBlok, @IDKapacity, @PoradiPokoje, @IDPokoje, 0, Zacatek, Konec, 0, 'L', @Logged, GETDATE(), @Logged, GETDATE()")
        sb.AppendLine("  FROM #NeobsLuzTmp")
        sb.AppendLine("SELECT U.ID, ROUND(dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, U.Konec)," & clsSQLDatabase.NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & ") as NovaCena")
        sb.AppendLine("INTO #NoveCeny")
        sb.AppendLine("       FROM Ubytovani U")
        sb.AppendLine("   INNER JOIN Ubytovani U2 ON U2.Zacatek<U.Konec AND U2.Konec>U.Zacatek AND ((U2.IDPokoje IS NOT NULL AND  U.IDPokoje=U2.IDPokoje) OR (U2.IDSkupiny=U.IDSkupiny AND U2.PoradiPokojeSkupina=U.PoradiPokojeSkupina)) ")
        sb.AppendLine("   WHERE U.Zruseno IS NULL AND U2.ID IN (SELECT ID FROM #Ubyt)")
        sb.AppendLine("UPDATE Ubytovani")
        sb.AppendLine("SET Cena=NovaCena, Zmeneno=GetDate()")
        sb.AppendLine("OUTPUT inserted.ID INTO #Ubyt")
        sb.AppendLine("FROM #NoveCeny T")
        sb.AppendLine("INNER JOIN Ubytovani U ON U.ID=T.ID AND U.Cena<>T.NovaCena")
        Return sb.ToString

    End Function
    ''' <summary>
    ''' Doplní do pokoje skupiny neobsazená lůžka tak, aby jejich počet odpovídal počtu lůžek kapacity.
    ''' </summary>
    ''' <param name="Skupina">Identifikace skupiny, v níž se ubytování vytváří</param>
    ''' <param name="PoradiPokojeSkupina">Pořadí pokoje skupiny, pro nějž se lůžka hledají</param>
    Friend Shared Sub ObsaditPokoj(ByVal Skupina As clsSkupina, ByVal PoradiPokojeSkupina As Integer)
        ' The room is padded only when the capacity's price group defines a bed count.
        If Not Skupina.Kapacita.CenovaSkupina.Luzek Is Nothing Then  ' V případě, že není nastaven počet lůžek, nejsou neobsazená lůžka doplňována
            Dim sb As New Text.StringBuilder
            sb.AppendLine("BEGIN TRAN")
            sb.AppendLine("DECLARE @IDSkupiny AS INT=" & NotNull(Skupina.ID))
            sb.AppendLine("DECLARE @PoradiPokoje AS INT=" & NotNull(PoradiPokojeSkupina))
            sb.AppendLine("DECLARE @IDPokoje AS INT")
            sb.AppendLine("DECLARE @Logged AS INT=" & NotNull(Logged))
            sb.AppendLine("DECLARE @IDTypyOsob AS SMALLINT =" & NotNull(Skupina.TypOsoby.ID))
            sb.AppendLine("DECLARE @IDProvozyBlok AS SMALLINT =" & NotNull(Skupina.ProvozBlok.ID))
            sb.AppendLine("DECLARE @IDKapacity AS SMALLINT =" & NotNull(Skupina.Kapacita.ID))
            sb.AppendLine("DECLARE @PocetLuzek AS SMALLINT =" & NotNull(Skupina.Kapacita.CenovaSkupina.Luzek))
            sb.AppendLine("")
            ' The room ID is taken from any active stay in this group slot; if there is none,
            ' @IDPokoje stays NULL on the new rows.
            sb.AppendLine("SELECT TOP(1) @IDPokoje=IDPokoje")
            sb.AppendLine("FROM Ubytovani U")
            sb.AppendLine("WHERE U.Zruseno IS NULL AND U.IDSkupiny=@IDSkupiny AND U.PoradiPokojeSkupina=@PoradiPokoje")
            sb.AppendLine("SELECT ID, Zacatek, Konec, IDkTypyUbytovani")
            sb.AppendLine("INTO #U")
            sb.AppendLine("FROM Ubytovani")
            ' Extra beds (Pristylka<>0) are left out, so they do not use up the regular bed count.
            sb.AppendLine("WHERE IDSkupiny=@IDSkupiny AND PoradiPokojeSkupina=@PoradiPokoje AND Zruseno IS NULL AND Pristylka=0")
            sb.AppendLine(DotazProDoplneniNeobLuzek())
            sb.AppendLine("COMMIT TRAN")
            sb.AppendLine(colUbytovani.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM #Ubyt)")
            Dim tbl As DataTable = RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams)
            colUbytovani.UpdateSharedTable(tbl)
            colSkupiny.UpdateSharedTable()
        End If
    End Sub
#End Region

End Class
