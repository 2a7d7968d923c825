' Builds T-SQL batches as text for the meal-service data and runs them. Lookups of computed prices
' and of local menu rows use LocalDB, while menu-definition, deadline and menu-plan queries use
' RemoteDB. Each value is spliced into a DECLARE line through clsSQLDatabase.NotNull before the
' statement that uses it. Multi-row changes run as one batch between BEGIN TRAN and COMMIT TRAN.
' The two bulk inserts then select the rows they touched and pass them to the TableBasedCollection
' shared tables, so the in-memory copies match the database.
Imports System.Data.SqlClient
Imports cz.solrovan.common
Imports System.Text

Partial Public Class StravovaniDB
    Inherits sys.DBBase

    ''' <summary>
    ''' Finds the LOCVypocteneCeny row for the order's price list, the product and the order type
    ''' whose PlatiOd is latest but not in the future, and returns its first column, ID, rather than
    ''' a price amount. When no row matches, Nothing becomes a null Integer?. For example, if rows
    ''' are valid from day 1 and day 10 and today is day 12, the day-10 row wins. If both start
    ''' before today, ordering by PlatiOd DESC with TOP 1 picks the newer one.
    ''' </summary>
    Friend Shared Function DejVypoctenuCenuProduktu(Objednavka As clsLOCObjednavkaStravovani, Produkt As clsLOCProdukt) As Integer?
        Dim sb As New Text.StringBuilder

        sb.AppendLine("DECLARE @CenikID AS INT =" & clsSQLDatabase.NotNull(Objednavka.IDCeniky))
        sb.AppendLine("DECLARE @ProduktID AS INT =" & clsSQLDatabase.NotNull(Produkt.ID))
        sb.AppendLine("DECLARE @TypObjednavkyStranovaniID  AS SMALLINT =" & clsSQLDatabase.NotNull(Objednavka.LOCTypObjednavkyStravovani.ID))


        sb.AppendLine("SELECT TOP 1 ID, PlatiOd FROM LOCVypocteneCeny")
        sb.AppendLine("WHERE IDCeniky = @CenikID AND IDLOCProdukty=@ProduktID AND IDLOCTypyObjednavekStravovani=@TypObjednavkyStranovaniID AND PlatiOd <= GETDATE()")
        sb.AppendLine("ORDER BY PlatiOd DESC")

        Dim tbl As DataTable = LocalDB.SQL(sb.ToString)

        If tbl.Rows.Count > 0 Then

            Return CType(tbl.Rows(0).Item(0), Integer)

        End If

        Return Nothing

    End Function
    ''' <summary>
    ''' Runs the same lookup as the overload above, but takes the price-list ID and the order type
    ''' directly instead of reading them from an order object.
    ''' </summary>
    Friend Shared Function DejVypoctenuCenuProduktu(IDCenik As Integer, Produkt As clsLOCProdukt, TypObjednavkyStravovani As clsLOCTypObjednavkyStravovani) As Integer?
        Dim sb As New Text.StringBuilder

        sb.AppendLine("DECLARE @CenikID AS INT =" & clsSQLDatabase.NotNull(IDCenik))
        sb.AppendLine("DECLARE @ProduktID AS INT =" & clsSQLDatabase.NotNull(Produkt.ID))
        sb.AppendLine("DECLARE @TypObjednavkyStranovaniID  AS SMALLINT =" & clsSQLDatabase.NotNull(TypObjednavkyStravovani.ID))

        sb.AppendLine("SELECT TOP 1 ID, PlatiOd FROM LOCVypocteneCeny")
        sb.AppendLine("WHERE IDCeniky = @CenikID AND IDLOCProdukty=@ProduktID AND IDLOCTypyObjednavekStravovani=@TypObjednavkyStranovaniID AND PlatiOd <= GETDATE()")
        sb.AppendLine("ORDER BY PlatiOd DESC")

        Dim tbl As DataTable = LocalDB.SQL(sb.ToString)

        If tbl.Rows.Count > 0 Then

            Return CType(tbl.Rows(0).Item(0), Integer)

        End If

        Return Nothing

    End Function

#Region "Definice menu"

    ''' <summary>
    ''' Adds one DefiniceMenu row per given product, all under the same menu plan and menu type,
    ''' stamped with the logged-in user and the current time. The whole batch is one transaction.
    ''' </summary>
    Friend Shared Sub PridejPolozkyDoDefiniceMenu(IDJidelnicky As Integer, TypMenu As clsTypMenu, PridaneProdukty As List(Of clsProdukt))
        Dim sb As New Text.StringBuilder

        sb.AppendLine("BEGIN TRAN")
        ' The product IDs are first collected in a table variable so that the cursor declared
        ' below can walk them inside the server batch.
        sb.AppendLine("DECLARE @Produkty AS TABLE(ID INT)")
        sb.AppendLine("DECLARE @Logged AS INT =" & clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("DECLARE @IDJidelnicky AS INT =" & clsSQLDatabase.NotNull(IDJidelnicky))
        sb.AppendLine("DECLARE @IDTypyMenu AS INT =" & clsSQLDatabase.NotNull(TypMenu.ID))

        sb.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Produkty ")
        sb.AppendLine("DECLARE @IDProdukty AS INT")

        For Each produkt As clsProdukt In PridaneProdukty

            '--Vkládám produkty do tabulky
            sb.AppendLine("INSERT INTO @Produkty(ID) VALUES(" & clsSQLDatabase.NotNull(produkt.ID) & ")")

        Next

        ' The loop runs on a counter bounded by the row count, not on @@FETCH_STATUS, so it
        ' fetches exactly as many rows as were inserted. With an empty list the count is 0, the
        ' loop body never runs, and the transaction commits with no change.
        sb.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @Produkty)")
        sb.AppendLine("DECLARE @Counter AS INT = 0")

        '--Začátek kursoru
        sb.AppendLine("OPEN Kursor")
        sb.AppendLine("WHILE(@Counter < @Length)")

        sb.AppendLine("BEGIN")
        '--Vkládám narázu jídelníčku a produktu do definice menu

        sb.AppendLine("   FETCH NEXT FROM Kursor INTO @IDProdukty")
        ' No existence check is made here, so a product already defined for this plan gets a
        ' second row.
        sb.AppendLine("   INSERT INTO DefiniceMenu(IDJidelnicky, IDProdukty, IDTypyMenu, Zmenil, Zmeneno)")
        sb.AppendLine("   VALUES(@IDJidelnicky, @IDProdukty, @IDTypyMenu, @Logged, GETDATE())")
        sb.AppendLine("   SET @Counter += 1")
        sb.AppendLine("END")
        sb.AppendLine("CLOSE Kursor")

        sb.AppendLine("COMMIT TRAN")

        RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams)

    End Sub

    ''' <summary>
    ''' Marks the given products as cancelled in one menu plan by stamping the cancel and change
    ''' columns, instead of deleting rows. Unlike the add method, the menu type plays no part here,
    ''' so a product is cancelled under every type it has in that plan.
    ''' </summary>
    Friend Shared Sub OdeberPolozkyZDefiniceMenu(IDJidelnicky As Integer, OdebraneProdukty As List(Of clsProdukt))
        Dim sb As New Text.StringBuilder

        sb.AppendLine("BEGIN TRAN")
        sb.AppendLine("DECLARE @Produkty AS TABLE(ID INT)")
        sb.AppendLine("DECLARE @Logged AS INT =" & clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("DECLARE @IDJidelnicky AS INT =" & clsSQLDatabase.NotNull(IDJidelnicky))

        sb.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Produkty ")
        sb.AppendLine("DECLARE @IDProdukty AS INT")

        For Each produkt As clsProdukt In OdebraneProdukty

            '--Vkládám produkty do tabulky
            sb.AppendLine("INSERT INTO @Produkty(ID) VALUES(" & clsSQLDatabase.NotNull(produkt.ID) & ")")

        Next

        sb.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @Produkty)")
        sb.AppendLine("DECLARE @Counter AS INT = 0")

        '--Začátek kursoru
        sb.AppendLine("OPEN Kursor")
        sb.AppendLine("WHILE(@Counter < @Length)")

        sb.AppendLine("BEGIN")
        sb.AppendLine("   FETCH NEXT FROM Kursor INTO @IDProdukty")

        sb.AppendLine("   UPDATE DefiniceMenu")
        sb.AppendLine("   SET IDUzivateleZrusil = @Logged, Zruseno = GETDATE(), Zmenil = @Logged, Zmeneno = GETDATE()")
        ' The Zruseno IS NULL filter leaves rows that are already cancelled untouched, so their
        ' original cancel time and user survive a repeated call.
        sb.AppendLine("   WHERE Zruseno IS NULL AND IDJidelnicky = @IDJidelnicky AND IDProdukty = @IDProdukty")
        sb.AppendLine("   SET @Counter += 1")
        sb.AppendLine("END")
        sb.AppendLine("CLOSE Kursor")

        sb.AppendLine("COMMIT TRAN")

        RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams)


    End Sub

    ''' <summary>
    ''' Returns the type and product ID of each active definition in the plan, sorted by menu type.
    ''' An empty result comes back as Nothing, not as an empty table, so callers must check for
    ''' Nothing before reading rows.
    ''' </summary>
    Friend Shared Function VratPolozkyMenu(IDJidelnicky As Integer) As DataTable
        Dim sb As New StringBuilder

        sb.AppendLine("DECLARE @IDJidelnicky AS INT =" & clsSQLDatabase.NotNull(IDJidelnicky))

        sb.AppendLine("SELECT IDTypyMenu, IDProdukty ")
        sb.AppendLine("FROM DefiniceMenu DM")
        sb.AppendLine("WHERE IDJidelnicky = @IDJidelnicky AND DM.Zruseno IS NULL")
        sb.AppendLine("ORDER BY IDTypyMenu")


        Dim tbl As DataTable = RemoteDB.SQL(sb.ToString)

        If tbl.Rows.Count > 0 Then

            Return tbl

        Else

            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Returns the same rows as VratPolozkyMenu, but resolved to the menu type name and the product
    ''' name through inner joins. Definitions whose product or type row is missing drop out. Both
    ''' columns are named Nazev, so callers should read them by position.
    ''' </summary>
    Friend Shared Function VratPolozkyMenuText(IDJidelnicky As Integer) As DataTable
        Dim sb As New StringBuilder

        sb.AppendLine("DECLARE @IDJidelnicky AS INT =" & clsSQLDatabase.NotNull(IDJidelnicky))

        sb.AppendLine("SELECT TM.Nazev, P.Nazev ")
        sb.AppendLine("FROM DefiniceMenu DM")
        sb.AppendLine("INNER JOIN Produkty P ON DM.IDProdukty = P.ID")
        sb.AppendLine("INNER JOIN TypyMenu TM ON TM.ID = DM.IDTypyMenu")
        sb.AppendLine("WHERE IDJidelnicky = @IDJidelnicky AND DM.Zruseno IS NULL")
        sb.AppendLine("ORDER BY IDTypyMenu")


        Dim tbl As DataTable = RemoteDB.SQL(sb.ToString)

        If tbl.Rows.Count > 0 Then

            Return tbl

        Else

            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Cancels every active definition of the plan in one update. It uses the same stamps as the
    ''' per-product overload.
    ''' </summary>
    Friend Shared Sub OdeberPolozkyZDefiniceMenu(IDJidelnicky As Integer)
        Dim sb As New Text.StringBuilder

        sb.AppendLine("BEGIN TRAN")
        sb.AppendLine("DECLARE @Logged AS INT =" & clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("DECLARE @IDJidelnicky AS INT =" & clsSQLDatabase.NotNull(IDJidelnicky))
        sb.AppendLine("DECLARE @Zmeny TABLE (ID INT) ")

        sb.AppendLine("UPDATE DefiniceMenu")
        sb.AppendLine("SET IDUzivateleZrusil = @Logged, Zruseno = GETDATE(), Zmenil = @Logged, Zmeneno = GETDATE()")
        sb.AppendLine("WHERE Zruseno IS NULL AND IDJidelnicky = @IDJidelnicky")

        sb.AppendLine("COMMIT TRAN")

        RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams)

    End Sub

    ''' <summary>
    ''' ISNULL turns the MAX over zero active menu types into 0. A caller can therefore add 1 to the
    ''' result and get 1 for the first type.
    ''' </summary>
    Friend Shared Function DejNajvyssiPoradiTypyMenu() As Integer
        Dim sb As New Text.StringBuilder

        sb.AppendLine("SELECT ISNULL(MAX(Poradi), 0) FROM TypyMenu WHERE Zruseno IS NULL")

        Dim tbl As DataTable = RemoteDB.SQL(sb.ToString)

        If tbl.Rows.Count > 0 Then

            Return CInt(tbl.Rows(0).Item(0))

        End If

        Return 0

    End Function

    ''' <summary>
    ''' Looks up the local menu plan for the date, serving period and product, then returns its
    ''' menu-definition IDs ordered by the menu type's Poradi. The subquery must yield at most one
    ''' plan row, otherwise SQL Server raises an error. The LEFT JOIN keeps definitions that have no
    ''' menu type, and their null Poradi sorts first.
    ''' </summary>
    Friend Shared Function DejMenuProduktuVJidelnickuLOC(Datum As Date, DobaVydeje As clsLOCDobaVydeje, Produkt As clsLOCProdukt) As DataTable

        Dim sb As New Text.StringBuilder

        sb.AppendLine("DECLARE @Datum DATE = " & clsSQLDatabase.NotNull(Datum))
        sb.AppendLine("DECLARE @DobaVydeje INT = " & clsSQLDatabase.NotNull(DobaVydeje.ID))
        sb.AppendLine("DECLARE @Produkt INT = " & clsSQLDatabase.NotNull(Produkt.ID))
        sb.AppendLine("")
        sb.AppendLine("SELECT DM.ID AS ID, TM.Poradi FROM LOCDefiniceMenu AS DM")
        sb.AppendLine("LEFT JOIN LOCTypyMenu as TM ON DM.IDLOCTypyMenu = TM.ID")
        sb.AppendLine("WHERE IDLOCJidelnicky = (")
        sb.AppendLine("SELECT ID FROM LOCJidelnicky")
        sb.AppendLine("WHERE DatumVydeje=@Datum AND IDLOCDobyVydeje=@DobaVydeje AND IDLOCProdukty=@Produkt)")
        sb.AppendLine("ORDER BY TM.Poradi")

        Dim tbl As DataTable = LocalDB.SQL(sb.ToString)

        ' Setting ID as the primary key lets callers use Rows.Find and Rows.Contains on it. This
        ' would throw if the query ever returned a duplicate ID.
        tbl.PrimaryKey = {tbl.Columns("ID")}

        Return tbl

    End Function


