' Brings a terminal's local SQL Server database up to date from databases on a linked server, and
' reports how far the local clock is off from the server clock. SynchronizaceLocalDBKompletni
' assembles one long T-SQL script split into GO batches, runs it through LocalDB.SQL, then calls
' SynchronizacePlatebAPohledavek and turns the first returned value into a PosunLokalnihoCasu
' result. The script first stores the server time in the session table #ServerovyCas, and every
' later batch reads it back as @NOW. Most sections follow one pattern: read the table's last stamp
' from Synchronizace, copy newer remote rows into a # table, then in one transaction delete the
' matching local rows, insert the ones still active and set the stamp to @NOW. Sections run in the
' order they are appended, and some inserts join on local tables filled by earlier sections, so
' that order matters; LogChyb rows and newer LOCNastaveniVydeju rows are also written back to the
' server.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports cz.solrovan.sys
Imports cz.solrovan.stravovani.StravovaniBusinessObjects


Partial Public Class StravovaniDB
    Inherits DBBase

    ''' <summary>
    ''' Returns the clock skew class, or NepodariloSeZjistit when the script yields no row; any
    ''' failure on the way, including the catalog check below, is logged and reaches the caller only
    ''' as a bare InvalidOperationException.
    ''' </summary>
    Public Shared Function SynchronizaceLocalDBKompletni() As PosunLokalnihoCasu
        Try
            ' dbSystem names the remote catalog for Uzivatele, Provozy, Terminaly, Karty, LogChyb
            ' and the other shared tables; the remaining tables are read from
            ' clsPripojeni.StravovaniCatalog, the same value held in dbSklad.
            Dim dbSklad As String = clsPripojeni.StravovaniCatalog
            Dim dbSystem As String = clsPripojeni.ActualSystemCatalog

            ' ServerName is used both in OPENQUERY and as the first part of four-part names, so it
            ' has to be a linked server defined on the instance the script runs on.
            Dim ServerName As String = clsPripojeni.ActualServerName

            ' This check sits inside the Try, so the exception is logged by the Catch and replaced
            ' there; the caller never sees this message.
            If dbSklad Is Nothing Then
                Throw New Exception("Není zadán název stravovací DB. Synchronizace lokální DB neproběhla.")
            End If

            ' These IDs are numbers written straight into the script text: TerminalID and UserID
            ' end up in the rows copied to the remote LogChyb, and ProvozID limits which
            ' ZamestnanciNaProvozech rows are fetched.
            Dim TerminalID As Integer = Jadro.Terminal.ID
            Dim UserID As Integer = Logged

            Dim ProvozID As Short = Jadro.Terminal.Provoz.ID

            ' The script is one string with GO lines between sections; a T-SQL variable lives only
            ' in its batch, which is why each section declares @NOW and @POSLEDNIZMENA again.
            Dim sql As New StringBuilder()

            ' With XACT_ABORT on, a run-time error inside a section's BEGIN/COMMIT TRANSACTION
            ' rolls the whole transaction back, so that section's Synchronizace stamp is not moved
            ' and the same rows qualify again on the next run.
            sql.AppendLine("SET XACT_ABORT ON")
            sql.AppendLine("")
            sql.AppendLine("DECLARE @NOW AS DATETIME")
            sql.AppendLine("")
            ' OPENQUERY runs GETDATE on the linked server, so @NOW is the server's clock, not the
            ' local one; every stamp written below uses this value.
            sql.AppendLine("SELECT @NOW=ServerTime FROM OPENQUERY([" & ServerName & "],'SELECT GETDATE() AS ServerTime')")
            sql.AppendLine("SELECT @NOW as Cas")
            ' A # table lives for the whole session, so this one row carries the server time
            ' across the GO batches that follow; it is dropped only at the very end of the script.
            sql.AppendLine("INTO #ServerovyCas")
            sql.AppendLine("")
            ' Gives local minus server time counted in minute boundaries crossed, so a local clock
            ' 5 minutes ahead gives 5, one 2 minutes behind gives -2, and 10:00:59 against
            ' 10:01:00 already counts as 1; res.Rows(0)(0) is read as this number further down.
            sql.AppendLine("SELECT DATEDIFF(mi,@NOW,GETDATE())")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("-- pokud se mi nepodari nacist serverovy cas, nema smysl pokracovat dal")
            sql.AppendLine("IF @@ERROR<>0")
            sql.AppendLine("BEGIN")
            sql.AppendLine("   RETURN")
            sql.AppendLine("END")
            sql.AppendLine("")
            sql.AppendLine("")

            'UZIVATELE
            sql.AppendLine("print('Uzivatele')")
            ' Every section starts by re-reading the server time from #ServerovyCas, so all stamps
            ' written in one run are the same instant.
            sql.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
            sql.AppendLine("DECLARE @POSLEDNIZMENA AS DATETIME")
            sql.AppendLine("")
            ' If Synchronizace has no row for the table, @POSLEDNIZMENA stays NULL, every Zmeneno
            ' > NULL test is unknown, nothing is fetched and the stamp UPDATE touches no row, so
            ' that table is never synced until its row exists.
            sql.AppendLine("SELECT @POSLEDNIZMENA = Zmeneno")
            sql.AppendLine("FROM Synchronizace")
            sql.AppendLine("WHERE JmenoTabulky='Uzivatele'")
            sql.AppendLine("")
            'NACTENI UZIVATELU
            sql.AppendLine("SELECT U.*, ISNULL(O.Hodnota, ISNULL(O2.Hodnota, 0)) AS OpravneniKVydeji, ISNULL(O3.Hodnota, ISNULL(O4.Hodnota, 0)) AS ZadavatNulovyOdber")
            sql.AppendLine("INTO #TmpUzivatele")
            sql.AppendLine("FROM [" & ServerName & "].[" & dbSystem & "].[dbo].[Uzivatele] U")
            sql.AppendLine("LEFT JOIN [" & ServerName & "].[" & dbSystem & "].[dbo].[Opravneni] O ON O.IDUzivatele=U.ID AND O.IDPrava=100")
            sql.AppendLine("LEFT JOIN [" & ServerName & "].[" & dbSystem & "].[dbo].[Opravneni] O2 ON O2.IDUzivateleSkupiny=U.IDUzivateleSkupiny AND O2.IDPrava=100")
            sql.AppendLine("LEFT JOIN [" & ServerName & "].[" & dbSystem & "].[dbo].[Opravneni] O3 ON O3.IDUzivatele=U.ID AND O3.IDPrava=181")
            sql.AppendLine("LEFT JOIN [" & ServerName & "].[" & dbSystem & "].[dbo].[Opravneni] O4 ON O4.IDUzivateleSkupiny=U.IDUzivateleSkupiny AND O4.IDPrava=181")
            ' A user is fetched again when the user row or any of the four joined permission rows
            ' changed after the stamp; a NULL Zmeneno from a missing join row just makes that part
            ' of the OR false.
            sql.AppendLine("WHERE U.Zmeneno>@POSLEDNIZMENA OR O.Zmeneno>@POSLEDNIZMENA OR O2.Zmeneno>@POSLEDNIZMENA OR O3.Zmeneno>@POSLEDNIZMENA OR O4.Zmeneno>@POSLEDNIZMENA")
            sql.AppendLine("")
            sql.AppendLine("BEGIN TRANSACTION")
            sql.AppendLine("")
            ' Holds the IDs of the local users actually removed, so their UzivatelePravaKVydeji
            ' rows can still be found after the user rows are gone.
            sql.AppendLine("	DECLARE @deletedIDs TABLE (ID smallint)")
            sql.AppendLine("	")
            ' Delete then insert replaces every fetched user; a user fetched with Zrus other than
            ' 0 is deleted here and skipped by the insert, which is how such users leave the local
            ' table.
            sql.AppendLine("	DELETE LU")
            sql.AppendLine("	OUTPUT deleted.ID INTO @deletedIDs")
            sql.AppendLine("	FROM Uzivatele LU")
            sql.AppendLine("	INNER JOIN #TmpUzivatele TU ON TU.ID=LU.ID")
            sql.AppendLine("")
            sql.AppendLine("	DELETE LUP")
            sql.AppendLine("	FROM UzivatelePravaKVydeji LUP")
            sql.AppendLine("	INNER JOIN @deletedIDs DID ON DID.ID=LUP.IDUzivatele")
            sql.AppendLine("")
            sql.AppendLine("	INSERT INTO Uzivatele (ID, Login, LoginDoIncidentu, IDUzivateleSkupiny, Jmeno, Prijmeni, Passwd, CiselnaRadaUzivatele, Zrus, Email, Funkce, Telefon, ZodpovidaZaDoklady, Zmenil, Zmeneno)")
            sql.AppendLine("	SELECT TU.ID, TU.Login, TU.LoginDoIncidentu, TU.IDUzivateleSkupiny, TU.Jmeno, TU.Prijmeni, TU.Passwd, TU.CiselnaRadaUzivatele,")
            sql.AppendLine("		TU.Zrus, TU.Email, TU.Funkce, TU.Telefon, TU.ZodpovidaZaDoklady, TU.Zmenil, TU.Zmeneno")
            sql.AppendLine("	FROM #TmpUzivatele TU")
            sql.AppendLine("	WHERE TU.Zrus=0 AND NOT EXISTS (SELECT LU.ID")
            sql.AppendLine("									FROM Uzivatele LU")
            sql.AppendLine("									WHERE LU.ID=TU.ID)")
            sql.AppendLine("	")
            ' Rights rows are inserted only for fetched users that are now in the local Uzivatele,
            ' so a user dropped by the Zrus filter gets none.
            sql.AppendLine("	INSERT INTO UzivatelePravaKVydeji (IDUzivatele, OpravneniKVydeji, ZadavatNulovyOdber)")
            sql.AppendLine("	SELECT TU.ID, TU.OpravneniKVydeji, TU.ZadavatNulovyOdber")
            sql.AppendLine("	FROM #TmpUzivatele TU")
            sql.AppendLine("	INNER JOIN Uzivatele LU ON LU.ID=TU.ID")
            sql.AppendLine("")
            ' The stamp becomes the server time read at the start, not the current time, so a row
            ' changed on the server while this run was going has Zmeneno after the stamp and is
            ' fetched next time.
            sql.AppendLine("	UPDATE Synchronizace")
            sql.AppendLine("	SET Zmeneno=@NOW")
            sql.AppendLine("	WHERE JmenoTabulky='Uzivatele'")
            sql.AppendLine("")
            sql.AppendLine("COMMIT TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            ' Each # table is dropped in its own batch after the commit, since it would otherwise
            ' stay alive for the rest of the session.
            sql.AppendLine("DROP TABLE #TmpUzivatele")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")


            'PROVOZY
            sql.AppendLine("print('Provozy')")
            sql.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
            sql.AppendLine("DECLARE @POSLEDNIZMENA AS DATETIME")
            sql.AppendLine("")
            sql.AppendLine("SELECT @POSLEDNIZMENA = Zmeneno")
            sql.AppendLine("FROM Synchronizace")
            sql.AppendLine("WHERE JmenoTabulky='Provozy'")
            sql.AppendLine("")
            'NACTENI PROVOZY
            sql.AppendLine("SELECT *")
            sql.AppendLine("INTO #TmpProvozy")
            sql.AppendLine("FROM [" & ServerName & "].[" & dbSystem & "].[dbo].[Provozy] P")
            sql.AppendLine("WHERE P.Zmeneno>@POSLEDNIZMENA")
            sql.AppendLine("")
            sql.AppendLine("BEGIN TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("	DELETE LP")
            sql.AppendLine("	FROM Provozy LP")
            sql.AppendLine("	INNER JOIN #TmpProvozy TP ON TP.ID=LP.ID")
            sql.AppendLine("")
            sql.AppendLine("	INSERT INTO Provozy (ID, IDProvozySkupina, Provoz, Nazev, IDkTypyProvozu, IDAdresy, Vedouci, Poznamka, Barva, FiktivniBlok, Zmenil, Zmeneno, IDUzivateleZrusil, Zruseno)")
            sql.AppendLine("	SELECT TP.ID, TP.IDProvozySkupina, TP.Provoz, TP.Nazev, TP.IDkTypyProvozu, TP.IDAdresy, TP.Vedouci, TP.Poznamka, TP.Barva, TP.FiktivniBlok, TP.Zmenil, TP.Zmeneno, TP.IDUzivateleZrusil, TP.Zruseno")
            sql.AppendLine("	FROM #TmpProvozy TP")
            ' A fetched Provozy row with Zruseno set is removed locally and not put back, so
            ' Zruseno is NULL in every row this insert writes.
            sql.AppendLine("	WHERE TP.Zruseno IS NULL AND NOT EXISTS (SELECT LP.ID")
            sql.AppendLine("											FROM Provozy LP")
            sql.AppendLine("											WHERE LP.ID=TP.ID)")
            sql.AppendLine("")
            sql.AppendLine("	UPDATE Synchronizace")
            sql.AppendLine("	SET Zmeneno=@NOW")
            sql.AppendLine("	WHERE JmenoTabulky='Provozy'")
            sql.AppendLine("")
            sql.AppendLine("COMMIT TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("DROP TABLE #TmpProvozy")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")

            'TERMINALY
            sql.AppendLine("print('Terminaly')")
            sql.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
            sql.AppendLine("DECLARE @POSLEDNIZMENA AS DATETIME")
            sql.AppendLine("")
            sql.AppendLine("SELECT @POSLEDNIZMENA = Zmeneno")
            sql.AppendLine("FROM Synchronizace")
            sql.AppendLine("WHERE JmenoTabulky='Terminaly'")
            sql.AppendLine("")
            'NACTENI TERMINALU
            sql.AppendLine("SELECT *")
            sql.AppendLine("INTO #TmpTerminaly")
            sql.AppendLine("FROM [" & ServerName & "].[" & dbSystem & "].[dbo].[Terminaly] T")
            sql.AppendLine("WHERE T.Zmeneno>@POSLEDNIZMENA")
            sql.AppendLine("")
            sql.AppendLine("BEGIN TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("	DELETE LT")
            sql.AppendLine("	FROM Terminaly LT")
            sql.AppendLine("	INNER JOIN #TmpTerminaly TT ON TT.ID=LT.ID")
            sql.AppendLine("")
            sql.AppendLine("	INSERT INTO Terminaly (ID, IDProvozy, Nazev, SID, DNSNazev, IDkTypyTerminalu, PortCteckyKaret, UvodniZnakCteckyKaret, UkoncovaciZnakCteckyKaret, PortEuroSupliku,")
            sql.AppendLine("                  PortDispleje, PouzeUctenkovaTiskarna, PripojenPlatebniTerminal, UbytovaniProBloky, VydejStravyNaVratnici, TouchScreen, FiskalniModul, PortCteckyCary,")
            sql.AppendLine("                   LocalDB, OdebiratObjednavky, ZpozdeniPlanovace, PortCteckyDokladu, Audit, ZakazatSyncNahoru, CteckaCarKodu, IDUzivateleZrusil, Zruseno, Zmenil, Zmeneno)")
            sql.AppendLine("	SELECT TT.ID, TT.IDProvozy, TT.Nazev, TT.SID, TT.DNSNazev, TT.IDkTypyTerminalu, TT.PortCteckyKaret, TT.UvodniZnakCteckyKaret, TT.UkoncovaciZnakCteckyKaret, TT.PortEuroSupliku,")
            sql.AppendLine("       TT.PortDispleje, TT.PouzeUctenkovaTiskarna, TT.PripojenPlatebniTerminal, TT.UbytovaniProBloky, TT.VydejStravyNaVratnici, TT.TouchScreen, TT.FiskalniModul, TT.PortCteckyCary, ")
            sql.AppendLine("       TT.LocalDB, TT.OdebiratObjednavky, TT.ZpozdeniPlanovace, TT.PortCteckyDokladu, TT.Audit, TT.ZakazatSyncNahoru, TT.CteckaCarKodu, TT.IDUzivateleZrusil, TT.Zruseno, TT.Zmenil, TT.Zmeneno")
            sql.AppendLine("	FROM #TmpTerminaly TT")
            ' As with Provozy, a Terminaly row with Zruseno set is deleted above and left out
            ' here, even though the Zruseno and IDUzivateleZrusil columns are copied.
            sql.AppendLine("	WHERE TT.Zruseno IS NULL AND NOT EXISTS (SELECT LT.ID")
            sql.AppendLine("											FROM Terminaly LT")
            sql.AppendLine("											WHERE LT.ID=TT.ID)")
            sql.AppendLine("")
            sql.AppendLine("	UPDATE Synchronizace")
            sql.AppendLine("	SET Zmeneno=@NOW")
            sql.AppendLine("	WHERE JmenoTabulky='Terminaly'")
            sql.AppendLine("")
            sql.AppendLine("COMMIT TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("DROP TABLE #TmpTerminaly")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("")

            'PARAMETRY
            sql.AppendLine("print('Parametry')")
            sql.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
            sql.AppendLine("DECLARE @POSLEDNIZMENA AS DATETIME")
            sql.AppendLine("")
            sql.AppendLine("SELECT @POSLEDNIZMENA = Zmeneno")
            sql.AppendLine("FROM Synchronizace")
            sql.AppendLine("WHERE JmenoTabulky='Parametry'")
            sql.AppendLine("")
            'NACTENI PARAMETRY
            sql.AppendLine("SELECT *")
            sql.AppendLine("INTO #TmpParametry")
            sql.AppendLine("FROM [" & ServerName & "].[" & dbSystem & "].[dbo].[Parametry] P")
            sql.AppendLine("WHERE P.Zmeneno>@POSLEDNIZMENA")
            sql.AppendLine("")
            sql.AppendLine("BEGIN TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("	DELETE LP")
            sql.AppendLine("	FROM Parametry LP")
            sql.AppendLine("	INNER JOIN #TmpParametry TP ON TP.ID=LP.ID")
            sql.AppendLine("")
            sql.AppendLine("	INSERT INTO Parametry(ID, Data, Zmenil, Zmeneno)")
            sql.AppendLine("	SELECT TP.ID, TP.Data, TP.Zmenil, TP.Zmeneno")
            sql.AppendLine("	FROM #TmpParametry TP")
            ' Parametry has no cancellation filter: every fetched row is put back, so the delete
            ' and insert together just overwrite the changed rows by ID.
            sql.AppendLine("	WHERE NOT EXISTS (  SELECT LP.ID")
            sql.AppendLine("					    FROM Parametry LP")
            sql.AppendLine("						WHERE LP.ID=TP.ID)")
            sql.AppendLine("")
            sql.AppendLine("	UPDATE Synchronizace")
            sql.AppendLine("	SET Zmeneno=@NOW")
            sql.AppendLine("	WHERE JmenoTabulky='Parametry'")
            sql.AppendLine("")
            sql.AppendLine("COMMIT TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("DROP TABLE #TmpParametry")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("")

            'HODNOTY SAZBY DPH
            sql.AppendLine("print('HodnotySazbyDPH')")
            sql.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
            sql.AppendLine("DECLARE @POSLEDNIZMENA AS DATETIME")
            sql.AppendLine("")
            sql.AppendLine("SELECT @POSLEDNIZMENA = Zmeneno")
            sql.AppendLine("FROM Synchronizace")
            sql.AppendLine("WHERE JmenoTabulky='HodnotySazbyDPH'")
            sql.AppendLine("")
            'NACTENI HODNOTY SAZBY DPH
            sql.AppendLine("SELECT *")
            sql.AppendLine("INTO #TmpHodnotySazbyDPH")
            sql.AppendLine("FROM [" & ServerName & "].[" & dbSystem & "].[dbo].[HodnotySazbyDPH] H")
            sql.AppendLine("WHERE H.Zmeneno>@POSLEDNIZMENA")
            sql.AppendLine("")
            sql.AppendLine("BEGIN TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("	DELETE LH")
            sql.AppendLine("	FROM HodnotySazbyDPH LH")
            sql.AppendLine("	INNER JOIN #TmpHodnotySazbyDPH TH ON TH.ID=LH.ID")
            sql.AppendLine("")
            sql.AppendLine("	INSERT INTO HodnotySazbyDPH(ID, IDkSazbyDPH, Zacatek, Sazba, IDUzivateleZrusil, Zruseno, Zmenil, Zmeneno)")
            sql.AppendLine("	SELECT TH.ID, TH.IDkSazbyDPH, TH.Zacatek, TH.Sazba, TH.IDUzivateleZrusil, TH.Zruseno, TH.Zmenil, TH.Zmeneno")
            sql.AppendLine("	FROM #TmpHodnotySazbyDPH TH")
            ' Unlike Provozy and Terminaly, HodnotySazbyDPH rows with Zruseno set are kept
            ' locally, with Zruseno and IDUzivateleZrusil copied as they are on the server.
            sql.AppendLine("	WHERE NOT EXISTS (  SELECT LH.ID")
            sql.AppendLine("					    FROM HodnotySazbyDPH LH")
            sql.AppendLine("						WHERE LH.ID=TH.ID)")
            sql.AppendLine("")
            sql.AppendLine("	UPDATE Synchronizace")
            sql.AppendLine("	SET Zmeneno=@NOW")
            sql.AppendLine("	WHERE JmenoTabulky='HodnotySazbyDPH'")
            sql.AppendLine("")
            sql.AppendLine("COMMIT TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("DROP TABLE #TmpHodnotySazbyDPH")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("")

            'PŘIPOJENÍ
            sql.AppendLine("print('Pripojeni')")
            sql.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
            sql.AppendLine("DECLARE @POSLEDNIZMENA AS DATETIME")
            sql.AppendLine("")
            sql.AppendLine("SELECT @POSLEDNIZMENA = Zmeneno")
            sql.AppendLine("FROM Synchronizace")
            sql.AppendLine("WHERE JmenoTabulky='Pripojeni'")
            sql.AppendLine("")
            'NACTENI PŘIPOJENÍ
            sql.AppendLine("SELECT *")
            sql.AppendLine("INTO #TmpPripojeni")
            sql.AppendLine("FROM [" & ServerName & "].[" & dbSystem & "].[dbo].[Pripojeni] P")
            ' Only rows that still exist on the server with a newer Zmeneno are fetched, so a row
            ' deleted outright on the server is never removed from the local copy by this section.
            sql.AppendLine("WHERE P.Zmeneno>@POSLEDNIZMENA")
            sql.AppendLine("")
            sql.AppendLine("BEGIN TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("	DELETE LP")
            sql.AppendLine("	FROM Pripojeni LP")
            sql.AppendLine("	INNER JOIN #TmpPripojeni TP ON TP.ID=LP.ID")
            sql.AppendLine("")
            sql.AppendLine("	INSERT INTO Pripojeni(ID, Param, Test, Value, Zmenil, Zmeneno)")
            sql.AppendLine("	SELECT TP.ID, TP.Param, TP.Test, TP.Value, TP.Zmenil, TP.Zmeneno")
            sql.AppendLine("	FROM #TmpPripojeni TP")
            sql.AppendLine("	WHERE NOT EXISTS (  SELECT LP.ID")
            sql.AppendLine("					    FROM Pripojeni LP")
            sql.AppendLine("						WHERE LP.ID=TP.ID)")
            sql.AppendLine("")
            sql.AppendLine("	UPDATE Synchronizace")
            sql.AppendLine("	SET Zmeneno=@NOW")
            sql.AppendLine("	WHERE JmenoTabulky='Pripojeni'")
            sql.AppendLine("")
            sql.AppendLine("COMMIT TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("DROP TABLE #TmpPripojeni")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("")

            'MODULY
            sql.AppendLine("print('Moduly')")
            sql.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
            sql.AppendLine("DECLARE @POSLEDNIZMENA AS DATETIME")
            sql.AppendLine("")
            sql.AppendLine("SELECT @POSLEDNIZMENA = Zmeneno")
            sql.AppendLine("FROM Synchronizace")
            sql.AppendLine("WHERE JmenoTabulky='Moduly'")
            sql.AppendLine("")
            'NACTENI MODULY
            sql.AppendLine("SELECT *")
            sql.AppendLine("INTO #TmpModuly")
            sql.AppendLine("FROM [" & ServerName & "].[" & dbSystem & "].[dbo].[Moduly] M")
            sql.AppendLine("WHERE M.Zmeneno>@POSLEDNIZMENA")
            sql.AppendLine("")
            sql.AppendLine("BEGIN TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("	DELETE LM")
            sql.AppendLine("	FROM Moduly LM")
            sql.AppendLine("	INNER JOIN #TmpModuly TM ON TM.ID=LM.ID")
            sql.AppendLine("")
            sql.AppendLine("	INSERT INTO Moduly(ID, Nazev, DLL, Instalovan, Skryty, CRC, Staly, Zmenil, Zmeneno)")
            sql.AppendLine("	SELECT TM.ID, TM.Nazev, TM.DLL, TM.Instalovan, TM.Skryty, TM.CRC, TM.Staly, TM.Zmenil, TM.Zmeneno")
            sql.AppendLine("	FROM #TmpModuly TM")
            sql.AppendLine("	WHERE NOT EXISTS (  SELECT LM.ID")
            sql.AppendLine("					    FROM Moduly LM")
            sql.AppendLine("						WHERE LM.ID=TM.ID)")
            sql.AppendLine("")
            sql.AppendLine("	UPDATE Synchronizace")
            sql.AppendLine("	SET Zmeneno=@NOW")
            sql.AppendLine("	WHERE JmenoTabulky='Moduly'")
            sql.AppendLine("")
            sql.AppendLine("COMMIT TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("DROP TABLE #TmpModuly")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")

            ' The text from DejSkriptKontoAOmezeni is spliced in here, so its batches run after
            ' Moduly and before Karty and can read the same #ServerovyCas.
            sql.Append(DejSkriptKontoAOmezeni())

            'KARTY
            sql.AppendLine("print('Karty')")
            sql.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
            sql.AppendLine("DECLARE @POSLEDNIZMENA AS DATETIME")
            sql.AppendLine("")
            sql.AppendLine("SELECT @POSLEDNIZMENA = Zmeneno")
            sql.AppendLine("FROM Synchronizace")
            sql.AppendLine("WHERE JmenoTabulky='LOCKarty'")
            sql.AppendLine("")
            'NACTENI KARET
            sql.AppendLine("SELECT K.ID, K.IDKlienti, K.IDFirmy, K.CisloKarty, K.CisloCipu, K.Zruseno, CASE WHEN K.Blokovano=1 THEN 0 ")
            sql.AppendLine("																			WHEN K.Zacatek<=@NOW AND (K.Konec IS NULL OR K.Konec>@NOW) THEN 1")
            sql.AppendLine("																			ELSE 0  END AS JePlatna")
            sql.AppendLine("INTO #TmpKarty")
            sql.AppendLine("FROM [" & ServerName & "].[" & dbSystem & "].[dbo].[Karty] K")
            ' Only cards that have a chip number are fetched. A card whose start or end has come
            ' since the last run is fetched too, so that JePlatna is worked out again.
            sql.AppendLine("WHERE (K.Zmeneno>@POSLEDNIZMENA OR K.Zacatek>@POSLEDNIZMENA AND K.Zacatek<=@NOW OR K.Konec>@POSLEDNIZMENA AND K.Konec<=@NOW) AND K.CisloCipu IS NOT NULL")
            sql.AppendLine("")
            sql.AppendLine("BEGIN TRANSACTION")
            sql.AppendLine("")
            ' Blocked or expired cards are not removed but rewritten with JePlatna 0, while a card
            ' with Zruseno set is removed by this delete and left out of the insert.
            sql.AppendLine("	DELETE LK")
            sql.AppendLine("	FROM LOCKarty LK")
            sql.AppendLine("	INNER JOIN #TmpKarty TK ON TK.ID=LK.ID")
            sql.AppendLine("")
            sql.AppendLine("	INSERT INTO LOCKarty(ID, IDLOCKlienti, IDFirmy, CisloKarty, CisloCipu, JePlatna)")
            sql.AppendLine("	SELECT TK.ID, TK.IDKlienti, TK.IDFirmy, TK.CisloKarty, TK.CisloCipu, JePlatna ")
            sql.AppendLine("	FROM #TmpKarty TK")
            ' A card is inserted only if its client already exists in LOCKlienti. The stamp still
            ' moves on, so a card skipped here is fetched again only after its own Zmeneno
            ' changes or its start or end comes.
            sql.AppendLine("	INNER JOIN LOCKlienti LKL ON LKL.ID=TK.IDKlienti")
            sql.AppendLine("	WHERE NOT EXISTS (	SELECT LK.ID")
            sql.AppendLine("												FROM LOCKarty LK")
            sql.AppendLine("												WHERE LK.ID=TK.ID)")
            sql.AppendLine("       AND TK.CisloCipu IS NOT NULL AND TK.Zruseno IS NULL")
            sql.AppendLine("")
            sql.AppendLine("	UPDATE Synchronizace")
            sql.AppendLine("	SET Zmeneno=@NOW")
            sql.AppendLine("	WHERE JmenoTabulky='LOCKarty'")
            sql.AppendLine("")
            sql.AppendLine("COMMIT TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("DROP TABLE #TmpKarty")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")

            ' TYPY OBJEDNAVEK STRAVOVANI
            sql.AppendLine("print('Typy objednavek stravovani')")
            sql.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
            sql.AppendLine("DECLARE @POSLEDNIZMENA AS DATETIME")
            sql.AppendLine("")
            sql.AppendLine("SELECT @POSLEDNIZMENA = Zmeneno")
            sql.AppendLine("FROM Synchronizace")
            sql.AppendLine("WHERE JmenoTabulky='LOCTypyObjednavekStravovani'")
            sql.AppendLine("")
            sql.AppendLine("SELECT TOS.ID, TOS.Zkratka, TOS.Nazev, TOS.Zruseno")
            sql.AppendLine("INTO #TmpTypyObjednavekStravovani")
            ' TypyObjednavekStravovani is read from the StravovaniCatalog database, not from
            ' dbSystem, and only ID, Zkratka, Nazev and Zruseno are fetched.
            sql.AppendLine("FROM [" & ServerName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].[TypyObjednavekStravovani] TOS")
            sql.AppendLine("WHERE TOS.Zmeneno > @POSLEDNIZMENA")
            sql.AppendLine("")
            sql.AppendLine("BEGIN TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("	DELETE LTOS")
            sql.AppendLine("	FROM LOCTypyObjednavekStravovani LTOS")
            sql.AppendLine("	INNER JOIN #TmpTypyObjednavekStravovani TTOS ON TTOS.ID=LTOS.ID")
            sql.AppendLine("")
            sql.AppendLine("	INSERT INTO LOCTypyObjednavekStravovani(ID, Zkratka, Nazev)")
            sql.AppendLine("	SELECT TTOS.ID, TTOS.Zkratka, TTOS.Nazev")
            sql.AppendLine("	FROM #TmpTypyObjednavekStravovani TTOS")
            sql.AppendLine("	WHERE TTOS.Zruseno IS NULL AND NOT EXISTS (	SELECT LTOS.ID")
            sql.AppendLine("												FROM LOCTypyObjednavekStravovani LTOS")
            sql.AppendLine("												WHERE LTOS.ID=TTOS.ID)")
            sql.AppendLine("")
            sql.AppendLine("	UPDATE Synchronizace")
            sql.AppendLine("	SET Zmeneno=@NOW")
            sql.AppendLine("	WHERE JmenoTabulky='LOCTypyObjednavekStravovani'")
            sql.AppendLine("")
            sql.AppendLine("COMMIT TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("DROP TABLE #TmpTypyObjednavekStravovani")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            'OBJEDNAVKY STRAVOVANI
            sql.AppendLine("print('Objednávky stravování')")
            sql.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
            sql.AppendLine("DECLARE @POSLEDNIZMENA AS DATETIME")
            sql.AppendLine("")
            sql.AppendLine("SELECT @POSLEDNIZMENA = Zmeneno")
            sql.AppendLine("FROM Synchronizace")
            sql.AppendLine("WHERE JmenoTabulky='LOCObjednavkyStravovani'")
            sql.AppendLine("")
            ' Popis, Zacatek, Konec and SrazetZeMzdy come from the joined Objednavky row in the
            ' dbSystem catalog, so a change to either table refetches the row, and an
            ' ObjednavkyStravovani row with no matching Objednavky row is never fetched.
            sql.AppendLine("SELECT OS.ID, OS.IDObjednavky, OS.IDCeniky, OS.IDTypyObjednavekStravovani, OS.Zkratka, O.Popis, O.Zacatek, O.Konec, OS.BezKaret, OS.IDTypyKaret, OS.PodleFirmy, OS.PouzitSeznamKaret, O.SrazetZeMzdy, OS.Zruseno")
            sql.AppendLine("INTO #TmpObjednavkyStravovani")
            sql.AppendLine("FROM [" & ServerName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].[ObjednavkyStravovani] OS")
            sql.AppendLine("INNER JOIN [" & ServerName & "].[" & dbSystem & "].[dbo].[Objednavky] O ON O.ID=OS.IDObjednavky")
            sql.AppendLine("WHERE OS.Zmeneno > @POSLEDNIZMENA OR O.Zmeneno > @POSLEDNIZMENA")
            sql.AppendLine("")
            sql.AppendLine("BEGIN TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("	DELETE LOS")
            sql.AppendLine("	FROM LOCObjednavkyStravovani LOS")
            sql.AppendLine("	INNER JOIN #TmpObjednavkyStravovani TOS ON TOS.ID=LOS.ID")
            sql.AppendLine("")
            sql.AppendLine("	INSERT INTO LOCObjednavkyStravovani(ID, IDObjednavky, IDCeniky, IDLOCTypyObjednavekStravovani, Zkratka, Popis, Zacatek, Konec, BezKaret, IDTypyKaret, PodleFirmy, PouzitSeznamKaret, SrazetZeMzdy)")
            sql.AppendLine("	SELECT TOS.ID, TOS.IDObjednavky, TOS.IDCeniky, TOS.IDTypyObjednavekStravovani, TOS.Zkratka, TOS.Popis, TOS.Zacatek, TOS.Konec, TOS.BezKaret, TOS.IDTypyKaret, TOS.PodleFirmy, TOS.PouzitSeznamKaret, TOS.SrazetZeMzdy")
            sql.AppendLine("	FROM #TmpObjednavkyStravovani TOS")
            ' A row is inserted only if its type exists in LOCTypyObjednavekStravovani, which the
            ' previous section has just updated; a row whose type is missing is skipped while the
            ' stamp still moves on.
            sql.AppendLine("	INNER JOIN LOCTypyObjednavekStravovani LTOS ON LTOS.ID=TOS.IDTypyObjednavekStravovani")
            sql.AppendLine("	WHERE TOS.Zruseno IS NULL AND NOT EXISTS (	SELECT LOS.ID")
            sql.AppendLine("												FROM LOCObjednavkyStravovani LOS")
            sql.AppendLine("												WHERE LOS.ID=TOS.ID)")
            sql.AppendLine("")
            sql.AppendLine("	UPDATE Synchronizace")
            sql.AppendLine("	SET Zmeneno=@NOW")
            sql.AppendLine("	WHERE JmenoTabulky='LOCObjednavkyStravovani'")
            sql.AppendLine("")
            sql.AppendLine("COMMIT TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("DROP TABLE #TmpObjednavkyStravovani")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            ' SPOCTENE OBJEDNAVKY KARET
            sql.AppendLine("print('Spoctene objednavky karet')")
            sql.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
            sql.AppendLine("DECLARE @POSLEDNIZMENA AS DATETIME")
            sql.AppendLine("")
            sql.AppendLine("SELECT @POSLEDNIZMENA = Zmeneno")
            sql.AppendLine("FROM Synchronizace")
            sql.AppendLine("WHERE JmenoTabulky='LOCSpocteneObjednavkyKaret'")
            sql.AppendLine("")
            sql.AppendLine("SELECT SOK.ID, SOK.IDKarty, SOK.IDObjednavkyStravovani, SOK.PlatiOd")
            sql.AppendLine("INTO #TmpSpocteneObjednavkyKaret")
            sql.AppendLine("FROM [" & ServerName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].[SpocteneObjednavkyKaret] SOK")
            ' Every row of a card is fetched when any of its rows changed or reached its PlatiOd
            ' since the last run, so the delete by card below is followed by the card's whole
            ' current set.
            sql.AppendLine("WHERE SOK.IDKarty IN (SELECT IDKarty FROM [" & ServerName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].[SpocteneObjednavkyKaret] WHERE Zmeneno > @POSLEDNIZMENA OR PlatiOd > @POSLEDNIZMENA AND PlatiOd <= @NOW)")
            sql.AppendLine("")
            sql.AppendLine("BEGIN TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("	DELETE LSOK")
            sql.AppendLine("	FROM LOCSpocteneObjednavkyKaret LSOK")
            ' Local rows are removed by card, not by ID, so rows a card no longer has on the
            ' server disappear along with the ones that are rewritten.
            sql.AppendLine("	INNER JOIN #TmpSpocteneObjednavkyKaret TSOK ON TSOK.IDKarty=LSOK.IDLOCKarty")
            sql.AppendLine("")
            sql.AppendLine("	INSERT INTO LOCSpocteneObjednavkyKaret(ID, IDLOCKarty, IDLOCObjednavkyStravovani)")
            sql.AppendLine("	SELECT TSOK.ID, TSOK.IDKarty, TSOK.IDObjednavkyStravovani")
            sql.AppendLine("	FROM #TmpSpocteneObjednavkyKaret TSOK")
            sql.AppendLine("	INNER JOIN LOCKarty LK ON LK.ID=TSOK.IDKarty")
            sql.AppendLine("	INNER JOIN LOCObjednavkyStravovani LOS ON LOS.ID=TSOK.IDObjednavkyStravovani")
            ' Of a card's fetched rows only those carrying the card's latest PlatiOd not after
            ' GETDATE() are kept: with PlatiOd on day 1, day 10 and day 20 and today day 15, only
            ' the day 10 rows are inserted; the card and the order must also exist locally.
            sql.AppendLine("   INNER JOIN (SELECT IDKarty, MAX(PlatiOd) as PlatiOd FROM  [" & ServerName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].[SpocteneObjednavkyKaret] SOK")
            sql.AppendLine("               WHERE PlatiOd <= GETDATE() GROUP BY IDKarty) AS SOK ON SOK.IDKarty = TSOK.IDKarty AND SOK.PlatiOd = TSOK.PlatiOd")
            sql.AppendLine("	WHERE NOT EXISTS (	SELECT LSOK.ID")
            sql.AppendLine("						FROM LOCSpocteneObjednavkyKaret LSOK")
            sql.AppendLine("						WHERE LSOK.ID=TSOK.ID)")
            sql.AppendLine("")
            sql.AppendLine("	UPDATE Synchronizace")
            sql.AppendLine("	SET Zmeneno=@NOW")
            sql.AppendLine("	WHERE JmenoTabulky='LOCSpocteneObjednavkyKaret'")
            sql.AppendLine("")
            sql.AppendLine("COMMIT TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("DROP TABLE #TmpSpocteneObjednavkyKaret")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")

            ' DejSkriptJidelnicekSync's text runs here, after the card and order sections and
            ' before the LogChyb upload and the LOCKatalogObjednavek section, which joins on
            ' LOCJidelnicky.
            sql.Append(DejSkriptJidelnicekSync())


            'LOG CHYB
            sql.AppendLine("print('Log chyb')")
            ' This section pushes data up instead of down and has no BEGIN TRANSACTION, so each
            ' statement stands on its own.
            sql.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
            sql.AppendLine("")
            sql.AppendLine("	 ")
            ' Local LogChyb rows are written into the server's LogChyb through the four-part
            ' linked name.
            sql.AppendLine("	 INSERT INTO [" & ServerName & "].[" & dbSystem & "].[dbo].[LogChyb]")
            sql.AppendLine("	 (Typ, Popis, Stack, Poznamka, IDTerminaly, IDUzivateleZadal, Zadano, Zmenil)")
            ' The select list maps by position: local Zmenil becomes IDUzivateleZadal, local
            ' Zmeneno becomes Zadano and UserID becomes Zmenil on the server, while TerminalID
            ' fills IDTerminaly for every row.
            sql.AppendLine("	 SELECT Typ, Popis, Stack, Poznamka, " & TerminalID & ", Zmenil, Zmeneno," & UserID)
            sql.AppendLine("	 FROM LogChyb LLCH")
            sql.AppendLine("	 WHERE LLCH.Zmeneno < @NOW AND LLCH.JePreneseno=0")
            sql.AppendLine("")
            ' The UPDATE repeats the INSERT's filter, so the rows just sent are marked
            ' JePreneseno=1 and are not sent again on the next run.
            sql.AppendLine("	 UPDATE LogChyb")
            sql.AppendLine("	 SET JePreneseno=1")
            sql.AppendLine("	 WHERE Zmeneno < @NOW AND JePreneseno=0")
            sql.AppendLine("	 ")
            ' DATEDIFF(day) counts midnight boundaries: a row from day 1 is deleted when @NOW is
            ' on day 9 (8 > 7) but kept on day 8, and rows not yet sent are never deleted here.
            sql.AppendLine("	 DELETE LLCH")
            sql.AppendLine("	 FROM LogChyb LLCH")
            sql.AppendLine("	 WHERE DATEDIFF(day,Zmeneno,@NOW)>7 AND JePreneseno=1 ")
            sql.AppendLine("")
            ' The LogChyb stamp is set here, but this section never reads it back.
            sql.AppendLine("	UPDATE Synchronizace")
            sql.AppendLine("	SET Zmeneno=@NOW")
            sql.AppendLine("	WHERE JmenoTabulky='LogChyb'")
            sql.AppendLine("")
            sql.AppendLine("")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            'ZAMESTNANCI NA PROVOZECH
            sql.AppendLine("print('ZamestnanciNaProvozech')")
            sql.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
            sql.AppendLine("DECLARE @POSLEDNIZMENA AS DATETIME")
            sql.AppendLine("")
            sql.AppendLine("SELECT @POSLEDNIZMENA = Zmeneno")
            sql.AppendLine("FROM Synchronizace")
            sql.AppendLine("WHERE JmenoTabulky='LOCZamestnanciNaProvozech'")
            sql.AppendLine("")
            sql.AppendLine("SELECT Z.ID, Z.IDKlienti, Z.Zruseno")
            sql.AppendLine("INTO #TmpZamestnanciNaProvozech")
            sql.AppendLine("FROM [" & ServerName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].[ZamestnanciNaProvozech] Z")
            ' ProvozID narrows the fetch to rows whose IDProvozy equals Jadro.Terminal.Provoz.ID,
            ' so LOCZamestnanciNaProvozech only gets rows for the terminal's own Provoz from this
            ' method.
            sql.AppendLine("WHERE Z.Zmeneno > @POSLEDNIZMENA AND Z.IDProvozy=" & ProvozID)
            sql.AppendLine("")
            sql.AppendLine("BEGIN TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("	DELETE LZ")
            sql.AppendLine("	FROM LOCZamestnanciNaProvozech LZ")
            sql.AppendLine("	INNER JOIN #TmpZamestnanciNaProvozech TZ ON TZ.ID=LZ.ID")
            sql.AppendLine("")
            sql.AppendLine("	INSERT INTO LOCZamestnanciNaProvozech(ID, IDLOCKlienti)")
            sql.AppendLine("	SELECT TZ.ID, TZ.IDKlienti")
            sql.AppendLine("	FROM #TmpZamestnanciNaProvozech TZ")
            sql.AppendLine("	WHERE TZ.Zruseno IS NULL AND NOT EXISTS (	SELECT LZ.ID")
            sql.AppendLine("												FROM LOCZamestnanciNaProvozech LZ")
            sql.AppendLine("												WHERE LZ.ID=TZ.ID)")
            sql.AppendLine("")
            sql.AppendLine("	UPDATE Synchronizace")
            sql.AppendLine("	SET Zmeneno=@NOW")
            sql.AppendLine("	WHERE JmenoTabulky='LOCZamestnanciNaProvozech'")
            sql.AppendLine("")
            sql.AppendLine("COMMIT TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("DROP TABLE #TmpZamestnanciNaProvozech")
            sql.AppendLine("")
            sql.AppendLine("GO")

            'NASTAVENI VYDEJU
            sql.AppendLine("print('NastaveniVydeju')")
            sql.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
            sql.AppendLine("DECLARE @POSLEDNIZMENA AS DATETIME")
            sql.AppendLine("")
            sql.AppendLine("SELECT @POSLEDNIZMENA = Zmeneno")
            sql.AppendLine("FROM Synchronizace")
            sql.AppendLine("WHERE JmenoTabulky='LOCNastaveniVydeju'")
            sql.AppendLine("")
            sql.AppendLine("")
            ' Local edits go up before anything comes down: a remote NastaveniVydejeUzivatelu row
            ' older than its LOCNastaveniVydeju row is overwritten with the local values, Zmeneno
            ' included; doing the pull first could replace the newer local row with the older
            ' server one.
            sql.AppendLine("	 UPDATE NV")
            sql.AppendLine("	 SET PRadku=LNV.PRadku, PSloupcu=LNV.PSloupcu, PStranek=LNV.PStranek, Buben=LNV.Buben, Nadpisy=LNV.Nadpisy, Rozsah=LNV.Rozsah, Zalozky=LNV.Zalozky,")
            sql.AppendLine("        Stranky=LNV.Stranky, Zalamovani=LNV.Zalamovani, Rotace=LNV.Rotace, ViceMenu=LNV.ViceMenu, Markovani=LNV.Markovani, Cislovani=LNV.Cislovani,")
            sql.AppendLine("        Zvyrazneni=LNV.Zvyrazneni, BarevneSchema=LNV.BarevneSchema, ObjPolozek = LNV.ObjPolozek, ObjRefresh=LNV.ObjRefresh, ObjRotace=LNV.ObjRotace, ObjVolna=LNV.ObjVolna, ObjBarevneSchema=LNV.ObjBarevneSchema, Zmenil=LNV.Zmenil, Zmeneno=LNV.Zmeneno")
            sql.AppendLine("	 FROM [" & ServerName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].[NastaveniVydejeUzivatelu] NV")
            sql.AppendLine("    INNER JOIN LOCNastaveniVydeju LNV ON LNV.ID=NV.ID")
            ' Rows with equal Zmeneno on both sides are left alone, and this UPDATE runs outside
            ' the transaction below.
            sql.AppendLine("	 WHERE NV.Zmeneno < LNV.Zmeneno")
            sql.AppendLine("")
            sql.AppendLine("")
            ' Because the push copied the local Zmeneno to the server, a pushed row newer than the
            ' stamp is fetched straight back here and rewritten locally with the same values.
            sql.AppendLine("SELECT *")
            sql.AppendLine("INTO #TmpNastaveniVydeju")
            sql.AppendLine("FROM [" & ServerName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].[NastaveniVydejeUzivatelu] NV")
            sql.AppendLine("WHERE NV.Zmeneno > @POSLEDNIZMENA ")
            sql.AppendLine("")
            sql.AppendLine("BEGIN TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("	DELETE LNV")
            sql.AppendLine("	FROM LOCNastaveniVydeju LNV")
            sql.AppendLine("	INNER JOIN #TmpNastaveniVydeju TNV ON TNV.ID=LNV.ID")
            sql.AppendLine("")
            ' TNV.IDUzivatele goes into IDLOCUzivatele; there is no cancellation filter, so every
            ' fetched row is reinserted.
            sql.AppendLine("	INSERT INTO LOCNastaveniVydeju(ID, IDLOCUzivatele, PRadku, PSloupcu, PStranek, Buben, Nadpisy, Rozsah, Zalozky, Stranky, Zalamovani, Rotace, ViceMenu, Markovani, Cislovani, Zvyrazneni, BarevneSchema, ObjPolozek, ObjRefresh, ObjRotace, ObjVolna,ObjBarevneSchema, Zmenil, Zmeneno)")
            sql.AppendLine("	SELECT TNV.ID, TNV.IDUzivatele, TNV.PRadku, TNV.PSloupcu, TNV.PStranek, TNV.Buben, TNV.Nadpisy, TNV.Rozsah, TNV.Zalozky, TNV.Stranky, TNV.Zalamovani, TNV.Rotace, TNV.ViceMenu, TNV.Markovani, TNV.Cislovani, TNV.Zvyrazneni, TNV.BarevneSchema, TNV.ObjPolozek, TNV.ObjRefresh, TNV.ObjRotace, TNV.ObjVolna, TNV.ObjBarevneSchema, TNV.Zmenil, TNV.Zmeneno")
            sql.AppendLine("	FROM #TmpNastaveniVydeju TNV")
            sql.AppendLine("	WHERE NOT EXISTS (	SELECT LNV.ID")
            sql.AppendLine("						FROM LOCNastaveniVydeju LNV")
            sql.AppendLine("						WHERE LNV.ID=TNV.ID)")
            sql.AppendLine("")
            sql.AppendLine("	UPDATE Synchronizace")
            sql.AppendLine("	SET Zmeneno=@NOW")
            sql.AppendLine("	WHERE JmenoTabulky='LOCNastaveniVydeju'")
            sql.AppendLine("")
            sql.AppendLine("COMMIT TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("DROP TABLE #TmpNastaveniVydeju")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")

            'KATALOG OBJEDNÁVEK
            sql.AppendLine("print('Katalog objednavek')")
            sql.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
            sql.AppendLine("DECLARE @POSLEDNIZMENA AS DATETIME")
            sql.AppendLine("")
            sql.AppendLine("SELECT @POSLEDNIZMENA = Zmeneno")
            sql.AppendLine("FROM Synchronizace")
            sql.AppendLine("WHERE JmenoTabulky='LOCKatalogObjednavek'")
            sql.AppendLine("")
            'NACTENI Katalog objednavek
            sql.AppendLine("SELECT KO.ID, KO.IDJidelnicky, KO.CisloOkna, KO.MaximalniPocet, KO.Zruseno")
            sql.AppendLine("INTO #TmpKatalogObjednavek")
            sql.AppendLine("FROM [" & ServerName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].[KatalogObjednavek] KO")
            sql.AppendLine("WHERE KO.Zmeneno > @POSLEDNIZMENA")
            sql.AppendLine("")
            sql.AppendLine("BEGIN TRANSACTION")
            sql.AppendLine("")
            ' Runs on every sync, not only when something was fetched: any LOCKatalogObjednavek
            ' row whose IDLOCJidelnicky has no LOCJidelnicky row is removed first.
            sql.AppendLine("   DELETE LKO")
            sql.AppendLine("   FROM LOCKatalogObjednavek LKO")
            sql.AppendLine("   WHERE NOT EXISTS (SELECT LKO.ID FROM LOCJidelnicky LJ WHERE LKO.IDLOCJidelnicky=LJ.ID)")
            sql.AppendLine("")
            sql.AppendLine("	DELETE LKO")
            sql.AppendLine("	FROM LOCKatalogObjednavek LKO")
            sql.AppendLine("	INNER JOIN #TmpKatalogObjednavek TKO ON TKO.ID=LKO.ID")
            sql.AppendLine("")
            sql.AppendLine("	INSERT INTO LOCKatalogObjednavek(ID, IDLOCJidelnicky, CisloOkna, MaximalniPocet)")
            sql.AppendLine("	SELECT  TKO.ID, TKO.IDJidelnicky, TKO.CisloOkna, TKO.MaximalniPocet")
            sql.AppendLine("	FROM #TmpKatalogObjednavek TKO")
            ' A row is inserted only if its IDJidelnicky exists in LOCJidelnicky; a skipped row is
            ' fetched again only when its Zmeneno moves past the new stamp.
            sql.AppendLine("	INNER JOIN LOCJidelnicky LJ ON LJ.ID=TKO.IDJidelnicky")
            sql.AppendLine("	WHERE TKO.Zruseno IS NULL AND NOT EXISTS (	SELECT LKO.ID")
            sql.AppendLine("						                FROM LOCKatalogObjednavek LKO")
            sql.AppendLine("						                WHERE LKO.ID=TKO.ID)")
            sql.AppendLine("")
            sql.AppendLine("	UPDATE Synchronizace")
            sql.AppendLine("	SET Zmeneno=@NOW")
            sql.AppendLine("	WHERE JmenoTabulky='LOCKatalogObjednavek'")
            sql.AppendLine("")
            sql.AppendLine("COMMIT TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("DROP TABLE #TmpKatalogObjednavek")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            'OBJEDNAVKY JEDNORAZOVE
            sql.Append(DejSkriptObjednavkyJednorazove())

            'RUCNI POHLEDAVKY
            sql.AppendLine("print('RucniPohledavky')")
            sql.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
            sql.AppendLine("DECLARE @POSLEDNIZMENA AS DATETIME")
            sql.AppendLine("")
            sql.AppendLine("SELECT @POSLEDNIZMENA = Zmeneno")
            sql.AppendLine("FROM Synchronizace")
            sql.AppendLine("WHERE JmenoTabulky='LOCRucniPohledavky'")
            sql.AppendLine("")
            sql.AppendLine("SELECT RP.ID, RP.Zkratka, RP.Popis, RP.IDZdroje, RP.IDkSazbyDPH, RP.Castka, RP.ProcentoZNabijeneCastky, RP.NabijeciDialogVychoziStav, RP.NabijeciDialog")
            sql.AppendLine("INTO #TmpRucniPohledavky")
            ' Read through clsPripojeni.ActualSystemCatalog, the same catalog as dbSystem; no
            ' Zruseno column is fetched for these rows.
            sql.AppendLine("FROM [" & ServerName & "].[" & clsPripojeni.ActualSystemCatalog & "].[dbo].[RucniPohledavky] RP")
            sql.AppendLine("WHERE RP.Zmeneno > @POSLEDNIZMENA")
            sql.AppendLine("")
            sql.AppendLine("BEGIN TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("")
            sql.AppendLine("	DELETE LRP")
            sql.AppendLine("	FROM LOCRucniPohledavky LRP")
            sql.AppendLine("	INNER JOIN #TmpRucniPohledavky TRP ON TRP.ID=LRP.ID")
            sql.AppendLine("")
            sql.AppendLine("	INSERT INTO LOCRucniPohledavky(ID, Zkratka, Popis, ZdrojeID, IDkSazbyDPH, Castka, ProcentoZNabijeneCastky, VychoziStav)")
            ' Columns are renamed on the way: IDZdroje goes into ZdrojeID and
            ' NabijeciDialogVychoziStav into VychoziStav.
            sql.AppendLine("	SELECT  TRP.ID, TRP.Zkratka, TRP.Popis, TRP.IDZdroje, TRP.IDkSazbyDPH, TRP.Castka, TRP.ProcentoZNabijeneCastky, NabijeciDialogVychoziStav")
            sql.AppendLine("	FROM #TmpRucniPohledavky TRP")
            ' Only rows with NabijeciDialog = 1 are kept; a fetched row whose NabijeciDialog is no
            ' longer 1 is deleted locally and not put back.
            sql.AppendLine("	WHERE TRP.NabijeciDialog = 1 AND  NOT EXISTS (	SELECT LRP.ID")
            sql.AppendLine("						FROM LOCRucniPohledavky LRP")
            sql.AppendLine("						 WHERE LRP.ID=TRP.ID)")
            sql.AppendLine("")
            sql.AppendLine("	UPDATE Synchronizace")
            sql.AppendLine("	SET Zmeneno=@NOW")
            sql.AppendLine("	WHERE JmenoTabulky='LOCRucniPohledavky'")
            sql.AppendLine("")
            sql.AppendLine("COMMIT TRANSACTION")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")
            sql.AppendLine("DROP TABLE #TmpRucniPohledavky")
            sql.AppendLine("")
            sql.AppendLine("GO")
            sql.AppendLine("")


            sql.AppendLine("")
            ' Dropped without a trailing GO, as part of the last batch.
            sql.AppendLine("DROP TABLE #ServerovyCas")

            ' The whole script goes to LocalDB.SQL in one call, and its result is read below as
            ' the skew in minutes.
            Dim res As DataTable = LocalDB.SQL(sql.ToString())

            ' Runs after the script and before the skew is classified; an exception thrown from it
            ' also ends in the Catch below, so the skew is then lost.
            SynchronizacePlatebAPohledavek(30)

            ' A Nothing or empty res gives NepodariloSeZjistit instead of a skew class.
            If Not res Is Nothing AndAlso res.Rows.Count > 0 Then
                ' CDbl on a DBNull throws InvalidCastException, so a NULL difference, as when @NOW
                ' stayed NULL, ends in the Catch, not in NepodariloSeZjistit.
                Dim skew As Double = CDbl(res.Rows(0)(0))

                ' Bounds are inclusive: -1 to 1 gives DoMinuty, -3 to 3 gives DoTriMinut, so -2
                ' gives DoTriMinut and 4 or -4 gives ViceNezTriMinuty.
                If skew <= 1 And skew >= -1 Then Return PosunLokalnihoCasu.DoMinuty
                If skew <= 3 And skew >= -3 Then Return PosunLokalnihoCasu.DoTriMinut
                Return PosunLokalnihoCasu.ViceNezTriMinuty
            End If

            Return PosunLokalnihoCasu.NepodariloSeZjistit
        Catch ex As System.Exception
            ' The original exception is only logged; the new InvalidOperationException carries no
            ' message and no inner exception.
            common.clsLogError.LogError(ex)
            Throw New System.InvalidOperationException
        End Try

    End Function

End Class
