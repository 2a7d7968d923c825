' Builds T-SQL scripts as text and runs them through RemoteDB or LocalDB to create and cancel
' one-off meal orders with their receivables and payroll-deduction payments, and to read orders
' and pickups (Odbery) for a client, catalog or passage. The writing methods fill table variables
' of type dbo.DoPohledavky or dbo.DoPlatby and pass them in a single call to
' dbo.VlozPlatbyAPohledavky, together with a new transaction GUID, the terminal ID, the logged
' user and a SHA-1 hex of a string built from that GUID. They read shared state from
' Jadro.Terminal, Logged and the catalog names in clsPripojeni. Where the code refreshes the
' shared TableBasedCollection caches, it does so only after the script has run, so the cache sees
' the committed rows. The reading methods return DataTables whose primary key is set to the ID
' column.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Public Class StravovaniDB
    Inherits DBBase

#Region "Objednavky"

#Region "Objednavky jednorazove"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Zkontroluje, zda dané provoz má dnes nějaké objednávky jednorázové
    ''' </summary>
    ''' <param name="Provoz"></param>
    ''' <returns></returns>
    ''' <remarks>Uvažují se pouze nestornované objednávky a jen objednávky zadané na den výdeje</remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function JsouObjednavkyDnesObjednavkyNaProvozu(ByVal Provoz As clsProvoz) As Boolean
        Dim VT As DataTable

        With New System.Text.StringBuilder
            ' The operation ID is put into the script text through clsSQLDatabase.NotNull. The
            ' query returns only order IDs, because the caller needs nothing but the row count.
            .AppendLine($"DECLARE @Provoz AS INT = {clsSQLDatabase.NotNull(Provoz.ID)}")
            .AppendLine("SELECT O.ID FROM ObjednavkyJednorazove AS O")
            .AppendLine("			INNER JOIN KatalogObjednavek as KO ON KO.ID = O.IDKatalogObjednavek")
            .AppendLine("			INNER JOIN Jidelnicky AS J ON J.ID = KO.IDJidelnicky")
            ' A DATEDIFF in days of zero matches any issue date on the server's current calendar
            ' day, whatever the time. For example, an issue time of 23:00 and a GETDATE of 08:00
            ' on the same day give 0. Cancelled orders (Zruseno set) are excluded.
            .AppendLine("			WHERE O.Zruseno IS NULL AND J.IDProvozy=@Provoz AND DATEDIFF(d, J.DatumVydeje, GETDATE())=0")

            VT = RemoteDB.SQL(.ToString)
        End With

        ' A single matching row is enough to return True.
        If VT.Rows.Count > 0 Then
            'na provoze je nějaká objednávka jednorázová
            Return True
        Else
            'na provoze žádná objednávka jednorázová není
            Return False
        End If
    End Function

#End Region

#End Region

