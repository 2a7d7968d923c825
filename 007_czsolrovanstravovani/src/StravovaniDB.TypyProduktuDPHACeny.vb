' Builds T-SQL batches as text and runs them through LocalDB or RemoteDB to read menu products,
' record and list client passages, and keep dated histories of VAT assignments for product types,
' stock prices and computed prices. Rows in these histories are not deleted here: a row is retired
' by stamping Zruseno, IDUzivateleZrusil, Zmenil and Zmeneno, and replacement rows are inserted
' beside it, so an active row is one with Zruseno IS NULL. The single-row removals and the copy
' routines gather each touched ID in a table variable @Zmeny. They then reload those rows with the
' matching collection's load command and hand them to that collection's UpdateSharedTable. Values
' are spliced into the text through clsSQLDatabase.NotNull, and DBBase.Logged supplies the user
' recorded on each change.
Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Public Class StravovaniDB
    Inherits cz.solrovan.sys.DBBase

    ''' <summary>
    ''' Reads the local database for the distinct product IDs on the menu for one date and one
    ''' serving time. With JeZobrazovano True only rows flagged JeZobrazovano=1 count; with False no
    ''' flag filter is added, so shown and hidden entries are both returned.
    ''' </summary>
    Friend Shared Function DejProduktyVJidelnickuLOC(Datum As Date, DobaVydeje As clsLOCDobaVydeje, JeZobrazovano As Boolean) As DataTable
        Dim aSQL As New StringBuilder
        aSQL.AppendLine("DECLARE @Datum AS DATE = " & clsSQLDatabase.NotNull(Datum))
        aSQL.AppendLine("DECLARE @DobaVydeje AS SMALLINT = " & clsSQLDatabase.NotNull(DobaVydeje.ID))
        aSQL.AppendLine("SELECT DISTINCT IDLOCProdukty AS ID")
        aSQL.AppendLine("FROM LOCJidelnicky")
        aSQL.AppendLine("WHERE DatumVydeje=@Datum AND IDLOCDobyVydeje=@DobaVydeje")
        If JeZobrazovano Then aSQL.AppendLine("AND JeZobrazovano=1")
        Return LocalDB.SQL(aSQL.ToString)
    End Function

    ''' <summary>
    ''' Same source as DejProduktyVJidelnickuLOC, but with no serving-time or display filter.
    ''' </summary>
    Friend Shared Function DejProduktyVJidelnickuLOCNaCelyDen(Datum As Date) As DataTable
        Dim aTable As DataTable

        Dim aSQL As New StringBuilder
        aSQL.AppendLine("SELECT DISTINCT IDLOCProdukty as ID")
        aSQL.AppendLine("FROM LOCJidelnicky")
        aSQL.AppendLine("WHERE DatumVydeje=" & clsSQLDatabase.NotNull(Datum))
        aTable = LocalDB.SQL(aSQL.ToString)
        ' The key lets callers use Rows.Find by ID. DISTINCT returns each product once for the
        ' date, even when it is served at several times.
        aTable.PrimaryKey = {aTable.Columns("ID")}
        Return aTable
    End Function

    ''' <summary>
    ''' Looks up a product by its barcode, limited to products that appear in the local menu for the
    ''' date at any serving time. The EXISTS test keeps a product listed several times that day from
    ''' coming back more than once.
    ''' </summary>
    Friend Shared Function DejProduktDleCarovehoKoduZJidelnickuLOC(Datum As Date, Kod As String) As Integer?
        Dim aTable As DataTable

        Dim aSQL As New StringBuilder
        aSQL.AppendLine("SELECT P.* ")
        aSQL.AppendLine("FROM LOCProdukty P ")
        aSQL.AppendLine("WHERE EXISTS (SELECT 1 FROM LOCJidelnicky J WHERE J.IDLOCProdukty = P.ID AND J.DatumVydeje = " & clsSQLDatabase.NotNull(Datum) & ") AND P.CarovyKod=" & clsSQLDatabase.NotNull(Kod))
        aTable = LocalDB.SQL(aSQL.ToString)
        ' An ID is returned only when the query yields exactly one row. Zero or several rows give
        ' Nothing.
        If aTable.Rows.Count = 1 Then
            ' The ID comes out of the DataRow as Object and is converted to the nullable Integer
            ' on return.
            Return aTable.Rows(0)("ID")
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reads a client's passages from the remote Pruchody table, newest first. The upper bound is
    ''' midnight at the start of the day after DatumDo, so passages at any time on DatumDo are
    ''' included, while a DatumOd with no time part starts the range at that day's midnight.
    ''' </summary>
    Friend Shared Function DejPruchodyKlienta(KlientID As Integer, DatumOd As Date, DatumDo As Date, Optional JenomMnouZadane As Boolean = False) As DataTable
        Dim aSQL As New StringBuilder
        aSQL.AppendLine("")
        aSQL.AppendLine(" DECLARE @IDKlient AS INT  = " & clsSQLDatabase.NotNull(KlientID))
        aSQL.AppendLine("DECLARE @DatumOD AS DATE =" & clsSQLDatabase.NotNull(DatumOd))
        aSQL.AppendLine("DECLARE @DatumDO AS DATE = " & clsSQLDatabase.NotNull(DatumDo))
        ' @Uzivatel is declared only when JenomMnouZadane is set, and it is used only by the
        ' filter added under the same condition, so these two lines must stay paired.
        If JenomMnouZadane Then aSQL.AppendLine("DECLARE @Uzivatel as INT =" & clsSQLDatabase.NotNull(DBBase.Logged))
        aSQL.AppendLine("")

        aSQL.AppendLine("")
        aSQL.AppendLine("SELECT DISTINCT P.*")
        ' NOLOCK lets the read go ahead without waiting on locks held by other writers, at the
        ' cost of possibly seeing uncommitted rows.
        aSQL.AppendLine("FROM Pruchody P WITH  (NOLOCK)")
        aSQL.AppendLine("WHERE P.IDKlienti = @IDKlient AND P.DatumPruchodu BETWEEN @DatumOD AND DATEADD(d, 1, @DatumDO)")
        If JenomMnouZadane Then aSQL.AppendLine("AND P.Zmenil = @Uzivatel")
        aSQL.AppendLine("ORDER BY P.DatumPruchodu DESC")
        Return RemoteDB.SQL(aSQL.ToString)
    End Function
    ''' <summary>
    ''' Records one passage in the local LOCPruchody table with JePreneseno set to 0, then reads the
    ''' new row back in the same batch. The key is a GUID made by newid() on the server, so the
    ''' caller gets the stored row rather than building one itself.
    ''' </summary>
    Public Shared Function UlozPruchod(Pruchod As clsLOCPruchod) As clsLOCPruchod
        Dim aTable As DataTable

        Dim aSQL As New StringBuilder
        aSQL.AppendLine("DECLARE @ID as uniqueidentifier")
        aSQL.AppendLine("SELECT @ID=newid()")
        aSQL.AppendLine("")
        aSQL.AppendLine("DECLARE @IDLOCKlienti as INT = " & clsSQLDatabase.NotNull(Pruchod.LOCKlient.ID))
        aSQL.AppendLine("DECLARE @DatumPruchodu as DATETIME = " & clsSQLDatabase.NotNull(Pruchod.DatumPruchodu))
        aSQL.AppendLine("")
        aSQL.AppendLine("INSERT INTO LOCPruchody (ID, IDLOCKlienti, DatumPruchodu, JePreneseno)")
        aSQL.AppendLine("SELECT @ID, @IDLOCKlienti, @DatumPruchodu, 0")
        aSQL.AppendLine("")
        aSQL.AppendLine("SELECT * FROM LOCPruchody WHERE ID= @ID")

        aTable = LocalDB.SQL(aSQL.ToString)

        ' The first column of the read-back row is given to colLOCPruchody.GetItem; an empty
        ' result yields Nothing.
        If aTable.Rows.Count > 0 Then Return colLOCPruchody.GetItem(aTable.Rows(0)(0))
        Return Nothing

    End Function

    Friend Shared Sub HromadneUlozeniZmenDPHProduktu(NaplneniTabulkyZmeny As String, Datum As Date)
        Dim aSQL As New StringBuilder
        aSQL.AppendLine("BEGIN TRAN")
        aSQL.AppendLine(NaplneniTabulkyZmeny)
        aSQL.AppendLine("DECLARE @Datum AS DATE=" & clsSQLDatabase.NotNull(Datum))
        aSQL.AppendLine("DECLARE @Logged AS INT =" & clsSQLDatabase.NotNull(DBBase.Logged))
        aSQL.AppendLine("DECLARE @Length AS INT ")
        aSQL.AppendLine("DECLARE @IDTypyProduktu AS INT")
        aSQL.AppendLine("DECLARE @IDTypyObjednavekStravovani AS INT")
        aSQL.AppendLine("DECLARE @IDkSazbyDPH AS CHAR(1)")
        aSQL.AppendLine("DECLARE @Counter AS INT = 0 ")
        ' The row count is taken once, so the loop runs exactly as many times as @Zmeny held rows
        ' at the start and consumes one row per pass.
        aSQL.AppendLine("SET @Length = (SELECT COUNT(*) FROM @Zmeny) ")
        aSQL.AppendLine("WHILE(@Counter < @Length) ")
        aSQL.AppendLine("BEGIN ")
        ' Each pass takes the lowest row under the same three-column ordering, so the three
        ' SELECTs agree on one row.
        aSQL.AppendLine("   SET @IDTypyProduktu = (SELECT TOP(1) IDTypyProduktu FROM @Zmeny ORDER BY IDTypyProduktu, IDTypyObjednavekStravovani, IDkSazbyDPH)")
        aSQL.AppendLine("   SET @IDTypyObjednavekStravovani = (SELECT TOP(1) IDTypyObjednavekStravovani FROM @Zmeny ORDER BY IDTypyProduktu, IDTypyObjednavekStravovani, IDkSazbyDPH)")
        aSQL.AppendLine("   SET @IDkSazbyDPH = (SELECT TOP(1) IDkSazbyDPH FROM @Zmeny ORDER BY IDTypyProduktu, IDTypyObjednavekStravovani, IDkSazbyDPH)")
        ' Retires any active row for the pair that starts on @Datum, whatever its rate, so at most
        ' one active rate per pair and date remains after the insert. For example, if @Zmeny lists
        ' the same pair twice, the second pass retires the row inserted by the first and inserts
        ' again, which leaves one active row.
        aSQL.AppendLine("   UPDATE TypyProduktuDPH ")
        aSQL.AppendLine("   SET IDUzivateleZrusil = @Logged, Zruseno = GETDATE(), Zmenil = @Logged, Zmeneno = GETDATE() ")
        aSQL.AppendLine("   WHERE Zacatek = @Datum AND IDTypyProduktu = @IDTypyProduktu AND IDTypyObjednavekStravovani = @IDTypyObjednavekStravovani AND Zruseno IS NULL ")
        aSQL.AppendLine("   INSERT INTO TypyProduktuDPH(IDTypyProduktu, IDTypyObjednavekStravovani, IDkSazbyDPH, Zacatek, IDUzivateleZadal, Zadano, Zmenil, Zmeneno) ")
        aSQL.AppendLine("   VALUES(@IDTypyProduktu, @IDTypyObjednavekStravovani, @IDkSazbyDPH, @Datum, @Logged, GETDATE(), @Logged, GETDATE()) ")
        ' TOP(1) removes only one of any identical rows, so each duplicate is handled in its own
        ' pass.
        aSQL.AppendLine("   DELETE TOP(1) FROM @Zmeny WHERE IDTypyProduktu = @IDTypyProduktu AND IDTypyObjednavekStravovani = @IDTypyObjednavekStravovani AND IDkSazbyDPH = @IDkSazbyDPH")
        aSQL.AppendLine("   SET @Counter += 1 ")
        aSQL.AppendLine("END ")
        aSQL.AppendLine("COMMIT TRAN")
        RemoteDB.SQL(aSQL.ToString, New clsSQLDatabase.QueryParams)
    End Sub
    ''' <summary>
    ''' Retires the one active VAT assignment that matches the given object's product type, order
    ''' type, rate and start date, then reads the changed rows back to refresh the shared
    ''' collection.
    ''' </summary>
    Friend Shared Sub OdstranZHistorie(TypProduktuDPH As clsTypProduktuDPH)

        Dim aSQL As New StringBuilder

        Dim aTable As DataTable

        aSQL.AppendLine("DECLARE @Zmeny TABLE (ID INT) ")

        aSQL.AppendLine("UPDATE TypyProduktuDPH ")
        aSQL.AppendLine("SET IDUzivateleZrusil =" & clsSQLDatabase.NotNull(DBBase.Logged) & ", Zruseno = GETDATE(), Zmenil =" & clsSQLDatabase.NotNull(DBBase.Logged) & ", Zmeneno = GETDATE() ")
        ' OUTPUT inserted.ID records the IDs of the rows actually changed, so the reload below
        ' touches only those. If nothing matched, @Zmeny stays empty and the reload returns no
        ' rows.
        aSQL.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        aSQL.AppendLine("WHERE IDTypyProduktu =" & clsSQLDatabase.NotNull(TypProduktuDPH.TypProduktu.ID))
        aSQL.AppendLine("   AND IDTypyObjednavekStravovani =" & clsSQLDatabase.NotNull(TypProduktuDPH.TypObjednavekStravovani.ID))
        aSQL.AppendLine("   AND IDkSazbyDPH =" & clsSQLDatabase.NotNull(TypProduktuDPH.IDkSazbyDPH))
        aSQL.AppendLine("   AND Zacatek =" & clsSQLDatabase.NotNull(TypProduktuDPH.Zacatek))
        aSQL.AppendLine("   AND Zruseno IS NULL")

        ' The filter is appended with AND to the collection's load command, so exactly the rows
        ' changed above come back, now carrying their Zruseno stamp.
        aSQL.AppendLine(colTypyProduktuDPH.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")

        aTable = RemoteDB.SQL(aSQL.ToString)

        colTypyProduktuDPH.UpdateSharedTable(aTable)

    End Sub

    ''' <summary>
    ''' Makes the VAT assignments of product type Kam a copy of those of Odkud. Kam's active rows
    ''' are retired, and each active Odkud row is reinserted under Kam with the same order type,
    ''' rate and start date.
    ''' </summary>
    Friend Shared Sub ZkopirovatZRadku2(Odkud As clsTypProduktu, Kam As clsTypProduktu)

        Dim aSQL As New StringBuilder

        Dim aTable As DataTable

        aSQL.AppendLine("BEGIN TRAN")
        aSQL.AppendLine("DECLARE @Zmeny TABLE (ID INT)")
        aSQL.AppendLine("DECLARE @IDOdkud AS INT =" & cz.solrovan.common.clsSQLDatabase.NotNull(Odkud.ID))
        aSQL.AppendLine("DECLARE @IDKam AS INT =" & cz.solrovan.common.clsSQLDatabase.NotNull(Kam.ID))
        aSQL.AppendLine("DECLARE @Uzivatel AS INT =" & cz.solrovan.common.clsSQLDatabase.NotNull(DBBase.Logged))
        aSQL.AppendLine("DECLARE @Zkopiruj TABLE (ID INT, IDTypyObjednavekStravovani INT, IDkSazbyDPH CHAR(1), Zacatek DATE)")
        ' The source rows are captured before the retirement step. When Odkud and Kam are the same
        ' product type, the captured rows therefore survive in @Zkopiruj and are reinserted as
        ' fresh active rows.
        aSQL.AppendLine("INSERT INTO @Zkopiruj ")
        aSQL.AppendLine("   SELECT ID, IDTypyObjednavekStravovani, IDkSazbyDPH, Zacatek ")
        aSQL.AppendLine("   FROM TypyProduktuDPH ")
        aSQL.AppendLine("   WHERE IDTypyProduktu = @IDOdkud ")
        aSQL.AppendLine("       AND Zruseno IS NULL ")
        aSQL.AppendLine("UPDATE TypyProduktuDPH ")
        aSQL.AppendLine("SET IDUzivateleZrusil = @Uzivatel, Zruseno = GETDATE(), Zmenil = @Uzivatel, Zmeneno = GETDATE() ")
        ' @Zmeny gathers both the retired IDs and the newly inserted IDs. For example, Kam with 2
        ' active rows and Odkud with 3 give 5 IDs, all reloaded after the commit.
        aSQL.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        aSQL.AppendLine("WHERE IDTypyProduktu = @IDKam ")
        aSQL.AppendLine("   AND Zruseno IS NULL")
        aSQL.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @Zkopiruj) ")
        aSQL.AppendLine("DECLARE @Counter AS INT = 0 ")
        aSQL.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Zkopiruj ")
        aSQL.AppendLine("DECLARE @IDTypyObjednavekStravovani AS INT ")
        aSQL.AppendLine("DECLARE @IDkSazbyDPH AS CHAR(1) ")
        aSQL.AppendLine("DECLARE @Zacatek AS DATE ")
        aSQL.AppendLine("DECLARE @ID AS INT")
        aSQL.AppendLine("OPEN Kursor ")
        ' The cursor walks @Zkopiruj, and the counter stops after as many fetches as there are
        ' captured rows. Each captured ID is a TypyProduktuDPH key, so each lookup by @ID returns
        ' a single value.
        aSQL.AppendLine("WHILE(@Counter < @Length) ")
        aSQL.AppendLine("BEGIN ")
        aSQL.AppendLine("   FETCH NEXT FROM Kursor INTO @ID ")
        aSQL.AppendLine("   SET @IDTypyObjednavekStravovani = (SELECT IDTypyObjednavekStravovani FROM @Zkopiruj WHERE ID = @ID) ")
        aSQL.AppendLine("   SET @IDkSazbyDPH = (SELECT IDkSazbyDPH FROM @Zkopiruj WHERE ID = @ID) ")
        aSQL.AppendLine("   SET @Zacatek = (SELECT Zacatek FROM @Zkopiruj WHERE ID = @ID)")
        aSQL.AppendLine("   INSERT INTO TypyProduktuDPH(IDTypyProduktu, IDTypyObjednavekStravovani, IDkSazbyDPH, Zacatek, IDUzivateleZadal, Zadano, Zmenil, Zmeneno) ")
        aSQL.AppendLine("   OUTPUT inserted.ID INTO @Zmeny ")
        aSQL.AppendLine("   VALUES(@IDKam, @IDTypyObjednavekStravovani, @IDkSazbyDPH, @Zacatek, @Uzivatel, GETDATE(), @Uzivatel, GETDATE()) ")
        aSQL.AppendLine("   SET @Counter += 1 ")
        aSQL.AppendLine("END")
        aSQL.AppendLine("CLOSE Kursor")
        aSQL.AppendLine("COMMIT TRAN")

        ' The reload runs after COMMIT in the same batch, so the table variable @Zmeny is still in
        ' scope and the rows read are the committed ones.
        aSQL.AppendLine(colTypyProduktuDPH.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")

        aTable = RemoteDB.SQL(aSQL.ToString)

        colTypyProduktuDPH.UpdateSharedTable(aTable)

    End Sub

    ''' <summary>
    ''' Same copy as ZkopirovatZRadku2, but along the order type. Kam's active assignments are
    ''' retired, each active assignment of Odkud is reinserted under Kam with the same product type,
    ''' rate and start date, and all touched IDs are reloaded into colTypyProduktuDPH.
    ''' </summary>
    Friend Shared Sub ZkopirovatZeSloupce2(Odkud As clsTypObjednavekStravovani, Kam As clsTypObjednavekStravovani)

        Dim aSQL As New StringBuilder

        Dim aTable As DataTable

        aSQL.AppendLine("BEGIN TRAN")
        aSQL.AppendLine("DECLARE @Zmeny TABLE (ID INT)")
        aSQL.AppendLine("DECLARE @IDOdkud AS INT =" & cz.solrovan.common.clsSQLDatabase.NotNull(Odkud.ID))
        aSQL.AppendLine("DECLARE @IDKam AS INT =" & cz.solrovan.common.clsSQLDatabase.NotNull(Kam.ID))
        aSQL.AppendLine("DECLARE @Uzivatel AS INT =" & cz.solrovan.common.clsSQLDatabase.NotNull(DBBase.Logged))
        aSQL.AppendLine("DECLARE @Zkopiruj TABLE (ID INT, IDTypyProduktu INT, IDkSazbyDPH CHAR(1), Zacatek DATE)")
        aSQL.AppendLine("INSERT INTO @Zkopiruj ")
        aSQL.AppendLine("   SELECT ID, IDTypyProduktu, IDkSazbyDPH, Zacatek ")
        aSQL.AppendLine("   FROM TypyProduktuDPH ")
        aSQL.AppendLine("   WHERE IDTypyObjednavekStravovani = @IDOdkud ")
        aSQL.AppendLine("       AND Zruseno IS NULL ")
        aSQL.AppendLine("UPDATE TypyProduktuDPH ")
        aSQL.AppendLine("SET IDUzivateleZrusil = @Uzivatel, Zruseno = GETDATE(), Zmenil = @Uzivatel, Zmeneno = GETDATE() ")
        aSQL.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        aSQL.AppendLine("WHERE IDTypyObjednavekStravovani = @IDKam ")
        aSQL.AppendLine("   AND Zruseno IS NULL")
        aSQL.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @Zkopiruj) ")
        aSQL.AppendLine("DECLARE @Counter AS INT = 0 ")
        aSQL.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Zkopiruj ")
        aSQL.AppendLine("DECLARE @IDTypyProduktu AS INT ")
        aSQL.AppendLine("DECLARE @IDkSazbyDPH AS CHAR(1) ")
        aSQL.AppendLine("DECLARE @Zacatek AS DATE ")
        aSQL.AppendLine("DECLARE @ID AS INT")
        aSQL.AppendLine("OPEN Kursor ")
        aSQL.AppendLine("WHILE(@Counter < @Length) ")
        aSQL.AppendLine("BEGIN ")
        aSQL.AppendLine("   FETCH NEXT FROM Kursor INTO @ID ")
        aSQL.AppendLine("   SET @IDTypyProduktu = (SELECT IDTypyProduktu FROM @Zkopiruj WHERE ID = @ID) ")
        aSQL.AppendLine("   SET @IDkSazbyDPH = (SELECT IDkSazbyDPH FROM @Zkopiruj WHERE ID = @ID) ")
        aSQL.AppendLine("   SET @Zacatek = (SELECT Zacatek FROM @Zkopiruj WHERE ID = @ID)")
        aSQL.AppendLine("   INSERT INTO TypyProduktuDPH(IDTypyProduktu, IDTypyObjednavekStravovani, IDkSazbyDPH, Zacatek, IDUzivateleZadal, Zadano, Zmenil, Zmeneno) ")
        aSQL.AppendLine("   OUTPUT inserted.ID INTO @Zmeny ")
        aSQL.AppendLine("   VALUES(@IDTypyProduktu, @IDKam, @IDkSazbyDPH, @Zacatek, @Uzivatel, GETDATE(), @Uzivatel, GETDATE()) ")
        aSQL.AppendLine("   SET @Counter += 1 ")
        aSQL.AppendLine("END")
        aSQL.AppendLine("CLOSE Kursor")
        aSQL.AppendLine("COMMIT TRAN")

        aSQL.AppendLine(colTypyProduktuDPH.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")

        aTable = RemoteDB.SQL(aSQL.ToString)

        colTypyProduktuDPH.UpdateSharedTable(aTable)

    End Sub

    ''' <summary>
    ''' Reads the current rate for a VAT code from HodnotySazbyDPH in the catalog named by
    ''' clsPripojeni.ActualSystemCatalog on the remote server. Among active rows whose start is not
    ''' in the future, the latest start wins. When no such row exists, or its Sazba is NULL, the
    ''' result is Nothing.
    ''' </summary>
    Friend Shared Function DejSazbuDPHSystem(Nazev As String) As Integer?

        Dim aSQL As New Text.StringBuilder
        ' In T-SQL, CHAR with no length is CHAR(1), so only the first character of Nazev is
        ' compared with IDkSazbyDPH.
        aSQL.AppendLine("DECLARE @IDkSazby AS CHAR =" & clsSQLDatabase.NotNull(Nazev))
        aSQL.AppendLine("SELECT TOP 1 Sazba, Zacatek FROM " & clsPripojeni.ActualSystemCatalog & ".dbo.HodnotySazbyDPH")
        aSQL.AppendLine("WHERE IDkSazbyDPH=@IDkSazby AND Zacatek <= GetDate() AND Zruseno IS NULL")
        aSQL.AppendLine("ORDER BY  Zacatek DESC")
        Dim aTable As DataTable = RemoteDB.SQL(aSQL.ToString)
        If aTable.Rows.Count > 0 Then
            If (IsDBNull(aTable.Rows(0)(0))) Then
                Return Nothing
            Else
                ' CType converts the stored rate to Integer, rounding any fractional part.
                Return CType(aTable.Rows(0)(0), Integer)
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Local-database counterpart of DejSazbuDPHSystem, reading HodnotySazbyDPH from the local
    ''' database's default schema with the same selection and the same Nothing cases.
    ''' </summary>
    Public Shared Function DejSazbuDPH(Nazev As String) As Integer?

        Dim aSQL As New Text.StringBuilder
        aSQL.AppendLine("DECLARE @IDkSazby AS CHAR =" & clsSQLDatabase.NotNull(Nazev))
        aSQL.AppendLine("SELECT TOP 1 Sazba, Zacatek FROM HodnotySazbyDPH")
        aSQL.AppendLine("WHERE IDkSazbyDPH=@IDkSazby AND Zacatek <= GetDate() AND Zruseno IS NULL")
        aSQL.AppendLine("ORDER BY  Zacatek DESC")
        Dim aTable As DataTable = LocalDB.SQL(aSQL.ToString)
        If aTable.Rows.Count > 0 Then
            If (IsDBNull(aTable.Rows(0)(0))) Then
                Return Nothing
            Else
                Return CType(aTable.Rows(0)(0), Integer)
            End If
        Else
            Return Nothing
        End If
    End Function

    'SkladoveCeny

    Friend Shared Sub HromadneUlozeniZmenSkladovychCen(NaplneniTabulkyZmeny As String, Datum As Date)
        'naplnim celou tabullku zmen 
        Dim aSQL As New StringBuilder
        ' NaplneniTabulkyZmeny must declare and fill @Zmeny with IDProvozy, IDProdukty and Cena,
        ' because both statements below read it. The whole batch runs in one transaction on the
        ' remote database.
        aSQL.AppendLine("BEGIN TRAN")
        aSQL.AppendLine(NaplneniTabulkyZmeny)
        aSQL.AppendLine("DECLARE @Datum as DATE=" & clsSQLDatabase.NotNull(Datum))
        aSQL.AppendLine("DECLARE @Logged as SMALLINT =" & clsSQLDatabase.NotNull(DBBase.Logged))
        aSQL.AppendLine("UPDATE SkladoveCeny")
        aSQL.AppendLine("SET Zruseno=GETDATE(), IDUzivateleZrusil = @Logged, Zmeneno=GETDATE(), Zmenil=@Logged")
        aSQL.AppendLine("FROM SkladoveCeny SC")
        ' Each operation and product pair in @Zmeny is matched to SkladoveCeny rows that start
        ' exactly on @Datum; rows that start on other dates are left as they are.
        aSQL.AppendLine("INNER JOIN (SELECT DISTINCT IDProvozy, IDProdukty, @Datum  as Datum FROM @Zmeny ) Z ON Z.IDProvozy=SC.IDProvozy AND Z.IDProdukty=SC.IDProdukty AND Z.Datum=SC.Zacatek ")
        'nejdrive stornuju vsechny zmenene zaznamy pro volane datum platnosti
        aSQL.AppendLine("INSERT INTO SkladoveCeny (IDProdukty, IDProvozy, Zacatek, Cena, Zadano, IDUzivateleZadal, Zmeneno, Zmenil )")
        aSQL.AppendLine("SELECT IDProdukty, IDProvozy, Datum, Cena, GETDATE(), @Logged, GETDATE(), @Logged ")
        ' DISTINCT collapses identical rows, so a pair listed twice with the same price yields one
        ' new row.
        aSQL.AppendLine("FROM (SELECT DISTINCT IDProdukty, IDProvozy, @Datum as Datum, Cena FROM @Zmeny ) Z ")
        'pak vlozim vsechny zmenene 
        aSQL.AppendLine("COMMIT TRAN")

        RemoteDB.SQL(aSQL.ToString, New clsSQLDatabase.QueryParams)


    End Sub
    ''' <summary>
    ''' Returns, for each product and operation, the active stock price in force on Datum. The
    ''' subquery finds the latest active start not after Datum, and the join picks that row. For
    ''' example, active starts on days 1 and 10 give the day-1 price for Datum on day 5 and the
    ''' day-10 price for Datum on day 12, while a pair whose first start is after Datum is left out.
    ''' </summary>
    Public Shared Function DejAktualniTabulkuSkladovychCen(Datum As Date) As DataTable
        Dim aSQL As New StringBuilder
        aSQL.AppendLine("DECLARE @Datum DATE = " & clsSQLDatabase.NotNull(Datum))
        aSQL.AppendLine("")
        aSQL.AppendLine("SELECT SC.ID, SC.IDProvozy, SC.IDProdukty, SC.Cena")
        aSQL.AppendLine("FROM SkladoveCeny as SC")
        aSQL.AppendLine("INNER JOIN (SELECT IDProdukty, IDProvozy,  MAX(Zacatek) AS Zacatek FROM SkladoveCeny")
        aSQL.AppendLine("           WHERE Zacatek<=@Datum AND Zruseno IS NULL")
        aSQL.AppendLine("           GROUP BY IDProdukty, IDProvozy) AS SC2 ON SC2.IDProdukty = SC.IDProdukty AND SC2.IDProvozy = SC.IDProvozy AND SC2.Zacatek = SC.Zacatek ")
        aSQL.AppendLine("WHERE SC.Zruseno IS NULL")
        aSQL.AppendLine("")
        Return RemoteDB.SQL(aSQL.ToString)

    End Function
    ''' <summary>
    ''' Active price history for one product at one operation, oldest start first; retired rows are
    ''' left out.
    ''' </summary>
    Public Shared Function DejSkladovuCenuHistorie(IDProdukty As Integer, IDProvozy As Integer) As DataTable

        Return RemoteDB.SQL("SELECT * FROM SkladoveCeny WHERE IDProdukty=" & clsSQLDatabase.NotNull(IDProdukty) & " AND IDProvozy=" & clsSQLDatabase.NotNull(IDProvozy) & " AND Zruseno IS NULL ORDER BY Zacatek")

    End Function
    ''' <summary>
    ''' Retires the active stock price that matches product, operation, price and start date, so a
    ''' row whose Cena differs from the object's is not matched. The changed rows are reloaded and
    ''' passed to colSkladoveCeny.UpdateSharedTable.
    ''' </summary>
    Friend Shared Sub OdstranZHistorie(SkladovaCena As clsSkladovaCena)

        Dim aSQL As New StringBuilder

        Dim aTable As DataTable

        aSQL.AppendLine("DECLARE @Zmeny TABLE (ID INT) ")

        aSQL.AppendLine("UPDATE SkladoveCeny ")
        aSQL.AppendLine("SET IDUzivateleZrusil =" & clsSQLDatabase.NotNull(DBBase.Logged) & ", Zruseno = GETDATE(), Zmenil =" & clsSQLDatabase.NotNull(DBBase.Logged) & ", Zmeneno = GETDATE() ")
        aSQL.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        aSQL.AppendLine("WHERE IDProdukty =" & clsSQLDatabase.NotNull(SkladovaCena.Produkt.ID))
        aSQL.AppendLine("   AND IDProvozy =" & clsSQLDatabase.NotNull(SkladovaCena.Provoz.ID))
        aSQL.AppendLine("   AND Cena =" & clsSQLDatabase.NotNull(SkladovaCena.Cena))
        aSQL.AppendLine("   AND Zacatek =" & clsSQLDatabase.NotNull(SkladovaCena.Zacatek))
        aSQL.AppendLine("   AND Zruseno IS NULL")

        aSQL.AppendLine(colSkladoveCeny.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")

        aTable = RemoteDB.SQL(aSQL.ToString)

        colSkladoveCeny.UpdateSharedTable(aTable)

    End Sub


    'vypocetne ceny
    Friend Shared Sub OdstranZHistorie(VypoctenaCena As clsVypoctenaCena)

        ' Retires the active computed price for the object's product, operation, price list and
        ' PlatiOd, then reloads the changed rows into colVypocteneCeny through its shared-table
        ' update, in the same way as the other OdstranZHistorie overloads.
        Dim aSQL As New StringBuilder

        Dim aTable As DataTable

        aSQL.AppendLine("DECLARE @Zmeny TABLE (ID INT) ")

        aSQL.AppendLine("UPDATE VypocteneCeny ")
        aSQL.AppendLine("SET IDUzivateleZrusil =" & clsSQLDatabase.NotNull(DBBase.Logged) & ", Zruseno = GETDATE(), Zmenil =" & clsSQLDatabase.NotNull(DBBase.Logged) & ", Zmeneno = GETDATE() ")
        aSQL.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        aSQL.AppendLine("WHERE IDProdukty =" & clsSQLDatabase.NotNull(VypoctenaCena.Produkt.ID))
        aSQL.AppendLine("   AND IDProvozy =" & clsSQLDatabase.NotNull(VypoctenaCena.Provoz.ID))
        aSQL.AppendLine("   AND IDCeniky =" & clsSQLDatabase.NotNull(VypoctenaCena.Cenik.ID))
        aSQL.AppendLine("   AND PlatiOd =" & clsSQLDatabase.NotNull(VypoctenaCena.PlatiOd))
        aSQL.AppendLine("   AND Zruseno IS NULL")

        aSQL.AppendLine(colVypocteneCeny.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")

        aTable = RemoteDB.SQL(aSQL.ToString)

        colVypocteneCeny.UpdateSharedTable(aTable)

    End Sub
End Class
