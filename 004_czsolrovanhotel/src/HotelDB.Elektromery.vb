Imports cz.solrovan.sys
Imports cz.solrovan.common

Partial Public Class HotelDB
    Inherits DBBase

#Region "Ceny sluzeb"

    ''' <summary>
    ''' Zkopíruje data z ceníku služby na jiný typ ubytovací služby. Pokud tuto procedurů aplikujeme na existující vazby,
    ''' tak se nejdříve smažou. 
    ''' </summary>
    ''' <param name="Odkud">Typ ubytovací služby, ze kterého se budou data kopírovat</param>
    ''' <param name="Kam">Typ ubytovací služby, do kterého budou data kopírována</param>
    ''' <remarks></remarks>
    Friend Shared Sub ZkopirovatZRadku(ByVal Odkud As clsTypUbytovaciSluzby, ByVal Kam As clsTypUbytovaciSluzby)
        ' nejdříve se smažou existující
        Dim sb As New Text.StringBuilder
        ' The copy runs as one SQL batch sent in a single call, and BEGIN TRAN/COMMIT TRAN wrap
        ' the snapshot, the cancellation of the target prices and the inserted copies into one
        ' transaction.
        sb.AppendLine("BEGIN TRAN")
        ' @Zmeny collects the IDs of every CenySluzeb row this batch touches, both the cancelled
        ' target rows and the new copies, so the SELECT appended after COMMIT returns exactly
        ' those rows.
        sb.AppendLine("DECLARE @Zmeny TABLE (ID INT)")
        ' clsSQLDatabase.NotNull turns each value into literal SQL text, so the IDs and the user
        ' are built into the batch instead of being passed as parameters.
        sb.AppendLine("DECLARE @IDOdkud AS INT =" & clsSQLDatabase.NotNull(Odkud.ID))
        sb.AppendLine("DECLARE @IDKam AS INT =" & clsSQLDatabase.NotNull(Kam.ID))
        sb.AppendLine("DECLARE @Uzivatel AS INT =" & clsSQLDatabase.NotNull(Logged))
        ' The source's active prices are copied into a table variable before the target is
        ' cancelled. When Odkud and Kam are the same type, the UPDATE cancels the source rows, yet
        ' the snapshot still holds them and they are inserted again as new rows.
        sb.AppendLine("DECLARE @Zkopiruj TABLE (ID INT, IDTypyOsob INT, Cena MONEY, Zacatek DATE)")
        sb.AppendLine("INSERT INTO @Zkopiruj ")
        sb.AppendLine("   SELECT ID, IDTypyOsob, Cena, Zacatek ")
        sb.AppendLine("   FROM CenySluzeb ")
        sb.AppendLine("   WHERE IDTypyUbytovacichSluzeb = @IDOdkud ")
        sb.AppendLine("       AND Zruseno IS NULL ")
        ' Existing target prices are not deleted. They get Zruseno and the cancelling user stamped
        ' on them, and only rows where Zruseno is still NULL are affected, so older cancelled
        ' history stays as it is.
        sb.AppendLine("UPDATE CenySluzeb ")
        sb.AppendLine("SET IDUzivateleZrusil = @Uzivatel, Zruseno = GETDATE(), Zmenil = @Uzivatel, Zmeneno = GETDATE() ")
        sb.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        sb.AppendLine("WHERE IDTypyUbytovacichSluzeb = @IDKam ")
        sb.AppendLine("   AND Zruseno IS NULL")
        ' The loop runs once for each snapshot row: @Length is taken from @Zkopiruj and the
        ' counter stops after that many fetches. Three source prices give three inserts, and an
        ' empty snapshot leaves the target with no active prices.
        sb.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @Zkopiruj) ")
        sb.AppendLine("DECLARE @Counter AS INT = 0 ")
        sb.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Zkopiruj ")
        sb.AppendLine("DECLARE @IDTypyOsob AS INT ")
        sb.AppendLine("DECLARE @Cena AS MONEY ")
        sb.AppendLine("DECLARE @Zacatek AS DATE ")
        sb.AppendLine("DECLARE @ID AS INT")
        sb.AppendLine("OPEN Kursor ")
        sb.AppendLine("WHILE(@Counter < @Length) ")
        sb.AppendLine("BEGIN ")
        sb.AppendLine("   FETCH NEXT FROM Kursor INTO @ID ")
        ' Each column of the current row is read back from the snapshot by the ID the cursor just
        ' fetched.
        sb.AppendLine("   SET @IDTypyOsob = (SELECT IDTypyOsob FROM @Zkopiruj WHERE ID = @ID) ")
        sb.AppendLine("   SET @Cena = (SELECT Cena FROM @Zkopiruj WHERE ID = @ID) ")
        sb.AppendLine("   SET @Zacatek = (SELECT Zacatek FROM @Zkopiruj WHERE ID = @ID)")
        ' A copy keeps the person type, price and start date of its source row, but gets @IDKam as
        ' its service type and the current user and time as creator and last editor.
        sb.AppendLine("   INSERT INTO CenySluzeb(IDTypyUbytovacichSluzeb, IDTypyOsob, Cena, Zacatek, IDUzivateleZadal, Zadano, Zmenil, Zmeneno) ")
        sb.AppendLine("   OUTPUT inserted.ID INTO @Zmeny ")
        sb.AppendLine("   VALUES(@IDKam, @IDTypyOsob, @Cena, @Zacatek, @Uzivatel, GETDATE(), @Uzivatel, GETDATE()) ")
        sb.AppendLine("   SET @Counter += 1 ")
        sb.AppendLine("END")
        sb.AppendLine("CLOSE Kursor")
        sb.AppendLine("COMMIT TRAN")
        ' This runs after COMMIT in the same batch, so its rows are the DataTable that SQL
        ' returns. The appended text starts with AND, so LoadCommandForAllMembers must end in a
        ' WHERE clause it can extend.
        sb.AppendLine(colCenySluzeb.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")
        Dim dt As DataTable = HotelDB.RemoteDB.SQL(sb.ToString)
        ' The cancelled and the newly inserted rows are merged into the shared colCenySluzeb
        ' table, so it shows the change without a full reload.
        colCenySluzeb.UpdateSharedTable(dt)
    End Sub

    ''' <summary>
    ''' Zkopíruje data z ceníku služby na jiný typ osoby. Pokud tuto procedurů aplikujeme na existující vazby,
    ''' tak se nejdříve smažou. 
    ''' </summary>
    ''' <param name="Odkud">Typ osoby, ze kterého se budou data kopírovat</param>
    ''' <param name="Kam">Typ osoby, do kterého budou data kopírována</param>
    ''' <remarks></remarks>
    Friend Shared Sub ZkopirovatZeSloupceCenSluzeb(ByVal Odkud As clsTypOsoby, ByVal Kam As clsTypOsoby)
        ' nejdříve se smažou existující
        Dim sb As New Text.StringBuilder
        ' Works the same way as ZkopirovatZRadku but keys on IDTypyOsob: the active prices of
        ' person type Odkud, across all service types, replace every active price of person type
        ' Kam.
        sb.AppendLine("BEGIN TRAN")
        sb.AppendLine("DECLARE @Zmeny TABLE (ID INT)")
        sb.AppendLine("DECLARE @IDOdkud AS INT =" & clsSQLDatabase.NotNull(Odkud.ID))
        sb.AppendLine("DECLARE @IDKam AS INT =" & clsSQLDatabase.NotNull(Kam.ID))
        sb.AppendLine("DECLARE @Uzivatel AS INT =" & clsSQLDatabase.NotNull(Logged))
        ' The snapshot carries IDTypyUbytovacichSluzeb instead of IDTypyOsob, because here the
        ' service type is copied and the person type is replaced.
        sb.AppendLine("DECLARE @Zkopiruj TABLE (ID INT, IDTypyUbytovacichSluzeb INT, Cena MONEY, Zacatek DATE)")
        sb.AppendLine("INSERT INTO @Zkopiruj ")
        sb.AppendLine("   SELECT ID, IDTypyUbytovacichSluzeb, Cena, Zacatek ")
        sb.AppendLine("   FROM CenySluzeb ")
        sb.AppendLine("   WHERE IDTypyOsob = @IDOdkud ")
        sb.AppendLine("       AND Zruseno IS NULL ")
        ' Every active price of the target person type is cancelled, including service types the
        ' source has no price for. After the batch, the target holds exactly the source's set of
        ' prices.
        sb.AppendLine("UPDATE CenySluzeb ")
        sb.AppendLine("SET IDUzivateleZrusil = @Uzivatel, Zruseno = GETDATE(), Zmenil = @Uzivatel, Zmeneno = GETDATE() ")
        sb.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        sb.AppendLine("WHERE IDTypyOsob = @IDKam ")
        sb.AppendLine("   AND Zruseno IS NULL")
        sb.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @Zkopiruj) ")
        sb.AppendLine("DECLARE @Counter AS INT = 0 ")
        sb.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Zkopiruj ")
        sb.AppendLine("DECLARE @IDTypyUbytovacichSluzeb AS INT ")
        sb.AppendLine("DECLARE @Cena AS MONEY ")
        sb.AppendLine("DECLARE @Zacatek AS DATE ")
        sb.AppendLine("DECLARE @ID AS INT")
        sb.AppendLine("OPEN Kursor ")
        sb.AppendLine("WHILE(@Counter < @Length) ")
        sb.AppendLine("BEGIN ")
        sb.AppendLine("   FETCH NEXT FROM Kursor INTO @ID ")
        sb.AppendLine("   SET @IDTypyUbytovacichSluzeb = (SELECT IDTypyUbytovacichSluzeb FROM @Zkopiruj WHERE ID = @ID) ")
        sb.AppendLine("   SET @Cena = (SELECT Cena FROM @Zkopiruj WHERE ID = @ID) ")
        sb.AppendLine("   SET @Zacatek = (SELECT Zacatek FROM @Zkopiruj WHERE ID = @ID)")
        sb.AppendLine("   INSERT INTO CenySluzeb(IDTypyUbytovacichSluzeb, IDTypyOsob, Cena, Zacatek, IDUzivateleZadal, Zadano, Zmenil, Zmeneno) ")
        sb.AppendLine("   OUTPUT inserted.ID INTO @Zmeny ")
        ' Unlike the row copy, the service type comes from the snapshot and @IDKam goes into the
        ' IDTypyOsob column.
        sb.AppendLine("   VALUES(@IDTypyUbytovacichSluzeb, @IDKam, @Cena, @Zacatek, @Uzivatel, GETDATE(), @Uzivatel, GETDATE()) ")
        sb.AppendLine("   SET @Counter += 1 ")
        sb.AppendLine("END")
        sb.AppendLine("CLOSE Kursor")
        sb.AppendLine("COMMIT TRAN")
        ' Returns the cancelled and new rows for the cache merge in the same way as the row copy.
        sb.AppendLine(colCenySluzeb.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")
        Dim dt As DataTable = HotelDB.RemoteDB.SQL(sb.ToString)
        colCenySluzeb.UpdateSharedTable(dt)
    End Sub

#End Region

#Region "Elektromery"

    ''' <summary>
    ''' Smaže elektromer
    ''' </summary>
    ''' <param name="ID">ID elektromeru</param>
    ''' <remarks></remarks>
    Friend Shared Sub SmazElektromer(ByVal ID As Integer)
        ' Removes the meter row outright with DELETE, unlike the price methods above, which stamp
        ' Zruseno.
        Dim sb As New Text.StringBuilder
        sb.AppendLine("DELETE FROM Elektromery")
        sb.AppendLine("WHERE ID =" & clsSQLDatabase.NotNull(ID))
        HotelDB.RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams)
    End Sub

    ''' <summary>
    ''' Turns a comma-separated ID list into text for a SQL IN clause. Each part is trimmed of
    ''' spaces and single quotes, empty parts are skipped, and each number is parsed and written
    ''' back in invariant culture, so " '12', 7,, '003'" becomes "12,7,3".
    ''' </summary>
    Private Shared Function SeznamID(ByVal IDs As String) As String
        ' A null or empty list becomes '' so the IN ( ) clause built by the callers is still
        ' complete SQL.
        If String.IsNullOrEmpty(IDs) Then Return "''"
        Dim cisla As New System.Collections.Generic.List(Of String)
        For Each cast As String In IDs.Split(","c)
            Dim hodnota As String = cast.Trim().Trim("'"c).Trim()
            If hodnota.Length = 0 Then Continue For
            ' Long.Parse throws for any part that is not a whole number (FormatException) or that
            ' does not fit in a Long (OverflowException). The exception reaches the caller before
            ' any SQL is sent.
            cisla.Add(Long.Parse(hodnota, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        ' Input made only of commas, spaces or quotes ends up here with no numbers and gets the
        ' same '' result as empty input.
        If cisla.Count = 0 Then Return "''"
        Return String.Join(",", cisla)
    End Function

    ''' <summary>
    ''' Unlinks the meters from the listed rooms by setting Pokoje.IDElektromery to NULL. The
    ''' Elektromery rows themselves are left in place.
    ''' </summary>
    Friend Shared Sub SmazElektromeryUPokojuHromadne(ByVal PokojeIDs As String)
        Dim sb As New Text.StringBuilder
        PokojeIDs = SeznamID(PokojeIDs)
        sb.AppendLine("UPDATE Pokoje")
        ' The logged-in user ID is joined into the SQL text directly, without NotNull.
        sb.AppendLine("SET IDElektromery=NULL, Zmeneno=GETDATE(), Zmenil=" & DBBase.Logged)
        sb.AppendLine("WHERE ID IN (" & PokojeIDs & ")")

        HotelDB.RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams)
        ' Only the rooms collection is refreshed, because this batch changes Pokoje alone.
        colPokoje.UpdateSharedTable()
    End Sub

    ''' <summary>
    ''' Creates a separate new meter for each listed room that has none. Rooms that already have a
    ''' meter are filtered out by the cursor query, so running it twice creates no extra meters.
    ''' </summary>
    Friend Shared Sub NastavElektromeryUPokojuHromadne(ByVal PokojeIDs As String)
        Dim sb As New Text.StringBuilder
        PokojeIDs = SeznamID(PokojeIDs)
        sb.AppendLine("DECLARE @PokojID AS INT")
        sb.AppendLine("DECLARE @Logged AS SMALLINT = " & DBBase.Logged)
        sb.AppendLine("")
        sb.AppendLine("DECLARE pokoje_cursor CURSOR FOR")
        sb.AppendLine("	SELECT ID")
        sb.AppendLine("	FROM Pokoje")
        sb.AppendLine("	WHERE IDElektromery IS NULL AND ID IN (" & PokojeIDs & ")")
        sb.AppendLine("")
        sb.AppendLine("OPEN pokoje_cursor")
        sb.AppendLine("")
        sb.AppendLine("FETCH NEXT FROM pokoje_cursor")
        sb.AppendLine("INTO @PokojID")
        sb.AppendLine("")
        ' Standard cursor loop: one fetch before the loop and one at the end of each pass,
        ' repeating while @@FETCH_STATUS reports a row was read.
        sb.AppendLine("WHILE @@FETCH_STATUS = 0")
        sb.AppendLine("BEGIN")
        sb.AppendLine("")
        sb.AppendLine("	INSERT INTO Elektromery(Nazev, Zmenil, Zmeneno)")
        ' Every created meter gets the same name, the text returned by Roos.GRS(4533), placed into
        ' the SQL as a quoted literal.
        sb.AppendLine("	VALUES ('" & (Roos.GRS(4533)) & "', @Logged, GETDATE())")
        sb.AppendLine("")
        sb.AppendLine("	UPDATE Pokoje")
        ' SCOPE_IDENTITY() returns the ID generated by the INSERT just above in the same scope, so
        ' each room is linked to the meter created for it in this pass. Listing rooms 5 and 9
        ' yields two new meters, one per room.
        sb.AppendLine("	SET IDElektromery=SCOPE_IDENTITY(), Zmeneno=GETDATE(), Zmenil=" & DBBase.Logged)
        sb.AppendLine("	WHERE ID=@PokojID")
        sb.AppendLine("")
        sb.AppendLine("	FETCH NEXT FROM pokoje_cursor ")
        sb.AppendLine("	INTO @PokojID")
        sb.AppendLine("END")
        sb.AppendLine("CLOSE pokoje_cursor")

        HotelDB.RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams)
        ' Both collections are refreshed, because the batch adds meters and changes rooms.
        colElektromery.UpdateSharedTable()
        colPokoje.UpdateSharedTable()
    End Sub

    ''' <summary>
    ''' Gives the listed rooms one meter per cell (IDBunky): rooms of the same cell share a meter.
    ''' Only listed rooms that belong to a cell and have no meter yet are processed.
    ''' </summary>
    Friend Shared Sub NastavElektromeryUBunekHromadne(ByVal PokojeIDs As String)
        Dim sb As New Text.StringBuilder
        PokojeIDs = SeznamID(PokojeIDs)
        sb.AppendLine("DECLARE @PokojID AS INT")
        sb.AppendLine("DECLARE @IDElektromeru AS SMALLINT")
        sb.AppendLine("DECLARE @IDBunky AS SMALLINT")
        sb.AppendLine("DECLARE @Logged AS SMALLINT = " & DBBase.Logged)
        sb.AppendLine("")
        sb.AppendLine("DECLARE pokoje_cursor CURSOR FOR")
        sb.AppendLine("	SELECT ID")
        sb.AppendLine("	FROM Pokoje")
        sb.AppendLine("	WHERE IDElektromery IS NULL AND IDBunky IS NOT NULL AND ID IN (" & PokojeIDs & ")")
        sb.AppendLine("")
        sb.AppendLine("OPEN pokoje_cursor")
        sb.AppendLine("")
        sb.AppendLine("FETCH NEXT FROM pokoje_cursor")
        sb.AppendLine("INTO @PokojID")
        sb.AppendLine("")
        sb.AppendLine("WHILE @@FETCH_STATUS = 0")
        sb.AppendLine("BEGIN")
        sb.AppendLine("")
        ' Both variables are reset on each pass because a SELECT assignment that matches no row
        ' leaves the variable unchanged, so a value from the previous room would otherwise carry
        ' over.
        sb.AppendLine("   SET @IDElektromeru = NULL")
        sb.AppendLine("   SET @IDBunky = NULL")
        sb.AppendLine("")
        sb.AppendLine("   SELECT @IDBunky=IDBunky")
        sb.AppendLine("   FROM Pokoje")
        sb.AppendLine("   WHERE ID=@PokojID")
        sb.AppendLine("")
        ' Looks for a meter already attached to another listed room of the same cell. This
        ' separate query sees updates made earlier in the loop: if rooms 5 and 6 share cell 2,
        ' room 5 gets a new meter, and room 6 then finds that meter and reuses it. Rooms outside
        ' PokojeIDs are never searched.
        sb.AppendLine("   SELECT TOP(1) @IDElektromeru=IDElektromery")
        sb.AppendLine("   FROM Pokoje")
        sb.AppendLine("   WHERE IDBunky=@IDBunky AND IDElektromery IS NOT NULL AND ID IN (" & PokojeIDs & ")")
        sb.AppendLine("")
        ' No meter in the cell yet, so a new one is created and attached the same way as in
        ' NastavElektromeryUPokojuHromadne.
        sb.AppendLine("   IF @IDElektromeru IS NULL")
        sb.AppendLine("   BEGIN")
        sb.AppendLine("	    INSERT INTO Elektromery(Nazev, Zmenil, Zmeneno)")
        sb.AppendLine("	    VALUES ('" & (Roos.GRS(4533)) & "', @Logged, GETDATE())")
        sb.AppendLine("")
        sb.AppendLine("	    UPDATE Pokoje")
        sb.AppendLine("	    SET IDElektromery=SCOPE_IDENTITY(), Zmeneno=GETDATE(), Zmenil=" & DBBase.Logged)
        sb.AppendLine("	    WHERE ID=@PokojID")
        sb.AppendLine("   END")
        sb.AppendLine("   ELSE")
        sb.AppendLine("   BEGIN")
        ' Otherwise the room joins the meter found for its cell, and no new Elektromery row is
        ' written.
        sb.AppendLine("       UPDATE Pokoje")
        sb.AppendLine("       SET IDElektromery=@IDElektromeru, Zmeneno=GETDATE(), Zmenil=" & DBBase.Logged)
        sb.AppendLine("       WHERE ID=@PokojID")
        sb.AppendLine("   END")
        sb.AppendLine("")
        sb.AppendLine("	FETCH NEXT FROM pokoje_cursor ")
        sb.AppendLine("	INTO @PokojID")
        sb.AppendLine("")
        sb.AppendLine("END")
        sb.AppendLine("CLOSE pokoje_cursor")

        HotelDB.RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams)
        ' Both collections are refreshed because new meters may have been inserted and rooms
        ' relinked.
        colElektromery.UpdateSharedTable()
        colPokoje.UpdateSharedTable()
    End Sub