#Region "Platby"

    ''' <summary>
    ''' Uloží do databáze objednávku vč. pohledávky
    ''' </summary>
    ''' <param name="pKatalogObjednavek">Katalog objednávek s vypočtenou cenou</param>
    ''' <param name="pKlient">Klient</param>
    ''' <param name="pKarta">Karta klienta</param>
    ''' <param name="pObjednavka">Objednávka vč. příznaku, zda srazit částku ze mzdy</param>
    ''' <returns>ID uložené objednávky</returns>
    ''' <remarks></remarks>
    Friend Shared Function VytvorObjednavkuJednorazovu(ByVal pKatalogObjednavek As clsKatalogObjednavek, ByVal pKlient As clsKlient, ByVal pKarta As clsKarta, ByVal pObjednavka As clsObjednavka) As Integer
        Dim Ucet As DataTable

        ' The script switches to the system catalog with USE, so the meal-service table is written
        ' with its catalog name in front.
        Dim SystemCatalog As String = clsPripojeni.ActualSystemCatalog
        Dim StravovaciCatalog As String = clsPripojeni.StravovaniCatalog
        Dim ServerName As String = clsPripojeni.ActualServerName
        Dim IDTerminal As Integer = Jadro.Terminal.ID
        Dim TajneHeslo1 As String
        ' This one GUID is the ID of the receivable row and is also stored as IDPohledavky on the
        ' order row, which links the two.
        Dim IDPohledavky As Guid = Guid.NewGuid(), IDPohledavkyStr As String
        Dim IDUzivatele As Integer = Logged
        Dim IDProvoz As Short = Jadro.Terminal.Provoz.ID
        ' UIDTransakceTisk and TajneHeslo1 go with the plain order call. TransakceUID and
        ' IDPohledavkyStr go with the wage-deduction call. Only one pair is sent to the procedure.
        Dim UIDTransakceTisk As Guid = Guid.NewGuid()
        Dim IDPlatby As Guid = Guid.NewGuid()
        Dim TransakceUID As Guid = Guid.NewGuid()


        ' The check string joins the uppercase, dash-separated GUID, the terminal ID, the UTC time
        ' five minutes ago formatted to the hour, and a fixed suffix. For example, a call at 10:03
        ' UTC yields hour 09, and a call at 10:07 yields hour 10. The SHA-1 hex of this string is
        ' sent as a 0x binary literal next to the same GUID.
        TajneHeslo1 = UIDTransakceTisk.ToString("D").ToUpper & IDTerminal & DateTime.UtcNow.AddMinutes(-5).ToString("yyyy-MM-dd HH") & "SECRET_PLACEHOLDER"
        IDPohledavkyStr = TransakceUID.ToString("D").ToUpper & IDTerminal & DateTime.UtcNow.AddMinutes(-5).ToString("yyyy-MM-dd HH") & "SECRET_PLACEHOLDER"

        With New Text.StringBuilder
            .AppendLine($"USE  [{SystemCatalog}]")
            ' The explicit BEGIN TRAN and COMMIT, together with the XActAbort option set below,
            ' are meant to make the payment, the receivable and the order row succeed or fail as
            ' one unit.
            .AppendLine("BEGIN TRAN")
            .AppendLine("DECLARE @DP AS dbo.DoPohledavky")
            .AppendLine("")
            .AppendLine($"DECLARE @IDPohledavky AS UNIQUEIDENTIFIER = {clsSQLDatabase.NotNull(IDPohledavky)}")
            .AppendLine($"DECLARE @IDKlient AS INT ={clsSQLDatabase.NotNull(pKlient.ID)}")
            .AppendLine($"DECLARE @IDKarty as INT ={clsSQLDatabase.NotNull(pKarta.ID)}")
            .AppendLine($"DECLARE @IDObjednavky AS INT ={clsSQLDatabase.NotNull(pObjednavka.ID)}")
            .AppendLine($"DECLARE @TypSluzby AS VARCHAR(3) = {clsSQLDatabase.NotNull("MEN")}")
            .AppendLine($"DECLARE @Zkratka AS VARCHAR(5) = {clsSQLDatabase.NotNull(pKatalogObjednavek.VypoctenaCena.Produkt.Zkratka)}")
            .AppendLine($"DECLARE @Popis AS VARCHAR(50) = {clsSQLDatabase.NotNull(pKatalogObjednavek.VypoctenaCena.Produkt.Nazev)}")
            .AppendLine($"DECLARE @IDZdroje AS SMALLINT = {clsSQLDatabase.NotNull(pKatalogObjednavek.VypoctenaCena.Zdroj.ID)}")
            .AppendLine($"DECLARE @CastkaHotove AS MONEY = {clsSQLDatabase.NotNull(pKatalogObjednavek.VypoctenaCena.CastkaHotove)}")
            .AppendLine($"DECLARE @CastkaFaktura as MONEY = {clsSQLDatabase.NotNull(pKatalogObjednavek.VypoctenaCena.CastkaFaktura)}")
            ' The numeric VAT code is turned into a character with ChrW before DejSazbuDPHSystem
            ' looks up the rate.
            .AppendLine($"DECLARE @SazbaDPH AS SMALLINT = {clsSQLDatabase.NotNull(DejSazbuDPHSystem(ChrW(pKatalogObjednavek.VypoctenaCena.IDkSazbyDPH)))}")
            .AppendLine($"DECLARE @Datum AS DATETIME = {clsSQLDatabase.NotNull(pKatalogObjednavek.DatumVydeje)}")
            .AppendLine($"DECLARE @IDProvozy AS INT = {clsSQLDatabase.NotNull(pKatalogObjednavek.Jidelnicek.Provoz.ID)}")
            ' For a wage deduction, a DOB payment for the cash amount is also prepared, with
            ' Uhrazeno set to the issue date. This lets the same procedure call record the payment
            ' and the receivable together.
            If pObjednavka.SrazetZeMzdy Then
                'v případě srážky ze mzdy připravíme i platbu
                .AppendLine("DECLARE @DP1 as dbo.DoPlatby")
                .AppendLine($"DECLARE @IDPlatby AS UNIQUEIDENTIFIER = {clsSQLDatabase.NotNull(IDPlatby)}")
                .AppendLine("DECLARE @TypSluzby1 AS VARCHAR(3) = 'DOB'")
                .AppendLine("DECLARE @Zkratka1 AS VARCHAR(5) =  'DOB'")
                .AppendLine($"DECLARE @Popis1 AS VARCHAR(50) = {clsSQLDatabase.NotNull(GRS(1977))}")
                .AppendLine($"DECLARE @Castka1 AS MONEY = {clsSQLDatabase.NotNull(pKatalogObjednavek.VypoctenaCena.CastkaHotove)}")
                .AppendLine($"DECLARE @ZpusobPlatby as CHAR(1) = {clsSQLDatabase.NotNull(ZpusobyPlatby.ZeMzdy)}")
                .AppendLine("")
                .AppendLine("INSERT INTO @DP1 (ID, IDKlienti, IDKarty, TypSluzby, Zkratka, Popis, Castka, IDkZpusobyPlatby, KartaRucne, Vlozeno, Uhrazeno)")
                .AppendLine("VALUES (@IDPlatby, @IDKlient, @IDKarty, @TypSluzby1, @Zkratka1, @Popis1, @Castka1, @ZpusobPlatby, 0, GETDATE(), @Datum)")
                .AppendLine("")
            End If

            ' The VALUES list is positional, so it depends on the column order of the table type
            ' dbo.DoPohledavky. Adding or reordering columns in that type shifts every value after
            ' the change.
            .AppendLine("INSERT INTO @DP VALUES(")
            .AppendLine("@IDPohledavky, @IDKlient, @IDKarty, @IDObjednavky, @TypSluzby, @Zkratka, @Popis, @IDZdroje, @CastkaHotove, @CastkaFaktura, ")
            .AppendLine("@Datum, @SazbaDPH, @IDProvozy, NULL, NULL, NULL, GETDATE(), @Datum, 0, NULL, NULL, NULL, NULL) ")
            .AppendLine("")


            ' The call with @DoPlatby is used only when the payment table was declared above.
            ' Otherwise that variable would not exist in the script.
            If pObjednavka.SrazetZeMzdy Then
                .AppendLine($"EXEC [dbo].[VlozPlatbyAPohledavky] {clsSQLDatabase.NotNull(TransakceUID)}, {IDTerminal}, {IDUzivatele}, 0x{clsSifrovani.SHA1str(IDPohledavkyStr)}, @DoPlatby=@DP1, @DoPohledavky=@DP")
            Else
                .AppendLine($"EXEC [dbo].[VlozPlatbyAPohledavky] {clsSQLDatabase.NotNull(UIDTransakceTisk)}, {IDTerminal}, {IDUzivatele}, 0x{clsSifrovani.SHA1str(TajneHeslo1)}, @DoPohledavky=@DP")
            End If
            .AppendLine("")
            .AppendLine("")
            .AppendLine($"DECLARE @IDKatalogObjednavek as INT = {clsSQLDatabase.NotNull(pKatalogObjednavek.ID)}")
            ' @IDOmezeni is declared only inside this branch. The VALUES branch below must test
            ' the same condition, or the script would refer to an undeclared variable.
            If pKatalogObjednavek.VypoctenaCena.Omezeni IsNot Nothing Then 'omezeni nelze zkouset pres pKatalogObjednavek.Jidelnicek.TypSkupinyOmezeni, protoze pri pevne skupine je TypSkupinyOmezeni naplneno, ale Omezeni nie....
                'omezení vyplníme jen při nenulové skupině (nenulový Omezeni ) (při rychlé obůjnávce může být nulová skupina i když skupina daná stravovacím systémem stanovená je
                .AppendLine($"DECLARE @IDOmezeni as INT = {clsSQLDatabase.NotNull(pKatalogObjednavek.VypoctenaCena.Omezeni.ID)}")
            End If
            .AppendLine("")
            .AppendLine($"INSERT INTO [{StravovaciCatalog}].dbo.ObjednavkyJednorazove(IDKatalogObjednavek, IDPohledavky, IDKlienti, IDOmezeni, Objednano, Zmenil, Zmeneno)")
            .AppendLine("VALUES(@IDKatalogObjednavek, @IDPohledavky, @IDKlient,")
            If pKatalogObjednavek.VypoctenaCena.Omezeni IsNot Nothing Then
                .AppendLine("@IDOmezeni, ")
            Else
                .AppendLine("NULL, ")
            End If
            .AppendLine($" GETDATE(), {IDUzivatele}, GETDATE())")
            .AppendLine("")
            ' SCOPE_IDENTITY returns the identity from the last insert in this batch's scope.
            ' Inserts made inside the called procedure are in a different scope, so the result is
            ' the ID of the new ObjednavkyJednorazove row.
            .AppendLine("SELECT SCOPE_IDENTITY()")
            .AppendLine("COMMIT")

            Dim XP As New clsSQLDatabase.QueryParams
            XP.XActAbort = True

            Ucet = RemoteDB.SQL(.ToString, XP)
        End With

        ' The call has no argument, so it refreshes the shared order cache as a whole instead of
        ' merging returned rows.
        TableBasedCollection(Of clsObjednavkaJednorazova, Integer).UpdateSharedTable()

        ' Row 0, column 0 holds the SCOPE_IDENTITY value, which SQL Server returns as a decimal,
        ' so it is converted to Integer here.
        Return CType(Ucet.Rows(0).Item(0), Integer)
    End Function


    ''' <summary>
    ''' Vloží do databáze platbu s kladným osaldem. Tato platba je vkladána typicky v případě, že má při srážení mzdy být vrácena platba, 
    ''' ktorá mzdu zaťažila. Tato platba, je zaúčtována do aktuální účetní uzávěrky a nikoliv do inci, eby ji to nepomátlo.
    ''' </summary>
    ''' <param name="Pohledavka"></param>
    ''' <remarks></remarks>
    Friend Shared Sub VraceniPlatbyZeMzdy(ByVal Pohledavka As clsPohledavka)

        Dim Ucet As DataTable
        With New Text.StringBuilder
            Dim IDTerminal As Integer = Jadro.Terminal.ID
            Dim IDUzivatele As Integer = Logged
            Dim SystemCatalog As String = clsPripojeni.ActualSystemCatalog
            Dim TransakceUID As Guid = Guid.NewGuid()

            ' This uses the same check-string pattern as when an order is created: the GUID, the
            ' terminal, the UTC hour five minutes back, and the suffix.
            Dim TajneHeslo As String = TransakceUID.ToString("D").ToUpper & IDTerminal & DateTime.UtcNow.AddMinutes(-5).ToString("yyyy-MM-dd HH") & "SECRET_PLACEHOLDER"
            Dim IDPlatby As Guid = Guid.NewGuid

            .AppendLine($"USE  [{SystemCatalog}]")
            .AppendLine("")
            .AppendLine("DECLARE @DP as dbo.DoPlatby")
            .AppendLine($"DECLARE @IDPlatby AS UNIQUEIDENTIFIER = {clsSQLDatabase.NotNull(IDPlatby)}")
            .AppendLine($"DECLARE @IDKlient AS INT ={clsSQLDatabase.NotNull(Pohledavka.Klient.ID)}")
            .AppendLine($"DECLARE @IDKarty as INT ={clsSQLDatabase.NotNull(Pohledavka.Karta.ID)}")
            .AppendLine("DECLARE @TypSluzby AS VARCHAR(3) = 'DOB'")
            .AppendLine("DECLARE @Zkratka AS VARCHAR(5) =  'VYB'")
            .AppendLine($"DECLARE @Popis AS VARCHAR(50) = {clsSQLDatabase.NotNull(GRS(1977))}")
            ' The cash amount is negated, so a receivable of 85 becomes a payment of -85 with
            ' abbreviation VYB. This offsets the earlier wage deduction.
            .AppendLine($"DECLARE @Castka AS MONEY = {clsSQLDatabase.NotNull(-Pohledavka.CastkaHotove)}")
            .AppendLine($"DECLARE @ZpusobPlatby as CHAR(1) = {clsSQLDatabase.NotNull(ZpusobyPlatby.ZeMzdy)}")
            .AppendLine("")

            .AppendLine("INSERT INTO @DP (ID, IDKlienti, IDKarty, TypSluzby, Zkratka, Popis, Castka, IDkZpusobyPlatby, KartaRucne, Vlozeno, Uhrazeno)")
            ' Uhrazeno is the current time here. When an order is cancelled, the paid date of the
            ' receivable is used instead.
            .AppendLine("VALUES (@IDPlatby, @IDKlient, @IDKarty, @TypSluzby, @Zkratka, @Popis, @Castka, @ZpusobPlatby, 0, GETDATE(), GETDATE())")
            .AppendLine("")
            .AppendLine($"EXEC [dbo].[VlozPlatbyAPohledavky] {clsSQLDatabase.NotNull(TransakceUID)}, {IDTerminal}, {IDUzivatele}, 0x{clsSifrovani.SHA1str(TajneHeslo)}, @DoPlatby=@DP")
            .AppendLine("")
            .AppendLine("GO")

            Dim XP As New clsSQLDatabase.QueryParams
            ' This script has no BEGIN TRAN of its own, so the Transaction option on the query
            ' params supplies the transaction wrapper.
            XP.Transaction = True
            XP.XActAbort = True

            Ucet = RemoteDB.SQL(.ToString, XP)
        End With

    End Sub


    ''' <summary>
    ''' Stornuje objednávku jednorazovou a stornuje pohledávku na ní
    ''' </summary>
    ''' <param name="ObjednavkaJednorazova">Objednávka ke stornování</param>
    ''' <remarks></remarks>
    Friend Shared Sub ZrusObjednavkuAPohledavku(ByVal ObjednavkaJednorazova As clsObjednavkaJednorazova, Optional ByVal JeVBurze As Boolean = False)

        Dim Ucet As DataTable
        Dim IDTerminal As Integer = Jadro.Terminal.ID
        Dim IDUzivatele As Integer = Logged
        Dim SystemCatalog As String = clsPripojeni.ActualSystemCatalog
        Dim StravovaciCatalog As String = clsPripojeni.StravovaniCatalog

        With New System.Text.StringBuilder
            .AppendLine("USE [" & SystemCatalog & "]")
            .AppendLine("")
            .AppendLine("DECLARE @IDObjednavky INT = " & clsSQLDatabase.NotNull(ObjednavkaJednorazova.ID))
            .AppendLine("DECLARE @IDUzivatele SMALLINT = " & clsSQLDatabase.NotNull(IDUzivatele))
            ' The whole cancellation runs only when the order is not cancelled, not yet picked up,
            ' and in the exchange state that matches JeVBurze. If the check fails, nothing inside
            ' BEGIN...END runs and the final SELECT returns no rows.
            .AppendLine("IF EXISTS(SELECT *")
            .AppendLine("           FROM [" & StravovaciCatalog & "].dbo.ObjednavkyJednorazove")
            .AppendLine("		    WHERE ID= @IDObjednavky AND Zruseno IS NULL AND Odebrano IS NULL ")
            ' An order placed on the exchange can be cancelled only with JeVBurze True, and in
            ' that case the update also clears VlozenoDoBurzy.
            If JeVBurze Then
                .AppendLine("		    AND VlozenoDoBurzy IS NOT NULL")
            Else
                .AppendLine("		    AND VlozenoDoBurzy IS NULL")
            End If
            .AppendLine("           )")
            .AppendLine("")
            .AppendLine("BEGIN")
            .AppendLine("UPDATE [" & StravovaciCatalog & "].dbo.ObjednavkyJednorazove")
            .AppendLine("SET Zruseno = GETDATE(),")
            .AppendLine("   IDUzivateleZrusil = @IDUzivatele,")
            .AppendLine("   Zmenil = @IDUzivatele,")
            .AppendLine("   Zmeneno = GETDATE()")
            If JeVBurze Then
                .AppendLine("   , VlozenoDoBurzy = NULL")
            End If
            .AppendLine("   WHERE ID = @IDObjednavky")


            .AppendLine("")
            .AppendLine("")
            ' ZavolejStornoPohledavek supplies the SQL that cancels the receivable, filtered on
            ' P.ID. It sits inside the BEGIN block, so it runs only when the order itself is
            ' cancelled.
            .AppendLine(ZavolejStornoPohledavek("P.ID = " & clsSQLDatabase.NotNull(ObjednavkaJednorazova.Pohledavka.ID)))
            .AppendLine("")

            ' The flag is read from the order attached to the receivable, not from the one-off
            ' order object.
            If ObjednavkaJednorazova.Pohledavka.Objednavka.SrazetZeMzdy Then
                'v případě srážky mzdy potřebujeme vrátit částku zpět
                Dim TransakceUID As Guid = Guid.NewGuid
                Dim TajneHeslo As String = TransakceUID.ToString("D").ToUpper & IDTerminal & DateTime.UtcNow.AddMinutes(-5).ToString("yyyy-MM-dd HH") & "SECRET_PLACEHOLDER"
                Dim IDPlatby As Guid = Guid.NewGuid

                .AppendLine("")
                .AppendLine("DECLARE @DP1 as dbo.DoPlatby")
                .AppendLine($"DECLARE @IDPlatby AS UNIQUEIDENTIFIER = {clsSQLDatabase.NotNull(IDPlatby)}")
                ' Declaring the variable as DATE drops the time part of Uhrazeno, so the refund is
                ' dated to the day the receivable was paid.
                .AppendLine($"DECLARE @Datum as DATE = {clsSQLDatabase.NotNull(ObjednavkaJednorazova.Pohledavka.Uhrazeno)}")
                .AppendLine($"DECLARE @IDKlient AS INT ={clsSQLDatabase.NotNull(ObjednavkaJednorazova.Pohledavka.Klient.ID)}")
                .AppendLine($"DECLARE @IDKarty as INT ={clsSQLDatabase.NotNull(ObjednavkaJednorazova.Pohledavka.Karta.ID)}")
                .AppendLine("DECLARE @TypSluzby AS VARCHAR(3) = 'DOB'")
                .AppendLine("DECLARE @Zkratka AS VARCHAR(5) =  'VYB'")
                .AppendLine($"DECLARE @Popis AS VARCHAR(50) = {clsSQLDatabase.NotNull(GRS(1977))}")
                ' The negated cash amount offsets the original wage deduction, in the same way as
                ' VraceniPlatbyZeMzdy.
                .AppendLine($"DECLARE @Castka AS MONEY = {clsSQLDatabase.NotNull(-ObjednavkaJednorazova.Pohledavka.CastkaHotove)}")
                .AppendLine($"DECLARE @ZpusobPlatby as CHAR(1) = {clsSQLDatabase.NotNull(ZpusobyPlatby.ZeMzdy)}")
                .AppendLine("")
                .AppendLine("INSERT INTO @DP1 (ID, IDKlienti, IDKarty, TypSluzby, Zkratka, Popis, Castka, IDkZpusobyPlatby, KartaRucne, Vlozeno, Uhrazeno)")
                .AppendLine("VALUES (@IDPlatby, @IDKlient, @IDKarty, @TypSluzby, @Zkratka, @Popis, @Castka, @ZpusobPlatby, 0, GETDATE(), @Datum)")
                .AppendLine("")
                .AppendLine($"EXEC [dbo].[VlozPlatbyAPohledavky] {clsSQLDatabase.NotNull(TransakceUID)}, {IDTerminal}, {IDUzivatele}, 0x{clsSifrovani.SHA1str(TajneHeslo)}, @DoPlatby=@DP1")
                .AppendLine("")
            End If

            ' The updated order row is returned so the cache below can take Zruseno and the other
            ' changes without a full reload.
            .AppendLine("SELECT *  FROM [" & StravovaciCatalog & "].dbo.ObjednavkyJednorazove  WHERE ID = @IDObjednavky")
            .AppendLine("END")

            Dim XP As New clsSQLDatabase.QueryParams
            ' Both the Transaction and XActAbort options are set, so the order update, the
            ' receivable cancellation and the refund are meant to commit together.
            XP.Transaction = True
            XP.XActAbort = True

            Ucet = RemoteDB.SQL(.ToString, XP)
        End With

        ' The returned rows are merged into the shared order cache. If the guard failed, the table
        ' is empty.
        TableBasedCollection(Of clsObjednavkaJednorazova, Integer).UpdateSharedTable(Ucet)

    End Sub

