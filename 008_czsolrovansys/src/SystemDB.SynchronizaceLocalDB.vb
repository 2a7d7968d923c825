' Brings the local database schema up to date, pushes the local error log to the central server,
' and creates the SQL helpers that record when each local table was last synchronized. It also
' runs lookups, address creation and aggregate rebuilds against the central database. Each method
' builds a complete T-SQL script in a StringBuilder and runs it in one call, through LocalDB for
' the local catalog or RemoteDB for the central one. Server and catalog names come from
' clsPripojeni and are pasted into the script text. The local-sync pieces depend on each other:
' the incremental and full copy scripts call dbo.PosledniSynchro and dbo.ZapisPosledniSynchro, so
' the two creator methods must have run first.
Imports cz.solrovan.common

Partial Friend Class SystemDB
    Inherits DBBase


    ''' <summary>
    ''' Runs a chain of numbered upgrade blocks against the local catalog. Each block runs only when
    ''' LocalDBVerze holds its number and ends by raising that number, so one run climbs as far as
    ''' it can and a repeat run does nothing. For example, a database at version 4 runs blocks 4
    ''' through 8 in order and finishes at 9.
    ''' </summary>
    Friend Shared Sub KontrolaVerzeLocalDB(ByVal TestMode As Boolean)
        Dim Katalog As String
        Try
            If TestMode Then
                Katalog = clsPripojeni.LocalTestCatalog
            Else
                Katalog = clsPripojeni.LocalCatalog
            End If

            ' Without a configured catalog there is nothing to upgrade, so nothing is sent to the
            ' database.
            If Katalog Is Nothing OrElse Katalog = "" Then Exit Sub

            Dim SB As New Text.StringBuilder
            'Při zavedení nové verze používat pouze SQL
            SB.AppendLine("IF NOT EXISTS (SELECT TABLE_NAME")
            SB.AppendLine("               FROM INFORMATION_SCHEMA.TABLES")
            SB.AppendLine("               WHERE TABLE_CATALOG=" & LocalDB.NotNull(Katalog) & " AND TABLE_NAME='LocalDBVerze')")
            SB.AppendLine("BEGIN")
            ' LOCVypocteneCeny is dropped and built again with the current column set, so any rows
            ' it held are gone after the bootstrap.
            SB.AppendLine("DROP TABLE LOCVypocteneCeny")
            SB.AppendLine("")
            SB.AppendLine("CREATE TABLE [dbo].[LOCVypocteneCeny] (")
            SB.AppendLine("	[ID] [int] NOT NULL primary key,")
            SB.AppendLine("	[IDCeniky] [int] NOT NULL,")
            SB.AppendLine("	[IDLOCProdukty] [int] NOT NULL,")
            SB.AppendLine("   [IDLOCTypyObjednavekStravovani] [smallint] NOT NULL,")
            SB.AppendLine("	[IDkSazbyDPH] [char](1) NOT NULL,")
            SB.AppendLine("	[ZdrojeID] [smallint] NOT NULL,")
            SB.AppendLine("	[IDOmezeni] [smallint] NULL,")
            SB.AppendLine("	[PlatiOd] [datetime] NOT NULL,")
            SB.AppendLine("	[CastkaHotove] [money] NOT NULL,")
            SB.AppendLine("	[CastkaFaktura] [money] NULL)")
            SB.AppendLine("")
            ' Both helper procedures run after the CREATE, because they work on a table that must
            ' already exist.
            SB.AppendLine("EXEC dbo.PridejNazvy 'LOCVypocteneCeny', 'LOCVypoctenaCena'")
            SB.AppendLine("EXEC dbo.SetReadOnly 'LOCVypocteneCeny','All'")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("CREATE TABLE [dbo].[LocalDBVerze] (")
            SB.AppendLine("               [IDVerze] [smallint] NULL)")
            SB.AppendLine("")
            ' Seeding version 1 lets the first numbered block run in the same script.
            SB.AppendLine("INSERT INTO LocalDBVerze (IDVerze) VALUES (1)")
            SB.AppendLine("")
            SB.AppendLine("END")
            SB.AppendLine("")
            ' The version is read only after the bootstrap, so a freshly versioned database
            ' continues straight into block 1.
            SB.AppendLine("DECLARE @IDVerze INT = (SELECT IDVerze FROM LocalDBVerze)")
            SB.AppendLine("")
            SB.AppendLine("IF @IDVerze = 1")
            SB.AppendLine("BEGIN")
            SB.AppendLine("")
            SB.AppendLine("CREATE TABLE [dbo].[LOCRucniPohledavky] (")
            SB.AppendLine("    [ID] [smallint] NOT NULL PRIMARY KEY,")
            SB.AppendLine("	[Zkratka] [varchar](5) NOT NULL,")
            SB.AppendLine("	[Popis] [varchar](50) NOT NULL,")
            SB.AppendLine("	[IDZdroje] [smallint] NOT NULL,")
            SB.AppendLine("	[IDkSazbyDPH] [char](1) NOT NULL,")
            SB.AppendLine("	[Castka] [money] NOT NULL,")
            SB.AppendLine("	[ProcentoZNabijeneCastky] [bit] NOT NULL ")
            SB.AppendLine(")")
            SB.AppendLine("EXEC dbo.PridejNazvy 'LOCRucniPohledavky', 'LOCRucniPohledavka'")
            SB.AppendLine("EXEC dbo.SetReadOnly 'LOCRucniPohledavky','All'")
            SB.AppendLine("")
            ' The new table gets its own row in Synchronizace, carrying the early date 1900-1-1 as
            ' its Zmeneno value.
            SB.AppendLine("INSERT INTO [" & Katalog & "].[dbo].[Synchronizace] (JmenoTabulky, Zmeneno)")
            SB.AppendLine("VALUES ('LOCRucniPohledavky', '1900-1-1')")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("UPDATE LocalDBVerze")
            SB.AppendLine("SET IDVerze = 2")
            SB.AppendLine("")
            SB.AppendLine("END")
            SB.AppendLine("")
            SB.AppendLine("")
            ' Each block re-reads the version because the block before it may just have raised it.
            ' Without the re-read, the blocks could not chain within one run.
            SB.AppendLine("SELECT @IDVerze = IDVerze FROM LocalDBVerze")
            SB.AppendLine("")
            SB.AppendLine("IF @IDVerze = 2")
            SB.AppendLine("BEGIN")
            SB.AppendLine("")
            ' After the rename, the column matches the ZdrojeID name already used by
            ' LOCVypocteneCeny.
            SB.AppendLine("EXEC sp_rename '[dbo].[LOCRucniPohledavky].[IDZdroje]', 'ZdrojeID', 'COLUMN';")
            SB.AppendLine("")
            SB.AppendLine("ALTER TABLE LOCOdberyAPohledavky")
            SB.AppendLine("ALTER COLUMN IDLOCObjednavkyStravovani int NULL")
            SB.AppendLine("")
            SB.AppendLine("UPDATE LocalDBVerze")
            SB.AppendLine("SET IDVerze = 3")
            SB.AppendLine("")
            SB.AppendLine("END")
            SB.AppendLine("")
            SB.AppendLine("SELECT @IDVerze = IDVerze FROM LocalDBVerze")
            SB.AppendLine("")
            SB.AppendLine("IF @IDVerze = 3")
            SB.AppendLine("BEGIN")
            SB.AppendLine("")
            ' These columns are nullable, so their DEFAULT applies only to rows inserted later.
            ' Rows that already exist get NULL in the new columns, not 4 or 1.
            SB.AppendLine("ALTER TABLE LOCNastaveniVydeju")
            SB.AppendLine("ADD ObjPolozek INT NULL DEFAULT(4)")
            SB.AppendLine("ALTER TABLE LOCNastaveniVydeju")
            SB.AppendLine("ADD ObjRefresh INT NULL DEFAULT(4)")
            SB.AppendLine("ALTER TABLE LOCNastaveniVydeju")
            SB.AppendLine("ADD ObjRotace BIT NULL DEFAULT(1)")
            SB.AppendLine("ALTER TABLE LOCNastaveniVydeju")
            SB.AppendLine("ADD ObjVolna BIT NULL DEFAULT(1)")
            SB.AppendLine("ALTER TABLE LOCNastaveniVydeju")
            SB.AppendLine("ADD ObjBarevneSchema INT NULL DEFAULT(1)")
            SB.AppendLine("")
            SB.AppendLine("UPDATE LocalDBVerze")
            SB.AppendLine("SET IDVerze = 4")
            SB.AppendLine("")
            SB.AppendLine("END")
            SB.AppendLine("SELECT @IDVerze = IDVerze FROM LocalDBVerze")
            SB.AppendLine("")
            SB.AppendLine("IF @IDVerze = 4")
            SB.AppendLine("BEGIN")
            SB.AppendLine("")
            SB.AppendLine("ALTER TABLE LOCRucniPohledavky")
            ' Because this column is NOT NULL, SQL Server fills existing rows with the default 0
            ' when it adds it.
            SB.AppendLine("ADD VychoziStav BIT NOT NULL DEFAULT(0)")
            SB.AppendLine("")
            SB.AppendLine("UPDATE LocalDBVerze")
            SB.AppendLine("SET IDVerze = 5")
            SB.AppendLine("")
            SB.AppendLine("END")
            SB.AppendLine("SELECT @IDVerze = IDVerze FROM LocalDBVerze")
            SB.AppendLine("")
            SB.AppendLine("IF @IDVerze = 5")
            SB.AppendLine("BEGIN")
            SB.AppendLine("")
            SB.AppendLine("ALTER TABLE Terminaly")
            SB.AppendLine("ADD OdebiratObjednavky BIT NULL")
            SB.AppendLine("")
            SB.AppendLine("UPDATE LocalDBVerze")
            SB.AppendLine("SET IDVerze = 6")
            SB.AppendLine("")
            SB.AppendLine("END")
            SB.AppendLine("SELECT @IDVerze = IDVerze FROM LocalDBVerze")
            SB.AppendLine("")
            SB.AppendLine("IF @IDVerze = 6")
            SB.AppendLine("BEGIN")
            SB.AppendLine("")
            SB.AppendLine("ALTER TABLE Terminaly")
            ' This column is nullable with a default, so existing terminals get NULL here and only
            ' new rows get 0.
            SB.AppendLine("ADD ZakazatSyncNahoru BIT DEFAULT(0)")
            SB.AppendLine("")
            SB.AppendLine("UPDATE LocalDBVerze")
            SB.AppendLine("SET IDVerze = 7")
            SB.AppendLine("")
            SB.AppendLine("END")
            SB.AppendLine("SELECT @IDVerze = IDVerze FROM LocalDBVerze")
            SB.AppendLine("")
            SB.AppendLine("IF @IDVerze = 7")
            SB.AppendLine("BEGIN")
            SB.AppendLine("")
            SB.AppendLine("ALTER TABLE UzivatelePravaKVydeji")
            SB.AppendLine("ADD ZadavatNulovyOdber BIT DEFAULT(0) NOT NULL")
            SB.AppendLine("")
            SB.AppendLine("UPDATE LocalDBVerze")
            SB.AppendLine("SET IDVerze = 8")
            SB.AppendLine("")
            SB.AppendLine("END")
            SB.AppendLine("SELECT @IDVerze = IDVerze FROM LocalDBVerze")
            SB.AppendLine("")
            SB.AppendLine("IF @IDVerze = 8")
            SB.AppendLine("BEGIN")
            SB.AppendLine("")
            ' This is the last block, and it leaves the database at version 9. A new step goes
            ' after it as an IF @IDVerze = 9 block that raises the version to 10.
            SB.AppendLine("ALTER TABLE LOCProdukty")
            SB.AppendLine("ADD CarovyKod VARCHAR(30) NULL")
            SB.AppendLine("")
            SB.AppendLine("UPDATE LocalDBVerze")
            SB.AppendLine("SET IDVerze = 9")
            SB.AppendLine("")
            SB.AppendLine("END")


            ' The whole upgrade chain goes to the local database as a single script.
            LocalDB.SQL(SB.ToString)

        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller gets no sign that the upgrade
            ' stopped.
            clsLogError.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Copies untransferred local error-log rows to the server's LogChyb, flags them as
    ''' transferred, and purges old transferred rows. It returns how many rows are still
    ''' untransferred.
    ''' </summary>
    Friend Shared Function SynchronizujLogChyb() As Integer
        Try

            Dim TestMode As Boolean = clsJadroISKAM.GetJadro.TestMode
            Dim LocalCatalog As String = clsPripojeni.ActualLocalCatalog
            Dim ServerName As String = clsPripojeni.ActualServerName
            Dim SystemCatalog As String = clsPripojeni.ActualSystemCatalog

            ' With no local catalog or no terminal the method returns 0. That result cannot be
            ' told apart from "nothing left to send".
            If LocalCatalog = "" Or Jadro.Terminal Is Nothing Then Return 0
            ' A blank server name falls back to the test server only in test mode. Outside test
            ' mode it stays blank.
            If ServerName = "" Then
                If TestMode Then ServerName = clsPripojeni.ServerNameTest
            End If

            Dim SB As New System.Text.StringBuilder
            ' With XACT_ABORT ON, a runtime error aborts the whole transaction rather than just
            ' the failing statement. That setting also matters for the insert over the linked
            ' server.
            SB.AppendLine("SET XACT_ABORT ON")
            SB.AppendLine("")
            SB.AppendLine("DECLARE @NOW AS DATETIME")
            SB.AppendLine("")
            ' The cut-off time comes from the server's clock through OPENQUERY, not from the local
            ' clock. Rows are selected, flagged and purged against that one instant.
            SB.AppendLine("SELECT @NOW=ServerTime FROM OPENQUERY([" & ServerName & "],'SELECT GETDATE() AS ServerTime')")
            SB.AppendLine("SELECT @NOW as Cas")
            SB.AppendLine("INTO #ServerovyCas")
            SB.AppendLine("GO")
            SB.AppendLine("")
            ' Local variables do not survive a GO batch boundary, so the server time is parked in
            ' #ServerovyCas and read back here.
            SB.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
            SB.AppendLine("")
            SB.AppendLine("	 ")
            SB.AppendLine("	 INSERT INTO [" & ServerName & "].[" & SystemCatalog & "].[dbo].[LogChyb]")
            SB.AppendLine("	 (Typ, Popis, Stack, Poznamka, IDTerminaly, IDUzivateleZadal, Zadano, Zmenil)")
            ' Each copied row is stamped with this terminal's ID. The local Zmenil and Zmeneno
            ' become the server's IDUzivateleZadal and Zadano.
            SB.AppendLine("	 SELECT Typ, Popis, Stack, Poznamka, " & Jadro.Terminal.ID & ", Zmenil, Zmeneno," & Logged)
            SB.AppendLine("	 FROM LogChyb LLCH")
            SB.AppendLine("	 WHERE LLCH.Zmeneno < @NOW AND LLCH.JePreneseno=0")
            SB.AppendLine("")
            ' The update uses the same predicate as the insert. Rows written after @NOW keep
            ' JePreneseno=0 and are picked up by the next run.
            SB.AppendLine("	 UPDATE LogChyb")
            SB.AppendLine("	 SET JePreneseno=1")
            SB.AppendLine("	 WHERE Zmeneno < @NOW AND JePreneseno=0")
            SB.AppendLine("	 ")
            ' Only transferred rows more than 7 days older than server time are deleted. With @NOW
            ' on the 10th, a row from the 2nd (diff 8) goes and a row from the 3rd (diff 7) stays.
            SB.AppendLine("	 DELETE LLCH")
            SB.AppendLine("	 FROM LogChyb LLCH")
            SB.AppendLine("	 WHERE DATEDIFF(day,Zmeneno,@NOW)>7 AND JePreneseno=1 ")
            SB.AppendLine("")
            ' The LogChyb row in Synchronizace records the server time of this run.
            SB.AppendLine("	UPDATE Synchronizace")
            SB.AppendLine("	SET Zmeneno=@NOW")
            SB.AppendLine("	WHERE JmenoTabulky='LogChyb'")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("")
            SB.AppendLine("GO")
            SB.AppendLine("")
            SB.AppendLine("DROP TABLE #ServerovyCas")
            ' This last SELECT supplies the one-cell result that the method returns.
            SB.AppendLine("SELECT COUNT(*) FROM LogChyb WHERE JePreneseno=0")

            Dim DT As DataTable = LocalDB.SQL(SB.ToString)
            ' The shared in-memory error collection is refreshed after the JePreneseno flags
            ' change.
            colLogChyb.UpdateSharedTable()
            Return CInt(DT.Rows(0)(0))


        Catch ex As Exception
            clsLogError.LogError(ex)
            ' Any exception is logged, and 1000 is returned in place of a real count.
            Return 1000
        End Try

    End Function

    ''' <summary>
    ''' Creates the local procedure that stamps a table with the current time in a 'Synchronizovano'
    ''' extended property. It calls update when the property exists and add otherwise, because
    ''' sp_addextendedproperty fails on a property that is already there.
    ''' </summary>
    Private Shared Sub fceZapisPosledniSynchro()
        Dim SB As New Text.StringBuilder
        SB.AppendLine("CREATE PROCEDURE [dbo].[ZapisPosledniSynchro] (@Tabulka varchar(30))")
        SB.AppendLine("AS")
        SB.AppendLine("BEGIN")
        SB.AppendLine("	DECLARE @Datum DATETIME")
        SB.AppendLine("	SET @Datum=GetDate()")
        SB.AppendLine("	")
        SB.AppendLine("	IF EXISTS(")
        SB.AppendLine("		SELECT   *")
        SB.AppendLine("		FROM   ::fn_listextendedproperty ('Synchronizovano','user', 'dbo', 'table',@Tabulka, null, null))		 	")
        SB.AppendLine("	BEGIN ")
        SB.AppendLine("		EXEC sys.sp_updateextendedproperty @name=N'Synchronizovano', @value=@Datum , @level0type=N'SCHEMA',@level0name=N'dbo', @level1type=N'TABLE',@level1name=@Tabulka ")
        SB.AppendLine("	END")
        SB.AppendLine("	")
        SB.AppendLine("	ELSE ")
        SB.AppendLine("	BEGIN ")
        SB.AppendLine("		EXEC sys.sp_addextendedproperty @name=N'Synchronizovano', @value=@Datum , @level0type=N'SCHEMA',@level0name=N'dbo', @level1type=N'TABLE',@level1name=@Tabulka ")
        SB.AppendLine("	END ")
        SB.AppendLine("END")
        LocalDB.SQL(SB.ToString)
    End Sub

    ''' <summary>
    ''' Creates the local function that reads a table's 'Synchronizovano' property back as a
    ''' datetime. It returns 2000-01-01 when the table has never been stamped, so the first
    ''' incremental pass compares against that date.
    ''' </summary>
    Private Shared Sub fcePosledniSynchro()
        Dim SB As New Text.StringBuilder
        SB.AppendLine("CREATE FUNCTION [dbo].[PosledniSynchro] (@Tabulka varchar(30))")
        SB.AppendLine("RETURNS DATETIME")
        SB.AppendLine("AS")
        SB.AppendLine("BEGIN")
        SB.AppendLine("	DECLARE @Synchronizovano DATETIME")
        SB.AppendLine("	SET @Synchronizovano = CONVERT(DATETIME,'2000-01-01',120)")
        SB.AppendLine("")
        SB.AppendLine("	SELECT   @Synchronizovano=CONVERT(DATETIME,value,120)")
        SB.AppendLine("	FROM   ::fn_listextendedproperty ('Synchronizovano', ")
        SB.AppendLine("	'user', 'dbo', 'table', @Tabulka, null, null) ")
        SB.AppendLine("")
        SB.AppendLine("	RETURN @Synchronizovano")
        SB.AppendLine("")
        SB.Append("END")
        LocalDB.SQL(SB.ToString)
    End Sub

    Friend Shared ReadOnly Property ChybaPriPosledniSynchronizaci As Boolean?
        Get
            Return mChybaPriPosledniSynchronizaci
        End Get
    End Property


    ''' <summary>
    ''' Returns, without running it, a script that refreshes one local table from the server's
    ''' SyvaZa4 copy. It deletes local rows whose IDs changed on the server since the last stamp,
    ''' then re-inserts every changed row and restamps the table.
    ''' </summary>
    Private Shared Function aktualizujLokalniTabulku(ByVal Tabulka As String) As String
        Dim SB As New System.Text.StringBuilder

        SB.AppendLine("	DELETE FROM " & Tabulka)
        SB.AppendLine("	WHERE ID IN (")
        SB.AppendLine("	SELECT ID")
        SB.AppendLine("	FROM [" & clsPripojeni.ServerName & "].SyvaZa4.dbo." & Tabulka)
        SB.AppendLine("	WHERE Zmeneno>= dbo.PosledniSynchro( '" & Tabulka & "'))")
        SB.AppendLine("	")
        ' The insert and the restamp run only when the delete removed rows. If the server has 3
        ' changed rows and 2 exist locally, 2 are deleted and all 3 are inserted. If none exist
        ' locally, nothing is inserted and the stamp stays unchanged.
        SB.AppendLine("	IF @@ROWCOUNT>0")
        SB.AppendLine("	BEGIN")
        SB.AppendLine("	    INSERT INTO " & Tabulka)
        SB.AppendLine("	    SELECT *")
        SB.AppendLine("	    FROM [" & clsPripojeni.ServerName & "].SyvaZa4.dbo." & Tabulka)
        SB.AppendLine("	    WHERE Zmeneno>= dbo.PosledniSynchro( '" & Tabulka & "')")
        SB.AppendLine("	    EXEC dbo.ZapisPosledniSynchro '" & Tabulka & "'")
        SB.AppendLine("	END")
        SB.AppendLine("	")

        Return SB.ToString

    End Function

    ''' <summary>
    ''' Returns a script that creates the local table by copying the whole server table with SELECT
    ''' INTO and then stamps it. SELECT INTO fails if the local table already exists.
    ''' </summary>
    Private Shared Function vytvorLokalniTabulku(ByVal Tabulka As String) As String
        Dim SB As New System.Text.StringBuilder

        SB.AppendLine("	SELECT * INTO " & Tabulka)
        SB.AppendLine("	FROM [" & clsPripojeni.ServerName & "].SyvaZa4.dbo." & Tabulka)
        SB.AppendLine("	EXEC dbo.ZapisPosledniSynchro '" & Tabulka & "'")
        SB.AppendLine("	")

        Return SB.ToString

    End Function

    ''' <summary>
    ''' An empty command from HledejVPohleduBase gives Nothing, not an empty table, so callers must
    ''' check for Nothing.
    ''' </summary>
    Friend Shared Function HledejVPohledu(ByVal Pohled As String, ByVal CoHledat As String, ByVal PresneVlastnosti As Dictionary(Of String, String), ByVal Vlastnosti As VyhledavaciVlastnosti, ByVal PocetFTPohledu As Integer) As DataTable
        Dim SQLPrikaz As String
        SQLPrikaz = HledejVPohleduBase(Pohled, CoHledat, PresneVlastnosti, Vlastnosti, PocetFTPohledu)
        If SQLPrikaz = "" Then Return Nothing

        Return RemoteDB.SQL(SQLPrikaz)
    End Function
    Friend Shared Function StrukturaPohledu(ByVal Pohled As String) As DataTable
        ' The always-false condition returns no rows, only the view's column layout.
        Return RemoteDB.SQL("SELECT * FROM " & Pohled & " WHERE 0=1")
    End Function

    Friend Shared Function PocetFTPohledu(ByVal Pohled As String) As Integer
        Dim SQLPrikaz As String = DBBase.PocetFTPohleduBase(Pohled)
        ' The count is taken from the first cell of the first row of the base query's result.
        Return CInt(RemoteDB.SQL(SQLPrikaz).Rows(0)(0))
    End Function

    ''' <summary>
    ''' Zdroje hledání v pohledech provozů a přehledů; modul jádra (clsModulJadra) je přihlásí ke
    ''' clsCommonSignaler.Hledej.
    ''' </summary>
    Friend Shared Function ZdrojeHledani() As List(Of clsCommonSignaler.HledejEventHandler)
        ' Registers search over the two views named in the map, each tied to the business type its
        ' rows represent, using this class's search and count functions.
        Return DejZdrojeHledani(AddressOf HledejVPohledu, AddressOf PocetFTPohledu, New Dictionary(Of String, Type) From {
                                {"vProvozy", GetType(clsProvoz)}, {"vPrehledy", GetType(clsPrehled)}})
    End Function

    ''' <summary>
    ''' Finds or creates a town, town part and postal code on the central database, in that order,
    ''' and returns the postal-code object. For example, if the town exists but the part does not,
    ''' the script inserts the part and then a new PSC under it.
    ''' </summary>
    Friend Shared Function VlozitNovouAdresu(ByVal NazevObce As String, ByVal CastObce As String, ByVal PSC As String, ByVal Stat As clsStat) As clsPSC
        Dim SB As New Text.StringBuilder

        SB.AppendLine("DECLARE @NazevObce varchar(50) = " & RemoteDB.NotNull(NazevObce))
        SB.AppendLine("DECLARE @NazevCastiObce varchar(50) = " & RemoteDB.NotNull(CastObce))
        SB.AppendLine("DECLARE @PSC varchar(10) = " & RemoteDB.NotNull(PSC))
        SB.AppendLine("DECLARE @Stat smallint = " & RemoteDB.NotNull(Stat.ID))
        SB.AppendLine("DECLARE @Zmenil smallint = " & RemoteDB.NotNull(Jadro.PrihlasenyUzivatel.ID))
        SB.AppendLine("")
        SB.AppendLine("DECLARE @Obec int")
        SB.AppendLine("DECLARE @CastObce int")
        SB.AppendLine("DECLARE @IDPSC int")
        SB.AppendLine("")
        SB.AppendLine("SELECT TOP 1 @Obec=O.ID,@CastObce=CO.ID,@IDPSC=PSC.ID ")
        SB.AppendLine("FROM Obce O ")
        SB.AppendLine("INNER JOIN CastiObce CO ON CO.IDObce=O.ID")
        SB.AppendLine("INNER JOIN PSC ON PSC.IDCastiObce=CO.ID")
        SB.AppendLine("WHERE O.IDStaty=@Stat AND O.Mesto=@NazevObce AND CO.Nazev=@NazevCastiObce AND PSC.PSC=@PSC ")
        SB.AppendLine("")
        ' Because of TOP 1, @@ROWCOUNT here is 1 exactly when a full town, part and code match
        ' exists. The script then returns those three IDs and stops.
        SB.AppendLine("IF @@ROWCOUNT=1")
        SB.AppendLine("BEGIN")
        SB.AppendLine("	SELECT @Obec,@CastObce,@IDPSC ")
        SB.AppendLine("	RETURN ")
        SB.AppendLine("END 	")
        SB.AppendLine("")

        ' In the create path, only towns with no Kod are reused. A town that matches by name but
        ' has a Kod leads to a new town row.
        SB.AppendLine("SELECT TOP 1 @Obec=ID")
        SB.AppendLine("FROM Obce")
        SB.AppendLine("WHERE Kod IS NULL AND Mesto =@NazevObce  AND IDStaty=@Stat ")
        SB.AppendLine("")
        SB.AppendLine("IF @Obec IS NULL")
        SB.AppendLine("BEGIN")
        SB.AppendLine("	INSERT INTO Obce (Mesto,IDStaty,Zmenil,Zmeneno )")
        SB.AppendLine("	VALUES(@NazevObce,@Stat,@Zmenil,GETDATE())")
        SB.AppendLine("")
        ' SCOPE_IDENTITY returns the ID generated in this batch, unaffected by triggers on Obce.
        SB.AppendLine("	SET @Obec=SCOPE_IDENTITY() ")
        SB.AppendLine("END")
        SB.AppendLine("")
        SB.AppendLine("SELECT TOP 1 @CastObce=ID")
        SB.AppendLine("FROM CastiObce")
        SB.AppendLine("WHERE IDObce=@Obec AND Nazev=@NazevCastiObce  AND Kod IS NULL")
        SB.AppendLine("")
        SB.AppendLine("IF @CastObce IS NULL")
        SB.AppendLine("BEGIN")
        SB.AppendLine("	INSERT INTO CastiObce (Nazev,IDObce,Zmenil,Zmeneno)")
        SB.AppendLine("	VALUES(@NazevCastiObce,@Obec,@Zmenil,GETDATE())")
        SB.AppendLine("	")
        SB.AppendLine("	SET @CastObce=SCOPE_IDENTITY()")
        SB.AppendLine("END")
        SB.AppendLine("")
        ' Postal codes are matched under the chosen town part without any Kod filter.
        SB.AppendLine("SELECT TOP 1 @IDPSC=ID")
        SB.AppendLine("FROM PSC")
        SB.AppendLine("WHERE IDCastiObce=@CastObce AND PSC=@PSC ")
        SB.AppendLine("")
        SB.AppendLine("IF @IDPSC IS NULL")
        SB.AppendLine("BEGIN")
        SB.AppendLine("	INSERT INTO PSC (PSC,IDCastiObce,Zmenil,Zmeneno)")
        SB.AppendLine("	VALUES(@PSC,@CastObce,@Zmenil,GETDATE())")
        SB.AppendLine("	")
        SB.AppendLine("	SET @IDPSC=SCOPE_IDENTITY()")
        SB.AppendLine("END")
        SB.AppendLine("")
        ' Every path ends by returning one row of three IDs: town, part and postal code.
        SB.AppendLine("SELECT @Obec,@CastObce,@IDPSC ")

        Dim DT As DataTable = RemoteDB.SQL(SB.ToString)

        ' The returned IDs are resolved through the shared collections. Only the postal-code
        ' object is returned to the caller.
        If DT IsNot Nothing AndAlso DT.Rows.Count = 1 Then
            With DT.Rows(0)
                Dim M As clsObec = colObce.GetItem(CInt(.Item(0)))
                Dim O As clsCastObce = colCastiObce.GetItem(CInt(.Item(1)))
                Return colPSC.GetItem(CInt(.Item(2)))

            End With
        Else
            Return Nothing
        End If

    End Function

    Friend Shared Function DejStatDleZkratky(ByVal Zkratka As String) As clsStat
        Dim DT As DataTable = RemoteDB.SQL("SELECT * FROM Staty WHERE Kod = " & RemoteDB.NotNull(Zkratka))
        ' When several states share the code, the first returned row wins. No match gives Nothing.
        If DT.Rows.Count > 0 Then Return colStaty.GetItem(CShort(DT.Rows(0)("ID")))
        Return Nothing
    End Function

    Friend Shared Function DejAmbasadyDleStatu(ByVal Stat As clsStat) As DataTable
        ' Only embassies marked Zobrazit=1 for the given state are returned.
        Return RemoteDB.Sql("SELECT * FROM Ambasady WHERE Zobrazit=1 AND IDStaty =" & RemoteDB.NotNull(Stat.ID))
    End Function

    ''' <summary>
    ''' Returns the latest Datum among closures made before Kdy that were not cancelled, plus the
    ''' server's current time. The aggregate always yields one row, falling back to 1999-12-31 when
    ''' no closure qualifies.
    ''' </summary>
    Friend Shared Function DejDatumUzaverkyVCase(ByVal Kdy As Date) As DataRow

        Dim SB As New Text.StringBuilder

        SB.AppendLine("DECLARE @Datum as DATETIME=" & RemoteDB.NotNull(Kdy))
        SB.AppendLine("SELECT ISNULL(MAX(Datum), CONVERT(date,'1999-12-31',120)) as Uzaverka, GETDATE() as Ted")
        SB.AppendLine("FROM Uzaverky ")
        SB.AppendLine("WHERE Uzavreno < @Datum AND Zruseno IS NULL")

        Return RemoteDB.SQL(SB.ToString).Rows(0)

    End Function

    ''' <summary>
    ''' Rebuilds AggrPohledavky from OdData onward, with one row per DUZP day, operation, source and
    ''' VAT rate. Cash amounts count as Predpis when the receivable has no linked type-11 document,
    ''' and as PredpisDDNadLimit when it has one. Vynos adds cash and invoice amounts either way.
    ''' For example, 100 unlinked cash plus 50 linked cash with 20 invoiced gives Predpis 100,
    ''' DDNadLimit 50 and Vynos 170.
    ''' </summary>
    Friend Shared Sub AktualizujAggrPohledavky(ByVal OdData As Date)
        Dim SB As New Text.StringBuilder

        SB.AppendLine("DECLARE @DatumOd as DATE=" & RemoteDB.NotNull(OdData))
        SB.AppendLine("SELECT P.DUZP as Datum, P.IDProvozy, P.IDZdroje, P.SazbaDPH, ")
        SB.AppendLine("	SUM(dbo.VypoctiDPH(CASE WHEN D.ID IS NULL THEN CastkaHotove ELSE 0 END,SazbaDPH)) as PredpisDPH,")
        SB.AppendLine("	SUM(CASE WHEN D.ID IS NULL THEN CastkaHotove ELSE 0 END) as Predpis, ")
        SB.AppendLine("	SUM(dbo.VypoctiDPH(CastkaHotove,SazbaDPH))+SUM(dbo.VypoctiDPH(CastkaFaktura,SazbaDPH)) as VynosDPH,")
        SB.AppendLine("	SUM(CastkaHotove)+SUM(CastkaFaktura) as Vynos,")
        SB.AppendLine("	SUM(dbo.VypoctiDPH(CASE WHEN D.ID IS NULL THEN 0 ELSE CastkaHotove END,SazbaDPH)) as PredpisDDNadLimitDPH,")
        SB.AppendLine("	SUM(CASE WHEN D.ID IS NULL THEN 0 ELSE CastkaHotove END) as PredpisDDNadLimit")
        SB.AppendLine("INTO #Temp	")
        SB.AppendLine("FROM Pohledavky P")
        SB.AppendLine("LEFT JOIN (SELECT ID FROM Doklady WHERE IDkTypyDokladu=11 AND DUZP>=@DatumOd) D ON D.ID=P.IDDokladyHotove ")
        SB.AppendLine("WHERE P.DUZP>=@DatumOd")
        SB.AppendLine("GROUP BY P.DUZP, P.IDProvozy, P.IDZdroje, P.SazbaDPH")

        ' The delete and the insert run in one transaction, so a failure leaves the old aggregates
        ' in place rather than a gap.
        SB.AppendLine("DELETE FROM AggrPohledavky ")
        SB.AppendLine("WHERE Datum>=@DatumOd")
        SB.AppendLine("INSERT INTO AggrPohledavky (Datum, IDProvozy, IDZdroje, SazbaDPH, PredpisDPH, Predpis, VynosDPH, Vynos, PredpisDDNadLimitDPH, PredpisDDNadLimit)")
        SB.AppendLine("SELECT TOP 100 Percent Datum, IDProvozy, IDZdroje, SazbaDPH, PredpisDPH, Predpis, VynosDPH, Vynos, PredpisDDNadLimitDPH, PredpisDDNadLimit")
        SB.AppendLine("FROM #Temp")
        SB.AppendLine("ORDER BY Datum, IDProvozy, IDZdroje, SazbaDPH")

        RemoteDB.SQL(SB.ToString, New clsSQLDatabase.QueryParams With {.Transaction = True, .TimeOut = 120})
    End Sub

    Friend Shared Sub AktualizujAggrUhrady(ByVal OdData As Date)
        Dim SB As New Text.StringBuilder

        SB.AppendLine("DECLARE @DatumOd as DATE=" & RemoteDB.NotNull(OdData))
        SB.AppendLine("SELECT CAST(U.Datum as DATE) as Datum,P.IDProvozy, P.IDZdroje, P.SazbaDPH, ")
        SB.AppendLine("	SUM(CASE WHEN D.ID IS NULL THEN Castka ELSE 0 END) as Uhrada,")
        SB.AppendLine("	SUM(CASE WHEN D.ID IS NULL THEN 0 ELSE Castka END) as UhradaDDNadLimit")
        SB.AppendLine("INTO #Temp")
        SB.AppendLine("FROM Uhrady U")
        SB.AppendLine("INNER JOIN Pohledavky P ON P.ID=U.IDPohledavky ")
        SB.AppendLine("LEFT JOIN (SELECT ID FROM Doklady WHERE IDkTypyDokladu=11 AND DUZP>=@DatumOd) D ON D.ID=P.IDDokladyHotove")
        SB.AppendLine("WHERE U.Datum>=@DatumOd ")
        SB.AppendLine("GROUP BY CAST(U.Datum as DATE), P.IDProvozy, P.IDZdroje, P.SazbaDPH ")

        SB.AppendLine("DELETE FROM AggrUhrady ")
        SB.AppendLine("WHERE Datum>=@DatumOd ")
        SB.AppendLine("INSERT INTO AggrUhrady (Datum, IDProvozy, IDZdroje, SazbaDPH, Uhrada, UhradaDDNadLimit)")
        SB.AppendLine("SELECT TOP 100 Percent Datum, IDProvozy, IDZdroje, SazbaDPH, Uhrada, UhradaDDNadLimit")
        SB.AppendLine("FROM #Temp")
        SB.AppendLine("ORDER BY Datum, IDProvozy, IDZdroje, SazbaDPH")

        RemoteDB.SQL(SB.ToString, New clsSQLDatabase.QueryParams With {.Transaction = True, .TimeOut = 120})
    End Sub

End Class
