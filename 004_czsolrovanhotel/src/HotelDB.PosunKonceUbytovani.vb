' Shared HotelDB methods that build T-SQL batches in a StringBuilder, splicing in caller-supplied
' WHERE fragments and values formatted by NotNull, and run them through RemoteDB. The write
' methods record the IDs they change in a temp table or table variable during the batch. They then
' append LoadCommandForAllMembers queries filtered by those IDs, so the same round trip returns
' the fresh rows. Those rows go to TableBasedCollection.UpdateSharedTable. The read methods return
' the query's DataTable directly. A WHERE fragment may use alias U for Ubytovani and S for
' Skupiny, because every query that embeds one joins both aliases.
Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Public Class HotelDB
    Inherits DBBase
#Region "Ubytovani"

    ''' <summary>
    ''' posune konec ubytovani na novýy datum
    ''' </summary>
    ''' <param name="Where"></param>
    ''' <param name="NovyKonec"></param>
    ''' <remarks></remarks>
    Friend Shared Sub PosunKonecUbytovani(ByVal Where As String, ByVal NovyKonec As Date)
        ' An empty filter would produce "WHERE () AND ...", which is invalid SQL, so the method
        ' returns without touching the database.
        If String.IsNullOrEmpty(Where) Then Exit Sub
        Dim SQL As New StringBuilder
        ' XACT_ABORT ON makes any runtime error roll back the whole transaction opened below, so
        ' Ubytovani and Sluzby are never left half updated.
        SQL.AppendLine("SET XACT_ABORT ON")
        SQL.AppendLine("DECLARE @Logged INT=" & Logged)
        SQL.AppendLine("DECLARE @Vyuctovano int")
        ' Counted before the transaction begins. If any matching stay has a non-cancelled
        ' VyuctovaniUbytovani row, the whole IF block is skipped. The temp tables then stay empty
        ' and the batch still commits and returns two empty result sets.
        SQL.AppendLine("SELECT @Vyuctovano=COUNT(*)")
        SQL.AppendLine("FROM Ubytovani U")
        SQL.AppendLine("INNER JOIN VyuctovaniUbytovani VU ON U.ID=VU.IDUbytovani ")
        SQL.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny")
        SQL.AppendLine("WHERE (" & Where & ") AND VU.Zruseno IS NULL")
        SQL.AppendLine("BEGIN TRAN")
        ' #Ubyt keeps each affected stay with its end before the update; PuvodniKonec is used
        ' later to find services that ended together with the stay. #Sluzby collects every service
        ' touched by the three service updates, for repricing and reloading.
        SQL.AppendLine("CREATE TABLE #Ubyt (ID INT, PuvodniKonec DATE)")
        SQL.AppendLine("CREATE TABLE #Sluzby (ID INT)")
        SQL.AppendLine("IF @Vyuctovano=0 -- pokud je ve skupině nějaké ubytování, které má vyúčtování, pak nedělám nic")
        SQL.AppendLine("BEGIN")
        SQL.AppendLine("DECLARE @Datum AS DATE = " & NotNull(NovyKonec))
        SQL.AppendLine("INSERT INTO #Ubyt (ID, PuvodniKonec)")
        SQL.AppendLine("SELECT U.ID, U.Konec")
        SQL.AppendLine("FROM Ubytovani U")
        SQL.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny")
        ' Picks active stays that start before the new end, so at least one night remains, and
        ' whose end actually changes. Example: a stay from the 1st to the 5th with a new end on
        ' the 3rd is included; a new end on the 1st excludes it because Zacatek<@Datum fails.
        SQL.AppendLine("WHERE (" & Where & ") AND U.Zruseno IS NULL AND U.Zacatek<@Datum AND U.Konec<>@Datum")
        SQL.AppendLine("UPDATE Ubytovani")
        SQL.AppendLine("SET Konec=@Datum")
        SQL.AppendLine("FROM Ubytovani U")
        SQL.AppendLine("INNER JOIN #Ubyt U2 ON U2.ID=U.ID")
        ' Stays without a room get a synthetic key of -IDSkupiny*1000-PoradiPokojeSkupina, so
        ' group 7 with order 2 becomes -7002 and each group slot is counted as its own room.
        ' IDKapacity is taken from U1, the shifted stay, for every overlapping row.
        SQL.AppendLine("SELECT DISTINCT  U2.ID, ISNULL(U2.IDPokoje, -U2.IDSkupiny*1000-U2.PoradiPokojeSkupina) as IDPokoje, U1.IDKapacity, U2.Zacatek, U2.Konec")
        SQL.AppendLine("INTO #UbytovaniNaPokojich ")
        SQL.AppendLine("FROM Ubytovani U1")
        ' Because ISNULL maps nulls to -1 and -2, two stays without a room never match on the room
        ' condition and can pair only through the same group and PoradiPokojeSkupina. Extra beds
        ' (Pristylka=1) are left out of the count.
        SQL.AppendLine("INNER JOIN Ubytovani U2 ON U2.Zacatek<U1.Konec AND U2.Konec>U1.Zacatek AND (ISNULL(U1.IDPokoje,-1)=ISNULL(U2.IDPokoje,-2) OR (U1.IDSkupiny=U2.IDSkupiny AND U1.PoradiPokojeSkupina=U2.PoradiPokojeSkupina))")
        SQL.AppendLine("WHERE U1.ID IN (SELECT ID FROM #Ubyt)")
        SQL.AppendLine("AND U2.Zruseno IS NULL AND U2.Pristylka=0")
        ' For each stay, counts the stays with the same room key that started on or before its
        ' start and are still running then, itself included. The maximum per IDKapacity is the
        ' peak number of beds in use, compared with CS.Luzek. Example: Luzek=2 and three such
        ' stays overlapping at the third one's start gives 3>2, so the transaction rolls back.
        SQL.AppendLine("IF EXISTS(")
        SQL.AppendLine("SELECT *")
        SQL.AppendLine("FROM  ")
        SQL.AppendLine("(")
        SQL.AppendLine("	SELECT IDKapacity, MAX(Pocet) as Obsazeno")
        SQL.AppendLine("	FROM  (")
        SQL.AppendLine("		SELECT U1.ID, U1.IDKapacity, COUNT(*) as Pocet")
        SQL.AppendLine("		FROM #UbytovaniNaPokojich U1")
        SQL.AppendLine("		INNER JOIN #UbytovaniNaPokojich U2 ON U2.IDPokoje=U1.IDPokoje AND U2.Zacatek<=U1.Zacatek AND U2.Konec>U1.Zacatek")
        SQL.AppendLine("		GROUP BY U1.ID, U1.IDKapacity) T")
        SQL.AppendLine("	GROUP BY IDKapacity")
        SQL.AppendLine(") K ")
        SQL.AppendLine("INNER JOIN Kapacity Ka ON Ka.ID=IDKapacity")
        SQL.AppendLine("INNER JOIN CenoveSkupiny CS ON CS.ID=Ka.IDCenoveSkupiny")
        SQL.AppendLine("WHERE CS.Luzek<Obsazeno")
        SQL.AppendLine(")")
        SQL.AppendLine("BEGIN")
        ' On overflow the batch rolls back, returns a single row 'Chyba' and stops. The client
        ' therefore gets one result set, which the code below turns into the error dialog.
        SQL.AppendLine("   ROLLBACK TRAN")
        SQL.AppendLine("   SELECT 'Chyba'")
        SQL.AppendLine("   RETURN")
        SQL.AppendLine("END")
        '(nevyuctovane) sluzby se zrusi, pokud posunuji konec od nejakeho datumu
        SQL.AppendLine("SELECT S.ID")
        ' Only services with no active VyuctovaniSluzeb row are extended, shortened or cancelled
        ' below; billed services keep their dates.
        SQL.AppendLine("INTO #NevyuctSluzby")
        SQL.AppendLine("FROM Sluzby S")
        SQL.AppendLine("WHERE S.Zruseno IS NULL AND S.IDUbytovani IN (SELECT ID FROM #Ubyt) AND NOT EXISTS (SELECT VS.ID")
        SQL.AppendLine("																	FROM VyuctovaniSluzeb VS")
        SQL.AppendLine("																	WHERE VS.Zruseno IS NULL AND VS.IDSluzby=S.ID)")
        ' Extends non-one-off services (Jednorazova=0) whose end equalled the stay's old end and
        ' lies before the new date, so they follow a lengthened stay. Example: stay and service
        ' both end on the 10th and the new end is the 14th, so the service end becomes the 14th.
        SQL.AppendLine("UPDATE S")
        SQL.AppendLine("SET Konec=@Datum, Zmenil=@Logged, Zmeneno=GETDATE()")
        SQL.AppendLine("OUTPUT inserted.ID INTO #Sluzby")
        SQL.AppendLine("FROM(SELECT S.*")
        SQL.AppendLine("		FROM Sluzby S")
        SQL.AppendLine("		INNER JOIN TypyUbytovacichSluzeb TS ON TS.ID=S.IDTypyUbytovacichSluzeb")
        SQL.AppendLine("		WHERE S.Zruseno IS NULL AND S.IDUbytovani IN (SELECT ID FROM #Ubyt) AND TS.Jednorazova=0")
        SQL.AppendLine(") S1")
        SQL.AppendLine("INNER JOIN Sluzby S ON S.ID=S1.ID AND S.ID IN (SELECT * FROM #NevyuctSluzby)	")
        SQL.AppendLine("INNER JOIN #Ubyt U ON U.ID=S.IDUbytovani AND S.Konec=U.PuvodniKonec ")
        SQL.AppendLine("WHERE S.Konec<@Datum")
        ' Shortens non-one-off unbilled services that span the new date, cutting them so they end
        ' on it.
        SQL.AppendLine("UPDATE S")
        SQL.AppendLine("SET Konec=@Datum, Zmenil=@Logged, Zmeneno=GETDATE()")
        SQL.AppendLine("OUTPUT inserted.ID INTO #Sluzby")
        SQL.AppendLine("FROM(SELECT S.*")
        SQL.AppendLine("		FROM Sluzby S")
        SQL.AppendLine("		INNER JOIN TypyUbytovacichSluzeb TS ON TS.ID=S.IDTypyUbytovacichSluzeb")
        SQL.AppendLine("		WHERE S.Zruseno IS NULL AND S.IDUbytovani IN (SELECT ID FROM #Ubyt) AND TS.Jednorazova=0")
        SQL.AppendLine(") S1")
        SQL.AppendLine("INNER JOIN Sluzby S ON S.ID=S1.ID AND S.ID IN (SELECT * FROM #NevyuctSluzby)")
        SQL.AppendLine("WHERE S.Konec>@Datum AND S.Zacatek<@Datum")
        ' Cancels unbilled services that start after the new date, one-off types included since
        ' there is no type filter here. A service starting exactly on the new date is neither
        ' shortened nor cancelled.
        SQL.AppendLine("UPDATE S")
        SQL.AppendLine("SET Zmenil=@Logged, Zmeneno=GETDATE(), Zruseno=GETDATE(), IDUzivateleZrusil=@Logged")
        SQL.AppendLine("OUTPUT inserted.ID INTO #Sluzby")
        SQL.AppendLine("FROM Sluzby S")
        SQL.AppendLine("WHERE S.ID IN (SELECT * FROM #NevyuctSluzby) AND S.Zacatek>@Datum AND S.Zruseno IS NULL")
        ' Prices are recomputed only after all date changes, so the price functions see the new
        ' Zacatek and Konec. Stays are rounded to PocetMistZaokrouhleni places; services are
        ' rounded to whole units, with a null price treated as 0.
        SQL.AppendLine("UPDATE Ubytovani")
        SQL.AppendLine("SET Cena=ROUND(dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, U.Konec)," & NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & "), Zmenil=" & NotNull(Logged) & ", Zmeneno=GetDate()")
        SQL.AppendLine("FROM Ubytovani U")
        SQL.AppendLine("INNER JOIN #Ubyt U2 ON U2.ID=U.ID")
        SQL.AppendLine("UPDATE Sluzby")
        SQL.AppendLine("SET Cena=ROUND(ISNULL(dbo.VypoctiCenuSluzby(S.ID, S.Zacatek, S.Konec),0),0), Zmeneno=GETDATE()")
        SQL.AppendLine("FROM Sluzby S")
        SQL.AppendLine("INNER JOIN #Sluzby S1 ON S1.ID=S.ID ")
        SQL.AppendLine("END")
        SQL.AppendLine("COMMIT TRAN")
        ' Runs after COMMIT; the session-scoped temp tables still exist, so each load returns only
        ' the stays and services this batch touched.
        SQL.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM #Ubyt)")
        SQL.AppendLine(TableBasedCollection(Of clsSluzba, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM #Sluzby)")
        Dim ds As DataSet = RemoteDB.SQLDS(SQL.ToString)
        ' Two tables means the batch ran to the end, including the case where billing blocked
        ' every change and both tables are empty. One table is the 'Chyba' rollback path. The
        ' clsSkupina shared table is refreshed without a table argument.
        If ds.Tables.Count = 2 Then
            TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(ds.Tables(0))
            TableBasedCollection(Of clsSluzba, Integer).UpdateSharedTable(ds.Tables(1))
            TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable()
        ElseIf ds.Tables.Count = 1 Then
            If ds.Tables(0).Rows.Count = 1 AndAlso ds.Tables(0).Rows(0)(0) = "Chyba" Then clsJadroISKAM.GetJadro.ErrorDialog(GRS(3915), False, 1000)
        End If
    End Sub

    Friend Shared Sub PosunKonecUbytovani(ByVal Ubytovani As clsUbytovani, ByVal NovyKonec As Date, Optional ByVal RusitSluzbyMimoUbytovani As Boolean = False)
        ' Wraps the single stay's ID in a filter on alias U and delegates to the string-based
        ' overload.
        PosunKonecUbytovani("U.ID=" & NotNull(Ubytovani.ID), NovyKonec)
    End Sub

    Friend Shared Sub PresunUbytovani(ByVal Ubytovani As clsUbytovani, ByVal NovyPokoj As clsPokoj, ByVal NovyZacatek As Date)
        Dim SQl As New StringBuilder
        Debug.Print(Ubytovani.ToStringP & " " & NovyZacatek)
        ' Marks the batch start; the final load returns every Ubytovani row with Zmeneno at or
        ' after this moment, including rows changed by OpravUbytovaniDotaz.
        SQl.AppendLine("DECLARE @StartTime as DATETIME=GetDate()")
        SQl.AppendLine("SELECT * INTO #PuvodniData FROM Ubytovani U WHERE U.ID=" & NotNull(Ubytovani.ID))
        SQl.AppendLine("BEGIN TRAN")
        SQl.AppendLine("DECLARE @Ubyt TABLE (ID INT)")
        SQl.AppendLine("DECLARE @Zacatek date = " & NotNull(Ubytovani.Zacatek.Value))
        SQl.AppendLine("DECLARE @Konec date = " & NotNull(Ubytovani.Konec.Value))
        SQl.AppendLine("DECLARE @NovyZacatek date = " & NotNull(NovyZacatek))
        ' Keeps the stay's length in days. Example: a stay from the 3rd to the 7th moved to start
        ' on the 10th ends on the 14th.
        SQl.AppendLine("DECLARE @NovyKonec date = " & NotNull(NovyZacatek.AddDays((Ubytovani.Konec.Value - Ubytovani.Zacatek.Value).Days)))
        SQl.AppendLine("DECLARE @IDPokojCil int = " & NotNull(NovyPokoj.ID))
        SQl.AppendLine("DECLARE @IDPokojZdroj int = " & NotNull(Ubytovani.Pokoj.ID))
        SQl.AppendLine("DECLARE @IDUbyt int = " & NotNull(Ubytovani.ID))
        SQl.AppendLine("DECLARE @ID INT = @IDUbyt")
        ' Extra beds skip the bed-capacity check and can always be moved.
        If Not Ubytovani.Pristylka Then
            SQl.AppendLine("DECLARE @LuzekCelkem int = " & NotNull(NovyPokoj.PocetLuzek))
            SQl.AppendLine("DECLARE @LuzekObsazenych int")
            SQl.AppendLine("")
            SQl.AppendLine("SET @LuzekObsazenych = dbo.ObsazenoNaPokoji (@IDPokojCil, @NovyZacatek, @NovyKonec) - 1")
            SQl.AppendLine("")
            ' Rolls back when the target room's bed count does not exceed the occupancy from
            ' ObsazenoNaPokoji minus one. Example: 2 beds and an occupancy of 3 gives 2<=2, so
            ' nothing is moved.
            SQl.AppendLine("IF @LuzekCelkem <= @LuzekObsazenych")
            SQl.AppendLine("BEGIN")
            SQl.AppendLine("ROLLBACK TRAN")
            SQl.AppendLine("RETURN")
            SQl.AppendLine("END")
            SQl.AppendLine("")
        End If
        SQl.AppendLine("UPDATE Ubytovani")
        ' Cena is zeroed here and recomputed by the following update from the new dates.
        SQl.AppendLine("SET IDPokoje=@IDPokojCil, Zacatek=@NovyZacatek, Konec=@NovyKonec, Cena=0 , Zmenil=" & NotNull(Logged) & ", Zmeneno=GETDATE()")
        SQl.AppendLine("OUTPUT inserted.ID INTO @Ubyt")
        SQl.AppendLine("WHERE ID= " & NotNull(Ubytovani.ID))
        SQl.AppendLine("")
        ' For NeobsazeneLuzko, reprices every active non-extra-bed stay overlapping the new period
        ' in the target room and the old period in the source room. Only rows whose rounded price
        ' differs are updated and added to @Ubyt. UNION removes stays that appear in both lists.
        If Ubytovani.IDkTypyUbytovani = TypyUbytovani.NeobsazeneLuzko Then
            SQl.AppendLine("UPDATE Ubytovani")
            SQl.AppendLine("SET Cena=NovaCena, Zmeneno=GetDate(), Zmenil=" & NotNull(Logged))
            SQl.AppendLine("OUTPUT inserted.ID INTO @Ubyt")
            SQl.AppendLine("FROM (SELECT U.ID, ROUND(dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, U.Konec)," & NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & ") as NovaCena")
            SQl.AppendLine("       FROM Ubytovani U")
            SQl.AppendLine("       WHERE U.Zruseno IS NULL AND U.Pristylka=0 AND U.IDPokoje=@IDPokojCil AND U.Zacatek<@NovyKonec AND U.Konec>@NovyZacatek")
            SQl.AppendLine("       UNION")
            SQl.AppendLine("       SELECT U.ID, ROUND(dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, U.Konec)," & NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & ") as NovaCena")
            SQl.AppendLine("       FROM Ubytovani U")
            SQl.AppendLine("       WHERE U.Zruseno IS NULL AND U.Pristylka=0 AND U.IDPokoje=@IDPokojZdroj AND U.Zacatek<@Konec AND U.Konec>@Zacatek) T")
            SQl.AppendLine("INNER JOIN Ubytovani U ON U.ID=T.ID AND U.Cena<>T.NovaCena")
            SQl.AppendLine("")
        Else
            ' Otherwise only the moved stay itself is repriced from its new dates.
            SQl.AppendLine("UPDATE Ubytovani")
            SQl.AppendLine("SET Zmeneno=GETDATE(), Cena=ROUND(dbo.VypoctiCenuUbytovani(ID, Zacatek, Konec)," & NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & ")")
            SQl.AppendLine("WHERE ID= " & NotNull(Ubytovani.ID))
        End If
        SQl.AppendLine("")
        ' Updating Zmeneno on the groups of every changed stay lets the group refresh below pick
        ' them up.
        SQl.AppendLine("UPDATE Skupiny SET Zmeneno=GetDate() WHERE ID IN (SELECT IDSkupiny FROM Ubytovani U INNER JOIN @Ubyt Ub ON Ub.ID=U.ID WHERE  IDSkupiny IS NOT NULL)")
        SQl.AppendLine(OpravUbytovaniDotaz(Ubytovani))
        ' The load runs before COMMIT, inside the same transaction, so it sees the batch's own
        ' changes.
        SQl.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers & " AND Zmeneno>=@StartTime")
        SQl.AppendLine("COMMIT TRAN")
        Try
            Dim DT As DataTable = RemoteDB.SQL(SQl.ToString)
            TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(DT)
            TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Friend Shared Sub NastavKlienta(ByVal Where As String, ByVal NovyKlient As sys.clsKlient)
        Dim SQL As New StringBuilder
        SQL.AppendLine("DECLARE @IDs TABLE (ID INT)")
        SQL.AppendLine("UPDATE U")
        ' SET expressions read the pre-update values, so a stay with no payer keeps its previous
        ' client as payer. Example: client 5 with a null payer, set to client 9, ends with client
        ' 9 and payer 5.
        SQL.AppendLine("SET IDKlienti=" & NotNull(NovyKlient.ID) & ", IDKlientiPlatce=ISNULL(U.IDKlientiPlatce,U.IDKlienti), Zmenil=" & NotNull(Logged) & ", Zmeneno=GetDate()")
        SQL.AppendLine("OUTPUT inserted.ID INTO @IDs")
        SQL.AppendLine("FROM Ubytovani U")
        SQL.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny")
        ' Skips stays of type 'L' and stays that already have this client, so those rows are not
        ' touched or reloaded.
        SQL.AppendLine("WHERE (" & Where & ") AND U.Zruseno IS NULL AND ISNULL(U.IDKlienti, -1)<>" & NotNull(NovyKlient.ID) & " AND U.IDkTypyUbytovani<>'L'")
        SQL.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @IDs)")
        Dim DT As DataTable = RemoteDB.SQL(SQL.ToString)
        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(DT)
    End Sub


    Friend Shared Function NastavPlatce(ByVal Where As String, ByVal NovyPlatce As clsKlient) As Integer
        ' A payer with IsNew set shows the error dialog and returns -1 without a database call.
        If NovyPlatce.IsNew Then clsJadroISKAM.GetJadro.ErrorDialog(5453) : Return -1
        Dim SQL As New StringBuilder
        SQL.AppendLine("DECLARE @IDs TABLE (ID INT)")
        SQL.AppendLine("UPDATE U")
        SQL.AppendLine("SET IDKlientiPlatce=" & NotNull(NovyPlatce.ID) & ", Zmenil=" & NotNull(Logged) & ", Zmeneno=GetDate()")
        SQL.AppendLine("OUTPUT inserted.ID INTO @IDs")
        SQL.AppendLine("FROM Ubytovani U")
        SQL.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny")
        SQL.AppendLine("WHERE (" & Where & ") AND U.Zruseno IS NULL AND U.IDkTypyUbytovani='R'")
        SQL.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @IDs)")
        Dim DT As DataTable = RemoteDB.SQL(SQL.ToString)
        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(DT)
        ' The reload is filtered to the IDs in @IDs, so the row count equals the number of type
        ' 'R' stays whose payer was set.
        Return DT.Rows.Count
    End Function

    Friend Shared Function UbytovaniKHromadnemuVyuctovani(ByVal Parametry As clsNastaveniHromadnehoVyuctovani) As DataTable
        Dim SQL As New StringBuilder
        ' Returns ID and Zmeneno of active stays of type Ubytovani that start before VyuctovatDo
        ' and last at least DelkaUbytovani days. Example: DelkaUbytovani=30 and a stay from 1
        ' January to 31 January gives DATEDIFF 30, so the stay is included.
        SQL.AppendLine("SELECT U.ID, U.Zmeneno")
        SQL.AppendLine("FROM Ubytovani U")
        SQL.AppendLine("LEFT JOIN TypyOsob TOs ON TOs.ID=U.IDTypyOsob ")
        SQL.AppendLine("WHERE U.IDkTypyUbytovani=" & NotNull(TypyUbytovani.Ubytovani))
        SQL.AppendLine("   AND Zacatek<" & NotNull(Parametry.VyuctovatDo))
        ' Unless VcetneDriveKoncicich is set, stays that end before VyuctovatDo are excluded.
        If Not Parametry.VcetneDriveKoncicich Then SQL.AppendLine("   AND Konec>=" & NotNull(Parametry.VyuctovatDo))
        SQL.AppendLine("   AND DATEDIFF(d,Zacatek,Konec)>=" & NotNull(Parametry.DelkaUbytovani))
        ' The TOs condition in WHERE drops stays that have no TypyOsob row, despite the LEFT JOIN.
        SQL.AppendLine("   AND TOs.AutomatickaVyuctovani=1 AND U.Zruseno IS NULL")
        Return RemoteDB.SQL(SQL.ToString)
    End Function


    ''' <summary>
    ''' statistiky obsazenosti podle pokoju
    ''' </summary>
    ''' <param name="Zacatek"></param>
    ''' <param name="Konec"></param>
    ''' <param name="IDPokoje"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function StatistikaObsazenostiPokoju(ByVal Zacatek As Date, ByVal Konec As Date, ByVal IDPokoje As Integer?) As DataTable
        Dim SQl As New StringBuilder
        ' #U holds active stays overlapping the half-open period from Zacatek to Konec, optionally
        ' for one room, and only in operations returned by ProvozyProCteni for Logged. Pohlavi is
        ' null for type 'L' and defaults to 'M' when the client has none.
        SQl.AppendLine("DECLARE @Zacatek as DATE = " & NotNull(Zacatek))
        SQl.AppendLine("DECLARE @Konec as DATE = " & NotNull(Konec))
        SQl.AppendLine("SELECT Ubytovani.ID, Zacatek, Konec, IDPokoje, CASE WHEN IDkTypyUbytovani<>'L' THEN ISNULL(K.Pohlavi,'M') END as Pohlavi, Pristylka ")
        SQl.AppendLine("INTO #U")
        SQl.AppendLine("FROM Ubytovani WITH (NOLOCK)")
        SQl.AppendLine("LEFT JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Klienti K WITH(NOLOCK) ON K.ID=Ubytovani.IDKlienti")
        SQl.AppendLine("WHERE Zacatek<@Konec AND Konec>@Zacatek AND Ubytovani.Zruseno IS NULL" & If(IDPokoje.HasValue, " AND IDPokoje=" & NotNull(IDPokoje.Value), ""))
        SQl.AppendLine("   AND IDProvozyBlok IN (SELECT IDProvoz FROM [" & clsPripojeni.ActualSystemCatalog & "].dbo.ProvozyProCteni(" & Logged & "))")
        ' For each stay, counts the stays in the same room with the same Pristylka flag that
        ' started on or before its start and are still running then. PocetM and PocetZ count only
        ' pairs in which both stays have that gender. The maximum per room is the peak occupancy,
        ' reported separately for regular beds and extra beds. Example: regular stays from the 1st
        ' to the 5th, the 2nd to the 6th and the 3rd to the 4th give the third stay a count of 3,
        ' so Obsazeno is 3.
        SQl.AppendLine("SELECT IDPokoje, MAX(CASE WHEN Pristylka=0 THEN Pocet ELSE 0 END) AS Obsazeno, MAX(CASE WHEN Pristylka=0 THEN PocetM ELSE 0 END) as PocetM, MAX(CASE WHEN Pristylka=0 THEN PocetZ ELSE 0 END) as PocetZ,")
        SQl.AppendLine("				MAX(CASE WHEN Pristylka=1 THEN Pocet ELSE 0 END) AS ObsazenoPrist, MAX(CASE WHEN Pristylka=1 THEN PocetM ELSE 0 END) as PocetMPrist, MAX(CASE WHEN Pristylka=1 THEN PocetZ ELSE 0 END) as PocetZPrist")
        SQl.AppendLine("FROM (SELECT U1.IDPokoje, U1.ID, U1.Pristylka, COUNT(*) as Pocet, ")
        SQl.AppendLine("		COUNT(CASE WHEN U1.Pohlavi='M' AND U2.Pohlavi='M' THEN 1 END) as PocetM,")
        SQl.AppendLine("		COUNT(CASE WHEN U1.Pohlavi='Z' AND U2.Pohlavi='Z' THEN 1 END) as PocetZ")
        SQl.AppendLine("		")
        SQl.AppendLine("	  FROM #U U1")
        SQl.AppendLine("	  INNER JOIN #U U2 ON U1.IDPokoje=U2.IDPokoje AND U2.Zacatek<=U1.Zacatek AND U2.Konec>U1.Zacatek AND U1.Pristylka=U2.Pristylka ")
        SQl.AppendLine("		GROUP BY U1.IDPokoje, U1.ID, U1.Pristylka) T")
        SQl.AppendLine("GROUP BY IDPokoje")
        SQl.AppendLine("ORDER BY IDPokoje ")
        Dim DT As DataTable = RemoteDB.SQL(SQl.ToString)
        ' Grouping by IDPokoje makes the room unique per row, so callers can look up a room's
        ' statistics with Rows.Find.
        DT.PrimaryKey = {DT.Columns("IDPokoje")}
        Return DT
    End Function

#End Region


End Class