#End Region

#Region "Odbery"

    ''' <summary>
    ''' Vrací učty na které má daný klient vydány objednávky na daný den
    ''' </summary>
    ''' <param name="pKlient"></param>
    ''' <param name="pDen"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function DejObjednavkyJednorazoveKlientaNaDenLOC(ByVal pKlient As clsLOCKlient, ByVal pDen As DateTime) As DataTable

        Dim Ucet As DataTable

        With New Text.StringBuilder
            ' Declaring @Datum as DATE drops the time of pDen, so the equality against DatumVydeje
            ' matches the whole day. This query runs on the local database against the LOC tables.
            .AppendLine($"DECLARE @Datum AS DATE = {clsSQLDatabase.NotNull(pDen)}")
            .AppendLine($"DECLARE @IDLOCKlienta as INT  = {clsSQLDatabase.NotNull(pKlient.ID)}")
            .AppendLine("")
            .AppendLine("SELECT OJ.ID FROM LOCObjednavkyJednorazove AS OJ")
            .AppendLine("INNER JOIN (SELECT KO.ID FROM LOCKatalogObjednavek AS KO")
            .AppendLine("INNER JOIN LOCJidelnicky AS J ON KO.IDLOCJidelnicky = J.ID")
            .AppendLine("WHERE J.DatumVydeje = @Datum) AS KOJ ON OJ.IDLOCKatalogObjednavek = KOJ.ID")
            ' Only orders not yet picked up (Odebrano IS NULL) are returned. Zruseno is not tested
            ' in this query.
            .AppendLine("WHERE OJ.IDLOCKlienti = @IDLOCKlienta AND OJ.Odebrano IS NULL")
            .AppendLine("")

            Ucet = LocalDB.SQL(.ToString)

            With Ucet
                ' Setting ID as the primary key lets callers look up a single order with
                ' Rows.Find.
                .PrimaryKey = {Ucet.Columns("ID")}
            End With
        End With

        Return Ucet
    End Function

    ''' <summary>
    ''' Vrací platné objednávky jednorázové zadané k danému jídelníčku
    ''' </summary>
    ''' <param name="pKatalog"></param>
    ''' <returns></returns>
    ''' <remarks>jen nestornované objednávky</remarks>
    Friend Shared Function DejObjednavkyJednorazove(ByVal pKatalog As clsLOCKatalogObjednavky) As DataTable

        Dim Ucet As DataTable

        With New Text.StringBuilder
            .AppendLine("DECLARE @IDKatalog as INT = " & clsSQLDatabase.NotNull(pKatalog.ID))
            .AppendLine("")
            .AppendLine("SELECT * FROM ObjednavkyJednorazove")
            ' Cancelled orders are excluded, but orders already picked up are still included. The
            ' catalog ID is matched against IDKatalogObjednavek in the remote table.
            .AppendLine("WHERE IDKatalogObjednavek = @IDKatalog AND Zruseno IS NULL")

            Ucet = RemoteDB.SQL(.ToString)

            With Ucet
                .PrimaryKey = {Ucet.Columns("ID")}
            End With
        End With

        Return Ucet

    End Function


    ''' <summary>
    ''' Vrací již odebrané objednávky jednorázové zadané k danému jídelníčku
    ''' </summary>
    ''' <param name="Katalog"></param>
    ''' <returns></returns>
    ''' <remarks>jen odebrané a nestornované objednávky</remarks>
    Friend Shared Function DejObjednavkyJednorazoveOdebrane(ByVal Katalog As clsLOCKatalogObjednavky) As DataTable
        Dim Ucet As DataTable

        With New Text.StringBuilder
            .AppendLine("DECLARE @IDKatalog as INT = " & clsSQLDatabase.NotNull(Katalog.ID))
            .AppendLine("")
            .AppendLine("SELECT * FROM ObjednavkyJednorazove")
            ' This returns the subset of DejObjednavkyJednorazove whose Odebrano is already filled
            ' in.
            .AppendLine("WHERE IDKatalogObjednavek = @IDKatalog AND Zruseno IS NULL AND Odebrano IS NOT NULL")
            Ucet = RemoteDB.SQL(.ToString)

            With Ucet
                .PrimaryKey = {Ucet.Columns("ID")}
            End With
        End With

        Return Ucet

    End Function


    ''' <summary>
    ''' Vrací data posledního průchodu Klienta
    ''' </summary>
    ''' <param name="Klient">Klient </param>
    ''' <param name="JenMnouZadane">Příznak, zda brát jen průchody zadané přihlášeným uživatelem</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function DejPosledniOdberKlienta(ByVal Klient As clsLOCKlient, Optional ByVal JenMnouZadane As Boolean = False) As DataTable
        Dim Ucet As DataTable

        With New Text.StringBuilder
            .AppendLine("")
            .AppendLine("DECLARE @IDKlient as INT = " & clsSQLDatabase.NotNull(Klient.ID))
            ' The @Uzivatel variable and its AND filter further down are added together under the
            ' same flag, so each exists only when the other does.
            If JenMnouZadane Then
                .AppendLine("DECLARE @Uzivatel as INT =" & clsSQLDatabase.NotNull(DBBase.Logged))
            End If
            .AppendLine("")
            ' TOP 1 ordered by DatumPruchodu DESC picks the client's latest passage. If the client
            ' has none, @IDPruchodu is NULL, the equality never matches, and an empty table is
            ' returned.
            .AppendLine("DECLARE @IDPruchodu as UNIQUEIDENTIFIER = (")
            .AppendLine("SELECT TOP 1  P.ID")
            .AppendLine("FROM Pruchody P")
            .AppendLine("WHERE P.IDKlienti =  @IDKlient ")
            If JenMnouZadane Then
                .AppendLine("AND P.Zmenil = @Uzivatel")
            End If
            .AppendLine("ORDER BY DatumPruchodu DESC)")
            .AppendLine("")
            .AppendLine("SELECT *")
            ' NOLOCK reads without taking shared locks, so the rows may include data from
            ' transactions that have not committed.
            .AppendLine("FROM Odbery WITH (NOLOCK)")
            .AppendLine("WHERE IDKlienti = @IDKlient AND IDPruchody = @IDPruchodu AND Zruseno IS NULL AND Stornovano IS NULL")
            .AppendLine("")
            .AppendLine("")

            Ucet = RemoteDB.SQL(.ToString)
            With Ucet
                .PrimaryKey = {Ucet.Columns("ID")}
            End With

            ' The fetched pickups are merged into the shared clsOdber cache, which is keyed by
            ' Guid.
            TableBasedCollection(Of clsOdber, Guid).UpdateSharedTable(Ucet)
        End With
        Return Ucet
    End Function

    ''' <summary>
    ''' Vrací data odběrů daného průchodu. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function DejOdberPruchodu(ByVal Pruchod As clsPruchod, ByVal Klient As clsLOCKlient) As DataTable
        Dim Ucet As DataTable

        With New Text.StringBuilder
            .AppendLine("")
            .AppendLine("DECLARE @IDKlient as INT = " & clsSQLDatabase.NotNull(Klient.ID))
            .AppendLine("")
            ' This works like DejPosledniOdberKlienta, but for a passage given by the caller.
            ' Cancelled and reversed pickups are excluded by the same filter.
            .AppendLine("DECLARE @IDPruchodu as UNIQUEIDENTIFIER = " & clsSQLDatabase.NotNull(Pruchod.ID))
            .AppendLine("")
            .AppendLine("SELECT *")
            .AppendLine("FROM Odbery WITH (NOLOCK)")
            .AppendLine("WHERE IDKlienti = @IDKlient AND IDPruchody = @IDPruchodu AND Zruseno IS NULL AND Stornovano IS NULL")
            .AppendLine("")
            .AppendLine("")

            Ucet = RemoteDB.SQL(.ToString)
            With Ucet
                .PrimaryKey = {Ucet.Columns("ID")}
            End With

            ' The cache is refreshed with exactly the rows that are returned.
            TableBasedCollection(Of clsOdber, Guid).UpdateSharedTable(Ucet)
        End With
        Return Ucet
    End Function


