Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports System.Text
Imports cz.solrovan.utils.clsFiles

Public Class StravovaniDB
    Inherits DBBase

    ''' <summary>
    ''' The private constructor always throws, so the class cannot be instantiated; all its members
    ''' are Shared and are called through the class name.
    ''' </summary>
    Private Sub New()
        Throw New NotImplementedException("StravovaniDB má mít jen sdílené metody")
    End Sub

    ''' <summary>
    ''' The remote connection is resolved once, when the type is first initialised, and every query
    ''' method and the price recalculation below run against this one shared instance.
    ''' </summary>
    Private Shared ReadOnly mRemoteDB As clsSQLDatabase = clsSQLDatabase.GetDatabase("Stravovani")
    ''' <summary>
    ''' Stays Nothing until the LocalDB property is first read; nothing else assigns it.
    ''' </summary>
    Private Shared mLocalDB As clsSQLDatabase = Nothing

    Friend Shared ReadOnly Property RemoteDB() As clsSQLDatabase
        Get
            Return mRemoteDB
        End Get
    End Property

    Private Shared ReadOnly Property LocalDB() As clsSQLDatabase
        Get
            ' Lazy initialisation: the first read fetches the "Local" database and caches it in
            ' mLocalDB, and later reads return the cached instance.
            If mLocalDB Is Nothing Then mLocalDB = clsSQLDatabase.GetDatabase("Local")
            Return mLocalDB
        End Get
    End Property

    ''' <summary>
    ''' Vrací jméno databáze.
    ''' <remarks>
    ''' Přenesené z RemoteDB<br/>
    ''' Popis databáze nemá, protože stejná metoda je i u RemoteDB.
    ''' </remarks>
    ''' </summary>
    ''' <returns>Jméno databáze nebo Nothing.</returns>
    ''' <history>
    '''   Date    Note
    ''' 2014-03-24	Doplněn kód
    ''' </history>
    Public Shared ReadOnly Property InitCatalog As String
        Get
            ' Covers the case where GetDatabase gave Nothing, so reading the catalog name returns
            ' Nothing instead of throwing.
            If mRemoteDB Is Nothing Then Return Nothing
            Return mRemoteDB.InitCatalog
        End Get
    End Property

    ''' <summary>
    ''' Provede vyhledávání v pohledu.
    ''' </summary>
    ''' <param name="Pohled">Název pohldu</param>
    ''' <param name="CoHledat">Co se má vyhledávat.</param>
    ''' <param name="PresneVlastnosti">Vlastnosti přesného vyhledání.</param>
    ''' <param name="Vlastnosti">Vyhledávací vlastnosti.</param>
    ''' <param name="FTPohledy">Názvy pohledů Full-Text indexu.</param>
    ''' <param name="JoinColumn">Jméno sloupce pro INNER JOIN.</param>
    ''' <returns>Výsledek hledání</returns>
    ''' <history>
    '''   Date    Note
    ''' 2014-04-24	Přidána kontrola na výsledek ze základní metody.
    ''' </history>
    Public Shared Function HledejVPohledu(Pohled As String, CoHledat$, PresneVlastnosti As Collections.Generic.Dictionary(Of String, String), Vlastnosti As DBBase.VyhledavaciVlastnosti, FTPohledy() As String, JoinColumn As String) As DataTable
        Dim Prikaz As String
        ' The inherited HledejVPohleduBase builds the whole search statement from the view, search
        ' text, exact-match dictionary, search options, full-text view names and join column; this
        ' method only runs it on the remote database.
        Prikaz = HledejVPohleduBase(Pohled, CoHledat, PresneVlastnosti, Vlastnosti, FTPohledy, JoinColumn)
        ' When the base builder produces no command text, no query is sent and Nothing is returned
        ' rather than an empty table, so callers must test for Nothing.
        If Prikaz = "" Then Return Nothing
        Return RemoteDB.SQL(Prikaz)
    End Function

    ''' <summary>
    ''' Same flow as the overload above, except the base builder gets only the number of full-text
    ''' views, for example a value obtained from PocetFTPohledu.
    ''' </summary>
    Public Shared Function HledejVPohledu(Pohled As String, CoHledat$, PresneVlastnosti As Collections.Generic.Dictionary(Of String, String), Vlastnosti As DBBase.VyhledavaciVlastnosti, PocetFTPohledu As Integer) As DataTable
        Dim Prikaz As String
        Prikaz = HledejVPohleduBase(Pohled, CoHledat, PresneVlastnosti, Vlastnosti, PocetFTPohledu)
        If Prikaz = "" Then Return Nothing
        Return RemoteDB.SQL(Prikaz)
    End Function

    Public Shared Function StrukturaPohledu(Pohled As String) As DataTable
        ' The condition 0=1 matches no row, so the result is an empty DataTable that carries only
        ' the column schema of the view. The view name is inserted into the statement as given, so
        ' it must already be a valid object name.
        Return RemoteDB.SQL("SELECT * FROM " & Pohled & " WHERE 0=1")
    End Function

    Public Shared Function PocetFTPohledu(Pohled As String) As Integer
        ' Runs the count statement built by PocetFTPohleduBase and returns the first column of the
        ' first row; the conversion to Integer needs the query to return at least one row with a
        ' numeric value.
        Return RemoteDB.SQL(PocetFTPohleduBase(Pohled)).Rows(0)(0)
    End Function

    ''' <summary>
    ''' Zařadí statické ceny s datumem OdKDy
    ''' </summary>
    ''' <history>
    '''   Date    Note
    ''' 10.10.2013 - metoda musí pracovat s ceníkem a nikoliv se sazbou. Tedy v tabulce #Vzorce
    '''              nedělat substituci za IDSazby, ale jídelníček rozdělit dál na ceníky. Ne provozy.
    ''' 2013-11-06	Funkce příliš dlouhá na správné UPDATE, proto použit kurzor pro každý řádek.
    '''				Při verzi starší 5 nelze vypočítat neproměnnou složku.
    ''' 2014-01-21	Odstraněna kontrola "ProvozStraviciJednotky"
    ''' </history>
    Public Shared Sub VypocetStatickychCen(Datum As DateTime, OverWrite As Boolean, Provoz As clsProvoz)
        ' Catalog holding the VAT rate table HodnotySazbyDPH; it is placed in brackets in the
        ' three-part names below.
        Dim sqlpripojeni As String = clsPripojeni.ActualSystemCatalog
        'Vyhnout se konstopě, tak tu je tohle...

        Dim FunctionNameZakladni As String = "temp_Function" & Math.Abs(Guid.NewGuid().GetHashCode())
        Dim FunctionNameSnizena As String = "temp_Function" & Math.Abs(Guid.NewGuid().GetHashCode())


        Try
            'Puvodní verze nefungovala v MS SQL Server 2005
            'Zdá se, že nebylo povoleno použití proměnné odkazující se na vnější funkci
            'Jiný přístup (viz Vypocet Mezd) jsou substituce řetězce
            '16.11.2010
            Dim pripravitJen As Boolean = False
            ' Date.MaxValue acts as a flag: it switches the script into recompute-all mode
            ' (@PrepoctiVse = 1), and today becomes the calculation date.
            If Datum = Date.MaxValue Then
                pripravitJen = True
                Datum = Today.Date
            End If
            ' Past dates are never recalculated; the sub returns without touching the database, so
            ' a call with yesterday's date does nothing.
            If Datum < Today Then
                Exit Sub
            End If
            ' The whole calculation is one T-SQL batch sent in a single call, with VB only
            ' inserting parameters and the function names. In order, it reads the VAT rates,
            ' collects the products to price, pairs them with price lists and formulas, adds stock
            ' prices, rewrites formula text into SQL, evaluates each formula, drops unchanged
            ' prices, and writes the rest in one transaction.
            Dim sc As New Text.StringBuilder("")
            If pripravitJen Then sc.AppendLine("DECLARE @PrepoctiVse as BIT = 1") Else sc.AppendLine("DECLARE @PrepoctiVse as BIT = 0")
            If OverWrite Then sc.AppendLine("DECLARE @Overwrite as BIT = 1") Else sc.AppendLine("DECLARE @Overwrite as BIT = 0")
            sc.AppendLine("DECLARE @Datum as DATETIME =" & clsSQLDatabase.NotNull(Datum))
            sc.AppendLine("DECLARE @Logged as SMALLINT =" & clsSQLDatabase.NotNull(Logged))
            sc.AppendLine("DECLARE @SazbaZakladni as TINYINT")
            sc.AppendLine("DECLARE @SazbaSnizena as TINYINT")

            sc.AppendLine("")
            ' Picks the rate valid on @Datum from the latest non-cancelled row whose start is not
            ' after the date. Code 'V' fills @SazbaZakladni and 'N' fills @SazbaSnizena; a
            ' variable stays NULL when no such row exists.
            sc.AppendLine("SELECT TOP 1 @SazbaZakladni=Sazba")
            sc.AppendLine("FROM [" & sqlpripojeni & "].[dbo].HodnotySazbyDPH")
            sc.AppendLine("WHERE IDkSazbyDPH='V' AND Zacatek<=@Datum AND Zruseno IS NULL")
            sc.AppendLine("ORDER BY Zacatek DESC")
            sc.AppendLine("")
            sc.AppendLine("SELECT TOP 1 @SazbaSnizena=Sazba")
            sc.AppendLine("FROM [" & sqlpripojeni & "].[dbo].HodnotySazbyDPH")
            sc.AppendLine("WHERE IDkSazbyDPH='N' AND Zacatek<=@Datum AND Zruseno IS NULL")
            sc.AppendLine("ORDER BY Zacatek DESC")
            sc.AppendLine("")
            ' #Jidelnicek holds the (product, operation) pairs to price. In recompute-all mode it
            ' takes every pair already present in VypocteneCeny. Otherwise it takes the products
            ' served on @Datum directly in a menu, as menu definition items, or as automatic
            ' products of menu formulas, and UNION removes duplicates.
            sc.AppendLine("CREATE TABLE #Jidelnicek(IDProdukty INT, IDProvozu SMALLINT)")
            sc.AppendLine("IF @PrepoctiVse = 1")
            sc.AppendLine("BEGIN")
            sc.AppendLine("INSERT INTO #Jidelnicek (IDProdukty, IDProvozu)")
            sc.AppendLine("SELECT DISTINCT VC.IDProdukty, VC.IDProvozy")
            sc.AppendLine("FROM VypocteneCeny VC")
            sc.AppendLine("END")
            sc.AppendLine("ELSE")
            sc.AppendLine("BEGIN")
            sc.AppendLine("INSERT INTO #Jidelnicek (IDProdukty, IDProvozu)")
            sc.AppendLine("SELECT DISTINCT T.IDProdukty, T.IDProvozy")
            sc.AppendLine("FROM (SELECT J.IDProdukty, J.IDProvozy")
            sc.AppendLine("FROM Jidelnicky J")
            sc.AppendLine("WHERE J.DatumVydeje=@Datum")
            sc.AppendLine("UNION")
            sc.AppendLine("SELECT DM.IDProdukty, J2.IDProvozy")
            sc.AppendLine("FROM DefiniceMenu DM")
            sc.AppendLine("INNER JOIN Jidelnicky J2 ON J2.ID=DM.IDJidelnicky")
            sc.AppendLine("WHERE J2.DatumVydeje=@Datum")
            sc.AppendLine("UNION")
            sc.AppendLine("SELECT VM.IDAutomatickeProdukty, J3.IDProvozy")
            sc.AppendLine("FROM VzorceMenu VM")
            sc.AppendLine("INNER JOIN Produkty P ON P.ID=VM.IDProdukty")
            sc.AppendLine("INNER JOIN Jidelnicky J3 ON J3.IDProdukty=P.ID")
            sc.AppendLine("WHERE J3.DatumVydeje=@Datum AND VM.IDAutomatickeProdukty IS NOT NULL) T") 'Automatické produkty
            ' The operation filter applies only in the date-based branch; in recompute-all mode
            ' every operation is recomputed even when Provoz is given.
            If Not Provoz Is Nothing Then
                sc.AppendLine("WHERE T.IDProvozy=" & clsSQLDatabase.NotNull(Provoz.ID))
            End If
            sc.AppendLine("END")
            sc.AppendLine("")
            ' #ProdVzorce pairs every distinct product with every price list and order type active
            ' on @Datum through the CROSS JOIN. For each pair it adds the formula valid on that
            ' date, and it uses correlated TOP 1 subqueries to find the VAT code and source for
            ' the product type and order type. In those subqueries the latest start wins, and on
            ' equal starts the latest entry wins.
            sc.AppendLine("CREATE TABLE #ProdVzorce (IDProduktuy INT, IDCeniku INT, IDVzorce INT, IDOmezeni SMALLINT, IDSazbyDPH CHAR(1), IDZdroje SMALLINT, IDTypObjednavkyStravovani SMALLINT)")
            sc.AppendLine("INSERT INTO #ProdVzorce (IDProduktuy, IDCeniku, IDVzorce, IDOmezeni, IDSazbyDPH, IDZdroje, IDTypObjednavkyStravovani)")
            sc.AppendLine("SELECT J.IDProdukty, AO.IDCeniky, VC.IDVzorce, V.IDOmezeni,")
            sc.AppendLine("")
            sc.AppendLine("	(SELECT TOP 1 IDkSazbyDPH")
            sc.AppendLine("	FROM TypyProduktuDPH TKDPH")
            sc.AppendLine("    WHERE TKDPH.IDTypyProduktu = P.IDTypyProduktu")
            sc.AppendLine("       AND TKDPH.IDTypyObjednavekStravovani = AO.IDTypyObjednavekStravovani")
            sc.AppendLine("		AND TKDPH.Zruseno IS NULL")
            sc.AppendLine("		AND DateDiff(d, TKDPH.Zacatek, @Datum) >= 0 -- platí před datem odběru")
            sc.AppendLine("		ORDER BY Zacatek DESC, Zadano DESC")
            sc.AppendLine("	) as IDSazbyDPH,")
            sc.AppendLine("	(SELECT TOP 1 IDZdroje")
            sc.AppendLine("	FROM TypyProduktuZdroje TPZ")
            sc.AppendLine("    WHERE TPZ.IDTypyProduktu = P.IDTypyProduktu")
            sc.AppendLine("       AND TPZ.IDTypyObjednavekStravovani = AO.IDTypyObjednavekStravovani")
            sc.AppendLine("		AND TPZ.Zruseno IS NULL")
            sc.AppendLine("		AND DateDiff(d, TPZ.Zacatek, @Datum) >= 0 -- platí před datem odběru")
            sc.AppendLine("		ORDER BY Zacatek DESC, Zadano DESC")
            sc.AppendLine("	),")
            sc.AppendLine("	AO.IDTypyObjednavekStravovani")
            sc.AppendLine("")
            sc.AppendLine("FROM (SELECT DISTINCT IDProdukty FROM #Jidelnicek) J")
            sc.AppendLine("CROSS JOIN (SELECT DISTINCT IDCeniky, IDTypyObjednavekStravovani FROM AktualniObjednavkyStravovaniKeDni(@Datum)) AO")
            '       * SkladovaCena je null, tak musím spočítat bázovou cenu pro počítání jen cizí
            '       * Důsledek: Pokud je null SkladovaCena nevyčísluji položky vážící se na SkladovaCena
            sc.AppendLine("INNER JOIN Produkty P ON P.ID=J.IDProdukty")
            ' The LEFT JOIN keeps combinations that have no formula (IDVzorce NULL), which are
            ' removed later. NOT EXISTS keeps only the formula with the latest PlatiOd not after
            ' @Datum for each price list and product.
            sc.AppendLine("LEFT JOIN VzorceCen VC ON VC.Zruseno is null")
            sc.AppendLine("  AND VC.PlatiOd<=@Datum -- platí před datem odběru")
            sc.AppendLine("  AND AO.IDCeniky = VC.IDCeniky")
            sc.AppendLine("  AND VC.IDProdukty=P.ID")
            sc.AppendLine("LEFT JOIN Vzorce V ON V.ID=VC.IDVzorce ")
            sc.AppendLine("  WHERE NOT EXISTS (SELECT * FROM VzorceCen VC2 WHERE VC2.Zruseno is null AND VC.PlatiOd<VC2.PlatiOd AND VC2.PlatiOd<=@Datum -- platí před datem odběru")
            sc.AppendLine("  AND VC2.IDCeniky = VC.IDCeniky")
            sc.AppendLine("  AND VC2.IDProdukty=VC.IDProdukty)")
            sc.AppendLine("")
            ' #ProdCeny adds the operation back from #Jidelnicek, so a product served in two
            ' operations gives two rows. Each row also gets the latest valid stock price of the
            ' product in that operation, which may be NULL.
            sc.AppendLine("CREATE TABLE #ProdCeny (IDProdukty INT, IDCeniku INT, IDVzorce INT, IDOmezeni SMALLINT, ")
            sc.AppendLine("   IDSazbyDPH CHAR(1), IDZdroje SMALLINT, IDTypObjednavkyStravovani SMALLINT, IDProvozu SMALLINT,")
            sc.AppendLine("   SkladovaCena MONEY NULL, HodnotaVzorceHotove MONEY NULL, HodnotaVzorceFaktura MONEY NULL)")
            sc.AppendLine("")
            sc.AppendLine("INSERT INTO #ProdCeny (IDProdukty, IDCeniku, IDVzorce, IDOmezeni, IDSazbyDPH, IDZdroje, IDTypObjednavkyStravovani, ")
            sc.AppendLine("	IDProvozu, SkladovaCena)")
            sc.AppendLine("SELECT PV.*, J.IDProvozu,")
            sc.AppendLine("	(SELECT TOP 1 Cena")
            sc.AppendLine("	FROM SkladoveCeny SC")
            sc.AppendLine("	WHERE SC.Zruseno IS NULL")
            sc.AppendLine("		AND DATEDIFF(D, SC.Zacatek, @Datum) >= 0 --platí před datem odběru")
            sc.AppendLine("		AND SC.IDProvozy=J.IDProvozu")
            sc.AppendLine("		AND SC.IDProdukty=PV.IDProduktuy")
            sc.AppendLine("		ORDER BY Zacatek DESC, Zadano DESC")
            sc.AppendLine("	)")
            sc.AppendLine("FROM #ProdVzorce PV")
            sc.AppendLine("INNER JOIN #Jidelnicek J ON J.IDProdukty=PV.IDProduktuy")
            sc.AppendLine("")
            ' Rows lacking a formula, a source or a VAT code cannot be priced, so they are dropped
            ' before any formula is evaluated.
            sc.AppendLine("DELETE FROM #ProdCeny")
            sc.AppendLine("WHERE IDVzorce IS NULL OR IDZdroje IS NULL OR IDSazbyDPH IS NULL")
            ' Formulas are copied so their stored text can be rewritten into SQL expressions
            ' without changing the Vzorce table itself.
            sc.AppendLine("CREATE TABLE #Vzorce (ID INT, VzorecHotove VARCHAR(1024), ZaokrouhleniHotove SMALLMONEY, VzorecFaktura VARCHAR(1024), ZaokrouhleniFaktura SMALLMONEY)")
            sc.AppendLine("INSERT INTO #Vzorce (ID, VzorecHotove, ZaokrouhleniHotove, VzorecFaktura, ZaokrouhleniFaktura)")
            sc.AppendLine("SELECT ID, VzorecHotove, ZaokrouhleniHotove, VzorecFaktura, ZaokrouhleniFaktura")
            sc.AppendLine("FROM Vzorce")
            sc.AppendLine("")
            sc.AppendLine("UPDATE #Vzorce")
            ' Placeholders become parameters of the functions created later: [SkladovaCena]
            ' becomes @SkladovaCena, and Zaokrouhlit becomes a call to dbo.cf_Zao1.
            sc.AppendLine("SET VzorecHotove=REPLACE(REPLACE(VzorecHotove,'[SkladovaCena]','@SkladovaCena'),'Zaokrouhlit','dbo.cf_Zao1')")
            sc.AppendLine("UPDATE #Vzorce")
            sc.AppendLine("SET VzorecFaktura=REPLACE(REPLACE(VzorecFaktura,'[SkladovaCena]','@SkladovaCena'),'Zaokrouhlit','dbo.cf_Zao1')")
            sc.AppendLine("")
            sc.AppendLine("UPDATE #Vzorce")
            ' [SazbaDPHKoef] expands to 1/(1 - rate/(100 + rate)), with the ratio rounded to 4
            ' places. For example, rate 21 gives 21/121 = 0.1736, so the coefficient is 1/0.8264 ≈
            ' 1.2101.
            sc.AppendLine("SET VzorecHotove=REPLACE(REPLACE(VzorecHotove,'[SazbaDPH]','@SazbaDPH'),'[SazbaDPHKoef]','(1.0/(1.0-ROUND(@SazbaDPH/(100.0+@SazbaDPH),4)))')")
            sc.AppendLine("UPDATE #Vzorce")
            sc.AppendLine("SET VzorecFaktura=REPLACE(REPLACE(VzorecFaktura,'[SazbaDPH]','@SazbaDPH'),'[SazbaDPHKoef]','(1.0/(1.0-ROUND(@SazbaDPH/(100.0+@SazbaDPH),4)))')")
            sc.AppendLine("")
            ' When the stock price is missing, a formula that reads it cannot be evaluated, so
            ' such rows are removed. After this step, the ISNULL(SkladovaCena,1000) below only
            ' reaches formulas that never reference @SkladovaCena.
            sc.AppendLine("DELETE PC")
            sc.AppendLine("FROM #ProdCeny PC")
            sc.AppendLine("INNER JOIN #Vzorce V ON V.ID=PC.IDVzorce")
            sc.AppendLine("WHERE PC.SkladovaCena IS NULL AND (V.VzorecHotove LIKE '%@SkladovaCena%' OR V.VzorecFaktura LIKE '%@SkladovaCena%')")
            sc.AppendLine("")
            sc.AppendLine("DECLARE @Nazev as VARCHAR(20)")
            sc.AppendLine("DECLARE @Hodnota as DECIMAL(18,4)")
            ' Each named constant from Konstanty replaces its bracketed name in both formulas. The
            ' value is cast to text and any comma is turned into a dot, so it parses as a SQL
            ' decimal literal.
            sc.AppendLine("DECLARE konstanty CURSOR FOR ")
            sc.AppendLine("SELECT Nazev, Hodnota")
            sc.AppendLine("FROM Konstanty")
            sc.AppendLine("")
            sc.AppendLine("OPEN konstanty")
            sc.AppendLine("")
            sc.AppendLine("FETCH NEXT FROM konstanty ")
            sc.AppendLine("INTO @Nazev, @Hodnota")
            sc.AppendLine("WHILE @@FETCH_STATUS = 0")
            sc.AppendLine("BEGIN")
            sc.AppendLine("   UPDATE #Vzorce")
            sc.AppendLine("   SET VzorecHotove=REPLACE(VzorecHotove,'[' + @Nazev + ']',REPLACE(CAST(@Hodnota as VARCHAR(32)),',','.'))")
            sc.AppendLine("   ")
            sc.AppendLine("   UPDATE #Vzorce")
            sc.AppendLine("   SET VzorecFaktura=REPLACE(VzorecFaktura,'[' + @Nazev + ']',REPLACE(CAST(@Hodnota as VARCHAR(32)),',','.'))")
            sc.AppendLine("   ")
            sc.AppendLine("   FETCH NEXT FROM konstanty ")
            sc.AppendLine("   INTO @Nazev, @Hodnota")
            sc.AppendLine("END")
            sc.AppendLine("CLOSE konstanty")
            sc.AppendLine("DEALLOCATE konstanty")
            sc.AppendLine("")
            ' A nonzero rounding step wraps the formula as ROUND((f)/step,0)*step. For example,
            ' step 0.50 and f = 37.30 give ROUND(74.6,0)*0.50 = 75*0.50 = 37.50. A NULL or zero
            ' step leaves the formula unrounded.
            sc.AppendLine("UPDATE #Vzorce")
            sc.AppendLine("SET VzorecHotove='ROUND((' + VzorecHotove + ')/' + CAST(ZaokrouhleniHotove as Varchar) + ',0)*' + CAST(ZaokrouhleniHotove as Varchar)")
            sc.AppendLine("WHERE ISNULL(ZaokrouhleniHotove,0)<>0")
            sc.AppendLine("")
            sc.AppendLine("UPDATE #Vzorce")
            sc.AppendLine("SET VzorecFaktura='ROUND((' + VzorecFaktura + ')/' + CAST(ZaokrouhleniFaktura as Varchar) + ',0)*' + CAST(ZaokrouhleniFaktura as Varchar)")
            sc.AppendLine("WHERE ISNULL(ZaokrouhleniFaktura,0)<>0")

            ' The cursor walks the formulas still used by #ProdCeny rows. For each formula, two
            ' functions are created, every row using that formula is updated, and then both
            ' functions are dropped so the same names can be reused for the next formula.
            sc.AppendLine("DECLARE temp_cursor CURSOR")
            sc.AppendLine("	FOR ")
            sc.AppendLine("	SELECT ID, VzorecHotove, VzorecFaktura")
            sc.AppendLine("	FROM #Vzorce")
            sc.AppendLine("	WHERE ID IN (SELECT IDVzorce AS ID FROM #ProdCeny WHERE ID IS NOT NULL)")
            sc.AppendLine("	OPEN temp_cursor")
            sc.AppendLine("	DECLARE @IDVzorce INT")
            sc.AppendLine("	DECLARE @VzorecHotove VARCHAR(2048)")
            sc.AppendLine("	DECLARE @VzorecFaktura VARCHAR(2048)")
            sc.AppendLine("	")

            ' A leftover function with the same name would make the first CREATE FUNCTION fail, so
            ' any such function is dropped before the loop.
            sc.AppendLine("	IF EXISTS(SELECT * FROM INFORMATION_SCHEMA.ROUTINES WHERE ROUTINE_NAME='" & FunctionNameZakladni & "')")
            sc.AppendLine("	BEGIN")
            sc.AppendLine("		DROP FUNCTION dbo." & FunctionNameZakladni & "")
            sc.AppendLine("	END")
            sc.AppendLine("	")
            sc.AppendLine("	IF EXISTS(SELECT * FROM INFORMATION_SCHEMA.ROUTINES WHERE ROUTINE_NAME='" & FunctionNameSnizena & "')")
            sc.AppendLine("	BEGIN")
            sc.AppendLine("		DROP FUNCTION dbo." & FunctionNameSnizena & "")
            sc.AppendLine("	END")
            sc.AppendLine("		")
            sc.AppendLine("	FETCH NEXT FROM	temp_cursor INTO @IDVzorce, @VzorecHotove, @VzorecFaktura")
            sc.AppendLine("	WHILE (@@FETCH_STATUS = 0)")
            sc.AppendLine("	")
            sc.AppendLine("	BEGIN")
            ' The function body is cursor data known only at run time, and CREATE FUNCTION must be
            ' the only statement in its batch; dynamic EXEC provides both.
            sc.AppendLine("		EXEC(")
            sc.AppendLine("		'CREATE FUNCTION [dbo].[" & FunctionNameZakladni & "](@SkladovaCena MONEY, @SazbaDPH INT)")
            sc.AppendLine("		RETURNS money AS")
            sc.AppendLine("		BEGIN")
            sc.AppendLine("			RETURN ' + @VzorecHotove + '")
            sc.AppendLine("		END')")
            sc.AppendLine("		")
            sc.AppendLine("		EXEC(")
            sc.AppendLine("		'CREATE FUNCTION [dbo].[" & FunctionNameSnizena & "](@SkladovaCena MONEY, @SazbaDPH INT)")
            sc.AppendLine("		RETURNS money AS")
            sc.AppendLine("		BEGIN")
            sc.AppendLine("			RETURN ' + @VzorecFaktura + '")
            sc.AppendLine("		END')")
            sc.AppendLine("")
            ' The VAT code selects the rate passed as @SazbaDPH: 'V' passes @SazbaZakladni, 'N'
            ' passes @SazbaSnizena, and any other code passes 0.
            sc.AppendLine("		UPDATE #ProdCeny SET HodnotaVzorceHotove=dbo." & FunctionNameZakladni & "(ISNULL(SkladovaCena,1000), CASE IDSazbyDPH WHEN 'V' THEN @SazbaZakladni WHEN 'N' THEN @SazbaSnizena ELSE 0 END),")
            sc.AppendLine("		HodnotaVzorceFaktura=dbo." & FunctionNameSnizena & "(ISNULL(SkladovaCena,1000), CASE IDSazbyDPH WHEN 'V' THEN @SazbaZakladni WHEN 'N' THEN @SazbaSnizena ELSE 0 END)")
            sc.AppendLine("		WHERE IDVzorce=@IDVzorce ")
            sc.AppendLine("		")
            ' Dropping the functions inside the loop lets the next iteration create them again
            ' under the same names.
            sc.AppendLine("		DROP FUNCTION dbo." & FunctionNameZakladni)
            sc.AppendLine("		DROP FUNCTION dbo." & FunctionNameSnizena)
            sc.AppendLine("		FETCH NEXT FROM	temp_cursor INTO @IDVzorce, @VzorecHotove, @VzorecFaktura")
            sc.AppendLine("		")
            sc.AppendLine("	END")
            sc.AppendLine("	CLOSE temp_cursor")
            sc.AppendLine("	DEALLOCATE temp_cursor")
            ' #PlatnyCenik holds, for each product, price list, operation and order type found in
            ' #Jidelnicek, the non-cancelled computed price with the greatest PlatiOd not after
            ' @Datum.
            sc.AppendLine("SELECT VC1.*")
            sc.AppendLine("INTO #PlatnyCenik")
            sc.AppendLine("FROM VypocteneCeny VC1")
            sc.AppendLine("INNER JOIN (")
            sc.AppendLine("	SELECT VC2.IDProdukty, VC2.IDCeniky, VC2.IDProvozy, VC2.IDTypyObjednavekStravovani, MAX(VC2.PlatiOd) AS PlatiOd")
            sc.AppendLine("	FROM VypocteneCeny VC2")
            sc.AppendLine("	INNER JOIN #Jidelnicek J ON J.IDProdukty=VC2.IDProdukty")
            sc.AppendLine("	AND J.IDProvozu=VC2.IDProvozy")
            sc.AppendLine("	WHERE VC2.PlatiOd<=@Datum AND VC2.Zruseno IS NULL")
            sc.AppendLine("	GROUP BY VC2.IDProdukty, VC2.IDCeniky, VC2.IDProvozy, VC2.IDTypyObjednavekStravovani ) VC2 ")
            sc.AppendLine("	ON VC2.IDProdukty=VC1.IDProdukty")
            sc.AppendLine("	AND VC2.IDCeniky=VC1.IDCeniky")
            sc.AppendLine("	AND VC2.IDProvozy=VC1.IDProvozy")
            sc.AppendLine("   AND VC2.IDTypyObjednavekStravovani = VC1.IDTypyObjednavekStravovani")
            sc.AppendLine("	AND VC2.PlatiOd=VC1.PlatiOd AND VC1.Zruseno IS NULL")
            sc.AppendLine("")
            ' A candidate equal to its valid price in both amounts, source, restriction and VAT
            ' code is dropped, so unchanged prices create no new row. Missing computed amounts
            ' compare as 0, a missing restriction compares as -1, and COLLATE makes the two VAT
            ' code columns comparable.
            sc.AppendLine("DELETE FROM #ProdCeny")
            sc.AppendLine("FROM #ProdCeny Temp")
            sc.AppendLine("INNER JOIN #PlatnyCenik Cenik ON Cenik.IDProdukty=Temp.IDProdukty")
            sc.AppendLine("	AND Cenik.IDCeniky=Temp.IDCeniku")
            sc.AppendLine("	AND Cenik.IDProvozy=Temp.IDProvozu")
            sc.AppendLine("   AND Cenik.IDTypyObjednavekStravovani=Temp.IDTypObjednavkyStravovani")
            sc.AppendLine("	WHERE ISNULL(Temp.HodnotaVzorceHotove, 0)=Cenik.CastkaHotove")
            sc.AppendLine("	AND ISNULL(Temp.HodnotaVzorceFaktura, 0)=Cenik.CastkaFaktura")
            sc.AppendLine("	AND Temp.IDZdroje=Cenik.IDZdroje")
            sc.AppendLine("   AND ISNULL(Temp.IDOmezeni, -1)=ISNULL(Cenik.IDOmezeni,-1)")
            sc.AppendLine("	AND Temp.IDSazbyDPH=Cenik.IDkSazbyDPH COLLATE CZECH_CI_AS")
            sc.AppendLine("")
            sc.AppendLine("DROP TABLE #PlatnyCenik")
            sc.AppendLine("")
            ' Without overwrite, every combination that already has any row with PlatiOd equal to
            ' @Datum keeps that row, and its new candidate is discarded.
            sc.AppendLine("IF @Overwrite = 0")
            sc.AppendLine("BEGIN")
            sc.AppendLine("DELETE FROM #ProdCeny")
            sc.AppendLine("FROM #ProdCeny Temp")
            sc.AppendLine("INNER JOIN VypocteneCeny VC ON")
            sc.AppendLine("   VC.IDProdukty=Temp.IDProdukty ")
            sc.AppendLine("	AND VC.IDCeniky=Temp.IDCeniku")
            sc.AppendLine("	AND VC.IDProvozy=Temp.IDProvozu")
            sc.AppendLine("   AND VC.IDTypyObjednavekStravovani=Temp.IDTypObjednavkyStravovani")
            sc.AppendLine("	AND VC.PlatiOd=@Datum")
            sc.AppendLine("END")
            ' @@ERROR is checked after both the cancel and the insert. If either fails, both are
            ' rolled back; otherwise both are committed together, so an old price is not cancelled
            ' without its replacement being written.
            sc.AppendLine("DECLARE @erroroccured AS BIT")
            sc.AppendLine("SET @erroroccured = 0")
            sc.AppendLine("BEGIN TRAN")
            ' Rows of the same key starting exactly on @Datum are marked cancelled, with the user
            ' and time recorded. With @Overwrite = 0 no such candidates remain in #ProdCeny, so
            ' this step acts only when overwriting.
            sc.AppendLine("UPDATE VypocteneCeny")
            sc.AppendLine("SET Zruseno=GETDATE(), IDUzivateleZrusil=@Logged, Zmeneno = GETDATE(), Zmenil=@Logged")
            sc.AppendLine("FROM VypocteneCeny VC")
            sc.AppendLine("INNER JOIN #ProdCeny Temp ON")
            sc.AppendLine("	VC.IDProdukty=Temp.IDProdukty")
            sc.AppendLine("	AND VC.IDCeniky=Temp.IDCeniku")
            sc.AppendLine("	AND VC.IDProvozy=Temp.IDProvozu")
            sc.AppendLine("   AND VC.IDTypyObjednavekStravovani = Temp.IDTypObjednavkyStravovani")
            sc.AppendLine("	AND VC.PlatiOd=@Datum")
            sc.AppendLine("IF (@@ERROR<>0) SET @erroroccured=1")
            sc.AppendLine("INSERT INTO VypocteneCeny (IDProdukty, IDProvozy, IDCeniky, PlatiOd, CastkaHotove, CastkaFaktura,")
            sc.AppendLine("	IDkSazbyDPH, IDZdroje, IDTypyObjednavekStravovani, IDOmezeni, Zmenil, Zmeneno)")
            sc.AppendLine("SELECT IDProdukty, IDProvozu, IDCeniku, @Datum, HodnotaVzorceHotove, HodnotaVzorceFaktura,")
            sc.AppendLine("	IDSazbyDPH, IDZdroje, IDTypObjednavkyStravovani, IDOmezeni, @Logged, GETDATE()")
            sc.AppendLine("FROM #ProdCeny")
            sc.AppendLine("IF (@@ERROR<>0) SET @erroroccured=1		")
            sc.AppendLine("IF @erroroccured<>0")
            sc.AppendLine("	ROLLBACK TRAN")
            sc.AppendLine("ELSE")
            sc.AppendLine("	COMMIT TRAN	")
            ' The temporary tables exist only within this one batch, so the script must be sent as
            ' a whole.
            RemoteDB.SQL(sc.ToString)
            ' Refreshes the shared table of computed prices after the batch succeeds; it is not
            ' reached when the batch throws.
            colVypocteneCeny.UpdateSharedTable()
        Catch ex As Exception
            ' Rethrowing keeps the original exception, and the Finally block still runs.
            Throw
        Finally
            ' Drops the functions if they survived, for example when the batch failed between
            ' CREATE and DROP. Any error here is swallowed so it cannot replace the exception from
            ' the main block.
            Try
                Dim Prikaz As New StringBuilder

                Prikaz.AppendLine("   IF EXISTS(SELECT * FROM INFORMATION_SCHEMA.ROUTINES WHERE ROUTINE_NAME='" & FunctionNameZakladni & "')")
                Prikaz.AppendLine("       DROP FUNCTION dbo." & FunctionNameZakladni & "")
                Prikaz.AppendLine("   IF EXISTS(SELECT * FROM INFORMATION_SCHEMA.ROUTINES WHERE ROUTINE_NAME='" & FunctionNameSnizena & "')")
                Prikaz.AppendLine("       DROP FUNCTION dbo." & FunctionNameSnizena & "")
                RemoteDB.SQL(Prikaz.ToString)
            Catch ex2 As Exception

            End Try

        End Try

    End Sub

    ''' <summary>
    ''' Finds the non-cancelled computed price for the order's price list and order type and the
    ''' product with the latest PlatiOd not after Datum. It returns only ID and PlatiOd, or an empty
    ''' table when no row matches; the operation is not part of the filter.
    ''' </summary>
    Friend Shared Function DejVypoctenuCenuProduktu(pObjednavka As clsObjednavkaStravovani, pProdukt As clsProdukt, Datum As Date) As DataTable
        Dim Prikaz As New Text.StringBuilder
        ' Reads pObjednavka.Cenik and pObjednavka.TypObjednavekStravovani, so the order must have
        ' both set.
        Prikaz.AppendLine("DECLARE @CenikID AS INT =" & clsSQLDatabase.NotNull(pObjednavka.Cenik.ID))
        Prikaz.AppendLine("DECLARE @IDTypObjednavekStravovani AS SMALLINT =" & clsSQLDatabase.NotNull(pObjednavka.TypObjednavekStravovani.ID))
        Prikaz.AppendLine("DECLARE @ProduktID AS INT =" & clsSQLDatabase.NotNull(pProdukt.ID))
        ' Declaring @Datum as DATE drops the time part, so a time of day in Datum does not exclude
        ' a price that starts on that day.
        Prikaz.AppendLine("DECLARE @Datum as DATE = " & clsSQLDatabase.NotNull(Datum))
        Prikaz.AppendLine("")
        Prikaz.AppendLine("SELECT TOP 1 ID, PlatiOd FROM VypocteneCeny")
        Prikaz.AppendLine("WHERE IDCeniky = @CenikID AND IDProdukty=@ProduktID AND IDTypyObjednavekStravovani=@IDTypObjednavekStravovani AND PlatiOd <= @Datum ")
        Prikaz.AppendLine("AND Zruseno IS NULL")
        Prikaz.AppendLine("ORDER BY PlatiOd DESC")
        Return RemoteDB.SQL(Prikaz.ToString)
    End Function

End Class
