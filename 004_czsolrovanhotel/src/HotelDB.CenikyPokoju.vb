' Reads and rewrites hotel pricing data, namely room attribute prices (CenyAtributuPokoju) and
' room price lists (CenyPokoju headers with CenyLuzek bed lines), by building T-SQL batches as
' text and running them through RemoteDB. Values are placed into the SQL text with NotNull, and
' the current user comes from Logged. Price rows are not deleted: an old row is cancelled by
' stamping Zruseno and the user, and a replacement row is inserted. The IDs of affected rows are
' caught with OUTPUT into a @Zmeny table variable. Those rows are then reloaded in the same batch
' and handed to TableBasedCollection.UpdateSharedTable so the shared collections match the
' database.
Option Explicit On
Option Strict On

Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.common.clsSQLDatabase
Imports cz.solrovan.sys.DBBase

Partial Public Class HotelDB
    Inherits cz.solrovan.sys.DBBase

    ''' <summary>
    ''' Returns the ID of the first BookingSluzby row for the given booking type, or Nothing when no
    ''' row matches. There is no ORDER BY, so when several rows match, the query does not fix which
    ''' one is returned. The ID is read as Short and widened to Integer for the nullable result.
    ''' </summary>
    Public Shared Function DejSluzbuDleBookingType(ByVal Type As Integer) As Integer?
        Dim Tabulka As DataTable = RemoteDB.SQL("SELECT * FROM BookingSluzby WHERE IDBookingTyp = " & NotNull(Type))

        If Tabulka.Rows.Count = 0 Then _
            Return Nothing

        Dim Sluzba As Short = CShort(Tabulka.Rows(0)("ID"))

        Return CInt(Sluzba)

    End Function

    ''' <summary>
    ''' Lists the distinct units (IDBunky) that rooms on one floor of one block belong to, with
    ''' their names. Rooms without a unit are excluded. Returns Nothing rather than an empty table
    ''' when there are none, so callers must test for Nothing.
    ''' </summary>
    Friend Shared Function DejBunkyPodleBlokuAPatra(ByVal IDProvozyBlok As Integer, ByVal Patro As Integer) As DataTable

        Dim Prikaz As New Text.StringBuilder
        Prikaz.AppendLine("SELECT DISTINCT P.IDBunky AS ID")
        ' The unit IDs are collected in a session temp table first, and the names are joined to
        ' that table afterwards.
        Prikaz.AppendLine("INTO #Bunky")
        Prikaz.AppendLine("FROM Pokoje P")
        Prikaz.AppendLine("WHERE P.IDProvozyBlok = " & NotNull(IDProvozyBlok))
        Prikaz.AppendLine("   AND P.Patro = " & NotNull(Patro) & " AND P.IDBunky IS NOT NULL")
        Prikaz.AppendLine("")
        Prikaz.AppendLine("SELECT B.ID AS IDBunky, B.Nazev")
        Prikaz.AppendLine("FROM #Bunky BTmp")
        Prikaz.AppendLine("INNER JOIN Bunky B ON B.ID=BTmp.ID")
        ' A missing name is sorted as 'ŽŽ', so unnamed units sort by that value rather than as
        ' NULL. Ties are then ordered by Zmeneno.
        Prikaz.AppendLine("ORDER BY CASE WHEN B.Nazev IS NULL THEN 'ŽŽ' ELSE B.Nazev END, B.Zmeneno")
        Prikaz.AppendLine("")
        ' Dropping #Bunky in the same batch matters because a second SELECT INTO #Bunky on the
        ' same session would fail if the table still existed.
        Prikaz.AppendLine("DROP TABLE #Bunky")

        Dim Data As DataTable = RemoteDB.SQL(Prikaz.ToString)
        If Data.Rows.Count > 0 Then Return Data Else Return Nothing

    End Function

#Region " CenovéZáležitostiPokojů - Ceníky pokoje a lůžek "

