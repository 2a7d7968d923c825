' Builds T-SQL batches as text and runs them against the remote database (RemoteDB) or, for the
' LOC tables, the local one (LocalDB). The batches cover price-list formulas, menu formulas,
' employee assignments to operations and service-type tab assignments. Most write methods follow
' one pattern: they declare a table variable and capture each changed row's ID with OUTPUT
' inserted.ID. They then append the collection's LoadCommandForAllMembers, restricted to those
' IDs, so one round trip both changes the data and returns the changed rows, which
' UpdateSharedTable merges into the shared cache. Rows are never deleted: they are cancelled by
' setting Zruseno and IDUzivateleZrusil, and reads keep only rows where Zruseno IS NULL.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Public Class StravovaniDB
    Inherits DBBase


#Region "Ceníky"
    Friend Shared Sub ZkopirovatZeSloupce(ByVal Odkud As clsCenik, ByVal Kam As clsCenik)
        Dim Command As New System.Text.StringBuilder

        Command.AppendLine("BEGIN TRAN")
        Command.AppendLine("DECLARE @Zmeny TABLE (ID INT)")
        ' The IDs and the logged user are written into the batch text as literal DECLARE values,
        ' not passed as query parameters.
        Command.AppendLine("DECLARE @IDOdkud AS INT =" & clsSQLDatabase.NotNull(Odkud.ID))
        Command.AppendLine("DECLARE @IDKam AS INT =" & clsSQLDatabase.NotNull(Kam.ID))
        Command.AppendLine("DECLARE @Uzivatel AS INT =" & clsSQLDatabase.NotNull(DBBase.Logged))
        ' The source rows are snapshotted before the target is cancelled. Even when Odkud and Kam
        ' are the same price list, the rows to copy are therefore captured before the UPDATE
        ' cancels them.
        Command.AppendLine("DECLARE @Zkopiruj TABLE (ID INT, IDProdukty INT, IDVzorce INT, PlatiOd DATE)")
        Command.AppendLine("INSERT INTO @Zkopiruj ")
        Command.AppendLine("   SELECT ID, IDProdukty, IDVzorce, PlatiOd ")
        Command.AppendLine("   FROM VzorceCen ")
        Command.AppendLine("   WHERE IDCeniky = @IDOdkud ")
        Command.AppendLine("       AND Zruseno IS NULL ")
        ' Cancelled target rows also go into @Zmeny, so the refreshed cache sees them as cancelled
        ' and not only the new copies.
        Command.AppendLine("UPDATE VzorceCen ")
        Command.AppendLine("SET IDUzivateleZrusil = @Uzivatel, Zruseno = GETDATE(), Zmenil = @Uzivatel, Zmeneno = GETDATE() ")
        Command.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        Command.AppendLine("WHERE IDCeniky = @IDKam ")
        Command.AppendLine("   AND Zruseno IS NULL")
        ' The loop runs exactly as many times as @Zkopiruj has rows, fetching one snapshot ID per
        ' pass. An empty source makes @Length 0, so only the cancellation happens.
        Command.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @Zkopiruj) ")
        Command.AppendLine("DECLARE @Counter AS INT = 0 ")
        Command.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Zkopiruj ")
        Command.AppendLine("DECLARE @IDProdukty AS INT ")
        Command.AppendLine("DECLARE @IDVzorce AS INT ")
        Command.AppendLine("DECLARE @PlatiOd AS DATE ")
        Command.AppendLine("DECLARE @ID AS INT")
        Command.AppendLine("OPEN Kursor ")
        Command.AppendLine("WHILE(@Counter < @Length) ")
        Command.AppendLine("BEGIN ")
        Command.AppendLine("   FETCH NEXT FROM Kursor INTO @ID ")
        ' Each lookup is by the source VzorceCen ID, which identifies exactly one snapshot row, so
        ' each SET receives a single value.
        Command.AppendLine("   SET @IDProdukty = (SELECT IDProdukty FROM @Zkopiruj WHERE ID = @ID) ")
        Command.AppendLine("   SET @IDVzorce = (SELECT IDVzorce FROM @Zkopiruj WHERE ID = @ID) ")
        Command.AppendLine("   SET @PlatiOd = (SELECT PlatiOd FROM @Zkopiruj WHERE ID = @ID)")
        Command.AppendLine("   INSERT INTO VzorceCen(IDProdukty, IDCeniky, IDVzorce, PlatiOd, Zmenil, Zmeneno) ")
        Command.AppendLine("   OUTPUT inserted.ID INTO @Zmeny ")
        ' Copies keep the source product, formula and PlatiOd, so validity dates carry over
        ' unchanged; only IDCeniky changes to the target list.
        Command.AppendLine("   VALUES(@IDProdukty, @IDKam, @IDVzorce, @PlatiOd, @Uzivatel, GETDATE()) ")
        Command.AppendLine("   SET @Counter += 1 ")
        Command.AppendLine("END")
        Command.AppendLine("CLOSE Kursor")
        Command.AppendLine("COMMIT TRAN")
        ' The appended filter starts with AND, so the load command is expected to end in a WHERE
        ' clause. The table variable @Zmeny is still readable after COMMIT because it is part of
        ' the same batch.
        Command.AppendLine(colVzorceCen.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")

        ' The returned rows are those of the batch's closing SELECT, that is, the cancelled and
        ' inserted VzorceCen rows.
        Dim Data As DataTable = RemoteDB.SQL(Command.ToString)

        colVzorceCen.UpdateSharedTable(Data)

    End Sub

    Friend Shared Sub ZkopirovatZeSloupceFiltr(ByVal Odkud As clsCenik, ByVal Kam As clsCenik, ByVal TabulkaProduktuFiltr As String)
        Dim Command As New System.Text.StringBuilder

        Command.AppendLine("BEGIN TRAN")
        Command.AppendLine("DECLARE @Zmeny TABLE (ID INT)")
        Command.AppendLine("DECLARE @IDOdkud AS INT =" & clsSQLDatabase.NotNull(Odkud.ID))
        Command.AppendLine("DECLARE @IDKam AS INT =" & clsSQLDatabase.NotNull(Kam.ID))
        Command.AppendLine("DECLARE @Uzivatel AS INT =" & clsSQLDatabase.NotNull(DBBase.Logged))
        Command.AppendLine("DECLARE @Zkopiruj TABLE (ID INT, IDProdukty INT, IDVzorce INT, PlatiOd DATE)")
        Command.AppendLine("")
        ' The filter text is placed between empty lines, so its declaration stands on lines of its
        ' own regardless of how the string begins or ends.
        Command.Append(TabulkaProduktuFiltr)
        Command.AppendLine("")
        Command.AppendLine("INSERT INTO @Zkopiruj ")
        Command.AppendLine("   SELECT VC.ID, VC.IDProdukty, VC.IDVzorce, VC.PlatiOd ")
        Command.AppendLine("   FROM VzorceCen VC ")
        ' The inner join narrows the snapshot to source rows whose product appears in the filter
        ' table.
        Command.AppendLine("   INNER JOIN @TabulkaProduktyFiltr TF ON VC.IDProdukty = TF.ID")
        Command.AppendLine("   WHERE IDCeniky = @IDOdkud ")
        Command.AppendLine("       AND Zruseno IS NULL ")
        Command.AppendLine("UPDATE VzorceCen ")
        Command.AppendLine("SET IDUzivateleZrusil = @Uzivatel, Zruseno = GETDATE(), Zmenil = @Uzivatel, Zmeneno = GETDATE() ")
        Command.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        Command.AppendLine("WHERE IDCeniky = @IDKam ")
        Command.AppendLine("   AND Zruseno IS NULL")
        ' SELECT * inside IN works only while the filter table has exactly one column. This keeps
        ' the cancellation to the same products that will be copied.
        Command.AppendLine("   AND IDProdukty IN ( SELECT * FROM @TabulkaProduktyFiltr)")
        Command.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @Zkopiruj) ")
        Command.AppendLine("DECLARE @Counter AS INT = 0 ")
        Command.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Zkopiruj ")
        Command.AppendLine("DECLARE @IDProdukty AS INT ")
        Command.AppendLine("DECLARE @IDVzorce AS INT ")
        Command.AppendLine("DECLARE @PlatiOd AS DATE ")
        Command.AppendLine("DECLARE @ID AS INT")
        Command.AppendLine("OPEN Kursor ")
        Command.AppendLine("WHILE(@Counter < @Length) ")
        Command.AppendLine("BEGIN ")
        Command.AppendLine("   FETCH NEXT FROM Kursor INTO @ID ")
        Command.AppendLine("   SET @IDProdukty = (SELECT IDProdukty FROM @Zkopiruj WHERE ID = @ID) ")
        Command.AppendLine("   SET @IDVzorce = (SELECT IDVzorce FROM @Zkopiruj WHERE ID = @ID) ")
        Command.AppendLine("   SET @PlatiOd = (SELECT PlatiOd FROM @Zkopiruj WHERE ID = @ID)")
        Command.AppendLine("   INSERT INTO VzorceCen(IDProdukty, IDCeniky, IDVzorce, PlatiOd, Zmenil, Zmeneno) ")
        Command.AppendLine("   OUTPUT inserted.ID INTO @Zmeny ")
        Command.AppendLine("   VALUES(@IDProdukty, @IDKam, @IDVzorce, @PlatiOd, @Uzivatel, GETDATE()) ")
        Command.AppendLine("   SET @Counter += 1 ")
        Command.AppendLine("END")
        Command.AppendLine("CLOSE Kursor")
        Command.AppendLine("COMMIT TRAN")
        Command.AppendLine(colVzorceCen.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")

        Dim Data As DataTable = RemoteDB.SQL(Command.ToString)

        colVzorceCen.UpdateSharedTable(Data)
    End Sub

#End Region

#Region "Dávky stravného"

    ''' <summary>
    ''' Returns every non-cancelled formula whose JeZobrazen flag is 1, ordered by name; the
    ''' reserved menu formula has JeZobrazen 0 and is therefore excluded.
    ''' </summary>
    Friend Shared Function DejVzorceZobrazen() As DataTable

        Dim Command As New System.Text.StringBuilder

        Command.AppendLine("SELECT * FROM Vzorce WHERE Zruseno IS NULL AND JeZobrazen = 1 ORDER BY Nazev")

        Return RemoteDB.SQL(Command.ToString)

    End Function

    ''' <summary>
    ''' For each price list and product pair, returns the formula in force on Datum: the active row
    ''' with the latest PlatiOd not after Datum. For example, with active rows valid from day 1 and
    ''' day 10, Datum on day 5 picks the day 1 row and Datum on day 12 picks the day 10 row. Two
    ''' active rows sharing that latest PlatiOd are both returned.
    ''' </summary>
    Public Shared Function DejDejAktualniTabulkuVzorcuKCenikum(ByVal Datum As Date) As DataTable
        Dim Command As New System.Text.StringBuilder

        Command.AppendLine("DECLARE @Datum DATE = " & clsSQLDatabase.NotNull(Datum))
        Command.AppendLine("")
        Command.AppendLine("SELECT VC.IDCeniky, VC.IDProdukty, VC.IDVzorce")
        Command.AppendLine("FROM VzorceCen AS VC")
        Command.AppendLine("INNER JOIN (SELECT IDProdukty, IDCeniky,  MAX(PlatiOd) AS PlatiOd FROM VzorceCen")
        Command.AppendLine("           WHERE Zruseno IS NULL AND PlatiOd <= @Datum")
        Command.AppendLine("           GROUP BY IDCeniky, IDProdukty) AS VC2 ON VC2.IDProdukty = VC.IDProdukty AND VC2.IDCeniky = VC.IDCeniky AND VC2.PlatiOd = VC.PlatiOd")
        ' The subquery considered only active rows, but the join could also match a cancelled row
        ' with the same PlatiOd; this filter removes such matches.
        Command.AppendLine("WHERE VC.Zruseno IS NULL")

        Return RemoteDB.SQL(Command.ToString)

    End Function

#End Region

#Region "Menu"

    ''' <summary>
    ''' Looks for the reserved formula row with ID -1 and returns its ID when exactly one row comes
    ''' back, otherwise Nothing.
    ''' </summary>
    Public Shared Function DejDefaultVzorecMenu() As Integer?
        Dim Table As DataTable = RemoteDB.SQL("SELECT ID FROM Vzorce WHERE ID=-1")

        If Table.Rows.Count = 1 Then
            Return Table.Rows(0)("ID")
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Inserts the reserved -1 menu formula without checking whether it already exists;
    ''' DejDefaultVzorecMenu is the way to find out whether the row is present.
    ''' </summary>
    Public Shared Sub VytvorDefaultVzorecMenu()
        Dim Command As New System.Text.StringBuilder
        Command.AppendLine("")
        ' The explicit ID -1 can be inserted only with IDENTITY_INSERT on. SQL Server allows that
        ' setting on just one table per session, so it is switched off again right after the
        ' insert.
        Command.AppendLine("SET IDENTITY_INSERT Vzorce ON")
        Command.AppendLine("")
        Command.AppendLine("INSERT INTO Vzorce(ID, Zkratka,Nazev, VzorecHotove, VzorecFaktura, ZaokrouhleniHotove, ZaokrouhleniFaktura,")
        Command.AppendLine("Poznamka, JeZobrazen, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
        Command.AppendLine("VALUES(-1, 'MNV', 'Menu vychozi vzorec', 0, 0, 1.00, 1.00, 'Tento vzorec je určen pro menu, ktoré nerozlišují ceníky. Nastavuje se v případě součtu prodejních cen',")
        ' JeZobrazen 0 keeps this formula out of DejVzorceZobrazen. The user columns carry -1 in
        ' place of a logged user.
        Command.AppendLine("		0, -1, GETDATE(), -1, GETDATE() )")
        Command.AppendLine("")
        Command.AppendLine("SET IDENTITY_INSERT Vzorce OFF")
        ' Returns ID and Zmeneno for every formula, not only the new one, so UpdateSharedTable
        ' receives the whole table.
        Command.AppendLine("SELECT ID, Zmeneno FROM Vzorce")

        Dim Data As DataTable = RemoteDB.SQL(Command.ToString)

        colVzorce.UpdateSharedTable(Data)
    End Sub

    ''' <summary>
    ''' Reads the local menu-formula table and returns the first matching row's ID. When no row
    ''' matches, the function reaches its end and returns Nothing.
    ''' </summary>
    Public Shared Function DejVzorecMenu(ByVal IDProdukt As Integer) As Integer?
        Dim Table As DataTable = LocalDB.SQL("SELECT ID FROM LOCVzorceMenu WHERE IDLOCProdukty = " & clsSQLDatabase.NotNull(IDProdukt))

        If Table.Rows.Count > 0 Then
            Return CInt(Table.Rows(0)(0))
        End If
    End Function

#End Region

#Region "Zamestnanci na provozovnách"

    ''' <summary>
    ''' Cancels one employee-to-operation assignment by its own ID and returns the updated row so
    ''' the shared collection marks it cancelled.
    ''' </summary>
    Friend Shared Sub OdeberZamestnanceZProvozu(ByVal VybranyZamestnanec As clsZamestnanecNaProvozu)

        Dim Command As New System.Text.StringBuilder
        Command.AppendLine("DECLARE @Zmeny TABLE (ID INT) ")
        Command.AppendLine("DECLARE @ID AS INT =" & clsSQLDatabase.NotNull(VybranyZamestnanec.ID))
        Command.AppendLine("DECLARE @Uzivatel AS INT =" & clsSQLDatabase.NotNull(Logged))
        Command.AppendLine("UPDATE ZamestnanciNaProvozech ")
        Command.AppendLine("SET IDUzivateleZrusil = @Uzivatel, Zruseno = GETDATE(), Zmenil = @Uzivatel, Zmeneno = GETDATE() ")
        Command.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        Command.AppendLine("WHERE ID = @ID")
        Command.AppendLine(colZamestnanciNaProvozech.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")

        Dim Data As DataTable = RemoteDB.SQL(Command.ToString)

        colZamestnanciNaProvozech.UpdateSharedTable(Data)

    End Sub

    Friend Shared Sub PridejZamestnanceNaProvoz(ByVal Zamestnanec As sys.clsKlient, ByVal Provoz As sys.clsProvoz)
        Dim Command As New System.Text.StringBuilder
        Command.AppendLine("DECLARE @Zmeny TABLE (ID INT) ")
        Command.AppendLine("DECLARE @IDKlienti AS INT =" & clsSQLDatabase.NotNull(Zamestnanec.ID))
        Command.AppendLine("DECLARE @IDProvozy AS INT =" & clsSQLDatabase.NotNull(Provoz.ID))
        Command.AppendLine("DECLARE @Uzivatel AS INT =" & clsSQLDatabase.NotNull(Logged))
        Command.AppendLine("INSERT INTO ZamestnanciNaProvozech(IDKlienti, IDProvozy, IDUzivateleZadal, Zadano, Zmenil, Zmeneno) ")
        Command.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        Command.AppendLine("VALUES(@IDKlienti, @IDProvozy, @Uzivatel, GETDATE(), @Uzivatel, GETDATE()) ")
        Command.AppendLine(colZamestnanciNaProvozech.LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM @Zmeny)")

        Dim Data As DataTable = RemoteDB.SQL(Command.ToString)

        colZamestnanciNaProvozech.UpdateSharedTable(Data)
    End Sub

#End Region

#Region "Záložky typu služba"

    'Načte produkty, která jsou přiřazené k záložce
    Friend Shared Function DejProduktyZalozkyTS(ByVal Provoz As sys.clsProvoz, ByVal ZalozkaTS As clsTypZalozkyTS)
        ' DISTINCT collapses several active assignment rows of one product in the same tab and
        ' operation into one product row.
        Dim Command As New System.Text.StringBuilder
        Command.AppendLine("DECLARE @Provoz AS SMALLINT=" & clsSQLDatabase.NotNull(Provoz.ID))
        Command.AppendLine("DECLARE @TypZalozky AS SMALLINT=" & clsSQLDatabase.NotNull(ZalozkaTS.ID))
        Command.AppendLine("")
        Command.AppendLine("SELECT DISTINCT Z.IDProdukty AS ID, P.Zmeneno, P.Zkratka, P.Nazev")
        Command.AppendLine("FROM ZalozkyTSProduktu Z")
        Command.AppendLine("INNER JOIN Produkty P ON P.ID=Z.IDProdukty")
        Command.AppendLine("WHERE Z.Zruseno IS NULL AND Z.IDTypyZalozekTS=@TypZalozky AND ")
        Command.AppendLine("P.Zruseno IS NULL AND Z.IDProvozy=@Provoz")
        Command.AppendLine("ORDER BY P.Nazev, P.Zkratka")


        Dim Tab As DataTable = RemoteDB.SQL(Command.ToString)
        ' The primary key on the product ID lets callers look rows up by product with Rows.Find.
        Tab.PrimaryKey = New DataColumn() {Tab.Columns("ID")}
        Return Tab
    End Function

    Friend Shared Sub HromadneVlozeniProduktuDoZalozkyTS(ByVal TabulkaProduktID As String, ByVal Provoz As sys.clsProvoz, ByVal ZalozkaTS As clsTypZalozkyTS)
        Dim Command As New System.Text.StringBuilder
        Command.AppendLine("BEGIN TRAN")
        Command.AppendLine("DECLARE @PocetVyskytu as TINYINT")
        Command.AppendLine("DECLARE @Provoz as SMALLINT = " & clsSQLDatabase.NotNull(Provoz.ID))
        Command.AppendLine("DECLARE @ZalozkaTS AS SMALLINT = " & clsSQLDatabase.NotNull(ZalozkaTS.ID))
        Command.AppendLine("DECLARE @Logged as SMALLINT=" & clsSQLDatabase.NotNull(DBBase.Logged))
        Command.AppendLine("DECLARE @ZmenyZalozkyTSProduktu AS TABLE (ID INT)")
        Command.AppendLine("")
        Command.AppendLine(TabulkaProduktID)
        Command.AppendLine("DECLARE ProduktyKursor CURSOR FOR")
        Command.AppendLine("SELECT ID FROM @ProduktyID ")
        Command.AppendLine("")
        Command.AppendLine("--Proměnná pro výstup z kursoru")
        Command.AppendLine("DECLARE @KursProduktID as INT")
        Command.AppendLine("")
        Command.AppendLine("	OPEN ProduktyKursor")
        Command.AppendLine("	FETCH NEXT FROM ProduktyKursor INTO @KursProduktID")
        ' The standard @@FETCH_STATUS loop stops once no row is fetched; an empty @ProduktyID
        ' performs no changes, and the final SELECT returns no rows.
        Command.AppendLine("	WHILE @@FETCH_STATUS = 0")
        Command.AppendLine("	BEGIN")
        Command.AppendLine("		SELECT @PocetVyskytu=COUNT(*)")
        Command.AppendLine("		FROM ZalozkyTSProduktu")
        Command.AppendLine("		WHERE IDProdukty=@KursProduktID AND IDProvozy=@Provoz")
        Command.AppendLine("		")
        ' The count ignores Zruseno, so cancelled rows count as existing and are reused instead of
        ' duplicated.
        Command.AppendLine("		IF @PocetVyskytu = 0")
        Command.AppendLine("		BEGIN")
        Command.AppendLine("			INSERT INTO ZalozkyTSProduktu (IDProdukty, IDProvozy, IDTypyZalozekTS, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
        Command.AppendLine("			OUTPUT inserted.ID INTO @ZmenyZalozkyTSProduktu")
        Command.AppendLine("			VALUES (@KursProduktID, @Provoz, @ZalozkaTS, @Logged, GETDATE(), @Logged, GETDATE())")
        Command.AppendLine("		END")
        Command.AppendLine("       ELSE")
        Command.AppendLine("       BEGIN")
        Command.AppendLine("          UPDATE ZalozkyTSProduktu")
        ' Clearing Zruseno and IDUzivateleZrusil undoes any earlier cancellation of the reused
        ' row.
        Command.AppendLine("          SET IDTypyZalozekTS=@ZalozkaTS, Zruseno = NULL, IDUzivateleZrusil=NULL, Zmenil=@Logged, Zmeneno=GETDATE()")
        Command.AppendLine("          OUTPUT inserted.ID INTO @ZmenyZalozkyTSProduktu")
        Command.AppendLine("          WHERE IDProdukty=@KursProduktID AND IDProvozy=@Provoz")
        Command.AppendLine("       END")
        Command.AppendLine("		FETCH NEXT FROM ProduktyKursor INTO @KursProduktID")
        Command.AppendLine("	END")
        Command.AppendLine("	CLOSE ProduktyKursor")
        Command.AppendLine("")
        ' The cursor is deallocated after closing, so its name can be declared again later in the
        ' same session.
        Command.AppendLine("DEALLOCATE ProduktyKursor")
        Command.AppendLine("COMMIT TRAN")
        Command.AppendLine(colZalozkyTSProduktu.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @ZmenyZalozkyTSProduktu)")

        Dim Data As DataTable = RemoteDB.SQL(Command.ToString)

        colZalozkyTSProduktu.UpdateSharedTable(Data)
    End Sub

    Friend Shared Sub HromadneZruseniProduktuZeZalozekTS(ByVal TabulkaProduktID As String, ByVal Provoz As sys.clsProvoz)
        Dim Command As New System.Text.StringBuilder
        Command.AppendLine("BEGIN TRAN")
        Command.AppendLine("DECLARE @Provoz as SMALLINT = " & clsSQLDatabase.NotNull(Provoz.ID))
        Command.AppendLine("DECLARE @Logged as SMALLINT=" & clsSQLDatabase.NotNull(DBBase.Logged))
        Command.AppendLine("DECLARE @ZmenyZalozkyTSProduktu AS TABLE (ID INT)")
        Command.AppendLine("")
        Command.AppendLine(TabulkaProduktID)
        Command.AppendLine("DECLARE ProduktyKurzor CURSOR FOR")
        Command.AppendLine("SELECT ID FROM @ProduktyID ")
        Command.AppendLine("")
        Command.AppendLine("--Proměnná pro výstup z kursoru")
        Command.AppendLine("DECLARE @KurzProduktID AS INT")
        Command.AppendLine("")
        Command.AppendLine("	OPEN ProduktyKurzor")
        Command.AppendLine("	FETCH NEXT FROM ProduktyKurzor INTO @KurzProduktID")
        Command.AppendLine("	WHILE @@FETCH_STATUS = 0")
        Command.AppendLine("	BEGIN")
        Command.AppendLine("       UPDATE ZalozkyTSProduktu")
        Command.AppendLine("       SET Zruseno=GETDATE(), IDUzivateleZrusil=@Logged, Zmenil=@Logged, Zmeneno=GETDATE()")
        Command.AppendLine("       OUTPUT inserted.ID INTO @ZmenyZalozkyTSProduktu")
        Command.AppendLine("       WHERE IDProdukty=@KurzProduktID AND IDProvozy=@Provoz")
        Command.AppendLine("		FETCH NEXT FROM ProduktyKurzor INTO @KurzProduktID")
        Command.AppendLine("	END")
        Command.AppendLine("	CLOSE ProduktyKurzor")
        Command.AppendLine("")
        Command.AppendLine("DEALLOCATE ProduktyKurzor")
        Command.AppendLine("COMMIT TRAN")
        Command.AppendLine(colZalozkyTSProduktu.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @ZmenyZalozkyTSProduktu)")

        Dim Data As DataTable = RemoteDB.SQL(Command.ToString)

        colZalozkyTSProduktu.UpdateSharedTable(Data)
    End Sub

    ''' <summary>
    ''' Returns True when at least one active product assignment uses the tab type, across all
    ''' operations, and False otherwise.
    ''' </summary>
    Friend Shared Function ObsahujeProdukty(ByVal TypZalozkyTS As clsTypZalozkyTS)
        Dim Command As New System.Text.StringBuilder
        Command.AppendLine("DECLARE @TypZalozkyTS AS INT = " & clsSQLDatabase.NotNull(TypZalozkyTS.ID))
        Command.AppendLine("")
        Command.AppendLine("SELECT Z.ID AS ID")
        Command.AppendLine("FROM ZalozkyTSProduktu Z")
        Command.AppendLine("WHERE Z.Zruseno IS NULL AND Z.IDTypyZalozekTS=@TypZalozkyTS")

        Dim Tab As DataTable = RemoteDB.SQL(Command.ToString, New clsSQLDatabase.QueryParams)

        If Tab.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the ID and Zmeneno of active tab assignments for one operation, ordered by tab
    ''' order. The RIGHT JOIN keeps assignments whose tab type has no matching row; their NULL
    ''' Poradi sorts before all other values in ascending order.
    ''' </summary>
    Friend Shared Function DejZalozkyTSSProduktyProProvoz(ByVal Provoz As sys.clsProvoz) As DataTable
        Dim Command As New System.Text.StringBuilder
        Command.AppendLine("DECLARE @Provoz AS SMALLINT=" & clsSQLDatabase.NotNull(Provoz.ID))
        Command.AppendLine("")
        Command.AppendLine("SELECT Z.ID, Z.Zmeneno FROM TypyZalozekTS T")
        Command.AppendLine("RIGHT JOIN ZalozkyTSProduktu Z ON Z.IDTypyZalozekTS = T.ID")
        Command.AppendLine("WHERE Z.IDProvozy = @Provoz AND Z.Zruseno IS NULL")
        Command.AppendLine("ORDER BY T.Poradi")

        Dim Data As DataTable = RemoteDB.SQL(Command.ToString)
        ' The primary key on ID allows lookups by assignment ID in the returned table.
        Data.PrimaryKey = New DataColumn() {Data.Columns("ID")}

        Return Data
    End Function

    ''' <summary>
    ''' Replaces the target product's active tab assignments, in every operation, with copies of the
    ''' source product's active ones. The rows are cancelled first and then inserted, inside one
    ''' transaction. Nothing is read back, so no shared collection is refreshed here. When Source
    ''' and Target are the same product, its rows are cancelled before the copy reads them, so
    ''' nothing is reinserted.
    ''' </summary>
    Friend Shared Sub ZkopirujZalozkyTSProduktu(ByVal Source As clsProdukt, ByVal Target As clsProdukt)
        Dim Command As New System.Text.StringBuilder
        Command.AppendLine("BEGIN TRAN")
        Command.AppendLine("DECLARE @Logged as SMALLINT=" & clsSQLDatabase.NotNull(DBBase.Logged))
        Command.AppendLine("DECLARE @SourceProdukt as INT=" & clsSQLDatabase.NotNull(Source.ID))
        Command.AppendLine("DECLARE @TargetProdukt as INT=" & clsSQLDatabase.NotNull(Target.ID))
        Command.AppendLine("")
        Command.AppendLine("UPDATE ZalozkyTSProduktu")
        Command.AppendLine("SET Zruseno = GETDATE(), IDUzivateleZrusil = @Logged, Zmeneno=GETDATE(), Zmenil=@Logged")
        Command.AppendLine("WHERE Zruseno IS NULL AND IDProdukty=@TargetProdukt")
        Command.AppendLine("")
        Command.AppendLine("INSERT INTO ZalozkyTSProduktu(IDProdukty, IDProvozy, IDTypyZalozekTS, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
        Command.AppendLine("SELECT @TargetProdukt, IDProvozy, IDTypyZalozekTS, @Logged, GETDATE(), @Logged, GETDATE()")
        Command.AppendLine("FROM ZalozkyTSProduktu")
        Command.AppendLine("WHERE Zruseno IS NULL AND IDProdukty = @SourceProdukt")
        Command.AppendLine("")
        Command.AppendLine("COMMIT TRAN")

        RemoteDB.SQL(Command.ToString, New clsSQLDatabase.QueryParams)
    End Sub

    ''' <summary>
    ''' Returns the ID of every local tab-assignment row, cancelled or not, keyed by ID for lookups.
    ''' </summary>
    Friend Shared Function DejVsechnyZalozkyTSProduktu() As DataTable
        Dim Command As New System.Text.StringBuilder
        Command.AppendLine("SELECT ID")
        Command.AppendLine("FROM LOCZalozkyTSProduktu ")

        Dim Data As DataTable = LocalDB.SQL(Command.ToString)
        Data.PrimaryKey = New DataColumn() {Data.Columns("ID")}

        Return Data
    End Function

    ''' <summary>
    ''' For one serving date and serving time, returns the local tab assignments of products on that
    ''' menu with their tab order, sorted by tab order and then by product name. Grouping by S.ID
    ''' and Z.Poradi yields one row per assignment, so the MIN calls just pick that row's own
    ''' values. The RIGHT JOIN keeps assignments without a matching tab type, with Poradi NULL.
    ''' </summary>
    Friend Shared Function DejZalozkyTSProduktuJidelnickuLOC(ByVal Datum As Date, ByVal DobaVydeje As clsLOCDobaVydeje, ByVal JeZobrazovano As Boolean) As DataTable

        Dim Command As New System.Text.StringBuilder
        Command.AppendLine("DECLARE @Datum DATE = " & clsSQLDatabase.NotNull(Datum))
        Command.AppendLine("DECLARE @DobaVydeje INT = " & clsSQLDatabase.NotNull(DobaVydeje.ID))
        Command.AppendLine("")
        Command.AppendLine("SELECT P.ID, P.Poradi FROM")
        Command.AppendLine("(SELECT MIN(S.ID) AS ID, MIN(Z.Poradi) AS Poradi")
        Command.AppendLine("FROM LOCTypyZalozekTS AS Z")
        Command.AppendLine("RIGHT JOIN")
        Command.AppendLine("(SELECT  ZP.ID, ZP.IDLOCTypyZalozekTS")
        Command.AppendLine("FROM LOCZalozkyTSProduktu AS ZP")
        Command.AppendLine("JOIN")
        Command.AppendLine("(SELECT IDLOCProdukty FROM LOCJidelnicky")
        Command.AppendLine("WHERE")
        ' With JeZobrazovano False no visibility filter is added and all menu products of that
        ' date and serving time count. The added text ends in AND, so the next line completes the
        ' WHERE clause either way.
        If JeZobrazovano Then Command.AppendLine("JeZobrazovano = 1 AND")
        Command.AppendLine("IDLOCDobyVydeje = @DObaVydeje AND DatumVydeje = @Datum) AS J")
        Command.AppendLine("ON J.IDLOCProdukty = ZP.IDLOCProdukty) AS S")
        Command.AppendLine("ON Z.ID = S.IDLOCTypyZalozekTS")
        Command.AppendLine("GROUP BY S.ID, Z.Poradi")
        Command.AppendLine(") as P")
        ' The joins back to the assignment and product tables exist only to get the product name
        ' used in the ORDER BY.
        Command.AppendLine("LEFT JOIN LOCZalozkyTSProduktu LZTS ON LZTS.ID = P.ID")
        Command.AppendLine("LEFT JOIN LOCProdukty LP ON LP.ID = LZTS.IDLOCProdukty")
        Command.AppendLine("ORDER BY P.Poradi, LP.Nazev")

        Dim Data As DataTable = LocalDB.SQL(Command.ToString)
        Data.PrimaryKey = New DataColumn() {Data.Columns("ID")}

        Return Data
    End Function

#End Region

End Class
