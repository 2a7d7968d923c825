' Copies locally recorded payments, withdrawals with receivables, composite issues and passages
' from the terminal's local database into the Sync tables of the main system database over a
' linked server, then has the server process them, and builds a script that pulls one-off orders
' back down. SynchronizacePlatebAPohledavek drives the flow. Under one lock it runs InsertDoSync,
' which copies unsent rows and flags them. Under a second lock it calls SyncToSystem, which
' executes the server procedure, and then orders are synchronized. The consecutive failure counter
' clsVydej.PoocetPokusu is shared by every call within the application.
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports System.Text

Partial Public Class StravovaniDB : Inherits DBBase

#Region "Methods"
    ''' <summary>
    ''' Jednosměrně zapíše plaby a pohledávky z lokální DB nahoru do hlavní databáze. Výchozí čas timeoutu je 5 min.
    ''' </summary>
    ''' <param name="TimeOut"></param>
    ''' <remarks></remarks>
    Public Shared Sub SynchronizacePlatebAPohledavek(Optional ByVal TimeOut As Integer = 5)
        ' ZakazatSyncNahoru is nullable, and If(..., False) treats Nothing as "not disabled", so
        ' the upload runs unless the flag is explicitly True.
        If Not If(Jadro.Terminal.ZakazatSyncNahoru, False) Then
            Dim ted = Date.Now
            'Zamkneme pouzteni v ramec jedne aplikace a nedovolime mu zparazovat sync. Pouziti pro to, aby v pripade, ze dojde ke snaze o vlozeni do te same DB ze dvou ruznych zarizeni, nedoslo zbytecne ke zdrzeni vice jak omezeni
            SyncLock clsVydej.SynchronizaceFirstLock
                clsVydej.PoocetPokusu += 1
                'jako prve vlozime veskere zmeny do sync tabulek
                Try
                    InsertDoSync(ted)
                Catch ex As Exception
                    ' When InsertDoSync fails and fewer than 10 attempts are counted, the whole
                    ' sub returns, skipping SyncToSystem and order sync. For example, failures 1
                    ' through 9 exit here. The 10th failure is logged, falls through, resets the
                    ' counter and continues as if it had succeeded.
                    clsLogError.LogError(ex) 'v pripade, ze byl pokus, vse logujeme
                    'Pokud se dostaneme v ramci jedne aplikace na 10 nezdarenou synchronizaci, tak timeoutovane ukoncime synchronizaci. Nemelo ved k tomu dojit
                    If clsVydej.PoocetPokusu < 10 Then Exit Sub
                End Try
                ' Reached after a success or after the tenth failure, so the next failure count
                ' starts again from 1.
                clsVydej.PoocetPokusu = 0
            End SyncLock

            'A samotny sync
            SyncLock clsVydej.SynchronizaceLock
                Try
                    ' A fresh timestamp is taken because waiting on the second lock may have taken
                    ' time.
                    ted = Date.Now()
                    SyncToSystem(ted, TimeOut)
                Catch ex As Exception
                    ' Errors from the server-side step are only logged, so order synchronization
                    ' below still runs.
                    clsLogError.LogError(ex) 'tohle nechme na pozadi vseho a jenom logujme x.x.
                End Try
            End SyncLock
            'a samotna synchronizace objednavek
            SynchronizujObjednavky()
        End If
    End Sub

    ''' <summary>
    ''' Builds one T-SQL batch and runs it on the local database. Every INSERT targets a four-part
    ''' linked-server name built from the current connection settings. Each INSERT is followed by an
    ''' UPDATE that flags the same rows. Cleanup of old rows comes last.
    ''' </summary>
    Friend Shared Sub InsertDoSync(ByVal Cas As DateTime)
        Dim CatalogName = clsPripojeni.StravovaniCatalog
        Dim SystemCatalogName = clsPripojeni.ActualSystemCatalog
        Dim ServName = clsPripojeni.ActualServerName
        ' Raised before any SQL runs; the caller logs it and counts it as a failed attempt.
        If CatalogName Is Nothing Then Throw New Exception("Není zadán název stravovací DB. Synchronizace lokální DB neproběhla.")

        Dim IDTerminaly As Integer = DBBase.Jadro.Terminal.ID
        Dim Logged As Integer = DBBase.Logged
        Dim IDProvozy As Int16 = DBBase.Jadro.Terminal.Provoz.ID

        Dim query As New StringBuilder()

        ' @NOW is fixed once for the whole batch, so each INSERT and its matching UPDATE use the
        ' same cutoff. Rows stamped later stay unsent until the next run.
        query.AppendLine("   DECLARE @NOW as DATETIME =getdate()")
        query.AppendLine("")
        query.AppendLine("")

        'transakce z Plateb
        query.AppendLine("	 INSERT INTO [" & ServName & "].[" & SystemCatalogName & "].[dbo].[SyncPlatby](ID, IDKlienti, IDTypyKont, IDKarty, TypSluzby, Zkratka, Popis, Castka, IDkZpusobyPlatby, KartaRucne, Vlozeno, Uhrazeno, CasSynchronizace, IDTerminaly)")
        ' Local IDs are mapped onto the server's ID columns. The terminal ID is embedded as a
        ' literal through NotNull.
        query.AppendLine("	 SELECT ID, IDLOCKlienti, TypyKontID, IDLOCKarty, TypSluzby, Zkratka, Popis, Castka, IDkZpusobyPlatby, KartaRucne, Vlozeno, Uhrazeno, @NOW, " & clsSQLDatabase.NotNull(IDTerminaly))
        query.AppendLine("	 FROM LOCPlatby LP")
        query.AppendLine("	 WHERE LP.Vlozeno <= @NOW AND LP.JePreneseno=0")
        query.AppendLine("")
        'Neustale aktualizoval Lokální plaby, jako přenesené, uplně na konci tady chci právě přenosy označit za přenesené
        query.AppendLine("	 UPDATE LOCPlatby")
        query.AppendLine("	 SET JePreneseno=1")
        query.AppendLine("	 WHERE Vlozeno <= @NOW AND JePreneseno=0")
        query.AppendLine("")
        'Odbery
        query.AppendLine("   INSERT INTO [" & ServName & "].[" & SystemCatalogName & "].[dbo].[SyncOdberyAPohledavky]")
        query.AppendLine("           (ID, IDProdukty, IDKlienti, IDKarty, IDObjednavky, IDObjednavkyStravovani, IDOdbery, IDPruchody, IDOmezeni, DatumOdberu, TypSluzby,")
        query.AppendLine("           Zkratka, Popis, IDZdroje, Mnozstvi, CastkaHotove, CastkaFaktura, DUZP, SazbaDPH, KartaRucne, Zmenil, Vlozeno, IDTypKontaUhrazeno,")
        query.AppendLine("           JenomOdber, CasSynchronizace, IDUzivateleZadal, IDTerminaly )")
        ' The LEFT JOIN supplies IDObjednavky from the local meal order and leaves it NULL for
        ' withdrawals without one. Zmenil and IDUzivateleZadal both take the logged-in user, and
        ' Vlozeno takes DatumOdberu.
        query.AppendLine("	 SELECT LOAP.PohledavkyID, LOAP.IDLOCProdukty, LOAP.IDLOCKlienti, LOAP.IDLOCKarty, LOS.IDObjednavky, LOAP.IDLOCObjednavkyStravovani, LOAP.ID, LOAP.IDLOCPruchody, LOAP.IDOmezeni, LOAP.DatumOdberu,")
        query.AppendLine("           LOAP.TypSluzby, LOAP.Zkratka, LOAP.Popis, LOAP.ZdrojeID, LOAP.Mnozstvi, LOAP.CastkaHotove, LOAP.CastkaFaktura, LOAP.DUZP, LOAP.SazbaDPH, LOAP.KartaRucne, " & clsSQLDatabase.NotNull(DBBase.Logged) & ", LOAP.DatumOdberu, LOAP.IDTypKontaUhrazeno,")
        query.AppendLine("           LOAP.JenomOdber, @NOW, " & clsSQLDatabase.NotNull(DBBase.Logged) & ", " & clsSQLDatabase.NotNull(IDTerminaly))
        query.AppendLine("	 FROM LOCOdberyAPohledavky LOAP")
        query.AppendLine("	 LEFT JOIN LOCObjednavkyStravovani LOS ON LOS.ID=LOAP.IDLOCObjednavkyStravovani")
        query.AppendLine("	 WHERE LOAP.DatumOdberu <= @NOW AND LOAP.JePreneseno=0")
        query.AppendLine("")
        query.AppendLine("")
        query.AppendLine("	 UPDATE LOCOdberyAPohledavky")
        query.AppendLine("	 SET JePreneseno=1")
        query.AppendLine("	 WHERE DatumOdberu <= @NOW AND JePreneseno=0")
        query.AppendLine("")
        query.AppendLine("")
        'Složené výdeje
        query.AppendLine("	 INSERT INTO [" & ServName & "].[" & SystemCatalogName & "].[dbo].[SyncSlozeneVydeje](ID, IDOdbery, IDProdukty, Zmenil, Zmeneno, CasSynchronizace, IDTerminaly)")
        ' Composite issues have no date of their own. They are selected by their parent
        ' withdrawal's DatumOdberu but flagged with their own JePreneseno.
        query.AppendLine("	 SELECT LSV.ID, LSV.IDLOCOdbery, LSV.IDLOCProdukty, " & Logged & ", @NOW, @NOW, " & clsSQLDatabase.NotNull(IDTerminaly))
        query.AppendLine("	 FROM LOCSlozeneVydeje LSV")
        query.AppendLine("	 INNER JOIN LOCOdberyAPohledavky LOAP ON LOAP.ID=LSV.IDLOCOdbery")
        query.AppendLine("	 WHERE LOAP.DatumOdberu <= @NOW AND LSV.JePreneseno=0")
        query.AppendLine("")
        query.AppendLine("")
        query.AppendLine("	 UPDATE LSV")
        query.AppendLine("	 SET LSV.JePreneseno=1")
        query.AppendLine("	 FROM LOCSlozeneVydeje LSV")
        query.AppendLine("	 INNER JOIN LOCOdberyAPohledavky LOAP ON LOAP.ID=LSV.IDLOCOdbery")
        query.AppendLine("	 WHERE LOAP.DatumOdberu <= @NOW AND LSV.JePreneseno=0")
        query.AppendLine("")
        query.AppendLine("")
        query.AppendLine("	 --A jeste synchronizace pruchodu")
        query.AppendLine("	 INSERT INTO [" & ServName & "].[" & SystemCatalogName & "].[dbo].[SyncPruchody]")
        query.AppendLine("	 (ID, IDKlienti, DatumPruchodu, Zmenil, IDTerminaly, CasSynchronizace)")
        ' Passages use the same insert-then-flag pattern with DatumPruchodu as the cutoff.
        query.AppendLine("	 SELECT ID, IDLOCKlienti, DatumPruchodu, " & Logged & ", " & IDTerminaly & " , @NOW")
        query.AppendLine("	 FROM LOCPruchody LP")
        query.AppendLine("	 WHERE LP.DatumPruchodu <= @NOW AND LP.JePreneseno=0")
        query.AppendLine("")
        query.AppendLine("	 UPDATE LOCPruchody")
        query.AppendLine("	 SET JePreneseno=1")
        query.AppendLine("	 WHERE DatumPruchodu <= @NOW AND JePreneseno=0")

        query.AppendLine("")
        query.AppendLine("")
        'A na zaver odstranime veskeré zaznamy z lokální DB, kterym koncilo datum splatnosti o 2 týdny
        query.AppendLine("--smazu prenesene zaznamy, ktere jsou starsi nez 14 dni")
        'plaby
        query.AppendLine("	 DELETE LP")
        query.AppendLine("	 FROM LOCPlatby LP")
        query.AppendLine("	 WHERE JePreneseno=1 AND  DATEDIFF(day, Vlozeno, @NOW) > 14")
        query.AppendLine("")
        'slozene vydeje
        'prehozene poradi pro to, abych neztratil slozene vydeje, pokud prectu na zaklade jejich odberu nejdriv odbery a pak v tom vnorenem dotazu jsou uz smazane odbery
        query.AppendLine("	 DELETE LSV")
        query.AppendLine("	 FROM LOCSlozeneVydeje LSV")
        query.AppendLine("	 INNER JOIN LOCOdberyAPohledavky LOAP ON LOAP.ID=LSV.IDLOCOdbery")
        query.AppendLine("	 WHERE LSV.JePreneseno=1 AND  DATEDIFF(day, LOAP.DatumOdberu, @NOW) > 14")
        query.AppendLine("")
        'odbery
        query.AppendLine("	 DELETE LOAP")
        query.AppendLine("	 FROM LOCOdberyAPohledavky LOAP")
        query.AppendLine("	 WHERE JePreneseno=1 AND  DATEDIFF(day, DatumOdberu, @NOW) > 14")
        query.AppendLine("")
        'Pruchody
        query.AppendLine("	 DELETE LP")
        query.AppendLine("	 FROM LOCPruchody LP")
        query.AppendLine("	 WHERE JePreneseno=1 AND  DATEDIFF(day, DatumPruchodu, @NOW) > 14")

        query.AppendLine("")
        query.AppendLine("")
        query.AppendLine("")
        ' The whole text goes to the local database as a single batch with the XActAbort option
        ' set.
        LocalDB.SQL(query.ToString, New clsSQLDatabase.QueryParams() With {.XActAbort = True})
    End Sub

    ''' <summary>
    ''' Makes the main system database merge the uploaded Sync rows by executing
    ''' VlozPlatbyAPohledavkyZeSync over the linked server. Each call uses a new GUID. The
    ''' configured TimeOut is passed to the query.
    ''' </summary>
    Friend Shared Sub SyncToSystem(Cas As Date, TimeOut As Integer)
        Dim IDTerminaly As Integer = DBBase.Jadro.Terminal.ID
        Dim SystemCatalogName = clsPripojeni.ActualSystemCatalog
        Dim Logged As Integer = DBBase.Logged
        Dim ServName = clsPripojeni.ActualServerName
        Dim IDProvozu As Int16 = DBBase.Jadro.Terminal.Provoz.ID

        Dim idvydeje As Guid = Guid.NewGuid
        ' The checksum input is built from the GUID in uppercase "D" format, then the terminal ID,
        ' then the UTC time shifted back five minutes and cut to the hour, then a constant suffix.
        ' For example, at 10:03 UTC the shift gives 09:58, so the hour part ends in " 09".
        Dim chsumstring = idvydeje.ToString("D").ToUpper & IDTerminaly & DateTime.UtcNow.AddMinutes(-5).ToString("yyyy-MM-dd HH") & "SYNC_SECRET_PLACEHOLDER"

        Dim query As New StringBuilder()

        query.AppendLine("   DECLARE @NOW as DATETIME = GETDATE() ")
        query.AppendLine("")
        query.AppendLine("")
        query.AppendLine("")

        ' SHA1str output is written after 0x as a binary literal, so it must be hex text. The same
        ' GUID, terminal ID and @NOW are passed as separate parameters.
        query.AppendLine("EXEC [" & ServName & "].[" & SystemCatalogName & "].[dbo].[VlozPlatbyAPohledavkyZeSync] " & clsSQLDatabase.NotNull(idvydeje) & ", " & IDTerminaly & ", " & IDProvozu & ", " & Logged & ", @NOW, 0x" & cz.solrovan.common.clsSifrovani.SHA1str(chsumstring))
        query.AppendLine("")

        LocalDB.SQL(query.ToString(), New clsSQLDatabase.QueryParams() With {.XActAbort = True, .TimeOut = TimeOut})

    End Sub

    ''' <summary>
    ''' Returns a T-SQL script that first pushes today's local pickups of one-off orders to the
    ''' stravovani database. It then refreshes LOCObjednavkyJednorazove from the server for this
    ''' provoz, covering the next five days. The script does not run itself.
    ''' </summary>
    Private Shared Function DejSkriptObjednavkyJednorazove() As String
        Dim Query As New StringBuilder()
        Dim ServName = clsPripojeni.ActualServerName

        Dim IDTerminaly As Int16 = DBBase.Jadro.Terminal.ID
        Dim IDProvozu As Int16 = DBBase.Jadro.Terminal.Provoz.ID


        Dim Logged As Integer = DBBase.Logged
        Query.AppendLine("print('Objednavky jednorazove')")
        ' The script expects a temp table #ServerovyCas to exist already in the same session; @NOW
        ' is read from it.
        Query.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
        Query.AppendLine("DECLARE @POSLEDNIZMENA AS DATETIME")
        Query.AppendLine("DECLARE @IDProvozy INT = " & clsSQLDatabase.NotNull(IDProvozu))
        Query.AppendLine("")
        ' When Synchronizace has no row for this table, @POSLEDNIZMENA stays NULL. DATEDIFF then
        ' yields NULL, and the ELSE branch does a full reload.
        Query.AppendLine("SELECT @POSLEDNIZMENA = Zmeneno")
        Query.AppendLine("FROM Synchronizace")
        Query.AppendLine("WHERE JmenoTabulky='LOCObjednavkyJednorazove'")
        Query.AppendLine("")
        Query.AppendLine("")
        ' Everything up to the final END runs only if the local catalog has menus dated from five
        ' days ago onward.
        Query.AppendLine("IF EXISTS (SELECT LKO.ID FROM LOCKatalogObjednavek LKO")
        Query.AppendLine("                   INNER JOIN LOCJidelnicky LJ ON LKO.IDLOCJidelnicky = LJ.ID")
        Query.AppendLine("                   WHERE LJ.DatumVydeje >= DATEADD(d, -5 ,CAST(GetDate() as DATE)))")
        Query.AppendLine("BEGIN")
        Query.AppendLine("   ")
        Query.AppendLine("")
        Query.AppendLine("")
        Query.AppendLine("")
        ' Sends back pickups recorded locally for today's menu where the server still shows
        ' Odebrano as NULL, so a server value is never overwritten.
        Query.AppendLine("	 INSERT INTO [" & ServName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].[SyncObjednavkyJednorazove] (ID, Odebrano, Zmenil, Zmeneno, IDTerminaly)")
        Query.AppendLine("	 SELECT LOJ.ID, LOJ.Odebrano, " & Logged & ", @NOW, " & IDTerminaly)
        Query.AppendLine("	 FROM [" & ServName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].[ObjednavkyJednorazove] OJ")
        Query.AppendLine("    INNER JOIN (SELECT LO.* FROM LOCObjednavkyJednorazove LO")
        Query.AppendLine("				INNER JOIN LOCKatalogObjednavek LKO ON LKO.ID = LO.IDLOCKatalogObjednavek")
        Query.AppendLine("				INNER JOIN LOCJidelnicky LJ ON LJ.ID = LKO.IDLOCJidelnicky")
        Query.AppendLine("				WHERE LJ.DatumVydeje = CONVERT(DATE, @NOW, 120)")
        Query.AppendLine("				 )LOJ ON LOJ.ID=OJ.ID")
        Query.AppendLine("	 WHERE OJ.Odebrano IS NULL AND LOJ.Odebrano IS NOT NULL")
        Query.AppendLine("")

        Query.AppendLine("EXEC [" & ServName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].[SynchronizujObjednavkyJednorazove] " & IDTerminaly)
        Query.AppendLine("")


        Query.AppendLine("")
        Query.AppendLine("")
        Query.AppendLine("CREATE TABLE #TmpObjednavkyJednorazove(ID INT, IDKatalogObjednavek INT, IDPohledavky UNIQUEIDENTIFIER, IDKlienti INT, IDOmezeni SMALLINT, Objednano DATETIME, Odebrano DATETIME, VlozenoDoBurzy DATETIME, Zruseno DATETIME)")
        Query.AppendLine("")
        ' A run on the same day as the last sync fetches only orders changed since then. Otherwise
        ' the whole window is fetched. For example, a last change at 23:50 yesterday and a run at
        ' 00:10 today give DATEDIFF 1, so a full reload happens.
        Query.AppendLine("IF DATEDIFF(day, @POSLEDNIZMENA, @NOW) = 0 ")
        Query.AppendLine("BEGIN")
        Query.AppendLine("INSERT INTO #TmpObjednavkyJednorazove")
        Query.AppendLine("SELECT OJ.ID, OJ.IDKatalogObjednavek, OJ.IDPohledavky, OJ.IDKlienti, OJ.IDOmezeni, OJ.Objednano, OJ.Odebrano, OJ.VlozenoDoBurzy,  OJ.Zruseno")
        Query.AppendLine("FROM [" & ServName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].[ObjednavkyJednorazove] OJ")
        Query.AppendLine("INNER JOIN [" & ServName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].KatalogObjednavek KO ON KO.ID = OJ.IDKatalogObjednavek")
        Query.AppendLine("INNER JOIN [" & ServName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].Jidelnicky J ON J.ID = KO.IDJidelnicky")
        ' The window runs from today's date to five days ahead. Orders already picked up are
        ' included only if the pickup was today.
        Query.AppendLine("WHERE J.IDProvozy = @IDProvozy AND J.DatumVydeje BETWEEN CONVERT(DATE,@NOW,120) AND DATEADD(d, 5, @NOW) AND OJ.Zmeneno > @POSLEDNIZMENA AND (OJ.Odebrano IS NULL OR DATEDIFF(day,OJ.Odebrano, @NOW)=0)")
        Query.AppendLine("END")
        Query.AppendLine("ELSE")
        Query.AppendLine("BEGIN")
        Query.AppendLine("INSERT INTO #TmpObjednavkyJednorazove")
        Query.AppendLine("SELECT OJ.ID, OJ.IDKatalogObjednavek, OJ.IDPohledavky, OJ.IDKlienti, OJ.IDOmezeni, OJ.Objednano, OJ.Odebrano, OJ.VlozenoDoBurzy,  OJ.Zruseno")
        Query.AppendLine("FROM [" & ServName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].[ObjednavkyJednorazove] OJ")
        Query.AppendLine("INNER JOIN [" & ServName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].KatalogObjednavek KO ON KO.ID = OJ.IDKatalogObjednavek")
        Query.AppendLine("INNER JOIN [" & ServName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].Jidelnicky J ON J.ID = KO.IDJidelnicky")
        Query.AppendLine("WHERE J.IDProvozy = @IDProvozy AND J.DatumVydeje BETWEEN CONVERT(DATE,@NOW,120) AND DATEADD(d, 5, @NOW) AND (OJ.Odebrano IS NULL OR DATEDIFF(day,OJ.Odebrano, @NOW)=0)")
        Query.AppendLine("")
        Query.AppendLine("END")
        Query.AppendLine("")
        ' The deletes, the reinsert and the marker update commit together, so the marker never
        ' advances without the matching rows.
        Query.AppendLine("BEGIN TRANSACTION")
        Query.AppendLine("")
        ' Removes local orders whose catalog entry or menu no longer exists locally.
        Query.AppendLine("   DELETE LOJ")
        Query.AppendLine("   FROM LOCObjednavkyJednorazove LOJ")
        Query.AppendLine("   LEFT JOIN LOCKatalogObjednavek LKO ON LKO.ID = LOJ.IDLOCKatalogObjednavek")
        Query.AppendLine("   LEFT JOIN LOCJidelnicky LJ ON LJ.ID = LKO.IDLOCJidelnicky")
        Query.AppendLine("   WHERE LJ.ID IS NULL")
        Query.AppendLine("")

        ' Fetched orders are deleted and reinserted rather than updated in place.
        Query.AppendLine("	DELETE LOJ")
        Query.AppendLine("	FROM LOCObjednavkyJednorazove LOJ")
        Query.AppendLine("	INNER JOIN #TmpObjednavkyJednorazove TOJ ON TOJ.ID=LOJ.ID")
        Query.AppendLine("")
        ' Only orders that are not cancelled and whose catalog entry, menu and client exist
        ' locally are reinserted. A cancelled order deleted above therefore disappears from the
        ' local table.
        Query.AppendLine("	INSERT INTO LOCObjednavkyJednorazove(ID, IDLOCKatalogObjednavek, PohledavkyID, IDLOCKlienti, IDOmezeni, Objednano, Odebrano ,VlozenoDoBurzy)")
        Query.AppendLine("	SELECT TOJ.ID, TOJ.IDKatalogObjednavek, TOJ.IDPohledavky, TOJ.IDKlienti, TOJ.IDOmezeni, TOJ.Objednano, TOJ.Odebrano ,TOJ.VlozenoDoBurzy")
        Query.AppendLine("	FROM #TmpObjednavkyJednorazove TOJ")
        Query.AppendLine("	INNER JOIN LOCKatalogObjednavek LKO ON LKO.ID=TOJ.IDKatalogObjednavek")
        Query.AppendLine("   INNER JOIN LOCJidelnicky J ON J.ID=LKO.IDLOCJidelnicky")
        ' NOLOCK reads the local client table without taking shared locks, so uncommitted client
        ' rows can be matched.
        Query.AppendLine("	INNER JOIN LOCKlienti LK WITH (NOLOCK) ON LK.ID=TOJ.IDKlienti")
        Query.AppendLine("	WHERE TOJ.Zruseno IS NULL AND NOT EXISTS (	SELECT LOJ.ID")
        Query.AppendLine("												FROM LOCObjednavkyJednorazove LOJ")
        Query.AppendLine("												WHERE LOJ.ID=TOJ.ID)")
        Query.AppendLine("       AND (TOJ.Odebrano IS NULL OR DATEDIFF(day,TOJ.Odebrano, @NOW)=0)")
        Query.AppendLine("       AND J.DatumVydeje>=CAST(GetDate() as DATE)")
        Query.AppendLine("")
        ' Moving the marker to @NOW makes the next run on the same day incremental.
        Query.AppendLine("	UPDATE Synchronizace")
        Query.AppendLine("	SET Zmeneno=@NOW")
        Query.AppendLine("	WHERE JmenoTabulky='LOCObjednavkyJednorazove'")
        Query.AppendLine("")
        Query.AppendLine("COMMIT TRANSACTION")
        Query.AppendLine("")
        Query.AppendLine("DROP TABLE #TmpObjednavkyJednorazove")
        Query.AppendLine("END")
        Query.AppendLine("")
        ' The script ends with GO, a batch separator handled by client tools rather than by T-SQL,
        ' so whatever executes it must split on it.
        Query.AppendLine("GO")
        Query.AppendLine("")

        DejSkriptObjednavkyJednorazove = Query.ToString

    End Function


#End Region

End Class
