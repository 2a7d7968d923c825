' Builds T-SQL text and runs it against a local database (LocalDB) and a remote one (RemoteDB) for
' a canteen terminal. One group of methods counts records still waiting to be transferred: local
' rows flagged JePreneseno = 0, or remote Sync* rows belonging to this terminal. Another group
' reads and writes the order catalog (KatalogObjednavek), which is tied to menus (Jidelnicky) by
' venue, serving period and date. Catalog and server names come from clsPripojeni and the terminal
' from Jadro.Terminal, and they are concatenated straight into the SQL text.
' DejSkriptKontoAOmezeni only returns a script, while the other methods execute at once and return
' a DataTable, a row count or a flag.
Imports cz.solrovan.common
Imports cz.solrovan.common.clsSQLDatabase
Imports cz.solrovan.sys

Partial Public Class StravovaniDB
    Inherits DBBase

#Region "SQL dotazy"

    ''' <summary>
    ''' Returns, without running it, an incremental sync script that refreshes LOCKlienti and
    ''' LOCOmezeniOdberu from the remote catalogs. Each block takes its last sync time from
    ''' Synchronizace and copies only rows changed after it. It then replaces those rows inside a
    ''' transaction and moves the Synchronizace timestamp to the server time. The script expects a
    ''' #ServerovyCas temp table to already exist in the executing session.
    ''' </summary>
    Private Shared Function DejSkriptKontoAOmezeni() As String
        Dim StravovaniCatalog As String = clsPripojeni.StravovaniCatalog
        Dim ActualSystemCatalog As String = clsPripojeni.ActualSystemCatalog
        Dim ActualServerName As String = clsPripojeni.ActualServerName
        ' Checked before any SQL is built, so a missing catering catalog name stops the sync with
        ' a message rather than producing a script with an empty catalog part.
        If StravovaniCatalog Is Nothing Then Throw New Exception("Není zadán název stravovací DB. Synchronizace lokální DB neproběhla.")
        Dim TerminalID As Integer = Jadro.Terminal.ID
        Dim Logged As Integer = DBBase.Logged
        Dim ProvozID As Short = Jadro.Terminal.Provoz.ID

        Dim Dotaz As New Text.StringBuilder
        Dotaz.AppendLine("print('Klienti')")
        ' @NOW is read from #ServerovyCas rather than from the local clock. The stored sync mark
        ' therefore uses the same clock as the remote Zmeneno values it is later compared against.
        Dotaz.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
        Dotaz.AppendLine("DECLARE @POSLEDNIZMENA AS DATETIME")
        Dotaz.AppendLine("")
        ' If Synchronizace has no LOCKlienti row, @POSLEDNIZMENA stays NULL. Both Zmeneno
        ' comparisons are then unknown, so no client is copied.
        Dotaz.AppendLine("SELECT @POSLEDNIZMENA = Zmeneno")
        Dotaz.AppendLine("FROM Synchronizace")
        Dotaz.AppendLine("WHERE JmenoTabulky='LOCKlienti'")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("SELECT K.ID, K.Jmeno, K.Prijmeni, K.Zruseno, ISNULL(KO.Konto,0) as Konto")
        Dotaz.AppendLine("INTO #TmpKlienti")
        Dotaz.AppendLine("FROM [" & ActualServerName & "].[" & ActualSystemCatalog & "].[dbo].[Klienti] K WITH (NOLOCK)")
        ' Konto is the sum over accounts whose type ID is 0 or whose ProTypySluzeb contains MEN.
        ' For example, two such accounts holding 100 and 50 give 150. A client with no matching
        ' account gets 0 through ISNULL.
        Dotaz.AppendLine("LEFT JOIN (	SELECT MAX(KO2.IDKlienti) AS IDKlienti, SUM(KO2.Konto) AS Konto, MAX(KO2.Zmeneno) AS Zmeneno")
        Dotaz.AppendLine("				FROM [" & ActualServerName & "].[" & ActualSystemCatalog & "].[dbo].[Konta] KO2")
        Dotaz.AppendLine("				INNER JOIN [" & ActualServerName & "].[" & ActualSystemCatalog & "].[dbo].[TypyKont] TK ON KO2.IDTypyKont=TK.ID")
        Dotaz.AppendLine("				WHERE TK.ID=0 OR TK.ProTypySluzeb LIKE '%MEN%'")
        Dotaz.AppendLine("				GROUP BY KO2.IDKlienti")
        Dotaz.AppendLine("				) KO ON KO.IDKlienti=K.ID")
        ' A client is picked up when either the client row or any of its counted accounts changed,
        ' so a balance change alone is enough to refresh the local copy.
        Dotaz.AppendLine("WHERE K.Zmeneno>@POSLEDNIZMENA OR KO.Zmeneno>@POSLEDNIZMENA")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("BEGIN TRANSACTION")
        Dotaz.AppendLine("")
        ' Deleting every changed ID first and reinserting only clients with Zruseno IS NULL means
        ' a cancelled client disappears locally. For example, client 5 with Zruseno set is deleted
        ' and not inserted again.
        Dotaz.AppendLine("	DELETE LK")
        Dotaz.AppendLine("	FROM LOCKlienti LK")
        Dotaz.AppendLine("	INNER JOIN #TmpKlienti TK ON TK.ID=LK.ID")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("	INSERT INTO LOCKlienti(ID, Jmeno, Prijmeni, Konto)")
        Dotaz.AppendLine("	SELECT TK.ID, TK.Jmeno, TK.Prijmeni, TK.Konto")
        Dotaz.AppendLine("	FROM #TmpKlienti TK")
        Dotaz.AppendLine("	WHERE TK.Zruseno IS NULL AND NOT EXISTS (	SELECT LK.ID")
        Dotaz.AppendLine("												FROM LOCKlienti LK")
        Dotaz.AppendLine("												WHERE LK.ID=TK.ID)")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("	UPDATE Synchronizace")
        Dotaz.AppendLine("	SET Zmeneno=@NOW")
        Dotaz.AppendLine("	WHERE JmenoTabulky='LOCKlienti'")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("COMMIT TRANSACTION")
        Dotaz.AppendLine("")
        ' GO is a batch separator for the tool that splits and runs this script, not T-SQL. The
        ' next block redeclares @NOW and @POSLEDNIZMENA because variables do not outlive a batch,
        ' while the # temp tables persist for the session.
        Dotaz.AppendLine("GO")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("DROP TABLE #TmpKlienti")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("GO")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("print('Omezeni odberu')")
        Dotaz.AppendLine("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)")
        Dotaz.AppendLine("DECLARE @POSLEDNIZMENA AS DATETIME")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("SELECT @POSLEDNIZMENA = Zmeneno")
        Dotaz.AppendLine("FROM Synchronizace")
        Dotaz.AppendLine("WHERE JmenoTabulky='LOCOmezeniOdberu'")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("SELECT OO.ID, OO.IDKlienti, OO.IDOmezeni, OO.Narok, OO.Zmenil, OO.Zmeneno")
        Dotaz.AppendLine("INTO #TmpOmezeniOdberu")
        ' Restrictions come from the catering catalog, whereas clients come from the system
        ' catalog. Both are reached through the same server name.
        Dotaz.AppendLine("FROM [" & ActualServerName & "].[" & clsPripojeni.StravovaniCatalog & "].[dbo].[OmezeniOdberu] OO")
        Dotaz.AppendLine("WHERE OO.Zmeneno > @POSLEDNIZMENA ")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("BEGIN TRANSACTION")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("	DELETE LOO")
        Dotaz.AppendLine("	FROM LOCOmezeniOdberu LOO")
        Dotaz.AppendLine("	INNER JOIN #TmpOmezeniOdberu TOO ON TOO.ID=LOO.ID")
        Dotaz.AppendLine("")
        ' The remote IDKlienti is stored as IDLOCKlienti, so the local restriction rows point at
        ' the local client copies by the same ID.
        Dotaz.AppendLine("	INSERT INTO LOCOmezeniOdberu (ID, IDLOCKlienti, IDOmezeni, Narok, Zmenil, Zmeneno)")
        Dotaz.AppendLine("	SELECT TOO.ID, TOO.IDKlienti, TOO.IDOmezeni, TOO.Narok, TOO.Zmenil, TOO.Zmeneno ")
        Dotaz.AppendLine("	FROM #TmpOmezeniOdberu TOO")
        Dotaz.AppendLine("	WHERE NOT EXISTS (	SELECT LOO.ID")
        Dotaz.AppendLine("									FROM LOCOmezeniOdberu LOO")
        Dotaz.AppendLine("									WHERE LOO.ID=TOO.ID)")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("	UPDATE Synchronizace")
        Dotaz.AppendLine("	SET Zmeneno=@NOW")
        Dotaz.AppendLine("	WHERE JmenoTabulky='LOCOmezeniOdberu'")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("COMMIT TRANSACTION")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("GO")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("DROP TABLE #TmpOmezeniOdberu")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("GO")
        Dotaz.AppendLine("")
        Return Dotaz.ToString
    End Function
    Friend Shared Function PorovnejJidelnicky(ZobrazovanyJidelnicek As String, DobaVydeje As clsLOCDobaVydeje, Datum As Date) As Integer
        Dim Dotaz As New Text.StringBuilder
        Dotaz.AppendLine("")

        Dotaz.AppendLine("DECLARE @DobaVydeje INT = " & clsSQLDatabase.NotNull(DobaVydeje.ID))

        Dotaz.AppendLine("DECLARE @Datum DATE = " & clsSQLDatabase.NotNull(Datum))

        Dotaz.AppendLine("")

        Dotaz.AppendLine(ZobrazovanyJidelnicek)
        Dotaz.AppendLine("")
        ' Symmetric difference: local rows missing from the displayed set, united with displayed
        ' rows missing locally. For example, local {A,B} against displayed {A,C} yields B and C,
        ' so the result is 2. A row that differs only in JeZobrazovano shows up in both halves and
        ' counts twice.
        Dotaz.AppendLine("(SELECT LJ.ID, LJ.IDLOCProdukty, LJ.IDLOCDobyVydeje, LJ.DatumVydeje, LJ.JeZobrazovano  FROM LOCJidelnicky as LJ")
        Dotaz.AppendLine("WHERE LJ.DatumVydeje = @Datum AND LJ.IDLOCDobyVydeje = @DobaVydeje")
        Dotaz.AppendLine("EXCEPT")
        Dotaz.AppendLine("SELECT DJ.ID, DJ.IDLOCProdukty, DJ.IDLOCDobyVydeje,DJ.DatumVydeje, DJ.JeZobrazovano")
        Dotaz.AppendLine("FROM #JidelnicekZobrazovan DJ)")
        Dotaz.AppendLine("UNION")
        Dotaz.AppendLine("(SELECT DJ.ID, DJ.IDLOCProdukty, DJ.IDLOCDobyVydeje,DJ.DatumVydeje, DJ.JeZobrazovano")
        Dotaz.AppendLine("FROM #JidelnicekZobrazovan DJ")
        Dotaz.AppendLine("EXCEPT")
        Dotaz.AppendLine("SELECT LJ.ID, LJ.IDLOCProdukty, LJ.IDLOCDobyVydeje, LJ.DatumVydeje, LJ.JeZobrazovano  FROM LOCJidelnicky as LJ")
        Dotaz.AppendLine("WHERE LJ.DatumVydeje = @Datum AND LJ.IDLOCDobyVydeje = @DobaVydeje)")
        ' The temp table is dropped here, so every call needs ZobrazovanyJidelnicek to create it
        ' anew.
        Dotaz.AppendLine("DROP TABLE #JidelnicekZobrazovan")

        Return LocalDB.SQL(Dotaz.ToString).Rows.Count
    End Function
    ''' <summary>
    ''' True when the card has at least one row in LOCSpocteneObjednavkyKaret. Any exception is
    ''' logged and reported as False, so callers cannot tell an error from the card having no order.
    ''' </summary>
    Public Shared Function JeKartaPrirazenaKObjednavce(IDKarty As Integer) As Boolean
        Try
            Dim Dotaz As New Text.StringBuilder
            Dotaz.AppendLine("")
            Dotaz.AppendLine("SELECT IDLOCObjednavkyStravovani")
            Dotaz.AppendLine("FROM LOCSpocteneObjednavkyKaret")
            Dotaz.AppendLine("WHERE IDLOCKarty= " & IDKarty)


            Dim SpocteneObjednavky As DataTable = LocalDB.SQL(Dotaz.ToString)
            If Not SpocteneObjednavky Is Nothing AndAlso SpocteneObjednavky.Rows.Count > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            clsLogError.LogError(ex)
            Return False
        End Try

    End Function

#Region "Znovu vydej"

    ''' <summary>
    ''' Appends an AND condition, so LoadCommandForAllMembers must return a command that already
    ''' ends in a WHERE clause. The result is the raw card rows matching the chip number and may be
    ''' empty.
    ''' </summary>
    Friend Shared Function DejKartuPodleCislaCipu(CisloCipu As String) As DataTable
        Dim Dotaz As String = TableBasedCollection(Of clsLOCKarta, Integer).LoadCommandForAllMembers _
                                                                           & " AND CisloCipu=" & NotNull(CisloCipu)

        Return LocalDB.SQL(Dotaz)
    End Function

    ''' <summary>
    ''' Counts local pickup and receivable rows not yet transferred, meaning JePreneseno = 0. The
    ''' count is taken from the rows of the returned table.
    ''' </summary>
    Friend Shared Function DejPocetNeprenesenychOdberuAPohledavek() As Integer
        Dim Dotaz As New Text.StringBuilder
        Dotaz.AppendLine("")
        Dotaz.AppendLine("SELECT * FROM LOCOdberyAPohledavky")
        Dotaz.AppendLine("WHERE JePreneseno = 0")
        Dotaz.AppendLine("")

        Return LocalDB.SQL(Dotaz.ToString).Rows.Count
    End Function

    Friend Shared Function DejPocetNeprenesenychPlateb() As Integer
        Dim Dotaz As New Text.StringBuilder
        Dotaz.AppendLine("SELECT * FROM LOCPlatby")
        Dotaz.AppendLine("WHERE JePreneseno = 0")

        Return LocalDB.SQL(Dotaz.ToString).Rows.Count
    End Function

    ''' <summary>
    ''' Counts this terminal's pickup and receivable rows still waiting on the remote side. Before
    ''' counting, it removes sync rows whose ID already appears in Pohledavky, treating them as
    ''' already posted.
    ''' </summary>
    Friend Shared Function DejPocetNezauctovanychOdberu() As Integer
        Dim ActualSystemCatalog As String = clsPripojeni.ActualSystemCatalog
        Dim Terminal As Short = Jadro.Terminal.ID
        Dim Dotaz As New Text.StringBuilder
        ' This cleanup is not limited to the current terminal, so it also removes posted rows that
        ' belong to other terminals.
        Dotaz.AppendLine("DELETE SOP")
        Dotaz.AppendLine("FROM " & ActualSystemCatalog & ".dbo.SyncOdberyAPohledavky SOP ")
        Dotaz.AppendLine("INNER JOIN " & ActualSystemCatalog & ".dbo.Pohledavky P ON SOP.ID = P.ID")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("SELECT * FROM " & ActualSystemCatalog & ".dbo.SyncOdberyAPohledavky")
        Dotaz.AppendLine("WHERE IDTerminaly = " & NotNull(Terminal))


        Return RemoteDB.SQL(Dotaz.ToString).Rows.Count
    End Function

    ''' <summary>
    ''' Same pattern as DejPocetNezauctovanychOdberu, applied to payments. Sync rows already present
    ''' in Platby are deleted first, and then this terminal's remaining SyncPlatby rows are counted.
    ''' </summary>
    Friend Shared Function DejPocetNezauctovanychPlateb() As Integer
        Dim ActualSystemCatalog As String = clsPripojeni.ActualSystemCatalog
        Dim Terminal As Integer = Jadro.Terminal.ID
        Dim Dotaz As New Text.StringBuilder
        Dotaz.AppendLine("DELETE SP")
        Dotaz.AppendLine("FROM " & ActualSystemCatalog & ".dbo.SyncPlatby SP ")
        Dotaz.AppendLine("INNER JOIN " & ActualSystemCatalog & ".dbo.Platby P ON SP.ID = P.ID")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("SELECT * FROM " & ActualSystemCatalog & ".dbo.SyncPlatby")
        Dotaz.AppendLine("WHERE IDTerminaly = " & NotNull(Terminal))


        Return RemoteDB.SQL(Dotaz.ToString).Rows.Count
    End Function

    Friend Shared Function DejPocetNeprenesenychPruchodu() As Integer
        Dim Dotaz As New Text.StringBuilder
        Dotaz.AppendLine("SELECT * FROM LOCPruchody")
        Dotaz.AppendLine("WHERE JePreneseno = 0")

        Return LocalDB.SQL(Dotaz.ToString).Rows.Count
    End Function

    ''' <summary>
    ''' Unlike the pickup and payment counters, this one does no cleanup first. It counts every
    ''' SyncPruchody row of the terminal.
    ''' </summary>
    Friend Shared Function DejPocetNezauctovanychPruchodu() As Integer
        Dim ActualSystemCatalog As String = clsPripojeni.ActualSystemCatalog
        Dim Terminal As Integer = Jadro.Terminal.ID
        Dim Dotaz As New Text.StringBuilder
        Dotaz.AppendLine("SELECT * FROM " & ActualSystemCatalog & ".dbo.SyncPruchody ")
        Dotaz.AppendLine("WHERE IDTerminaly = " & NotNull(Terminal))

        Return RemoteDB.SQL(Dotaz.ToString).Rows.Count
    End Function

    Friend Shared Function DejPocetNeprenesenychSlozenychVydeju() As Integer
        Dim Dotaz As New Text.StringBuilder
        Dotaz.AppendLine("SELECT * FROM LOCSlozeneVydeje")
        Dotaz.AppendLine("WHERE JePreneseno = 0")

        Return LocalDB.SQL(Dotaz.ToString).Rows.Count
    End Function

    ''' <summary>
    ''' Counts the terminal's SyncSlozeneVydeje rows on the remote side without removing any of them
    ''' first.
    ''' </summary>
    Friend Shared Function DejPocetNezauctovanychSlozenychVydeju() As Integer
        Dim ActualSystemCatalog As String = clsPripojeni.ActualSystemCatalog
        Dim Terminal As Integer = Jadro.Terminal.ID
        Dim Dotaz As New Text.StringBuilder
        Dotaz.AppendLine("SELECT * FROM " & ActualSystemCatalog & ".dbo.SyncSlozeneVydeje")
        Dotaz.AppendLine("WHERE IDTerminaly = " & NotNull(Terminal))

        Return RemoteDB.SQL(Dotaz.ToString).Rows.Count
    End Function

    ''' <summary>
    ''' A restriction is counted as untransferred when it records at least one pickup
    ''' (PocetOdebranych &gt; 0), not by a JePreneseno flag.
    ''' </summary>
    Friend Shared Function DejPocetNeprenesenychNaroku() As Integer
        Dim Dotaz As New Text.StringBuilder
        Dotaz.AppendLine("SELECT * FROM LOCOmezeniOdberu")
        Dotaz.AppendLine("WHERE PocetOdebranych > 0")

        Return LocalDB.SQL(Dotaz.ToString).Rows.Count
    End Function

    ''' <summary>
    ''' Compares local one-off orders with the remote ones through the linked server name and counts
    ''' orders whose Odebrano differs. When Odebrano is NULL on either side, the &lt;&gt; comparison
    ''' is unknown, so that order is not counted.
    ''' </summary>
    Friend Shared Function DejPocetNeprenesenychObjednavek() As Integer
        Dim StravovaniCatalog As String = clsPripojeni.StravovaniCatalog
        Dim ActualServerName As String = clsPripojeni.ActualServerName

        Dim Dotaz As New Text.StringBuilder
        Dotaz.AppendLine("SELECT * FROM LOCObjednavkyJednorazove LOJ")
        Dotaz.AppendLine("INNER JOIN  [" & ActualServerName & "]." & StravovaniCatalog & ".dbo.ObjednavkyJednorazove OJ")
        Dotaz.AppendLine("ON LOJ.ID = OJ.ID AND LOJ.Odebrano <> OJ.Odebrano")

        Return LocalDB.SQL(Dotaz.ToString).Rows.Count
    End Function


