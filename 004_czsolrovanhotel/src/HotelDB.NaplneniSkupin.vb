' Builds and runs T-SQL batches that place accommodation rows (Ubytovani) into groups (Skupiny) of
' an order, generate a group's bed rows, assign or clear rooms, and keep group and order date
' ranges in step with their rows. The Sub methods send their batch through RemoteDB, then pass the
' reloaded rows to TableBasedCollection.UpdateSharedTable so the shared clsUbytovani and
' clsSkupina tables match the database. The Friend functions only return SQL text for a caller to
' run, and two of them read an @ID variable the caller must declare. All of it is compiled only
' when PrislusenstviModul is not defined.
Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.common.clsSQLDatabase
Imports cz.solrovan.sys

Partial Public Class HotelDB
    Inherits DBBase 'musí být

#If Not PrislusenstviModul Then
    ''' <summary>
    ''' Attaches one accommodation to the best-matching non-cancelled group of the order, or to a
    ''' new group built from the accommodation's own values. It then recalculates that group's
    ''' totals and reloads both rows, all in one batch.
    ''' </summary>
    Public Shared Sub VlozUbytovaniDoObjednavky(Ubytovani As clsUbytovani, Objednavka As clsObjednavkaHotel)
        Dim SQL As New StringBuilder
        SQL.AppendLine("DECLARE @IDUbytovani AS INT=" & NotNull(Ubytovani.ID))
        SQL.AppendLine("DECLARE @IDObjednavky as INT=" & NotNull(Objednavka.Objednavka.ID))
        SQL.AppendLine("DECLARE @Logged as INT=" & Logged)
        SQL.AppendLine("DECLARE @IDSkupiny as INT")
        SQL.AppendLine("DECLARE @PoradiPokojeSkupina as INT")
        ' A candidate group must share the accommodation's capacity, block and order. The ranking
        ' picks at most one into #MozneSkupiny.
        SQL.AppendLine("SELECT TOP 1 S.ID")
        SQL.AppendLine("INTO #MozneSkupiny")
        SQL.AppendLine("FROM Skupiny S")
        SQL.AppendLine("CROSS JOIN Ubytovani U")
        SQL.AppendLine("WHERE S.Zruseno IS NULL AND U.ID=@IDUbytovani AND S.IDKapacity=U.IDKapacity AND S.IDProvozyBlok=U.IDProvozyBlok AND S.IDObjednavky=@IDObjednavky")
        ' The rank is the day distance between start dates plus the day distance between end
        ' dates, plus 10 when the group has no live row in the same room. Example: starts 2 days
        ' apart and ends 1 day apart without that room gives 13. When the room is present, CASE
        ' yields NULL, the whole sum is NULL, and SQL Server sorts NULL ahead of any number in
        ' ascending order.
        SQL.AppendLine("ORDER BY ABS(datediff(d,U.Zacatek, S.Zacatek))+ABS(datediff(d,U.Konec, S.Konec))+CASE WHEN NOT EXISTS(SELECT * FROM Ubytovani U2 WHERE U2.IDSkupiny=S.ID AND U2.Zruseno IS NULL AND U2.IDPokoje=U.IDPokoje) THEN 10 END")
        ' A new group starts with zero rooms, persons and price and copies capacity, block, person
        ' type and dates from the accommodation. The recalculation below fills in the counts.
        SQL.AppendLine("IF NOT EXISTS(SELECT * FROM #MozneSkupiny)")
        SQL.AppendLine("BEGIN")
        SQL.AppendLine("   INSERT INTO Skupiny (IDObjednavky, PocetPokoju, PocetOsob, IDKapacity, IDProvozyBlok, IDTypyOsob, Zacatek, Konec, CelkovaCena, Zmenil, Zmeneno)")
        SQL.AppendLine("   OUTPUT inserted.ID INTO #MozneSkupiny")
        SQL.AppendLine("   SELECT @IDObjednavky, 0, 0, IDKapacity, IDProvozyBlok, IDTypyOsob, Zacatek, Konec, 0, @Logged, GetDate()")
        SQL.AppendLine("   FROM Ubytovani U")
        SQL.AppendLine("   WHERE U.ID=@IDUbytovani")
        SQL.AppendLine("END")
        SQL.AppendLine("SELECT @IDSkupiny=ID FROM #MozneSkupiny")
        ' A row already in the group with the same non-null room lends its room order, so both
        ' rows count as one room.
        SQL.AppendLine("SELECT TOP 1 @PoradiPokojeSkupina=PoradiPokojeSkupina")
        SQL.AppendLine("FROM Ubytovani U")
        SQL.AppendLine("WHERE IDSkupiny=@IDSkupiny AND U.IDPokoje=(SELECT IDPokoje FROM Ubytovani WHERE ID=@IDUbytovani) AND U.IDPokoje IS NOT NULL")
        SQL.AppendLine("IF (@PoradiPokojeSkupina IS NULL)")
        SQL.AppendLine("BEGIN")
        ' Otherwise the row takes the next free room order. Example: orders 1 and 2 already used
        ' gives 3, and an empty group gives 1.
        SQL.AppendLine("   SET @PoradiPokojeSkupina=ISNULL((SELECT MAX(PoradiPokojeSkupina)+1 FROM Ubytovani WHERE IDSkupiny=@IDSkupiny),1)")
        SQL.AppendLine("END")
        SQL.AppendLine("UPDATE Ubytovani")
        SQL.AppendLine("SET IDSkupiny=@IDSkupiny, PoradiPokojeSkupina=@PoradiPokojeSkupina, Zmenil=" & NotNull(clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID) & ", Zmeneno=GetDate()")
        SQL.AppendLine("FROM Ubytovani")
        ' The row is updated only when it has no group yet. An already grouped row keeps its
        ' group, but the group is still recalculated and reloaded.
        SQL.AppendLine("WHERE ID=@IDUbytovani AND IDSkupiny IS NULL")
        'prepocteni skupiny
        SQL.AppendLine("IF (@IDSkupiny IS NOT NULL)")
        SQL.AppendLine("BEGIN")
        SQL.AppendLine("   UPDATE S")
        ' The totals come from the group's non-cancelled rows. With no such rows, the LEFT JOIN
        ' leaves NULLs and the counts and price become 0.
        SQL.AppendLine("   SET CelkovaCena=ISNULL(NovaCena,0),")
        SQL.AppendLine("   	PocetOsob=ISNULL(NovyPocetOsob,0), ")
        SQL.AppendLine("   	PocetPokoju=ISNULL(NovyPocetPokoju,0), ")
        ' Group dates only widen to cover the rows. They are never narrowed here.
        SQL.AppendLine("       Zacatek=CASE WHEN Zacatek>NovyZacatek THEN NovyZacatek ELSE Zacatek END,")
        SQL.AppendLine("       Konec=CASE WHEN Konec<NovyKonec THEN NovyKonec ELSE Konec END,")
        SQL.AppendLine("   	Zmeneno=GetDate()")
        SQL.AppendLine("   FROM Skupiny S")
        SQL.AppendLine("   LEFT JOIN (")
        SQL.AppendLine("   	SELECT IDSkupiny, SUM(U.CelkovaCena) as NovaCena,")
        ' Rows of type 'L' are not counted as persons.
        SQL.AppendLine("   		SUM(CASE WHEN U.IDkTypyUbytovani<>'L' THEN 1 ELSE 0 END) as NovyPocetOsob,")
        ' Rows with a room count once per room, and roomless rows count once per room order.
        ' Example: two rows in room 5 plus a roomless row with order 2 give the keys 5, 5 and L2,
        ' so 2 rooms.
        SQL.AppendLine("   		COUNT(DISTINCT CASE WHEN U.IDPokoje IS NULL THEN 'L'+CAST(ISNULL(U.PoradiPokojeSkupina,0) as VARCHAR(20)) ELSE CAST(U.IDPokoje as VARCHAR(20)) END) as NovyPocetPokoju,")
        SQL.AppendLine("           MIN(Zacatek) as NovyZacatek,")
        SQL.AppendLine("           MAX(Konec) as NovyKonec")
        SQL.AppendLine("   	FROM Ubytovani U")
        SQL.AppendLine("   	WHERE U.Zruseno IS NULL AND U.IDSkupiny=@IDSkupiny")
        SQL.AppendLine("   	GROUP BY IDSkupiny) T ON T.IDSkupiny=S.ID")
        ' The group is written only when a value actually changes, so Zmeneno moves only on a real
        ' change.
        SQL.AppendLine("   WHERE (ISNULL(S.CelkovaCena,0)<>ISNULL(NovaCena,0)")
        SQL.AppendLine("   	OR ISNULL(S.PocetPokoju,0)<>ISNULL(NovyPocetPokoju,0)")
        SQL.AppendLine("   	OR ISNULL(S.PocetOsob,0)<>ISNULL(NovyPocetOsob,0)")
        SQL.AppendLine("   	OR S.Zacatek>NovyZacatek")
        SQL.AppendLine("   	OR S.Konec<NovyKonec")
        SQL.AppendLine("       )")
        SQL.AppendLine("   	AND S.ID=@IDSkupiny")
        SQL.AppendLine("END")
        'nacteni do Bazy
        SQL.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers & " AND ID=@IDUbytovani")
        SQL.AppendLine(TableBasedCollection(Of clsSkupina, Integer).LoadCommandForAllMembers & " AND ID=@IDSkupiny")
        ' The batch runs in a transaction with XACT_ABORT, so an error also undoes a newly
        ' inserted group.
        Dim DS = RemoteDB.SQLDS(SQL.ToString, New QueryParams With {.Transaction = True, .XActAbort = True})
        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(DS.Tables(0))
        TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable(DS.Tables(1))
    End Sub

    ''' <summary>
    ''' Returns SQL that sets the order's start and end in the system catalog database to the
    ''' earliest start and latest end of its non-cancelled groups. It writes only when a value
    ''' differs, and a NULL date on the order is compared as the current date.
    ''' </summary>
    Friend Shared Function AktualizujPlatnostObjednavkyDotaz(Skupina As clsSkupina) As String
        Dim SQL As New StringBuilder
        SQL.AppendLine("UPDATE [" & clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky")
        SQL.AppendLine("SET Zacatek=S.MinZac, Konec=S.MaxKon, Zmenil=" & Logged & ", Zmeneno=GetDate()")
        SQL.AppendLine("FROM [" & clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky O")
        SQL.AppendLine("INNER JOIN (SELECT IDObjednavky, MIN(Zacatek) as MinZac, MAX(Konec) as MaxKon ")
        SQL.AppendLine("   FROM Skupiny WHERE Zruseno IS NULL AND IDObjednavky=" & NotNull(Skupina.Objednavka.ID))
        SQL.AppendLine("   GROUP BY IDObjednavky) S ON S.IDObjednavky=O.ID ")
        SQL.AppendLine("WHERE ISNULL(Zacatek, GetDate())<>MinZac OR ISNULL(Konec,GetDate())<>MaxKon")
        Return SQL.ToString
    End Function

    Friend Shared Function UpravPlatnostSkupinyDotaz() As String
        Dim SQL As New StringBuilder
        SQL.AppendLine("UPDATE Skupiny")
        SQL.AppendLine("SET Zacatek=CASE WHEN S.Zacatek>MinZac THEN MinZac ELSE S.Zacatek END, ")
        SQL.AppendLine("   Konec=CASE WHEN S.Konec<MaxKon THEN MaxKon ELSE S.Konec END, ")
        SQL.AppendLine("   Zmenil=" & Logged & ", Zmeneno=GetDate()")
        SQL.AppendLine("FROM Skupiny S")
        SQL.AppendLine("INNER JOIN (SELECT IDSkupiny, MIN(Zacatek) as MinZac, MAX(Konec) as MaxKon ")
        SQL.AppendLine("   FROM Ubytovani ")
        SQL.AppendLine("   WHERE IDSkupiny=@ID")
        SQL.AppendLine("       AND Zacatek IS NOT NULL AND Konec IS NOT NULL AND Zruseno IS NULL")
        SQL.AppendLine("   GROUP BY IDSkupiny) U ON U.IDSkupiny=S.ID ")
        ' Dates only grow here, so a group never shrinks below a range it already had.
        SQL.AppendLine("WHERE Zacatek>MinZac OR Konec<MaxKon")
        SQL.AppendLine("UPDATE U")
        SQL.AppendLine("SET IDProvozyBlok=Sk.IDProvozyBlok, Zmeneno=GetDate(), Zmenil=" & Logged)
        SQL.AppendLine("FROM Ubytovani U")
        SQL.AppendLine("INNER JOIN Skupiny Sk ON Sk.ID=U.IDSkupiny")
        SQL.AppendLine("WHERE U.IDSkupiny=@ID AND U.Zruseno IS NULL AND U.IDPokoje IS NULL AND Sk.IDProvozyBlok<>U.IDProvozyBlok")
        Return SQL.ToString
    End Function

    Friend Shared Function VyplnUbytovaniSkupinyDotaz() As String
        Dim SQL As New StringBuilder
        SQL.AppendLine("DECLARE @IDSkupiny as INT")
        SQL.AppendLine("DECLARE @PocetLuzek as INT")
        SQL.AppendLine("DECLARE @OsobNaPokoj as INT")
        SQL.AppendLine("DECLARE @PocetPokoju as INT")
        SQL.AppendLine("DECLARE @PocetOsob as INT")
        SQL.AppendLine("DECLARE @Pokoj as INT")
        SQL.AppendLine("DECLARE @Luzko as INT")
        ' The bed count per room comes from the price group reached through the group's capacity,
        ' and is 0 when that link is missing.
        SQL.AppendLine("SELECT @PocetLuzek=ISNULL(CS.Luzek,0), ")
        ' Persons per room is rounded up. Example: 5 persons in 2 rooms gives 3.
        SQL.AppendLine("	 @OsobNaPokoj=CEILING(CAST(S.PocetOsob as FLOAT)/S.PocetPokoju),")
        SQL.AppendLine("	 @PocetPokoju=S.PocetPokoju,")
        SQL.AppendLine("	 @PocetOsob=S.PocetOsob, ")
        SQL.AppendLine("    @IDSkupiny=S.ID,")
        SQL.AppendLine("    @Pokoj=1")
        SQL.AppendLine("FROM Skupiny S")
        SQL.AppendLine("LEFT JOIN Kapacity K ON K.ID=S.IDKapacity ")
        SQL.AppendLine("LEFT JOIN CenoveSkupiny CS ON CS.ID=K.IDCenoveSkupiny ")
        SQL.AppendLine("WHERE S.ID=@ID")
        ' The cross joins of sys.objects act only as a row source for numbering 1..N with
        ' IDENTITY. Three joins give enough rows for large room counts.
        SQL.AppendLine("SELECT TOP (@PocetPokoju) identity(int,1,1) ID")
        SQL.AppendLine("INTO #PPS")
        SQL.AppendLine("FROM sys.objects s1")
        SQL.AppendLine("CROSS JOIN sys.objects s2")
        SQL.AppendLine("CROSS JOIN sys.objects s3")
        SQL.AppendLine("")
        SQL.AppendLine("SELECT TOP (@PocetLuzek) identity(int,1,1) ID")
        SQL.AppendLine("INTO #PL")
        SQL.AppendLine("FROM sys.objects s1")
        SQL.AppendLine("CROSS JOIN sys.objects s2")
        ' A bed is 'R' below the per-room figure, and at that figure only in the first rooms after
        ' the rounding excess is taken off. The rest are 'L'. Example: 5 persons, 2 rooms, 3 beds
        ' gives a per-room figure of 3 and an excess of 1, so room 1 is R R R and room 2 is R R L.
        SQL.AppendLine("SELECT #PPS.ID as PoradiPokojeSkupina, CASE WHEN #PL.ID<@OsobNaPokoj OR (#PL.ID=@OsobNaPokoj AND #PPS.ID<=@PocetPokoju-(@OsobNaPokoj*@PocetPokoju-@PocetOsob)) THEN  'R' ELSE 'L' END as IDkTypyUbytovani")
        SQL.AppendLine("INTO #Polozky")
        SQL.AppendLine("FROM #PPS")
        SQL.AppendLine("CROSS JOIN #PL")

        SQL.AppendLine("CREATE TABLE #NovaUbytovani (ID INT)")
        SQL.AppendLine("INSERT INTO Ubytovani (IDSkupiny, IDTypyOsob, IDProvozyBlok, IDKapacity, PoradiPokojeSkupina, Zacatek, Konec, Cena, MesicniCeny, IDkTypyUbytovani, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
        SQL.AppendLine("OUTPUT inserted.ID INTO #NovaUbytovani")
        ' Rows are inserted with price 0 and the group's dates, ordered by room and then 'R'
        ' before 'L'. Their IDs are captured in #NovaUbytovani for the steps below.
        SQL.AppendLine("SELECT TOP 100 Percent S.ID as IDSkupiny, S.IDTypyOsob, S.IDProvozyBlok, S.IDKapacity, P.PoradiPokojeSkupina, S.Zacatek, S.Konec, 0 as Cena,")
        SQL.AppendLine("	0 as MesicniCeny, P.IDkTypyUbytovani, " & NotNull(DBBase.Logged) & ", GETDATE() as Zadano, " & NotNull(DBBase.Logged) & ", GETDATE() as Zmeneno")
        SQL.AppendLine("FROM #Polozky P")
        SQL.AppendLine("CROSS JOIN Skupiny S")
        SQL.AppendLine("WHERE S.ID=@IDSkupiny")
        SQL.AppendLine("ORDER BY PoradiPokojeSkupina, IDkTypyUbytovani DESC")
        SQL.AppendLine("UPDATE Ubytovani")
        ' Prices are computed per new row by dbo.VypoctiCenuUbytovani over its dates and rounded
        ' to the configured number of decimal places.
        SQL.AppendLine("SET Cena=ROUND(dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, U.Konec)," & NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & "), Zmeneno=GetDate()")
        SQL.AppendLine("FROM Ubytovani U")
        SQL.AppendLine("INNER JOIN #NovaUbytovani NU ON NU.ID=U.ID")
        ' Automatic services are added only for the rows inserted by this batch.
        SQL.AppendLine(AutomatickeSluzbyVlozeniDotaz("GetDate()", "U.ID IN (SELECT ID FROM #NovaUbytovani)"))
        Return SQL.ToString
    End Function

    ''' <summary>
    ''' Sets the room of every non-cancelled row at one room order of the group. When Pokoj is
    ''' Nothing, the room is cleared to NULL instead. The changed rows are then reloaded into the
    ''' shared table.
    ''' </summary>
    Friend Shared Sub SkupinaNastavPokoj(Skupina As clsSkupina, Pokoj As clsPokoj, PoradiPokojeSkupina As Integer)
        Dim SQL As New StringBuilder
        SQL.AppendLine("DECLARE @Temp TABLE (ID INTEGER)")
        SQL.AppendLine("UPDATE Ubytovani")
        Dim Pok As String = "NULL"
        If Pokoj IsNot Nothing Then Pok = Pokoj.ID
        SQL.AppendLine("SET IDPokoje=" & Pok & ", Zmenil=" & DBBase.Logged & ", Zmeneno=GetDate()")
        ' The OUTPUT list limits the reload to exactly the rows this UPDATE touched.
        SQL.AppendLine("OUTPUT inserted.ID INTO @Temp")
        SQL.AppendLine("FROM Ubytovani")
        SQL.AppendLine("WHERE IDSkupiny=" & NotNull(Skupina.ID) & " AND PoradiPokojeSkupina=" & NotNull(PoradiPokojeSkupina) & " AND Zruseno IS NULL")
        SQL.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM @Temp)")
        Dim Tabulka = RemoteDB.SQL(SQL.ToString)
        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(Tabulka)
    End Sub

    ''' <summary>
    ''' Clears the room on every row of the group, cancelled rows included, and reloads the rows it
    ''' changed into the shared table.
    ''' </summary>
    Friend Shared Sub OdstranVsechnyPokojeVeSkupine(Skupina As clsSkupina)
        Dim SQL As New StringBuilder
        SQL.AppendLine("CREATE TABLE #Temp (ID INTEGER)")
        SQL.AppendLine("UPDATE Ubytovani")
        SQL.AppendLine("SET IDPokoje=NULL, Zmenil=" & DBBase.Logged & ", Zmeneno=GetDate()")
        SQL.AppendLine("OUTPUT inserted.ID INTO #Temp")
        SQL.AppendLine("FROM Ubytovani")
        SQL.AppendLine("WHERE IDSkupiny=" & NotNull(Skupina.ID))
        SQL.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM #Temp)")
        Dim Tabulka = RemoteDB.SQL(SQL.ToString)
        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(Tabulka)
    End Sub
#End If
End Class
