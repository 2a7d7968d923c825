' Builds T-SQL batches as text, with values inlined through clsSQLDatabase.NotNull, and runs them
' on RemoteDB (or LocalDB for the LOC tables) to read, cancel, copy and fill daily menu rows in
' Jidelnicky. Cancelling is done by stamping Zruseno and the user columns rather than deleting,
' and the selecting queries on Jidelnicky skip rows whose Zruseno is set. After a cancellation the
' changed rows are reloaded and merged into the shared clsJidelnicek collection, so the in-memory
' copy follows the database. SeznamID turns comma-separated category lists into numeric IN lists
' for the print and copy queries.
Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Public Class StravovaniDB
    Inherits DBBase

    ''' <summary>
    ''' Obsahuje SQL dotazy a volání stored procedures pro přístup k databázi
    ''' </summary>
    ''' <remarks></remarks>

#Region "Částečné collection"
    ''' <summary>
    ''' Označí všechny produkty z jídelníčku ako zrušené
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub ZrusProduktuuOdZitrka(ByVal Produkt As clsProdukt, ByVal Provoz As sys.clsProvoz, ByVal DobaVydeje As clsDobaVydeje)

        ' The update, its commit and the reload of the changed rows are sent as one batch, so the
        ' reload sees exactly the rows this call touched.
        Dim SQL As New StringBuilder
        SQL.AppendLine("BEGIN TRAN")
        SQL.AppendLine("DECLARE @IDProdukty as INT = " & clsSQLDatabase.NotNull(Produkt.ID))
        SQL.AppendLine("DECLARE @IDProvozu as SMALLINT = " & clsSQLDatabase.NotNull(Provoz.ID))
        SQL.AppendLine("DECLARE @IDDobyVydeje as TINYINT = " & clsSQLDatabase.NotNull(DobaVydeje.ID))
        SQL.AppendLine("DECLARE @Logged as SMALLINT=" & clsSQLDatabase.NotNull(Logged))
        SQL.AppendLine("DECLARE @Zmeneno as TABLE (ID INT)")
        SQL.AppendLine("")

        SQL.AppendLine("UPDATE Jidelnicky")
        SQL.AppendLine("SET IDUzivateleZrusil=@Logged, Zruseno=GETDATE(), Zmenil=@Logged, Zmeneno=GETDATE() ")
        ' The OUTPUT clause collects the ID of every updated row in @Zmeneno, which is the only
        ' link between the update and the reload below.
        SQL.AppendLine("OUTPUT inserted.ID INTO @Zmeneno")
        ' DatumVydeje is compared with the current date and time, so a row stored with today's
        ' date at midnight is not matched and only later days are cancelled.
        SQL.AppendLine("WHERE IDProdukty=@IDProdukty AND IDDobyVydeje=@IDDobyVydeje AND IDProvozy=@IDProvozu AND DatumVydeje>GETDATE()")

        SQL.AppendLine("COMMIT TRAN")

        ' The appended AND requires the generated load command to end in a WHERE condition.
        SQL.AppendLine(TableBasedCollection(Of clsJidelnicek, Integer).LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM @Zmeneno)")

        Dim DT = RemoteDB.SQL(SQL.ToString)

        ' Merges the reloaded rows into the shared clsJidelnicek table so existing objects see the
        ' new Zruseno and Zmenil values.
        TableBasedCollection(Of clsJidelnicek, Integer).UpdateSharedTable(DT)

    End Sub
#End Region