#End Region

    ''' <summary>
    ''' Issues documents for this terminal's payments that have payment method 'H' and no IDDoklady
    ''' yet, one payment per dbo.VystavDoklad call.
    ''' </summary>
    Friend Shared Sub VytvorChybejiciDoklady()
        Dim ActualSystemCatalog As String = clsPripojeni.ActualSystemCatalog
        Dim Terminal As Integer = Jadro.Terminal.ID
        Dim Dotaz As New Text.StringBuilder
        ' USE switches the session to the system catalog, so the unqualified Platby, dbo.GuidLIst
        ' and dbo.VystavDoklad names resolve there.
        Dotaz.AppendLine("USE [" & ActualSystemCatalog & "]")
        Dotaz.AppendLine("DECLARE @ID as UNIQUEIDENTIFIER")
        Dotaz.AppendLine("DECLARE @IDUziv as INT")
        Dotaz.AppendLine("DECLARE @Typ as SMALLINT")
        Dotaz.AppendLine("DECLARE @IDs dbo.GuidLIst")
        Dotaz.AppendLine("")

        ' The loop ends only when no matching payment lacks IDDoklady. It therefore relies on
        ' dbo.VystavDoklad filling IDDoklady, since the same row is selected again until that
        ' happens.
        Dotaz.AppendLine("WHILE EXISTS(SELECT * FROM Platby WHERE IDDoklady IS NULL AND IDkZpusobyPlatby = 'H' AND IDTerminaly = " & Terminal & ")")
        Dotaz.AppendLine("BEGIN ")
        Dotaz.AppendLine("")
        ' The document type comes from the sign of the amount. For example, 250 gives type 0,
        ' while -250 or 0 gives type 1.
        Dotaz.AppendLine("   SELECT TOP 1 @ID=ID, @IDUziv=Zmenil, @Typ=CASE WHEN Castka>0 THEN 0 ELSE 1 END")
        Dotaz.AppendLine("   FROM Platby")
        Dotaz.AppendLine("   WHERE IDDoklady IS  NULL AND IDkZpusobyPlatby = 'H' AND IDTerminaly = " & Terminal)
        Dotaz.AppendLine("")
        Dotaz.AppendLine("   INSERT INTO @IDs SELECT @ID")
        Dotaz.AppendLine("   ")
        Dotaz.AppendLine("   EXEC dbo.VystavDoklad @Typ, @IDs, @IDUziv, ''")
        Dotaz.AppendLine("")
        ' The list is emptied after each call, so every call receives exactly the one payment ID
        ' selected in that pass.
        Dotaz.AppendLine("   DELETE FROM @IDs")
        Dotaz.AppendLine("END")

        RemoteDB.SQL(Dotaz.ToString)
    End Sub
    ''' <summary>
    ''' Returns the active catalog entries for one venue, serving period and date, ordered by window
    ''' number and keyed by ID so callers can use Rows.Find. It returns Nothing instead of an empty
    ''' table when nothing matches, so callers must check for it.
    ''' </summary>
    Public Shared Function DejKatalogObjednavekKAktualnimuJidelnicku(pProvoz As clsProvoz, pDobaVydeje As clsDobaVydeje, pDen As Date) As DataTable
        Dim Dotaz As New Text.StringBuilder
        Dotaz.AppendLine("DECLARE @IDProvoz as SMALLINT = " & NotNull(pProvoz.ID))
        Dotaz.AppendLine("DECLARE @IDDobaVydeje as SMALLINT =" & NotNull(pDobaVydeje.ID))
        Dotaz.AppendLine("DECLARE @DatumVydeje as DATE = " & NotNull(pDen))
        Dotaz.AppendLine("")
        Dotaz.AppendLine("SELECT KO.ID, KO.Zmeneno")
        Dotaz.AppendLine("FROM KatalogObjednavek KO")
        Dotaz.AppendLine("INNER JOIN Jidelnicky J ON KO.IDJidelnicky = J.ID")
        Dotaz.AppendLine("WHERE  J.DatumVydeje=@DatumVydeje AND J.IDProvozy=@IDProvoz AND J.IDDobyVydeje=@IDDobaVydeje ")
        ' Both the menu and the catalog entry must be uncancelled for an entry to be listed.
        Dotaz.AppendLine("AND J.Zruseno IS NULL AND KO.Zruseno IS NULL")
        Dotaz.AppendLine("ORDER BY KO.CisloOkna ASC")

        Dim Katalog As DataTable = RemoteDB.SQL(Dotaz.ToString)

        If Katalog.Rows.Count > 0 Then
            Katalog.PrimaryKey = {Katalog.Columns("ID")}
            Return Katalog
        End If

        Return Nothing

    End Function
    ''' <summary>
    ''' Same filter as DejKatalogObjednavekKAktualnimuJidelnicku, but it returns menu IDs and their
    ''' Zmeneno. An empty result is still returned as a keyed table, not Nothing.
    ''' </summary>
    Public Shared Function DejJidelnickyVKatalogu(pProvoz As clsProvoz, pDobaVydeje As clsDobaVydeje, pDen As Date) As DataTable
        Dim Dotaz As New Text.StringBuilder
        Dotaz.AppendLine("DECLARE @IDProvoz as SMALLINT = " & NotNull(pProvoz.ID))
        Dotaz.AppendLine("DECLARE @IDDobaVydeje as SMALLINT =" & NotNull(pDobaVydeje.ID))
        Dotaz.AppendLine("DECLARE @DatumVydeje as DATE = " & NotNull(pDen))
        Dotaz.AppendLine("")
        Dotaz.AppendLine("SELECT J.ID AS ID, J.Zmeneno")
        Dotaz.AppendLine("FROM KatalogObjednavek KO")
        Dotaz.AppendLine("INNER JOIN Jidelnicky J ON KO.IDJidelnicky = J.ID")
        Dotaz.AppendLine("WHERE  J.DatumVydeje=@DatumVydeje AND J.IDProvozy=@IDProvoz AND J.IDDobyVydeje=@IDDobaVydeje ")
        Dotaz.AppendLine("AND J.Zruseno IS NULL AND KO.Zruseno IS NULL")

        Dim Katalog As DataTable = RemoteDB.SQL(Dotaz.ToString)


        ' Setting ID as the primary key makes it a unique constraint. A menu with two active
        ' catalog entries would give a duplicate ID and the assignment would throw.
        Katalog.PrimaryKey = {Katalog.Columns("ID")}
        Return Katalog
    End Function

    ''' <summary>
    ''' Lists venues that have at least one active catalog entry on the given day, together with the
    ''' venue Zmeneno.
    ''' </summary>
    Public Shared Function DejProvozyKataloguNaDen(pDen As Date) As DataTable
        Dim ActualSystemCatalog As String = clsPripojeni.ActualSystemCatalog
        Dim Dotaz As New Text.StringBuilder
        Dotaz.AppendLine("DECLARE @Den as DATE =" & NotNull(pDen))
        Dotaz.AppendLine("")
        ' The bare Zmeneno can only come from Provozy, because the grouped subquery returns
        ' IDProvozy alone. GROUP BY leaves one row per venue, so the ID key stays unique.
        Dotaz.AppendLine("SELECT JKO.IDProvozy AS ID, Zmeneno FROM")
        Dotaz.AppendLine("(SELECT IDProvozy FROM Jidelnicky as J ")
        Dotaz.AppendLine("INNER JOIN KatalogObjednavek AS KO ON J.ID = KO.IDJidelnicky")
        Dotaz.AppendLine("WHERE J.DatumVydeje =  @Den AND KO.Zruseno IS NULL")
        Dotaz.AppendLine("GROUP BY J.IDProvozy) AS JKO INNER JOIN " & ActualSystemCatalog & ".[dbo].[Provozy] AS P")
        Dotaz.AppendLine("ON JKO.IDProvozy = P.ID")
        Dotaz.AppendLine("")

        Dim Katalog As DataTable = RemoteDB.SQL(Dotaz.ToString)

        Katalog.PrimaryKey = {Katalog.Columns("ID")}
        Return Katalog


    End Function

    ''' <summary>
    ''' Lists the serving periods that have active catalog entries for a venue on a day. Zmeneno is
    ''' taken from DobyVydeje, and grouping leaves one row per period.
    ''' </summary>
    Public Shared Function DejDobyVydejeKataloguObjednavekKDatuAProvozu(pProvoz As clsProvoz, pDen As Date) As DataTable
        Dim Dotaz As New Text.StringBuilder
        Dotaz.AppendLine("DECLARE @IDProvoz as SMALLINT = " & NotNull(pProvoz.ID))
        Dotaz.AppendLine("DECLARE @Den as DATE = " & NotNull(pDen))
        Dotaz.AppendLine("")
        Dotaz.AppendLine("SELECT JKO.IDDobyVydeje AS ID, Zmeneno FROM")
        Dotaz.AppendLine("(SELECT IDDobyVydeje FROM Jidelnicky as J ")
        Dotaz.AppendLine("INNER JOIN KatalogObjednavek AS KO ON J.ID = KO.IDJidelnicky")
        Dotaz.AppendLine("WHERE J.DatumVydeje =@Den AND KO.Zruseno IS NULL AND J.IDProvozy = @IDProvoz")
        Dotaz.AppendLine("GROUP BY J.IDDObyVydeje) AS JKO INNER JOIN DobyVydeje AS D")
        Dotaz.AppendLine("ON JKO.IDDobyVydeje = D.ID")

        Dim Katalog As DataTable = RemoteDB.SQL(Dotaz.ToString)

        Katalog.PrimaryKey = {Katalog.Columns("ID")}
        Return Katalog
    End Function

    ''' <summary>
    ''' Like DejKatalogObjednavekKAktualnimuJidelnicku but for all serving periods of the day. The
    ''' result is unordered and, when empty, is still returned as an empty keyed table.
    ''' </summary>
    Public Shared Function DejKatalogObjednavekKDatuAProvozu(pProvoz As clsProvoz, pDen As Date) As DataTable
        Dim Dotaz As New Text.StringBuilder
        Dotaz.AppendLine("DECLARE @IDProvoz as SMALLINT = " & NotNull(pProvoz.ID))
        Dotaz.AppendLine("DECLARE @DatumVydeje as DATE = " & NotNull(pDen))
        Dotaz.AppendLine("")
        Dotaz.AppendLine("SELECT KO.ID, KO.Zmeneno")
        Dotaz.AppendLine("FROM KatalogObjednavek KO")
        Dotaz.AppendLine("INNER JOIN Jidelnicky J ON KO.IDJidelnicky = J.ID")
        Dotaz.AppendLine("WHERE  J.DatumVydeje=@DatumVydeje AND J.IDProvozy=@IDProvoz ")
        Dotaz.AppendLine("AND J.Zruseno IS NULL AND KO.Zruseno IS NULL")

        Dim Katalog As DataTable = RemoteDB.SQL(Dotaz.ToString)

        Katalog.PrimaryKey = {Katalog.Columns("ID")}
        Return Katalog
    End Function


    ''' <summary>
    ''' True when any active catalog entry exists for a menu dated on or after pDen. Entries further
    ''' in the future also count.
    ''' </summary>
    Public Shared Function JeKatalogObjednavekVTydnuaDal(pDen As Date) As Boolean
        Dim Dotaz As New Text.StringBuilder
        Dotaz.AppendLine("DECLARE @Datum as DATE = " & NotNull(pDen))
        Dotaz.AppendLine("")

        Dotaz.AppendLine("SELECT KO.ID FROM Jidelnicky as J")
        Dotaz.AppendLine("INNER JOIN KatalogObjednavek AS KO ON J.ID = KO.IDJidelnicky")
        Dotaz.AppendLine("WHERE J.DatumVydeje >= @Datum  AND KO.Zruseno IS NULL")
        Dotaz.AppendLine("")

        Dim Katalog As DataTable = RemoteDB.SQL(Dotaz.ToString)
        If Katalog.Rows.Count > 0 Then Return True

        Return False
    End Function


    Public Shared Function UlozJidelnickyDoKatalogu(pJidelnickyTableString As String) As DataTable
        Dim Dotaz As New Text.StringBuilder
        Dotaz.AppendLine("BEGIN TRAN")
        ' The ID of the logged-in user is stored as Zmenil on every entry inserted by this call.
        Dotaz.AppendLine("DECLARE @Logged as SMALLINT=" & NotNull(Logged))
        Dotaz.AppendLine("DECLARE @PocetVyskytu as TINYINT")
        Dotaz.AppendLine("DECLARE @ZmenyKataloguObjednavek AS TABLE (ID INT)")
        Dotaz.AppendLine("")
        Dotaz.AppendLine(pJidelnickyTableString)
        Dotaz.AppendLine("DECLARE JidelnickyKursor CURSOR FOR")
        Dotaz.AppendLine("SELECT ID FROM @JidelnickyID ")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("--Proměnná pro výstup z kursoru")
        Dotaz.AppendLine("DECLARE @KursJidelnickyID as INT")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("	")
        Dotaz.AppendLine("	OPEN JidelnickyKursor")
        Dotaz.AppendLine("	FETCH NEXT FROM JidelnickyKursor INTO @KursJidelnickyID")
        Dotaz.AppendLine("	WHILE @@FETCH_STATUS = 0")
        Dotaz.AppendLine("	BEGIN")
        ' Only entries with Zruseno IS NULL count, so a menu whose earlier entry was cancelled
        ' gets a new one.
        Dotaz.AppendLine("		SELECT @PocetVyskytu=COUNT(*)")
        Dotaz.AppendLine("		FROM KatalogObjednavek")
        Dotaz.AppendLine("		WHERE Zruseno IS NULL AND IDJidelnicky=@KursJidelnickyID")
        Dotaz.AppendLine("		")
        ' For example, with IDs 10 and 11 where 10 already has an active entry, only 11 is
        ' inserted and one row is returned. A duplicate ID in @JidelnickyID finds the entry
        ' created on its first pass and is skipped.
        Dotaz.AppendLine("		IF @PocetVyskytu = 0")
        Dotaz.AppendLine("		BEGIN")
        Dotaz.AppendLine("			INSERT INTO KatalogObjednavek (IDJidelnicky, Zmenil, Zmeneno)")
        ' OUTPUT gathers the new catalog IDs so the final SELECT can return exactly the rows
        ' created by this call.
        Dotaz.AppendLine("			OUTPUT inserted.ID INTO @ZmenyKataloguObjednavek")
        Dotaz.AppendLine("			VALUES (@KursJidelnickyID, @Logged, GETDATE())")
        Dotaz.AppendLine("       END")
        Dotaz.AppendLine("		FETCH NEXT FROM JidelnickyKursor INTO @KursJidelnickyID")
        Dotaz.AppendLine("	END")
        Dotaz.AppendLine("	CLOSE JidelnickyKursor")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("DEALLOCATE JidelnickyKursor")
        Dotaz.AppendLine("COMMIT TRAN")
        ' This runs after COMMIT, so the returned rows already include venue, serving period and
        ' date from the joined menu.
        Dotaz.AppendLine("SELECT KO.*, J.IDDobyVydeje, J.IDProvozy, J.DatumVydeje FROM KatalogObjednavek AS KO INNER JOIN Jidelnicky as J ON KO.IDJidelnicky = J.ID WHERE  KO.ID IN (SELECT ID FROM @ZmenyKataloguObjednavek)")

        Dim datZmenyKatalogu As DataTable = RemoteDB.SQL(Dotaz.ToString)

        'Aktualizuji se objednavky
        TableBasedCollection(Of clsKatalogObjednavek, Integer).UpdateSharedTable(datZmenyKatalogu)

        ' The key is set after the rows are passed to UpdateSharedTable, and it applies only to
        ' the table returned to the caller.
        datZmenyKatalogu.PrimaryKey = {datZmenyKatalogu.Columns("ID")}

        Return datZmenyKatalogu
    End Function

    ''' <summary>
    ''' True when the menu has at least one catalog entry that is not cancelled.
    ''' </summary>
    Public Shared Function ExistujeKatalogObjednavekKJidelnicku(Jidelnicek As clsJidelnicek) As Boolean
        Dim datKatalogObjednavek As DataTable = RemoteDB.SQL("SELECT * FROM KatalogObjednavek WHERE Zruseno IS NULL AND IDJidelnicky = " & NotNull(Jidelnicek.ID))

        If datKatalogObjednavek.Rows.Count > 0 Then Return True
        Return False
    End Function

#End Region

End Class
