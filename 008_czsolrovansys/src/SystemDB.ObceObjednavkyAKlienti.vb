' Shared data-access helpers that each build one T-SQL batch as text and either run it through
' RemoteDB.SQL or return it for a caller to run. Together they import a municipality,
' municipality-part, street and postcode catalogue from an XML file; produce the next order
' number; recompute and sum accommodation prices for an order; check whether an order has
' catering; and find or create clients from a name or an identity document. Within a batch, steps
' share temp tables, table variables and SQL variables, so the order of statements matters. Most
' literal values are embedded through clsSQLDatabase.NotNull, and catalog names are spliced in
' brackets. Methods share no state except the database itself.
Imports System.Text
Imports cz.solrovan.common

Partial Friend Class SystemDB
    Inherits DBBase


    ''' <summary>
    ''' Načte katalog obcí,částí obcí a ulic ze zadané cesty
    ''' </summary>
    Friend Shared Sub nactiKatalogObciCastiObciAUlic(ByVal Cesta As String)
        ' A default state is required because every newly inserted Obce row takes its ID; without
        ' it an error dialog is shown and nothing runs.
        If clsParametr.Jadro.VychoziStat.Hodnota Is Nothing Then
            DBBase.Jadro.ErrorDialog("Není nastaven výchozí stát.")
            Exit Sub
        End If


        ' The batch must run in this order: flatten the XML, add missing towns, add parts (which
        ' look up the new towns), add postcodes and streets (which look up the new parts), move
        ' addresses off parts that have no Kod, then delete orphans.
        Dim SQL As New System.Text.StringBuilder
        SQL.AppendLine("DECLARE @idoc int")
        SQL.AppendLine("DECLARE @doc varchar(MAX)")
        ' @xml is the parameter bound to the file bytes further down; it is cast to varchar(MAX)
        ' so sp_xml_preparedocument can parse it.
        SQL.AppendLine("SELECT @doc=CAST(@xml AS varchar(MAX))")
        SQL.AppendLine("EXEC sp_xml_preparedocument @idoc OUTPUT, @doc")
        SQL.AppendLine("")
        SQL.AppendLine("SELECT DISTINCT *")
        SQL.AppendLine("INTO #tmp")
        ' One row per PSC element under a street, with the part and town values read from its
        ' ancestors; DISTINCT folds repeats, e.g. two streets of one part sharing the same
        ' postcode give one row.
        SQL.AppendLine("FROM   OPENXML (@idoc, '/Obce/O/CO/U/PSC',0)")
        SQL.AppendLine("	WITH(PSC varchar(10) '.',")
        SQL.AppendLine("		CastObce varchar(50) '../../Nazev',")
        SQL.AppendLine("		CastObceKod int '../../Kod',")
        SQL.AppendLine("		Obec varchar(50) '../../../Mesto',")
        SQL.AppendLine("		ObecKod int '../../../Kod')")
        SQL.AppendLine("INSERT INTO Obce (Mesto,Kod,IDStaty,Zmenil,Zmeneno)")
        SQL.AppendLine("SELECT DISTINCT T.Obec,T.ObecKod," & clsSQLDatabase.NotNull(clsParametr.Jadro.VychoziStat.Hodnota.ID) & "," & clsSQLDatabase.NotNull(Jadro.PrihlasenyUzivatel.ID) & ",GetDate()")
        SQL.AppendLine("FROM #tmp T")
        ' LEFT JOIN plus "O.ID IS NULL" is an anti-join: only towns whose Kod is not yet stored
        ' are inserted, so re-importing the same file adds no duplicate towns.
        SQL.AppendLine("LEFT JOIN Obce O ON O.Kod=T.ObecKod")
        SQL.AppendLine("WHERE O.ID IS NULL")
        SQL.AppendLine("INSERT INTO CastiObce  (Nazev,IDObce,Kod,Zmenil,Zmeneno)")
        SQL.AppendLine("SELECT DISTINCT T.CastObce,O.ID,T.CastObceKod," & clsSQLDatabase.NotNull(Jadro.PrihlasenyUzivatel.ID) & ",GetDate()")
        SQL.AppendLine("FROM #Tmp T")
        SQL.AppendLine("LEFT JOIN CastiObce CO ON CO.Kod=T.CastObceKod")
        ' The INNER JOIN resolves the parent town ID by Kod, which works only because the town
        ' insert above has already run.
        SQL.AppendLine("INNER JOIN Obce O ON O.Kod=T.ObecKod")
        SQL.AppendLine("WHERE CO.ID IS NULL")
        SQL.AppendLine("INSERT INTO PSC (PSC,IDCastiObce,Zmenil,Zmeneno)")
        SQL.AppendLine("SELECT DISTINCT T.PSC,CO.ID," & clsSQLDatabase.NotNull(Jadro.PrihlasenyUzivatel.ID) & ",GetDate()")
        SQL.AppendLine("FROM #tmp T")
        SQL.AppendLine("INNER JOIN CastiObce CO ON CO.Kod=T.CastObceKod")
        ' A postcode is unique per pair of part and PSC text; rows without a PSC value are
        ' skipped.
        SQL.AppendLine("LEFT JOIN PSC ON PSC.IDCastiObce=CO.ID AND PSC.PSC=T.PSC")
        SQL.AppendLine("WHERE PSC.ID IS NULL AND T.PSC IS NOT NULL")
        SQL.AppendLine("SELECT DISTINCT *")
        SQL.AppendLine("INTO #tmpUlice")
        ' Second read over street elements; a street is inserted only if its part already exists
        ' by Kod and it has a name.
        SQL.AppendLine("FROM   OPENXML (@idoc, '/Obce/O/CO/U',0)")
        SQL.AppendLine("	WITH(PSC varchar(10) 'PSC',")
        SQL.AppendLine("		Nazev varchar(50) 'Nazev',")
        SQL.AppendLine("		UliceKod int 'Kod',")
        SQL.AppendLine("		CastObceKod int '../Kod')")
        ' The XML handle is released here, after both OPENXML reads; any OPENXML placed after this
        ' line would have no document.
        SQL.AppendLine("EXEC sp_xml_removedocument @idoc")
        SQL.AppendLine("INSERT INTO Ulice (Nazev,IDCastiObce,Kod,Zmenil,Zmeneno)")
        SQL.AppendLine("SELECT DISTINCT  T.Nazev,CO.ID,T.UliceKod," & clsSQLDatabase.NotNull(Jadro.PrihlasenyUzivatel.ID) & ",GetDate()")
        SQL.AppendLine("FROM #tmpUlice T")
        SQL.AppendLine("LEFT JOIN Ulice U ON U.Kod=T.UliceKod")
        SQL.AppendLine("LEFT JOIN CastiObce CO ON CO.Kod=T.CastObceKod")
        SQL.AppendLine("WHERE U.ID IS NULL AND CO.ID IS NOT NULL AND T.Nazev IS NOT NULL")
        ' Addresses still pointing to a part without Kod are moved to a catalogue part that shares
        ' the same postcode text, when the old name is "Town - Part" or "Town-Part"; e.g. an old
        ' part "Town - North" with PSC 12345 moves to the coded part "North" of "Town" that owns a
        ' PSC row 12345, and IDPSC switches to that row.
        SQL.AppendLine("UPDATE Adresy ")
        SQL.AppendLine("SET IDCastiObce=COPSC.ID,IDPSC=P.ID")
        SQL.AppendLine("FROM Adresy A ")
        SQL.AppendLine("INNER JOIN CastiObce CO ON CO.ID=A.IDCastiObce AND CO.Kod IS NULL ")
        SQL.AppendLine("INNER JOIN PSC PA ON PA.ID=A.IDPSC ")
        SQL.AppendLine("INNER JOIN PSC P ON PA.PSC=P.PSC AND P.ID<>PA.ID ")
        SQL.AppendLine("INNER JOIN CastiObce COPSC ON COPSC.ID=P.IDCastiObce AND COPSC.Kod IS NOT NULL")
        SQL.AppendLine("INNER JOIN Obce O ON O.ID=COPSC.IDObce ")
        SQL.AppendLine("WHERE ( CO.Nazev=O.Mesto + ' - ' + COPSC.Nazev OR CO.Nazev=O.Mesto + '-' + COPSC.Nazev )")
        SQL.AppendLine("")
        ' Second remap: the old part's name equals the town name itself, allowing either hyphen
        ' spacing.
        SQL.AppendLine("UPDATE Adresy ")
        SQL.AppendLine("SET IDCastiObce=COPSC.ID,IDPSC=P.ID")
        SQL.AppendLine("FROM Adresy A ")
        SQL.AppendLine("INNER JOIN CastiObce CO ON CO.ID=A.IDCastiObce AND CO.Kod IS NULL ")
        SQL.AppendLine("INNER JOIN PSC PA ON PA.ID=A.IDPSC ")
        SQL.AppendLine("INNER JOIN PSC P ON PA.PSC=P.PSC AND P.ID<>PA.ID ")
        SQL.AppendLine("INNER JOIN CastiObce COPSC ON COPSC.ID=P.IDCastiObce AND COPSC.Kod IS NOT NULL")
        SQL.AppendLine("INNER JOIN Obce O ON O.ID=COPSC.IDObce ")
        SQL.AppendLine("WHERE O.Mesto=CO.Nazev OR  O.Mesto=REPLACE(CO.Nazev,'-',' - ') OR O.Mesto=REPLACE(CO.Nazev,' - ','-')")
        ' After remapping, code-less parts no address uses are removed, then code-less towns left
        ' without parts, then postcodes whose part is gone; each delete depends on the one before
        ' it.
        SQL.AppendLine(" DELETE CastiObce ")
        SQL.AppendLine("FROM CastiObce CO")
        SQL.AppendLine("LEFT JOIN Adresy A ON CO.ID=A.IDCastiObce ")
        SQL.AppendLine("WHERE Kod IS NULL AND A.ID IS NULL 			")
        SQL.AppendLine("")
        SQL.AppendLine("DELETE Obce")
        SQL.AppendLine("FROM Obce O")
        SQL.AppendLine("LEFT JOIN CastiObce CO ON CO.IDObce=O.ID ")
        SQL.AppendLine("WHERE O.Kod IS NULL AND CO.ID IS NULL")
        SQL.AppendLine("")
        SQL.AppendLine("DELETE PSC")
        SQL.AppendLine("FROM PSC ")
        SQL.AppendLine("LEFT JOIN CastiObce CO ON PSC.IDCastiObce = CO.ID")
        SQL.AppendLine("WHERE CO.ID IS NULL")

        ' The whole file is read into memory and bound as the @xml parameter.
        Dim table As New clsSQLDatabase.DbTableType("@xml", My.Computer.FileSystem.ReadAllBytes(Cesta))
        RemoteDB.SQL(SQL.ToString, {table}.ToList, 5 * 60)
    End Sub


    ''' <summary>
    ''' Returns the SQL text without executing it. The format comes from the RadaObjednavek
    ''' parameter: %Y%, %YY% and %YYYY% become the last digit, last two digits or full current year,
    ''' and the run of # marks the counter.
    ''' </summary>
    Friend Shared Function DotazProVytvoreniNoveObjednavky() As String
        Dim SQL = New StringBuilder
        SQL.AppendLine("DECLARE @Datum as DATE")
        SQL.AppendLine("DECLARE @FormatRady as VARCHAR(100)")
        SQL.AppendLine("SELECT @Datum = GetDate()")
        SQL.AppendLine("SELECT TOP 1 @FormatRady = " & clsSQLDatabase.NotNull(clsParametr.Jadro.RadaObjednavek.Hodnota))
        SQL.AppendLine("SET @FormatRady=REPLACE(@FormatRady,'%Y%',cast(YEAR(@Datum) % 10 as VARCHAR(10)))")
        SQL.AppendLine("SET @FormatRady=REPLACE(@FormatRady,'%YY%',cast(YEAR(@Datum) % 100 as VARCHAR(10)))")
        SQL.AppendLine("SET @FormatRady=REPLACE(@FormatRady,'%YYYY%',cast(YEAR(@Datum) as VARCHAR(10)))")

        SQL.AppendLine("DECLARE @Start INT")
        SQL.AppendLine("DECLARE @Length INT")
        ' @Start is the first #, @Length the length of the # run; when the run ends the string,
        ' PATINDEX returns 0, so the fallback uses the rest. E.g. 'OBJ24-####': Start 7, PATINDEX
        ' 0 gives -1, so Length = 10-7+1 = 4.
        SQL.AppendLine("SET @Start=PATINDEX('%#%',@FormatRady)		")
        SQL.AppendLine("SET @Length=PATINDEX('%[^#]%',SUBSTRING(@FormatRady,@Start,100))-1")
        SQL.AppendLine("IF (@Length<0)")
        SQL.AppendLine("	SET @Length=DATALENGTH(@FormatRady)-@Start+1")

        SQL.AppendLine("INSERT INTO [" & clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky (Cislo, PlatbaFakturou, IDkStavyObjednavky, SrazetZeMzdy, IDUzivateleZadal, DatumZadani, Zmenil, Zmeneno, Barva)")
        SQL.AppendLine("VALUES (")
        ' Takes the highest existing number that fits the pattern (# as [0-9]), cuts out its
        ' counter, adds 1, left-pads with zeros and puts it back: 'OBJ24-0041' gives 'OBJ24-0042'.
        ' With no match, MAX is NULL, ISNULL gives 0 and the result is '0001'. String MAX works
        ' because all matches have the same fixed width.
        SQL.AppendLine("		(SELECT STUFF(@FormatRady, @Start, @Length, ")
        SQL.AppendLine("					RIGHT( '0000000000' + CAST( ISNULL(CAST(SUBSTRING(MAX(Cislo),@Start, @Length) as INT),0)+1 as VARCHAR(50)),@Length)) ")
        SQL.AppendLine("		FROM [" & clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky")
        SQL.AppendLine("		WHERE Cislo LIKE REPLACE(@FormatRady,'#','[0-9]'))")
        ' The colour is one of four fixed values chosen by FLOOR(RAND()*4), which is 0 to 3.
        SQL.AppendLine("		, 0,'N',0," & clsSQLDatabase.NotNull(Logged) & ",GETDATE(), " & clsSQLDatabase.NotNull(Logged) & ",GETDATE(), CASE FLOOR(RAND()*4) WHEN 0 THEN 10501951 WHEN 1 THEN 12027649 WHEN 2 THEN 7829604	ELSE 9110913 END)")
        Return SQL.ToString
    End Function


    ''' <summary>
    ''' Does nothing when no hotel catalog is configured. XACT_ABORT ON makes any runtime error roll
    ''' back the whole transaction instead of leaving some stays repriced.
    ''' </summary>
    Friend Shared Sub PrepocitejCenu(ByVal Objednavka As clsObjednavka)
        Dim CatalogHotel As String = clsPripojeni.HotelCatalog
        If CatalogHotel Is Nothing Then
            Exit Sub
        End If
        Dim SQL As String
        Dim Builder As New System.Text.StringBuilder
        Builder.AppendLine("SET XACT_ABORT ON")
        Builder.AppendLine("BEGIN TRAN")
        Builder.AppendLine("DECLARE @IDObjednavky AS INT =" & clsSQLDatabase.NotNull(Objednavka.ID))
        Builder.AppendLine("DECLARE @Skupiny AS TABLE (ID INT)")
        Builder.AppendLine("INSERT INTO @Skupiny")
        Builder.AppendLine("SELECT ID")
        Builder.AppendLine("FROM [" & CatalogHotel & "].dbo.Skupiny")
        Builder.AppendLine("WHERE IDObjednavky = @IDObjednavky AND Zruseno IS NULL")
        ' Both loops count fetches against a precomputed row count rather than checking
        ' @@FETCH_STATUS.
        Builder.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Skupiny")
        Builder.AppendLine("DECLARE @IDSkupiny AS INT")
        Builder.AppendLine("DECLARE @Counter AS INT = 0")
        Builder.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @Skupiny)")
        Builder.AppendLine("DECLARE @Ubytovani AS TABLE (ID INT, Cena MONEY, Sleva DECIMAL(9,6))")
        Builder.AppendLine("DECLARE Kursor2 CURSOR FOR SELECT ID FROM @Ubytovani")
        Builder.AppendLine("DECLARE @IDUbytovani AS INT")
        Builder.AppendLine("DECLARE @Counter2 AS INT = 0")
        Builder.AppendLine("DECLARE @Length2 AS INT = 0")
        Builder.AppendLine("DECLARE @CenaUbytovani AS MONEY")
        Builder.AppendLine("OPEN Kursor")
        Builder.AppendLine("WHILE @Counter < @Length")
        Builder.AppendLine("BEGIN")
        Builder.AppendLine("   FETCH NEXT FROM Kursor INTO @IDSkupiny")
        Builder.AppendLine("   INSERT INTO @Ubytovani")
        Builder.AppendLine("   SELECT ID, Cena, Sleva")
        Builder.AppendLine("   FROM [" & CatalogHotel & "].dbo.Ubytovani")
        ' Stays of type 'L' and cancelled stays are not repriced.
        Builder.AppendLine("   WHERE IDSkupiny = @IDSkupiny AND IDkTypyUbytovani <> 'L' AND Zruseno IS NULL")
        Builder.AppendLine("   SET @Counter2 = 0")
        Builder.AppendLine("   SET @Length2 = (SELECT COUNT(*) FROM @Ubytovani)")
        Builder.AppendLine("   OPEN Kursor2")
        Builder.AppendLine("   WHILE @Counter2 < @Length2")
        Builder.AppendLine("   BEGIN")
        Builder.AppendLine("       FETCH NEXT FROM Kursor2 INTO @IDUbytovani")
        ' The price comes from the hotel catalog's VypoctiCenuUbytovani over the stay's Zacatek
        ' and Konec, rounded to PocetMistZaokrouhleni places; a NULL result is stored as 0.
        Builder.AppendLine("       SET @CenaUbytovani = (SELECT ISNULL(ROUND([" & CatalogHotel & "].dbo.VypoctiCenuUbytovani(ID, Zacatek, Konec)," & clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota & "),0) FROM [" & CatalogHotel & "].dbo.Ubytovani WHERE ID=@IDUbytovani)")
        Builder.AppendLine("       UPDATE [" & CatalogHotel & "].dbo.Ubytovani")
        Builder.AppendLine("       SET Cena = @CenaUbytovani, Zmenil =" & clsSQLDatabase.NotNull(Logged) & ", Zmeneno = GETDATE()")
        Builder.AppendLine("       WHERE ID=@IDUbytovani")
        Builder.AppendLine("       SET @Counter2 += 1")
        Builder.AppendLine("   END")
        Builder.AppendLine("   CLOSE Kursor2")
        Builder.AppendLine("   SET @Counter += 1")
        Builder.AppendLine("END")
        Builder.AppendLine("CLOSE Kursor")
        Builder.AppendLine("COMMIT TRAN")
        SQL = Builder.ToString
        ' Failures are logged and passed on to the caller.
        Try
            RemoteDB.SQL(SQL)
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' True as soon as at least one ObjednavkyStravovani row references the order.
    ''' </summary>
    Friend Shared Function JeObjednavkaVStravovani(ByVal Objednavka As clsObjednavka) As Boolean
        Dim StravovaniCatalog As String = clsPripojeni.StravovaniCatalog
        Dim SQL As New StringBuilder
        SQL.AppendLine("DECLARE @IDObjednavky INT =" & clsSQLDatabase.NotNull(Objednavka.ID))
        SQL.AppendLine("SELECT * FROM [" & StravovaniCatalog & "].dbo.ObjednavkyStravovani WHERE IDObjednavky = @IDObjednavky")
        Dim Table As DataTable = RemoteDB.SQL(SQL.ToString)
        Return Table.Rows.Count > 0
    End Function

    ''' <summary>
    ''' Sums stay prices of non-cancelled groups of the order, then adds service prices. A NULL
    ''' total is returned as 0, so the result is never Nothing.
    ''' </summary>
    Friend Shared Function DejCenuUbytovaci(ByVal Objednavka As clsObjednavka) As Decimal?
        Dim CatalogHotel As String = clsPripojeni.HotelCatalog
        Dim SQL As StringBuilder = New StringBuilder
        SQL.AppendLine("")
        SQL.AppendLine("DECLARE @IDObjednavky INT =" & clsSQLDatabase.NotNull(Objednavka.ID))
        SQL.AppendLine("DECLARE @Cena MONEY")
        SQL.AppendLine("")
        SQL.AppendLine("SELECT @Cena =  SUM(ISNULL(U.Cena,0))")
        SQL.AppendLine("FROM  [" & CatalogHotel & "].dbo.Skupiny S ")
        SQL.AppendLine("LEFT JOIN [" & CatalogHotel & "].dbo.Ubytovani U ON U.IDSkupiny = S.ID")
        SQL.AppendLine("WHERE IDObjednavky = @IDObjednavky AND S.Zruseno IS NULL AND U.Zruseno IS NULL")
        SQL.AppendLine("")
        SQL.AppendLine("")
        ' Each service uses CenaRucne when set, otherwise Cena, otherwise 0.
        SQL.AppendLine("SELECT @Cena += ISNULL(SUM(ISNULL(S.CenaRucne,ISNULL(S.Cena,0))),0) ")
        SQL.AppendLine("FROM [" & CatalogHotel & "].dbo.Sluzby S")
        SQL.AppendLine("LEFT JOIN [" & CatalogHotel & "].dbo.Ubytovani U ON U.ID = S.IDUbytovani")
        SQL.AppendLine("LEFT JOIN [" & CatalogHotel & "].dbo.Skupiny SK ON SK.ID = U.IDSkupiny")
        SQL.AppendLine("WHERE IDObjednavky = @IDObjednavky AND S.Zruseno IS NULL AND U.Zruseno IS NULL")
        SQL.AppendLine("")
        SQL.AppendLine("")
        SQL.AppendLine("SELECT @Cena AS Cena")
        Dim Table As DataTable = RemoteDB.SQL(SQL.ToString)
        If IsDBNull(Table.Rows(0)("Cena")) Then
            Return 0
        Else
            Return Table.Rows(0)("Cena")
        End If
    End Function


    ''' <summary>
    ''' Guesses which word of Text is the first name from Klienti statistics. Text is padded with
    ''' spaces so only whole words match. For each word found as a Jmeno, the ratio is its Jmeno
    ''' count divided by its count as a Prijmeni. The best word is accepted when the ratio is at
    ''' least 2: "Novak Jan" with Jan 500 times as Jmeno and twice as Prijmeni gives 250.
    ''' </summary>
    Friend Shared Function RozdelNaJmenoAPrijmeni(ByVal Text As String) As DataTable
        Dim SQL As New System.Text.StringBuilder
        SQL.AppendLine("DECLARE @Hledano as VARCHAR(1000)")
        SQL.AppendLine("DECLARE @Jmeno as VARCHAR(1000)")
        SQL.AppendLine("DECLARE @Pomer as FLOAT")
        SQL.AppendLine("DECLARE @Pohlavi as CHAR(1)")
        SQL.AppendLine("SET @Hledano = " & clsSQLDatabase.NotNull(Text))
        SQL.AppendLine("SELECT TOP 1 @Jmeno=Jmeno, ")
        SQL.AppendLine("	@Pomer=CASE WHEN Prijmeni.Pocet>0 THEN CAST(Jmena.Pocet as FLOAT)/Prijmeni.Pocet ELSE Jmena.Pocet END ,")
        ' 'M' only if more than half of the matching Jmeno rows are male; a NULL male sum makes
        ' the test fail, giving 'Z'.
        SQL.AppendLine("	@Pohlavi = CASE WHEN Jmena.M>Jmena.Pocet/2 THEN 'M' ELSE 'Z' END ")
        SQL.AppendLine("FROM")
        SQL.AppendLine("(SELECT Jmeno, COUNT(*) as Pocet, SUM(CASE WHEN Pohlavi='M' THEN 1 END) as M")
        SQL.AppendLine("	FROM Klienti")
        SQL.AppendLine("	WHERE ' ' + @Hledano + ' ' LIKE '% ' + Jmeno + ' %'")
        SQL.AppendLine("	GROUP BY Jmeno) Jmena")
        SQL.AppendLine("LEFT JOIN (SELECT Prijmeni, COUNT(*) as Pocet, SUM(CASE WHEN Pohlavi='M' THEN 1 END) as M")
        SQL.AppendLine("	FROM Klienti")
        SQL.AppendLine("	WHERE ' ' + @Hledano + ' ' LIKE '% ' + Prijmeni + ' %'")
        SQL.AppendLine("	GROUP BY Prijmeni ) Prijmeni ON Prijmeni.Prijmeni=Jmena.Jmeno ")
        SQL.AppendLine("ORDER BY CASE WHEN Prijmeni.Pocet>0 THEN CAST(Jmena.Pocet as FLOAT)/Prijmeni.Pocet ELSE Jmena.Pocet END DESC")
        SQL.AppendLine("")
        SQL.AppendLine("IF (NOT (@Jmeno IS NOT NULL AND @Pomer>=2))")
        SQL.AppendLine("BEGIN")
        SQL.AppendLine("	-- nic pořádného jsem nenašel, takže vrátím jako příjmení vše do poslední mezery")
        SQL.AppendLine("	DECLARE @PosledniMezera AS INT")
        ' The fallback takes the last word: for "Novak Jan" LEN is 9, the reversed space is at 4,
        ' so PosledniMezera is 5 and SUBSTRING starts at 7, giving "Jan". Without a space, Jmeno
        ' becomes empty.
        SQL.AppendLine("	SELECT @PosledniMezera=LEN(@Hledano)-PATINDEX('% %',REVERSE(@Hledano))")
        SQL.AppendLine("	SET @Jmeno=SUBSTRING(@Hledano,@PosledniMezera+2,1000)")
        SQL.AppendLine("END")
        SQL.AppendLine("")
        ' The surname is the text with every occurrence of the chosen first name removed, trimmed
        ' and one level of double spaces collapsed; an empty Jmeno leaves the whole text. Pohlavi
        ' is '' when no name statistics matched.
        SQL.AppendLine("SELECT @Jmeno as Jmeno, REPLACE(RTRIM(LTRIM(REPLACE(@Hledano,@Jmeno,''))),'  ',' ') as Prijmeni, ISNULL(@Pohlavi,'') as Pohlavi")
        Return RemoteDB.SQL(SQL.ToString)
    End Function

    ''' <summary>
    ''' RC and OP must not be Nothing because Replace is called on them. Spaces are removed before
    ''' comparison, and an empty value disables its own criterion. Only non-cancelled clients match.
    ''' A client matching on RC wins over one matching only on OP. Returns Nothing when none is
    ''' found.
    ''' </summary>
    Friend Shared Function NactiIDKlientaDleRCneboOP(ByVal RC As String, ByVal OP As String) As Integer?
        Dim SQL As New System.Text.StringBuilder
        SQL.AppendLine("DECLARE @RC as VARCHAR(10)=" & clsSQLDatabase.NotNull(RC.Replace(" ", ""), 10))
        SQL.AppendLine("DECLARE @OP as VARCHAR(10)=" & clsSQLDatabase.NotNull(OP.Replace(" ", ""), 10))
        SQL.AppendLine("SELECT TOP 1 ID FROM Klienti")
        SQL.AppendLine("WHERE ((@RC<>'' AND RC=@RC) OR (@OP<>'' AND REPLACE(OP,' ','')=@OP)) AND Zruseno IS NULL")
        SQL.AppendLine("ORDER BY CASE WHEN RC=@RC THEN 0 ELSE 1 END, CASE WHEN REPLACE(OP,' ','')=@OP THEN 0 ELSE 1 END")
        Dim Table As DataTable = RemoteDB.SQL(SQL.ToString)
        If Table.Rows.Count = 0 Then
            Return Nothing
        Else
            Return CInt(Table.Rows(0)(0))
        End If
    End Function


    ''' <summary>
    ''' Creates an empty address and the client from the document. It then normalises name spelling:
    ''' among all active clients whose Jmeno equals the new one ignoring case and accents, ROLLUP
    ''' adds a total row. TOP 2 by count therefore keeps the total and the most common spelling.
    ''' That spelling replaces the entered one when the total exceeds 7 and its share exceeds 0.7,
    ''' e.g. 8 of 10. Surnames get the same treatment.
    ''' </summary>
    Friend Shared Function VytvorKlientaDleNactenehoDokladu(ByVal Doklad As cz.solrovan.common.clsCteckaDokladu.OPStructure) As clsKlient
        Dim SQL As New System.Text.StringBuilder
        SQL.AppendLine("DECLARE @ID  INT")
        SQL.AppendLine("DECLARE @IDAdresy INT")
        SQL.AppendLine("DECLARE @Jmeno AS VARCHAR(200)")
        SQL.AppendLine("DECLARE @Prijmeni AS VARCHAR(200)")
        SQL.AppendLine("DECLARE @IDStaty as INT")
        SQL.AppendLine("DECLARE @IDObce as INT")
        SQL.AppendLine("DECLARE @IDCastiObce as INT")

        SQL.AppendLine("INSERT INTO Adresy (Zmenil, Zmeneno)")
        SQL.AppendLine("VALUES (" & clsSQLDatabase.NotNull(Logged) & ",GetDate())")
        SQL.AppendLine("SET @IDAdresy=SCOPE_IDENTITY()")

        SQL.AppendLine("INSERT INTO Klienti (RC, OP, Jmeno, Prijmeni, DatumNarozeni, Pohlavi, IDAdresy, Zmenil, Zmeneno)")
        SQL.AppendLine("VALUES (" & clsSQLDatabase.NotNull(Doklad.RC) & "," & clsSQLDatabase.NotNull(Doklad.CisloDokladu) & "," & clsSQLDatabase.NotNull(Doklad.Jmeno) & "," & clsSQLDatabase.NotNull(Doklad.Prijmeni) & "," & clsSQLDatabase.NotNull(Doklad.DatumNarozeni) & "," & clsSQLDatabase.NotNull(Doklad.Pohlavi) & ",@IDAdresy, " & clsSQLDatabase.NotNull(Logged) & ",GetDate())")
        SQL.AppendLine("SET @ID=SCOPE_IDENTITY()")

        SQL.AppendLine("SELECT TOP 2 Jmeno, COUNT(*) as Pocet")
        SQL.AppendLine("INTO #Jmeno")
        SQL.AppendLine("FROM Klienti")
        SQL.AppendLine("WHERE Jmeno=(SELECT Jmeno FROM Klienti WHERE ID=@ID) COLLATE Latin1_General_100_CI_AI AND Zruseno IS NULL")
        SQL.AppendLine("GROUP BY Jmeno WITH ROLLUP")
        SQL.AppendLine("ORDER BY COUNT(*) DESC")

        SQL.AppendLine("SELECT TOP 2 Prijmeni, COUNT(*) as Pocet")
        SQL.AppendLine("INTO #Prijmeni")
        SQL.AppendLine("FROM Klienti")
        SQL.AppendLine("WHERE Prijmeni=(SELECT Prijmeni FROM Klienti WHERE ID=@ID) COLLATE Latin1_General_100_CI_AI AND Zruseno IS NULL")
        SQL.AppendLine("GROUP BY Prijmeni WITH ROLLUP")
        SQL.AppendLine("ORDER BY COUNT(*) DESC")

        SQL.AppendLine("SELECT @Jmeno=Jmeno")
        SQL.AppendLine("FROM #Jmeno J")
        SQL.AppendLine("CROSS JOIN (SELECT cast(Pocet as float) as Celkem FROM #Jmeno WHERE Jmeno IS NULL) C")
        SQL.AppendLine("WHERE J.Jmeno IS NOT NULL AND Celkem>7 AND CAST(Pocet as FLOAT)/Celkem>0.7")

        SQL.AppendLine("SELECT @Prijmeni=Prijmeni")
        SQL.AppendLine("FROM #Prijmeni J")
        SQL.AppendLine("CROSS JOIN (SELECT cast(Pocet as float) as Celkem FROM #Prijmeni WHERE Prijmeni IS NULL) C")
        SQL.AppendLine("WHERE J.Prijmeni IS NOT NULL AND Celkem>7 AND CAST(Pocet as FLOAT)/Celkem>0.7")

        SQL.AppendLine("IF (@Jmeno IS NOT NULL)")
        SQL.AppendLine("UPDATE Klienti SET Jmeno=@Jmeno WHERE ID=@ID")

        SQL.AppendLine("IF (@Prijmeni IS NOT NULL)")
        SQL.AppendLine("UPDATE Klienti SET Prijmeni=@Prijmeni WHERE ID=@ID")

        ' Citizenship is tried first against Kod2, then against Kod only if that found nothing.
        SQL.AppendLine("SELECT @IDStaty=ID FROM Staty WHERE Kod2=" & clsSQLDatabase.NotNull(Doklad.Obcanstvi))
        SQL.AppendLine("SELECT @IDStaty=ID FROM Staty WHERE Kod=" & clsSQLDatabase.NotNull(Doklad.Obcanstvi) & " AND @IDStaty IS NULL")

        ' The address is placed in a town and part named after the citizenship state, each created
        ' on first use and reused afterwards.
        SQL.AppendLine("SELECT @IDObce=O.ID")
        SQL.AppendLine("FROM Staty S")
        SQL.AppendLine("INNER JOIN Obce O ON O.Mesto=S.Nazev AND O.IDStaty=S.ID")
        SQL.AppendLine("WHERE S.ID=@IDStaty")

        SQL.AppendLine("INSERT INTO Obce (Mesto, IDStaty, Zmenil, Zmeneno)")
        SQL.AppendLine("SELECT Nazev, ID, " & clsSQLDatabase.NotNull(Logged) & ",GetDate()")
        SQL.AppendLine("FROM Staty WHERE ID=@IDStaty AND @IDObce IS NULL")
        ' SCOPE_IDENTITY is read only when the insert above actually ran; with no state found, the
        ' town, the part and the address's IDCastiObce all stay NULL.
        SQL.AppendLine("SELECT @IDObce=SCOPE_IDENTITY() WHERE @IDStaty IS NOT NULL AND @IDObce IS NULL")

        SQL.AppendLine("SELECT @IDCastiObce=CO.ID")
        SQL.AppendLine("FROM Obce O")
        SQL.AppendLine("INNER JOIN CastiObce CO ON CO.Nazev=O.Mesto AND CO.IDObce=O.ID")
        SQL.AppendLine("WHERE O.ID=@IDObce")

        SQL.AppendLine("INSERT INTO CastiObce (Nazev, IDObce, Zmenil, Zmeneno)")
        SQL.AppendLine("SELECT Mesto, ID, " & clsSQLDatabase.NotNull(Logged) & ",GetDate()")
        SQL.AppendLine("FROM Obce WHERE ID=@IDObce AND @IDCastiObce IS NULL")
        SQL.AppendLine("SELECT @IDCastiObce=SCOPE_IDENTITY() WHERE @IDObce IS NOT NULL AND @IDCastiObce IS NULL")

        SQL.AppendLine("UPDATE A")
        SQL.AppendLine("SET IDCastiObce = @IDCastiObce, Zmeneno=GetDate()")
        SQL.AppendLine("FROM Adresy A")
        SQL.AppendLine("WHERE A.ID=@IDAdresy")

        SQL.AppendLine("SELECT * FROM Klienti WHERE ID=@ID")

        Dim Table As DataTable = RemoteDB.SQL(SQL.ToString)
        ' The returned client row is passed to colKlienti.UpdateSharedTable before it is looked up
        ' by the new ID with GetItem.
        colKlienti.UpdateSharedTable(Table)
        Return colKlienti.GetItem(CInt(Table.Rows(0)("ID")))
    End Function

    'Zvyšuje počet varování u úlohy s ID předaným v parametru
    Private Shared Function AktualizujVarovani(ByVal IDUlohyLogy As String, ByVal Inkrement As String) As String
        ' Both arguments are spliced into the text as given; Inkrement is parenthesised so an
        ' expression adds as one value. Returns the SQL text without running it.
        Return "UPDATE UlohyProvedene SET Varovani=Varovani+(" & Inkrement & "), Zmeneno=GetDate() WHERE IDUlohyLogy=" & IDUlohyLogy
    End Function

End Class