#Region "clsJidelnicekVarianta"
    ''' <summary>
    ''' Lists composite products (JeSlozen = 1) on the venue's uncancelled menu for one date, with
    ''' columns ID, IDProdukty, IDDobyVydeje, product name and serving-time name; returns Nothing
    ''' instead of an empty table, so callers must test for it.
    ''' </summary>
    Friend Shared Function DejVsechnaMenu(ByVal Datum As Date, ByVal ProvozID As Integer) As DataTable

        Dim SQL As New StringBuilder

        SQL.AppendLine("DECLARE @Datum AS DATE =" & clsSQLDatabase.NotNull(Datum))
        SQL.AppendLine("DECLARE @IDProvozy AS INT =" & clsSQLDatabase.NotNull(ProvozID))

        SQL.AppendLine("SELECT J.ID, J.IDProdukty, J.IDDobyVydeje, P.Nazev, D.Nazev ")
        SQL.AppendLine("FROM (SELECT * FROM Produkty WHERE JeSlozen = 1 AND Zruseno IS NULL) AS P ")
        SQL.AppendLine("   INNER JOIN (SELECT * FROM Jidelnicky WHERE Zruseno IS NULL AND DatumVydeje = @Datum AND IDProvozy = @IDProvozy) AS J ")
        SQL.AppendLine("       ON(P.ID = J.IDProdukty) ")
        SQL.AppendLine("   INNER JOIN DobyVydeje D ")
        SQL.AppendLine("       ON(J.IDDobyVydeje = D.ID) ")

        Dim DT = RemoteDB.SQL(SQL.ToString)

        If DT.Rows.Count > 0 Then
            Return DT
        Else : Return Nothing

        End If

    End Function
#End Region

#Region "clsCisloMenuRacionuJidelnicku"
    ''' <summary>
    ''' Returns only ID and Zmeneno of the uncancelled menu rows for one serving time, date and
    ''' venue.
    ''' </summary>
    Friend Shared Function DejJidelnickyNaDnes(ByVal pDobaVydeje As clsDobaVydeje, ByVal pDatum As Date, ByVal pProvoz As sys.clsProvoz) As DataTable

        Dim SQL As New Text.StringBuilder
        SQL.AppendLine("DECLARE @DVydeje as TINYINT = " & clsSQLDatabase.NotNull(pDobaVydeje.ID))
        SQL.AppendLine("DECLARE @Datum as DATE = " & clsSQLDatabase.NotNull(pDatum))
        SQL.AppendLine("DECLARE @Provoz as SMALLINT = " & clsSQLDatabase.NotNull(pProvoz.ID))
        SQL.AppendLine("")
        SQL.AppendLine("SELECT ID, Zmeneno")
        SQL.AppendLine("FROM Jidelnicky J")
        SQL.AppendLine("WHERE Zruseno IS NULL AND IDDobyVydeje=@DVydeje AND IDProvozy=@Provoz AND DatumVydeje=@Datum")

        Dim DT = RemoteDB.SQL(SQL.ToString)
        ' Setting ID as the primary key lets callers look rows up with Rows.Find.
        DT.PrimaryKey = {DT.Columns("ID")}
        Return DT
    End Function

    ''' <summary>
    ''' Smaže současné jídelníčky a nahradí je jídelníčkem z daného přehledu skladu
    ''' </summary>
    ''' <param name="nazevPrehledu">název přehledu ze kterého mají být položky do jídelníčku načteny</param>
    ''' <returns>True pokud se podařilo načíst</returns>
    ''' <remarks></remarks>
    Friend Shared Function DejSkladDoJidelnicku(ByVal nazevPrehledu As String, Optional ByVal Provoz As sys.clsProvoz = Nothing) As Boolean
        ' Despite the summary, the batch only inserts: each stock row with Mnozstvi > 0 is
        ' cross-joined with every DobyVydeje row and dated today, unless the same product, venue,
        ' date and serving time already has an uncancelled row. For example 3 stocked products and
        ' 4 serving times give up to 12 new rows.
        Try

            Dim sql As New Text.StringBuilder
            ' The overview name is used twice, once as a string literal (quotes doubled) and once
            ' as a bracketed table name (closing brackets doubled at the FROM line).
            sql.AppendLine("IF EXISTS(SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='" & Replace(nazevPrehledu, "'", "''") & "')")
            sql.AppendLine("BEGIN")
            sql.AppendLine("   INSERT INTO Jidelnicky (IDProdukty, IDProvozy, DatumVydeje, IDDobyVydeje, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
            sql.AppendLine("   SELECT S.IDProdukty, S.IDProvozy," & clsSQLDatabase.NotNull(Date.Today) & ", D.ID, " & clsSQLDatabase.NotNull(Logged) & ", GETDATE(), " & clsSQLDatabase.NotNull(Logged) & ", GETDATE()")
            sql.AppendLine("   FROM [" & Replace(nazevPrehledu, "]", "]]") & "] S, DobyVydeje D")
            sql.AppendLine("   WHERE Mnozstvi > 0")
            ' With no Provoz, rows for all venues found in the overview are inserted.
            If Provoz IsNot Nothing Then sql.AppendLine("   AND S.IDProvozy = " & clsSQLDatabase.NotNull(Provoz.ID))
            sql.AppendLine("   AND NOT EXISTS(SELECT * FROM Jidelnicky J WHERE J.IDProdukty=S.IDProdukty")
            sql.AppendLine("				AND J.IDProvozy = S.IDProvozy AND J.DatumVydeje = " & clsSQLDatabase.NotNull(Date.Today))
            sql.AppendLine("				AND J.IDDobyVydeje = D.ID AND J.Zruseno IS NULL)")
            ' 1 means the overview table exists, even when nothing was inserted; 0 means it does
            ' not exist, so the function's True reports the table was found.
            sql.AppendLine("   SELECT 1")
            sql.AppendLine("END")
            sql.AppendLine("ELSE BEGIN")
            sql.AppendLine("   SELECT 0")
            sql.AppendLine("END")
            Return RemoteDB.SQL(sql.ToString).Rows(0)(0) = 1
        Catch ex As Exception
            ' The error is logged and then rethrown, so callers still receive the exception.
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' vrací jídelnický na konkrétní den 
    ''' </summary>
    ''' <param name="Datum">Datum pro zobrazení </param>
    ''' <returns>tabulku s aktuálními jídelníčky</returns>
    ''' <remarks></remarks>
    Public Shared Function DejTabulkuProTiskJidelnickuJedenDen(ByVal Datum As Date, ByVal DobaVydeje As clsDobaVydeje, ByVal Provoz As sys.clsProvoz, ByVal FiltKategorii As String, ByVal Gramaz As Boolean, ByVal Vydavane As Boolean, ByVal Jazyk As clsPodporovanyJazyk) As DataTable

        ' Optional columns depend on the arguments: Preklad only when Jazyk is given, Gramaz only
        ' when Gramaz is True, so readers must check which columns exist.
        Dim SQL As New System.Text.StringBuilder

        SQL.AppendLine("")
        SQL.AppendLine("DECLARE @Datum as DATE = " & clsSQLDatabase.NotNull(Datum))
        SQL.AppendLine("DECLARE @IDDobyVydeje as SMALLINT = " & clsSQLDatabase.NotNull(DobaVydeje.ID))
        SQL.AppendLine("DECLARE @IDProvozy as INT =" & clsSQLDatabase.NotNull(Provoz.ID))
        If Jazyk IsNot Nothing Then SQL.AppendLine("DECLARE @IDJazyku SMALLINT =" & clsSQLDatabase.NotNull(Jazyk.ID))
        SQL.AppendLine("SELECT P.ID, P.Nazev, dbo.kf_StromProduktu2ProProdukt(P.ID) as IDStromProduktu ")
        If Jazyk IsNot Nothing Then SQL.AppendLine(", PP.Nazev as Preklad")
        If Gramaz Then SQL.AppendLine(", ISNULL(G.Gramaz, 0) as Gramaz")

        SQL.AppendLine("FROM Jidelnicky J")
        SQL.AppendLine("INNER JOIN Produkty P ON J.IDProdukty = P.ID")
        ' This inner join drops products whose IDStromProduktu has no hierarchy row; its Sort
        ' column drives the ordering.
        SQL.AppendLine("INNER JOIN dbo.StromProduktuHierarchie SPH ON P.IDStromProduktu = SPH.ID")

        If Jazyk IsNot Nothing Then SQL.AppendLine("LEFT JOIN PrekladProduktu PP ON P.ID = PP.IDProdukty AND PP.IDPodporovaneJazyky = @IDJazyku")
        ' Both joins are LEFT, so products without a translation get a null Preklad and those
        ' without a _Gramaz row get 0 through ISNULL.
        If Gramaz Then SQL.AppendLine("LEFT JOIN _Gramaz  G ON G.IDProdukty = P.ID AND G.IDProvozy = @IDProvozy")

        SQL.AppendLine("WHERE J.DatumVydeje = @Datum AND J.IDDobyVydeje = @IDDobyVydeje AND J.IDProvozy = @IDProvozy AND J.Zruseno IS NULL")

        If Vydavane Then SQL.AppendLine("AND J.JeZobrazovano = 1")
        ' FiltKategorii must not be Nothing here; an empty string means no category filter.
        If FiltKategorii.Length > 0 Then SQL.AppendLine("AND P.IDStromProduktu IN (" & SeznamID(FiltKategorii) & ")")


        SQL.AppendLine("ORDER BY SPH.Sort, P.Nazev")
        SQL.AppendLine("")
        SQL.AppendLine("")

        Return RemoteDB.SQL(SQL.ToString)
    End Function


    ''' <summary>
    ''' Copies uncancelled menu rows from one venue, serving time and date to another, stamping the
    ''' logged-in user as creator and changer.
    ''' </summary>
    Friend Shared Sub ZkopirujJidelnicky(ByVal ProvozZ As sys.clsProvoz, ByVal ProvozNa As sys.clsProvoz, ByVal DobaVydejeZ As clsDobaVydeje, ByVal DobaVydejeNa As clsDobaVydeje, ByVal DatumZ As Date, ByVal DatumNa As Date, ByVal Filtrkategorii As String)
        Dim SQL As New System.Text.StringBuilder
        ' The user ID is inlined as is, without NotNull.
        Dim IDUzivateleStr As String = sys.clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID

        SQL.AppendLine("BEGIN TRAN")
        SQL.AppendLine("DECLARE @DatumZ DATE = " & clsSQLDatabase.NotNull(DatumZ))
        SQL.AppendLine("DECLARE @DatumNa DATE = " & clsSQLDatabase.NotNull(DatumNa))
        SQL.AppendLine("DECLARE @IDDobaVydejeZ TINYINT = " & clsSQLDatabase.NotNull(DobaVydejeZ.ID))
        SQL.AppendLine("DECLARE @IDDobaVydejeNa TINYINT = " & clsSQLDatabase.NotNull(DobaVydejeNa.ID))
        SQL.AppendLine("DECLARE @IDProvozZ INT = " & clsSQLDatabase.NotNull(ProvozZ.ID))
        SQL.AppendLine("DECLARE @IDProvozNa INT = " & clsSQLDatabase.NotNull(ProvozNa.ID))
        SQL.AppendLine("DECLARE @IDUzivatele INT = " & IDUzivateleStr)
        SQL.AppendLine("")
        SQL.AppendLine("INSERT INTO Jidelnicky(IDProdukty, IDDobyVydeje, IDProvozy, DatumVydeje, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
        SQL.AppendLine("SELECT J.IDProdukty, @IDDobaVydejeNa, @IDProvozNa, @DatumNa, @IDUzivatele, GETDATE(), @IDUzivatele, GETDATE() ")
        SQL.AppendLine("FROM Jidelnicky J")
        ' Produkty is joined only for the category filter; when a filter is set, rows without a
        ' matching product drop out because their IDStromProduktu is null.
        SQL.AppendLine("LEFT JOIN Produkty P ON P.ID = J.IDProdukty")
        SQL.AppendLine("WHERE J.DatumVydeje = @DatumZ AND J.IDDobyVydeje = @IDDobaVydejeZ AND J.IDProvozy = @IDProvozZ AND J.Zruseno IS NULL")
        ' This subquery does not check Zruseno, so a product already present on the target day
        ' blocks the copy even if that row was cancelled.
        SQL.AppendLine("AND J.IDProdukty NOT IN (SELECT IDProdukty FROM Jidelnicky ")
        SQL.AppendLine("						WHERE DatumVydeje = @DatumNa AND IDDobyVydeje = @IDDobaVydejeNa AND IDProvozy = @IDProvozNa)")
        ' In Visual Basic a Nothing string compares equal to "", so Nothing also means no filter
        ' here.
        If Filtrkategorii <> "" Then SQL.AppendLine("AND P.IDStromProduktu IN ( " & SeznamID(Filtrkategorii) & ")")
        SQL.AppendLine("COMMIT")

        RemoteDB.SQL(SQL.ToString)
    End Sub

    ''' <summary>
    ''' Splits on commas, skips blank entries and re-formats each entry as a Long with invariant
    ''' culture, so the result holds only numbers; for example " 3, 7,,12" gives "3,7,12". A
    ''' non-numeric entry throws FormatException and an out-of-range one OverflowException.
    ''' </summary>
    Private Shared Function SeznamID(ByVal Seznam As String) As String
        Dim IDs As New System.Collections.Generic.List(Of String)
        For Each Cast As String In Seznam.Split(","c)
            If Cast.Trim.Length = 0 Then Continue For
            IDs.Add(Long.Parse(Cast.Trim, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", IDs)
    End Function

    ''' <summary>
    ''' Reads the LOC menu from LocalDB for one date and serving time, with no Zruseno filter.
    ''' </summary>
    Friend Shared Function DejJidelnickyLOCDnes(ByVal Datum As Date, ByVal DobaVydeje As clsLOCDobaVydeje) As DataTable
        Dim SQL As New Text.StringBuilder
        SQL.AppendLine("DECLARE @Datum DATE = " & clsSQLDatabase.NotNull(Datum))
        SQL.AppendLine("DECLARE @DobaVydeje INT = " & clsSQLDatabase.NotNull(DobaVydeje.ID))
        SQL.AppendLine("")
        SQL.AppendLine("SELECT J.ID FROM LOCJidelnicky J ")
        SQL.AppendLine("LEFT JOIN LOCProdukty P ON J.IDLOCProdukty = P.ID")
        SQL.AppendLine("WHERE IDLOCDobyVydeje=@DobaVydeje AND DatumVydeje=@Datum")
        ' The left join keeps menu rows without a matching product, and their null names sort
        ' first.
        SQL.AppendLine("ORDER BY P.Nazev")

        Dim DT = LocalDB.SQL(SQL.ToString)
        ' As above, ID becomes the primary key for lookups with Rows.Find.
        DT.PrimaryKey = {DT.Columns("ID")}
        Return DT
    End Function
End Class
