' Builds T-SQL batches for room search and waiting-list statistics, runs each one through
' RemoteDB.SQL (or mRemoteDB.SQL), and returns a DataTable or objects built from its rows. Values
' are written into the SQL text through NotNull. The Provozy and Klienti tables are read from the
' catalog named by clsPripojeni.ActualSystemCatalog, and the room tables come from the current
' database. Several batches fill temp tables and read them later in the same text, so each
' StringBuilder must be sent whole as one batch. The methods share no state and can be called in
' any order.
Option Explicit On
Imports cz.solrovan.common
Imports cz.solrovan.common.clsSQLDatabase
Imports System.Text
Imports cz.solrovan.sys

Partial Public Class HotelDB
    Inherits DBBase
#Region "Proměnné"
#End Region
#Region "Metody"
    ''' <summary>
    ''' Works in three stages. #Pokoje holds active rooms that have a free bed, have a type allowed
    ''' for the person type and have no overlapping out-of-service period. #Tmp gives each of those
    ''' rooms a gender code taken from the stays that overlap the range. The last SELECT filters by
    ''' the requested display type and gender.
    ''' </summary>
    Friend Shared Function seznamPrazdnychPokoju(ByVal Zacatek As Date, ByVal Konec As Date, ByVal TypOsoby As clsTypOsoby, ByVal TypObsazeniPokoje As clsPokoj.TypObsazeniPokoje, ByVal MuzZenaVse As Char, ByVal IgnorovarPohlavi As Boolean, ByVal BlokyIDs As String) As DataTable
        ' Any character other than M, Z or V becomes V, which the final filter treats as "no
        ' gender preference". For example, 'x' is changed to 'V'.
        If Not "MZV".Contains(MuzZenaVse) Then MuzZenaVse = "V"c
        ' Nothing is turned into an empty string, so the block filter below is skipped and rooms
        ' from every block are searched.
        If BlokyIDs Is Nothing Then
            BlokyIDs = ""
        End If
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("DECLARE @Zacatek date =" & NotNull(Zacatek))
        sb.AppendLine("DECLARE @Konec date=" & NotNull(Konec))
        sb.AppendLine("DECLARE @TypOsoby smallint=" & NotNull(TypOsoby.ID))
        ' The final WHERE checks only the values 0 to 4, so an enum value outside that range
        ' returns no rows.
        sb.AppendLine("DECLARE @KtereZobrazit smallint=" & NotNull(CInt(TypObsazeniPokoje)))
        sb.AppendLine("DECLARE @MuzZenaX varchar(1)=" & NotNull(MuzZenaVse))
        sb.AppendLine("DECLARE @IgnorovatPohlavi bit=" & NotNull(IgnorovarPohlavi))
        sb.AppendLine("")
        sb.AppendLine("SELECT  Obs.IDPokoje, Obs.Obsazeno, TP.IDTypyPokoju,CS.Luzek ")
        sb.AppendLine("INTO #Pokoje")
        sb.AppendLine("FROM ObsazenostiPokoju(@Zacatek,@Konec) Obs")
        ' The CROSS APPLY does not depend on Obs. Together with the TP.IDTypyPokoju=K.IDTypyPokoju
        ' test below, it keeps only rooms whose type is listed for this person type.
        sb.AppendLine("CROSS APPLY KdoSmiNaKterePokoje(@TypOsoby,@Zacatek,@Konec) TP ")
        sb.AppendLine("INNER JOIN Pokoje P ON P.ID=Obs.IDPokoje ")
        sb.AppendLine("INNER JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Provozy PR ON P.IDProvozyBlok=PR.ID ")
        sb.AppendLine("INNER JOIN Kapacity K ON K.ID=P.IDKapacity ")
        sb.AppendLine("INNER JOIN CenoveSkupiny CS ON CS.ID=K.IDCenoveSkupiny ")
        ' This LEFT JOIN, together with OMPP.ID IS NULL at the end of the WHERE, removes rooms
        ' that have a non-cancelled out-of-service period overlapping the range. Both comparisons
        ' are strict, so a period that ends exactly on @Zacatek does not block the room.
        sb.AppendLine("LEFT JOIN ObdobiMimoProvozPokoju OMPP ON OMPP.Zruseno IS NULL AND OMPP.IDPokoje = P.ID AND OMPP.Konec>@Zacatek AND OMPP.Zacatek<@Konec --mimo provoz")
        ' Keeps only rooms with at least one free bed. Luzek 3 with Obsazeno 3 is dropped, and
        ' Luzek 3 with Obsazeno 1 is kept.
        sb.AppendLine("WHERE CS.Luzek-Obs.Obsazeno>0 AND TP.IDTypyPokoju=K.IDTypyPokoju ")
        If BlokyIDs <> "" Then
            ' Each comma-separated item must parse as an Integer before the text is pasted into
            ' the IN list. "1,2" passes, while "1;2" or "1,,2" throws ArgumentException.
            For Each BlokID As String In BlokyIDs.Split(","c)
                Dim Cislo As Integer
                If Not Integer.TryParse(BlokID, Cislo) Then Throw New ArgumentException("Neplatný seznam bloků.", "BlokyIDs")
            Next
            sb.AppendLine("   AND PR.ID IN (" & BlokyIDs & ")")
        End If
        sb.AppendLine("   AND P.Aktivni=1 AND OMPP.ID IS NULL")
        sb.AppendLine("")
        ' The M and Z flags become one code: both set gives X, only M gives M, only Z gives Z, and
        ' neither gives P. A room with one male stay and one female stay therefore gets X. This
        ' first query covers only rooms with no IDBunky.
        sb.AppendLine("SELECT T.IDPokoje as IDPokoje, CASE WHEN M=1 AND Z=1 THEN 'X' WHEN M=1 THEN 'M' WHEN Z=1 THEN 'Z' ELSE 'P' END as Pohlavi,Luzek, PocetUbytovani ")
        sb.AppendLine("INTO #Tmp")
        ' A CASE with no ELSE yields NULL when nothing matches, so MAX gives 1 only if at least
        ' one overlapping client has that gender. Clients with a null gender set neither flag.
        sb.AppendLine("FROM (SELECT P.ID as IDPokoje,MAX(CASE WHEN ISNULL(K.Pohlavi,'0')='M' THEN 1  END) as M,MAX(CASE WHEN ISNULL(K.Pohlavi,'0')='Z' THEN 1 END) as Z,Max(P2.Luzek) as Luzek,MAX(P2.Obsazeno) AS PocetUbytovani")
        sb.AppendLine("FROM Pokoje P ")
        sb.AppendLine("INNER JOIN #Pokoje P2 ON P2.IDPokoje=P.ID")
        sb.AppendLine("INNER JOIN Kapacity Kap ON Kap.ID=P.IDKapacity ")
        ' This stay-overlap test is inclusive at @Konec, unlike the out-of-service test, so a stay
        ' that starts on the @Konec day still counts.
        sb.AppendLine("LEFT JOIN Ubytovani U ON U.IDPokoje=P.ID AND U.Zacatek<=@Konec AND U.Konec>@Zacatek AND U.Zruseno IS NULL")
        sb.AppendLine("LEFT JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Klienti K ON K.ID=U.IDKlienti ")
        sb.AppendLine("WHERE P.IDBunky IS NULL AND P.Zruseno IS NULL ")
        sb.AppendLine("GROUP BY P.ID) T")
        sb.AppendLine("")
        ' Rooms that belong to an IDBunky group get their gender code from the stays in every
        ' non-cancelled room of that group. One male cell-mate therefore marks all rooms of the
        ' cell as M. Bed and occupancy counts still come per room from #Pokoje.
        sb.AppendLine("INSERT INTO #Tmp")
        sb.AppendLine("SELECT P.ID as IDPokoje, CASE WHEN T.M=1 AND T.Z=1 THEN 'X' WHEN T.M=1 THEN 'M' WHEN T.Z=1 THEN 'Z' ELSE 'P' END as Pohlavi,P2.Luzek,P2.Obsazeno as PocetUbytovani ")
        sb.AppendLine("FROM Pokoje P")
        sb.AppendLine("INNER JOIN #Pokoje P2 ON P2.IDPokoje=P.ID")
        sb.AppendLine("INNER JOIN (SELECT P.IDBunky as IDBunky,MAX(CASE WHEN ISNULL(K.Pohlavi,'0')='M' THEN 1  END) as M,MAX(CASE WHEN ISNULL(K.Pohlavi,'0')='Z' THEN 1 END) as Z")
        sb.AppendLine("		FROM Pokoje P ")
        sb.AppendLine("		LEFT JOIN Ubytovani U ON U.IDPokoje=P.ID AND U.Zacatek<=@Konec AND U.Konec>@Zacatek AND U.Zruseno IS NULL")
        sb.AppendLine("		LEFT JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Klienti K ON K.ID=U.IDKlienti ")
        sb.AppendLine("		WHERE P.IDBunky IS NOT NULL AND  P.Zruseno IS NULL ")
        sb.AppendLine("		GROUP BY P.IDBunky) T ON P.IDBunky=T.IDBunky ")
        sb.AppendLine("WHERE P.Zruseno IS NULL   ")
        sb.AppendLine("")
        ' Volnych is beds minus occupancy. For example, Luzek 4 with PocetUbytovani 1 gives 3.
        sb.AppendLine("SELECT DISTINCT P.ID,Pr.Nazev AS Blok,P.Patro,P.Nazev,T.Luzek,T.Luzek-T.PocetUbytovani as Volnych,T.Pohlavi")
        sb.AppendLine("FROM #Tmp T")
        sb.AppendLine("INNER JOIN Pokoje P ON P.ID=T.IDPokoje")
        sb.AppendLine("INNER JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Provozy Pr ON Pr.ID=P.IDProvozyBlok ")
        ' With display type 0, every room passes when the gender check is ignored or the gender is
        ' V. Otherwise a room passes only if its code equals the requested gender or is P. For
        ' example, M with ignore=0 keeps M and P rooms and drops Z and X rooms.
        sb.AppendLine("WHERE (@KtereZobrazit=0 AND (@IgnorovatPohlavi=1 OR @MuzZenaX='V' OR (@IgnorovatPohlavi=0 AND (T.Pohlavi=@MuzZenaX OR T.Pohlavi='P')))) ")
        ' Display types 1 to 4 pick rooms coded M, Z, X and P. For types 1 to 3, the request must
        ' also match the room, be V, or ignore gender. For example, type 1 with Z and ignore=0
        ' returns nothing.
        sb.AppendLine("		OR (@KtereZobrazit=1 AND T.Pohlavi='M' AND (@MuzZenaX='M' OR @MuzZenaX='V' OR @IgnorovatPohlavi=1)) -- Mužské")
        sb.AppendLine("		OR (@KtereZobrazit=2 AND T.Pohlavi='Z' AND (@MuzZenaX='Z' OR @MuzZenaX='V' OR @IgnorovatPohlavi=1)) -- ženské")
        sb.AppendLine("		OR (@KtereZobrazit=3 AND T.Pohlavi='X' AND (@MuzZenaX='V' OR @IgnorovatPohlavi=1)) -- smíšené")
        sb.AppendLine("		OR (@KtereZobrazit=4 AND T.Pohlavi='P') -- prázdné")
        sb.AppendLine("ORDER BY Pr.Nazev,P.Nazev ")
        Return RemoteDB.SQL(sb.ToString)
    End Function
    ''' <summary>
    ''' Returns True if any non-cancelled stay in the room overlaps DatumOd..DatumDo, with both ends
    ''' inclusive. A stay that ends on DatumOd counts as overlapping. The test on P.ID makes the
    ''' LEFT JOIN act like an inner join.
    ''' </summary>
    Friend Shared Function ExistujeUbytovani(ByVal IDPokoje As Integer, ByVal DatumOd As Date, ByVal DatumDo As Date) As Boolean
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("SELECT * FROM Ubytovani U")
        sb.AppendLine("LEFT JOIN Pokoje P ON U.IDPokoje=P.ID")
        sb.AppendLine("WHERE U.Zruseno IS NULL AND P.ID=" & NotNull(IDPokoje))
        sb.AppendLine("   AND U.Zacatek<=" & NotNull(DatumDo) & " AND U.Konec>=" & NotNull(DatumOd))
        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        ' A Nothing result and an empty result both give False.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Loads the non-cancelled out-of-service periods that overlap the range, using strict bounds,
    ''' and wraps them in colObdobiMimoProvozPokoju. A period that ends exactly on DatumOd is not
    ''' returned.
    ''' </summary>
    Friend Shared Function DejMimoProvozVObdobi(ByVal IDPokoje As Integer, ByVal DatumOd As Date, ByVal DatumDo As Date) As colObdobiMimoProvozPokoju
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("SELECT * FROM ObdobiMimoProvozPokoju OMPP")
        sb.AppendLine("WHERE OMPP.Zruseno IS NULL AND OMPP.IDPokoje = " & clsSQLDatabase.NotNull(IDPokoje))
        sb.AppendLine("AND OMPP.Zacatek <" & clsSQLDatabase.NotNull(DatumDo) & "AND OMPP.Konec > " & clsSQLDatabase.NotNull(DatumOd))
        sb.AppendLine("")
        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        Dim col As New colObdobiMimoProvozPokoju(dt)
        Return col
    End Function

    ''' <summary>
    ''' Lists each room type, as full TypyPokoju rows, used by at least one non-cancelled room in
    ''' the block. The type is reached through each room's capacity, and DISTINCT collapses repeats.
    ''' </summary>
    Friend Shared Function TypyPokojuProBlok(ByVal Blok As clsBlok) As DataTable
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("")
        sb.AppendLine("DECLARE @IDBlok as INT =" & NotNull(Blok.ID))
        sb.AppendLine("")
        sb.AppendLine("SELECT DISTINCT TP.*")
        sb.AppendLine("FROM Pokoje P")
        sb.AppendLine("INNER JOIN Kapacity K ON K.ID = P.IDKapacity")
        sb.AppendLine("INNER JOIN TypyPokoju TP ON TP.ID = K.IDTypyPokoju")
        sb.AppendLine("WHERE P.IDProvozyBlok = @IDBlok AND P.Zruseno IS NULL")
        Return RemoteDB.SQL(sb.ToString)
    End Function

    ''' <summary>
    ''' Lists non-cancelled rooms in the given blocks, ordered by block name, floor and room name.
    ''' When TypOsoby is Nothing the person-type join is left out, so room types are not filtered.
    ''' </summary>
    Friend Shared Function DejPokojeNaBlocichProTypOsoby(ByVal BlokyIDs As IEnumerable(Of Short), ByVal TypOsoby As clsTypOsoby, ByVal Zacatek As Date, ByVal Konec As Date) As DataTable
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("DECLARE @Zacatek as DATE=" & NotNull(Zacatek) & " , @Konec as DATE=" & NotNull(Konec))
        sb.AppendLine("SELECT P.ID, P.Zmeneno")
        sb.AppendLine("FROM Pokoje P")
        sb.AppendLine("INNER JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Provozy Bl ON Bl.ID=P.IDProvozyBlok")
        sb.AppendLine("INNER JOIN Kapacity K ON K.ID=P.IDKapacity")
        If TypOsoby IsNot Nothing Then sb.AppendLine("INNER JOIN dbo.KdoSmiNaKterePokoje(" & NotNull(TypOsoby.ID) & ",@Zacatek,@Konec) KSK ON KSK.IDTypyPokoju=K.IDTypyPokoju")
        ' Unlike seznamPrazdnychPokoju, this removes a room only when one out-of-service period
        ' covers the whole range (it starts on or before @Zacatek and ends on or after @Konec). A
        ' period that covers only part of the range leaves the room in the list.
        sb.AppendLine("LEFT JOIN ObdobiMimoProvozPokoju MP ON MP.IDPokoje=P.ID AND MP.Zacatek<=@Zacatek AND MP.Konec>=@Konec AND MP.Zruseno IS NULL")
        ' The Short IDs are joined into the IN list. For example, {1, 5} becomes "1,5".
        sb.AppendLine("WHERE IDProvozyBlok IN (" & String.Join(",", BlokyIDs) & ") AND P.Zruseno IS NULL AND MP.ID IS NULL")
        sb.AppendLine("ORDER BY Bl.Nazev, P.Patro, P.Nazev")
        Return RemoteDB.SQL(sb.ToString)
    End Function

    ''' <summary>
    ''' A capacity as its ID literal for an IN list, or NULL for none.
    ''' </summary>
    Private Shared Function NumberOrNull(ByVal Kapacita As clsKapacita) As String
        ' Because NULL never matches in an IN list, a Nothing entry adds no rooms to the result.
        If Kapacita Is Nothing Then Return "NULL"
        Return NotNull(Kapacita.ID)
    End Function

    ''' <summary>
    ''' Works like DejPokojeNaBlocichProTypOsoby, but it filters on a list of capacities instead of
    ''' a person type, with the same whole-range out-of-service rule.
    ''' </summary>
    Friend Shared Function DejPokojeNaBlocichProFiltrKapacit(ByVal BlokyIDs As IEnumerable(Of Short), ByVal KapacityFiltr As List(Of clsKapacita), ByVal Zacatek As Date, ByVal Konec As Date) As DataTable
        Dim sb As New System.Text.StringBuilder
        ' For the list [capacity 4, Nothing, capacity 7], this produces "4,NULL,7".
        Dim FiltryJoin As String = Join(KapacityFiltr.ConvertAll(Of String)(AddressOf NumberOrNull).ToArray, ",")
        sb.AppendLine("DECLARE @Zacatek as DATE=" & NotNull(Zacatek) & " , @Konec as DATE=" & NotNull(Konec))
        sb.AppendLine("SELECT P.ID, P.Zmeneno")
        sb.AppendLine("FROM Pokoje P")
        sb.AppendLine("INNER JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Provozy Bl ON Bl.ID=P.IDProvozyBlok")
        sb.AppendLine("INNER JOIN Kapacity K ON K.ID=P.IDKapacity")
        ' There is no WHERE yet, so these lines extend the Kapacity join condition. An empty list
        ' adds 0=1, which returns no rooms and avoids writing an empty "IN ()".
        If KapacityFiltr.Count = 0 Then
            sb.AppendLine("   AND 0=1")
        Else
            sb.AppendLine("   AND K.ID IN (" & FiltryJoin & ")")
        End If
        sb.AppendLine("LEFT JOIN ObdobiMimoProvozPokoju MP ON MP.IDPokoje=P.ID AND MP.Zacatek<=@Zacatek AND MP.Konec>=@Konec AND MP.Zruseno IS NULL")
        sb.AppendLine("WHERE IDProvozyBlok IN (" & String.Join(",", BlokyIDs) & ") AND P.Zruseno IS NULL AND MP.ID IS NULL")
        sb.AppendLine("ORDER BY Bl.Nazev, P.Patro, P.Nazev")
        Return RemoteDB.SQL(sb.ToString)
    End Function


    ''' <summary>
    ''' Funkce zjistí aktuální počet osob v pořadníku čekajících na ubytování v ubytovně.
    ''' </summary>
    ''' <returns>Dictionary s klíči M a Z pro pohlaví a počtem žádostí bez alokace</returns>
    <Obsolete("Používá jeden a ten samý pořadník, proč?")> Friend Shared Function PocetZadostiBezAlokace() As Dictionary(Of Char, Int32)
        ' Counts requests in state U that have no active stay, in the waiting list whose ID is
        ' fixed in the WHERE, and groups the counts by client gender.
        Dim PocetZadosti As New Dictionary(Of Char, Int32)
        Dim sb As New StringBuilder
        sb.AppendLine("SELECT K.Pohlavi,COUNT(*) AS Pocet")
        sb.AppendLine("FROM Zadosti Z ")
        sb.AppendLine("LEFT JOIN Ubytovani U ON U.Zruseno IS NULL AND Z.ID=U.IDZadosti ")
        sb.AppendLine("LEFT JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Klienti K ON K.ID=Z.IDKlienti ")
        sb.AppendLine("WHERE Z.IDkStavyZadosti='U' AND U.ID IS NULL AND Z.IDPoradniky=6")
        sb.AppendLine("GROUP BY K.Pohlavi ")

        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        For Each r As DataRow In dt.Rows
            ' Rows with a null gender are skipped. GROUP BY returns one row per gender, so Add
            ' never sees the same key twice.
            If Not IsDBNull(r("Pohlavi")) Then PocetZadosti.Add(r("Pohlavi"), r("Pocet"))
        Next
        ' Both keys are always present afterwards, with 0 when a gender had no requests.
        If Not PocetZadosti.ContainsKey("M"c) Then PocetZadosti.Add("M"c, 0)
        If Not PocetZadosti.ContainsKey("Z"c) Then PocetZadosti.Add("Z"c, 0)

        Return PocetZadosti
    End Function


    ''' <summary>
    ''' First refreshes PoradnikyVolnaLuzka through the stored procedure. It then builds one row per
    ''' parent operation (the IDProvozySkupina of each room's block) and fills the derived columns
    ''' in order. Finally it adds an "unassigned" row and a "total" row, and maps every result row
    ''' to clsPoradnikStatistika.
    ''' </summary>
    Friend Shared Function DejStatistikuPoradniku(Poradnik As clsPoradnik) As List(Of clsPoradnikStatistika)
        Dim Vysledek As New List(Of clsPoradnikStatistika)

        Dim sb As New StringBuilder
        sb.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " & clsSQLDatabase.NotNull(Poradnik.ID))
        sb.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " & clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("")
        ' This must run before the SELECT below, because the SELECT reads PoradnikyVolnaLuzka.
        sb.AppendLine("EXEC dbo.PrepocetPoradnikyVolnaLuzka @IDUzivatele")
        sb.AppendLine("")
        ' Free beds are split into men, women, and P or X categories counted together. The other
        ' columns start at 0 and are filled by the UPDATEs that follow, and each UPDATE uses
        ' columns set by earlier ones.
        sb.AppendLine("SELECT PR2.ID AS IDProvoz, MAX(PR2.Nazev) AS NazevProvozu, MAX(PR2.PoradnikyPoradi) AS Poradi,  SUM(CASE WHEN PVL.IDkObsazenostPoradniku='M' THEN PVL.VolnychLuzek ELSE 0 END) AS VolneProMuze,")
        sb.AppendLine("	SUM(CASE WHEN PVL.IDkObsazenostPoradniku='Z' THEN PVL.VolnychLuzek ELSE 0 END) AS VolneProZeny,")
        sb.AppendLine("	SUM(CASE WHEN PVL.IDkObsazenostPoradniku='P' OR PVL.IDkObsazenostPoradniku='X' THEN PVL.VolnychLuzek ELSE 0 END) AS VolneOstatni,")
        sb.AppendLine("	0 AS VolneCelkem,")
        sb.AppendLine("	0 AS MuziBezAlokace,")
        sb.AppendLine("	0 AS ZenyBezAlokace,")
        sb.AppendLine("	0 AS CelkemBezAlokace,")
        sb.AppendLine("	0 AS Rezerva,")
        sb.AppendLine("	0 AS Zbyva")
        sb.AppendLine("INTO #TmpStatistikaPoradnikyCast1 ")
        sb.AppendLine("FROM PoradnikyVolnaLuzka PVL")
        sb.AppendLine("INNER JOIN Pokoje POK ON PVL.IDPokoje=POK.ID")
        sb.AppendLine("INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Provozy PR ON PR.ID=POK.IDProvozyBlok")
        sb.AppendLine("INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Provozy PR2 ON PR.IDProvozySkupina=PR2.ID")
        sb.AppendLine("WHERE PVL.IDPoradniky=@IDPoradnik")
        sb.AppendLine("GROUP BY PR2.ID")
        sb.AppendLine("ORDER BY Poradi, NazevProvozu")
        sb.AppendLine("")
        sb.AppendLine("--celkem volné")
        sb.AppendLine("UPDATE TSP")
        sb.AppendLine("SET TSP.VolneCelkem=TSP.VolneProMuze + TSP.VolneProZeny + TSP.VolneOstatni")
        sb.AppendLine("FROM #TmpStatistikaPoradnikyCast1 TSP")
        sb.AppendLine("")
        sb.AppendLine("--bez alokace")
        ' Counts requests in state U or P that have no active stay and are assigned to this group,
        ' per gender. COUNT inside OUTER APPLY returns 0 when there are none, so these columns
        ' never become NULL.
        sb.AppendLine("UPDATE TSP")
        sb.AppendLine("SET TSP.MuziBezAlokace=MuziBez.Pocet, TSP.ZenyBezAlokace=ZenyBez.Pocet")
        sb.AppendLine("FROM #TmpStatistikaPoradnikyCast1 TSP")
        sb.AppendLine("OUTER APPLY (	SELECT COUNT(*) AS Pocet")
        sb.AppendLine("				FROM Zadosti Z")
        sb.AppendLine("				LEFT JOIN Ubytovani U ON U.IDZadosti=Z.ID AND U.Zruseno IS NULL")
        sb.AppendLine("				INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Klienti K ON K.ID=Z.IDKlienti")
        sb.AppendLine("				WHERE (Z.IDkStavyZadosti='U' OR Z.IDkStavyZadosti='P') AND U.ID IS NULL AND Z.IDPoradniky=@IDPoradnik AND K.Pohlavi='M' AND Z.IDProvozyPridKolej=TSP.IDProvoz) MuziBez")
        sb.AppendLine("OUTER APPLY (	SELECT COUNT(*) AS Pocet")
        sb.AppendLine("				FROM Zadosti Z")
        sb.AppendLine("				LEFT JOIN Ubytovani U ON U.IDZadosti=Z.ID AND U.Zruseno IS NULL")
        sb.AppendLine("				INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Klienti K ON K.ID=Z.IDKlienti")
        sb.AppendLine("				WHERE (Z.IDkStavyZadosti='U' OR Z.IDkStavyZadosti='P') AND U.ID IS NULL AND Z.IDPoradniky=@IDPoradnik AND K.Pohlavi='Z' AND Z.IDProvozyPridKolej=TSP.IDProvoz) ZenyBez")
        sb.AppendLine("")
        sb.AppendLine("--celkem bez alokace")
        sb.AppendLine("UPDATE TSP")
        sb.AppendLine("SET TSP.CelkemBezAlokace=TSP.MuziBezAlokace+TSP.ZenyBezAlokace")
        sb.AppendLine("FROM #TmpStatistikaPoradnikyCast1 TSP")
        sb.AppendLine("")
        sb.AppendLine("--rezerva se nacte z rezerv plus ten jeden pokoj")
        sb.AppendLine("UPDATE TSP")
        ' The reserve is the largest LuzekVBunce minus one (0 when no beds are listed) plus the
        ' reserved beds. For example, a maximum of 4 and reserves of 2 gives 3 + 2 = 5.
        sb.AppendLine("SET TSP.Rezerva=NejvetsiPokoj.Pocet + Rezerva.Pocet")
        sb.AppendLine("FROM #TmpStatistikaPoradnikyCast1 TSP")
        sb.AppendLine("OUTER APPLY (	SELECT ISNULL(MAX(PVL.LuzekVBunce),1)-1 AS Pocet")
        sb.AppendLine("				FROM PoradnikyVolnaLuzka PVL")
        sb.AppendLine("				INNER JOIN Pokoje POK ON POK.ID=PVL.IDPokoje")
        sb.AppendLine("				INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Provozy PR ON PR.ID=POK.IDProvozyBlok")
        sb.AppendLine("				WHERE PVL.IDPoradniky=@IDPoradnik AND PR.IDProvozySkupina=TSP.IDProvoz) NejvetsiPokoj")
        sb.AppendLine("OUTER APPLY (	SELECT ISNULL(SUM(PVR.PocetLuzek),0) AS Pocet")
        sb.AppendLine("				FROM PoradnikyRezervy PVR")
        sb.AppendLine("				WHERE PVR.IDPoradniky=@IDPoradnik AND PVR.IDProvozyKolej=TSP.IDProvoz) Rezerva")
        sb.AppendLine("")
        sb.AppendLine("--zbývá")
        sb.AppendLine("UPDATE TSP")
        ' For example, VolneCelkem 20, CelkemBezAlokace 12 and Rezerva 5 gives Zbyva 3. Nothing
        ' limits the result, so it can be negative.
        sb.AppendLine("SET TSP.Zbyva=TSP.VolneCelkem-TSP.CelkemBezAlokace-TSP.Rezerva")
        sb.AppendLine("FROM #TmpStatistikaPoradnikyCast1 TSP")
        sb.AppendLine("")
        sb.AppendLine("SELECT TMP2.* ")
        sb.AppendLine("INTO #TmpStatistikaPoradnikyCast2")
        sb.AppendLine("FROM (	SELECT *")
        sb.AppendLine("		FROM #TmpStatistikaPoradnikyCast1")
        sb.AppendLine("		UNION")
        ' Adds one row with IDProvoz -1 and Poradi 10000 for U or P requests that have no assigned
        ' group. This count does not join Ubytovani, and its free-bed and reserve columns are
        ' NULL. The aggregate has no GROUP BY, so this row always exists, even with zero counts.
        sb.AppendLine("		SELECT -1 AS IDProvoz, 'nepřiřazeno' AS NazevProvozu, 10000 AS Poradi, NULL AS VolneProMuze, NULL AS VolneProZeny, NULL AS VolneOstatni, NULL AS VolneCelkem, ")
        sb.AppendLine("		ISNULL(SUM(CASE WHEN K.Pohlavi='M' THEN 1 ELSE 0 END),0) AS MuziBezAlokace, ISNULL(SUM(CASE WHEN K.Pohlavi='Z' THEN 1 ELSE 0 END),0) AS ZenyBezALokace, COUNT(*) AS CelkemBezAlokace, NULL AS Rezerva, 0 AS Zbyva")
        sb.AppendLine("		FROM Zadosti Z")
        sb.AppendLine("		INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Klienti K ON K.ID=Z.IDKlienti")
        sb.AppendLine("		WHERE Z.IDPoradniky=@IDPoradnik AND (Z.IDkStavyZadosti='U' OR Z.IDkStavyZadosti='P') AND Z.IDProvozyPridKolej IS NULL")
        sb.AppendLine(") TMP2")
        sb.AppendLine("")
        sb.AppendLine("SELECT VYSL.*")
        sb.AppendLine("FROM (	SELECT *")
        sb.AppendLine("		FROM #TmpStatistikaPoradnikyCast2 TMP")
        sb.AppendLine("		UNION")
        ' The CELKEM row, with Poradi 10001, sums every earlier row, and SUM skips the NULLs from
        ' the unassigned row. Both extra rows have IDProvoz -1, so they differ only in name and
        ' Poradi. They sort after any group whose PoradnikyPoradi is below 10000.
        sb.AppendLine("		SELECT -1 AS IDProvoz, 'CELKEM' AS NazevProvozu, 10001 AS Poradi, SUM(TMP2.VolneProMuze) AS VolneProMuze, SUM(TMP2.VolneProZeny) AS VolneProZeny, SUM(TMP2.VolneOstatni) AS VolneOstatni,")
        sb.AppendLine("		SUM(TMP2.VolneCelkem) AS VolneCelkem, SUM(TMP2.MuziBezAlokace) AS MuziBezAlokace, SUM(TMP2.ZenyBezAlokace) AS ZenyBezAlokace, SUM(TMP2.CelkemBezAlokace) AS CelkemBezAlokace, SUM(TMP2.Rezerva) AS Rezerva, SUM(TMP2.Zbyva) AS Zbyva")
        sb.AppendLine("		FROM #TmpStatistikaPoradnikyCast2 TMP2")
        sb.AppendLine("		) VYSL")
        sb.AppendLine("ORDER BY Poradi, NazevProvozu")
        sb.AppendLine("")
        ' The temp tables are dropped at the end of the same batch.
        sb.AppendLine("DROP TABLE #TmpStatistikaPoradnikyCast1")
        sb.AppendLine("DROP TABLE #TmpStatistikaPoradnikyCast2")

        ' This call goes through mRemoteDB, while the other methods use RemoteDB.
        Dim dt As DataTable = mRemoteDB.SQL(sb.ToString)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            For Each r As DataRow In dt.Rows
                Dim Stat As New clsPoradnikStatistika
                Stat.IDKoleje = r.Item("IDProvoz")
                Stat.NazevKoleje = r.Item("NazevProvozu")
                Stat.Poradi = r.Item("Poradi")

                ' A NULL column leaves the property at its default. This happens for the
                ' unassigned row and for sums taken over no values.
                If Not IsDBNull(r.Item("VolneProMuze")) Then Stat.VolneProMuze = r.Item("VolneProMuze")
                If Not IsDBNull(r.Item("VolneProZeny")) Then Stat.VolneProZeny = r.Item("VolneProZeny")
                If Not IsDBNull(r.Item("VolneOstatni")) Then Stat.VolneOstatni = r.Item("VolneOstatni")
                If Not IsDBNull(r.Item("VolneCelkem")) Then Stat.VolneCelkem = r.Item("VolneCelkem")
                ' These columns are not read through IsDBNull. Each one comes from COUNT, ISNULL,
                ' a constant or a sum over at least the unassigned row, so none of them is NULL.
                Stat.MuziBezAlokace = r.Item("MuziBezAlokace")
                Stat.ZenyBezAlokace = r.Item("ZenyBezAlokace")
                Stat.CelkemBezAlokace = r.Item("CelkemBezAlokace")
                If Not IsDBNull(r.Item("Rezerva")) Then Stat.Rezerva = r.Item("Rezerva")
                Stat.Zbyva = r.Item("Zbyva")

                Vysledek.Add(Stat)
            Next
        End If

        Return Vysledek
    End Function
#End Region

End Class
