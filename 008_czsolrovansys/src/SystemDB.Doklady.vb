' Builds T-SQL batches as text and runs them through RemoteDB.SQL to create, link and read
' accounting documents (Doklady) for claims, payments, orders and advice notes (Aviza). Most
' creation methods follow one pattern: fill a dbo.GuidList table variable with source IDs, set
' Params.GuidListTable to that variable's name, splice in the script from
' VytvorDokladCore(Params), adjust the new row through @IDDoklady and select its ID. The two
' Vystav methods instead insert the Doklady row directly, return the whole row, and refresh the
' shared TableBasedCollection caches before returning the cached item. The remaining methods only
' read document items, advice notes, VAT rows or letter templates.
Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.common.clsSQLDatabase

Partial Friend Class SystemDB
    Inherits DBBase

    ''' <summary>
    ''' Creates an invoice from the order's uninvoiced claims in the DUZP range and then attaches
    ''' the order's open advice notes to it. With RozdelitAviza the notes are attached only up to
    ''' the invoiced total. Returns the new document ID, or Nothing when no single positive ID comes
    ''' back.
    ''' </summary>
    Friend Shared Function VytvorFakturuKObjednavce(Params As ParametryDokladu, Objednavka As clsObjednavka, DuzpOd As Date, DuzpDo As Date, RozdelitAviza As Boolean) As Integer?
        Dim SQL As New StringBuilder
        ' The name set here must match the variable declared on the next line, because the core
        ' script reads the source claim IDs from the table with this name.
        Params.GuidListTable = "@IDCka"
        SQL.AppendLine("DECLARE @IDCka as dbo.GuidList")
        SQL.AppendLine("DECLARE @IDObjednavky int=" + NotNull(Objednavka.ID))
        SQL.AppendLine("DECLARE @IDUzivatele smallint=" + NotNull(Jadro.PrihlasenyUzivatel.ID))
        ' This transaction is committed either at the end of the batch or inside the split branch
        ' of the cursor loop. The one ROLLBACK path returns before any ID is selected.
        SQL.AppendLine("BEGIN TRAN")

        SQL.AppendLine("INSERT INTO @IDCka (ID)")
        SQL.AppendLine("SELECT ID FROM Pohledavky ")
        SQL.AppendLine("WHERE IDObjednavky=@IDObjednavky AND IDDokladyFaktura IS NULL")
        ' BETWEEN includes both DuzpOd and DuzpDo. Claims whose IDDokladyFaktura is already set
        ' are left out.
        SQL.AppendLine("   AND DUZP BETWEEN " + NotNull(DuzpOd) + " AND " + NotNull(DuzpDo))

        SQL.AppendLine(VytvorDokladCore(Params))

        ' The statements from here on rely on @IDDoklady, which is set by the spliced core script.
        ' The LEFT JOIN on a constant still updates the document if the order row is missing, in
        ' which case IDFirmy and IDKlienti become NULL.
        SQL.AppendLine("UPDATE D ")
        SQL.AppendLine("SET IDObjednavky=@IDObjednavky, IDFirmy=O.IDFirmy, IDKlienti=O.IDKlienti, Zmenil=@IDUzivatele, Zmeneno=GetDate()")
        SQL.AppendLine("FROM Doklady D")
        SQL.AppendLine("LEFT JOIN Objednavky O ON O.ID=@IDObjednavky")
        SQL.AppendLine("WHERE D.ID=@IDDoklady")
        SQL.AppendLine("")

        SQL.AppendLine("")
        If RozdelitAviza Then
            SQL.AppendLine("DECLARE @CastkaFaktura money")
            ' If @IDCka is empty, SUM yields NULL, the IF below is not true, and the ELSE branch
            ' attaches all open notes.
            SQL.AppendLine("SELECT @CastkaFaktura=SUM(CastkaFaktura) -- spočtu výši fakturace")
            SQL.AppendLine("FROM Pohledavky P")
            SQL.AppendLine("INNER JOIN @IDCka I ON I.ID=P.ID")
            SQL.AppendLine("")
            SQL.AppendLine("DECLARE @Soucet money=0")
            SQL.AppendLine("SELECT @Soucet=SUM(Castka)")
            SQL.AppendLine("FROM Aviza ")
            SQL.AppendLine("WHERE IDObjednavky=@IDObjednavky AND IDDokladyKonecny IS NULL")
            ' Worked example: invoice 1000 with open notes 400, 500 and 300. The total of 1200
            ' exceeds 1000, so the loop attaches 400 (sum 400) and 500 (sum 900). It then splits
            ' the 300 note into 100 attached and 200 left open.
            SQL.AppendLine("IF @Soucet>@CastkaFaktura")
            SQL.AppendLine("BEGIN")
            SQL.AppendLine("	DECLARE @ID int")
            SQL.AppendLine("	DECLARE @IDDokladyNaPlatbu int")
            SQL.AppendLine("	DECLARE @Castka money")
            SQL.AppendLine("	DECLARE @Sum money=0")
            SQL.AppendLine("	DECLARE avizo_Cursor CURSOR FOR ")
            SQL.AppendLine("	SELECT ID,IDDokladyNaPlatbu,Castka")
            SQL.AppendLine("	FROM Aviza")
            SQL.AppendLine("	WHERE IDObjednavky=@IDObjednavky AND IDDokladyKonecny IS NULL")
            ' Oldest notes are attached first. ID breaks ties between notes with the same Datum,
            ' so the order is fixed.
            SQL.AppendLine("	ORDER BY Datum,ID")
            SQL.AppendLine("	")
            SQL.AppendLine("	OPEN avizo_Cursor")
            SQL.AppendLine("	")
            SQL.AppendLine("	FETCH NEXT FROM avizo_Cursor INTO @ID, @IDDokladyNaPlatbu, @Castka")
            SQL.AppendLine("	")
            SQL.AppendLine("	WHILE @@FETCH_STATUS = 0")
            SQL.AppendLine("	BEGIN")
            ' The test is strictly greater, so a note that brings the sum exactly to the invoice
            ' total is attached whole and no split happens.
            SQL.AppendLine("		IF @Sum+@Castka>@CastkaFaktura ")
            SQL.AppendLine("		BEGIN -- našel jsem avízo, které se pokusím rozdělit")
            ' A note already tied to a payment document cannot be split. The whole transaction,
            ' including the new document, is rolled back, and no ID is selected.
            SQL.AppendLine("			IF @IDDokladyNaPlatbu IS NOT NULL -- pokud avízo obsahuje doklad na přijatou platbu, pak nejde rozdělit")
            SQL.AppendLine("           BEGIN")
            SQL.AppendLine("               ROLLBACK")
            SQL.AppendLine("				RETURN")
            SQL.AppendLine("           END")
            SQL.AppendLine("		")
            SQL.AppendLine("			-- rozdělím avízo a zahrnu první část do dokladu")
            ' The remainder row keeps the original note's order, date and insert data, but has
            ' IDDokladyKonecny NULL, so it stays open for a later invoice.
            SQL.AppendLine("			INSERT INTO Aviza(Castka,IDObjednavky,Datum,IDDokladyNaPlatbu,IDDokladyKonecny,Vlozeno,IDUzivateleVlozil,Zmenil,Zmeneno)")
            SQL.AppendLine("			SELECT @Sum+Castka-@CastkaFaktura,IDObjednavky,Datum,IDDokladyNaPlatbu,NULL,Vlozeno,IDUzivateleVlozil,@IDUzivatele,GETDATE()")
            SQL.AppendLine("			FROM Aviza")
            SQL.AppendLine("			WHERE ID=@ID ")
            ' The original note keeps exactly the part that fills the invoice: 1000-900=100 in the
            ' example above.
            SQL.AppendLine("			UPDATE Aviza")
            SQL.AppendLine("			SET Castka=@CastkaFaktura-@Sum,Zmenil=@IDUzivatele,Zmeneno=GETDATE(),IDDokladyKonecny=@IDDoklady")
            SQL.AppendLine("			WHERE ID=@ID")
            SQL.AppendLine("			")
            ' RETURN skips the cleanup, SELECT and COMMIT at the end of the batch, so all three
            ' must be repeated here before leaving.
            SQL.AppendLine("			CLOSE avizo_Cursor ")
            SQL.AppendLine("			DEALLOCATE avizo_Cursor")
            SQL.AppendLine("           SELECT @IDDoklady")
            SQL.AppendLine("           COMMIT TRAN")
            SQL.AppendLine("			RETURN ")
            SQL.AppendLine("		END")
            SQL.AppendLine("		ELSE BEGIN -- avízo bude součástí dokladu")
            SQL.AppendLine("			UPDATE Aviza")
            SQL.AppendLine("			SET IDDokladyKonecny=@IDDoklady,Zmenil=@IDUzivatele,Zmeneno=GETDATE()")
            SQL.AppendLine("			WHERE ID=@ID")
            SQL.AppendLine("		END")
            SQL.AppendLine("		")
            ' This runs only for notes attached whole, because the split branch always returns.
            SQL.AppendLine("		SET @Sum=@Sum+@Castka ")
            SQL.AppendLine("			")
            SQL.AppendLine("		FETCH NEXT FROM avizo_Cursor INTO @ID, @IDDokladyNaPlatbu, @Castka")
            SQL.AppendLine("	END")
            ' Reached only when the cursor runs out of rows without hitting the split branch.
            SQL.AppendLine(" CLOSE avizo_Cursor ")
            SQL.AppendLine(" DEALLOCATE avizo_Cursor")
            SQL.AppendLine(" END")
            ' Also taken when either sum is NULL, because a comparison with NULL is not true.
            SQL.AppendLine(" ELSE BEGIN -- avíza mají menší hodnotu, než je celková fakturační - všechny zahrnu do dokladu")
            SQL.AppendLine("	UPDATE Aviza")
            SQL.AppendLine("	SET IDDokladyKonecny=@IDDoklady,Zmenil=@IDUzivatele,Zmeneno=GETDATE()")
            SQL.AppendLine("	WHERE IDObjednavky=@IDObjednavky AND IDDokladyKonecny IS NULL")
            SQL.AppendLine(" END")
        Else
            SQL.AppendLine("UPDATE Aviza")
            SQL.AppendLine("SET IDDokladyKonecny=@IDDoklady,Zmenil=@IDUzivatele,Zmeneno=GETDATE()")
            SQL.AppendLine("WHERE IDObjednavky=@IDObjednavky AND IDDokladyKonecny IS NULL")
        End If

        SQL.AppendLine("")
        SQL.AppendLine("")
        SQL.AppendLine("SELECT @IDDoklady")
        SQL.AppendLine("COMMIT TRAN")
        Dim tblx As DataTable = RemoteDB.SQL(SQL.ToString, 220)
        ' Exactly one row with a non-null positive value counts as success. Any other result gives
        ' Nothing.
        If tblx.Rows.Count = 1 Then
            Dim vid As Object = tblx.Rows(0).Item(0)
            If IsDBNull(vid) OrElse CInt(vid) <= 0 Then Return Nothing
            Return CInt(vid)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates a cash document for one payment through the core script. The type defaults to a
    ''' receipt, switches to an expenditure document for a negative amount, and is overridden by the
    ''' card check last. For example, -50 paid by card becomes PotvrzeniKPlatbeKartou. The caller's
    ''' Params is modified.
    ''' </summary>
    Friend Shared Function VytvorPrijmovyPokladniDoklad(Params As ParametryDokladu, Platba As clsPlatba) As Integer?
        Dim SQL As New StringBuilder
        Params.TypDokladu = TypyDokladu.PrijmovyPokladniDoklad
        If Platba.Castka < 0 Then Params.TypDokladu = TypyDokladu.VydajovyPokladniDoklad
        If Platba.IDkZpusobyPlatby = ZpusobyPlatby.PlatebniKarta Then Params.TypDokladu = TypyDokladu.PotvrzeniKPlatbeKartou
        ' The GuidList holds a single row with the payment ID, under the name handed to the core
        ' script.
        Params.GuidListTable = "@IDPlatby"
        SQL.AppendLine("DECLARE @IDPlatby as dbo.GuidList")
        SQL.AppendLine("INSERT INTO @IDPlatby (ID)")
        SQL.AppendLine("VALUES(" + NotNull(Platba.ID) + ")")

        SQL.AppendLine(VytvorDokladCore(Params))

        SQL.AppendLine("UPDATE Doklady ")
        ' Zmenil is taken from Params.IDUzivateleVlozil, not from the logged-in user.
        SQL.AppendLine("SET IDKlienti=" + NotNull(Platba.Klient.ID) + ", Zmenil=" + NotNull(Params.IDUzivateleVlozil) + ", Zmeneno=GetDate()")
        SQL.AppendLine("WHERE ID=@IDDoklady")

        SQL.AppendLine("SELECT @IDDoklady")

        Dim tbl As DataTable = RemoteDB.SQL(SQL.ToString)
        ' Same result rule as the invoice: only one row with a positive ID gives a value.
        If tbl.Rows.Count = 1 Then
            Dim vid As Object = tbl.Rows(0).Item(0)
            If IsDBNull(vid) OrElse CInt(vid) <= 0 Then Return Nothing
            Return CInt(vid)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Same flow as VytvorPrijmovyPokladniDoklad, but the type is always PotvrzeniKPlatbeKartou,
    ''' whatever the payment's sign or method.
    ''' </summary>
    Friend Shared Function VytvorPotvrzeniKPlatbeKartou(Params As ParametryDokladu, Platba As clsPlatba) As Integer?
        Dim SQL As New StringBuilder
        Params.TypDokladu = TypyDokladu.PotvrzeniKPlatbeKartou
        Params.GuidListTable = "@IDPlatby"
        SQL.AppendLine("DECLARE @IDPlatby as dbo.GuidList")
        SQL.AppendLine("INSERT INTO @IDPlatby (ID)")
        SQL.AppendLine("VALUES(" + NotNull(Platba.ID) + ")")

        SQL.AppendLine(VytvorDokladCore(Params))

        SQL.AppendLine("UPDATE Doklady ")
        SQL.AppendLine("SET IDKlienti=" + NotNull(Platba.Klient.ID) + ", Zmenil=" + NotNull(Params.IDUzivateleVlozil) + ", Zmeneno=GetDate()")
        SQL.AppendLine("WHERE ID=@IDDoklady")

        SQL.AppendLine("SELECT @IDDoklady")

        Dim tbl As DataTable = RemoteDB.SQL(SQL.ToString)
        If tbl.Rows.Count = 1 Then
            Dim vid As Object = tbl.Rows(0).Item(0)
            If IsDBNull(vid) OrElse CInt(vid) <= 0 Then Return Nothing
            Return CInt(vid)
        End If

        Return Nothing
    End Function

    Friend Shared Function VystavDokladNaPrijatouPlatbu(Avizo As clsAvizo, SazbaDPH As SazbyDPH) As clsDoklad
        ' Passes an empty KS to the full overload.
        Return VystavDokladNaPrijatouPlatbu(Avizo, SazbaDPH, "")
    End Function

    ''' <summary>
    ''' Inserts a type-10 document straight from one advice note, without the core script. Totals
    ''' come from the note's Castka, and issue, due and DUZP dates come from the note's Datum. It
    ''' adds one DokladySazbyDph row, links the note through IDDokladyNaPlatbu, and returns the
    ''' cached document.
    ''' </summary>
    Friend Shared Function VystavDokladNaPrijatouPlatbu(Avizo As clsAvizo, SazbaDPH As SazbyDPH, KS As String) As clsDoklad
        Dim SQL As New StringBuilder
        SQL.AppendLine("DECLARE @IDAviza int=" + NotNull(Avizo.ID))
        SQL.AppendLine("DECLARE @IDUzivatele SMALLINT=" + NotNull(Jadro.PrihlasenyUzivatel.ID))
        SQL.AppendLine("DECLARE @KS VARCHAR(10) = " + NotNull(KS))
        SQL.AppendLine("DECLARE @IDDokladu int")
        SQL.AppendLine("")
        SQL.AppendLine("BEGIN TRAN")
        SQL.AppendLine("")
        SQL.AppendLine("INSERT INTO Doklady(IDkTypyDokladu,CisloDokladu,CelkemSDPH,CelkemBezDPH,")
        SQL.AppendLine("	IDUzivateleVystavil,DatumVystaveni,DatumSplatnosti,DUZP,IDObjednavky,Zmenil,Zmeneno)")
        ' The VAT base is derived from Castka and the rate that dbo.DejSazbuDPH finds for the rate
        ' code on the note's date.
        SQL.AppendLine("SELECT 10,dbo.NoveCisloDokladu(10,Datum,@KS,@IDUzivatele),Castka,dbo.DejZakladDPH(Castka,dbo.DejSazbuDPH(" + NotNull([Chr](SazbaDPH)) + ",Datum)),")
        SQL.AppendLine("		@IDUzivatele,GETDATE(),Datum,Datum,IDObjednavky,@IDUzivatele,GETDATE()")
        SQL.AppendLine("FROM Aviza")
        SQL.AppendLine("WHERE ID=@IDAviza ")
        ' If no note matches @IDAviza, nothing is inserted and the final SELECT returns no row, so
        ' Rows(0) below throws.
        SQL.AppendLine("SELECT @IDDOkladu=scope_identity()")
        SQL.AppendLine("INSERT INTO DokladySazbyDph(IDDoklady,SazbaDPH,BezDPH,SDPH,Zmenil,Zmeneno)")
        ' The rate is looked up on DUZP, which was just set to the note's Datum, so it matches the
        ' rate used for the totals.
        SQL.AppendLine("SELECT ID,dbo.DejSazbuDPH(" + NotNull([Chr](SazbaDPH)) + ",DUZP),dbo.DejZakladDPH(CelkemSDPH,dbo.DejSazbuDPH(" + NotNull([Chr](SazbaDPH)) + ",DUZP)),CelkemSDPH,@IDUzivatele,GETDATE()")
        SQL.AppendLine("FROM Doklady")
        SQL.AppendLine("WHERE ID=@IDDokladu")
        SQL.AppendLine("UPDATE Aviza")
        SQL.AppendLine("SET IDDokladyNaPlatbu=@IDDokladu")
        SQL.AppendLine("WHERE ID=" + NotNull(Avizo.ID))
        SQL.AppendLine("SELECT *")
        SQL.AppendLine("FROM Doklady")
        SQL.AppendLine("WHERE ID=@IDDokladu")
        SQL.AppendLine("")
        SQL.AppendLine("COMMIT TRAN")
        Dim Doklad As DataTable = RemoteDB.SQL(SQL.ToString)
        ' The new row is pushed into the document cache first so that GetItem finds it. The note
        ' table is reloaded because IDDokladyNaPlatbu changed.
        TableBasedCollection(Of clsDoklad, Integer).UpdateSharedTable(Doklad)
        TableBasedCollection(Of clsAvizo, Integer).UpdateSharedTable()

        Return TableBasedCollection(Of clsDoklad, Integer).GetItem(CInt(Doklad.Rows(0)("ID")))
    End Function

    Friend Shared Function VystavDokladNaZalohovuFakturu(Objednavka As clsObjednavka, Castka As Decimal, SazbaDPH As SazbyDPH) As clsDoklad
        ' Passes an empty KS to the full overload.
        Return VystavDokladNaZalohovuFakturu(Objednavka, Castka, SazbaDPH, "")
    End Function

    ''' <summary>
    ''' Inserts a type-6 document for an order with the given total, taking firm, client and due
    ''' date (ZaplatitDo) from the order. No VAT-rate row or advice note is linked.
    ''' </summary>
    Friend Shared Function VystavDokladNaZalohovuFakturu(Objednavka As clsObjednavka, Castka As Decimal, SazbaDPH As SazbyDPH, KS As String) As clsDoklad
        Dim SQL As New StringBuilder
        SQL.AppendLine("DECLARE @IDUzivatele SMALLINT=" + NotNull(Jadro.PrihlasenyUzivatel.ID))
        SQL.AppendLine("DECLARE @KS VARCHAR(10) = " + NotNull(KS))
        SQL.AppendLine("DECLARE @IDObjednavky INT = " + NotNull(Objednavka.ID))
        SQL.AppendLine("DECLARE @Castka MONEY = " + NotNull(Castka))
        SQL.AppendLine("DECLARE @IDDokladu int")
        SQL.AppendLine("")
        SQL.AppendLine("BEGIN TRAN")
        SQL.AppendLine("")
        SQL.AppendLine("INSERT INTO Doklady(IDkTypyDokladu,CisloDokladu,CelkemSDPH,CelkemBezDPH, IDFirmy, IDKlienti,")
        SQL.AppendLine("	IDUzivateleVystavil,DatumVystaveni,DatumSplatnosti,DUZP,IDObjednavky,Zmenil,Zmeneno)")
        ' CelkemBezDPH is computed from a base of 0, not from @Castka.
        SQL.AppendLine("SELECT 6,dbo.NoveCisloDokladu(6,GETDATE(),@KS,@IDUzivatele),@Castka,dbo.DejZakladDPH(0,dbo.DejSazbuDPH(" + NotNull([Chr](SazbaDPH)) + ",GETDATE())), IDFirmy, IDKlienti,")
        ' DUZP is today's date without time, while DatumVystaveni keeps the full GETDATE() value.
        SQL.AppendLine("		@IDUzivatele,GETDATE(),ZaplatitDo,CONVERT(DATE, GETDATE(), 120),@IDObjednavky,@IDUzivatele,GETDATE()")
        SQL.AppendLine("FROM Objednavky")
        SQL.AppendLine("WHERE ID = @IDObjednavky")
        SQL.AppendLine("SELECT @IDDOkladu=scope_identity()")
        SQL.AppendLine("SELECT *")
        SQL.AppendLine("FROM Doklady")
        SQL.AppendLine("WHERE ID=@IDDokladu")
        SQL.AppendLine("")
        SQL.AppendLine("COMMIT TRAN")

        Dim Doklad As DataTable = RemoteDB.SQL(SQL.ToString)
        TableBasedCollection(Of clsDoklad, Integer).UpdateSharedTable(Doklad)
        TableBasedCollection(Of clsAvizo, Integer).UpdateSharedTable()
        Return TableBasedCollection(Of clsDoklad, Integer).GetItem(CInt(Doklad.Rows(0)("ID")))
    End Function


    ''' <summary>
    ''' Creates a return document for one claim through the core script. Params is built here, so
    ''' IDUzivateleVlozil is whatever a new ParametryDokladu holds. The result rule is the same as
    ''' in the other core-based methods.
    ''' </summary>
    Public Shared Function VytvorVratku(Pohledavka As clsPohledavka) As Integer?
        Dim SQL As New StringBuilder
        Dim Params As New ParametryDokladu() With {.TypDokladu = TypyDokladu.Vratka, .GuidListTable = "@IDCKa"}
        SQL.AppendLine("DECLARE @IDCKa as dbo.GuidList")
        SQL.AppendLine("INSERT INTO @IDCka (ID)")
        SQL.AppendLine("VALUES(" + NotNull(Pohledavka.ID) + ")")

        SQL.AppendLine(VytvorDokladCore(Params))

        SQL.AppendLine("UPDATE Doklady")
        SQL.AppendLine("SET IDKlienti=" + NotNull(Pohledavka.Klient.ID) + ",Zmenil=" + NotNull(Params.IDUzivateleVlozil) + ", Zmeneno=GetDate()")
        SQL.AppendLine("WHERE ID=@IDDoklady")
        SQL.AppendLine("SELECT @IDDoklady")

        Dim tbl As DataTable = RemoteDB.SQL(SQL.ToString)

        If tbl.Rows.Count = 1 Then
            Dim vid As Object = tbl.Rows(0).Item(0)
            If IsDBNull(vid) OrElse CInt(vid) <= 0 Then Return Nothing
            Return CInt(vid)
        End If
        Return Nothing
    End Function

    Friend Shared Sub VlozDopisDoDokladu(Doklad As clsDoklad, Dopis As clsDopis)
        ' Both objects are required. The check throws before any SQL is built.
        If Doklad Is Nothing OrElse Dopis Is Nothing Then Throw New Exception("Nelze vložit dopis do dokladu (doklad nebo dopis neexistuje).")
        Dim SQL As New StringBuilder
        SQL.AppendLine("UPDATE Doklady")
        SQL.AppendLine("SET IDDopisy=" + NotNull(Dopis.ID) + ", Zmenil=" + NotNull(Logged) + ",Zmeneno=GETDATE()")
        SQL.AppendLine("WHERE ID=" + NotNull(Doklad.ID))
        RemoteDB.SQL(SQL.ToString)

        ' Reloads the document so the in-memory object shows the new IDDopisy.
        Doklad.ReloadMeNasilne()
    End Sub

    ''' <summary>
    ''' Looks up the document letter template (type 'D') named after the enum member for TypDokladu
    ''' and matching the printer flag. One match returns the cached template. No match creates,
    ''' saves and returns a default one. Otherwise an ArgumentException is thrown, and a Nothing
    ''' table also ends in that branch.
    ''' </summary>
    Friend Shared Function DejSablonuDokladu(TypDokladu As TypyDokladu, ZnakovaTiskarna As Boolean) As clsDopisSablona
        Dim SQL As New StringBuilder
        SQL.AppendLine("SELECT ID")
        SQL.AppendLine("FROM DopisySablony DS ")
        SQL.AppendLine("WHERE DS.IDkTypySablony='D' AND Nazev=" + NotNull([Enum].GetName(GetType(TypyDokladu), TypDokladu)) + " AND ZnakovaTiskarna=" + NotNull(ZnakovaTiskarna))
        Dim tbl As DataTable = RemoteDB.SQL(SQL.ToString)
        If tbl IsNot Nothing AndAlso tbl.Rows.Count = 1 Then Return colDopisySablony.GetItem(CShort(tbl.Rows(0)("ID")))
        If tbl IsNot Nothing AndAlso tbl.Rows.Count = 0 Then
            Dim dopisSablona As clsDopisSablona = colDopisySablony.GetNewItem
            dopisSablona.Nazev = [Enum].GetName(GetType(TypyDokladu), TypDokladu)
            dopisSablona.ZnakovaTiskarna = ZnakovaTiskarna
            dopisSablona.Sablona = colDopisySablony.DejDefaultniSablonu(TypDokladu, ZnakovaTiskarna)
            dopisSablona.IDkTypySablony = TypySablony.Doklad
            dopisSablona.SaveMe()
            Return dopisSablona
        Else
            Throw New ArgumentException("Nalezen více než jeden záznam šablony.")
        End If
    End Function

    ''' <summary>
    ''' Returns the document's item lines grouped by claim description, VAT rate and unit amount,
    ''' with Pocet counting the claims per group. Document types not listed get Nothing.
    ''' </summary>
    Friend Shared Function DejPolozkyDokladu(Doklad As clsDoklad) As DataTable
        Dim SQL As New StringBuilder
        SQL.AppendLine("DECLARE @Doklad as INT = " + NotNull(Doklad.ID))
        Select Case Doklad.IDkTypyDokladu
            ' Tax documents of claims, advance and card documents read the CastkaHotove/IDDokladyHotove
            ' pair. Invoices, refunds and credit notes read the CastkaFaktura/IDDokladyFaktura pair.
            Case TypyDokladu.DanovyDokladVPredpisu, TypyDokladu.ZalohovaFaktura, TypyDokladu.PotvrzeniKPlatbeKartou
                SQL.AppendLine("SELECT P.IDPopisyPohledavek, P.SazbaDPH, PS.Castka as JednSDPH, COUNT(*) as Pocet, dbo.DejZakladDPH(PS.Castka, P.SazbaDPH) as JednBezDPH")
                SQL.AppendLine("FROM")
                ' A hidden claim (IDPohledavkySkrytaV) adds its amount to its parent. Example: a
                ' parent of 100 with hidden children of 20 and 30 gives 150. MIN only picks the
                ' parent's single value inside the per-ID group.
                SQL.AppendLine("(SELECT P.ID ID,MIN(P.CastkaHotove)+ISNULL(SUM(SV.CastkaHotove),0) AS Castka")
                SQL.AppendLine("FROM Pohledavky P")
                SQL.AppendLine("LEFT JOIN Pohledavky SV ON SV.IDPohledavkySkrytaV=P.ID ")
                SQL.AppendLine("WHERE P.IDDokladyHotove =@Doklad")
                ' Hidden claims are never listed on their own, and parents with a zero amount are
                ' dropped.
                SQL.AppendLine("	AND P.CastkaHotove<>0 AND P.IDPohledavkySkrytaV IS NULL")
                SQL.AppendLine("GROUP BY P.ID) PS")
                SQL.AppendLine("INNER JOIN Pohledavky P ON P.ID=PS.ID ")
                ' Two parents with the same description, rate and combined amount of 150 collapse
                ' into one row with Pocet 2.
                SQL.AppendLine("GROUP BY P.IDPopisyPohledavek,P.SazbaDPH,PS.Castka")
            Case TypyDokladu.Faktura, TypyDokladu.Vratka, TypyDokladu.Dobropis
                SQL.AppendLine("SELECT P.IDPopisyPohledavek, P.SazbaDPH, PS.Castka as JednSDPH, COUNT(*) as Pocet, dbo.DejZakladDPH(PS.Castka, P.SazbaDPH) as JednBezDPH")
                SQL.AppendLine("FROM")
                SQL.AppendLine("(SELECT P.ID ID,MIN(P.CastkaFaktura)+ISNULL(SUM(SV.CastkaFaktura),0) AS Castka")
                SQL.AppendLine("FROM Pohledavky P")
                SQL.AppendLine("LEFT JOIN Pohledavky SV ON SV.IDPohledavkySkrytaV=P.ID ")
                SQL.AppendLine("WHERE P.IDDokladyFaktura =@Doklad")
                SQL.AppendLine("	AND P.CastkaFaktura<>0 AND P.IDPohledavkySkrytaV IS NULL")
                SQL.AppendLine("GROUP BY P.ID) PS")
                SQL.AppendLine("INNER JOIN Pohledavky P ON P.ID=PS.ID ")
                SQL.AppendLine("GROUP BY P.IDPopisyPohledavek,P.SazbaDPH,PS.Castka")
            Case Else
                Return Nothing
        End Select
        Return RemoteDB.SQL(SQL.ToString)
    End Function

    Friend Shared Function DejAvizaDokladu(Doklad As clsDoklad) As DataTable
        Dim SQL As New StringBuilder
        SQL.AppendLine("SELECT *")
        SQL.AppendLine("FROM Aviza")
        ' These are the notes attached as final notes, as VytvorFakturuKObjednavce sets
        ' IDDokladyKonecny.
        SQL.AppendLine("WHERE IDDokladyKonecny=" + NotNull(Doklad.ID))
        Return RemoteDB.SQL(SQL.ToString)
    End Function

    Friend Shared Function DejAviza(DatumDo As Date) As DataTable
        Dim SQL As New StringBuilder
        SQL.AppendLine("SELECT *")
        SQL.AppendLine("FROM Aviza")
        ' Notes dated up to and including DatumDo that have no payment document yet, which is the
        ' field VystavDokladNaPrijatouPlatbu fills.
        SQL.AppendLine("WHERE IDDokladyNaPlatbu IS NULL AND Datum<=" + NotNull(DatumDo))
        Return RemoteDB.SQL(SQL.ToString)
    End Function

    Friend Shared Function DejDokladSazby(Doklad As clsDoklad) As DataTable
        Dim SQL As New StringBuilder
        SQL.AppendLine("SELECT *")
        SQL.AppendLine("FROM DokladySazbyDph")
        ' Per-rate VAT rows of one document, the same table VystavDokladNaPrijatouPlatbu writes
        ' its single row into.
        SQL.AppendLine("WHERE IDDoklady=" + NotNull(Doklad.ID))
        Return RemoteDB.SQL(SQL.ToString)
    End Function

End Class
