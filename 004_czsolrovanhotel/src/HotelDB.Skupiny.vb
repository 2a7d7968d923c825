' Builds T-SQL batches as text for work on Skupiny and Ubytovani rows and runs each through
' HotelDB.RemoteDB. Each method puts one whole batch together in a StringBuilder, inlining values
' through NotNull and Logged, so temp tables made early in a batch stay visible to its later
' statements. Results come back in one of two ways: as a DataTable returned to the caller, or as
' rows fed to TableBasedCollection.UpdateSharedTable so cached objects match the database. Where a
' batch returns no changed rows, UpdateSharedTable is called without arguments.
Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Public Class HotelDB
   Inherits DBBase

   ''' <summary>
   ''' Collects the IDs of 'U' stays that have a client, are not cancelled, ended before today and
   ''' ended within the last 30 days, and that are directly followed by another uncancelled 'U' stay
   ''' of the same client. It then appends the billing queries for those IDs. Everything runs as one
   ''' batch, so #KVyuctovani is still in scope for the appended queries.
   ''' </summary>
   Friend Shared Sub VyuctovaniDriveKoncicichUbytovaniSNavazujicim(IDUlohyLogy As Integer)
      Dim Parametry As ParametryVyuctovani
      Dim sb As New StringBuilder

      Dim catalog As String = clsPripojeni.ActualSystemCatalog
      sb.AppendLine("SELECT U.ID")
      sb.AppendLine("INTO #KVyuctovani")
      sb.AppendLine("FROM Ubytovani U")
      ' A stay qualifies only if the follow-on stay starts on exactly the same date the first one
      ' ends. A stay ending on day D matches one starting on D, but not one starting on D+1.
      sb.AppendLine("INNER JOIN Ubytovani U2 ON U2.IDKlienti=U.IDKlienti AND U2.Zacatek=U.Konec AND U2.Zruseno IS NULL")
      sb.AppendLine("WHERE U.Konec<cast(getdate() as date) AND U.Zruseno IS NULL AND U.IDkTypyUbytovani='U' AND U2.IDkTypyUbytovani='U' AND U.IDKlienti IS NOT NULL")
      ' The two bounds differ: the upper one compares with today's date only, while the lower one
      ' compares with the current time minus 30 days. So a Konec exactly 30 days back, at
      ' midnight, is earlier than that moment and is excluded.
      sb.AppendLine("AND U.Konec>dateadd(d,-30,getdate())")
      Parametry = New ParametryVyuctovani With {.ZesplatnitVse = False, .SplatneIhned = False, .NastavitKauciNa = -1D, .MergeResultsBack = False}
      ' The same filter text and Parametry instance go to both builders, so accommodation and
      ' services are billed for the same set of stays.
      sb.AppendLine(VyuctujUbytovaniDotaz("U.ID IN (SELECT ID FROM #KVyuctovani)", Today, Parametry))
      sb.AppendLine(VyuctujSluzbyDotaz("U.ID IN (SELECT ID FROM #KVyuctovani)", Today, Parametry, "VS"))
      HotelDB.RemoteDB.SQL(sb.ToString)

   End Sub


   ''' <summary>
   ''' First changes the amounts on the linked Pohledavka, then stores the ID of the Pohledavka
   ''' returned by that call, together with the total. For example, 300 cash plus 200 invoice is
   ''' stored as Castka 500.
   ''' </summary>
   Friend Shared Sub ZmenCastkuVyuctovaniUbytovani(ByVal Vyuctovani As clsVyuctovaniUbytovani, CastkaHotove As Decimal, CastkaFaktura As Decimal)
      Dim tb As DataTable
      Dim Pohledavka As clsPohledavka = Vyuctovani.Pohledavka.ZmenCastkuPohledavky(CastkaHotove, CastkaFaktura)
      Dim sb As New StringBuilder

      sb.AppendLine("UPDATE VyuctovaniUbytovani")
      sb.AppendLine("SET IDPohledavky=" & NotNull(Pohledavka.ID) & ", Castka=" & NotNull(CastkaHotove + CastkaFaktura) & " ,Zmeneno=GetDate(),Zmenil=" & Logged)
      ' In T-SQL the OUTPUT clause of an UPDATE comes after SET and before WHERE. It returns the
      ' updated row so the shared collection can be refreshed without a second query.
      sb.AppendLine("OUTPUT inserted.*")
      sb.AppendLine("WHERE ID=" & Vyuctovani.ID)
      tb = HotelDB.RemoteDB.SQL(sb.ToString)

      TableBasedCollection(Of clsVyuctovaniUbytovani, Integer).UpdateSharedTable(tb)

   End Sub

   ''' <summary>
   ''' Works the same way as ZmenCastkuVyuctovaniUbytovani, but updates VyuctovaniSluzeb and
   ''' refreshes the clsVyuctovaniSluzby collection.
   ''' </summary>
   Friend Shared Sub ZmenCastkuVyuctovaniSluzby(Vyuctovani As clsVyuctovaniSluzby, CastkaHotove As Decimal, CastkaFaktura As Decimal)
      Dim tb As DataTable
      Dim Pohledavka As clsPohledavka = Vyuctovani.Pohledavka.ZmenCastkuPohledavky(CastkaHotove, CastkaFaktura)
      Dim sb As New StringBuilder

      sb.AppendLine("UPDATE VyuctovaniSluzeb")
      sb.AppendLine("SET IDPohledavky=" & NotNull(Pohledavka.ID) & ", Castka=" & NotNull(CastkaHotove + CastkaFaktura) & ", Zmeneno=GetDate(),Zmenil=" & Logged)
      sb.AppendLine("OUTPUT inserted.*")
      sb.AppendLine("WHERE ID=" & Vyuctovani.ID)
      tb = HotelDB.RemoteDB.SQL(sb.ToString)

      TableBasedCollection(Of clsVyuctovaniSluzby, Integer).UpdateSharedTable(tb)
   End Sub

   ''' <summary>
   ''' Cancels a group together with its active stays, unless any of those stays has type 'O' or
   ''' 'U'. Returns -1 when it is blocked. Otherwise it returns the number of stays cancelled plus
   ''' the number of Skupiny rows updated. For example, three 'R' stays give 3 + 1 = 4, and a group
   ''' with no active stays gives 0 + 1 = 1.
   ''' </summary>
   Friend Shared Function ZrusSkupinu(Skupina As clsSkupina) As Integer

      Dim sb As New StringBuilder
      sb.AppendLine("DECLARE @Zmenil smallint=" & NotNull(clsJadroISKAM.GetJadro().PrihlasenyUzivatel.ID))
      sb.AppendLine("DECLARE @IDSkupiny int=" & NotNull(Skupina.ID))
      sb.AppendLine("")
      sb.AppendLine("SELECT U.*")
      sb.AppendLine("INTO #Tmp")
      sb.AppendLine("FROM Ubytovani U ")
      ' #Tmp snapshots the active stays before any update, so the type check and the cancel UPDATE
      ' both work on the same set.
      sb.AppendLine("WHERE IDSkupiny=@IDSkupiny AND Zruseno IS NULL")
      sb.AppendLine("")
      sb.AppendLine("DECLARE @PocetZmen int=-1")
      sb.AppendLine("")
      sb.AppendLine("IF NOT EXISTS(SELECT * FROM #Tmp WHERE IDkTypyUbytovani IN ('O','U'))")
      sb.AppendLine("BEGIN")
      sb.AppendLine("	UPDATE Ubytovani")
      sb.AppendLine("	SET Zmenil=@Zmenil,Zmeneno=GETDATE(),IDUzivateleZrusil=@Zmenil,Zruseno=GETDATE()")
      sb.AppendLine("	FROM Ubytovani U")
      sb.AppendLine("	INNER JOIN #Tmp T ON T.ID=U.ID ")
      sb.AppendLine("	")
      ' @@ROWCOUNT must be read directly after each UPDATE. Any statement placed in between would
      ' reset it and corrupt the returned count.
      sb.AppendLine("	SET @PocetZmen=@@ROWCOUNT ")
      sb.AppendLine("	")
      sb.AppendLine("	UPDATE Skupiny ")
      sb.AppendLine("	SET IDUzivateleZrusil=@Zmenil,Zmenil=@Zmenil,Zmeneno=GETDATE(),Zruseno=GETDATE()")
      sb.AppendLine("	WHERE Skupiny.ID=@IDSkupiny ")
      sb.AppendLine("	")
      sb.AppendLine("	SET @PocetZmen=@@ROWCOUNT+@PocetZmen")
      sb.AppendLine("END")
      sb.AppendLine("")
      sb.AppendLine("SELECT @PocetZmen")

      ' The batch ends with a single SELECT, so the result is the first column of the first row.
      Return CInt(RemoteDB.SQL(sb.ToString).Rows(0)(0))

   End Function


   ''' <summary>
   ''' Returns every column of the uncancelled groups of the order. If there are none, the table is
   ''' empty.
   ''' </summary>
   Friend Shared Function DejSkupinyObjednavky(Objednavka As clsObjednavka) As DataTable

      Dim sb As New StringBuilder

      sb.AppendLine("SELECT S.* ")
      sb.AppendLine("FROM Skupiny S ")
      sb.AppendLine("WHERE S.Zruseno IS NULL AND S.IDObjednavky = " & NotNull(Objednavka.ID))
      sb.AppendLine("")

      Return RemoteDB.SQL(sb.ToString)

   End Function


   ''' <summary>
   ''' Counts the free rooms that match the group's capacity and block, then inserts one room slot
   ''' of 'R' stays with price 0 and recalculates their prices. The insert happens whatever the
   ''' count is. Returns True only when at least one room was free before the insert.
   ''' </summary>
   Friend Shared Function PridatPokojDoSkupiny(Skupina As clsSkupina) As Boolean
      Dim DS As DataSet
      Dim NavratKod As Integer
      Dim sb As New StringBuilder

      sb.AppendLine("BEGIN TRAN")
      sb.AppendLine("DECLARE @Zmenil smallint=" & NotNull(clsJadroISKAM.GetJadro().PrihlasenyUzivatel.ID))
      sb.AppendLine("DECLARE @IDSkupiny int=" & NotNull(Skupina.ID))
      sb.AppendLine("DECLARE @Zacatek DATE=" & NotNull(Skupina.Zacatek))
      sb.AppendLine("DECLARE @Konec DATE=" & NotNull(Skupina.Konec))
      sb.AppendLine("DECLARE @IDKapacity INT=" & NotNull(Skupina.Kapacita.ID))
      sb.AppendLine("DECLARE @Blok SMALLINT=" & NotNull(Skupina.ProvozBlok.ID))
      sb.AppendLine("DECLARE @IDTypyOsob SMALLINT=" & NotNull(Skupina.TypOsoby.ID))
      sb.AppendLine("DECLARE @Luzek SMALLINT=" & NotNull(Skupina.Kapacita.CenovaSkupina.Luzek.Value))
      sb.AppendLine("DECLARE @VolnychPokoju INT, @PoradiPokoje SMALLINT, @Citac SMALLINT=0")
      sb.AppendLine("CREATE TABLE #Ubyt (ID INT)")
      sb.AppendLine("")
      sb.AppendLine("SELECT @VolnychPokoju=COUNT(*)")
      sb.AppendLine("FROM(")
      ' A room counts as free when dbo.ObsazenoNaPokoji returns 0 for the group's dates.
      sb.AppendLine("	SELECT P.ID, dbo.ObsazenoNaPokoji(P.ID, @Zacatek, @Konec) AS Obsaz")
      sb.AppendLine("	FROM Pokoje P")
      ' Both bounds are strict, so an out-of-service period ending on @Zacatek, or starting on
      ' @Konec, does not block the room.
      sb.AppendLine("   LEFT JOIN ObdobiMimoProvozPokoju OMPP ON OMPP.Zruseno IS NULL AND OMPP.IDPokoje = P.ID AND OMPP.Konec>@Zacatek AND OMPP.Zacatek<@Konec --mimo provoz")
      ' The LEFT JOIN combined with OMPP.ID IS NULL keeps only the rooms that have no overlapping
      ' out-of-service period.
      sb.AppendLine("	WHERE P.IDKapacity=@IDKapacity AND P.IDProvozyBlok=@Blok AND OMPP.ID IS NULL AND P.Zruseno IS NULL) POK")
      sb.AppendLine("WHERE POK.Obsaz=0")
      sb.AppendLine("")
      ' If the group has no stays, @PoradiPokoje stays NULL and the room order then starts at 1.
      sb.AppendLine("SELECT TOP(1) @PoradiPokoje=PoradiPokojeSkupina")
      sb.AppendLine("FROM Ubytovani")
      sb.AppendLine("WHERE IDSkupiny=@IDSkupiny")
      sb.AppendLine("ORDER BY PoradiPokojeSkupina DESC")
      sb.AppendLine("")
      ' With existing room orders 1 to 3 the new slot gets 4. Every bed inserted below shares this
      ' one number, so together they form one room.
      sb.AppendLine("SET @PoradiPokoje=ISNULL(@PoradiPokoje,0)+1")
      sb.AppendLine("")
      ' The INSERT below makes one stay per row of #Numbers, which is sized from the price group's
      ' Luzek value.
      sb.AppendLine(DBBase.VytvorNumbersTabulku("#Numbers", Skupina.Kapacita.CenovaSkupina.Luzek.Value))
      sb.AppendLine("INSERT INTO Ubytovani (IDSkupiny, IDTypyOsob, IDProvozyBlok, IDKapacity, PoradiPokojeSkupina, Pristylka, Zacatek, Konec, Cena,")
      sb.AppendLine("	IDkTypyUbytovani, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
      ' The new IDs are captured in #Ubyt so the price update and the final reload touch only
      ' these stays.
      sb.AppendLine("OUTPUT inserted.ID INTO #Ubyt	")
      sb.AppendLine("SELECT @IDSkupiny, @IDTypyOsob, @Blok, @IDKapacity, @PoradiPokoje, 0, @Zacatek, @Konec, 0, 'R', @Zmenil, GETDATE(), @Zmenil, GETDATE()")
      sb.AppendLine("FROM #Numbers")
      sb.AppendLine("")
      sb.AppendLine("UPDATE Ubytovani")
      sb.AppendLine("SET Cena=NovaCena, Zmeneno=GetDate()")
      ' Prices are rounded to the configured number of places, for example 1234.567 at 2 places
      ' becomes 1234.57. Only rows whose price actually changes are updated.
      sb.AppendLine("FROM (SELECT U.ID, ROUND(dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, U.Konec)," & NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & ") as NovaCena")
      sb.AppendLine("       FROM Ubytovani U")
      sb.AppendLine("   WHERE U.ID IN (SELECT ID FROM #Ubyt)) T")
      sb.AppendLine("INNER JOIN Ubytovani U ON U.ID=T.ID AND U.Cena<>T.NovaCena")
      sb.AppendLine("")
      sb.AppendLine("")
      ' @VolnychPokoju was counted before the insert, so this reports whether a room was free for
      ' the new slot.
      sb.AppendLine("IF @VolnychPokoju > 0")
      sb.AppendLine("	SELECT 1 AS NavratKod")
      sb.AppendLine("ELSE")
      sb.AppendLine("	SELECT 0 AS NavratKod")
      sb.AppendLine("COMMIT TRAN")
      ' The reload comes after COMMIT and gives the second result set. The return code SELECT
      ' gives the first, because the INSERT and the UPDATEs return no rows. This order is what
      ' makes Tables(0) and Tables(1) below correct.
      sb.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM #Ubyt)")
      NavratKod = 0
      DS = RemoteDB.SQLDS(sb.ToString, New clsSQLDatabase.QueryParams())
      TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(DS.Tables(1))
      TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable()
      ' A DBNull return code is treated as 0, which means False.
      If Not IsDBNull(DS.Tables(0).Rows(0)("NavratKod")) Then
         NavratKod = CInt(DS.Tables(0).Rows(0)("NavratKod"))
      End If
      If NavratKod = 1 Then 'mam volny pokoj
         Return True
      Else
         Return False
      End If
   End Function


   ''' <summary>
   ''' Assigns a room to one unassigned room slot from the groups whose IDs are given as
   ''' comma-separated text in IDSkupin. Candidates are the active stays with the room's capacity
   ''' and block. The room is set only if it has no active stay and no out-of-service period
   ''' overlapping the chosen slot's dates. Only the rows that were assigned are loaded into the
   ''' shared collection.
   ''' </summary>
   Friend Shared Sub PridejPokojDoSkupin(Pokoj As clsPokoj, IDSkupin As String)

      Dim tb As DataTable
      Dim sb As New StringBuilder

      sb.AppendLine("DECLARE @IDPokoje INT = " & NotNull(Pokoj.ID))
      sb.AppendLine("DECLARE @IDKapacity INT = " & NotNull(Pokoj.Kapacita.ID))
      sb.AppendLine("DECLARE @IDBlok INT = " & NotNull(Pokoj.ProvozBlok.ID))
      sb.AppendLine("")
      sb.AppendLine("DECLARE @MAXZacatek DATE")
      sb.AppendLine("DECLARE @MINKonec DATE")
      sb.AppendLine("")
      sb.AppendLine("SELECT *")
      sb.AppendLine("INTO #TmpUbyt")
      sb.AppendLine("FROM Ubytovani U")
      sb.AppendLine("WHERE IDKapacity = @IDKapacity AND IDProvozyBlok = @IDBlok AND Zruseno IS NULL ")
      sb.AppendLine("	AND IDSkupiny IN (" & IDSkupin & ") AND IDPokoje IS NULL")
      sb.AppendLine("")
      ' This gives the window that all candidate stays have in common. If #TmpUbyt is empty, both
      ' values are NULL, the checks below match nothing, and in the end no row is updated.
      sb.AppendLine("SELECT @MAXZacatek = MAX(Zacatek), @MINKonec = MIN(Konec)")
      sb.AppendLine("FROM #TmpUbyt")
      sb.AppendLine("")
      sb.AppendLine("IF NOT EXISTS (SELECT * FROM Ubytovani ")
      sb.AppendLine("				WHERE IDPokoje = @IDPokoje AND Zacatek < @MINKonec AND Konec > @MAXZacatek AND Zruseno IS NULL)")
      sb.AppendLine("	AND NOT EXISTS (SELECT * FROM ObdobiMimoProvozPokoju OMPP")
      sb.AppendLine("				WHERE Zruseno IS NULL AND IDPokoje = @IDPokoje AND Zacatek < @MINKonec AND Konec > @MAXZacatek)")
      sb.AppendLine("BEGIN")
      sb.AppendLine("   DECLARE @ZacatekUbyt DATE")
      sb.AppendLine("	DECLARE @KonecUbyt DATE")
      sb.AppendLine("	CREATE TABLE #TmpZmena (IDKapacity INT, PoradiPokojeSkupina INT, IDSkupiny INT)")
      sb.AppendLine("")
      ' Takes the span of this room's existing stays that fall within the candidates' overall date
      ' range.
      sb.AppendLine("	SELECT  @ZacatekUbyt = MIN(Zacatek), @KonecUbyt = MAX(Konec)")
      sb.AppendLine("	FROM Ubytovani U")
      sb.AppendLine("	WHERE IDPokoje = @IDPokoje AND IDKapacity = @IDKapacity AND IDProvozyBlok = @IDBlok")
      sb.AppendLine("	AND Zacatek < (SELECT MAX(Konec) FROM #TmpUbyt) AND Konec > (SELECT MIN(Zacatek) FROM #TmpUbyt) ")
      sb.AppendLine("")
      ' When an out-of-service period overlaps that span, or the room has no such stays, the
      ' window becomes the intersection of the overlapping out-of-service periods instead.
      sb.AppendLine("	IF EXISTS (SELECT * FROM ObdobiMimoProvozPokoju WHERE Zruseno IS NULL AND IDPokoje = @IDPokoje AND Zacatek < @KonecUbyt AND Konec > @ZacatekUbyt) OR @ZacatekUbyt IS NULL OR @KonecUbyt IS NULL")
      sb.AppendLine("	BEGIN")
      sb.AppendLine("		SELECT @ZacatekUbyt =MAX(Zacatek), @KonecUbyt = MIN(Konec)")
      sb.AppendLine("		FROM ObdobiMimoProvozPokoju WHERE Zruseno IS NULL AND IDPokoje =@IDPokoje AND Zacatek < (SELECT MAX(Konec) FROM #TmpUbyt) AND Konec > (SELECT MIN(Zacatek) FROM #TmpUbyt)")
      sb.AppendLine("	END")
      sb.AppendLine("")
      sb.AppendLine("	INSERT INTO #TmpZmena (IDKapacity, PoradiPokojeSkupina, IDSkupiny)")
      sb.AppendLine("	SELECT TOP 1 TU.IDKapacity, TU.PoradiPokojeSkupina, TU.IDSkupiny")
      sb.AppendLine("	FROM #TmpUbyt TU")
      ' The -1 and +1 day shifts treat end dates as exclusive. With window 10–15 and slot 15–18,
      ' all four tests pass and the slot is chosen. If the window is NULL, every NOT BETWEEN is
      ' unknown and no row is picked.
      sb.AppendLine("	WHERE TU.Zacatek NOT BETWEEN @ZacatekUbyt AND DATEADD(d, -1, @KonecUbyt) AND TU.Konec NOT BETWEEN DATEADD(d, 1, @ZacatekUbyt) AND @KonecUbyt")
      sb.AppendLine("        AND @ZacatekUbyt NOT BETWEEN TU.Zacatek AND DATEADD(d, -1, TU.Konec) AND @KonecUbyt NOT BETWEEN DATEADD(d, 1, TU.Zacatek) AND TU.Konec")
      sb.AppendLine("")
      ' When no slot fits around the window, the fallback takes the lowest group ID and room
      ' order.
      sb.AppendLine("	IF NOT EXISTS (SELECT * FROM #TmpZmena)")
      sb.AppendLine("	BEGIN")
      sb.AppendLine("	    INSERT INTO #TmpZmena (IDKapacity, PoradiPokojeSkupina, IDSkupiny)")
      sb.AppendLine("	    SELECT TOP 1 TU.IDKapacity, TU.PoradiPokojeSkupina, TU.IDSkupiny")
      sb.AppendLine("	    FROM #TmpUbyt TU")
      sb.AppendLine("	    ORDER BY IDSkupiny, PoradiPokojeSkupina")
      sb.AppendLine("   END")
      sb.AppendLine("")
      ' Pulls every stay of the chosen slot, meaning all of its beds, so they all get the same
      ' room.
      sb.AppendLine("	SELECT U.*")
      sb.AppendLine("	INTO #Tmp")
      sb.AppendLine("	FROM #TmpUbyt U")
      sb.AppendLine("	INNER JOIN #TmpZmena Z ON Z.IDKapacity = U.IDKapacity AND U.PoradiPokojeSkupina = Z.PoradiPokojeSkupina AND U.IDSkupiny = Z.IDSkupiny")
      sb.AppendLine("")
      ' The conflict check is repeated over the chosen slot's full date span, not the common
      ' window used earlier.
      sb.AppendLine("	IF NOT EXISTS (SELECT * FROM Ubytovani WHERE IDPokoje = @IDPokoje AND Zacatek < (SELECT MAX(Konec) FROM #Tmp) AND Konec > (SELECT MIN(Zacatek) FROM #Tmp) AND Zruseno IS NULL)")
      sb.AppendLine("		AND NOT EXISTS (SELECT * FROM ObdobiMimoProvozPokoju WHERE Zruseno IS NULL AND IDPokoje = @IDPokoje AND Zacatek < (SELECT MAX(Konec) FROM #Tmp) AND Konec > (SELECT MIN(Zacatek) FROM #Tmp))")
      sb.AppendLine("	BEGIN")
      sb.AppendLine("		UPDATE U")
      sb.AppendLine("		SET IDPokoje = @IDPokoje, Zmeneno = GETDATE(), Zmenil = " & DBBase.Logged)
      sb.AppendLine("		FROM Ubytovani U")
      sb.AppendLine("		INNER JOIN #Tmp T ON T.ID = U.ID ")
      sb.AppendLine()
      ' This reload sits inside the BEGIN block, so a result set comes back only when the UPDATE
      ' ran.
      sb.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM #Tmp)")
      sb.AppendLine("")
      sb.AppendLine("	END")
      sb.AppendLine("END")
      sb.AppendLine("")

      tb = RemoteDB.SQL(sb.ToString)
      ' The shared table is refreshed only when some stays were actually assigned.
      If tb.Rows.Count > 0 Then TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(tb)

   End Sub


   ''' <summary>
   ''' Copies the group row with zero counts, moves the listed stays into the copy, and renumbers
   ''' the copy's room slots. It then recalculates prices in both groups and returns the new group
   ''' from the shared collection. Transaction together with XActAbort makes the whole batch commit
   ''' or roll back as one unit.
   ''' </summary>
   Friend Shared Function VytvorNovouSkupinuSUbytovanimi(Skupina As clsSkupina, UbytovaniIDs As List(Of Integer)) As clsSkupina

      Dim Sql As DataTable
      Dim sb As New StringBuilder
      Dim IDUbytovani As String = String.Join(",", UbytovaniIDs)

      sb.AppendLine("DECLARE @IDSkupiny AS INT=" & Skupina.ID)
      sb.AppendLine("DECLARE @Logged AS SMALLINT=" & Logged)
      sb.AppendLine("DECLARE @IDNovaSkupina AS INT")
      sb.AppendLine("")
      sb.AppendLine("")
      sb.AppendLine("INSERT INTO Skupiny(IDObjednavky, PocetPokoju, PocetOsob, IDKapacity, IDProvozyBlok, IDTypyOsob, Zacatek, Konec, Zmenil, Zmeneno)")
      sb.AppendLine("SELECT IDObjednavky, 0, 0, IDKapacity, IDProvozyBlok, IDTypyOsob, Zacatek, Konec, @Logged, GETDATE()")
      sb.AppendLine("FROM Skupiny")
      sb.AppendLine("WHERE ID=@IDSkupiny")
      sb.AppendLine("")
      ' SCOPE_IDENTITY returns the identity produced by the INSERT in this batch's scope.
      sb.AppendLine("SELECT @IDNovaSkupina=SCOPE_IDENTITY()")
      sb.AppendLine("")
      sb.AppendLine("UPDATE Ubytovani")
      sb.AppendLine("SET IDSkupiny=@IDNovaSkupina, Zmenil=@Logged, Zmeneno=GETDATE()")
      sb.AppendLine("WHERE ID IN (" & IDUbytovani & ")")
      sb.AppendLine("")
      ' Maps each distinct old room order to a sequential number, so old orders 2 and 5 become 1
      ' and 2. Beds that shared a slot keep sharing it.
      sb.AppendLine("SELECT DISTINCT IDENTITY(int,1,1) as NovePoradiPokojeSkupina, PoradiPokojeSkupina")
      sb.AppendLine("INTO #NovePoradiNovaSkupina")
      sb.AppendLine("FROM Ubytovani U")
      sb.AppendLine("WHERE IDSkupiny=@IDNovaSkupina")
      sb.AppendLine("UPDATE U")
      sb.AppendLine("SET PoradiPokojeSkupina=NP.NovePoradiPokojeSkupina, Zmeneno=GetDate()")
      sb.AppendLine("FROM Ubytovani U")
      sb.AppendLine("INNER JOIN #NovePoradiNovaSkupina NP ON NP.PoradiPokojeSkupina=U.PoradiPokojeSkupina")
      ' Only rows whose number actually changes are touched.
      sb.AppendLine("WHERE IDSkupiny=@IDNovaSkupina AND U.PoradiPokojeSkupina<>NP.NovePoradiPokojeSkupina")
      'prepocet cien pre ubytovania v povodnej skupine a vytvorenej skupine
      sb.AppendLine("SELECT ID, dbo.VypoctiCenuUbytovani(ID, Zacatek, Konec) as NovaCena")
      sb.AppendLine("INTO #NoveCeny")
      sb.AppendLine("FROM Ubytovani U")
      ' Cancelled stays and 'L' stays are left out of the price recalculation.
      sb.AppendLine("WHERE U.IDSkupiny IN (@IDNovaSkupina,@IDSkupiny) AND U.Zruseno IS NULL AND U.IDkTypyUbytovani<>'L'")
      sb.AppendLine("UPDATE U")
      sb.AppendLine("SET Cena=NovaCena, Zmeneno=GetDate(), Zmenil=@Logged")
      sb.AppendLine("FROM Ubytovani U")
      sb.AppendLine("INNER JOIN #NoveCeny NC ON NC.ID=U.ID")
      sb.AppendLine("WHERE NC.NovaCena<>U.Cena")
      sb.AppendLine("")
      sb.AppendLine("SELECT @IDNovaSkupina AS ID")

      ' Both collections are refreshed without arguments because the batch returns only the new
      ' ID, not the changed rows.
      Sql = RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams With {.Transaction = True, .XActAbort = True})
      TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable()
      TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable()
      If Sql IsNot Nothing AndAlso (Sql.Rows.Count > 0) Then
         Return TableBasedCollection(Of clsSkupina, Integer).GetItem(CInt(Sql.Rows(0)("ID")))
      Else
         Return Nothing
      End If
   End Function


   ''' <summary>
   ''' Keeps the summary without the per-night price columns.
   ''' </summary>
   Friend Shared Function DejPolozkySkupiny(ObjednavkaHotel As clsObjednavkaHotel, WherePohledavky As String) As DataTable
      Return DejPolozkySkupiny(ObjednavkaHotel, WherePohledavky, False)
   End Function

   ''' <summary>
   ''' Summarises an order's stays into rows of person count and room count per date range, person
   ''' type and capacity. If WherePohledavky is empty, the dates come from Ubytovani. Otherwise they
   ''' come from uncancelled VyuctovaniUbytovani rows whose Pohledavky match that raw SQL condition.
   ''' </summary>
   Friend Shared Function DejPolozkySkupiny(ObjednavkaHotel As clsObjednavkaHotel, WherePohledavky As String, SCenouZaNoc As Boolean) As DataTable
      Dim sb As New StringBuilder

      sb.AppendLine("DECLARE @Objednavka as INT = " & clsSQLDatabase.NotNull(ObjednavkaHotel.Objednavka.ID))

      If WherePohledavky = "" Then
         ' A stay without a room is keyed as -IDSkupiny*1000-PoradiPokojeSkupina, so group 12,
         ' slot 3 gives -12003. This way the beds of one unassigned slot are counted as a single
         ' room.
         sb.AppendLine("SELECT COUNT(*) AS PocetOsob, COUNT(DISTINCT ISNULL(U.IDPokoje,-U.IDSkupiny*1000-U.PoradiPokojeSkupina)) AS PocetPokoju, U.Zacatek, U.Konec, ISNULL(T.Nazev,'') AS TypOsoby, ISNULL(CS.Nazev,'') AS TypPokoje")
         sb.AppendLine("   , DATEDIFF(DAY,U.Zacatek,U.Konec) AS PocetNoci")
         ' The per-night price is computed from a single representative stay of each group, using
         ' MAX of its ID and dates. U.Cena is also added to the grouping.
         If SCenouZaNoc Then sb.AppendLine("   , U.Cena, dbo.KalkulaceCenyUbytovani(MAX(U.ID),MAX(U.Zacatek),MAX(U.Konec)) AS CenaZaNoc")
         sb.AppendLine("FROM Ubytovani U")
         sb.AppendLine("LEFT JOIN Skupiny S ON U.IDSkupiny=S.ID")
         sb.AppendLine("LEFT JOIN TypyOsob T ON U.IDTypyOsob=T.ID")
         sb.AppendLine("LEFT JOIN Kapacity K ON U.IDKapacity=K.ID")
         sb.AppendLine("LEFT JOIN CenoveSkupiny CS ON K.IDCenoveSkupiny=CS.ID")
         sb.AppendLine("WHERE S.IDObjednavky=@Objednavka AND U.IDkTypyUbytovani<>'L' AND U.Zruseno IS NULL")
         ' When SkupinyProTisk is set, only those groups are summarised.
         If ObjednavkaHotel.SkupinyProTisk IsNot Nothing Then
            sb.AppendLine("AND S.ID IN (" & String.Join(", ", (From skup As clsSkupina In ObjednavkaHotel.SkupinyProTisk Select skup.ID)) & ")")
         End If
         ' K.Nazev is part of the grouping even though it is not selected. Capacities that share
         ' one price-group name therefore give separate rows.
         sb.AppendLine("GROUP BY U.Zacatek, U.Konec, T.Nazev, K.Nazev, CS.Nazev" + If(SCenouZaNoc, ", U.Cena", ""))
         sb.AppendLine("ORDER BY U.Zacatek, U.Konec, T.Nazev, PocetOsob")
      Else
         sb.AppendLine("SELECT COUNT(*) AS PocetOsob, COUNT(DISTINCT ISNULL(U.IDPokoje,-U.IDSkupiny*1000-U.PoradiPokojeSkupina)) AS PocetPokoju, VU.Zacatek, VU.Konec, ISNULL(T.Nazev,'') AS TypOsoby, ISNULL(CS.Nazev,'') AS TypPokoje")
         sb.AppendLine("   , DATEDIFF(DAY,VU.Zacatek,VU.Konec) AS PocetNoci")
         If SCenouZaNoc Then sb.AppendLine("   , VU.Castka, dbo.KalkulaceCenyUbytovani(MAX(VU.IDUbytovani),MAX(VU.Zacatek),MAX(VU.Konec)) AS CenaZaNoc")
         sb.AppendLine("FROM Ubytovani U")
         sb.AppendLine("INNER JOIN VyuctovaniUbytovani VU ON VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL")
         ' Pohledavky lives in the system catalog, which is named in brackets for the
         ' cross-database join.
         sb.AppendLine("INNER JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Pohledavky Po ON Po.ID=VU.IDPohledavky")
         sb.AppendLine("LEFT JOIN Skupiny S ON U.IDSkupiny=S.ID")
         sb.AppendLine("LEFT JOIN TypyOsob T ON U.IDTypyOsob=T.ID")
         sb.AppendLine("LEFT JOIN Kapacity K ON U.IDKapacity=K.ID")
         sb.AppendLine("LEFT JOIN CenoveSkupiny CS ON K.IDCenoveSkupiny=CS.ID")
         sb.AppendLine("WHERE S.IDObjednavky=@Objednavka AND U.IDkTypyUbytovani<>'L' AND U.Zruseno IS NULL")
         sb.AppendLine("   AND Po.ID IN (SELECT ID FROM [" & clsPripojeni.ActualSystemCatalog & "].dbo.Pohledavky WHERE IDObjednavky=@Objednavka AND " & WherePohledavky & ")")
         sb.AppendLine("GROUP BY VU.Zacatek, VU.Konec, T.Nazev, K.Nazev, CS.Nazev" + If(SCenouZaNoc, ", VU.Castka", ""))
         sb.AppendLine("ORDER BY VU.Zacatek, VU.Konec, T.Nazev, PocetOsob")
      End If

      ' The longer timeout is passed through QueryParams for this aggregate query.
      Return RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams With {.TimeOut = 420})

   End Function

End Class
