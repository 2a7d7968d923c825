' Builds one T-SQL batch that imports requests from the ZadostiImport view in the import/export
' catalog into the Zadosti table, and sends it to the remote database in a single call. Imported
' rows are copied into the temp table #Z and resolved against Poradniky, Klienti and Provozy. Rows
' with an unknown pořadník or client are dropped; the rest either become new requests or update
' matching existing ones field by field. Progress goes to the log identified by @IDLogu through
' PridejTextDoLogu, and each count comes from @@ROWCOUNT, so a log line must directly follow the
' statement it counts.
Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.sys


Partial Public Class HotelDB
    Inherits DBBase

    Friend Shared Sub ImportujZadosti(IDUlohyLogy As Integer)
        Dim SQL As New Text.StringBuilder

        ' The log ID becomes the batch variable @IDLogu, which the PridejTextDoLogu fragments
        ' refer to.
        SQL.AppendLine("DECLARE @IDLogu int=" & clsSQLDatabase.NotNull(IDUlohyLogy))
        SQL.AppendLine(PridejTextDoLogu("'Načítám žádosti z pohledu ZadostiImport.'"))
        ' The NULL INT columns are filled by the UPDATE steps below. Stav is copied as
        ' IDkStavyZadosti so it can be inserted and compared against Zadosti directly.
        SQL.AppendLine("SELECT *, CAST(NULL as INT) as IDKlienti, CAST(NULL as INT) as IDZadosti, CAST(NULL as INT) as IDPoradniky, CAST(NULL as INT) as IDProvozyPrefKolej,CAST(NULL as INT) as IDProvozyNahrKolej, CAST(NULL as INT) as IDProvozyPridKolej,")
        SQL.AppendLine("   Stav AS IDkStavyZadosti")
        SQL.AppendLine("INTO #Z")
        SQL.AppendLine("FROM [" & clsPripojeni.ImportExportCatalog & "].dbo.ZadostiImport")
        SQL.AppendLine(PridejTextDoLogu("'Načteno ' + cast(@@ROWCOUNT as VARCHAR) + ' záznamů.'"))
        SQL.AppendLine("")

        SQL.AppendLine("-- určím pořadník")
        SQL.AppendLine("UPDATE #Z")
        SQL.AppendLine("SET IDPoradniky=P.ID")
        SQL.AppendLine("FROM #Z Z")
        ' Pořadníky are matched by name. A row whose NazevPoradniku matches nothing keeps a NULL
        ' IDPoradniky and is deleted next.
        SQL.AppendLine("INNER JOIN Poradniky P ON P.Nazev=Z.NazevPoradniku")
        SQL.AppendLine("")

        SQL.AppendLine("-- žádosti s neznámým pořadníkem")
        SQL.AppendLine("DELETE FROM #Z")
        SQL.AppendLine("-- OUTPUT deleted.*")
        SQL.AppendLine("WHERE IDPoradniky IS NULL")
        SQL.AppendLine(PridejTextDoLogu("'Z importu bylo vyřazeno ' + cast(@@ROWCOUNT as VARCHAR) + ' žádostí s neznámým pořadníkem.'"))
        SQL.AppendLine("")

        SQL.AppendLine("-- určím klienty")
        SQL.AppendLine("UPDATE #Z")
        SQL.AppendLine("SET IDKlienti=K.ID")
        SQL.AppendLine("FROM #Z Z ")
        ' Clients are matched by IDIS, and only rows with a NULL Zruseno count, so an import row
        ' for a cancelled client is dropped below.
        SQL.AppendLine("INNER JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Klienti K ON K.IDIS=Z.IDIS AND K.Zruseno IS NULL")
        SQL.AppendLine("")

        SQL.AppendLine("-- žádosti s neznámým klientem")
        SQL.AppendLine("DELETE FROM #Z")
        SQL.AppendLine("--OUTPUT deleted.IDIS")
        SQL.AppendLine("WHERE IDKlienti IS NULL")
        SQL.AppendLine(PridejTextDoLogu("'Z importu bylo vyřazeno ' + cast(@@ROWCOUNT as VARCHAR) + ' žádostí s neznámými klienty.'"))

        SQL.AppendLine("-- určím koleje ")
        SQL.AppendLine("UPDATE #Z")
        SQL.AppendLine("SET IDProvozyPrefKolej=P.ID")
        SQL.AppendLine("FROM #Z Z ")
        ' In each of these three updates, rows without a matching non-cancelled Provozy row are
        ' excluded by the inner join and keep their current value.
        SQL.AppendLine("INNER JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Provozy P ON P.ID=Z.IDProvozyPrefKolej AND P.Zruseno IS NULL")
        SQL.AppendLine("")

        SQL.AppendLine("UPDATE #Z")
        SQL.AppendLine("SET IDProvozyNahrKolej=P.ID")
        SQL.AppendLine("FROM #Z Z ")
        SQL.AppendLine("INNER JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Provozy P ON P.ID=Z.IDProvozyNahrKolej AND P.Zruseno IS NULL")
        SQL.AppendLine("")

        SQL.AppendLine("UPDATE #Z")
        SQL.AppendLine("SET IDProvozyPridKolej=P.ID")
        SQL.AppendLine("FROM #Z Z ")
        SQL.AppendLine("INNER JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Provozy P ON P.ID=Z.IDProvozyPridKolej AND P.Zruseno IS NULL")
        SQL.AppendLine("")

        SQL.AppendLine("-- pokusím se najít žádost stejného klienta ve stejném pořadníku (pouze nezrušené žádosti z pořadníku)")
        SQL.AppendLine("UPDATE #Z")
        SQL.AppendLine("SET IDZadosti=ZA.ID")
        SQL.AppendLine("FROM #Z Z ")
        ' Requests in state 'X' are never matched, so a client whose only request in that pořadník
        ' is 'X' gets a new one inserted below.
        SQL.AppendLine("INNER JOIN Zadosti ZA ON ZA.IDKlienti=Z.IDKlienti AND ZA.IDPoradniky=Z.IDPoradniky AND ZA.IDkStavyZadosti<>'X'")
        SQL.AppendLine("")

        SQL.AppendLine("-- vytvořím nové žádosti pro ty, které mají IDZadosti NULL")
        ' The scoring columns start at 0, and Pohlavi is taken from the client. Rows whose state
        ' is 'X' and that have no existing request are not inserted. New IDs are not written back
        ' to #Z, so the updates below only touch requests matched above.
        SQL.AppendLine("INSERT INTO Zadosti (IDPoradniky, IDKlienti, IDProvozyPrefKolej, IDProvozyNahrKolej, IDProvozyPridKolej, DatumPodani, Percentil, KredityCelk, KredityPosl, Prumer, Body, IDkStavyZadosti, Pohlavi, Zmenil, Zmeneno)")
        SQL.AppendLine("SELECT IDPoradniky, IDKlienti, IDProvozyPrefKolej, IDProvozyNahrKolej, IDProvozyPridKolej, DatumPodani, 0, 0, 0, 0, 0, IDkStavyZadosti, K.Pohlavi, -2,GetDate()")
        SQL.AppendLine("FROM #Z Z")
        SQL.AppendLine("INNER JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Klienti K ON K.ID=Z.IDKlienti")
        SQL.AppendLine("WHERE IDZadosti IS NULL AND IDkStavyZadosti<>'X'")
        SQL.AppendLine(PridejTextDoLogu("'Vloženo ' + cast(@@ROWCOUNT as VARCHAR) + ' nových žádostí.'"))
        SQL.AppendLine("")

        SQL.AppendLine("-- postupně updatnu jednotlivé údaje u těch, co mají IDZadosti")
        SQL.AppendLine("UPDATE ZA")
        SQL.AppendLine("SET IDProvozyPridKolej=Z.IDProvozyPridKolej, Zmeneno=GetDate(), Zmenil=-2")
        SQL.AppendLine("FROM Zadosti ZA")
        SQL.AppendLine("INNER JOIN #Z Z ON Z.IDZadosti=ZA.ID")
        SQL.AppendLine("LEFT JOIN Ubytovani U ON U.IDZadosti=ZA.ID AND U.Zruseno IS NULL")
        ' Because a comparison with NULL is unknown, a value on either side that is NULL never
        ' triggers this or the following updates. The additional kolej is left alone while the
        ' request has an uncancelled Ubytovani row.
        SQL.AppendLine("WHERE Z.IDProvozyPridKolej<>ZA.IDProvozyPridKolej AND U.ID IS NULL")
        SQL.AppendLine("")

        SQL.AppendLine("UPDATE ZA")
        SQL.AppendLine("SET IDProvozyPrefKolej=Z.IDProvozyPrefKolej, Zmeneno=GetDate(), Zmenil=-2")
        SQL.AppendLine("FROM Zadosti ZA")
        SQL.AppendLine("INNER JOIN #Z Z ON Z.IDZadosti=ZA.ID")
        SQL.AppendLine("WHERE Z.IDProvozyPrefKolej<>ZA.IDProvozyPrefKolej AND ZA.IDkStavyZadosti<>'U'")
        SQL.AppendLine("")

        SQL.AppendLine("UPDATE ZA")
        SQL.AppendLine("SET IDProvozyNahrKolej=Z.IDProvozyNahrKolej, Zmeneno=GetDate(), Zmenil=-2")
        SQL.AppendLine("FROM Zadosti ZA")
        SQL.AppendLine("INNER JOIN #Z Z ON Z.IDZadosti=ZA.ID")
        SQL.AppendLine("WHERE Z.IDProvozyNahrKolej<>ZA.IDProvozyNahrKolej AND ZA.IDkStavyZadosti<>'U'")
        SQL.AppendLine("")

        ' The state is updated last because the earlier updates test the stored state. A request
        ' moving into 'U' in this run still gets its kolej changes; a request leaving 'U' does
        ' not.
        SQL.AppendLine("UPDATE ZA")
        SQL.AppendLine("SET IDkStavyZadosti=Z.IDkStavyZadosti, Zmeneno=GetDate(), Zmenil=-2")
        SQL.AppendLine("FROM Zadosti ZA")
        SQL.AppendLine("INNER JOIN #Z Z ON Z.IDZadosti=ZA.ID")
        SQL.AppendLine("WHERE Z.IDkStavyZadosti<>ZA.IDkStavyZadosti AND ZA.IDkStavyZadosti<>'U'")
        SQL.AppendLine(PridejTextDoLogu("'Dokončena aktualizace dříve načtených žádostí.'"))

        ' The whole batch runs as one call, which #Z needs because the temp table exists only
        ' within that batch's session.
        HotelDB.RemoteDB.SQL(SQL.ToString)
    End Sub

End Class