#End Region

#Region "Elektromerove odecty"

    ''' <summary>
    ''' Lists every meter that is attached to a room or has at least one reading; UNION removes
    ''' meters that appear in both halves. Callers get Nothing instead of an empty table when there
    ''' are none.
    ''' </summary>
    Friend Shared Function DejPouziteElektromery() As DataTable
        Dim sb As New Text.StringBuilder
        sb.AppendLine("SELECT DISTINCT E.*")
        ' The NOLOCK table hint reads these tables without taking shared locks.
        sb.AppendLine("FROM Pokoje P WITH (NOLOCK)")
        sb.AppendLine("INNER JOIN Elektromery E ON E.ID=P.IDElektromery")
        sb.AppendLine("UNION")
        sb.AppendLine("SELECT DISTINCT E2.*")
        sb.AppendLine("FROM ElektromeryOdecty EO WITH (NOLOCK)")
        sb.AppendLine("INNER JOIN Elektromery E2 ON E2.ID=EO.IDElektromery")
        Dim dt As DataTable = HotelDB.RemoteDB.SQL(sb.ToString)
        If dt.Rows.Count > 0 Then
            Return dt
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Meters of non-cancelled rooms in one block, together with the room's floor. DISTINCT applies
    ''' to the meter columns plus Patro, so a meter serving rooms on two floors appears once for
    ''' each floor. Returns Nothing when nothing matches.
    ''' </summary>
    Friend Shared Function DejElektromeryNaBloku(ByVal IDProvozyBlok As Integer) As DataTable
        Dim sb As New Text.StringBuilder
        sb.AppendLine("SELECT DISTINCT E.*, P.Patro")
        sb.AppendLine("FROM Pokoje P WITh (NOLOCK)")
        sb.AppendLine("INNER JOIN Elektromery E ON E.ID = P.IDElektromery")
        sb.AppendLine("WHERE P.Zruseno IS NULL AND P.IDProvozyBlok = " & clsSQLDatabase.NotNull(IDProvozyBlok))
        sb.AppendLine("ORDER BY P.Patro, E.Nazev")

        Dim dt As DataTable = HotelDB.RemoteDB.SQL(sb.ToString)
        If dt.Rows.Count > 0 Then
            Return dt
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same as DejElektromeryNaBloku limited to one floor. Patro is not selected, so each meter
    ''' appears once.
    ''' </summary>
    Friend Shared Function DejElektromeryPodleBlokuAPatra(ByVal IDProvozyBlok As Integer,
                                                          ByVal Patro As Integer) As DataTable
        Dim sb As New Text.StringBuilder
        sb.AppendLine("SELECT DISTINCT E.*")
        sb.AppendLine("FROM Pokoje P WITh (NOLOCK)")
        sb.AppendLine("INNER JOIN Elektromery E ON E.ID = P.IDElektromery")
        sb.AppendLine("WHERE P.Zruseno IS NULL AND P.IDProvozyBlok = " & clsSQLDatabase.NotNull(IDProvozyBlok))
        sb.AppendLine("AND P.Patro = " & clsSQLDatabase.NotNull(Patro))
        sb.AppendLine("ORDER BY E.Nazev")

        Dim dt As DataTable = HotelDB.RemoteDB.SQL(sb.ToString)
        If dt.Rows.Count > 0 Then
            Return dt
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' For each meter attached to a room in the block, takes at most the two latest readings dated
    ''' on or before DatumOdectu, newest Zadano first on equal dates, and merges them into the
    ''' shared readings table. Readings on 1.3, 1.4 and 1.5 with date 15.4 give 1.4 and 1.3.
    ''' </summary>
    Friend Shared Sub DejOdectyElektromeruDoSharedTable(ByVal IDProvozBlok As Integer, ByVal DatumOdectu As Date)
        Dim sb As New Text.StringBuilder
        sb.AppendLine("DECLARE @IDProvoz INT = " & clsSQLDatabase.NotNull(IDProvozBlok))
        sb.AppendLine("DECLARE @Datum as DATE =" & clsSQLDatabase.NotNull(DatumOdectu))
        sb.AppendLine("SELECT DISTINCT EO.*")
        sb.AppendLine("FROM Pokoje P")
        sb.AppendLine("INNER JOIN Elektromery E ON E.ID = P.IDElektromery")
        sb.AppendLine("OUTER APPLY (SELECT TOP 2 * FROM ElektromeryOdecty EO")
        sb.AppendLine("			 WHERE EO.IDElektromery = E.ID AND EO.DatumOdectu <= @Datum")
        sb.AppendLine("			 ORDER BY DatumOdectu DESC, Zadano DESC) as EO")
        ' OUTER APPLY with EO.ID IS NOT NULL drops meters that have no reading, and DISTINCT
        ' collapses the copies produced when one meter serves several rooms.
        sb.AppendLine("WHERE P.IDProvozyBlok = @IDProvoz AND EO.ID IS NOT NULL")
        sb.AppendLine("")
        colElektromeryOdecty.UpdateSharedTable(HotelDB.RemoteDB.SQL(sb.ToString))
    End Sub

    ''' <summary>
    ''' Returns the readings needed to cover a stay: those between its start and end, plus the
    ''' closest earlier reading when none falls exactly on the start, and the closest later one when
    ''' none falls exactly on the end. Returns Nothing when nothing is found.
    ''' </summary>
    Friend Shared Function DejOdectyElektromeruPodleUbytovani(ByVal IDUbytovani As Integer) As DataTable
        Dim sb As New Text.StringBuilder
        sb.AppendLine("DECLARE @IDUbytovani AS INT =" & clsSQLDatabase.NotNull(IDUbytovani))
        sb.AppendLine("")
        sb.AppendLine("DECLARE @Zacatek AS DATE ")
        sb.AppendLine("DECLARE @Konec AS DATE ")
        ' If no stay has this ID, both variables stay NULL, every date comparison below is
        ' unknown, nothing is selected and the method returns Nothing.
        sb.AppendLine("SELECT @Zacatek = Zacatek, @Konec = Konec")
        sb.AppendLine("FROM Ubytovani WHERE ID = @IDUbytovani")
        sb.AppendLine("")
        sb.AppendLine("")
        sb.AppendLine("")
        sb.AppendLine("")
        sb.AppendLine("SELECT EO.*")
        ' Collects every reading of the meter linked to the stay's room, from any date, as the
        ' pool for the in-range selection and both edge lookups.
        sb.AppendLine("INTO #VsechnyOdecty")
        sb.AppendLine("FROM ElektromeryOdecty EO")
        sb.AppendLine("INNER JOIN Pokoje P ON EO.IDElektromery = P.IDElektromery")
        sb.AppendLine("INNER JOIN Ubytovani U ON U.IDPokoje = P.ID")
        sb.AppendLine("WHERE  U.ID = @IDUbytovani")
        sb.AppendLine("ORDER BY DatumOdectu")
        sb.AppendLine("")
        sb.AppendLine("")
        sb.AppendLine("SELECT *")
        sb.AppendLine("INTO #ChteneOdecty")
        sb.AppendLine("FROM #VsechnyOdecty")
        sb.AppendLine("WHERE DatumOdectu BETWEEN @Zacatek AND @Konec")
        sb.AppendLine("")
        ' The end check below runs after this insert. If no reading falls in the range, the
        ' earlier reading added here is not on @Konec, so a later reading is added too. For a stay
        ' of 10.3–20.3 with readings on 1.3, 15.3 and 31.3, the result is all three rows.
        sb.AppendLine("IF ((SELECT COUNT(*) FROM #ChteneOdecty) = 0) OR NOT (SELECT TOP(1) DatumOdectu FROM #ChteneOdecty ORDER BY DatumOdectu, Zadano) = @Zacatek")
        sb.AppendLine("BEGIN")
        sb.AppendLine("   INSERT INTO #ChteneOdecty")
        sb.AppendLine("   SELECT TOP(1) *")
        sb.AppendLine("   FROM #VsechnyOdecty")
        sb.AppendLine("   WHERE DatumOdectu < @Zacatek")
        sb.AppendLine("   ORDER BY DatumOdectu DESC, Zadano DESC")
        sb.AppendLine("END")
        sb.AppendLine("IF ((SELECT COUNT(*) FROM #ChteneOdecty) = 0) OR NOT (SELECT TOP(1) DatumOdectu FROM #ChteneOdecty ORDER BY DatumOdectu DESC, Zadano DESC) = @Konec")
        sb.AppendLine("BEGIN")
        sb.AppendLine("   INSERT INTO #ChteneOdecty")
        sb.AppendLine("   SELECT TOP(1) *")
        sb.AppendLine("   FROM #VsechnyOdecty")
        sb.AppendLine("   WHERE DatumOdectu > @Konec")
        sb.AppendLine("   ORDER BY DatumOdectu, Zadano")
        sb.AppendLine("END")
        sb.AppendLine("")
        sb.AppendLine("SELECT *")
        sb.AppendLine("FROM #ChteneOdecty")
        sb.AppendLine("ORDER BY DatumOdectu, Zadano")

        Dim dt As DataTable = HotelDB.RemoteDB.SQL(sb.ToString)
        If dt.Rows.Count > 0 Then
            Return dt
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Builds the table for settling electricity in bulk: for each current stay it sets meter cost
    ''' against the deposits charged so far. When Vyuctovat is True, it also writes a settlement
    ''' service for each non-zero difference.
    ''' </summary>
    Public Shared Function DejTabulkuProHromadneDouctovaniElektromeru(ByVal Where As String,
                                                         ByVal IDZaloha As Integer,
                                                         ByVal IDDouctovani As Integer,
                                                         ByVal Dnesni As Boolean,
                                                         ByVal Vyuctovat As Boolean) As DataTable

        Dim sb As New Text.StringBuilder
        sb.AppendLine("DECLARE @IDZaloha INT =" & clsSQLDatabase.NotNull(IDZaloha))
        sb.AppendLine("DECLARE @IDDouctovani INT = " & clsSQLDatabase.NotNull(IDDouctovani))
        sb.AppendLine("")

        ' vyberu všechny ubytování
        sb.AppendLine("")
        ' #Ubyt holds the current stays of type 'U': started before now and ending after the same
        ' moment one day earlier. The client's name is built from surname and first name, and
        ' either part may be missing.
        sb.AppendLine("SELECT DISTINCT U.ID as IDUbytovani, P.Nazev as Pokoj, ISNULL(K.Prijmeni+ ' ','')+ISNULL(K.Jmeno,'') as Klient, TOs.Nazev as TypOsoby, U.Zacatek, U.Konec, P.IDElektromery, U.IDkTypyUbytovani")
        sb.AppendLine("Into #Ubyt")
        sb.AppendLine("FROM Ubytovani U")
        sb.AppendLine("INNER JOIN Pokoje P ON U.IDPokoje = P.ID")
        sb.AppendLine("INNER JOIN TypyOsob TOs ON TOs.ID = U.IDTypyOsob")
        ' Clients are read from another database, whose name comes from
        ' clsPripojeni.ActualSystemCatalog. The LEFT JOIN keeps stays that have no client.
        sb.AppendLine("LEFT JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Klienti K ON K.ID = U.IDKlienti")
        ' With Dnesni set, only rooms whose meter has a reading dated today are included.
        If Dnesni Then sb.AppendLine(" INNER JOIN ElektromeryOdecty EO ON P.IDElektromery=EO.IDElektromery AND EO.DatumOdectu=" & clsSQLDatabase.NotNull(Today))
        sb.AppendLine("WHERE U.Zacatek < GETDATE() AND U.Konec > DATEADD(d,-1,GETDATE())")
        sb.AppendLine("AND U.Zruseno IS NULL AND U.IDKTypyUbytovani='U'")
        ' Where is appended as raw SQL after the fixed conditions, so it must begin with AND or OR
        ' and use the aliases U, P, TOs, K, or EO when Dnesni is set.
        sb.AppendLine(Where)
        sb.AppendLine("ORDER BY Pokoj, Klient")
        sb.AppendLine("")
        sb.AppendLine(" ")
        sb.AppendLine("")
        ' Cost per stay is the sum of CenaZaosobu over readings dated after the stay's start and
        ' up to its end, inclusive. A stay with no such reading gets no row here, and the INNER
        ' JOIN below then drops it.
        sb.AppendLine(" SELECT U.IDUbytovani, SUM(ISNULL(CenaZaosobu,0)) as Cena")
        sb.AppendLine(" INTO #Odecty")
        sb.AppendLine(" FROM ElektromeryOdecty EO")
        sb.AppendLine(" INNER JOIN #Ubyt U ON U.IDElektromery = EO.IDElektromery")
        sb.AppendLine(" WHERE DatumOdectu > U.Zacatek AND DatumOdectu <= U.Konec")
        sb.AppendLine(" GROUP BY U.IDUbytovani")
        sb.AppendLine("")
        ' The earliest reading ever taken on the stay's meter. It is used below only when it falls
        ' inside the stay, through the conditions of the LEFT JOIN.
        sb.AppendLine(" SELECT U.IDUbytovani, MIN(DatumOdectu) as PrvniOdecet")
        sb.AppendLine(" INTO #PrvniOdecty")
        sb.AppendLine(" FROM ElektromeryOdecty EO")
        sb.AppendLine(" INNER JOIN #Ubyt U ON U.IDElektromery = EO.IDElektromery")
        sb.AppendLine(" GROUP BY U.IDUbytovani")
        sb.AppendLine("")
        sb.AppendLine("")
        ' Sums dbo.VypoctiCenuSluzby for both the deposit service and earlier settlement services
        ' that start on or after that first reading, or on or after the day before the stay's
        ' start when there is none. Services starting after today are left out, and a NULL price
        ' counts as 0.
        sb.AppendLine(" SELECT U.IDUbytovani, SUM(ISNULL(dbo.VypoctiCenuSluzby(S.ID, S.Zacatek, S.Konec),0)) AS Zaloha")
        sb.AppendLine(" INTO #Zalohy")
        sb.AppendLine(" fROM Sluzby S")
        sb.AppendLine(" INNER JOIN #Ubyt U ON U.IDUbytovani = S.IDUbytovani")
        sb.AppendLine(" LEFT JOIN #PrvniOdecty PO ON U.IDUbytovani = PO.IDUbytovani AND PO.PrvniOdecet >= U.Zacatek AND PO.PrvniOdecet < U.Konec")
        sb.AppendLine(" WHERE ((S.IDTypyUbytovacichSluzeb = @IDZaloha AND S.Zacatek >= ISNULL(PO.PrvniOdecet, DATEADD(d, -1, U.Zacatek)))")
        sb.AppendLine(" OR (S.IDTypyUbytovacichSluzeb = @IDDouctovani AND S.Zacatek >= ISNULL(PO.PrvniOdecet, DATEADD(d, -1, U.Zacatek))))")
        sb.AppendLine(" AND DATEDIFF(d, S.Zacatek, GETDATE()) >= 0")
        sb.AppendLine(" GROUP BY U.IDUbytovani")
        sb.AppendLine("")
        ' Both amounts are rounded to whole units before they are subtracted, so a cost of 1234.6
        ' and deposits of 1000.4 give 1235 - 1000 = 235. Stays with a zero difference are left
        ' out.
        sb.AppendLine(" SELECT U.* , ROUND(ISNULL(O.cena,0),0) as Spotreba, ROUND(ISNULL(Z.Zaloha,0),0) as Zalohy, ROUND(ISNULL(O.cena,0),0) - ROUND(ISNULL(Z.Zaloha,0),0) as Doplatit")
        ' With Vyuctovat set, these rows go into #Douctovani instead of being returned as a result
        ' set.
        If Vyuctovat Then sb.AppendLine("INTO #Douctovani")
        sb.AppendLine(" FROM #Ubyt U")
        sb.AppendLine(" INNER JOIN #odecty O ON O.IDUbytovani = U.IDUbytovani")
        sb.AppendLine(" LEFT JOIN #Zalohy Z ON Z.IDUbytovani=U.IDUbytovani")
        sb.AppendLine(" WHERE (ROUND(ISNULL(O.cena,0),0) - ROUND(ISNULL(Z.Zaloha,0),0))<> 0")

        sb.AppendLine("")
        sb.AppendLine("")

        If Vyuctovat Then
            sb.AppendLine("INSERT INTO Sluzby")
            sb.AppendLine("( IDTypyUbytovacichSluzeb, IDUbytovani, Zacatek, Konec, Skryt, IDUzivateleZadal, Zadano, CenaRucne, Cena, Sleva, Zmenil, Zmeneno )")
            ' Adds one settlement service per row, dated today. CenaRucne holds the absolute
            ' amount, Cena keeps the sign, and Sleva is 2 when the stay is owed money: Doplatit
            ' -150 gives CenaRucne 150, Cena -150, Sleva 2.
            sb.AppendLine("SELECT " & clsSQLDatabase.NotNull(IDDouctovani) & ", U.IDUbytovani, " & clsSQLDatabase.NotNull(Today) & ", " & clsSQLDatabase.NotNull(Today) & ", 0, " & clsSQLDatabase.NotNull(Logged) & ", GetDate(), ABS(U.Doplatit),U.Doplatit, CASE WHEN U.Doplatit<0 THEN 2 ELSE 0 END, " & clsSQLDatabase.NotNull(Logged) & ",GetDate()")
            sb.AppendLine("FROM #Douctovani U")
            sb.AppendLine("WHERE U.IDkTypyUbytovani IN ('U', 'R')")
        End If

        sb.AppendLine(" DROP TABLE #Ubyt")
        sb.AppendLine(" DROP TABLE #Odecty")
        sb.AppendLine(" DROP TABLE #PrvniOdecty")
        sb.AppendLine(" DROP TABLE #Zalohy")

        ' When Vyuctovat is False, the returned table is the result of the SELECT at the start of
        ' the final query, with the #Ubyt columns plus Spotreba, Zalohy and Doplatit.
        Return HotelDB.RemoteDB.SQL(sb.ToString)

    End Function

    ''' <summary>
    ''' Reads the two latest readings of one meter on or before DatumOdectu, newest Zadano first on
    ''' equal dates. The rows are merged into the shared readings table and also returned to the
    ''' caller.
    ''' </summary>
    Friend Shared Function DejPosledniDveOdecetyElektromeru(ByVal IDElektromery As Integer, ByVal DatumOdectu As Date) As DataTable
        Dim sb As New Text.StringBuilder
        sb.AppendLine("")
        sb.AppendLine("DECLARE @IDElektromeru INT = " & clsSQLDatabase.NotNull(IDElektromery))
        ' This date is declared as DATETIME, so any time part of DatumOdectu takes part in the
        ' comparison, unlike the DATE variable in DejOdectyElektromeruDoSharedTable.
        sb.AppendLine("DECLARE @DatumOdectu as DATETIME = " & clsSQLDatabase.NotNull(DatumOdectu))
        sb.AppendLine("")
        sb.AppendLine("SELECT TOP(2) *")
        sb.AppendLine("FROM ElektromeryOdecty")
        sb.AppendLine("WHERE IDElektromery = @IDElektromeru AND DatumOdectu <= @DatumOdectu")
        sb.AppendLine("ORDER BY DatumOdectu DESC, Zadano DESC")

        Dim dt As DataTable = HotelDB.RemoteDB.SQL(sb.ToString)
        colElektromeryOdecty.UpdateSharedTable(dt)
        Return dt
    End Function

#End Region

End Class
