' Swaps two hotel stays between each other's rooms from a chosen date by building one T-SQL batch
' and running it as a single transaction. For each stay, if the date is its first day the row is
' simply reassigned to the other room; otherwise it is cut at the date and a copy running from the
' date to the original end is inserted in the other room. The batch then recomputes stay prices,
' cancels and rebuilds stay billing around the split, splits services and their billed receivables
' at the date, and moves later services onto the continuing rows. The IDs of the two continuing
' stays come back as the only result set, and the shared cached tables are refreshed only when
' both IDs arrive.
Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.common.clsSQLDatabase
Imports cz.solrovan.sys
Imports cz.solrovan.sys.clsExceptions

Partial Public Class HotelDB
    Inherits DBBase

    ''' <summary>
    ''' Swaps Ubytovani and UbytovaniVymenovane from DatumRozdeleni. With Odbavit set, the second
    ''' halves of the stays and of split services are also billed right away. Returns the IDs of the
    ''' stays that carry on from the date, or Nothing when the batch does not yield exactly two
    ''' rows.
    ''' </summary>
    Friend Shared Function PrestehujUbytovaniVymennou(Ubytovani As clsUbytovani, UbytovaniVymenovane As clsUbytovani,
                                                          DatumRozdeleni As Date, Odbavit As Boolean) As ObjectModel.ObservableCollection(Of Integer)
        Dim Vysledek As New ObjectModel.ObservableCollection(Of Integer)
        ' These hold the billing end dates computed on the client from the objects. The batch's
        ' @...VyuctovatDo variables with similar names are read from the database instead.
        Dim UbytovaniVyuctovatDo As Date
        Dim UbytovaniVymenovaneVyuctovatDo As Date
        Dim Dotaz As New Text.StringBuilder
        ' When not checking out and the type equals TypyUbytovani.Ubytovani, the moved part gets
        ' type "R". Otherwise the existing type code is turned into one character by treating it
        ' as a Unicode code point, so 65 would become "A". IIf evaluates both branches either way.
        Dim NovyTypUbytovani As String = IIf(Ubytovani.IDkTypyUbytovani = TypyUbytovani.Ubytovani And Not Odbavit, "R", Char.ConvertFromUtf32(Ubytovani.IDkTypyUbytovani))
        Dim NovyTypUbytovaniVymenovane As String = IIf(UbytovaniVymenovane.IDkTypyUbytovani = TypyUbytovani.Ubytovani And Not Odbavit, "R", Char.ConvertFromUtf32(UbytovaniVymenovane.IDkTypyUbytovani))
        Dim VystupNovychUbytovani As DataTable
        ' Hotel tables live in RemoteDB.InitCatalog and are reached through this three-part
        ' prefix. The batch's default database, set by USE below, is the system catalog, which
        ' holds Pohledavky and RozdelPohledavku.
        Dim DatabazePrefix As String = "[" & RemoteDB.InitCatalog & "].dbo."

        ' With XACT_ABORT on, a runtime error anywhere rolls back the whole transaction, so a
        ' failed step cannot leave one stay split and the other untouched. COMMIT is reached only
        ' when every step succeeds.
        Dotaz.AppendLine("SET XACT_ABORT ON")
        Dotaz.AppendLine("BEGIN TRAN")
        Dotaz.AppendLine("USE [" & clsPripojeni.ActualSystemCatalog & "]")
        Dotaz.AppendLine("")
        ' Every client value is written into the script text through NotNull rather than sent as a
        ' command parameter.
        Dotaz.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " & NotNull(Logged))
        Dotaz.AppendLine("DECLARE @IDUbytovani AS INTEGER = " & NotNull(Ubytovani.ID))
        Dotaz.AppendLine("DECLARE @IDUbytovaniVymenovane AS INTEGER = " & NotNull(UbytovaniVymenovane.ID))
        Dotaz.AppendLine("DECLARE @Datum AS DATE= " & NotNull(DatumRozdeleni))
        ' Calling .Value on an empty nullable date throws, so both stays must have a start and an
        ' end. Pokoj, Kapacita and ProvozBlok read below must likewise be set on both stays.
        Dotaz.AppendLine("DECLARE @ZacatekUbytovani AS DATE= " & NotNull(Ubytovani.Zacatek.Value))
        Dotaz.AppendLine("DECLARE @KonecUbytovani AS DATE= " & NotNull(Ubytovani.Konec.Value))
        Dotaz.AppendLine("DECLARE @ZacatekUbytovaniVymenovane AS DATE= " & NotNull(UbytovaniVymenovane.Zacatek.Value))
        Dotaz.AppendLine("DECLARE @KonecUbytovaniVymenovane AS DATE= " & NotNull(UbytovaniVymenovane.Konec.Value))
        Dotaz.AppendLine("DECLARE @NovyTypUbytovani AS CHAR(1) = " & NotNull(NovyTypUbytovani))
        Dotaz.AppendLine("DECLARE @NovyTypUbytovaniVymenovane AS CHAR(1) = " & NotNull(NovyTypUbytovaniVymenovane))
        Dotaz.AppendLine("DECLARE @IDNoveUbytovani AS INTEGER")
        Dotaz.AppendLine("DECLARE @IDNoveUbytovaniVymenovane AS INTEGER")
        Dotaz.AppendLine("DECLARE @PocetDesetinnychMist SMALLINT =" & NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota))
        Dotaz.AppendLine("")
        Dotaz.AppendLine("DECLARE @PuvodniCenaUbytovani AS INT")
        Dotaz.AppendLine("DECLARE @PuvodniCenaVymenovanehoUbytovani AS MONEY")
        Dotaz.AppendLine("DECLARE @IDPokojeUbytovani AS INT = " & NotNull(Ubytovani.Pokoj.ID))
        Dotaz.AppendLine("DECLARE @IDKapacityUbytovani AS INT = " & NotNull(Ubytovani.Pokoj.Kapacita.ID))
        Dotaz.AppendLine("DECLARE @IDProvozyBlokUbytovani AS SMALLINT = " & NotNull(Ubytovani.Pokoj.ProvozBlok.ID))
        Dotaz.AppendLine("DECLARE @IDPokojeUbytovaniVymenovane AS INT = " & NotNull(UbytovaniVymenovane.Pokoj.ID))
        Dotaz.AppendLine("DECLARE @IDKapacityUbytovaniVymenovane AS INT = " & NotNull(UbytovaniVymenovane.Pokoj.Kapacita.ID))
        Dotaz.AppendLine("DECLARE @IDProvozyBlokUbytovaniVymenovane AS SMALLINT = " & NotNull(UbytovaniVymenovane.Pokoj.ProvozBlok.ID))
        Dotaz.AppendLine("DECLARE @UbytovaniVyuctovatDo AS DATE")
        Dotaz.AppendLine("DECLARE @UbytovaniVymenovaneVyuctovatDo AS DATE")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("DECLARE @UbytovaniPouzePresun AS BIT = 0")
        Dotaz.AppendLine("DECLARE @UbytovaniVymenovanePouzePresun AS BIT = 0")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("--pokud je datum stehovani zaroven pocatecnim datem ubytovani, staci ubytovani presunout")
        ' DATEDIFF in days is zero only when the split date is the stay's first day, so there is
        ' no earlier part to keep and the row is just moved. Example: a stay from the 10th split
        ' on the 10th is moved; split on the 12th it becomes the 10th–12th in the old room plus
        ' the 12th–end in the new room.
        Dotaz.AppendLine("IF DATEDIFF(d, @Datum, @ZacatekUbytovani) = 0")
        Dotaz.AppendLine("	SET @UbytovaniPouzePresun = 1")
        Dotaz.AppendLine("IF DATEDIFF(d, @Datum, @ZacatekUbytovaniVymenovane) = 0")
        Dotaz.AppendLine("	SET @UbytovaniVymenovanePouzePresun = 1")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("--nejdříve přesun/rozdělení 'Ubytovani'")
        Dotaz.AppendLine("")
        ' This is read before the cancellation step later in the batch, so it reflects the billing
        ' that existed beforehand. It is NULL when the stay has no live billing, and then the
        ' rebilling below is skipped.
        Dotaz.AppendLine("SELECT @UbytovaniVyuctovatDo=MAX(Konec)")
        Dotaz.AppendLine("FROM " & DatabazePrefix & "VyuctovaniUbytovani VU")
        Dotaz.AppendLine("WHERE VU.IDUbytovani=@IDUbytovani AND VU.Zruseno IS NULL")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("IF @UbytovaniPouzePresun = 1")
        Dotaz.AppendLine("	BEGIN")
        Dotaz.AppendLine("		UPDATE " & DatabazePrefix & "Ubytovani")
        Dotaz.AppendLine("		SET IDPokoje=@IDPokojeUbytovaniVymenovane, IDkTypyUbytovani=@NovyTypUbytovani, Zmenil=@IDUzivatele, Zmeneno=GETDATE()")
        Dotaz.AppendLine("		WHERE ID=@IDUbytovani")
        Dotaz.AppendLine("		")
        ' In the move branch the "new" ID is the original ID, so every later step keyed on
        ' @IDNoveUbytovani acts on the same row.
        Dotaz.AppendLine("		SET @IDNoveUbytovani=@IDUbytovani")
        Dotaz.AppendLine("	END")
        Dotaz.AppendLine("ELSE")
        Dotaz.AppendLine("	BEGIN")
        ' The original is shortened to end on the split date. The copy's end comes from
        ' @KonecUbytovani, captured before this update, so the copy keeps the full original end.
        Dotaz.AppendLine("		UPDATE " & DatabazePrefix & "Ubytovani")
        Dotaz.AppendLine("		SET Konec=@Datum, Zmenil=@IDUzivatele, Zmeneno=GETDATE()")
        Dotaz.AppendLine("		WHERE ID=@IDUbytovani")
        Dotaz.AppendLine("		")
        Dotaz.AppendLine("		INSERT INTO " & DatabazePrefix & "Ubytovani(IDSkupiny, IDKlienti, IDKlientiPlatce, IDTypyOsob,")
        Dotaz.AppendLine("		IDProvozyBlok, IDKapacity,PoradiPokojeSkupina,IDPokoje,Pristylka, Zacatek, Konec, Cena,")
        Dotaz.AppendLine("		CenaZaNocRucne, MesicniCeny, IDkTypyUbytovani,Poznamka,IDZadosti,IDUzivateleZadal,")
        Dotaz.AppendLine("		Zadano,Zmenil,Zmeneno)")
        Dotaz.AppendLine("		SELECT U.IDSkupiny, U.IDKlienti, U.IDKlientiPlatce, U.IDTypyOsob,")
        ' The copy takes the block, capacity and room of the other stay's room. It starts on the
        ' split date and keeps the original end and the original row's other attributes.
        Dotaz.AppendLine("		@IDProvozyBlokUbytovaniVymenovane, @IDKapacityUbytovaniVymenovane, U.PoradiPokojeSkupina, @IDPokojeUbytovaniVymenovane, U.Pristylka, @Datum, @KonecUbytovani, U.Cena,")
        Dotaz.AppendLine("		U.CenaZaNocRucne, U.MesicniCeny, @NovyTypUbytovani, U.Poznamka, U.IDZadosti, @IDUzivatele,")
        Dotaz.AppendLine("		GETDATE(), @IDUzivatele,GETDATE()")
        Dotaz.AppendLine("		FROM " & DatabazePrefix & " Ubytovani U")
        Dotaz.AppendLine("		WHERE U.ID=@IDUbytovani")
        Dotaz.AppendLine("		")
        ' SCOPE_IDENTITY returns the identity produced by the INSERT just above, in this same
        ' batch scope.
        Dotaz.AppendLine("		SET @IDNoveUbytovani=SCOPE_IDENTITY()")
        Dotaz.AppendLine("	END")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("--nyní přesun/rozdělení 'UbytovaniVymenovane'")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("SELECT @UbytovaniVymenovaneVyuctovatDo=MAX(Konec)")
        Dotaz.AppendLine("FROM " & DatabazePrefix & "VyuctovaniUbytovani VU")
        Dotaz.AppendLine("WHERE VU.IDUbytovani=@IDUbytovaniVymenovane AND VU.Zruseno IS NULL")
        Dotaz.AppendLine("")
        ' This mirrors the first stay's handling, placing the swapped stay in the first stay's
        ' room.
        Dotaz.AppendLine("IF @UbytovaniVymenovanePouzePresun = 1")
        Dotaz.AppendLine("	BEGIN")
        Dotaz.AppendLine("		UPDATE " & DatabazePrefix & "Ubytovani")
        Dotaz.AppendLine("		SET IDPokoje=@IDPokojeUbytovani, IDkTypyUbytovani=@NovyTypUbytovaniVymenovane, Zmenil=@IDUzivatele, Zmeneno=GETDATE()")
        Dotaz.AppendLine("		WHERE ID=@IDUbytovaniVymenovane")
        Dotaz.AppendLine("		")
        Dotaz.AppendLine("		SET @IDNoveUbytovaniVymenovane=@IDUbytovaniVymenovane")
        Dotaz.AppendLine("	END")
        Dotaz.AppendLine("ELSE")
        Dotaz.AppendLine("	BEGIN")
        Dotaz.AppendLine("		UPDATE " & DatabazePrefix & "Ubytovani")
        Dotaz.AppendLine("		SET Konec=@Datum, Zmenil=@IDUzivatele, Zmeneno=GETDATE()")
        Dotaz.AppendLine("		WHERE ID=@IDUbytovaniVymenovane")
        Dotaz.AppendLine("		")
        Dotaz.AppendLine("		INSERT INTO " & DatabazePrefix & "Ubytovani(IDSkupiny, IDKlienti, IDKlientiPlatce, IDTypyOsob,")
        Dotaz.AppendLine("		IDProvozyBlok, IDKapacity,PoradiPokojeSkupina,IDPokoje,Pristylka, Zacatek, Konec, Cena,")
        Dotaz.AppendLine("		CenaZaNocRucne, MesicniCeny, IDkTypyUbytovani,Poznamka,IDZadosti,IDUzivateleZadal,")
        Dotaz.AppendLine("		Zadano,Zmenil,Zmeneno)")
        Dotaz.AppendLine("		SELECT U.IDSkupiny, U.IDKlienti, U.IDKlientiPlatce, U.IDTypyOsob,")
        Dotaz.AppendLine("		@IDProvozyBlokUbytovani, @IDKapacityUbytovani, U.PoradiPokojeSkupina, @IDPokojeUbytovani, U.Pristylka, @Datum, @KonecUbytovaniVymenovane, U.Cena,")
        Dotaz.AppendLine("		U.CenaZaNocRucne, U.MesicniCeny, @NovyTypUbytovaniVymenovane, U.Poznamka, U.IDZadosti, @IDUzivatele,")
        Dotaz.AppendLine("		GETDATE(), @IDUzivatele, GETDATE()")
        Dotaz.AppendLine("		FROM " & DatabazePrefix & "Ubytovani U")
        Dotaz.AppendLine("		WHERE U.ID=@IDUbytovaniVymenovane")
        Dotaz.AppendLine("		")
        Dotaz.AppendLine("		SET @IDNoveUbytovaniVymenovane=SCOPE_IDENTITY()")
        Dotaz.AppendLine("	END")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("--opravím cenu všech ubytování")
        Dotaz.AppendLine("UPDATE " & DatabazePrefix & "Ubytovani")
        ' Prices are recomputed by VypoctiCenuUbytovani over each row's current dates and rounded
        ' to the configured decimals. In the move branch an ID appears twice in the list, which IN
        ' tolerates.
        Dotaz.AppendLine("SET Cena=ROUND(" & DatabazePrefix & "VypoctiCenuUbytovani(ID,Zacatek,Konec),@PocetDesetinnychMist), Zmeneno=GETDATE(), Zmenil=@IDUzivatele")
        Dotaz.AppendLine("WHERE ID IN (@IDUbytovani, @IDUbytovaniVymenovane, @IDNoveUbytovani, @IDNoveUbytovaniVymenovane)")
        Dotaz.AppendLine("")
        'ubytování
        Dotaz.AppendLine("	-- zruším vyúčtování ubytování, které jsou přes zlom")
        ' Appends the fragment from ZrusVyuctovaniUbytovaniDotaz covering the first stay's live
        ' billing rows that end after the split date. Each generated fragment gets its own label.
        Dotaz.AppendLine(ZrusVyuctovaniUbytovaniDotaz("VU.IDUbytovani=@IDUbytovani AND VU.Konec>@Datum AND VU.Zruseno IS NULL", "ruseni1"))
        Dotaz.AppendLine("	-- Vyúčtuju ubytování po zlom")
        Dotaz.AppendLine("	IF @UbytovaniVyuctovatDo IS NOT NULL")
        Dotaz.AppendLine("   BEGIN")
        ' The billing end is the earlier of VyuctovanoDo and the split date, or the stay start
        ' when nothing was billed. Example: billed to the 20th and split on the 15th gives the
        ' 15th; billed to the 10th gives the 10th.
        UbytovaniVyuctovatDo = If(Ubytovani.VyuctovanoDo.HasValue, If(Ubytovani.VyuctovanoDo > DatumRozdeleni, DatumRozdeleni, Ubytovani.VyuctovanoDo.Value), Ubytovani.Zacatek)
        Dotaz.AppendLine(VyuctujUbytovaniDotaz("U.ID=@IDUbytovani", NotNull(UbytovaniVyuctovatDo), New ParametryVyuctovani(), "puvodni1"))
        Dotaz.AppendLine("   END")
        Dotaz.AppendLine("	")
        If Odbavit Then
            'pokud se jedná o odbavení, jsou potřeba obě ubytování propojit vyúčtováním, to jest vyúčtovat 2. ubytování po zlom ve stejném dni
            Dotaz.AppendLine("	-- Pokud i odbavuji vyúčtuju ubytování v druhé části")
            ' This runs only when the earlier billing reached past the split date and a copy was
            ' actually inserted (the split branch). It bills the new row up to @Datum on the same
            ' day.
            Dotaz.AppendLine("	IF @UbytovaniVyuctovatDo>@Datum AND @IDUbytovani<>@IDNoveUbytovani")
            Dotaz.AppendLine("	BEGIN")
            Dotaz.AppendLine(VyuctujUbytovaniDotaz("U.ID=@IDNoveUbytovani", "@Datum", New ParametryVyuctovani(), "nove1"))
            Dotaz.AppendLine("	END")
            Dotaz.AppendLine("")
        End If
        Dotaz.AppendLine("")
        Dotaz.AppendLine("	-- to samé pro druhé ubytování")
        ' These are the same cancel and rebill steps for the swapped stay, using its own variables
        ' and labels.
        Dotaz.AppendLine(ZrusVyuctovaniUbytovaniDotaz("VU.IDUbytovani=@IDUbytovaniVymenovane AND VU.Konec>@Datum AND VU.Zruseno IS NULL", "ruseni2"))
        Dotaz.AppendLine("	-- Vyúčtuju ubytování po zlom")
        Dotaz.AppendLine("	IF @UbytovaniVymenovaneVyuctovatDo IS NOT NULL")
        Dotaz.AppendLine("   BEGIN")
        UbytovaniVymenovaneVyuctovatDo = If(UbytovaniVymenovane.VyuctovanoDo.HasValue, If(UbytovaniVymenovane.VyuctovanoDo > DatumRozdeleni, DatumRozdeleni, UbytovaniVymenovane.VyuctovanoDo.Value), UbytovaniVymenovane.Zacatek)
        Dotaz.AppendLine(VyuctujUbytovaniDotaz("U.ID=@IDUbytovaniVymenovane", NotNull(UbytovaniVymenovaneVyuctovatDo), New ParametryVyuctovani(), "puvodni2"))
        Dotaz.AppendLine("   END")
        Dotaz.AppendLine("")
        If Odbavit Then
            'pokud se jedná o odbavení, jsou potřeba obě ubytování propojit vyúčtováním, to jest vyúčtovat 2. ubytování po zlom ve stejném dni
            Dotaz.AppendLine("	-- Pokud i odbavuji vyúčtuju ubytování v druhé části")
            Dotaz.AppendLine("	IF @UbytovaniVymenovaneVyuctovatDo>@Datum AND @IDUbytovaniVymenovane<>@IDNoveUbytovaniVymenovane")
            Dotaz.AppendLine("	BEGIN")
            Dotaz.AppendLine(VyuctujUbytovaniDotaz("U.ID=@IDNoveUbytovaniVymenovane", "@Datum", New ParametryVyuctovani(), "nove2"))
            Dotaz.AppendLine("	END")
            Dotaz.AppendLine("")
        End If
        Dotaz.AppendLine("")
        Dotaz.AppendLine("	-- přesunu služby, včetně vyúčtování do 2. ubytování")
        ' Services with a non-zero span that start on or after the date follow the stay to its
        ' continuing row. In the move branch the new ID equals the old one, so this changes
        ' nothing.
        Dotaz.AppendLine("	UPDATE " & DatabazePrefix & "Sluzby ")
        Dotaz.AppendLine("	SET IDUbytovani=@IDNoveUbytovani ")
        Dotaz.AppendLine("	WHERE IDUbytovani=@IDUbytovani AND Zacatek<>Konec AND Zacatek>=@Datum AND Zruseno IS NULL")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("	UPDATE " & DatabazePrefix & "Sluzby ")
        Dotaz.AppendLine("	SET IDUbytovani=@IDNoveUbytovaniVymenovane ")
        Dotaz.AppendLine("	WHERE IDUbytovani=@IDUbytovaniVymenovane AND Zacatek<>Konec AND Zacatek>=@Datum AND Zruseno IS NULL")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("	DECLARE @VyuctovaniSluzby int")
        Dotaz.AppendLine("	DECLARE @Pohledavka uniqueidentifier")
        Dotaz.AppendLine("	DECLARE @CastkaZacatku money")
        Dotaz.AppendLine("	DECLARE @CastkaKonce money")
        Dotaz.AppendLine("	DECLARE @IDSluzby int")
        Dotaz.AppendLine("	DECLARE @IDNoveSluzby int")
        Dotaz.AppendLine("	DECLARE @ZacatekSluzby date")
        Dotaz.AppendLine("	DECLARE @KonecSluzby date")
        Dotaz.AppendLine("	DECLARE @Terminal int")
        Dotaz.AppendLine("	DECLARE @UbytovaniLokalni int")
        Dotaz.AppendLine("	DECLARE @IDVkladaneNoveUbytovani int")
        Dotaz.AppendLine("	DECLARE @PrvniPohledavka uniqueidentifier")
        Dotaz.AppendLine("	DECLARE @DruhaPohledavka uniqueidentifier")
        Dotaz.AppendLine("	")
        ' The cursor walks services of either stay whose live billing strictly spans the date,
        ' starting before it and ending after it. Each such billing and its receivable is split in
        ' two.
        Dotaz.AppendLine("	DECLARE PohledavkaCursor CURSOR FOR")
        Dotaz.AppendLine("	SELECT S.ID,S.IDUbytovani,P.ID,S.Zacatek,S.Konec,P.IDTerminaly,VS.ID")
        Dotaz.AppendLine("	FROM " & DatabazePrefix & "Sluzby S")
        Dotaz.AppendLine("	INNER JOIN " & DatabazePrefix & "VyuctovaniSluzeb VS ON S.ID=VS.IDSluzby ")
        Dotaz.AppendLine("	INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Pohledavky P ON P.ID=VS.IDPohledavky ")
        Dotaz.AppendLine("	WHERE (S.IDUbytovani=@IDUbytovani OR S.IDUbytovani=@IDUbytovaniVymenovane) AND VS.Zacatek<@Datum AND VS.Konec>@Datum AND S.Zruseno IS NULL AND VS.Zruseno IS NULL")
        Dotaz.AppendLine("	")
        Dotaz.AppendLine("	OPEN PohledavkaCursor")
        Dotaz.AppendLine("	")
        Dotaz.AppendLine("	FETCH NEXT FROM PohledavkaCursor INTO @IDSluzby,@UbytovaniLokalni,@Pohledavka,@ZacatekSluzby,@KonecSluzby,@Terminal,@VyuctovaniSluzby")
        Dotaz.AppendLine("	WHILE @@FETCH_STATUS=0")
        Dotaz.AppendLine("	BEGIN")
        ' The first part is priced by VypoctiCenuSluzby from the service start to the date. The
        ' second part is the billed amount minus the first part, so the two always add up to the
        ' original. Example: billed 300 with a first part of 120 gives a second part of 180.
        Dotaz.AppendLine("		SET @CastkaZacatku=ROUND(" & DatabazePrefix & "VypoctiCenuSluzby(@IDSluzby,@ZacatekSluzby,@Datum),@PocetDesetinnychMist)")
        Dotaz.AppendLine("		SET @CastkaKonce=(SELECT Castka FROM " & DatabazePrefix & "VyuctovaniSluzeb WHERE ID=@VyuctovaniSluzby)-@CastkaZacatku ")
        ' Fresh GUIDs are generated here and passed to RozdelPohledavku, so the batch already
        ' knows both resulting receivable IDs when it writes the billing rows below.
        Dotaz.AppendLine("		SELECT @PrvniPohledavka=NEWID(),@DruhaPohledavka=NEWID()")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("		exec " & clsPripojeni.ActualSystemCatalog & ".dbo.RozdelPohledavku  @Pohledavka,@CastkaZacatku,0,'TEST 1/2','TEST 2/2',@Datum,@KonecSluzby ,@Terminal,@IDUzivatele,@PrvniPohledavka,@DruhaPohledavka ")
        Dotaz.AppendLine("")
        ' The copy goes to the continuing row of whichever stay the service came from, as read
        ' from the cursor's IDUbytovani column.
        Dotaz.AppendLine("   IF @UbytovaniLokalni=@IDUbytovani")
        Dotaz.AppendLine("       SET @IDVkladaneNoveUbytovani=@IDNoveUbytovani")
        Dotaz.AppendLine("   ELSE")
        Dotaz.AppendLine("       SET @IDVkladaneNoveUbytovani=@IDNoveUbytovaniVymenovane")
        Dotaz.AppendLine("")
        ' The copy is inserted before the original service is cut further down, so its Konec is
        ' still the original end. Reversing that order would give the copy a zero-length span.
        Dotaz.AppendLine("		INSERT INTO " & DatabazePrefix & "Sluzby(IDTypyUbytovacichSluzeb,IDUbytovani,Zacatek,Konec,Sleva,Skryt,IDProvozy,CenaRucne,Cena,Poznamka,IDUzivateleZadal,Zadano,Zmenil,Zmeneno)")
        Dotaz.AppendLine("		SELECT IDTypyUbytovacichSluzeb,@IDVkladaneNoveUbytovani,@Datum,Konec,Sleva,Skryt,IDProvozy,CenaRucne,@CastkaKonce ,Poznamka,IDUzivateleZadal,Zadano,@IDUzivatele,GETDATE()")
        Dotaz.AppendLine("		FROM " & DatabazePrefix & "Sluzby ")
        Dotaz.AppendLine("		WHERE ID=@IDSluzby")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("		SET @IDNoveSluzby=SCOPE_IDENTITY()")
        Dotaz.AppendLine("")
        If Odbavit Then
            Dotaz.AppendLine("       --pokud i odbavuji, přeúčtuji služby v druhém ubytování")
            ' This reads VS.Konec before the following UPDATE shortens that billing row, and it
            ' ties the second part to the second receivable.
            Dotaz.AppendLine("		INSERT INTO " & DatabazePrefix & "VyuctovaniSluzeb (IDSluzby,Zacatek,Konec,Castka,IDPohledavky,Zmenil,Zmeneno)")
            Dotaz.AppendLine("		SELECT @IDNoveSluzby,@Datum,VS.Konec,@CastkaKonce,@DruhaPohledavka,@IDUzivatele,GETDATE() ")
            Dotaz.AppendLine("		FROM " & DatabazePrefix & "VyuctovaniSluzeb VS")
            Dotaz.AppendLine("		WHERE VS.ID=@VyuctovaniSluzby")
            Dotaz.AppendLine("")
        End If
        ' The original billing row and service shrink to the first part, and the billing row is
        ' linked to the first receivable.
        Dotaz.AppendLine("		UPDATE " & DatabazePrefix & "VyuctovaniSluzeb ")
        Dotaz.AppendLine("		SET Castka=@CastkaZacatku,Konec=@Datum,Zmenil=@IDUzivatele,Zmeneno=GETDATE(),IDPohledavky=@PrvniPohledavka ")
        Dotaz.AppendLine("		WHERE ID=@VyuctovaniSluzby ")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("		UPDATE " & DatabazePrefix & "Sluzby ")
        Dotaz.AppendLine("		SET Konec=@Datum,Cena=@CastkaZacatku,Zmeneno=GETDATE(),Zmenil=@IDUzivatele  ")
        Dotaz.AppendLine("		WHERE ID=@IDSluzby ")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("		FETCH NEXT FROM PohledavkaCursor INTO @IDSluzby,@UbytovaniLokalni,@Pohledavka,@ZacatekSluzby,@KonecSluzby,@Terminal,@VyuctovaniSluzby")
        Dotaz.AppendLine("	END")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("	CLOSE PohledavkaCursor;")
        Dotaz.AppendLine("	DEALLOCATE PohledavkaCursor;")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("	-- rozdělím služby, které nemají vyúčtování")
        Dotaz.AppendLine("	INSERT INTO " & DatabazePrefix & "Sluzby(IDTypyUbytovacichSluzeb,IDUbytovani,Zacatek,Konec,Sleva,Skryt,IDProvozy,CenaRucne,Cena,Poznamka,IDUzivateleZadal,Zadano,Zmenil,Zmeneno)")
        ' This picks up services that still span the date. Those handled by the cursor already end
        ' on @Datum, so they no longer match Konec>@Datum. The second part is priced by
        ' VypoctiCenuSluzby from the date to the service end.
        Dotaz.AppendLine("	SELECT IDTypyUbytovacichSluzeb,@IDNoveUbytovani,@Datum,Konec,Sleva,Skryt,IDProvozy,CenaRucne,ROUND(" & DatabazePrefix & "VypoctiCenuSluzby(ID,@Datum,Konec),@PocetDesetinnychMist) ,Poznamka,IDUzivateleZadal,Zadano,@IDUzivatele,GETDATE()")
        Dotaz.AppendLine("	FROM " & DatabazePrefix & "Sluzby ")
        Dotaz.AppendLine("	WHERE IDUbytovani=@IDUbytovani AND Zruseno IS NULL AND Zacatek<@Datum AND Konec>@Datum")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("	UPDATE " & DatabazePrefix & "Sluzby ")
        ' The original is cut to the split date only after the copy above has read its end, and it
        ' is repriced over the remaining span.
        Dotaz.AppendLine("	SET Konec=@Datum,Cena=ROUND(" & DatabazePrefix & "VypoctiCenuSluzby(ID,Zacatek,@Datum),@PocetDesetinnychMist)")
        Dotaz.AppendLine("	WHERE IDUbytovani=@IDUbytovani AND Zruseno IS NULL AND Zacatek<@Datum AND Konec>@Datum")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("   UPDATE " & DatabazePrefix & "Sluzby")
        Dotaz.AppendLine("   SET IDUbytovani=@IDNoveUbytovani,Zmenil=@IDUzivatele,Zmeneno=GETDATE()")
        ' Moves the remaining services that start on or after the date, including zero-length ones
        ' that the earlier move skipped.
        Dotaz.AppendLine("   WHERE IDUbytovani=@IDUbytovani AND Zruseno IS NULL AND Zacatek>=@Datum")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("	-- to samé pro druhé ubytování")
        Dotaz.AppendLine("	INSERT INTO " & DatabazePrefix & "Sluzby(IDTypyUbytovacichSluzeb,IDUbytovani,Zacatek,Konec,Sleva,Skryt,IDProvozy,CenaRucne,Cena,Poznamka,IDUzivateleZadal,Zadano,Zmenil,Zmeneno)")
        Dotaz.AppendLine("	SELECT IDTypyUbytovacichSluzeb,@IDNoveUbytovaniVymenovane,@Datum,Konec,Sleva,Skryt,IDProvozy,CenaRucne,ROUND(" & DatabazePrefix & "VypoctiCenuSluzby(ID,@Datum,Konec),@PocetDesetinnychMist) ,Poznamka,IDUzivateleZadal,Zadano,@IDUzivatele,GETDATE()")
        Dotaz.AppendLine("	FROM " & DatabazePrefix & "Sluzby ")
        Dotaz.AppendLine("	WHERE IDUbytovani=@IDUbytovaniVymenovane AND Zruseno IS NULL AND Zacatek<@Datum AND Konec>@Datum")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("	UPDATE " & DatabazePrefix & "Sluzby ")
        Dotaz.AppendLine("	SET Konec=@Datum,Cena=ROUND(" & DatabazePrefix & "VypoctiCenuSluzby(ID,Zacatek,@Datum),@PocetDesetinnychMist)")
        Dotaz.AppendLine("	WHERE IDUbytovani=@IDUbytovaniVymenovane AND Zruseno IS NULL AND Zacatek<@Datum AND Konec>@Datum")
        Dotaz.AppendLine("")
        Dotaz.AppendLine("   UPDATE " & DatabazePrefix & "Sluzby")
        Dotaz.AppendLine("   SET IDUbytovani=@IDNoveUbytovaniVymenovane,Zmenil=@IDUzivatele,Zmeneno=GETDATE()")
        Dotaz.AppendLine("   WHERE IDUbytovani=@IDUbytovaniVymenovane AND Zruseno IS NULL AND Zacatek>=@Datum")
        Dotaz.AppendLine("")
        ' UNION removes duplicates and fixes no order. Two rows come back only when the two
        ' continuing IDs differ, and their order need not match the argument order.
        Dotaz.AppendLine("   SELECT @IDNoveUbytovani as [IDNovehoUbytovani]")
        Dotaz.AppendLine("   UNION")
        Dotaz.AppendLine("   SELECT @IDNoveUbytovaniVymenovane as [IDNovehoUbytovani]")
        Dotaz.AppendLine("COMMIT TRAN")
        ' RemoteDB.SQL runs the whole batch, and the returned table holds the rows of the final
        ' SELECT.
        VystupNovychUbytovani = RemoteDB.SQL(Dotaz.ToString)
        ' Two rows mean the batch reached its end. The shared tables for services, stay billing,
        ' service billing and stays are refreshed before the IDs are returned.
        If VystupNovychUbytovani IsNot Nothing AndAlso VystupNovychUbytovani.Rows.Count = 2 Then
            TableBasedCollection(Of clsSluzba, Integer).UpdateSharedTable()
            TableBasedCollection(Of clsVyuctovaniUbytovani, Integer).UpdateSharedTable()
            TableBasedCollection(Of clsVyuctovaniSluzby, Integer).UpdateSharedTable()
            TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable()
            For Each Radek As DataRow In VystupNovychUbytovani.Rows
                Vysledek.Add(CType(Radek("IDNovehoUbytovani"), Integer))
            Next
            Return Vysledek
        Else
            ' Nothing is returned for a missing result or any row count other than two, and no
            ' shared table is refreshed in that case.
            Return Nothing
        End If
    End Function

End Class