#Region " CenaAtributuPokoje - (Slevy pokoje, slevy za pouzivani, vcr, lednicku, ... )"

    Friend Shared Sub HromadneUlozeniZmenCenAtributuPokoje(ByVal NaplneniTabulkyZmeny As String, ByVal Datum As Date)

        Dim Prikaz As New StringBuilder
        Prikaz.AppendLine("BEGIN TRAN") '1. update
        Prikaz.AppendLine(NaplneniTabulkyZmeny)
        ' @Datum and @Logged are declared after the caller's script, so that script cannot refer
        ' to them.
        Prikaz.AppendLine("DECLARE @Datum as DATE=" & NotNull(Datum))
        Prikaz.AppendLine("DECLARE @Logged as SMALLINT =" & NotNull(Logged))

        Prikaz.AppendLine("UPDATE CenyAtributuPokoju")
        Prikaz.AppendLine("SET Zruseno=GETDATE(), IDUzivateleZrusil = @Logged, Zmeneno=GETDATE(), Zmenil=@Logged")

        Prikaz.AppendLine("FROM CenyAtributuPokoju CAP")
        ' The match is on Zacatek equal to @Datum only. For example, a pair priced from day D-10
        ' keeps that row, and a row for the same pair starting on D is replaced.
        Prikaz.AppendLine("INNER JOIN (SELECT DISTINCT IDTypyAtributu, IDTypyOsob, @Datum AS Datum FROM @Zmeny ) Z ON Z.IDTypyAtributu=CAP.IDTypyAtributu AND Z.IDTypyOsob=CAP.IDTypyOsob AND Z.Datum=CAP.Zacatek ")

        Prikaz.AppendLine("INSERT INTO CenyAtributuPokoju (IDTypyAtributu, IDTypyOsob, Zacatek, Cena, Zadano, IDUzivateleZadal, Zmeneno, Zmenil )")
        Prikaz.AppendLine("SELECT IDTypyAtributu, IDTypyOsob, Datum, Cena, GETDATE(), @Logged, GETDATE(), @Logged ")
        ' DISTINCT removes only exact duplicates. If the same pair appears twice with different
        ' Cena values, both rows are inserted.
        Prikaz.AppendLine("FROM (SELECT DISTINCT IDTypyAtributu, IDTypyOsob, @Datum as Datum, Cena FROM @Zmeny ) Z ")

        Prikaz.AppendLine("COMMIT TRAN")

        ' The result is not read, and no shared collection is refreshed here.
        RemoteDB.SQL(Prikaz.ToString, New QueryParams)

    End Sub

    ''' <summary>
    ''' Cancels every active attribute price row whose type, person type, price and start all equal
    ''' the given object. It then reloads exactly those rows to refresh the shared collection. No
    ''' explicit transaction is opened.
    ''' </summary>
    Friend Shared Sub OdstranZHistorie(ByVal CenaAtributuPokoje As clsCenaAtributuPokoje)

        Dim Prikaz As New StringBuilder

        Prikaz.AppendLine("DECLARE @Zmeny TABLE (ID INT) ")

        Prikaz.AppendLine("UPDATE CenyAtributuPokoju ")
        Prikaz.AppendLine("SET IDUzivateleZrusil =" & NotNull(Logged) & ", Zruseno = GETDATE(), " & "Zmenil =" & NotNull(Logged) & ", Zmeneno = GETDATE() ")

        ' In an UPDATE, inserted holds the row after the change, so @Zmeny receives the IDs of the
        ' rows just cancelled.
        Prikaz.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")

        Prikaz.AppendLine("WHERE IDTypyAtributu =" & NotNull(CenaAtributuPokoje.TypAtributu.ID))
        Prikaz.AppendLine("   AND IDTypyOsob =" & NotNull(CenaAtributuPokoje.TypOsoby.ID))
        Prikaz.AppendLine("   AND Cena =" & NotNull(CenaAtributuPokoje.Cena))
        Prikaz.AppendLine("   AND Zacatek =" & NotNull(CenaAtributuPokoje.Zacatek))
        Prikaz.AppendLine("   AND Zruseno IS NULL")

        ' The appended AND requires the load command to end in a WHERE condition. The returned
        ' table therefore holds only the rows changed above.
        Prikaz.AppendLine(TableBasedCollection(Of clsCenaAtributuPokoje, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")

        Dim Data As DataTable = RemoteDB.SQL(Prikaz.ToString)
        TableBasedCollection(Of clsCenaAtributuPokoje, Integer).UpdateSharedTable(Data)

    End Sub

    Friend Shared Sub ZkopirovatZRadku(ByVal Odkud As clsTypAtributu, ByVal Kam As clsTypAtributu)

        Dim Prikaz As New StringBuilder

        Prikaz.AppendLine("BEGIN TRAN")
        Prikaz.AppendLine("DECLARE @Zmeny TABLE (ID INT)")

        Prikaz.AppendLine("DECLARE @IDOdkud AS INT =" & NotNull(Odkud.ID))
        Prikaz.AppendLine("DECLARE @IDKam AS INT =" & NotNull(Kam.ID))
        Prikaz.AppendLine("DECLARE @Uzivatel AS INT =" & NotNull(Logged))

        ' The source rows are snapshotted before the target is cancelled. When Odkud and Kam are
        ' the same type, the UPDATE cancels the source rows too, and the snapshot lets them be
        ' re-created.
        Prikaz.AppendLine("DECLARE @Zkopiruj TABLE (ID INT, IDTypyOsob INT, Cena MONEY, Zacatek DATE)")

        Prikaz.AppendLine("INSERT INTO @Zkopiruj ")
        Prikaz.AppendLine("   SELECT ID, IDTypyOsob, Cena, Zacatek ")
        Prikaz.AppendLine("   FROM CenyAtributuPokoju ")
        Prikaz.AppendLine("   WHERE IDTypyAtributu = @IDOdkud ")
        Prikaz.AppendLine("       AND Zruseno IS NULL ")

        ' Every active row of the target type is cancelled, including start dates the source does
        ' not have. The target ends up with exactly the source's dated prices.
        Prikaz.AppendLine("UPDATE CenyAtributuPokoju ")
        Prikaz.AppendLine("SET IDUzivateleZrusil = @Uzivatel, Zruseno = GETDATE(), Zmenil = @Uzivatel, Zmeneno = GETDATE() ")
        Prikaz.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        Prikaz.AppendLine("WHERE IDTypyAtributu = @IDKam ")
        Prikaz.AppendLine("   AND Zruseno IS NULL")

        Prikaz.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @Zkopiruj) ")
        Prikaz.AppendLine("DECLARE @Counter AS INT = 0 ")

        Prikaz.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Zkopiruj ")

        Prikaz.AppendLine("DECLARE @IDTypyOsob AS INT ")
        Prikaz.AppendLine("DECLARE @Cena AS MONEY ")
        Prikaz.AppendLine("DECLARE @Zacatek AS DATE ")
        Prikaz.AppendLine("DECLARE @ID AS INT")

        Prikaz.AppendLine("OPEN Kursor ")
        ' The loop runs once per snapshot row, counted in advance, instead of testing the fetch
        ' status. With an empty snapshot it does not run, and the target is only cancelled.
        Prikaz.AppendLine("WHILE(@Counter < @Length) ")
        Prikaz.AppendLine("BEGIN ")

        Prikaz.AppendLine("   FETCH NEXT FROM Kursor INTO @ID ")
        Prikaz.AppendLine("   SET @IDTypyOsob = (SELECT IDTypyOsob FROM @Zkopiruj WHERE ID = @ID) ")
        Prikaz.AppendLine("   SET @Cena = (SELECT Cena FROM @Zkopiruj WHERE ID = @ID) ")
        Prikaz.AppendLine("   SET @Zacatek = (SELECT Zacatek FROM @Zkopiruj WHERE ID = @ID)")

        Prikaz.AppendLine("   INSERT INTO CenyAtributuPokoju(IDTypyAtributu, IDTypyOsob, Cena, Zacatek, IDUzivateleZadal, Zadano, Zmenil, Zmeneno) ")
        Prikaz.AppendLine("   OUTPUT inserted.ID INTO @Zmeny ")
        Prikaz.AppendLine("   VALUES(@IDKam, @IDTypyOsob, @Cena, @Zacatek, @Uzivatel, GETDATE(), @Uzivatel, GETDATE()) ")

        Prikaz.AppendLine("   SET @Counter += 1 ")
        Prikaz.AppendLine("END")
        Prikaz.AppendLine("CLOSE Kursor")

        Prikaz.AppendLine("COMMIT TRAN")

        ' This load runs after COMMIT in the same batch. The returned table therefore shows both
        ' the cancelled target rows and the copies.
        Prikaz.AppendLine(TableBasedCollection(Of clsCenaAtributuPokoje, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")

        Dim Data As DataTable = RemoteDB.SQL(Prikaz.ToString)
        TableBasedCollection(Of clsCenaAtributuPokoje, Integer).UpdateSharedTable(Data)

    End Sub

    ''' <summary>
    ''' Does the same copy as ZkopirovatZRadku, but across person types. Active prices of Odkud are
    ''' snapshotted, active prices of Kam are cancelled, and each snapshot row is re-inserted under
    ''' Kam with its attribute type, price and start kept.
    ''' </summary>
    Friend Shared Sub ZkopirovatZeSloupce(ByVal Odkud As clsTypOsoby, ByVal Kam As clsTypOsoby)

        Dim Prikaz As New StringBuilder

        Prikaz.AppendLine("BEGIN TRAN")
        Prikaz.AppendLine("DECLARE @Zmeny TABLE (ID INT)")

        Prikaz.AppendLine("DECLARE @IDOdkud AS INT =" & NotNull(Odkud.ID))
        Prikaz.AppendLine("DECLARE @IDKam AS INT =" & NotNull(Kam.ID))
        Prikaz.AppendLine("DECLARE @Uzivatel AS INT =" & NotNull(Logged))

        Prikaz.AppendLine("DECLARE @Zkopiruj TABLE (ID INT, IDTypyAtributu INT, Cena MONEY, Zacatek DATE)")

        Prikaz.AppendLine("INSERT INTO @Zkopiruj ")
        Prikaz.AppendLine("   SELECT ID, IDTypyAtributu, Cena, Zacatek ")
        Prikaz.AppendLine("   FROM CenyAtributuPokoju ")
        Prikaz.AppendLine("   WHERE IDTypyOsob = @IDOdkud ")
        Prikaz.AppendLine("       AND Zruseno IS NULL ")

        Prikaz.AppendLine("UPDATE CenyAtributuPokoju ")
        Prikaz.AppendLine("SET IDUzivateleZrusil = @Uzivatel, Zruseno = GETDATE(), Zmenil = @Uzivatel, Zmeneno = GETDATE() ")
        Prikaz.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        Prikaz.AppendLine("WHERE IDTypyOsob = @IDKam ")
        Prikaz.AppendLine("   AND Zruseno IS NULL")

        Prikaz.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @Zkopiruj) ")
        Prikaz.AppendLine("DECLARE @Counter AS INT = 0 ")

        Prikaz.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Zkopiruj ")

        Prikaz.AppendLine("DECLARE @IDTypyAtributu AS INT ")
        Prikaz.AppendLine("DECLARE @Cena AS MONEY ")
        Prikaz.AppendLine("DECLARE @Zacatek AS DATE ")
        Prikaz.AppendLine("DECLARE @ID AS INT")

        Prikaz.AppendLine("OPEN Kursor ")
        Prikaz.AppendLine("WHILE(@Counter < @Length) ")
        Prikaz.AppendLine("BEGIN ")

        Prikaz.AppendLine("   FETCH NEXT FROM Kursor INTO @ID ")
        Prikaz.AppendLine("   SET @IDTypyAtributu = (SELECT IDTypyAtributu FROM @Zkopiruj WHERE ID = @ID) ")
        Prikaz.AppendLine("   SET @Cena = (SELECT Cena FROM @Zkopiruj WHERE ID = @ID) ")
        Prikaz.AppendLine("   SET @Zacatek = (SELECT Zacatek FROM @Zkopiruj WHERE ID = @ID)")

        Prikaz.AppendLine("   INSERT INTO CenyAtributuPokoju(IDTypyAtributu, IDTypyOsob, Cena, Zacatek, IDUzivateleZadal, Zadano, Zmenil, Zmeneno) ")
        Prikaz.AppendLine("   OUTPUT inserted.ID INTO @Zmeny ")
        Prikaz.AppendLine("   VALUES(@IDTypyAtributu, @IDKam, @Cena, @Zacatek, @Uzivatel, GETDATE(), @Uzivatel, GETDATE()) ")

        Prikaz.AppendLine("   SET @Counter += 1 ")
        Prikaz.AppendLine("END")
        Prikaz.AppendLine("CLOSE Kursor")

        Prikaz.AppendLine("COMMIT TRAN")

        Prikaz.AppendLine(TableBasedCollection(Of clsCenaAtributuPokoje, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")

        Dim Data As DataTable = RemoteDB.SQL(Prikaz.ToString)
        TableBasedCollection(Of clsCenaAtributuPokoje, Integer).UpdateSharedTable(Data)

    End Sub

#End Region

#Region " CenovéSkupinyATypyOsob - Ceník pokoje"

    Friend Shared Sub HromadneUlozeniZmenCeniku(ByVal NaplneniTabulkyZmeny As String, ByVal Datum As Date)

        Dim Prikaz As New StringBuilder
        Prikaz.AppendLine("BEGIN TRAN") '1. update
        Prikaz.AppendLine(NaplneniTabulkyZmeny)

        Prikaz.AppendLine("DECLARE @Datum as DATE=" & NotNull(Datum))
        Prikaz.AppendLine("DECLARE @Logged as SMALLINT =" & NotNull(Logged))

        ' A count of 0 is stored as NULL. The comparisons below use ISNULL(…,0), so 0 and NULL
        ' count as the same bed line.
        Prikaz.AppendLine("UPDATE @Zmeny SET Pocet=NULL WHERE Pocet=0")

        ' Adds the bed lines that any price list starting on or before Datum had for a touched
        ' pair but that the caller did not supply. Each takes the price of the latest active list.
        ' For example, if group 5 and person type 2 had lines (A, none) and (B, 2) and only (A,
        ' none) was edited, then (5, 2, B, 2, latest B price) is appended.
        Prikaz.AppendLine("INSERT INTO @Zmeny ")
        Prikaz.AppendLine("SELECT Z.IDCenoveSkupiny, Z.IDTypyOsob, T.IDkTypyLuzek, T.Pocet, ")
        Prikaz.AppendLine("   (SELECT TOP 1 Cena FROM CenyPokoju CP INNER JOIN CenyLuzek CL ON CL.IDCenyPokoju = CP.ID")
        Prikaz.AppendLine("    WHERE CP.IDCenoveSkupiny=T.IDCenoveSkupiny AND CP.IDTypyOsob=T.IDTypyOsob")
        Prikaz.AppendLine("       AND CL.IDkTypyLuzek=T.IDkTypyLuzek AND ISNULL(CL.Pocet,0)=ISNULL(T.Pocet,0) AND CP.Zruseno IS NULL")
        Prikaz.AppendLine("       AND Zacatek<=@Datum")
        Prikaz.AppendLine("    ORDER BY Zacatek DESC)")
        Prikaz.AppendLine("FROM (SELECT DISTINCT IDCenoveSkupiny, IDTypyOsob FROM @Zmeny) Z")
        Prikaz.AppendLine("INNER JOIN (SELECT DISTINCT CP2.IDCenoveSkupiny, CP2.IDTypyOsob, CL2.IDkTypyLuzek, CL2.Pocet")
        Prikaz.AppendLine("            FROM CenyPokoju CP2")
        Prikaz.AppendLine("            INNER JOIN CenyLuzek CL2 ON CL2.IDCenyPokoju = CP2.ID")
        Prikaz.AppendLine("            WHERE CP2.Zacatek<=@Datum")
        Prikaz.AppendLine("           ) T ON T.IDCenoveSkupiny=Z.IDCenoveSkupiny AND T.IDTypyOsob=Z.IDTypyOsob  ")
        ' This is an anti-join: a carried-over line is added only when @Zmeny has no row with the
        ' same group, person type, bed type and count.
        Prikaz.AppendLine("LEFT JOIN @Zmeny Z2 ON Z2.IDCenoveSkupiny=T.IDCenoveSkupiny AND Z2.IDTypyOsob=T.IDTypyOsob AND Z2.IDkTypyLuzek=T.IDkTypyLuzek AND ISNULL(Z2.Pocet,0)=ISNULL(T.Pocet,0)")
        Prikaz.AppendLine("WHERE Z2.IDCenoveSkupiny IS NULL")

        ' A carried-over line from a list that has since been cancelled has no active price to
        ' copy. The subquery yields NULL, and that NULL becomes 0 here.
        Prikaz.AppendLine("UPDATE @Zmeny SET Cena=0 WHERE Cena IS NULL")

        ' Cancels headers of the touched pairs that start exactly on Datum. Because of the inner
        ' join, only headers with at least one bed line are matched.
        Prikaz.AppendLine("UPDATE CenyPokoju ")
        Prikaz.AppendLine("SET Zruseno=GETDATE(), IDUzivateleZrusil = @Logged, Zmeneno=GETDATE(), Zmenil=@Logged")
        Prikaz.AppendLine("FROM CenyPokoju CP")
        Prikaz.AppendLine("INNER JOIN CenyLuzek CL ON CL.IDCenyPokoju = CP.ID")
        Prikaz.AppendLine("INNER JOIN (SELECT DISTINCT IDCenoveSkupiny, IDTypyOsob, @Datum  as Datum FROM @Zmeny ) Z ON Z.IDCenoveSkupiny=CP.IDCenoveSkupiny AND Z.IDTypyOsob=CP.IDTypyOsob AND Z.Datum=CP.Zacatek ")

        Prikaz.AppendLine("INSERT INTO CenyPokoju (IDCenoveSkupiny, IDTypyOsob, Zacatek, Zadano, IDUzivateleZadal, Zmeneno, Zmenil )")
        Prikaz.AppendLine("SELECT IDCenoveSkupiny, IDTypyOsob, Datum, GETDATE(), @Logged, GETDATE(), @Logged ")
        Prikaz.AppendLine("FROM (SELECT DISTINCT IDCenoveSkupiny, IDTypyOsob, @Datum  as Datum FROM @Zmeny ) Z ")

        ' The new lines attach to the single active header starting on Datum, which is the one
        ' just inserted, since the earlier same-day headers were cancelled above. Every @Zmeny row
        ' of that pair becomes one line.
        Prikaz.AppendLine("INSERT INTO CenyLuzek (IDCenyPokoju, IDkTypyLuzek, Pocet, Cena, Zmeneno, Zmenil)")
        Prikaz.AppendLine("SELECT CP.ID, Z2.IDkTypyLuzek, Z2.Pocet, Z2.Cena, GETDATE(), @Logged")
        Prikaz.AppendLine("FROM CenyPokoju CP")
        Prikaz.AppendLine("INNER JOIN (SELECT DISTINCT IDCenoveSkupiny, IDTypyOsob, @Datum  as Datum FROM @Zmeny ) Z ON Z.IDCenoveSkupiny=CP.IDCenoveSkupiny AND Z.IDTypyOsob=CP.IDTypyOsob AND Z.Datum=CP.Zacatek  ")
        Prikaz.AppendLine("INNER JOIN @Zmeny Z2 ON Z2.IDCenoveSkupiny=CP.IDCenoveSkupiny AND Z2.IDTypyOsob=CP.IDTypyOsob ")
        Prikaz.AppendLine("WHERE CP.Zruseno IS NULL")

        Prikaz.AppendLine("COMMIT TRAN")

        RemoteDB.SQL(Prikaz.ToString, New QueryParams)

    End Sub

    ''' <summary>
    ''' Returns the bed lines of the price list in force on Datum for each group and person type.
    ''' That list is the active header with the latest Zacatek not after Datum. Two active headers
    ''' with the same Zacatek would both qualify.
    ''' </summary>
    Friend Shared Function DejTabulkuAktualnichCenLuzekData(ByVal Datum As Date) As DataTable

        Dim Prikaz As New StringBuilder
        Prikaz.AppendLine("DECLARE @Datum DATE = " & NotNull(Datum))
        Prikaz.AppendLine("")
        Prikaz.AppendLine("SELECT CP.ID, CP.Zacatek, CP.IDCenoveSkupiny, CP.IDTypyOsob, CL.Cena, CL.IDkTypyLuzek, CL.Pocet")
        Prikaz.AppendLine("FROM CenyLuzek CL")
        Prikaz.AppendLine("INNER JOIN CenyPokoju CP ON CP.ID=CL.IDCenyPokoju")
        Prikaz.AppendLine("WHERE CP.Zruseno IS NULL AND CP.Zacatek<=@Datum AND NOT EXISTS (   SELECT CP2.ID")
        Prikaz.AppendLine("                                                                   FROM CenyPokoju CP2")
        Prikaz.AppendLine("                                                                   WHERE CP2.Zruseno IS NULL AND CP2.Zacatek>CP.Zacatek AND CP2.Zacatek<=@Datum AND CP.ID<>CP2.ID AND CP.IDCenoveSkupiny=CP2.IDCenoveSkupiny AND CP.IDTypyOsob=CP2.IDTypyOsob)")
        ' Ordering by header ID keeps the lines of one price list adjacent.
        Prikaz.AppendLine("ORDER BY CP.ID")

        Return RemoteDB.SQL(Prikaz.ToString)

    End Function

    ''' <summary>
    ''' Returns one row per active header in force on Datum. The group's MAX(Zacatek) not after
    ''' Datum is joined back to the headers starting on that date.
    ''' </summary>
    Friend Shared Function DejTabulkuAktualnichCenPokojuData(ByVal Datum As Date) As DataTable

        Dim Prikaz As New StringBuilder
        Prikaz.AppendLine("DECLARE @Datum DATE = " & NotNull(Datum))
        Prikaz.AppendLine("")
        Prikaz.AppendLine("SELECT CP.IDCenoveSkupiny, CP.IDTypyOsob, CP.ID")
        Prikaz.AppendLine("FROM CenyPokoju as CP")
        Prikaz.AppendLine("INNER JOIN (SELECT IDCenoveSkupiny, IDTypyOsob, MAX(Zacatek) as Zacatek")
        Prikaz.AppendLine("			FROM CenyPokoju")
        Prikaz.AppendLine("			WHERE Zruseno IS NULL AND Zacatek <= @Datum")
        Prikaz.AppendLine("			GROUP BY IDCenoveSkupiny, IDTypyOsob) as CP2 ")
        Prikaz.AppendLine("		ON CP2.IDCenoveSkupiny = CP.IDCenoveSkupiny AND CP2.IDTypyOsob = CP.IDTypyOsob AND CP.Zacatek = CP2.Zacatek")
        Prikaz.AppendLine("		AND CP.Zruseno IS NULL")
        Prikaz.AppendLine("")

        Return RemoteDB.SQL(Prikaz.ToString)

    End Function

    ''' <summary>
    ''' Returns the price groups that rooms reference through their capacity. The result is ordered
    ''' by Nazev, although Nazev is not among the returned columns.
    ''' </summary>
    Friend Shared Function DejPouziteCenoveSkupiny() As DataTable

        Dim Prikaz As New StringBuilder
        Prikaz.AppendLine("SELECT CS.ID, CS.Zmeneno")
        Prikaz.AppendLine("FROM CenoveSkupiny CS")
        Prikaz.AppendLine("WHERE CS.ID IN (SELECT DISTINCT IDCenoveSkupiny FROM Pokoje P INNER JOIN Kapacity K ON K.ID=P.IDKapacity WHERE Zruseno IS NULL)")
        Prikaz.AppendLine("ORDER BY Nazev")

        Return RemoteDB.SQL(Prikaz.ToString)

    End Function

    ''' <summary>
    ''' Rebuilds a comma-separated list so that only integers reach the SQL text. For example, " 7 ,
    ''' 12" becomes "7,12". An empty or non-numeric item, such as from a trailing comma in "1,2,",
    ''' makes Integer.Parse throw.
    ''' </summary>
    Private Shared Function SeznamCiselnychID(ByVal Seznam As String) As String
        Dim Polozky As New System.Collections.Generic.List(Of String)
        For Each Polozka As String In Seznam.Split(","c)
            Polozky.Add(Integer.Parse(Polozka.Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", Polozky)
    End Function

    ''' <summary>
    ''' Returns the latest start date of an active price list strictly before Datum, or Nothing if
    ''' there is none. Nothing or an empty string for either filter means that filter is not
    ''' applied.
    ''' </summary>
    Friend Shared Function DejPredchazejiciZmenuUCenPokoju(ByVal Datum As Date, ByVal VybranecenoveSkupiny As String, ByVal VybraneTypyOsob As String) As Date?

        Dim Prikaz As New StringBuilder
        Prikaz.AppendLine("DECLARE @Datum DATE = " & NotNull(Datum))
        Prikaz.AppendLine("")
        Prikaz.AppendLine("SELECT MAX(Zacatek)")
        Prikaz.AppendLine("FROM CenyPokoju")
        Prikaz.AppendLine("WHERE Zruseno IS NULL AND Zacatek < @Datum")
        If Not VybranecenoveSkupiny Is Nothing AndAlso Not VybranecenoveSkupiny = "" Then
            Prikaz.AppendLine(" AND IDCenoveSkupiny IN (" & SeznamCiselnychID(VybranecenoveSkupiny) & ")")
        End If
        If Not VybraneTypyOsob Is Nothing AndAlso Not VybraneTypyOsob = "" Then
            Prikaz.AppendLine(" AND IDTypyOsob IN (" & SeznamCiselnychID(VybraneTypyOsob) & ")")
        End If
        Prikaz.AppendLine("")

        Dim Result As DataTable = RemoteDB.SQL(Prikaz.ToString)

        ' An aggregate without GROUP BY always returns exactly one row, so Rows(0) exists. Its
        ' value is NULL when no header matched.
        If Result.Rows(0).IsNull(0) Then Return Nothing Else Return CType(Result.Rows(0)(0), Date?)

    End Function

    ''' <summary>
    ''' This is the mirror of the previous method. It returns the earliest active start strictly
    ''' after Datum under the same optional filters, or Nothing.
    ''' </summary>
    Friend Shared Function DejNasledujiciZmenuUCenPokoju(ByVal Datum As Date, ByVal VybranecenoveSkupiny As String, ByVal VybraneTypyOsob As String) As Date?

        Dim Prikaz As New StringBuilder
        Prikaz.AppendLine("DECLARE @Datum DATE = " & NotNull(Datum))
        Prikaz.AppendLine("")

        Prikaz.AppendLine("SELECT MIN(Zacatek)")
        Prikaz.AppendLine("FROM CenyPokoju")
        Prikaz.AppendLine("WHERE Zruseno IS NULL AND Zacatek > @Datum")

        If Not VybranecenoveSkupiny Is Nothing AndAlso Not VybranecenoveSkupiny = "" Then
            Prikaz.AppendLine(" AND IDCenoveSkupiny IN (" & SeznamCiselnychID(VybranecenoveSkupiny) & ")")
        End If
        If Not VybraneTypyOsob Is Nothing AndAlso Not VybraneTypyOsob = "" Then
            Prikaz.AppendLine(" AND IDTypyOsob IN (" & SeznamCiselnychID(VybraneTypyOsob) & ")")
        End If

        Prikaz.AppendLine("")

        Prikaz.AppendLine("")

        Dim Result As DataTable = RemoteDB.SQL(Prikaz.ToString)

        If Result.Rows(0).IsNull(0) Then Return Nothing Else Return CType(Result.Rows(0)(0), Date?)

    End Function

    ''' <summary>
    ''' Within one transaction, cancels the active headers for the object's group, person type and
    ''' start date. It then sets the price of every bed line of those headers to 0 rather than
    ''' cancelling the lines. The changed headers and lines are reloaded and refreshed in their two
    ''' shared collections.
    ''' </summary>
    Friend Shared Sub OdstranZHistorie(ByVal CenaPokoje As clsCenaPokoje)

        Dim Prikaz As New StringBuilder

        Prikaz.AppendLine("BEGIN TRAN")

        Prikaz.AppendLine("DECLARE @Zmeny TABLE (ID INT) ")

        Prikaz.AppendLine("UPDATE CenyPokoju ")
        Prikaz.AppendLine("SET IDUzivateleZrusil =" & NotNull(Logged) & ", Zruseno = GETDATE(), " & "Zmenil =" & NotNull(Logged) & ", Zmeneno = GETDATE() ")

        Prikaz.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")

        Prikaz.AppendLine("WHERE IDCenoveSkupiny =" & NotNull(CenaPokoje.CenovaSkupina.ID))
        Prikaz.AppendLine("   AND IDTypyOsob =" & NotNull(CenaPokoje.TypOsoby.ID))
        Prikaz.AppendLine("   AND Zacatek =" & NotNull(CenaPokoje.Zacatek))
        Prikaz.AppendLine("   AND Zruseno IS NULL")

        ' @Zmeny2 collects the IDs of the zeroed bed lines, separately from the header IDs in
        ' @Zmeny.
        Prikaz.AppendLine("DECLARE @Zmeny2 TABLE (ID INT) ")

        Prikaz.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @Zmeny) ")
        Prikaz.AppendLine("DECLARE @Counter AS INT = 0 ")

        Prikaz.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Zmeny ")

        Prikaz.AppendLine("DECLARE @ID AS INT")

        Prikaz.AppendLine("OPEN Kursor ")
        Prikaz.AppendLine("WHILE(@Counter < @Length) ")
        Prikaz.AppendLine("BEGIN ")

        Prikaz.AppendLine("   FETCH NEXT FROM Kursor INTO @ID ")
        ' The loop runs once per cancelled header, and each pass zeroes all lines of that header.
        Prikaz.AppendLine("   UPDATE CenyLuzek")
        Prikaz.AppendLine("   SET Cena = 0, Zmenil =" & NotNull(Logged) & ", Zmeneno = GETDATE()")
        Prikaz.AppendLine("   OUTPUT inserted.ID INTO @Zmeny2 ")
        Prikaz.AppendLine("   WHERE IDCenyPokoju = @ID")


        Prikaz.AppendLine("   SET @Counter += 1")
        Prikaz.AppendLine("END")
        Prikaz.AppendLine("CLOSE Kursor")

        Prikaz.AppendLine("COMMIT TRAN")

        ' The two loads produce two result sets in this order. The order must match the Tables(0)
        ' and Tables(1) indices read below.
        Prikaz.AppendLine(TableBasedCollection(Of clsCenaPokoje, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")
        Prikaz.AppendLine(TableBasedCollection(Of clsCenaLuzka, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny2)")

        ' SQLDS is used instead of SQL because the batch returns two result sets.
        Dim Data As DataSet = RemoteDB.SQLDS(Prikaz.ToString)
        TableBasedCollection(Of clsCenaPokoje, Integer).UpdateSharedTable(Data.Tables(0))
        TableBasedCollection(Of clsCenaLuzka, Integer).UpdateSharedTable(Data.Tables(1))

    End Sub

#End Region

#End Region

End Class
