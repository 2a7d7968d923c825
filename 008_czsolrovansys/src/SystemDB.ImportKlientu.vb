' Synchronises the client table with an external import in one large generated T-SQL batch. Rows
' from KlientiImport are copied into a temp table and matched to existing clients, first by IDIS
' and then by RC. After filtering, they update or insert Klienti and then their addresses, towns,
' postcodes, bank accounts and hotel person types. Progress and warnings go to the task log row
' whose ID is passed in, through the shared @IDLogu variable and the PridejTextDoLogu and
' AktualizujVarovani fragments. Order matters: #TmpKlientiImport.ID must hold a client ID for
' matched and new clients before the address, account and person-type steps that join on it. After
' the batch, OdstranNepouziteKlienty runs and its count is logged in a second, smaller batch.
Imports Database
Imports System.Text
Imports cz.solrovan.common

Partial Class SystemDB
    Inherits DBBase

    Friend Shared Sub importujKlienty(ByVal IDUlohyLogy As Integer)
        Dim sd As New StringBuilder
        sd.AppendLine("DECLARE @SeznamSloupcu AS VARCHAR(MAX)")
        sd.AppendLine("DECLARE @Select AS VARCHAR(MAX)")
        sd.AppendLine("declare @sql varchar(MAX)  ")
        sd.AppendLine("")
        ' The target column list and the matching select list are kept as separate variables and
        ' must stay in the same order and count. Mobil is cut to 50 characters to fit the temp
        ' column, and a missing StavStudia becomes 'N', so inserted rows never carry a NULL
        ' status.
        sd.AppendLine("SET @SeznamSloupcu='IDIS,RC,Titul,Jmeno,Prijmeni,Pohlavi,DatumNarozeni,OP,Ulice,PSC,Obec,KodStatu,Email,Mobil,KonecStudia,CisloUctu,KodBanky,SSymbol,VarSymbol,IDFakulty,StupenStudia,Rocnik,StavStudia'")
        sd.AppendLine("SET @Select='IDIS,RC,Titul,Jmeno,Prijmeni,Pohlavi,DatumNarozeni,OP,Ulice,PSC,Obec,KodStatu,Email,SUBSTRING(Mobil,1,50),KonecStudia,CisloUctu,KodBanky,SSymbol,VarSymbol,IDFakulty,StupenStudia,Rocnik,ISNULL(StavStudia, ''N'')'")
        ' Fragments for the optional columns ZmenaStudia, SpecialniTypOsoby and IDFinancovani are
        ' spliced in here, after the base lists are set and before @sql concatenates them.
        sd.AppendLine(NactiNepovinnySloupec("ZmenaStudia"))
        sd.AppendLine(NactiNepovinnySloupec("SpecialniTypOsoby"))
        sd.AppendLine(NactiNepovinnySloupec("IDFinancovani"))
        ' The preparation procedure in the import catalog is executed only when it exists, so
        ' databases without it skip this step.
        sd.AppendLine("IF OBJECT_ID('[" & clsPripojeni.ImportExportCatalog & "].[dbo].PripravDataKlientiImport', 'P') IS NOT NULL")
        sd.AppendLine("EXEC [" & clsPripojeni.ImportExportCatalog & "].[dbo].PripravDataKlientiImport")
        ' The INSERT is held as text because its column lists are assembled at run time. It is
        ' only executed later, after both #KI and #TmpKlientiImport exist.
        sd.AppendLine("SELECT @sql = 'INSERT INTO #TmpKlientiImport(' + @SeznamSloupcu + ') SELECT ' + @Select + ' FROM #KI'")
        sd.AppendLine("")
        sd.AppendLine("")
        ' The log row ID is rendered as a SQL literal; every log and warning statement below
        ' filters UlohyLogy by @IDLogu.
        sd.AppendLine("DECLARE @IDLogu int=" & clsSQLDatabase.NotNull(IDUlohyLogy))
        sd.AppendLine("CREATE TABLE #TmpKlientiImport (")
        ' IDinternal identifies each import row independently of any client ID and is the key used
        ' to pair newly inserted Klienti rows and invalid emails back to their source rows.
        sd.AppendLine(vbTab & "IDinternal int PRIMARY KEY NOT NULL IDENTITY(1,1),")
        ' ID stays NULL until the row is matched to an existing client or a new client is inserted
        ' for it; NULL therefore means "new client" in the insert step.
        sd.AppendLine(vbTab & "ID int NULL,")
        sd.AppendLine(vbTab & "IDIS varchar(20) COLLATE CZECH_CI_AS NOT NULL DEFAULT(''),")
        sd.AppendLine(vbTab & "RC varchar(10) COLLATE CZECH_CI_AS NOT NULL DEFAULT(''),")
        sd.AppendLine(vbTab & "Titul varchar(50) COLLATE CZECH_CI_AS NULL,")
        sd.AppendLine(vbTab & "Jmeno varchar(50) COLLATE CZECH_CI_AS NULL,")
        sd.AppendLine(vbTab & "Prijmeni varchar(50) COLLATE CZECH_CI_AS NULL,")
        sd.AppendLine(vbTab & "Pohlavi char(1) COLLATE CZECH_CI_AS NOT NULL DEFAULT(''),")
        sd.AppendLine(vbTab & "DatumNarozeni Date NULL,")
        sd.AppendLine(vbTab & "OP varchar(20) COLLATE CZECH_CI_AS NULL,")
        sd.AppendLine(vbTab & "Ulice varchar(100) COLLATE CZECH_CI_AS NULL,")
        sd.AppendLine(vbTab & "PSC varchar(6) COLLATE CZECH_CI_AS NULL,")
        sd.AppendLine(vbTab & "Obec varchar(50) COLLATE CZECH_CI_AS NULL,")
        sd.AppendLine(vbTab & "KodStatu char(3) COLLATE CZECH_CI_AS NULL,")
        sd.AppendLine(vbTab & "Email varchar(200) COLLATE CZECH_CI_AS NULL,")
        sd.AppendLine(vbTab & "Mobil varchar(50) COLLATE CZECH_CI_AS NULL,")
        sd.AppendLine(vbTab & "KonecStudia date NULL,")
        sd.AppendLine(vbTab & "CisloUctu varchar(17) COLLATE CZECH_CI_AS NULL,")
        sd.AppendLine(vbTab & "KodBanky char(4) COLLATE CZECH_CI_AS NULL,")
        sd.AppendLine(vbTab & "SSymbol varchar(10) COLLATE CZECH_CI_AS NULL,")
        sd.AppendLine(vbTab & "VarSymbol varchar(10) COLLATE CZECH_CI_AS NULL,")
        sd.AppendLine(vbTab & "IDFakulty varchar(10) COLLATE CZECH_CI_AS NULL,")
        sd.AppendLine(vbTab & "StupenStudia varchar(1) COLLATE CZECH_CI_AS NULL,")
        sd.AppendLine(vbTab & "Rocnik int NULL,")
        sd.AppendLine(vbTab & "PscInserted bit NOT NULL Default(0),")
        sd.AppendLine(vbTab & "StavStudia char(1) COLLATE CZECH_CI_AS NULL,")
        sd.AppendLine(vbTab & "ZmenaStudia date NULL,")
        sd.AppendLine(vbTab & "SpecialniTypOsoby VARCHAR(20) NULL,")
        sd.AppendLine("   IDFinancovani INT NULL")
        sd.AppendLine(")")
        ' Indexes cover the three columns used for joins: IDIS and RC for matching, ID for every
        ' later join to Klienti.
        sd.AppendLine("CREATE INDEX ixIDIS ON #TmpKlientiImport(IDIS) ")
        sd.AppendLine("CREATE INDEX ixRC ON #TmpKlientiImport(RC)")
        sd.AppendLine("CREATE INDEX ixID ON #TmpKlientiImport(ID)")
        sd.AppendLine("")
        ' These table variables receive OUTPUT rows from the client and address inserts, so the
        ' generated IDs can be paired back to the import rows.
        sd.AppendLine("DECLARE @NoviKlienti TABLE(ID int,IDInternal int)")
        sd.AppendLine("DECLARE @NoveAdresy TABLE(ID int,IDKlienta int)")
        sd.AppendLine("")
        ' PridejTextDoLogu takes a SQL string expression, not a .NET string, which is why its
        ' argument carries its own inner quotes and may concatenate computed values.
        sd.Append(PridejTextDoLogu("'Vložení dat do tempové tabulky'"))
        sd.AppendLine("SELECT * INTO #KI FROM [" & clsPripojeni.ImportExportCatalog & "].dbo.KlientiImport")
        ' With ANSI_WARNINGS OFF, SQL Server silently truncates strings that are too long for a
        ' temp column instead of failing the whole insert. The setting is restored right after the
        ' dynamic INSERT.
        sd.AppendLine("SET ANSI_WARNINGS OFF")
        sd.AppendLine("EXEC (@sql)")
        sd.AppendLine("SET ANSI_WARNINGS ON")
        ' A copy of the raw imported rows is kept in the permanent table KlientiZImportu; any
        ' previous copy is dropped first so SELECT INTO can recreate it.
        sd.AppendLine("IF EXISTS(SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='KlientiZImportu') DROP TABLE KlientiZImportu")
        sd.AppendLine("SELECT * INTO KlientiZImportu FROM #TmpKlientiImport")
        sd.AppendLine(PridejTextDoLogu("'Import obsahuje ' + CAST((SELECT COUNT(*) FROM #TmpKlientiImport) AS VARCHAR(8000)) + ' záznamů.'"))
        sd.AppendLine(PridejTextDoLogu("'Import klientů se stejným IDISem.'"))
        sd.AppendLine("")
        sd.AppendLine("-- najdu klienty se stejným IDISem ")
        ' Matching by IDIS comes first. Empty IDIS values are excluded so that blank keys never
        ' match each other, and cancelled clients (Zruseno set) are never matched.
        sd.AppendLine("UPDATE #TmpKlientiImport")
        sd.AppendLine("SET ID=K.ID")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("INNER JOIN Klienti K ON (KI.IDIS=K.IDIS AND KI.IDIS<>'' AND K.Zruseno IS NULL)")
        sd.AppendLine("")
        sd.AppendLine(PridejTextDoLogu("'Nalezeno ' + CAST(@@ROWCOUNT as varchar) + ' shod.'"))
        sd.AppendLine("")
        sd.AppendLine(PridejTextDoLogu("'Import klientů se stejným RČ'"))
        ' Matching by RC is a fallback only for rows still without an ID. The stored RC must be
        ' longer than 6 characters, so a 6-character value such as '123456' never matches.
        sd.AppendLine("UPDATE #TmpKlientiImport")
        sd.AppendLine("SET ID=K.ID")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("INNER JOIN Klienti K ON (K.RC=KI.RC AND KI.RC<>'' AND K.Zruseno IS NULL) ")
        sd.AppendLine("WHERE LEN(ISNULL(K.RC,''))>6 AND KI.ID IS NULL")
        sd.AppendLine("")
        sd.AppendLine(PridejTextDoLogu("'Nalezeno ' + CAST(@@ROWCOUNT as varchar) + ' shod.'"))
        sd.AppendLine("")
        ' Rows with neither a usable RC (at most 6 characters) nor an IDIS cannot be matched later
        ' and are dropped. @@ROWCOUNT is captured into @Pocet at once because the next statement
        ' would reset it.
        sd.AppendLine("DELETE FROM #TmpKlientiImport ")
        sd.AppendLine("WHERE LEN(ISNULL(RC,''))<=6 AND ISNULL(IDIS,'')=''")
        sd.AppendLine("")
        sd.AppendLine("DECLARE @Pocet as INT = @@ROWCOUNT")
        sd.AppendLine(PridejTextDoLogu("'Nalezeno ' + CAST(@Pocet as varchar) + ' záznamů bez IDISu a RČ. Dále se nebudou zpracovávat.'"))
        sd.AppendLine(AktualizujVarovani("@IDLogu", "@Pocet"))
        sd.AppendLine("-- kontrola, zda není nějaký záznam obsažen vícekrát")
        ' Collects existing client IDs that more than one import row matched, for example two
        ' import rows with different IDIS but the same RC pointing to one client.
        sd.AppendLine("SELECT ID")
        sd.AppendLine("INTO #KolidujiciKlienti")
        sd.AppendLine("FROM #TmpKlientiImport")
        sd.AppendLine("WHERE ID IS NOT NULL")
        sd.AppendLine("GROUP BY ID ")
        sd.AppendLine("HAVING COUNT(ID)>1")
        sd.AppendLine("")
        ' The IF guards only the single UPDATE that follows. The warning count on the next
        ' AktualizujVarovani line is applied whether or not collisions were found.
        sd.AppendLine("IF @@ROWCOUNT>0")
        sd.AppendLine("UPDATE UlohyLogy")
        sd.AppendLine("SET Zprava=Zprava + CHAR(13) + CONVERT(VARCHAR,getdate(),108) + ' Více klientů v importu odpovídá klientovi v ISKAMu: ' + ")
        sd.AppendLine(" REPLACE(SUBSTRING(")
        ' The rows are concatenated via FOR XML PATH(''). Each entry starts with '~', and REPLACE
        ' turns the markers into '; ' plus CR, so every listed client appears on its own line of
        ' the log text.
        sd.AppendLine("(SELECT  '~' + 'IDIS: ' + KI.IDIS + ', RČ' + KI.RC + ', ' + ', ' + KI.Jmeno +' ' + KI.Prijmeni ")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("INNER JOIN #KolidujiciKlienti GKI ON GKI.ID=KI.ID")
        sd.AppendLine("FOR XML PATH('')),4,10000000),'~','; ' + CHAR(13)),Zmeneno=GetDate(),Zmenil=" & Logged)
        sd.AppendLine("WHERE ID=@IDLogu")
        sd.AppendLine(AktualizujVarovani("@IDLogu", "(SELECT COUNT(*) FROM #KolidujiciKlienti)"))
        sd.AppendLine("")
        ' Every import row of a colliding client is removed, not just the extras, so none of them
        ' updates that client in this run.
        sd.AppendLine("DELETE #TmpKlientiImport ")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("INNER JOIN #KolidujiciKlienti GKI ON GKI.ID=KI.ID ")
        sd.AppendLine("IF @@ROWCOUNT>0")
        sd.AppendLine(PridejTextDoLogu("'Výše zmínění klienti nebudou importováni.'"))
        sd.AppendLine("")
        sd.AppendLine("-- najdu nevalidní emaily")
        sd.AppendLine("SELECT IDinternal,IDIS,RC,Jmeno,Prijmeni,Email")
        sd.AppendLine("INTO #NevalidniEmaily")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("WHERE NOT (email NOT LIKE '%[^a-z0-9@._-]%' AND email like '%_@_%_.__%') AND ISNULL(KI.Email,'')<>''")
        sd.AppendLine("")
        sd.AppendLine("IF @@ROWCOUNT>0 -- pokud jsem našel nějaké nevalidní emaily ")
        sd.AppendLine("UPDATE UlohyLogy")
        sd.AppendLine("SET Zprava=Zprava + CHAR(13) + CONVERT(VARCHAR,getdate(),108) + ' Nevalidní emaily: ' + ")
        sd.AppendLine(" REPLACE(SUBSTRING(")
        sd.AppendLine("(SELECT  '~' + 'IDIS: ' + NE.IDIS + ', RČ' + NE.RC + ', ' + NE.Jmeno +' ' + NE.Prijmeni + ', email: ' +NE.email ")
        sd.AppendLine("FROM #NevalidniEmaily NE")
        sd.AppendLine("FOR XML PATH('')),4,10000000),'~','; ' + CHAR(13)),Zmeneno=GetDate(),Zmenil=" & Logged)
        sd.AppendLine("WHERE ID=@IDLogu")
        sd.AppendLine(AktualizujVarovani("@IDLogu", "(SELECT COUNT(*) FROM #NevalidniEmaily)"))
        sd.AppendLine("")
        sd.AppendLine("-- nevalidní emaily smažu z importních dat")
        ' Invalid emails are blanked rather than deleting the row, so the client is still
        ' imported, just without an email.
        sd.AppendLine("UPDATE #TmpKlientiImport")
        sd.AppendLine("SET Email=''")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("INNER JOIN #NevalidniEmaily NE ON NE.IDInternal=KI.IDinternal ")
        sd.AppendLine("")
        sd.AppendLine(PridejTextDoLogu("'Importuji informace o klientech.'"))
        sd.AppendLine("-- updatuju informace o klientech v tabulce klienti")
        ' Updates matched clients. Gender F or Z maps to 'Z' and anything else, including empty,
        ' maps to 'M'. OP, Email and Mobil are filled only when the stored value is empty. Birth
        ' date and end of study keep the stored value when the import has NULL. Study level D
        ' becomes P and X becomes A.
        sd.AppendLine("UPDATE Klienti ")
        sd.AppendLine("SET IDIS=KI.IDIS,RC=KI.RC,Titul=KI.Titul,Jmeno=KI.Jmeno,Prijmeni=KI.Prijmeni,")
        sd.AppendLine(vbTab & "Pohlavi=CASE WHEN KI.Pohlavi='F' OR KI.Pohlavi='Z' THEN 'Z' ELSE 'M' END,DatumNarozeni=ISNULL(KI.DatumNarozeni, K.DatumNarozeni),OP=CASE WHEN ISNULL(K.OP,'')='' THEN ISNULL(KI.OP,'') ELSE K.OP END,VarSymbol=KI.VarSymbol,")
        sd.AppendLine(vbTab & "Email=CASE WHEN K.Email='' THEN ISNULL(KI.Email,'') ELSE K.Email END , -- pokud je již zadán email, nebudu jej aktualizovat")
        sd.AppendLine(vbTab & "Mobil=CASE WHEN ISNULL(K.Mobil,'')='' THEN ISNULL(KI.Mobil, '') ELSE K.Mobil END,KonecStudia=ISNULL(KI.KonecStudia, K.KonecStudia),Zmenil=" & Logged & ",Zmeneno=GETDATE(),")
        ' IDFirmy comes from the faculty lookup F and keeps the stored value when no company has
        ' that ESID.
        sd.AppendLine(vbTab & "IDkStupneStudia= CASE WHEN KI.StupenStudia IS NOT NULL THEN CASE KI.StupenStudia WHEN 'D' THEN 'P' WHEN 'X' THEN 'A' ELSE KI.StupenStudia END ELSE IDkStupneStudia END,IDFirmy=CASE WHEN F.ID IS NULL THEN IDFirmy ELSE F.ID END,")
        ' Status 'U' from the import is ignored when no faculty was found. DatumZmenyStudia takes
        ' the imported ZmenaStudia if present; otherwise it becomes now only when the status
        ' differs from the stored one.
        sd.AppendLine(vbTab & "IDkStavyStudia=CASE WHEN F.ID IS NULL AND KI.StavStudia = 'U' THEN IDkStavyStudia ELSE KI.StavStudia END,DatumZmenyStudia=CASE WHEN KI.ZmenaStudia IS NULL THEN CASE WHEN IDkStavyStudia<>KI.StavStudia THEN GETDATE() ELSE DatumZmenyStudia END ELSE KI.ZmenaStudia END")
        sd.AppendLine("   , Rocnik=KI.Rocnik, IDFinancovani=KI.IDFinancovani")
        sd.AppendLine("FROM Klienti K")
        sd.AppendLine("INNER JOIN #TmpKlientiImport KI ON K.ID=KI.ID ")
        ' Picks one company per faculty code: the highest ZkratkaFakulty first, with NULL or empty
        ' abbreviations last, then the lowest ID on ties.
        sd.AppendLine("OUTER APPLY (SELECT TOP 1 ID FROM Firmy WITH (NOLOCK) WHERE ESID=KI.IDFakulty ORDER BY ISNULL(ZkratkaFakulty,'' ) DESC, ID) F")
        ' The WHERE clause repeats each SET expression so that only clients whose values would
        ' actually change are written. This keeps Zmeneno untouched and makes the logged count the
        ' number of real changes. NULL dates compare through a 1900-01-01 placeholder.
        sd.AppendLine("WHERE K.IDIS<>KI.IDIS")
        sd.AppendLine(vbTab & vbTab & "OR K.RC<>KI.RC")
        sd.AppendLine(vbTab & vbTab & "OR ISNULL(K.Titul,'')<>ISNULL(KI.Titul,'')")
        sd.AppendLine(vbTab & vbTab & "OR ISNULL(K.Jmeno,'')<>ISNULL(KI.Jmeno,'')")
        sd.AppendLine(vbTab & vbTab & "OR ISNULL(K.Prijmeni,'')<>ISNULL(KI.Prijmeni,'')")
        sd.AppendLine(vbTab & vbTab & "OR K.Pohlavi<>CASE WHEN KI.Pohlavi='F' OR KI.Pohlavi='Z' THEN 'Z' ELSE 'M' END")
        sd.AppendLine(vbTab & vbTab & "OR ISNULL(K.DatumNarozeni,CONVERT(date,'1900-01-01',120))<>ISNULL(KI.DatumNarozeni,CONVERT(date,'1900-01-01',120))")
        sd.AppendLine(vbTab & vbTab & "OR ISNULL(K.OP,'')<>CASE WHEN ISNULL(K.OP,'')='' THEN ISNULL(KI.OP,'') ELSE ISNULL(K.OP,'') END")
        sd.AppendLine(vbTab & vbTab & "OR ISNULL(K.VarSymbol,'')<>ISNULL(KI.VarSymbol,'')")
        sd.AppendLine(vbTab & vbTab & "OR K.Email<>CASE WHEN K.Email='' THEN ISNULL(KI.Email,'') ELSE K.Email END")
        sd.AppendLine(vbTab & vbTab & "OR K.Mobil<>CASE WHEN ISNULL(K.Mobil,'')='' THEN ISNULL(KI.Mobil, '') ELSE K.Mobil END")
        sd.AppendLine(vbTab & vbTab & "OR ISNULL(K.KonecStudia,CONVERT(date,'1900-01-01',120))<>ISNULL(KI.KonecStudia,CONVERT(date,'1900-01-01',120))")
        sd.AppendLine(vbTab & vbTab & "OR ISNULL(K.IDkStupneStudia,'')<>CASE WHEN KI.StupenStudia IS NOT NULL THEN CASE KI.StupenStudia WHEN 'D' THEN 'P' WHEN 'X' THEN 'A' ELSE KI.StupenStudia END ELSE ISNULL(K.IDkStupneStudia,'') END")
        sd.AppendLine(vbTab & vbTab & "OR ISNULL(K.IDFirmy,-1)<>ISNULL(F.ID,-1)")
        sd.AppendLine(vbTab & vbTab & "OR IDkStavyStudia<>CASE WHEN F.ID IS NULL AND KI.StavStudia = 'U' THEN IDkStavyStudia ELSE KI.StavStudia END")
        sd.AppendLine(vbTab & vbTab & "OR ISNULL(K.DatumZmenyStudia,CONVERT(date,'1900-01-01',120))<>ISNULL(KI.ZmenaStudia,ISNULL(K.DatumZmenyStudia,CONVERT(date,'1900-01-01',120)))")
        sd.AppendLine("       OR ISNULL(K.Rocnik,0)<>ISNULL(KI.Rocnik,0)")
        sd.AppendLine("       OR ISNULL(K.IDFinancovani,-1)<>ISNULL(KI.IDFinancovani,-1)")
        sd.AppendLine("")
        ' @@ROWCOUNT here still refers to the UPDATE above, because the blank line adds no
        ' statement.
        sd.AppendLine(PridejTextDoLogu("' Provedeno ' + CAST(@@ROWCOUNT as varchar) + ' změn.'"))
        sd.AppendLine(PridejTextDoLogu("'Vložím nové klienty.'"))
        sd.AppendLine("-- vložím nové klienty")
        ' New clients are rows still without an ID. Zmenil is the literal -2, and the status
        ' change date is set to now for any status other than 'S'. Since StavStudia defaults to
        ' 'N' at load time, a row with no status gets a date.
        sd.AppendLine("INSERT INTO Klienti(IDIS,RC,Titul,Jmeno,Prijmeni,DatumNarozeni,OP,Email,Mobil,KonecStudia,Zmenil,Zmeneno,")
        sd.AppendLine(vbTab & "Pohlavi,IDkStupneStudia,VarSymbol,IDFirmy,IDkStavyStudia,DatumZmenyStudia, ")
        sd.AppendLine(vbTab & "IDKlientiNahrada -- tohle je zde dočasně, abych to spároval s tempovou tabulku, později se to vymaže")
        sd.AppendLine(vbTab & ")")
        ' OUTPUT of an INSERT ... SELECT can only return columns of the inserted row. IDInternal
        ' is therefore parked in IDKlientiNahrada so each new client ID can be paired with its
        ' import row.
        sd.AppendLine("OUTPUT inserted.ID,inserted.IDKlientiNahrada INTO @NoviKlienti(ID,IDInternal)")
        sd.AppendLine("SELECT KI.IDIS,KI.RC,KI.Titul,KI.Jmeno,KI.Prijmeni,KI.DatumNarozeni,ISNULL(KI.OP,''),ISNULL(KI.Email,''),ISNULL(KI.Mobil,''),KI.KonecStudia,-2,GETDATE(),")
        sd.AppendLine(vbTab & "CASE WHEN KI.Pohlavi='F' OR KI.Pohlavi='Z' THEN 'Z' ELSE 'M' END,CASE KI.StupenStudia WHEN 'D' THEN 'P' WHEN 'X' THEN 'A' ELSE KI.StupenStudia END,KI.VarSymbol,F.ID,KI.StavStudia,CASE WHEN KI.StavStudia<>'S' THEN GETDATE() ELSE NULL END,  ")
        sd.AppendLine(vbTab & "KI.IDInternal")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("OUTER APPLY (SELECT TOP 1 ID FROM Firmy WITH (NOLOCK) WHERE ESID=KI.IDFakulty ORDER BY ISNULL(ZkratkaFakulty,'' ) DESC, ID) F")
        sd.AppendLine("WHERE KI.ID IS NULL")
        sd.AppendLine("-- vymažu výše zmiňovaný sloupec")
        ' Clears the parked IDInternal values once @NoviKlienti holds the pairing.
        sd.AppendLine("UPDATE Klienti ")
        sd.AppendLine("SET IDKlientiNahrada=NULL")
        sd.AppendLine("FROM Klienti K ")
        sd.AppendLine("INNER JOIN @NoviKlienti NK ON NK.ID=K.ID")
        sd.AppendLine("")
        ' Writes the new client IDs back into the temp table, so the address, account and
        ' person-type steps treat new and matched clients alike.
        sd.AppendLine("UPDATE #TmpKlientiImport")
        sd.AppendLine("SET ID=NK.ID")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("INNER JOIN @NoviKlienti NK ON NK.IDInternal=KI.IDinternal ")
        sd.AppendLine(PridejTextDoLogu("'Vloženo ' + CAST(@@ROWCOUNT as varchar) + ' nových klientů.'"))
        sd.AppendLine("-- klientům, kteří už nejsou v pohledu KlientiImport (nejsou z jakéhokoliv důvodu aktivní), nastavím StavStudia na ukončené (K)")
        ' Any client whose IDIS no longer appears in the processed import is set to status 'K'
        ' with today's change date. Rows removed earlier as duplicates or without identifiers
        ' therefore do not count as present. Clients already at 'K' are skipped, so their date is
        ' kept.
        sd.AppendLine("UPDATE Klienti SET IDkStavyStudia='K', DatumZmenyStudia=GETDATE() ")
        sd.AppendLine("FROM Klienti ")
        sd.AppendLine("WHERE IDIS NOT IN (SELECT IDIS FROM #TmpKlientiImport) AND IDkStavyStudia<>'K' ")
        sd.AppendLine(PridejTextDoLogu("'Počet klientů s ukončeným studiem (zaměstnaneckým poměrem): ' + CAST(@@ROWCOUNT as varchar)"))
        sd.AppendLine("------------------------------------------------------------------------------------------------------------")
        sd.AppendLine("------------------------------------------------------------------------------------------------------------")
        sd.AppendLine("------------------------------------------------------------------------------------------------------------")
        sd.AppendLine("UPDATE UlohyLogy")
        sd.AppendLine("SET Zprava=Zprava + CHAR(13) + CONVERT(VARCHAR,getdate(),108) + ' Špatné zkratky států: ' +")
        ' Distinct unknown country codes are joined as ', ABC, XYZ', and SUBSTRING from position 3
        ' drops the leading separator. ISNULL keeps the log text from becoming NULL when every
        ' code is known.
        sd.AppendLine("ISNULL(SUBSTRING((SELECT DISTINCT ', ' + KI.KodStatu")
        sd.AppendLine(vbTab & "FROM #TmpKlientiImport KI")
        ' ISNULL on both sides means a missing KodStatu counts as known only when Staty has a row
        ' with an empty or NULL Kod.
        sd.AppendLine(vbTab & "LEFT JOIN Staty S ON ISNULL(S.Kod,'')=ISNULL(KI.KodStatu,'')  ")
        sd.AppendLine(vbTab & "WHERE S.ID IS NULL")
        sd.AppendLine(vbTab & "FOR XML PATH('')),3,100000),'') + CHAR(13) + 'Vytvořím adresy klientům, kteří je nemají.',Zmeneno=GetDate()")
        sd.AppendLine("WHERE ID=@IDLogu")
        sd.AppendLine(AktualizujVarovani("@IDLogu", "SELECT COUNT(DISTINCT KI.KodStatu) FROM #TmpKlientiImport KI LEFT JOIN Staty S ON ISNULL(S.Kod,'')=ISNULL(KI.KodStatu,'') WHERE S.ID IS NULL"))
        sd.AppendLine("")
        sd.AppendLine("-- Vytvořím nové adresy pro klienty, kteří je nemají")
        ' Creates an address for each imported client with no existing address. Zamek 0 marks it
        ' unlocked, so the later street and locality updates may change it. OUTPUT can only return
        ' inserted columns, so the client ID is parked in IDPSC.
        sd.AppendLine("INSERT INTO Adresy(Zamek,Zmeneno,Zmenil,IDPSC,Ulice )")
        sd.AppendLine("OUTPUT inserted.ID,inserted.IDPSC INTO @NoveAdresy(ID,IDKlienta)")
        sd.AppendLine("SELECT 0,GETDATE(),-2,K.ID,KI.Ulice")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("INNER JOIN Klienti K ON K.ID=KI.ID ")
        sd.AppendLine("LEFT JOIN Adresy A ON A.ID=K.IDAdresy ")
        sd.AppendLine("WHERE A.ID IS NULL")
        sd.AppendLine("-- vymažu dočasný sloupec")
        ' Clears the parked client IDs from IDPSC before the addresses are linked to their
        ' clients.
        sd.AppendLine("UPDATE Adresy ")
        sd.AppendLine("SET IDPSC=NULL")
        sd.AppendLine("FROM Adresy A")
        sd.AppendLine("INNER JOIN @NoveAdresy NA ON NA.ID=A.ID ")
        sd.AppendLine("")
        sd.AppendLine("UPDATE Klienti ")
        sd.AppendLine("SET IDAdresy=NA.ID")
        sd.AppendLine("FROM Klienti K")
        sd.AppendLine("INNER JOIN @NoveAdresy NA ON NA.IDKlienta=K.ID ")
        sd.AppendLine(PridejTextDoLogu("'Vloženo ' + CAST(@@ROWCOUNT as varchar) + ' adres.'"))
        sd.AppendLine("------------------------------------------------------------------------------------------------------------")
        sd.AppendLine("-- změním ulice")
        ' Only unlocked addresses (Zamek=0) get the imported street; locked addresses keep theirs.
        sd.AppendLine("UPDATE Adresy")
        sd.AppendLine("SET Ulice=KI.Ulice,Zmenil=" & Logged & ",Zmeneno=GetDate() ")
        sd.AppendLine("FROM Adresy A ")
        sd.AppendLine("INNER JOIN Klienti K ON K.IDAdresy=A.ID")
        sd.AppendLine("INNER JOIN #TmpKlientiImport KI ON K.ID=KI.ID ")
        sd.AppendLine("WHERE ISNULL(A.Ulice,'')<>ISNULL(KI.Ulice,'') AND A.Zamek=0 ")
        sd.AppendLine(PridejTextDoLogu("'Změněno ' + CAST(@@ROWCOUNT as varchar) + ' ulic.'"))
        sd.AppendLine("-- Do tempové tabulky pro import si dám sloupce IDStaty, IDObce, IDCastiObce as IDPSC")
        sd.AppendLine("")
        ' Working columns for the resolved country, town, town part and postcode IDs are added
        ' only now, after the client and address steps that did not need them.
        sd.AppendLine("ALTER TABLE #TmpKlientiImport")
        sd.AppendLine("ADD IDStaty INT NULL, IDObce INT NULL, IDCastiObce INT NULL, IDPSC INT NULL")
        sd.AppendLine("")
        sd.AppendLine("-- určím si IDStaty pomocí joinu do států")
        ' Countries resolve only by exact code; rows left with a NULL IDStaty are skipped by every
        ' town-creating step below.
        sd.AppendLine("UPDATE KI")
        sd.AppendLine("SET IDStaty=S.ID")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("INNER JOIN Staty S ON S.Kod=KI.KodStatu")
        sd.AppendLine("")
        sd.AppendLine("-- V importu si doplním obec tam, kde je stát a není obec")
        ' An empty town name is replaced by the country name, cut to 50 characters to fit the Obec
        ' column.
        sd.AppendLine("UPDATE KI")
        sd.AppendLine("SET Obec=LEFT(S.Nazev, 50)")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("INNER JOIN Staty S ON S.ID=KI.IDStaty")
        sd.AppendLine("WHERE ISNULL(KI.Obec,'')=''")
        sd.AppendLine("")
        sd.AppendLine("-- u klientů, kde je adresa OK nebo zamčená, nastavím IDObce a IDCastiObce")
        ' Keeps the client's current town and town part when the address is locked, or when Obec
        ' matches the stored locality in the same country. For town 'Brno' and part 'Zabovresky',
        ' the accepted forms are 'Brno - Zabovresky', 'Brno-Zabovresky', 'Brno Zabovresky' and
        ' 'Brno'.
        sd.AppendLine("UPDATE KI")
        sd.AppendLine("SET IDObce=O.ID, IDCastiObce=CO.ID")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("INNER JOIN Klienti K ON K.ID=KI.ID")
        sd.AppendLine("INNER JOIN Adresy A ON A.ID=K.IDAdresy")
        sd.AppendLine("INNER JOIN CastiObce CO ON CO.ID=A.IDCastiObce")
        sd.AppendLine("INNER JOIN Obce O ON O.ID=CO.IDObce")
        sd.AppendLine("INNER JOIN Staty S ON S.ID=KI.IDStaty AND O.IDStaty=S.ID")
        sd.AppendLine("WHERE A.Zamek=1 OR (KI.Obec =ISNULL(O.Mesto,'') + ' - ' + CO.Nazev OR KI.Obec=ISNULL(O.Mesto,'') + '-' + CO.Nazev OR KI.Obec=ISNULL(O.Mesto,'') + ' ' + CO.Nazev OR KI.Obec=ISNULL(O.Mesto,''))")
        sd.AppendLine("")
        sd.AppendLine("-- u klientů, kde je PSC OK nebo je zamčená adresa, nastavím IDPSC")
        ' Keeps the current postcode when the address is locked or the codes match with spaces
        ' ignored, so '602 00' equals '60200'. The join also requires the town part resolved in
        ' the previous step.
        sd.AppendLine("UPDATE KI")
        sd.AppendLine("SET IDPSC=PSC.ID")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("INNER JOIN Klienti K ON K.ID=KI.ID")
        sd.AppendLine("INNER JOIN Adresy A ON A.ID=K.IDAdresy")
        sd.AppendLine("LEFT JOIN PSC ON PSC.ID=A.IDPSC AND PSC.IDCastiObce=A.IDCastiObce AND KI.IDCastiObce=A.IDCastiObce")
        sd.AppendLine("WHERE A.Zamek=1 OR (REPLACE(PSC.PSC,' ','')=REPLACE(KI.PSC,' ',''))")
        sd.AppendLine("")
        sd.AppendLine("-- pokusím se doplnit všechny ID-čka tam, kde to přesně sedí na záznamy v katalogu - nejprve katalogové (mají Kód)")
        ' Rows still without a postcode are resolved against the catalogue by postcode plus town
        ' name. Parts with a Kod are tried first; the second pass accepts any part but only fills
        ' rows the first pass left NULL.
        sd.AppendLine("UPDATE KI")
        sd.AppendLine("SET IDPSC=PSC.ID, IDCastiObce=CO.ID, IDObce=O.ID")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("INNER JOIN PSC ON REPLACE(PSC.PSC,' ','')=REPLACE(KI.PSC,' ','')")
        sd.AppendLine("INNER JOIN CastiObce CO ON CO.ID=PSC.IDCastiObce AND CO.Kod IS NOT NULL")
        sd.AppendLine("INNER JOIN Obce O ON O.ID=CO.IDObce AND KI.IDStaty=O.IDStaty")
        sd.AppendLine("WHERE KI.IDPSC IS NULL AND (KI.Obec =ISNULL(O.Mesto,'') + ' - ' + CO.Nazev OR KI.Obec=ISNULL(O.Mesto,'') + '-' + CO.Nazev OR KI.Obec=ISNULL(O.Mesto,'') + ' ' + CO.Nazev OR KI.Obec=ISNULL(O.Mesto,''))")
        sd.AppendLine("--     - a potom klidně i nekatalogové")
        sd.AppendLine("UPDATE KI")
        sd.AppendLine("SET IDPSC=PSC.ID, IDCastiObce=CO.ID, IDObce=O.ID")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("INNER JOIN PSC ON REPLACE(PSC.PSC,' ','')=REPLACE(KI.PSC,' ','')")
        sd.AppendLine("INNER JOIN CastiObce CO ON CO.ID=PSC.IDCastiObce ")
        sd.AppendLine("INNER JOIN Obce O ON O.ID=CO.IDObce AND KI.IDStaty=O.IDStaty")
        sd.AppendLine("WHERE KI.IDPSC IS NULL AND (KI.Obec =ISNULL(O.Mesto,'') + ' - ' + CO.Nazev OR KI.Obec=ISNULL(O.Mesto,'') + '-' + CO.Nazev OR KI.Obec=ISNULL(O.Mesto,'') + ' ' + CO.Nazev OR KI.Obec=ISNULL(O.Mesto,''))")
        sd.AppendLine("")
        sd.AppendLine("-- kompletní shoda i s PSČ se nepovedla, takže zkusím najít jen část obce a obec")
        ' Without a postcode match, town and town part are searched by name alone, using the same
        ' four name forms within the client's country.
        sd.AppendLine("UPDATE KI")
        sd.AppendLine("SET IDCastiObce=O.IDCastiObce, IDObce=O.IDObce")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("CROSS JOIN (SELECT CO.Nazev as CastObce, O.Mesto as Mesto, CO.ID as IDCastiObce, O.ID as IDObce, O.IDStaty")
        sd.AppendLine(vbTab & vbTab & vbTab & "FROM CastiObce CO ")
        sd.AppendLine(vbTab & vbTab & vbTab & "INNER JOIN Obce O ON O.ID=CO.IDObce) O")
        sd.AppendLine("WHERE KI.IDCastiObce IS NULL AND KI.IDStaty=O.IDStaty AND (KI.Obec =ISNULL(O.Mesto,'') + ' - ' + CastObce OR KI.Obec=ISNULL(O.Mesto,'') + '-' + CastObce OR KI.Obec=ISNULL(O.Mesto,'') + ' ' + CastObce OR KI.Obec=ISNULL(O.Mesto,''))")
        sd.AppendLine("")
        sd.AppendLine("-- a pokud ani to ne, tak alespoň obec")
        ' As a last match, only the town is taken, and only when Obec equals the town name
        ' exactly.
        sd.AppendLine("UPDATE KI")
        sd.AppendLine("SET  IDObce=O.ID")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("INNER JOIN Obce O ON KI.IDStaty=O.IDStaty")
        sd.AppendLine("WHERE KI.IDObce IS NULL  AND (KI.Obec =ISNULL(O.Mesto,''))")
        sd.AppendLine("")
        sd.AppendLine("-- a teď musím ""shora"" vyrobit to, co chybí")
        sd.AppendLine("-- Nejprve Obce")
        ' Creates missing towns. DISTINCT means two clients with the same unknown town in one
        ' country produce a single Obce row, which the following UPDATE then links by name.
        sd.AppendLine("INSERT INTO Obce (Mesto, IDStaty, Zmenil, Zmeneno)")
        sd.AppendLine("SELECT DISTINCT Obec, IDStaty, " & Logged & ", GetDate()")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("WHERE KI.IDObce IS NULL AND KI.IDStaty IS NOT NULL")
        sd.AppendLine("-- a doplním vazbu na právě vytvořenou obec")
        sd.AppendLine("UPDATE KI")
        sd.AppendLine("SET  IDObce=O.ID")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("INNER JOIN Obce O ON KI.IDStaty=O.IDStaty")
        sd.AppendLine("WHERE KI.IDObce IS NULL  AND (KI.Obec =O.Mesto)")
        sd.AppendLine("")
        sd.AppendLine("-- Části obcí")
        ' Missing town parts are created under the resolved town and named after the whole Obec
        ' text. A new town 'X' therefore gets a part 'X', which the next UPDATE finds by that
        ' name.
        sd.AppendLine("INSERT INTO CastiObce (Nazev, IDObce, Zmenil, Zmeneno)")
        sd.AppendLine("SELECT DISTINCT Obec, IDObce, " & Logged & ", GetDate()")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("WHERE KI.IDCastiObce IS NULL AND KI.IDObce IS NOT NULL")
        sd.AppendLine("-- a doplním vazbu na právě vytvořenou část obce")
        sd.AppendLine("UPDATE KI")
        sd.AppendLine("SET  IDCastiObce=CO.ID")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("INNER JOIN CastiObce CO ON KI.IDObce=CO.IDObce")
        sd.AppendLine("WHERE KI.IDCastiObce IS NULL  AND (CO.Nazev =KI.Obec)")
        sd.AppendLine("")
        sd.AppendLine("-- PSČ")
        ' Missing postcodes are created per town part. An absent postcode becomes an empty string,
        ' and the relink compares exact strings, with no space removal, through the same ISNULL.
        sd.AppendLine("INSERT INTO PSC (PSC, IDCastiObce, Zmenil, Zmeneno)")
        sd.AppendLine("SELECT DISTINCT ISNULL(PSC,''), IDCastiObce, " & Logged & ", GetDate()")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("WHERE KI.IDPSC IS NULL AND KI.IDCastiObce IS NOT NULL")
        sd.AppendLine("-- a doplním vazbu")
        sd.AppendLine("UPDATE KI")
        sd.AppendLine("SET  IDPSC=PSC.ID")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("INNER JOIN PSC ON KI.IDCastiObce=PSC.IDCastiObce")
        sd.AppendLine("WHERE KI.IDPSC IS NULL  AND (PSC.PSC =ISNULL(KI.PSC,''))")
        sd.AppendLine("")
        sd.AppendLine("-- Teď bych měl mít v TmpKlientiImport vyplněná všechna ID-čka, takže je na čase upravit adresy klientů")
        ' Only unlocked addresses with both IDs resolved and at least one of them different are
        ' changed. OUTPUT inserted.* also returns the changed address rows to the caller as a
        ' result set.
        sd.AppendLine("UPDATE A")
        sd.AppendLine("SET IDCastiObce=KI.IDCastiObce, IDPSC=KI.IDPSC, Zmenil=" & Logged & ", Zmeneno=getdate()")
        sd.AppendLine("OUTPUT inserted.*")
        sd.AppendLine("FROM #TmpKlientiImport KI")
        sd.AppendLine("INNER JOIN Klienti K ON K.ID=KI.ID")
        sd.AppendLine("INNER JOIN Adresy A ON A.ID=K.IDAdresy")
        sd.AppendLine("WHERE A.Zamek=0 AND (KI.IDCastiObce<>ISNULL(A.IDCastiObce,-1) OR KI.IDPSC<>ISNULL(A.IDPSC,-1))")
        sd.AppendLine("AND KI.IDCastiObce IS NOT NULL AND KI.IDPSC IS NOT NULL")
        sd.AppendLine("")
        sd.AppendLine("")
        sd.AppendLine("UPDATE UlohyLogy")
        ' @@ROWCOUNT is the number of addresses updated just above; this log entry records -1 as
        ' Zmenil.
        sd.AppendLine("SET Zprava=Zprava + CHAR(13) + CONVERT(VARCHAR,getdate(),108) + ' Aktualizováno ' + CAST(@@ROWCOUNT as varchar) + ' nezamčených adres.',Zmeneno=GetDate(),Zmenil=-1")
        sd.AppendLine("WHERE ID=@IDLogu")
        sd.AppendLine("------------------------------------------------------------------------------------------------------------")
        sd.AppendLine("-- aktualizuji účty")
        sd.AppendLine("-- budu pouze vkládat nové, staré nechám bez povšimnutí")
        sd.AppendLine("")
        sd.AppendLine("DECLARE @Ucty TABLE(ID int)")
        sd.AppendLine("")
        ' No column links a new account to its client, so each client's ID is first written into
        ' IBAN. Only clients without an account whose import row has both bank code and account
        ' number get one. Existing accounts are never touched.
        sd.AppendLine("INSERT INTO Ucty(IBAN,Zmenil,Zmeneno)")
        sd.AppendLine("OUTPUT inserted.ID INTO @Ucty ")
        sd.AppendLine("SELECT KI.ID," & Logged & ",GETDATE() -- tohle je trošku šílenost... abych navázal správně klienta na účet, tak si vytvořím nejprve účty ke všem klientům,")
        sd.AppendLine("FROM #TmpKlientiImport KI -- kteří je nemají a mají v importuúčet zadán. Problém je v tom, že nemám kam uložit vazbu klienta na účet, tak si to uložím do IBANu")
        sd.AppendLine("INNER JOIN Klienti K ON K.ID=KI.ID AND K.IDUcty IS NULL  -- ID klienta v IBANu se odstraní pří samotném updatu účtu")
        sd.AppendLine("WHERE K.IDUcty IS NULL AND KI.KodBanky IS NOT NULL AND KI.CisloUctu IS NOT NULL")
        sd.AppendLine("")
        sd.AppendLine("UPDATE Klienti")
        sd.AppendLine("SET IDUcty=U.ID ")
        sd.AppendLine("FROM Klienti K")
        ' The link matches IBAN to the client ID as text, limited to accounts created in this run
        ' via @Ucty, so an older account with a numeric IBAN is not picked up.
        sd.AppendLine("INNER JOIN Ucty U ON U.IBAN=CAST(K.ID AS varchar(12)) ")
        sd.AppendLine("INNER JOIN @Ucty U2 ON U2.ID=U.ID ")
        sd.AppendLine("")
        sd.AppendLine("-- updatuju nové účty")
        sd.AppendLine("UPDATE Ucty ")
        ' Replaces the placeholder client ID with the real value computed by dbo.IBAN from the
        ' bank code and the account number without dashes, for example '19-123456' becoming
        ' '19123456'.
        sd.AppendLine("SET IBAN=dbo.IBAN(KI.KodBanky,REPLACE(KI.CisloUctu,'-','')),Zmenil=" & Logged & ",Zmeneno=GETDATE()")
        sd.AppendLine("FROM Ucty U")
        sd.AppendLine("INNER JOIN Klienti K ON K.IDUcty=U.ID")
        sd.AppendLine("INNER JOIN #TmpKlientiImport KI ON KI.ID=K.ID")
        sd.AppendLine("INNER JOIN @Ucty U2 ON U2.ID=U.ID ")
        sd.AppendLine("UPDATE UlohyLogy")
        sd.AppendLine("SET Zprava=Zprava + CHAR(13) + CONVERT(VARCHAR,getdate(),108) + ' Vloženo ' + CAST(@@ROWCOUNT as varchar) + ' nových účtů.',Zmeneno=GetDate(),Zmenil=" & Logged & "")
        sd.AppendLine("WHERE ID=@IDLogu")
        sd.AppendLine("-- uklid nepoužitých adres")
        sd.AppendLine("DECLARE @UklidAdres AS VARCHAR(MAX)")
        ' Builds a DELETE for addresses older than 5 days that are referenced by no column whose
        ' name starts with IDAdresy. The 5-day limit keeps addresses created in this run.
        sd.AppendLine("SET @UklidAdres='DELETE FROM Adresy WHERE Zmeneno<DATEADD(d,-5,GetDate()) AND ID NOT IN (' +")
        sd.AppendLine("(SELECT REPLACE(REPLACE(REPLACE(")
        ' FOR XML PATH returns one <row><x>...</x></row> element per matching column. The REPLACE
        ' calls strip the tags and join the parts with UNION, giving for example 'SELECT IDAdresy
        ' FROM Klienti WHERE IDAdresy IS NOT NULL UNION SELECT ...'.
        sd.AppendLine(vbTab & "CAST((SELECT ' SELECT ' + COLUMN_NAME + ' FROM ' + TABLE_NAME + ' WHERE ' + COLUMN_NAME + ' IS NOT NULL ' as x")
        sd.AppendLine(vbTab & "FROM INFORMATION_SCHEMA.COLUMNS x")
        sd.AppendLine(vbTab & "WHERE COLUMN_NAME LIKE 'IDAdresy%'")
        sd.AppendLine(vbTab & "FOR XML PATH) as VARCHAR(MAX))")
        sd.AppendLine(vbTab & ",'</x></row><row><x>',' UNION '),'<row><x>',''),'</x></row>','')) + ')'")
        sd.AppendLine("")
        sd.AppendLine("EXEC(@UklidAdres)")
        sd.AppendLine("")
        sd.AppendLine("-- úklid nepoužitých částí obce")
        ' Deletes town parts that no address uses, only outside the default country and only when
        ' last changed more than a day ago. Parts created by this run are therefore kept.
        sd.AppendLine("DELETE FROM CO")
        sd.AppendLine("FROM CastiObce CO")
        sd.AppendLine("INNER JOIN Obce O ON O.ID=CO.IDObce")
        sd.AppendLine("WHERE CO.ID  NOT IN (SELECT IDCastiObce FROM Adresy WHERE IDCastiObce IS NOT NULL)")
        sd.AppendLine("AND O.IDStaty<>" & clsSQLDatabase.NotNull(clsParametr.Jadro.VychoziStat.Hodnota.ID) & " AND CO.Zmeneno<dateadd(d,-1,GetDate())")
        sd.AppendLine("UPDATE UlohyLogy")
        sd.AppendLine("SET Zprava=Zprava + CHAR(13) + CONVERT(VARCHAR,getdate(),108) + ' Odstraněno ' + CAST(@@ROWCOUNT as varchar) + ' nepoužitých zahraničních částí obce.',Zmeneno=GetDate(),Zmenil=" & Logged & "")
        sd.AppendLine("WHERE ID=@IDLogu")
        sd.AppendLine("-- úklid obcí bez částí (to nebudu ani vypisovat, nedá se na to odnikud dostat")
        ' Towns left without any part are deleted regardless of country or age.
        sd.AppendLine("DELETE FROM Obce")
        sd.AppendLine("WHERE ID NOT IN (SELECT IDObce FROM CastiObce WHERE IDObce IS NOT NULL)")
        sd.AppendLine("")
        sd.AppendLine("-- vyplnění tabulky SpecialniTypyOsob v hotelové databázi")
        ' The hotel database table is synchronised only when at least one import row carries a
        ' special person type; otherwise it is left as it is.
        sd.AppendLine("IF EXISTS(SELECT * FROM #TmpKlientiImport WHERE SpecialniTypOsoby IS NOT NULL)")
        sd.AppendLine("BEGIN")
        ' Removes entries for clients who no longer have a special type. The UPDATE then sets the
        ' remaining entries: 'XXX' maps to -1, and an unknown code maps to 0.
        sd.AppendLine("   DELETE FROM [" & clsPripojeni.HotelCatalog & "].dbo.SpecialniTypyOsob")
        sd.AppendLine("   WHERE IDKlienti NOT IN (SELECT ID FROM #TmpKlientiImport WHERE SpecialniTypOsoby IS NOT NULL)")
        sd.AppendLine("   ")
        sd.AppendLine("   UPDATE STO")
        sd.AppendLine("   SET IDTypyOsob=CASE WHEN KI.SpecialniTypOsoby='XXX' THEN -1 ELSE ISNULL(TOs.ID,0) END")
        sd.AppendLine("   FROM [" & clsPripojeni.HotelCatalog & "].dbo.SpecialniTypyOsob STO")
        sd.AppendLine("   INNER JOIN #TmpKlientiImport KI ON KI.ID=STO.IDKlienti")
        sd.AppendLine("   LEFT JOIN [" & clsPripojeni.HotelCatalog & "].dbo.TypyOsob TOs ON TOs.Zkratka=KI.SpecialniTypOsoby")
        sd.AppendLine("   ")
        ' Inserts entries for every import row without one, including rows with no type. Those get
        ' 0 and, like unknown codes, are removed by the final DELETE.
        sd.AppendLine("   INSERT INTO [" & clsPripojeni.HotelCatalog & "].dbo.SpecialniTypyOsob (IDKlienti, IDTypyOsob)")
        sd.AppendLine("   SELECT KI.ID, CASE WHEN KI.SpecialniTypOsoby='XXX' THEN -1 ELSE ISNULL(TOs.ID,0) END")
        sd.AppendLine("   FROM #TmpKlientiImport KI")
        sd.AppendLine("   LEFT JOIN [" & clsPripojeni.HotelCatalog & "].dbo.SpecialniTypyOsob STO ON KI.ID=STO.IDKlienti")
        sd.AppendLine("   LEFT JOIN [" & clsPripojeni.HotelCatalog & "].dbo.TypyOsob TOs ON TOs.Zkratka=KI.SpecialniTypOsoby")
        sd.AppendLine("   WHERE STO.IDKlienti IS NULL")
        sd.AppendLine("   DELETE FROM [" & clsPripojeni.HotelCatalog & "].dbo.SpecialniTypyOsob WHERE IDTypyOsob=0")
        sd.AppendLine("END")
        ' The processed temp table, including the resolved ID columns, is kept as
        ' KlientiZImportuUpr after any previous copy is dropped.
        sd.AppendLine("IF EXISTS(SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='KlientiZImportuUpr') DROP TABLE KlientiZImportuUpr")
        sd.AppendLine("SELECT * INTO KlientiZImportuUpr FROM #TmpKlientiImport")
        ' The whole generated script goes to the server in one RemoteDB.SQL call, with 1200 passed
        ' as the second argument.
        RemoteDB.SQL(sd.ToString, 1200)

        ' Runs after the import batch has finished, so it sees the clients inserted and updated by
        ' this run.
        Dim pocetOdstranenychKlientu As Integer = OdstranNepouziteKlienty()
        sd = New StringBuilder
        ' @IDLogu is declared again because the variable from the first batch does not survive
        ' into this one; the count is embedded directly into the log message literal.
        sd.AppendLine("DECLARE @IDLogu int=" & clsSQLDatabase.NotNull(IDUlohyLogy))
        sd.AppendLine(PridejTextDoLogu("'Bylo smazáno " & pocetOdstranenychKlientu & " klientů bez návazností'"))
        RemoteDB.SQL(sd.ToString)
    End Sub

End Class
