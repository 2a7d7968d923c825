' Builds T-SQL scripts for room data in the hotel database and runs each one through a single
' RemoteDB call; the last method only forwards to another overload. Two overloads copy rooms from
' one floor, or from a whole block, into a target block, and can shift the number inside each room
' name. After copying, they reload the new rooms and the target block into the shared colPokoje
' and colProvozy tables. The other methods change the capacity of chosen rooms, set or lift
' out-of-service periods for many rooms at once, find stays that clash with such a period, and
' count occupied beds. Room IDs arrive as strings and go through Integer.Parse before they are
' written into the SQL.
Option Explicit On

Imports System.Text.RegularExpressions
Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Public Class HotelDB
    Inherits cz.solrovan.sys.DBBase

    ''' <summary>
    ''' Copies every room on one floor of the source block onto floor PatroCil of BlokCil. The new
    ''' rows get the current user and time as their change stamp. The whole copy, plus the reload of
    ''' the result, is sent as one script.
    ''' </summary>
    Friend Shared Sub KopirujPokoje(PatroZdroj As clsPatro, BlokCil As clsBlok, PatroCil As Int16, PricistKCislum As Integer)
        Dim sbSQL As New Text.StringBuilder
        ' @Tmp collects the IDs of every inserted row through OUTPUT, so the reload at the end
        ' returns only the new rooms.
        sbSQL.AppendLine("DECLARE @Tmp TABLE(ID int)")
        sbSQL.AppendLine("DECLARE @Logged as SMALLINT=" & clsSQLDatabase.NotNull(DBBase.Logged))
        sbSQL.AppendLine("DECLARE @IDProvoz as SMALLINT=" & clsSQLDatabase.NotNull(BlokCil.ID))
        sbSQL.AppendLine("DECLARE @IDProvozZdroj as SMALLINT=" & clsSQLDatabase.NotNull(PatroZdroj.Blok.ID))
        sbSQL.AppendLine("DECLARE @PatroCil as SMALLINT=" & clsSQLDatabase.NotNull(PatroCil))
        sbSQL.AppendLine("DECLARE @PatroZdroj as SMALLINT=" & clsSQLDatabase.NotNull(PatroZdroj.Patro))
        ' With no shift the copy runs entirely on the server as one INSERT…SELECT and the names
        ' stay as they are; only a shift needs the names parsed on the client.
        If PricistKCislum = 0 Then
            sbSQL.AppendLine("INSERT INTO Pokoje(Nazev, Patro, IDProvozyBlok, IDKapacity, Pohlavi, Zmenil, Zmeneno)")
            sbSQL.AppendLine("OUTPUT inserted.ID INTO @Tmp")
            sbSQL.AppendLine("SELECT P.Nazev, @PatroCil, @IDProvoz, IDKapacity, Pohlavi, @Logged, GETDATE()")
            sbSQL.AppendLine("FROM Pokoje P")
            sbSQL.AppendLine("WHERE IDProvozyBlok=@IDProvozZdroj AND Patro=@PatroZdroj")
        Else
            ' The rooms come from the client-side collection rather than from the database, so the
            ' names that get parsed are the ones currently loaded.
            Dim pokoje As vcolPokoje = colPokoje.DejPokoje(PatroZdroj)
            Dim cislo As Short
            Dim prefix As String = ""
            Dim sufix As String = ""
            For Each pokoj In pokoje
                ' prefix and sufix are reset for each room, so a purely numeric name never
                ' inherits text from the previous room.
                prefix = ""
                sufix = ""
                ' Regex.Match is unanchored, so these two tests only ask whether the name has a
                ' non-digit before a digit, or a digit before a non-digit; either one means the
                ' name mixes letters and digits.
                Dim m_dpokoj = Regex.Match(pokoj.Nazev, ".*[\D]+\d.*")
                Dim m_pdoj = Regex.Match(pokoj.Nazev, ".*\d+[\D]+.*")

                Try
                    If m_dpokoj.Success Or m_pdoj.Success Then
                        ' The greedy optional first group takes everything up to the last
                        ' non-digit that still has a digit run after it, so the last run of digits
                        ' is the one that gets shifted. For example, "A12" splits into "A", 12 and
                        ' "", while "12B" splits into "", 12 and "B".
                        Dim dpokoj = Regex.Match(pokoj.Nazev, "(.*\D+)?(\d+)(\D+.*)?")
                        prefix = dpokoj.Groups.Item(1).Value
                        cislo = CShort(dpokoj.Groups.Item(2).Value)
                        sufix = dpokoj.Groups.Item(3).Value
                    Else
                        ' A name with no letters is converted whole. A name with no digits at all,
                        ' such as a word, makes CShort throw here.
                        cislo = CShort(pokoj.Nazev)
                    End If
                    ' Worked example with a shift of 100: "A12" becomes "A112" and "12" becomes
                    ' "112". If the result falls outside the Short range, the conversion throws
                    ' inside the Try.
                    cislo += PricistKCislum

                    sbSQL.AppendLine("INSERT INTO Pokoje(Nazev, Patro, IDProvozyBlok, IDKapacity, Pohlavi, Zmenil, Zmeneno)")
                    sbSQL.AppendLine("OUTPUT inserted.ID INTO @Tmp")
                    ' Each room becomes its own INSERT…VALUES and keeps its capacity and gender
                    ' from the source room. Only the name is rebuilt from prefix, shifted number
                    ' and sufix.
                    sbSQL.AppendLine("VALUES ( " & clsSQLDatabase.NotNull(prefix & cislo.ToString & sufix) & ", @PatroCil, @IDProvoz, " & clsSQLDatabase.NotNull(pokoj.Kapacita.ID) & ", " & clsSQLDatabase.NotNull(pokoj.Pohlavi) & ", @Logged, GETDATE())")
                    sbSQL.AppendLine()
                Catch e As Exception

                End Try
            Next
        End If
        ' The AND clause is appended straight onto LoadCommandForAllMembers, so that command has
        ' to end inside a WHERE clause for this to work.
        sbSQL.AppendLine(colPokoje.LoadCommandForAllMembers + " AND ID IN (SELECT ID FROM @Tmp)")
        sbSQL.AppendLine("SELECT * FROM [" & clsPripojeni.ActualSystemCatalog & "].dbo.Provozy WHERE ID=@IDProvoz")
        Dim ds As DataSet = RemoteDB.SQLDS(sbSQL.ToString, New clsSQLDatabase.QueryParams())
        ' The shared tables are refreshed only when both result sets come back: the new rooms
        ' first, then the target block's row.
        If ds.Tables.Count = 2 Then
            colPokoje.UpdateSharedTable(ds.Tables(0))
            colProvozy.UpdateSharedTable(ds.Tables(1))
        End If
    End Sub


    ''' <summary>
    ''' Copies every room of BlokZdroj into BlokCil. Unlike the single-floor overload, each room
    ''' keeps its own floor.
    ''' </summary>
    Friend Shared Sub KopirujPokoje(BlokZdroj As clsBlok, BlokCil As clsBlok, PricistKCislum As Integer)
        Dim sbSQL As New Text.StringBuilder
        sbSQL.AppendLine("DECLARE @Tmp TABLE(ID int)")
        sbSQL.AppendLine("DECLARE @Logged as SMALLINT=" & clsSQLDatabase.NotNull(DBBase.Logged))
        sbSQL.AppendLine("DECLARE @IDProvoz as SMALLINT=" & clsSQLDatabase.NotNull(BlokCil.ID))
        sbSQL.AppendLine("DECLARE @IDProvozZdroj as SMALLINT=" & clsSQLDatabase.NotNull(BlokZdroj.ID))

        If PricistKCislum = 0 Then
            sbSQL.AppendLine("INSERT INTO Pokoje(Nazev, Patro, IDProvozyBlok, IDKapacity, Pohlavi,  Zmenil, Zmeneno)")
            sbSQL.AppendLine("OUTPUT inserted.ID INTO @Tmp")
            ' Patro is taken from the source row, so the floor layout of the source block is
            ' reproduced in the target block.
            sbSQL.AppendLine("SELECT P.Nazev, Patro, @IDProvoz, IDKapacity, Pohlavi, @Logged, GETDATE()")
            sbSQL.AppendLine("FROM Pokoje P")
            sbSQL.AppendLine("WHERE IDProvozyBlok=@IDProvozZdroj")
        Else
            ' This overload of DejPokoje takes the block ID and returns the rooms from all floors
            ' of that block.
            Dim pokoje As vcolPokoje = colPokoje.DejPokoje(BlokZdroj.ID)
            Dim cislo As Short
            Dim prefix As String = ""
            Dim sufix As String = ""
            For Each pokoj In pokoje
                prefix = ""
                sufix = ""
                Dim m_dpokoj = Regex.Match(pokoj.Nazev, ".*[\D]+\d.*")
                Dim m_pdoj = Regex.Match(pokoj.Nazev, ".*\d+[\D]+.*")

                Try
                    If m_dpokoj.Success Or m_pdoj.Success Then
                        Dim dpokoj = Regex.Match(pokoj.Nazev, "(.*\D+)?(\d+)(\D+.*)?")
                        prefix = dpokoj.Groups.Item(1).Value
                        cislo = CShort(dpokoj.Groups.Item(2).Value)
                        sufix = dpokoj.Groups.Item(3).Value
                    Else
                        cislo = CShort(pokoj.Nazev)
                    End If
                    cislo += PricistKCislum
                    sbSQL.AppendLine("INSERT INTO Pokoje(Nazev, Patro, IDProvozyBlok, IDKapacity, Pohlavi, Zmenil, Zmeneno)")
                    sbSQL.AppendLine("OUTPUT inserted.ID INTO @Tmp")
                    ' The floor comes from pokoj.Patro and is not fixed to a target floor. Name
                    ' parsing and the empty Catch work as in the floor overload above.
                    sbSQL.AppendLine("VALUES ( " & clsSQLDatabase.NotNull(prefix & cislo.ToString & sufix) & ", " & clsSQLDatabase.NotNull(pokoj.Patro) & ", @IDProvoz, " & clsSQLDatabase.NotNull(pokoj.Kapacita.ID) & ", " & clsSQLDatabase.NotNull(pokoj.Pohlavi) & ", @Logged, GETDATE())")
                Catch e As Exception

                End Try

            Next
        End If
        sbSQL.AppendLine(colPokoje.LoadCommandForAllMembers + " AND ID IN (SELECT ID FROM @Tmp)")
        sbSQL.AppendLine("SELECT * FROM [" & clsPripojeni.ActualSystemCatalog & "].dbo.Provozy WHERE ID=@IDProvoz")
        Dim ds As DataSet = RemoteDB.SQLDS(sbSQL.ToString, New clsSQLDatabase.QueryParams())
        If ds.Tables.Count = 2 Then
            colPokoje.UpdateSharedTable(ds.Tables(0))
            colProvozy.UpdateSharedTable(ds.Tables(1))
        End If
    End Sub

    ''' <summary>
    ''' Gives the chosen rooms a new room type, a new price group, or both. It does this by pointing
    ''' each room at the Kapacity row for its resulting pair, and creates that row first when it
    ''' does not exist. It returns the reloaded rooms, because the final SELECT is the only
    ''' statement that produces rows.
    ''' </summary>
    Friend Shared Function ZmenTypPokojeACenovouSkupinu(IDcka As List(Of String), TypPokoje As clsTypPokoje, CenovaSkupina As clsCenovaSkupina) As DataTable
        Dim sbSQL As New Text.StringBuilder
        sbSQL.AppendLine("CREATE TABLE #Pokoje (ID INT, IDCenoveSkupiny SMALLINT, IDTypyPokoju SMALLINT, IDKapacity INT)")
        ' With an empty ID list only the empty temp table is created, so the reload returns no
        ' rows and nothing is changed.
        If IDcka.Count > 0 Then
            sbSQL.AppendLine("INSERT INTO #Pokoje (ID, IDCenoveSkupiny, IDTypyPokoju)")
            ' Each room starts with the price group and type of its current capacity. A string
            ' that is not an integer makes Integer.Parse throw before any SQL is sent.
            sbSQL.AppendLine("SELECT P.ID, K.IDCenoveSkupiny, K.IDTypyPokoju FROM Pokoje P INNER JOIN Kapacity K ON K.ID=P.IDKapacity WHERE P.ID IN (" & Join(IDcka.Select(Function(id) Integer.Parse(id).ToString).ToArray, ",") & ")")
            ' A Nothing argument leaves that part of each room's pair unchanged.
            If Not TypPokoje Is Nothing Then
                sbSQL.AppendLine("UPDATE #Pokoje SET IDTypyPokoju=" & clsSQLDatabase.NotNull(TypPokoje.ID))
            End If
            If Not CenovaSkupina Is Nothing Then
                sbSQL.AppendLine("UPDATE #Pokoje SET IDCenoveSkupiny=" & clsSQLDatabase.NotNull(CenovaSkupina.ID))
            End If
            sbSQL.AppendLine("INSERT INTO Kapacity (IDCenoveSkupiny, IDTypyPokoju, Nazev, Zmenil, Zmeneno)")
            ' The GROUP BY creates one new capacity per missing pair, however many rooms need it.
            ' The name is the group's bed count followed by "L"; for example, Luzek 3 gives "3L".
            sbSQL.AppendLine("SELECT P.IDCenoveSkupiny, P.IDTypyPokoju, CAST(CS.Luzek as VARCHAR)+'L', -1, GetDate()")
            sbSQL.AppendLine("FROM #Pokoje P")
            sbSQL.AppendLine("INNER JOIN CenoveSkupiny CS ON CS.ID=P.IDCenoveSkupiny")
            sbSQL.AppendLine("LEFT JOIN Kapacity K ON K.IDCenoveSkupiny=P.IDCenoveSkupiny AND K.IDTypyPokoju=P.IDTypyPokoju")
            sbSQL.AppendLine("WHERE K.ID IS NULL")
            sbSQL.AppendLine("GROUP BY P.IDCenoveSkupiny, P.IDTypyPokoju, CS.Luzek")
            sbSQL.AppendLine("UPDATE P")
            sbSQL.AppendLine("SET IDKapacity=K.ID")
            sbSQL.AppendLine("FROM #Pokoje P ")
            sbSQL.AppendLine("INNER JOIN Kapacity K ON K.IDCenoveSkupiny=P.IDCenoveSkupiny AND K.IDTypyPokoju=P.IDTypyPokoju")
            ' Rooms whose resolved capacity equals the one they already have are removed from the
            ' temp table, so their change stamp is not touched.
            sbSQL.AppendLine("DELETE FROM PT")
            sbSQL.AppendLine("FROM #Pokoje PT")
            sbSQL.AppendLine("INNER JOIN Pokoje P ON P.ID=PT.ID")
            sbSQL.AppendLine("WHERE PT.IDKapacity=P.IDKapacity")
            ' The change stamp uses -1 instead of DBBase.Logged.
            sbSQL.AppendLine("UPDATE Pokoje")
            sbSQL.AppendLine("SET IDKapacity=PT.IDKapacity, Zmenil=-1, Zmeneno=GetDate()")
            sbSQL.AppendLine("FROM Pokoje P ")
            sbSQL.AppendLine("INNER JOIN #Pokoje PT ON PT.ID=P.ID")
        End If
        sbSQL.AppendLine(colPokoje.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM #Pokoje)")
        Return RemoteDB.SQL(sbSQL.ToString)
    End Function

    ''' <summary>
    ''' Puts the given rooms out of service between Zacatek and Konec inside one transaction. It
    ''' returns the IDs of the out-of-service periods it widened or created.
    ''' </summary>
    Friend Shared Function NastavMimoProvozHromadne(IDcka As List(Of String), Zacatek As Date, Konec As Date)
        Dim sbSQL As New Text.StringBuilder
        sbSQL.AppendLine("DECLARE @Zacatek DATE = " & clsSQLDatabase.NotNull(Zacatek))
        sbSQL.AppendLine("DECLARE @Konec DATE = " & clsSQLDatabase.NotNull(Konec))
        sbSQL.AppendLine("DECLARE @Logged SMALLINT  = " & clsSQLDatabase.NotNull(DBBase.Logged))
        sbSQL.AppendLine("")
        sbSQL.AppendLine("BEGIN TRAN")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("CREATE TABLE #Zmenene (ID INT)")
        sbSQL.AppendLine("CREATE TABLE #IDPokoju ( ID INT)")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("INSERT INTO #IDPokoju(ID)")
        sbSQL.AppendLine("SELECT ID")
        sbSQL.AppendLine("FROM Pokoje ")
        sbSQL.AppendLine("WHERE ID IN (" & String.Join(", ", IDcka.Select(Function(id) Integer.Parse(id).ToString).ToArray) & ")")
        sbSQL.AppendLine("")

        'vypustim pokoje na ktere neco je ubytovane
        sbSQL.AppendLine("DELETE FROM #IDPokoju")
        ' Two periods overlap when each starts before the other ends. A room with any
        ' non-cancelled stay overlapping the range is therefore left out entirely.
        sbSQL.AppendLine("WHERE ID IN (SELECT IDPokoje FROM Ubytovani WHERE Zruseno IS NULL AND Zacatek<@Konec AND Konec>@Zacatek)")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("SELECT ID, IDPokoje")
        sbSQL.AppendLine("INTO #OpravaObdobi")
        sbSQL.AppendLine("FROM ObdobiMimoProvozPokoju")
        ' An existing period counts here when its start or its end falls inside the new range.
        ' Such a period is widened instead of getting a second period added next to it.
        sbSQL.AppendLine("WHERE Zruseno IS NULL AND (Zacatek BETWEEN  @Zacatek AND @Konec OR Konec BETWEEN  @Zacatek AND @Konec)")
        sbSQL.AppendLine("		AND IDPokoje IN (SELECT ID FROM #IDPokoju)")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("UPDATE ObdobiMimoProvozPokoju")
        ' The widened period covers both ranges. For example, an existing period from the 5th to
        ' the 10th merged with a new one from the 8th to the 15th becomes the 5th to the 15th.
        sbSQL.AppendLine("SET Zacatek = CASE WHEN Zacatek < @Zacatek THEN Zacatek ELSE @Zacatek END ,")
        sbSQL.AppendLine("	Konec = CASE WHEN Konec > @Konec THEN Konec ELSE @Konec END,")
        sbSQL.AppendLine("	Zmenil = @Logged,")
        sbSQL.AppendLine("	Zmeneno = GETDATE()")
        sbSQL.AppendLine("OUTPUT inserted.id INTO #Zmenene")
        sbSQL.AppendLine("WHERE ID IN (SELECT ID FROM #OpravaObdobi)")
        sbSQL.AppendLine("")
        ' Rooms that were handled by widening are dropped, so only the remaining rooms get a new
        ' period inserted below.
        sbSQL.AppendLine("DELETE FROM #IDPokoju")
        sbSQL.AppendLine("WHERE ID IN (SELECT IDPokoje FROM #OpravaObdobi)")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("INSERT INTO ObdobiMimoProvozPokoju (IDPokoje, Zacatek, Konec, Zadano, IDUzivateleZadal, Zmeneno, Zmenil)")
        sbSQL.AppendLine("OUTPUT inserted.Id INTO #Zmenene")
        sbSQL.AppendLine("SELECT ID, @Zacatek, @Konec, GETDATE(), @Logged, GETDATE(), @Logged")
        sbSQL.AppendLine("FROM #IDPokoju")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("")

        sbSQL.AppendLine("SELECT * FROM #Zmenene")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("COMMIT")
        Return RemoteDB.SQL(sbSQL.ToString, New clsSQLDatabase.QueryParams())
    End Function

    ''' <summary>
    ''' Removes out-of-service time between Zacatek and Konec from the given rooms, all inside one
    ''' transaction. Periods are split, trimmed or cancelled depending on how they overlap the
    ''' range. It returns the IDs of every period it inserted or changed.
    ''' </summary>
    Friend Shared Function ZrusMimoProvozHromadne(IDcka As List(Of String), Zacatek As Date, Konec As Date)
        Dim sbSQL As New Text.StringBuilder
        sbSQL.AppendLine("DECLARE @Zacatek DATE = " & clsSQLDatabase.NotNull(Zacatek))
        sbSQL.AppendLine("DECLARE @Konec DATE = " & clsSQLDatabase.NotNull(Konec))
        sbSQL.AppendLine("DECLARE @Logged SMALLINT  = " & clsSQLDatabase.NotNull(DBBase.Logged))
        sbSQL.AppendLine("")
        sbSQL.AppendLine("BEGIN TRAN")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("CREATE TABLE #Zmenene (ID INT)")
        sbSQL.AppendLine("CREATE TABLE #IDPokoju ( ID INT)")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("INSERT INTO #IDPokoju(ID)")
        sbSQL.AppendLine("SELECT ID")
        sbSQL.AppendLine("FROM Pokoje ")
        sbSQL.AppendLine("WHERE ID IN (" & String.Join(", ", IDcka.Select(Function(id) Integer.Parse(id).ToString).ToArray) & ")")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("INSERT INTO ObdobiMimoProvozPokoju (IDPokoje, Zacatek, Konec, Zadano, IDUzivateleZadal, Zmeneno, Zmenil)")
        sbSQL.AppendLine("OUTPUT inserted.ID INTO #Zmenene")
        ' A period that encloses the range is split. First a copy is inserted from @Konec to the
        ' original end. This has to run before the trim below, because the trim overwrites the
        ' original Konec that the copy reads.
        sbSQL.AppendLine("SELECT IDPokoje, @Konec, Konec, Zadano, IDUzivateleZadal, GETDATE(), @Logged")
        sbSQL.AppendLine("FROM ObdobiMimoProvozPokoju")
        sbSQL.AppendLine("WHERE IDPokoje IN (SELECT ID FROM #IDPokoju) AND Zruseno IS NULL AND Zacatek<@Zacatek AND Konec>@Konec")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("UPDATE ObdobiMimoProvozPokoju")
        ' Periods that start before the range and run into it are cut to end at @Zacatek. This
        ' also turns an enclosing period into its left part. Example: cancelling the 5th–10th from
        ' a period running the 1st–20th leaves the 1st–5th, plus the 10th–20th copy.
        sbSQL.AppendLine("SET Zmeneno=GETDATE(), Zmenil=@Logged, Konec=@Zacatek")
        sbSQL.AppendLine("OUTPUT inserted.ID INTO #Zmenene")
        sbSQL.AppendLine("WHERE IDPokoje IN (SELECT ID FROM #IDPokoju) AND Zruseno IS NULL AND Konec>@Zacatek AND Zacatek<@Zacatek")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("UPDATE ObdobiMimoProvozPokoju")
        ' Periods that run past the end of the range are moved to start at @Konec. Neither the new
        ' copy, which starts exactly at @Konec, nor the left parts just trimmed match this
        ' condition.
        sbSQL.AppendLine("SET Zmeneno=GETDATE(), Zmenil=@Logged, Zacatek=@Konec")
        sbSQL.AppendLine("OUTPUT inserted.ID INTO #Zmenene")
        sbSQL.AppendLine("WHERE IDPokoje IN (SELECT ID FROM #IDPokoju) AND Zruseno IS NULL AND Zacatek<@Konec AND Konec>@Konec")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("UPDATE ObdobiMimoProvozPokoju")
        ' Periods lying wholly inside the range are not deleted. They are cancelled by stamping
        ' Zruseno and the cancelling user.
        sbSQL.AppendLine("SET Zmeneno=GETDATE(), Zmenil=@Logged, Zruseno=GETDATE(), IDUzivateleZrusil=@Logged")
        sbSQL.AppendLine("OUTPUT inserted.ID INTO #Zmenene")
        sbSQL.AppendLine("WHERE IDPokoje IN (SELECT ID FROM #IDPokoju) AND Zruseno IS NULL AND Zacatek>=@Zacatek AND Konec<=@Konec")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("SELECT * FROM #Zmenene")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("COMMIT")
        Return RemoteDB.SQL(sbSQL.ToString, New clsSQLDatabase.QueryParams())
    End Function

    ''' <summary>
    ''' Returns the room row for each non-cancelled stay that overlaps the range. A room with
    ''' several such stays appears once per stay. The overlap test is the same one
    ''' NastavMimoProvozHromadne uses to leave rooms out.
    ''' </summary>
    Public Shared Function ZkontrolujKolizeMimoProvozHromadne(IDcka As List(Of String), Zacatek As Date, Konec As Date) As DataTable
        Dim sbSQL As New Text.StringBuilder
        sbSQL.AppendLine("DECLARE @Zacatek DATE = " & clsSQLDatabase.NotNull(Zacatek))
        sbSQL.AppendLine("DECLARE @Konec DATE = " & clsSQLDatabase.NotNull(Konec))
        sbSQL.AppendLine("")

        sbSQL.AppendLine("CREATE TABLE #IDPokoju ( ID INT)")
        sbSQL.AppendLine("")
        sbSQL.AppendLine("INSERT INTO #IDPokoju(ID)")
        sbSQL.AppendLine("SELECT ID")
        sbSQL.AppendLine("FROM Pokoje ")
        sbSQL.AppendLine("WHERE ID IN (" & String.Join(", ", IDcka.Select(Function(id) Integer.Parse(id).ToString).ToArray) & ")")
        sbSQL.AppendLine("")

        sbSQL.AppendLine("SELECT P.* ")
        sbSQL.AppendLine("FROM Ubytovani U")
        sbSQL.AppendLine("INNER JOIN Pokoje P ON P.ID = U.IDPokoje")
        sbSQL.AppendLine("WHERE IDPokoje IN (SELECT ID FROM #IDPokoju) AND Zacatek<@Konec AND Konec>@Zacatek AND U.Zruseno IS NULL")
        sbSQL.AppendLine("")

        Return RemoteDB.SQL(sbSQL.ToString)

    End Function

    ''' <summary>
    ''' Returns the largest number of beds in use at the same time on one room within the range,
    ''' counting only stays without an extra bed. MimoUbytovani, when it is already saved, is left
    ''' out of the count.
    ''' </summary>
    Friend Shared Function PocetObsazenychLuzekNaPokoji(Pokoj As clsPokoj, Zacatek As Date, Konec As Date, MimoUbytovani As clsUbytovani) As Integer
        Dim sb As New Text.StringBuilder()
        sb.AppendLine("DECLARE @Zacatek datetime = " & clsSQLDatabase.NotNull(Zacatek))
        sb.AppendLine("DECLARE @Konec datetime = " & clsSQLDatabase.NotNull(Konec))
        sb.AppendLine("DECLARE @IDPokoje integer = " & clsSQLDatabase.NotNull(Pokoj.ID))
        ' -1 stays in place when MimoUbytovani is Nothing or new, so no saved stay is excluded
        ' because of it.
        sb.AppendLine("DECLARE @IDMimoUbytovani integer = -1")
        If MimoUbytovani IsNot Nothing AndAlso Not MimoUbytovani.IsNew Then
            sb.AppendLine("SET @IDMimoUbytovani=" & clsSQLDatabase.NotNull(MimoUbytovani.ID))
        End If
        sb.AppendLine("SELECT ID, Zacatek, Konec INTO #U")
        sb.AppendLine("FROM Ubytovani WITH (NOLOCK)")
        sb.AppendLine("WHERE Zruseno IS NULL AND Zacatek<@Konec AND Konec>@Zacatek AND Pristylka=0 AND IDPokoje=@IDPokoje AND ID<>@IDMimoUbytovani")
        ' ISNULL turns the empty case into 0, so with no overlapping stays the result is 0 rather
        ' than NULL.
        sb.AppendLine("SELECT  ISNULL(MAX(Pocet),0) AS Obsazeno")
        sb.AppendLine("FROM (SELECT U1.ID, COUNT(*) as Pocet")
        sb.AppendLine("   FROM #U U1")
        ' For each stay, this counts the stays, including itself, that have begun by its start and
        ' have not yet ended. Concurrent occupancy can only rise at some stay's start, so the
        ' maximum of these counts is the peak. Example: stays 1–5, 3–8 and 6–9 give counts of 1, 2
        ' and 2, so the result is 2.
        sb.AppendLine("   INNER JOIN #U U2 ON U2.Zacatek<=U1.Zacatek AND U2.Konec>U1.Zacatek")
        sb.AppendLine("  	GROUP BY U1.ID) T")
        Dim dt = RemoteDB.SQL(sb.ToString)
        If dt.Rows.Count = 0 Then
            Return 0
        Else
            Return CInt(dt.Rows(0).Item(0))
        End If
    End Function


    ''' <summary>
    ''' Counts the non-cancelled stays in group IDSkupiny on the room at position
    ''' PoradiPokojeSkupina. Types 'U' and 'R' count only without an extra bed, while type 'L'
    ''' always counts.
    ''' </summary>
    Friend Shared Function ObsazenoNaPokojiVeSkupine(IDSkupiny As Integer, PoradiPokojeSkupina As Integer) As Integer
        Dim sb As New Text.StringBuilder
        Dim obsazeno = 0

        sb.AppendLine("DECLARE @IDSkupiny AS INT=" & clsSQLDatabase.NotNull(IDSkupiny))
        sb.AppendLine("DECLARE @PoradiPokoje AS INT=" & clsSQLDatabase.NotNull(PoradiPokojeSkupina))
        sb.AppendLine("DECLARE @Obsazeno AS INT")
        sb.AppendLine("")
        sb.AppendLine("SELECT @Obsazeno=COUNT(*)")
        sb.AppendLine("FROM Ubytovani U")
        sb.AppendLine("WHERE U.Zruseno IS NULL AND U.IDSkupiny=@IDSkupiny AND U.PoradiPokojeSkupina=@PoradiPokoje AND ((U.IDkTypyUbytovani IN ('U', 'R') AND U.Pristylka=0) OR U.IDkTypyUbytovani='L') ")
        sb.AppendLine("")
        sb.AppendLine("SELECT @Obsazeno AS Obsazeno ")


        Dim dt As DataTable
        dt = RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams)

        ' The final SELECT always returns exactly one row, so Rows(0) is present. A NULL would
        ' leave the result at 0.
        If Not IsDBNull(dt.Rows(0).Item("Obsazeno")) Then obsazeno = CInt(dt.Rows(0).Item("Obsazeno"))

        Return obsazeno
    End Function

    ''' <summary>
    ''' Forwards all its arguments to the overload that takes one more string, passing an empty
    ''' string for it.
    ''' </summary>
    Friend Shared Function seznamPrazdnychPokoju(Zacatek As Date, Konec As Date, TypOsoby As clsTypOsoby, TypObsazeniPokoje As clsPokoj.TypObsazeniPokoje, MuzZenaVse As Char, IgnorovarPohlavi As Boolean) As DataTable
        Return seznamPrazdnychPokoju(Zacatek, Konec, TypOsoby, TypObsazeniPokoje, MuzZenaVse, IgnorovarPohlavi, "")
    End Function

End Class