#End Region

    ''' <summary>
    ''' Zjištuje, zda další evidenční systémy, které si ukládají data v návaznosti na sklady již polžku odberu nezpracovaly, t.j. nehrozí ani nijaký asyncroní stav na odboru
    ''' </summary>
    ''' <param name="IDPolozkyOdberu"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <revions new=23.11.2021 desc="Zavedení"></revions>
    Friend Shared Function MuzemStornoPolozkuOdberu(ByVal IDPolozkyOdberu As Integer) As Boolean


        ' The table of processed items lives in the warehouse catalog, so its name is placed in
        ' front of the table.
        Dim SkladyCatalog As String = clsPripojeni.SkladyCatalog
        Dim T As DataTable

        With New Text.StringBuilder()
            .AppendLine("")
            .AppendLine("SELECT *")
            .AppendLine($"FROM [{SkladyCatalog}].[dbo].ZpracovanePolozkyUzaverkyOdberu")
            ' Any row with this item ID means another system has already processed the item, and
            ' the method returns False. An empty result returns True.
            .AppendLine("WHERE ID= " & clsSQLDatabase.NotNull(IDPolozkyOdberu))


            T = RemoteDB.SQL(.ToString)
            If T.Rows.Count > 0 Then
                'položka již byla zpracována
                Return False
            Else
                'položka ještě nebyla zpracována
                Return True
            End If

        End With

    End Function
End Class
