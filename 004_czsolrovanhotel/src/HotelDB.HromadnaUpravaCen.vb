' Bulk-copies and supersedes hotel room prices (CenyPokoju with their bed prices in CenyLuzek) and
' service prices (CenySluzeb) by building whole T-SQL batches as text and sending each one through
' RemoteDB.SQL in a single round trip. No price row is deleted: an old price is retired by
' stamping Zruseno, IDUzivateleZrusil, Zmeneno and Zmenil, so "current" always means Zruseno IS
' NULL. A room price owns its bed prices through IDCenyPokoju, so each copied room price is
' followed by copies of its bed rows under the new room-price ID. The logged user ID (Logged) is
' embedded in every audit column, and after each batch the results or a parameterless call go to
' TableBasedCollection.UpdateSharedTable for the affected row types.
Imports System.Text
Imports System.Text.RegularExpressions
Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Public Class HotelDB
  Inherits DBBase

#Region "Databaze"
#End Region

#Region "SDILENE TABULKY HOTELU"

#End Region

#Region "Akce pro sdilene tabulky hotelu"

#End Region

#Region "Netabulkove akce"
#Region "Hromadna uprava cen"
  ''' <summary>
  ''' Nakopiruje/ Zkopíruje ceny pokoju z jedné cenové skupiny do druhé. 
  ''' Staré ceny budou automaticky deaktivovany (zrušeny)
  ''' </summary>
  ''' <param name="Odkud">Kopírují se z</param>
  ''' <param name="Kam">Kopírují se do</param>
  ''' <remarks></remarks>
  Friend Shared Sub ZkopirovatZRadku(ByVal Odkud As clsCenovaSkupina, ByVal Kam As clsCenovaSkupina)
    ' The whole copy is one text batch: the work runs between BEGIN TRAN and COMMIT TRAN, and the
    ' SELECTs appended after the commit return the changed rows in the same call.
    Dim Sql As New Text.StringBuilder
    Sql.AppendLine("BEGIN TRAN")
    ' Values are embedded as literals through clsSQLDatabase.NotNull rather than passed as
    ' parameters.
    Sql.AppendLine("DECLARE @IDOdkud AS INT =" & clsSQLDatabase.NotNull(Odkud.ID))
    Sql.AppendLine("DECLARE @IDKam AS INT =" & clsSQLDatabase.NotNull(Kam.ID))
    Sql.AppendLine("DECLARE @Uzivatel AS INT =" & clsSQLDatabase.NotNull(Logged))
    ' Collect the IDs of every room-price and bed-price row this batch cancels, inserts or zeroes;
    ' the reload queries at the end read only these IDs.
    Sql.AppendLine("DECLARE @ZmenyCenyPokoju AS TABLE(ID INT)")
    Sql.AppendLine("DECLARE @ZmenyCenyLuzek AS TABLE(ID INT)")

    'Vybrání platných cen
    Sql.AppendLine("DECLARE @OdkudIDs AS TABLE(ID INT, IDCenoveSkupiny INT, IDTypyOsob INT, Zacatek DATE)")
    ' Snapshot of the active source rows taken before anything changes. If Odkud and Kam are the
    ' same group, the snapshot still holds the rows the next UPDATE cancels, so they come back as
    ' fresh copies.
    Sql.AppendLine("INSERT INTO @OdkudIDs")
    Sql.AppendLine("   SELECT ID, IDCenoveSkupiny, IDTypyOsob, Zacatek")
    Sql.AppendLine("   FROM CenyPokoju")
    Sql.AppendLine("   WHERE IDCenoveSkupiny = @IDOdkud AND Zruseno IS NULL")

    'Vybrání platných cen
    Sql.AppendLine("DECLARE @KamIDs AS TABLE(ID INT)")
    ' The active target IDs are remembered before they are cancelled, because the final UPDATE
    ' needs them to find the bed prices of those retired rows.
    Sql.AppendLine("INSERT INTO @KamIDs")
    Sql.AppendLine("   SELECT ID")
    Sql.AppendLine("   FROM CenyPokoju")
    Sql.AppendLine("   WHERE IDCenoveSkupiny = @IDKam AND Zruseno IS NULL")

    'Zrušení starých cen
    Sql.AppendLine("UPDATE CenyPokoju")
    ' Soft delete of the whole target group; the cancelled IDs are recorded as changes.
    Sql.AppendLine("SET Zruseno = GETDATE(), IDUzivateleZrusil = @Uzivatel, Zmeneno = GETDATE(), Zmenil = @Uzivatel")
    Sql.AppendLine("OUTPUT inserted.ID INTO @ZmenyCenyPokoju")
    Sql.AppendLine("WHERE IDCenoveSkupiny = @IDKam AND Zruseno IS NULL")

    'Cyklus, ve kterém se ceny nakopírují
    Sql.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @OdkudIDs)")
    Sql.AppendLine("DECLARE @Counter AS INT = 0")
    ' The cursor yields only IDs; the other source fields are looked up by ID from @OdkudIDs on
    ' each pass.
    Sql.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @OdkudIDs")
    Sql.AppendLine("DECLARE @ID AS INT")
    Sql.AppendLine("DECLARE @IDTypyOsob AS INT")
    Sql.AppendLine("DECLARE @Zacatek AS DATE")
    ' Holds the ID of the room price inserted on the current pass; it is emptied at the end of
    ' each pass so TOP 1 always reads that pass's row.
    Sql.AppendLine("DECLARE @NewRowID AS TABLE(ID INT)")

    Sql.AppendLine("DECLARE @CenyLuzek AS TABLE(ID INT, IDCenyPokoju INT, Cena MONEY, IDkTypyLuzek CHAR(1), Pocet TINYINT)")
    ' Kursor2 is declared once but opened on every outer pass, after @CenyLuzek has been refilled
    ' with that room price's bed rows.
    Sql.AppendLine("DECLARE Kursor2 CURSOR FOR SELECT ID FROM @CenyLuzek")
    Sql.AppendLine("DECLARE @ID2 AS INT")
    Sql.AppendLine("DECLARE @Cena AS MONEY")
    Sql.AppendLine("DECLARE @IDkTypyLuzek AS CHAR(1)")
    Sql.AppendLine("DECLARE @Pocet AS TINYINT")
    Sql.AppendLine("DECLARE @Length2 AS INT")
    Sql.AppendLine("DECLARE @Counter2 AS INT = 0")

    Sql.AppendLine("OPEN Kursor")
    Sql.AppendLine("WHILE(@Counter < @Length)")
    Sql.AppendLine("BEGIN")
    Sql.AppendLine("   FETCH NEXT FROM Kursor INTO @ID")
    ' Person type and start date are taken from the source row; only the price group changes, to
    ' @IDKam.
    Sql.AppendLine("   SET @IDTypyOsob = (SELECT IDTypyOsob FROM @OdkudIDs WHERE ID = @ID)")
    Sql.AppendLine("   SET @Zacatek = (SELECT Zacatek FROM @OdkudIDs WHERE ID = @ID)")

    'Nakopírování CenyPokoje
    Sql.AppendLine("   INSERT INTO CenyPokoju")
    Sql.AppendLine("   OUTPUT inserted.ID INTO @NewRowID")
    ' The VALUES list has no column list, so it depends on the physical column order of
    ' CenyPokoju; adding or reordering columns there changes what this writes.
    Sql.AppendLine("   VALUES(@IDKam, @IDTypyOsob, @Zacatek, @Uzivatel, GETDATE(), NULL, NULL, @Uzivatel, GETDATE())")
    Sql.AppendLine("   INSERT INTO @ZmenyCenyPokoju")
    Sql.AppendLine("       SELECT TOP 1 ID")
    Sql.AppendLine("       FROM @NewRowID")

    'Příprava cen luzek ke kopirovani
    Sql.AppendLine("   INSERT INTO @CenyLuzek")
    Sql.AppendLine("       SELECT ID, IDCenyPokoju, Cena, IDkTypyLuzek, Pocet")
    Sql.AppendLine("       FROM CenyLuzek")
    ' Every bed row of the source room price is copied; CenyLuzek is not filtered by any state
    ' here.
    Sql.AppendLine("       WHERE IDCenyPokoju = @ID")
    ' With zero bed rows the inner loop is skipped, but Kursor2 is still opened and closed.
    Sql.AppendLine("   SET @Length2 = (SELECT COUNT(*) FROM @CenyLuzek)")
    Sql.AppendLine("   OPEN Kursor2")
    Sql.AppendLine("   WHILE(@Counter2 < @Length2)")
    Sql.AppendLine("   BEGIN")
    Sql.AppendLine("       FETCH NEXT FROM Kursor2 INTO @ID2")
    Sql.AppendLine("       SET @Cena = (SELECT Cena FROM @CenyLuzek WHERE ID = @ID2)")
    Sql.AppendLine("       SET @IDkTypyLuzek = (SELECT IDkTypyLuzek FROM @CenyLuzek WHERE ID = @ID2)")
    Sql.AppendLine("       SET @Pocet = (SELECT Pocet FROM @CenyLuzek WHERE ID = @ID2)")

    'Nakopírování CenyLuzka
    Sql.AppendLine("       INSERT INTO CenyLuzek")
    Sql.AppendLine("       OUTPUT inserted.ID INTO @ZmenyCenyLuzek")
    ' Each copied bed row points at the room price just inserted on this pass.
    Sql.AppendLine("       VALUES((SELECT TOP 1 ID FROM @NewRowID), @Cena, @IDkTypyLuzek, @Pocet, @Uzivatel, GETDATE())")
    Sql.AppendLine("       SET @Counter2 += 1")
    Sql.AppendLine("   END")
    Sql.AppendLine("   CLOSE Kursor2")
    ' Reset for the next outer pass: without these deletes, bed rows would accumulate and be
    ' copied again, and TOP 1 could return an earlier room price.
    Sql.AppendLine("   DELETE FROM @CenyLuzek")
    Sql.AppendLine("   DELETE FROM @NewRowID")
    Sql.AppendLine("   SET @Counter2 = 0")

    Sql.AppendLine("   SET @Counter += 1 ")
    Sql.AppendLine("END")
    Sql.AppendLine("CLOSE Kursor")

    ' Bed prices of the retired target rows are set to 0 and recorded as changes. For example, if
    ' the target group had active rows 10 and 11, both get Zruseno stamped and all their bed rows
    ' get Cena = 0.
    Sql.AppendLine("UPDATE CenyLuzek")
    Sql.AppendLine("SET Cena = 0, Zmenil = @Uzivatel, Zmeneno = GETDATE()")
    Sql.AppendLine("OUTPUT inserted.ID INTO @ZmenyCenyLuzek")
    Sql.AppendLine("WHERE IDCenyPokoju IN")
    Sql.AppendLine("   (SELECT ID FROM @KamIDs)")

    Sql.AppendLine("COMMIT TRAN")

    ' Reload queries run after COMMIT and are limited to the IDs gathered in the two change
    ' tables.
    Sql.AppendLine(TableBasedCollection(Of clsCenaPokoje, Integer).LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM @ZmenyCenyPokoju)")
    Sql.AppendLine(TableBasedCollection(Of clsCenaLuzka, Integer).LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM @ZmenyCenyLuzek)")
    Dim dt As DataTable = RemoteDB.SQL(Sql.ToString())
    ' The returned DataTable goes only to the room-price collection; the bed-price collection uses
    ' the parameterless overload.
    TableBasedCollection(Of clsCenaPokoje, Integer).UpdateSharedTable(dt)
    TableBasedCollection(Of clsCenaLuzka, Integer).UpdateSharedTable()
  End Sub

  ''' <summary>
  ''' Zkopíruje cenu z jednoho sloupce do druhého. 
  ''' Staré ceny budou automaticky deaktivovany (zrušeny).
  ''' V cíli se nesmí nacházet stará cena.
  ''' </summary>
  ''' <param name="Odkud">Kopírují se z</param>
  ''' <param name="Kam">Kopírují se do</param>
  ''' <remarks></remarks>
  Friend Shared Sub ZkopirovatZeSloupceCenPokoju(ByVal Odkud As clsTypOsoby, ByVal Kam As clsTypOsoby)
    ' Same batch as the group copy, but rows are selected by person type (IDTypyOsob), and each
    ' copy keeps its price group while taking @IDKam as its person type.
    Dim Sql As New Text.StringBuilder
    Sql.AppendLine("BEGIN TRAN")
    Sql.AppendLine("DECLARE @IDOdkud AS INT =" & clsSQLDatabase.NotNull(Odkud.ID))
    Sql.AppendLine("DECLARE @IDKam AS INT =" & clsSQLDatabase.NotNull(Kam.ID))
    Sql.AppendLine("DECLARE @Uzivatel AS INT =" & clsSQLDatabase.NotNull(Logged))
    Sql.AppendLine("DECLARE @ZmenyCenyPokoju AS TABLE(ID INT)")
    Sql.AppendLine("DECLARE @ZmenyCenyLuzek AS TABLE(ID INT)")

    'Vybrání platných cen
    Sql.AppendLine("DECLARE @OdkudIDs AS TABLE(ID INT, IDCenoveSkupiny INT, IDTypyOsob INT, Zacatek DATE)")
    Sql.AppendLine("INSERT INTO @OdkudIDs")
    Sql.AppendLine("   SELECT ID, IDCenoveSkupiny, IDTypyOsob, Zacatek")
    Sql.AppendLine("   FROM CenyPokoju")
    ' The source is every active row of the person type across all price groups.
    Sql.AppendLine("   WHERE IDTypyOsob = @IDOdkud AND Zruseno IS NULL")

    'Vybrání platných cen
    Sql.AppendLine("DECLARE @KamIDs AS TABLE(ID INT)")
    Sql.AppendLine("INSERT INTO @KamIDs")
    Sql.AppendLine("   SELECT ID")
    Sql.AppendLine("   FROM CenyPokoju")
    Sql.AppendLine("   WHERE IDTypyOsob = @IDKam AND Zruseno IS NULL")

    'Zrušení starých cen
    Sql.AppendLine("UPDATE CenyPokoju")
    Sql.AppendLine("SET Zruseno = GETDATE(), IDUzivateleZrusil = @Uzivatel, Zmeneno = GETDATE(), Zmenil = @Uzivatel")
    Sql.AppendLine("OUTPUT inserted.ID INTO @ZmenyCenyPokoju")
    ' The target person type is cancelled in every group, including groups that have no source row
    ' to replace it.
    Sql.AppendLine("WHERE IDTypyOsob = @IDKam AND Zruseno IS NULL")

    'Cyklus, ve kterém se ceny nakopírují
    Sql.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @OdkudIDs)")
    Sql.AppendLine("DECLARE @Counter AS INT = 0")
    Sql.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @OdkudIDs")
    Sql.AppendLine("DECLARE @ID AS INT")
    Sql.AppendLine("DECLARE @IDCenoveSkupiny AS INT")
    Sql.AppendLine("DECLARE @Zacatek AS DATE")
    Sql.AppendLine("DECLARE @NewRowID AS TABLE(ID INT)")

    Sql.AppendLine("DECLARE @CenyLuzek AS TABLE(ID INT, IDCenyPokoju INT, Cena MONEY, IDkTypyLuzek CHAR(1), Pocet TINYINT)")
    Sql.AppendLine("DECLARE Kursor2 CURSOR FOR SELECT ID FROM @CenyLuzek")
    Sql.AppendLine("DECLARE @ID2 AS INT")
    Sql.AppendLine("DECLARE @Cena AS MONEY")
    Sql.AppendLine("DECLARE @IDkTypyLuzek AS CHAR(1)")
    Sql.AppendLine("DECLARE @Pocet AS TINYINT")
    Sql.AppendLine("DECLARE @Length2 AS INT")
    Sql.AppendLine("DECLARE @Counter2 AS INT = 0")

    Sql.AppendLine("OPEN Kursor")
    Sql.AppendLine("WHILE(@Counter < @Length)")
    Sql.AppendLine("BEGIN")
    Sql.AppendLine("   FETCH NEXT FROM Kursor INTO @ID")
    ' The price group comes from the source row, so each copy lands in the same group as its
    ' original.
    Sql.AppendLine("   SET @IDCenoveSkupiny = (SELECT IDCenoveSkupiny FROM @OdkudIDs WHERE ID = @ID)")
    Sql.AppendLine("   SET @Zacatek = (SELECT Zacatek FROM @OdkudIDs WHERE ID = @ID)")

    'Nakopírování CenyPokoje
    Sql.AppendLine("   INSERT INTO CenyPokoju")
    Sql.AppendLine("   OUTPUT inserted.ID INTO @NewRowID")
    ' Same positional VALUES list as in the group copy, with @IDKam in the person-type position.
    Sql.AppendLine("   VALUES(@IDCenoveSkupiny, @IDKam, @Zacatek, @Uzivatel, GETDATE(), NULL, NULL, @Uzivatel, GETDATE())")
    Sql.AppendLine("   INSERT INTO @ZmenyCenyPokoju")
    Sql.AppendLine("       SELECT TOP 1 ID")
    Sql.AppendLine("       FROM @NewRowID")

    'Příprava cen luzek ke kopirovani
    Sql.AppendLine("   INSERT INTO @CenyLuzek")
    Sql.AppendLine("       SELECT ID, IDCenyPokoju, Cena, IDkTypyLuzek, Pocet")
    Sql.AppendLine("       FROM CenyLuzek")
    Sql.AppendLine("       WHERE IDCenyPokoju = @ID")
    Sql.AppendLine("   SET @Length2 = (SELECT COUNT(*) FROM @CenyLuzek)")
    Sql.AppendLine("   OPEN Kursor2")
    Sql.AppendLine("   WHILE(@Counter2 < @Length2)")
    Sql.AppendLine("   BEGIN")
    Sql.AppendLine("       FETCH NEXT FROM Kursor2 INTO @ID2")
    Sql.AppendLine("       SET @Cena = (SELECT Cena FROM @CenyLuzek WHERE ID = @ID2)")
    Sql.AppendLine("       SET @IDkTypyLuzek = (SELECT IDkTypyLuzek FROM @CenyLuzek WHERE ID = @ID2)")
    Sql.AppendLine("       SET @Pocet = (SELECT Pocet FROM @CenyLuzek WHERE ID = @ID2)")

    'Nakopírování CenyLuzka
    Sql.AppendLine("       INSERT INTO CenyLuzek")
    Sql.AppendLine("       OUTPUT inserted.ID INTO @ZmenyCenyLuzek")
    Sql.AppendLine("       VALUES((SELECT TOP 1 ID FROM @NewRowID), @Cena, @IDkTypyLuzek, @Pocet, @Uzivatel, GETDATE())")
    Sql.AppendLine("       SET @Counter2 += 1")
    Sql.AppendLine("   END")
    Sql.AppendLine("   CLOSE Kursor2")
    Sql.AppendLine("   DELETE FROM @CenyLuzek")
    Sql.AppendLine("   DELETE FROM @NewRowID")
    Sql.AppendLine("   SET @Counter2 = 0")

    Sql.AppendLine("   SET @Counter += 1 ")
    Sql.AppendLine("END")
    Sql.AppendLine("CLOSE Kursor")

    ' As in the group copy, bed prices of the retired target rows are set to 0.
    Sql.AppendLine("UPDATE CenyLuzek")
    Sql.AppendLine("SET Cena = 0, Zmenil = @Uzivatel, Zmeneno = GETDATE()")
    Sql.AppendLine("OUTPUT inserted.ID INTO @ZmenyCenyLuzek")
    Sql.AppendLine("WHERE IDCenyPokoju IN")
    Sql.AppendLine("   (SELECT ID FROM @KamIDs)")

    Sql.AppendLine("COMMIT TRAN")

    ' Reload only the rows recorded as changed. The table goes to the room-price collection, and
    ' the bed-price collection is refreshed without arguments.
    Sql.AppendLine(TableBasedCollection(Of clsCenaPokoje, Integer).LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM @ZmenyCenyPokoju)")
    Sql.AppendLine(TableBasedCollection(Of clsCenaLuzka, Integer).LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM @ZmenyCenyLuzek)")
    Dim dt As DataTable = RemoteDB.SQL(Sql.ToString())
    TableBasedCollection(Of clsCenaPokoje, Integer).UpdateSharedTable(dt)
    TableBasedCollection(Of clsCenaLuzka, Integer).UpdateSharedTable()

  End Sub

  ''' <summary>
  ''' Metoda provede hromadné kopírování vybraných cenových skupin a typů osobz od určitého data
  ''' </summary>
  ''' <param name="Datum">Kopíruje se od data</param>
  ''' <param name="VybraneCenoveSkupiny">Řetězec s ID vybraných cenových skupin</param>
  ''' <param name="VybraneTypyOsob">Řetězec s ID vybraných typů osob</param>
  ''' <remarks></remarks>
  Friend Shared Sub KopirovaniCenPokojuVCase(ByVal Datum As Date, ByVal DatumZ As Date, ByVal VybraneCenoveSkupiny As String, ByVal VybraneTypyOsob As String, Optional ByVal DatumDo As Date? = Nothing)
    ' Both ID lists are pasted into IN (...) clauses, so every character except digits, commas,
    ' whitespace and hyphens is stripped. For example, "3,5 x" becomes "3,5 ", and Nothing becomes
    ' an empty string.
    VybraneCenoveSkupiny = Regex.Replace(If(VybraneCenoveSkupiny, ""), "[^0-9,\s-]", "")
    VybraneTypyOsob = Regex.Replace(If(VybraneTypyOsob, ""), "[^0-9,\s-]", "")
    Dim Sql As New Text.StringBuilder
    Sql.AppendLine("BEGIN TRAN")
    ' DatumZ picks the price to copy, Datum (@DatumAktualni) is where the copies start, and
    ' DatumDo (@DatumK), when given, closes the range.
    Sql.AppendLine("DECLARE @DatumZ as DATE =" & clsSQLDatabase.NotNull(DatumZ))
    ' Logged is concatenated directly here, without clsSQLDatabase.NotNull.
    Sql.AppendLine("DECLARE @Logged INT = " & DBBase.Logged)
    ' @DatumK is declared only when DatumDo is given; every statement that uses it is emitted
    ' under the same condition.
    If DatumDo IsNot Nothing Then
      Sql.AppendLine("DECLARE @DatumK as DATE = " & clsSQLDatabase.NotNull(DatumDo))
    End If
    Sql.AppendLine("DECLARE @DatumAktualni as DATE =" & clsSQLDatabase.NotNull(Datum))
    Sql.AppendLine("")
    Sql.AppendLine("")
    'vybrani cen na startovaci datum
    Sql.AppendLine("SELECT CP.ID, CP.IDCenoveSkupiny, CP.IDTypyOsob")
    Sql.AppendLine("INTO #KopirovaneZacatekID")
    Sql.AppendLine("FROM CenyPokoju CP")
    Sql.AppendLine("INNER JOIN ( SELECT IDCenoveSkupiny, IDTypyOsob, MAX(Zacatek) as Zacatek")
    Sql.AppendLine("			 FROM CenyPokoju ")
    Sql.AppendLine("			WHERE  Zruseno IS NULL AND Zacatek <= @DatumZ")
    Sql.AppendLine("			GROUP BY IDCenoveSkupiny, IDTypyOsob) as CPP ")
    Sql.AppendLine("					ON CPP.IDCenoveSkupiny = CP.IDCenoveSkupiny AND CPP.IDTypyOsob = CP.IDTypyOsob ")
    Sql.AppendLine("						AND CP.Zacatek = CPP.Zacatek AND CP.Zruseno IS NULL ")
    Sql.AppendLine("WHERE CP.IDCenoveSkupiny IN (" & VybraneCenoveSkupiny & ") AND CP.IDTypyOsob IN (" & VybraneTypyOsob & ") AND CP.Zruseno IS NULL")
    Sql.AppendLine("")
    If DatumDo IsNot Nothing Then
      'vybrani cen na datum kdy se pridavaji
      Sql.AppendLine("SELECT CP.ID, CP.IDCenoveSkupiny, CP.IDTypyOsob")
      Sql.AppendLine("INTO #KopirovaneKonecID")
      Sql.AppendLine("FROM CenyPokoju CP")
      Sql.AppendLine("INNER JOIN ( SELECT IDCenoveSkupiny, IDTypyOsob, MAX(Zacatek) as Zacatek")
      Sql.AppendLine("			 FROM CenyPokoju ")
      Sql.AppendLine("			WHERE  Zruseno IS NULL AND Zacatek <= @DatumAktualni")
      Sql.AppendLine("			GROUP BY IDCenoveSkupiny, IDTypyOsob) as CPP ")
      Sql.AppendLine("					ON CPP.IDCenoveSkupiny = CP.IDCenoveSkupiny AND CPP.IDTypyOsob = CP.IDTypyOsob  ")
      Sql.AppendLine("						AND CP.Zacatek = CPP.Zacatek AND CP.Zruseno IS NULL ")
      Sql.AppendLine("WHERE CP.IDCenoveSkupiny IN (" & VybraneCenoveSkupiny & ") AND CP.IDTypyOsob IN (" & VybraneTypyOsob & ") AND CP.Zruseno IS NULL")
      Sql.AppendLine("")
    End If

    Sql.AppendLine("")
    'ZRUSENI CEN NA KONCOVE DATUM
    If DatumDo IsNot Nothing Then
      Sql.AppendLine("UPDATE CenyPokoju")
      Sql.AppendLine("SET Zruseno  = GETDATE(), Zmeneno = GETDATE(), IDUzivateleZrusil = @Logged, Zmenil = @Logged")
      ' Every active price of the selected pairs that starts anywhere from @DatumAktualni to
      ' @DatumK inclusive is cancelled, so the copied price is the only one inside the range.
      Sql.AppendLine("WHERE IDCenoveSkupiny IN (" & VybraneCenoveSkupiny & ") AND IDTypyOsob IN (" & VybraneTypyOsob & ") AND Zruseno IS NULL AND Zacatek BETWEEN @DatumAktualni AND @DatumK")
    Else
      'ZRUSENI CEN ve vybrane intervale
      Sql.AppendLine("UPDATE CenyPokoju")
      Sql.AppendLine("SET Zruseno  = GETDATE(), Zmeneno = GETDATE(), IDUzivateleZrusil = @Logged, Zmenil = @Logged")
      ' Without an end date, only a row starting exactly on @DatumAktualni is replaced; later
      ' price changes stay in force.
      Sql.AppendLine("WHERE IDCenoveSkupiny IN (" & VybraneCenoveSkupiny & ") AND IDTypyOsob IN (" & VybraneTypyOsob & ") AND Zruseno IS NULL AND Zacatek = @DatumAktualni")
    End If

    Sql.AppendLine("")
    ' Records each inserted room price with its pair. OUTPUT in an INSERT ... SELECT can reference
    ' only inserted columns, so bed rows are matched back by pair rather than by the old ID.
    Sql.AppendLine("CREATE TABLE #NewCP(IDNew INT, IDCenoveSkupiny INT, IDTypyOsob INT)")
    Sql.AppendLine("")
    'KOPIROVANI CEN
    Sql.AppendLine("INSERT INTO CenyPokoju (IDCenoveSkupiny, IDTypyOsob, Zacatek, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
    Sql.AppendLine("OUTPUT inserted.ID, inserted.IDCenoveSkupiny, inserted.IDTypyOsob INTO #NewCP(IDNew, IDCenoveSkupiny, IDTypyOsob)")
    ' One new room price per snapshot row, dated @DatumAktualni and keeping the group and person
    ' type.
    Sql.AppendLine("SELECT CP.IDCenoveSkupiny, CP.IDTypyOsob, @DatumAktualni, @Logged, GETDATE(), @Logged, GETDATE()")
    Sql.AppendLine("FROm CenyPokoju CP")
    Sql.AppendLine("INNER JOIN #KopirovaneZacatekID KZID ON KZID.ID = CP.ID")
    Sql.AppendLine("ORDER BY CP.ID")
    'kopirovani luzek
    Sql.AppendLine("")
    Sql.AppendLine("INSERT INTO CenyLuzek (IDCenyPokoju, IDkTypyLuzek, Cena, Pocet, Zmenil, Zmeneno)")
    ' Bed prices of each snapshot row are copied under the new room price of the same pair.
    Sql.AppendLine("SELECT NCP.IDNew, CL.IDkTypyLuzek, CL.Cena, CL.Pocet, @Logged, GETDATE()")
    Sql.AppendLine("FROM CenyLuzek CL")
    Sql.AppendLine("INNER JOIN #KopirovaneZacatekID KZ ON KZ.ID = CL.IDCenyPokoju")
    Sql.AppendLine("INNER JOIN #NewCP NCP ON NCP.IDCenoveSkupiny = KZ.IDCenoveSkupiny AND NCP.IDTypyOsob = KZ.IDTypyOsob")
    Sql.AppendLine("")
    'vrácení cen na zpáteční datum
    If DatumDo IsNot Nothing Then
      'zruseni cen na koncovy datum
      Sql.AppendLine("UPDATE CenyPokoju")
      Sql.AppendLine("SET Zruseno  = GETDATE(), Zmeneno = GETDATE(), IDUzivateleZrusil = @Logged, Zmenil = @Logged")
      ' Retires any active row starting on @DatumK before the old price is reinstated there. When
      ' DatumDo equals Datum, this retires the copies just inserted.
      Sql.AppendLine("WHERE IDCenoveSkupiny IN (" & VybraneCenoveSkupiny & ") AND IDTypyOsob IN (" & VybraneTypyOsob & ") AND Zruseno IS NULL AND Zacatek = @DatumK")

      Sql.AppendLine("")
      Sql.AppendLine("CREATE TABLE #OldCP(IDNew INT, IDCenoveSkupiny INT, IDTypyOsob INT)")
      Sql.AppendLine("")
      Sql.AppendLine("INSERT INTO CenyPokoju (IDCenoveSkupiny, IDTypyOsob, Zacatek, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
      Sql.AppendLine("OUTPUT inserted.ID, inserted.IDCenoveSkupiny, inserted.IDTypyOsob INTO #OldCP(IDNew, IDCenoveSkupiny, IDTypyOsob)")
      ' Reinstates the snapshot taken at @DatumAktualni, starting @DatumK. For example, copying
      ' onto days 10–20 leaves the previous price in force again from day 20.
      Sql.AppendLine("SELECT CP.IDCenoveSkupiny, CP.IDTypyOsob, @DatumK, @Logged, GETDATE(), @Logged, GETDATE()")
      Sql.AppendLine("FROm CenyPokoju CP")
      Sql.AppendLine("INNER JOIN #KopirovaneKonecID KZID ON KZID.ID = CP.ID")
      Sql.AppendLine("ORDER BY CP.ID")
      'kopirovani luzek
      Sql.AppendLine("")
      Sql.AppendLine("INSERT INTO CenyLuzek (IDCenyPokoju, IDkTypyLuzek, Cena, Pocet, Zmenil, Zmeneno)")
      ' Bed prices of the reinstated rows are copied from the snapshot at @DatumAktualni, matched
      ' by pair through #OldCP.
      Sql.AppendLine("SELECT OCP.IDNew, CL.IDkTypyLuzek, CL.Cena, CL.Pocet, @Logged, GETDATE()")
      Sql.AppendLine("FROM CenyLuzek CL")
      Sql.AppendLine("INNER JOIN #KopirovaneKonecID KZ ON KZ.ID = CL.IDCenyPokoju")
      Sql.AppendLine("INNER JOIN #OldCP OCP ON OCP.IDCenoveSkupiny = KZ.IDCenoveSkupiny AND OCP.IDTypyOsob = KZ.IDTypyOsob")
      Sql.AppendLine("")
    End If
    Sql.AppendLine("COMMIT")
    ' The batch is sent with XActAbort set in QueryParams. No change tables are collected here, so
    ' both collections are refreshed without arguments.
    RemoteDB.SQL(Sql.ToString, New clsSQLDatabase.QueryParams With {.XActAbort = True})
    TableBasedCollection(Of clsCenaPokoje, Integer).UpdateSharedTable()
    TableBasedCollection(Of clsCenaLuzka, Integer).UpdateSharedTable()

  End Sub

  Friend Shared Sub HromadneUlozeniZmenCenikuSluzeb(ByVal NaplneniTabulkyZmeny As String, ByVal Datum As Date)
    Dim Sql As New Text.StringBuilder
    Sql.AppendLine("BEGIN TRAN")
    Sql.AppendLine(NaplneniTabulkyZmeny)
    Sql.AppendLine("DECLARE @Datum as DATE=" & clsSQLDatabase.NotNull(Datum))
    Sql.AppendLine("DECLARE @Logged as SMALLINT =" & clsSQLDatabase.NotNull(Logged))
    Sql.AppendLine("UPDATE CenySluzeb ")
    Sql.AppendLine("SET Zruseno=GETDATE(), IDUzivateleZrusil = @Logged, Zmeneno=GETDATE(), Zmenil=@Logged")
    Sql.AppendLine("FROM CenySluzeb CS")
    ' Stamps as cancelled the service prices of each changed pair that start exactly on @Datum;
    ' prices starting on other dates are left alone.
    Sql.AppendLine("INNER JOIN (SELECT DISTINCT IDTypyUbytovacichSluzeb, IDTypyOsob, @Datum  as Datum FROM @Zmeny ) Z ON Z.IDTypyUbytovacichSluzeb=CS.IDTypyUbytovacichSluzeb AND Z.IDTypyOsob=CS.IDTypyOsob AND Z.Datum=CS.Zacatek ")
    'provede se insert
    Sql.AppendLine("INSERT INTO CenySluzeb (IDTypyUbytovacichSluzeb, IDTypyOsob, Zacatek, Cena, Zadano, IDUzivateleZadal, Zmeneno, Zmenil )")
    Sql.AppendLine("SELECT IDTypyUbytovacichSluzeb, IDTypyOsob, Datum, Cena, GETDATE(), @Logged, GETDATE(), @Logged ")
    ' DISTINCT removes identical entries, so the same pair and price given twice is inserted once.
    ' The same pair with two different prices yields two rows.
    Sql.AppendLine("FROM (SELECT DISTINCT IDTypyUbytovacichSluzeb, IDTypyOsob, @Datum as Datum, Cena FROM @Zmeny ) Z ")
    Sql.AppendLine("COMMIT TRAN")
    ' Nothing is reloaded here after the batch.
    RemoteDB.SQL(Sql.ToString, New clsSQLDatabase.QueryParams With {.XActAbort = True})
  End Sub

  Friend Shared Sub OdstranZHistorie(ByVal CenaSluzby As clsCenaSluzby)
    Dim Sql As New Text.StringBuilder
    Sql.AppendLine("DECLARE @Zmeny TABLE (ID INT) ")
    Sql.AppendLine("UPDATE CenySluzeb ")
    Sql.AppendLine("SET IDUzivateleZrusil =" & clsSQLDatabase.NotNull(Logged) & ", Zruseno = GETDATE(), Zmenil =" & clsSQLDatabase.NotNull(Logged) & ", Zmeneno = GETDATE() ")
    Sql.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
    Sql.AppendLine("WHERE IDTypyUbytovacichSluzeb =" & clsSQLDatabase.NotNull(CenaSluzby.TypUbytovaciSluzby.ID))
    Sql.AppendLine("   AND IDTypyOsob =" & clsSQLDatabase.NotNull(CenaSluzby.TypOsoby.ID))
    Sql.AppendLine("   AND Cena =" & clsSQLDatabase.NotNull(CenaSluzby.Cena))
    Sql.AppendLine("   AND Zacatek =" & clsSQLDatabase.NotNull(CenaSluzby.Zacatek))
    Sql.AppendLine("   AND Zruseno IS NULL")
    ' The reload in the same batch returns only the rows just cancelled, and that table is passed
    ' to UpdateSharedTable for service prices.
    Sql.AppendLine(TableBasedCollection(Of clsCenaSluzby, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")
    Dim dt As DataTable = RemoteDB.SQL(Sql.ToString)
    TableBasedCollection(Of clsCenaSluzby, Integer).UpdateSharedTable(dt)
  End Sub

#End Region

#End Region

#Region "Rucni rozpad + ceny za ubytovaci sluzby"
#End Region

#Region "Cloveertozulililjen"

#End Region

End Class
