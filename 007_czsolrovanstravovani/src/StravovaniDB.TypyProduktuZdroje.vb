' Builds T-SQL scripts as text and runs them: one query reads the local database, the others
' change the remote table TypyProduktuZdroje. Changes never delete rows: an active row (Zruseno IS
' NULL) is marked cancelled with the logged user and GETDATE(), and a new row is inserted instead,
' so older rows stay in the table. The scripts collect the IDs they touch in a table variable
' @Zmeny. Most of them then re-read those rows in the same batch and pass the result to
' UpdateSharedTable, so the shared in-memory collection matches the server.
' HromadneUlozeniZmenZdrojuProduktu instead expects the caller's script to declare and fill
' @Zmeny, and it refreshes nothing.
Imports System.Text
Imports cz.solrovan.sys
Imports cz.solrovan.common
Imports cz.solrovan.common.clsSQLDatabase

Partial Public Class StravovaniDB
    Inherits DBBase

#Region "Nested Types"
    ''' <summary>
    ''' Mozne posuny skutecneho casu pocitace vuci skutecnemu casu SQL serveru.
    ''' </summary>
    Public Enum PosunLokalnihoCasu
        ''' <summary>
        ''' Values start at 1, so a variable left at its default of 0 matches none of them.
        ''' </summary>
        NepodariloSeZjistit = 1
        DoMinuty = 2
        DoTriMinut = 3
        ViceNezTriMinuty = 4
    End Enum
#End Region 'Nested Types