#End Region

    ''' <summary>
    ''' Returns the ID of the Deadline row for the operation, serving period and date, or a null
    ''' value if there is none. The object from the first column is converted implicitly to
    ''' Integer?.
    ''' </summary>
    Public Shared Function DejDeadlineObjednavky(pProvoz As sys.clsProvoz, pDobaVydeje As clsDobaVydeje, pDatum As Date) As Integer?
        Dim sb As New StringBuilder

        sb.AppendLine("DECLARE @IDProvoz as SMALLINT = " & clsSQLDatabase.NotNull(pProvoz.ID))
        sb.AppendLine("DECLARE @IDDobaVydeje as SMALLINT =" & clsSQLDatabase.NotNull(pDobaVydeje.ID))
        sb.AppendLine("DECLARE @DatumVydeje as DATE = " & clsSQLDatabase.NotNull(pDatum))
        sb.AppendLine("")
        sb.AppendLine("SELECT ID")
        sb.AppendLine("FROM Deadline")
        sb.AppendLine("WHERE DatumVydeje = @DatumVydeje AND IDProvozy=@IDProvoz AND IDDobyVydeje=@IDDobaVydeje")


        Dim tbl As DataTable = RemoteDB.SQL(sb.ToString)

        If tbl.Rows.Count > 0 Then
            Return tbl.Rows(0).Item(0)
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the ID of the exchange deadline row for the operation and serving period. No date is
    ''' involved, so one row per pair is read, and the first row wins if there are several.
    ''' </summary>
    Public Shared Function DejDeadlineBurzy(pProvoz As sys.clsProvoz, pDobaVydeje As clsDobaVydeje) As Short?
        Dim sb As New StringBuilder

        sb.AppendLine("DECLARE @IDProvoz as SMALLINT = " & clsSQLDatabase.NotNull(pProvoz.ID))
        sb.AppendLine("DECLARE @IDDobaVydeje as SMALLINT =" & clsSQLDatabase.NotNull(pDobaVydeje.ID))
        sb.AppendLine("")
        sb.AppendLine("SELECT ID")
        sb.AppendLine("FROM DeadlinyBurzy")
        sb.AppendLine("WHERE IDProvozy=@IDProvoz AND IDDobyVydeje=@IDDobaVydeje")


        Dim tbl As DataTable = RemoteDB.SQL(sb.ToString)

        If tbl.Rows.Count > 0 Then
            Return tbl.Rows(0)("ID")
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' Lists the distinct serving periods that have a menu-plan row for the date and operation,
    ''' together with each period's Zmeneno. Because Zmeneno comes from DobyVydeje joined on the
    ''' same ID, each ID appears once, which the primary key set below depends on.
    ''' </summary>
    Friend Shared Function DejDobyVydejeZJidelnicku(Datum As Date, Provoz As sys.clsProvoz) As DataTable
        Dim sb As New StringBuilder

        sb.AppendLine("DECLARE @Datum as DATE =" & clsSQLDatabase.NotNull(Datum))
        sb.AppendLine("DECLARE @IDProvozy as INT = " & clsSQLDatabase.NotNull(Provoz.ID))
        sb.AppendLine("")
        sb.AppendLine("SELECT DISTINCT J.IDDobyVydeje AS ID, DV.Zmeneno")
        sb.AppendLine("FROM Jidelnicky J")
        sb.AppendLine("INNER JOIN DobyVydeje DV ON DV.ID = J.IDDobyVydeje")
        sb.AppendLine("WHERE J.DatumVydeje = @Datum AND J.IDProvozy = @IDProvozy")

        Dim tbl As DataTable = RemoteDB.SQL(sb.ToString)

        tbl.PrimaryKey = {tbl.Columns("ID")}

        Return tbl

    End Function

    ''' <summary>
    ''' This is the local-table version of DejDobyVydejeZJidelnicku. It filters only by date, with
    ''' no operation filter and no Zmeneno column.
    ''' </summary>
    Friend Shared Function DejDobyVydejeZJidelnickuLOC(Datum As Date) As DataTable
        Dim sb As New StringBuilder

        sb.AppendLine("DECLARE @Datum as DATE = " & clsSQLDatabase.NotNull(Datum))
        sb.AppendLine("")
        sb.AppendLine("SELECT DISTINCT J.IDLOCDobyVydeje AS ID")
        sb.AppendLine("FROM LOCJidelnicky J")
        sb.AppendLine("WHERE J.DatumVydeje=@Datum")

        Dim tbl As DataTable = LocalDB.SQL(sb.ToString)

        tbl.PrimaryKey = {tbl.Columns("ID")}

        Return tbl

    End Function


    ''' <summary>
    ''' Returns the distinct active products planned for the operation and serving period over seven
    ''' days. The range starts at Datum and ends six days later, both inclusive, so Datum on day 1
    ''' covers days 1 to 7. Each product carries its own Zmeneno, so its ID stays unique for the
    ''' primary key.
    ''' </summary>
    Friend Shared Function DejProduktyVJidelnicku(Provoz As sys.clsProvoz, Datum As Date, DobaVydeje As clsDobaVydeje) As DataTable
        Dim sb As New Text.StringBuilder

        sb.AppendLine("DECLARE @DVydeje as TINYINT = " & clsSQLDatabase.NotNull(DobaVydeje.ID))
        sb.AppendLine("DECLARE @Datum as DATE = " & clsSQLDatabase.NotNull(Datum))
        sb.AppendLine("DECLARE @Provoz as SMALLINT = " & clsSQLDatabase.NotNull(Provoz.ID))
        sb.AppendLine("")
        sb.AppendLine("SELECT DISTINCT J.IDProdukty AS ID, K.Zmeneno")
        sb.AppendLine("FROM Jidelnicky J")
        sb.AppendLine("INNER JOIN Produkty K ON K.ID=J.IDProdukty")
        sb.AppendLine("WHERE J.Zruseno IS NULL AND J.IDDobyVydeje=@DVydeje AND J.IDProvozy=@Provoz AND")
        sb.AppendLine("   (J.DatumVydeje>=@Datum AND J.DatumVydeje<=dateadd(d,6,@Datum))")

        Dim tbl As DataTable = RemoteDB.SQL(sb.ToString)

        tbl.PrimaryKey = {tbl.Columns("ID")}

        Return tbl

    End Function

    ''' <summary>
    ''' For every day from DatumOd to DatumDo, inclusive, and every product, this inserts a
    ''' menu-plan row unless an active one already exists. It then reloads only the inserted rows
    ''' into the shared clsJidelnicek collection. For example, three days and two new products give
    ''' six inserts and six reloaded rows.
    ''' </summary>
    Friend Shared Sub HromadneVlozeniDoJidelnicku(TabulkaProduktID As String, Provoz As sys.clsProvoz, DobaVydeje As clsDobaVydeje, DatumOd As Date, DatumDo As Date)

        Dim sb As New Text.StringBuilder

        sb.AppendLine("BEGIN TRAN")
        sb.AppendLine("DECLARE @PocetVyskytu as TINYINT")
        sb.AppendLine("DECLARE @DatumOd as DATE = " & clsSQLDatabase.NotNull(DatumOd))
        sb.AppendLine("DECLARE @DatumDo as DATE = " & clsSQLDatabase.NotNull(DatumDo))
        sb.AppendLine("DECLARE @DobyVydeje as TINYINT = " & clsSQLDatabase.NotNull(DobaVydeje.ID))
        sb.AppendLine("DECLARE @Provoz as SMALLINT = " & clsSQLDatabase.NotNull(Provoz.ID))
        sb.AppendLine("DECLARE @Logged as SMALLINT=" & clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("DECLARE @ZmenyJidelnicku AS TABLE (ID INT)")

        sb.AppendLine("")

        ' TabulkaProduktID is pasted in as raw SQL. It must declare and fill a table variable
        ' @ProduktyID with an ID column, because the cursor below selects from that name.
        sb.AppendLine(TabulkaProduktID)

        sb.AppendLine("DECLARE ProduktyKursor CURSOR FOR")
        sb.AppendLine("SELECT ID FROM @ProduktyID ")

        sb.AppendLine("")

        sb.AppendLine("--Proměnná pro výstup z kursoru")
        sb.AppendLine("DECLARE @KursProduktID as INT")

        sb.AppendLine("")

        sb.AppendLine("WHILE @DatumOd <= @DatumDo")

        sb.AppendLine("BEGIN	")

        sb.AppendLine("	")

        ' The cursor is opened and closed once per day. The CLOSE at the end of each outer pass is
        ' required, because opening a cursor that is already open fails.
        sb.AppendLine("	OPEN ProduktyKursor")
        sb.AppendLine("	FETCH NEXT FROM ProduktyKursor INTO @KursProduktID")
        sb.AppendLine("	WHILE @@FETCH_STATUS = 0")
        sb.AppendLine("	BEGIN")
        sb.AppendLine("		SELECT @PocetVyskytu=COUNT(*)")
        sb.AppendLine("		FROM Jidelnicky")
        sb.AppendLine("		WHERE Zruseno IS NULL AND DatumVydeje=@DatumOd AND IDProdukty=@KursProduktID AND IDDobyVydeje=@DobyVydeje AND IDProvozy=@Provoz")
        sb.AppendLine("		")
        ' This existence check makes repeated calls over overlapping ranges skip days that are
        ' already planned, instead of duplicating them.
        sb.AppendLine("		IF @PocetVyskytu = 0")
        sb.AppendLine("		BEGIN")
        sb.AppendLine("			INSERT INTO Jidelnicky (IDProdukty, IDDobyVydeje, IDProvozy, DatumVydeje, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
        ' OUTPUT collects the new IDs. Only these are reloaded afterwards, so rows that already
        ' existed are not returned.
        sb.AppendLine("			OUTPUT inserted.ID INTO @ZmenyJidelnicku")
        sb.AppendLine("			VALUES (@KursProduktID, @DobyVydeje, @Provoz, @DatumOd, @Logged, GETDATE(), @Logged, GETDATE())")
        sb.AppendLine("		END")
        sb.AppendLine("		FETCH NEXT FROM ProduktyKursor INTO @KursProduktID")
        sb.AppendLine("	END")
        sb.AppendLine("	CLOSE ProduktyKursor")
        sb.AppendLine("	SET @DatumOd = DATEADD(D,1,@DatumOd)")
        sb.AppendLine("END")

        sb.AppendLine("")

        sb.AppendLine("DEALLOCATE ProduktyKursor")
        sb.AppendLine("COMMIT TRAN")
        ' Table variables outlive COMMIT within the same batch, so this select after the
        ' transaction can still read @ZmenyJidelnicku. The appended text begins with AND, so
        ' LoadCommandForAllMembers must end in a WHERE condition.
        sb.AppendLine(TableBasedCollection(Of clsJidelnicek, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @ZmenyJidelnicku)")

        Dim tbl As DataTable = RemoteDB.SQL(sb.ToString)

        TableBasedCollection(Of clsJidelnicek, Integer).UpdateSharedTable(tbl)

        Exit Sub

    End Sub

    ''' <summary>
    ''' Works like HromadneVlozeniDoJidelnicku, but also records the IDs of rows that already
    ''' existed. For every collected menu-plan row it creates an order-catalog row if none is
    ''' active. Both affected sets are then reloaded into their shared collections.
    ''' </summary>
    Friend Shared Sub HromadneVlozeniDoJidelnickuAKataloguObjednavek(TabulkaProduktID As String, Provoz As sys.clsProvoz, DobaVydeje As clsDobaVydeje, DatumOd As Date, DatumDo As Date)

        Dim sb As New Text.StringBuilder

        sb.AppendLine("BEGIN TRAN")
        sb.AppendLine("DECLARE @PocetVyskytu as TINYINT")
        sb.AppendLine("DECLARE @DatumOd as DATE = " & clsSQLDatabase.NotNull(DatumOd))
        sb.AppendLine("DECLARE @DatumDo as DATE = " & clsSQLDatabase.NotNull(DatumDo))
        sb.AppendLine("DECLARE @DobyVydeje as TINYINT = " & clsSQLDatabase.NotNull(DobaVydeje.ID))
        sb.AppendLine("DECLARE @Provoz as SMALLINT = " & clsSQLDatabase.NotNull(Provoz.ID))
        sb.AppendLine("DECLARE @Logged as SMALLINT=" & clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("DECLARE @ZmenyJidelnicku AS TABLE (ID INT)")
        sb.AppendLine("DECLARE @ZmenyKataloguObjednavek AS TABLE (ID INT)")

        sb.AppendLine("")

        sb.AppendLine(TabulkaProduktID)

        sb.AppendLine("DECLARE ProduktyKursor CURSOR FOR")
        sb.AppendLine("SELECT ID FROM @ProduktyID ")

        sb.AppendLine("")

        sb.AppendLine("--Proměnná pro výstup z kursoru")
        sb.AppendLine("DECLARE @KursProduktID as INT")

        sb.AppendLine("")

        sb.AppendLine("WHILE @DatumOd <= @DatumDo")

        sb.AppendLine("BEGIN	")

        sb.AppendLine("	")

        sb.AppendLine("	OPEN ProduktyKursor")
        sb.AppendLine("	FETCH NEXT FROM ProduktyKursor INTO @KursProduktID")
        sb.AppendLine("	WHILE @@FETCH_STATUS = 0")
        sb.AppendLine("	BEGIN")
        sb.AppendLine("		SELECT @PocetVyskytu=COUNT(*)")
        sb.AppendLine("		FROM Jidelnicky")
        sb.AppendLine("		WHERE Zruseno IS NULL AND DatumVydeje=@DatumOd AND IDProdukty=@KursProduktID AND IDDobyVydeje=@DobyVydeje AND IDProvozy=@Provoz")
        sb.AppendLine("		")
        sb.AppendLine("		IF @PocetVyskytu = 0")
        sb.AppendLine("		BEGIN")
        sb.AppendLine("			INSERT INTO Jidelnicky (IDProdukty, IDDobyVydeje, IDProvozy, DatumVydeje, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
        sb.AppendLine("			OUTPUT inserted.ID INTO @ZmenyJidelnicku")
        sb.AppendLine("			VALUES (@KursProduktID, @DobyVydeje, @Provoz, @DatumOd, @Logged, GETDATE(), @Logged, GETDATE())")
        sb.AppendLine("       END")
        ' Unlike the plain bulk insert, an existing active row is also collected, so it gets an
        ' order-catalog entry too. Only the first match is taken, via TOP 1.
        sb.AppendLine("       ELSE")
        sb.AppendLine("       BEGIN")
        sb.AppendLine("           INSERT INTO @ZmenyJidelnicku")
        sb.AppendLine("           SELECT TOP 1 ID FROM Jidelnicky")
        sb.AppendLine("           WHERE Zruseno IS NULL AND DatumVydeje=@DatumOd AND IDProdukty=@KursProduktID AND IDDobyVydeje=@DobyVydeje AND IDProvozy=@Provoz")
        sb.AppendLine("		END")
        sb.AppendLine("		FETCH NEXT FROM ProduktyKursor INTO @KursProduktID")
        sb.AppendLine("	END")
        sb.AppendLine("	CLOSE ProduktyKursor")
        sb.AppendLine("	SET @DatumOd = DATEADD(D,1,@DatumOd)")
        sb.AppendLine("END")

        sb.AppendLine("")

        sb.AppendLine("DEALLOCATE ProduktyKursor")

        sb.AppendLine("")

        sb.AppendLine("DECLARE JidelnickyKursor CURSOR FOR")
        sb.AppendLine("SELECT ID FROM @ZmenyJidelnicku ")

        sb.AppendLine("")

        sb.AppendLine("--Proměnná pro výstup z kursoru")
        sb.AppendLine("DECLARE @KursJidelnickyID as INT")

        sb.AppendLine("")

        sb.AppendLine("	")

        ' This second cursor runs once over all collected menu-plan IDs, both new and
        ' pre-existing. @PocetVyskytu is reused as the count of active catalog rows for each ID.
        sb.AppendLine("	OPEN JidelnickyKursor")
        sb.AppendLine("	FETCH NEXT FROM JidelnickyKursor INTO @KursJidelnickyID")
        sb.AppendLine("	WHILE @@FETCH_STATUS = 0")
        sb.AppendLine("	BEGIN")
        sb.AppendLine("		SELECT @PocetVyskytu=COUNT(*)")
        sb.AppendLine("		FROM KatalogObjednavek")
        sb.AppendLine("		WHERE Zruseno IS NULL AND IDJidelnicky=@KursJidelnickyID")
        sb.AppendLine("		")
        ' Skipping IDs that already have an active catalog row keeps at most one new row per ID
        ' from this batch. Only newly created catalog rows land in @ZmenyKataloguObjednavek.
        sb.AppendLine("		IF @PocetVyskytu = 0")
        sb.AppendLine("		BEGIN")
        sb.AppendLine("			INSERT INTO KatalogObjednavek (IDJidelnicky, Zmenil, Zmeneno)")
        sb.AppendLine("			OUTPUT inserted.ID INTO @ZmenyKataloguObjednavek")
        sb.AppendLine("			VALUES (@KursJidelnickyID, @Logged, GETDATE())")
        sb.AppendLine("       END")
        sb.AppendLine("		FETCH NEXT FROM JidelnickyKursor INTO @KursJidelnickyID")
        sb.AppendLine("	END")
        sb.AppendLine("	CLOSE JidelnickyKursor")

        sb.AppendLine("")

        sb.AppendLine("DEALLOCATE JidelnickyKursor")
        sb.AppendLine("COMMIT TRAN")
        sb.AppendLine(TableBasedCollection(Of clsJidelnicek, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @ZmenyJidelnicku)")
        ' The catalog rows come back with IDDobyVydeje, IDProvozy and DatumVydeje joined from the
        ' menu plan.
        sb.AppendLine("SELECT KO.*, J.IDDobyVydeje, J.IDProvozy, J.DatumVydeje FROM KatalogObjednavek AS KO INNER JOIN Jidelnicky as J ON KO.IDJidelnicky = J.ID WHERE  KO.ID IN (SELECT ID FROM @ZmenyKataloguObjednavek)")


        ' The two trailing SELECTs become Tables(0) and Tables(1) in that order, so their order in
        ' the batch must match the indexes used below.
        Dim ds As DataSet = RemoteDB.SQLDS(sb.ToString)

        TableBasedCollection(Of clsJidelnicek, Integer).UpdateSharedTable(ds.Tables(0))
        TableBasedCollection(Of stravovani.clsKatalogObjednavek, Integer).UpdateSharedTable(ds.Tables(1))

        Exit Sub

    End Sub


End Class