#Region "Methods"
    ''' <summary>
    ''' Returns the LOCZalozkyTSProduktu rows of non-composite products that use the same tab type
    ''' as Produkt and are on the menu for Datum and DobaVydeje. The subquery must yield a single
    ''' value. If Produkt has no tab row, the comparison is with NULL and the table comes back
    ''' empty. If it has several, SQL Server raises an error.
    ''' </summary>
    Friend Shared Function DejSkupinuZalozkyTSProduktuNeslozeneProProdukt(ByVal Produkt As clsLOCProdukt, ByVal Datum As Date, ByVal DobaVydeje As clsLOCDobaVydeje, ByVal JeZobrazovano As Boolean) As DataTable
        Dim Prikaz As New StringBuilder
        Prikaz.AppendLine("DECLARE @Datum DATE = " & NotNull(Datum))
        Prikaz.AppendLine("DECLARE @DobaVydeje INT = " & NotNull(DobaVydeje.ID))
        Prikaz.AppendLine("DECLARE @Produkt INT =" & NotNull(Produkt.ID))
        Prikaz.AppendLine()
        Prikaz.AppendLine("SELECT LTP.*")
        Prikaz.AppendLine("FROM LOCZalozkyTSProduktu LTP")
        Prikaz.AppendLine("INNER JOIN LOCJidelnicky LJ ON LJ.IDLOCProdukty = LTP.IDLOCProdukty")
        Prikaz.AppendLine("                               AND LJ.DatumVydeje = @Datum AND LJ.IDLOCDobyVydeje = @DobaVydeje")
        ' This is appended to the join condition of LOCJidelnicky, so it limits which menu rows
        ' match before LOCProdukty is joined.
        If JeZobrazovano Then Prikaz.AppendLine("AND JeZobrazovano = 1")
        ' Produkt itself is also returned if it is non-composite and on that menu.
        Prikaz.AppendLine("INNER JOIN LOCProdukty LP ON LP.ID = LTP.IDLOCProdukty AND LP.JeSlozen = 0")
        Prikaz.AppendLine("WHERE IDLOCTypyZalozekTS = ( SELECT IDLOCTypyZalozekTS")
        Prikaz.AppendLine("                               FROM LOCZalozkyTSProduktu")
        Prikaz.AppendLine("                               WHERE IDLOCProdukty = @Produkt)")
        Prikaz.AppendLine()
        Return LocalDB.SQL(Prikaz.ToString)
    End Function

    Friend Shared Sub HromadneUlozeniZmenZdrojuProduktu(ByVal NaplneniTabulkyZmeny As String, ByVal Datum As Date)
        Dim Prikaz As New StringBuilder
        Prikaz.AppendLine("BEGIN TRAN")
        Prikaz.AppendLine(NaplneniTabulkyZmeny)
        Prikaz.AppendLine("DECLARE @Datum AS DATE=" & NotNull(Datum))
        Prikaz.AppendLine("DECLARE @Logged AS INT =" & NotNull(DBBase.Logged))
        ' The loop counts up to COUNT(*) instead of checking the fetch status. With 3 rows,
        ' @Length is 3 and @Counter takes 0, 1 and 2, which gives three fetches. IDs in @Zmeny
        ' must be unique, because each scalar subquery filters by ID = @ID and fails if it returns
        ' more than one value.
        Prikaz.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Zmeny ")
        Prikaz.AppendLine("DECLARE @Length AS INT ")
        Prikaz.AppendLine("DECLARE @ID AS INT")
        Prikaz.AppendLine("DECLARE @IDTypyProduktu AS INT")
        Prikaz.AppendLine("DECLARE @IDTypyObjednavekStravovani AS INT")
        Prikaz.AppendLine("DECLARE @IDZdroje AS INT")
        Prikaz.AppendLine("DECLARE @Counter AS INT = 0 ")
        Prikaz.AppendLine("SET @Length = (SELECT COUNT(*) FROM @Zmeny) ")
        Prikaz.AppendLine("OPEN Kursor ")
        Prikaz.AppendLine("WHILE(@Counter < @Length) ")
        Prikaz.AppendLine("BEGIN ")
        Prikaz.AppendLine("   FETCH NEXT FROM Kursor INTO @ID ")
        Prikaz.AppendLine("   SET @IDTypyObjednavekStravovani = (SELECT IDTypyObjednavekStravovani FROM @Zmeny WHERE ID = @ID) ")
        Prikaz.AppendLine("   SET @IDTypyProduktu = (SELECT IDTypyProduktu FROM @Zmeny WHERE ID = @ID) ")
        Prikaz.AppendLine("   SET @IDZdroje = (SELECT IDZdroje FROM @Zmeny WHERE ID = @ID) ")
        Prikaz.AppendLine("   UPDATE TypyProduktuZdroje ")
        Prikaz.AppendLine("   SET IDUzivateleZrusil = @Logged, Zruseno = GETDATE(), Zmenil = @Logged, Zmeneno = GETDATE() ")
        Prikaz.AppendLine("   WHERE Zacatek = @Datum AND IDTypyProduktu = @IDTypyProduktu AND IDTypyObjednavekStravovani = @IDTypyObjednavekStravovani AND Zruseno IS NULL ")
        Prikaz.AppendLine("   INSERT INTO TypyProduktuZdroje(IDTypyProduktu, IDTypyObjednavekStravovani, IDZdroje, Zacatek, IDUzivateleZadal, Zadano, Zmenil, Zmeneno) ")
        Prikaz.AppendLine("   VALUES(@IDTypyProduktu, @IDTypyObjednavekStravovani, @IDZdroje, @Datum, @Logged, GETDATE(), @Logged, GETDATE()) ")
        Prikaz.AppendLine("   SET @Counter += 1 ")
        Prikaz.AppendLine("END ")
        Prikaz.AppendLine("CLOSE Kursor")
        Prikaz.AppendLine("COMMIT TRAN")
        ' The result is discarded, so the shared collection is not updated by this call.
        RemoteDB.SQL(Prikaz.ToString, New clsSQLDatabase.QueryParams())
    End Sub

    Friend Shared Sub OdstranZHistorie(ByVal TypProduktuZdroj As clsTypProduktuZdroj)
        Dim Prikaz As New StringBuilder
        Prikaz.AppendLine("DECLARE @Zmeny TABLE (ID INT) ")
        Prikaz.AppendLine("UPDATE TypyProduktuZdroje ")
        Prikaz.AppendLine("SET IDUzivateleZrusil =" & NotNull(Logged) & ", Zruseno = GETDATE(), Zmenil =" & NotNull(Logged) & ", Zmeneno = GETDATE() ")
        Prikaz.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        Prikaz.AppendLine("WHERE IDTypyProduktu =" & NotNull(TypProduktuZdroj.TypProduktu.ID))
        Prikaz.AppendLine("   AND IDTypyObjednavekStravovani =" & NotNull(TypProduktuZdroj.TypObjednavekStravovani.ID))
        Prikaz.AppendLine("   AND IDZdroje =" & NotNull(TypProduktuZdroj.Zdroj.ID))
        Prikaz.AppendLine("   AND Zacatek =" & NotNull(TypProduktuZdroj.Zacatek))
        Prikaz.AppendLine("   AND Zruseno IS NULL")
        ' Appending " AND ..." only works if the load command ends in a WHERE clause.
        Prikaz.AppendLine(TableBasedCollection(Of clsTypProduktuZdroj, Integer).LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM @Zmeny)")
        Dim dt As DataTable = RemoteDB.SQL(Prikaz.ToString)
        TableBasedCollection(Of clsTypProduktuZdroj, Integer).UpdateSharedTable(dt)
    End Sub

    Friend Shared Sub ZkopirovatZRadku(Odkud As clsTypProduktu, ByVal Kam As clsTypProduktu)
        Dim Prikaz As New StringBuilder
        Prikaz.AppendLine("BEGIN TRAN")
        Prikaz.AppendLine("DECLARE @Zmeny TABLE (ID INT)")
        Prikaz.AppendLine("DECLARE @IDOdkud AS INT =" & NotNull(Odkud.ID))
        Prikaz.AppendLine("DECLARE @IDKam AS INT =" & NotNull(Kam.ID))
        Prikaz.AppendLine("DECLARE @Uzivatel AS INT =" & NotNull(Logged))
        Prikaz.AppendLine("DECLARE @Zkopiruj TABLE (ID INT, IDTypyObjednavekStravovani INT, IDZdroje INT, Zacatek DATE)")
        ' The source snapshot is taken before the Kam rows are cancelled. If Odkud and Kam are the
        ' same, the rows are cancelled and then inserted again as new rows.
        Prikaz.AppendLine("INSERT INTO @Zkopiruj ")
        Prikaz.AppendLine("   SELECT ID, IDTypyObjednavekStravovani, IDZdroje, Zacatek ")
        Prikaz.AppendLine("   FROM TypyProduktuZdroje ")
        Prikaz.AppendLine("   WHERE IDTypyProduktu = @IDOdkud ")
        Prikaz.AppendLine("       AND Zruseno IS NULL ")
        Prikaz.AppendLine("UPDATE TypyProduktuZdroje ")
        Prikaz.AppendLine("SET IDUzivateleZrusil = @Uzivatel, Zruseno = GETDATE(), Zmenil = @Uzivatel, Zmeneno = GETDATE() ")
        Prikaz.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        Prikaz.AppendLine("WHERE IDTypyProduktu = @IDKam ")
        Prikaz.AppendLine("   AND Zruseno IS NULL")
        Prikaz.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @Zkopiruj) ")
        Prikaz.AppendLine("DECLARE @Counter AS INT = 0 ")
        ' The cursor walks the snapshot, not the live table, so rows inserted during the loop are
        ' never fetched. The loop is bounded by the snapshot count, as in the bulk save.
        Prikaz.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Zkopiruj ")
        Prikaz.AppendLine("DECLARE @IDTypyObjednavekStravovani AS INT ")
        Prikaz.AppendLine("DECLARE @IDZdroje AS INT ")
        Prikaz.AppendLine("DECLARE @Zacatek AS DATE ")
        Prikaz.AppendLine("DECLARE @ID AS INT")
        Prikaz.AppendLine("OPEN Kursor ")
        Prikaz.AppendLine("WHILE(@Counter < @Length) ")
        Prikaz.AppendLine("BEGIN ")
        Prikaz.AppendLine("   FETCH NEXT FROM Kursor INTO @ID ")
        Prikaz.AppendLine("   SET @IDTypyObjednavekStravovani = (SELECT IDTypyObjednavekStravovani FROM @Zkopiruj WHERE ID = @ID) ")
        Prikaz.AppendLine("   SET @IDZdroje = (SELECT IDZdroje FROM @Zkopiruj WHERE ID = @ID) ")
        Prikaz.AppendLine("   SET @Zacatek = (SELECT Zacatek FROM @Zkopiruj WHERE ID = @ID)")
        Prikaz.AppendLine("   INSERT INTO TypyProduktuZdroje(IDTypyProduktu, IDTypyObjednavekStravovani, IDZdroje, Zacatek, IDUzivateleZadal, Zadano, Zmenil, Zmeneno) ")
        Prikaz.AppendLine("   OUTPUT inserted.ID INTO @Zmeny ")
        Prikaz.AppendLine("   VALUES(@IDKam, @IDTypyObjednavekStravovani, @IDZdroje, @Zacatek, @Uzivatel, GETDATE(), @Uzivatel, GETDATE()) ")
        Prikaz.AppendLine("   SET @Counter += 1 ")
        Prikaz.AppendLine("END")
        Prikaz.AppendLine("CLOSE Kursor")
        Prikaz.AppendLine("COMMIT TRAN")
        ' This runs after COMMIT but in the same batch, so @Zmeny is still in scope for the
        ' reload.
        Prikaz.AppendLine(TableBasedCollection(Of clsTypProduktuZdroj, Integer).LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM @Zmeny)")
        Dim dt As DataTable = RemoteDB.SQL(Prikaz.ToString)
        TableBasedCollection(Of clsTypProduktuZdroj, Integer).UpdateSharedTable(dt)
    End Sub

    ''' <summary>
    ''' Same as ZkopirovatZRadku, but keyed on order type: the active rows of order type Kam are
    ''' cancelled, and the active rows of Odkud are copied to Kam with their product type, source
    ''' and Zacatek kept.
    ''' </summary>
    Friend Shared Sub ZkopirovatZeSloupce(Odkud As clsTypObjednavekStravovani, ByVal Kam As clsTypObjednavekStravovani)
        Dim Prikaz As New StringBuilder
        Prikaz.AppendLine("BEGIN TRAN")
        Prikaz.AppendLine("DECLARE @Zmeny TABLE (ID INT)")
        Prikaz.AppendLine("DECLARE @IDOdkud AS INT =" & NotNull(Odkud.ID))
        Prikaz.AppendLine("DECLARE @IDKam AS INT =" & NotNull(Kam.ID))
        Prikaz.AppendLine("DECLARE @Uzivatel AS INT =" & NotNull(Logged))
        Prikaz.AppendLine("DECLARE @Zkopiruj TABLE (ID INT, IDTypyProduktu INT, IDZdroje INT, Zacatek DATE)")
        Prikaz.AppendLine("INSERT INTO @Zkopiruj ")
        Prikaz.AppendLine("   SELECT ID, IDTypyProduktu, IDZdroje, Zacatek ")
        Prikaz.AppendLine("   FROM TypyProduktuZdroje ")
        Prikaz.AppendLine("   WHERE IDTypyObjednavekStravovani = @IDOdkud ")
        Prikaz.AppendLine("       AND Zruseno IS NULL ")
        Prikaz.AppendLine("UPDATE TypyProduktuZdroje ")
        Prikaz.AppendLine("SET IDUzivateleZrusil = @Uzivatel, Zruseno = GETDATE(), Zmenil = @Uzivatel, Zmeneno = GETDATE() ")
        Prikaz.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        Prikaz.AppendLine("WHERE IDTypyObjednavekStravovani = @IDKam ")
        Prikaz.AppendLine("   AND Zruseno IS NULL")
        Prikaz.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @Zkopiruj) ")
        Prikaz.AppendLine("DECLARE @Counter AS INT = 0 ")
        Prikaz.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Zkopiruj ")
        Prikaz.AppendLine("DECLARE @IDTypyProduktu AS INT ")
        Prikaz.AppendLine("DECLARE @IDZdroje AS INT ")
        Prikaz.AppendLine("DECLARE @Zacatek AS DATE ")
        Prikaz.AppendLine("DECLARE @ID AS INT")
        Prikaz.AppendLine("OPEN Kursor ")
        Prikaz.AppendLine("WHILE(@Counter < @Length) ")
        Prikaz.AppendLine("BEGIN ")
        Prikaz.AppendLine("   FETCH NEXT FROM Kursor INTO @ID ")
        Prikaz.AppendLine("   SET @IDTypyProduktu = (SELECT IDTypyProduktu FROM @Zkopiruj WHERE ID = @ID) ")
        Prikaz.AppendLine("   SET @IDZdroje = (SELECT IDZdroje FROM @Zkopiruj WHERE ID = @ID) ")
        Prikaz.AppendLine("   SET @Zacatek = (SELECT Zacatek FROM @Zkopiruj WHERE ID = @ID)")
        Prikaz.AppendLine("   INSERT INTO TypyProduktuZdroje(IDTypyProduktu, IDTypyObjednavekStravovani, IDZdroje, Zacatek, IDUzivateleZadal, Zadano, Zmenil, Zmeneno) ")
        Prikaz.AppendLine("   OUTPUT inserted.ID INTO @Zmeny ")
        Prikaz.AppendLine("   VALUES(@IDTypyProduktu, @IDKam, @IDZdroje, @Zacatek, @Uzivatel, GETDATE(), @Uzivatel, GETDATE()) ")
        Prikaz.AppendLine("   SET @Counter += 1 ")
        Prikaz.AppendLine("END")
        Prikaz.AppendLine("CLOSE Kursor")
        Prikaz.AppendLine("COMMIT TRAN")
        Prikaz.AppendLine(TableBasedCollection(Of clsTypProduktuZdroj, Integer).LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM @Zmeny)")
        Dim dt As DataTable = RemoteDB.SQL(Prikaz.ToString)
        ' The returned rows cover both the cancelled and the inserted IDs, so the shared
        ' collection sees the old rows closed and the new ones added.
        TableBasedCollection(Of clsTypProduktuZdroj, Integer).UpdateSharedTable(dt)
    End Sub

#End Region 'Methods

End Class
