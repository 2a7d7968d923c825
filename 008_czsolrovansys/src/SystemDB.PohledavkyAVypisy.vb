Imports System.Text
Imports cz.solrovan.common

''' <summary>
''' Dotazy, které volají třídy systému a které se jinde nedefinují: nabití kreditu, log úloh,
''' uzávěrky, změny pohledávek, výpisy a příkazy k úhradě. Hodnoty jdou do dotazů jako parametry.
''' </summary>
Partial Friend Class SystemDB
    Inherits DBBase

    ''' <summary>
    ''' Wraps one name, SQL type name and value into the parameter object that RemoteDB.SQL takes.
    ''' Every query in this class builds its values this way rather than splicing them into the SQL
    ''' text.
    ''' </summary>
    Private Shared Function Parametr(Nazev As String, Typ As String, Hodnota As Object) As clsSQLDatabase.DbTableType
        Return New clsSQLDatabase.DbTableType(Nazev, Typ, Hodnota)
    End Function

    ''' <summary>
    ''' Collects any number of parameters into a fresh QueryParams. Transaction is not set here, so
    ''' it is used only for the single-statement or read-only calls below. The multi-step batches
    ''' set Transaction explicitly.
    ''' </summary>
    Private Shared Function SParametry(ParamArray Parametry() As clsSQLDatabase.DbTableType) As clsSQLDatabase.QueryParams
        Dim qp As New clsSQLDatabase.QueryParams
        qp.Parametry.AddRange(Parametry)
        Return qp
    End Function

    ''' <summary>Podpis volání dbo.VlozPlatbyAPohledavky stejně jako v DBBase.ZavolejVlozPlatbyAPohledavky.</summary>
    Private Shared Function ZavolejVlozPlatby(Nazvy As NazvyTabulek) As String
        ' Every batch that fills the @D… table variables ends with this call, so the names set in
        ' NazvyTabulek must match the DECLAREd variables. Example: Platby = "@DP" pairs with
        ' DECLARE @DP.
        Return ZavolejVlozPlatbyAPohledavky(Nazvy)
    End Function

#Region "Nabití kreditu"

    ''' <summary>
    ''' Vloží nabití (platbu typu DOB) na konto klienta, uhradí z něj vybrané pohledávky a provede
    ''' zadané převody mezi podkonty, vše jedním voláním dbo.VlozPlatbyAPohledavky. Vrací ID platby.
    ''' </summary>
    Friend Shared Function VlozNabiti(ByVal Info As clsPlatba.NabitiInfo) As Guid
        ' The payment ID is generated on the client so it can be put into @DP and returned without
        ' reading anything back from the server.
        Dim IDPlatby As Guid = Guid.NewGuid
        ' Transaction is set because the batch inserts the payment, pays receivables and moves
        ' money between sub-accounts in one call. These are meant to succeed or fail together.
        Dim qp As New clsSQLDatabase.QueryParams With {.Transaction = True}
        qp.Parametry.Add(Parametr("IDPlatby", "UniqueIdentifier", IDPlatby))
        qp.Parametry.Add(Parametr("IDKlienti", "Int", Info.IDKlienti))
        ' A missing card or payment date becomes a SQL NULL instead of a default value. For
        ' Uhrazeno, the batch then falls back to GETDATE() through ISNULL.
        qp.Parametry.Add(Parametr("IDKarty", "Int", If(Info.IDKarty.HasValue, CObj(Info.IDKarty.Value), Nothing)))
        qp.Parametry.Add(Parametr("IDTypyKont", "SmallInt", Info.IDTypyKont))
        qp.Parametry.Add(Parametr("Castka", "Money", Info.Castka))
        qp.Parametry.Add(Parametr("Zpusob", "Char", Chr(Info.Zpusob)))
        qp.Parametry.Add(Parametr("KartaRucne", "Bit", Info.KartaRucne))
        qp.Parametry.Add(Parametr("Uhrazeno", "DateTime", If(Info.Uhrazeno.HasValue, CObj(Info.Uhrazeno.Value), Nothing)))
        ' The description is cut to at most 50 characters before it goes into the Popis column of
        ' the payment.
        qp.Parametry.Add(Parametr("Popis", "VarChar", Left(Roos.GRS(669), 50)))

        Dim Nazvy As New NazvyTabulek With {.Platby = "@DP"}
        Dim sb As New StringBuilder
        sb.AppendLine("DECLARE @DP as dbo.DoPlatby")
        sb.AppendLine("INSERT INTO @DP (ID, IDKlienti, IDKarty, IDTypyKont, TypSluzby, Zkratka, Popis, Castka, IDkZpusobyPlatby, KartaRucne, Vlozeno, Uhrazeno)")
        ' The payment is always typed 'DOB', in both TypSluzby and Zkratka. Vlozeno is the server
        ' time. Uhrazeno is the given date or, when absent, the server time.
        sb.AppendLine("VALUES (@IDPlatby, @IDKlienti, @IDKarty, @IDTypyKont, 'DOB', 'DOB', @Popis, @Castka, @Zpusob, @KartaRucne, GETDATE(), ISNULL(@Uhrazeno, GETDATE()))")

        ' Receivables are paid only when a non-empty list is given. A Nothing list and an empty
        ' list both skip the @DU table, and Uhrady stays unset in NazvyTabulek.
        If Info.UhradyPohledavek IsNot Nothing AndAlso Info.UhradyPohledavek.Count > 0 Then
            Nazvy.Uhrady = "@DU"
            sb.AppendLine("DECLARE @DU as dbo.DoUhrady")
            sb.AppendLine("INSERT INTO @DU (ID, IDTypyKont, Castka, Uhrazeno)")
            ' Each listed receivable is paid with its whole current Dluh from
            ' PohledavkyNeuhrazene, charged to the same account type as the top-up. Example: a
            ' debt of 350 produces a 350 payment row, whatever the top-up amount is.
            sb.AppendLine("SELECT PN.ID, @IDTypyKont, PN.Dluh, ISNULL(@Uhrazeno, GETDATE())")
            sb.AppendLine("FROM PohledavkyNeuhrazene PN")
            ' IDs that are not in PohledavkyNeuhrazene, or whose Dluh is 0, produce no row.
            ' Duplicates in the list match the same row only once. The IDs are bound as @P0, @P1,
            ' … through SeznamParametru.
            sb.AppendLine("WHERE PN.Dluh<>0 AND PN.ID IN (" & SeznamParametru(qp, "P", "UniqueIdentifier", Info.UhradyPohledavek.Cast(Of Object)) & ")")
        End If

        If Info.PodkontaPrevody IsNot Nothing AndAlso Info.PodkontaPrevody.Count > 0 Then
            Nazvy.PodKontaPrevody = "@DPP"
            sb.AppendLine("DECLARE @DPP as dbo.DoPodKontaPrevody")
            ' Each transfer gets its own numbered parameters, so names stay unique inside the one
            ' batch. Example: two transfers use @PrevodZ0, @PrevodDo0, @PrevodCastka0 and
            ' @PrevodZ1, @PrevodDo1, @PrevodCastka1.
            For i As Integer = 0 To Info.PodkontaPrevody.Count - 1
                qp.Parametry.Add(Parametr("PrevodZ" & i, "SmallInt", Info.PodkontaPrevody(i).IDTypyKontZdroj))
                qp.Parametry.Add(Parametr("PrevodDo" & i, "SmallInt", Info.PodkontaPrevody(i).IDTypyKontCil))
                qp.Parametry.Add(Parametr("PrevodCastka" & i, "Money", Info.PodkontaPrevody(i).Castka))
                ' Every transfer is for the same client as the top-up, because the same @IDKlienti
                ' is reused for each inserted row.
                sb.AppendLine("INSERT INTO @DPP (IDKlienti, IDTypyKontZdroj, IDTypyKontCil, Castka) VALUES (@IDKlienti, @PrevodZ" & i & ", @PrevodDo" & i & ", @PrevodCastka" & i & ")")
            Next
        End If

        sb.AppendLine(ZavolejVlozPlatby(Nazvy))
        ' The whole batch goes to the server as one SQL text with all collected parameters. The
        ' returned DataTable is not used here.
        RemoteDB.SQL(sb.ToString, qp)
        Return IDPlatby
    End Function

    ''' <summary>Vloží hodnoty jako parametry @Predpona0, @Predpona1, ... a vrátí jejich seznam pro IN ( ).</summary>
    Private Shared Function SeznamParametru(qp As clsSQLDatabase.QueryParams, Predpona As String, Typ As String, Hodnoty As IEnumerable(Of Object)) As String
        ' The parameter names are also the counter. The name of each new value uses the current
        ' list size, so numbering starts at 0 and has no gaps.
        Dim Nazvy As New List(Of String)
        For Each Hodnota In Hodnoty
            Dim Nazev As String = "@" & Predpona & Nazvy.Count
            ' The values are added to the caller's QueryParams, so the caller must send the
            ' returned SQL fragment together with that same qp.
            qp.Parametry.Add(Parametr(Nazev, Typ, Hodnota))
            Nazvy.Add(Nazev)
        Next
        ' An empty input returns "NULL", which keeps "IN ( )" valid SQL. "IN (NULL)" matches no
        ' row, so an empty list selects nothing instead of failing.
        If Nazvy.Count = 0 Then Return "NULL"
        ' Example: three values with prefix "U" return "@U0,@U1,@U2", and three matching
        ' parameters are added to qp.
        Return String.Join(",", Nazvy)
    End Function

    ''' <summary>
    ''' Předá klientovi částku k inkasu (kladná částka, požadavek na úhradu z jeho účtu) nebo
    ''' k vrácení přeplatku (záporná částka).
    ''' </summary>
    Friend Shared Sub dejKInkasu(ByVal Klient As clsKlient, ByVal Castka As Decimal)
        ' The cancel and the insert run in one batch, so after the call the client has only the
        ' newly inserted open request on account type 0 that is not yet in an order.
        Dim sb As New StringBuilder
        ' Otevřené požadavky klienta na konto 0 bez příkazu se zruší jako v SystemDB.VlozPozadavkyNaUhrady.
        sb.AppendLine("UPDATE PozadavkyNaUhrady SET Zmeneno=GETDATE(), Zmenil=@Zmenil, Zruseno=GETDATE(), IDUzivateleZrusil=@Zmenil")
        sb.AppendLine("WHERE IDKlienti=@IDKlienti AND IDTypyKont=0 AND Zpracovano IS NULL AND IDUcetVypisyPrikaz IS NULL AND Zruseno IS NULL")
        sb.AppendLine("INSERT INTO PozadavkyNaUhrady (IDKlienti, IDTypyKont, IDPohledavky, Inkasovat, TerminSplatnosti, Castka, Zmenil, Zmeneno)")
        ' The request is not tied to a receivable, because IDPohledavky is NULL. UlozPrikaz with
        ' PouzePripravene=1 skips such requests. A zero amount is inserted as is, but UlozPrikaz
        ' takes only amounts above or below zero.
        sb.AppendLine("VALUES (@IDKlienti, 0, NULL, 1, GETDATE(), @Castka, @Zmenil, GETDATE())")
        RemoteDB.SQL(sb.ToString, SParametry(Parametr("IDKlienti", "Int", Klient.ID),
                                             Parametr("Castka", "Money", Castka), Parametr("Zmenil", "SmallInt", Logged)))
        ' The whole cached request table is reloaded so that the cancelled and the new request are
        ' both visible locally.
        colPozadavkyNaUhrady.UpdateSharedTable()
    End Sub

#End Region

#Region "Log úloh"

    ''' <summary>
    ''' Připíše řádek do logu běhu úlohy (stejný tvar jako DBBase.PridejTextDoLogu) a obnoví
    ''' PosledniInfo, podle kterého jiné terminály poznají, že běh ještě žije.
    ''' </summary>
    Friend Shared Sub ZapisZaznamDoLoguUlohy(ByVal UlohaProvedena As clsUlohaProvedena, ByVal Zaznam As String)
        ' The log row is found through UlohyProvedene.IDUlohyLogy, so the run must already be
        ' linked to a log row. If it is not, the first UPDATE changes nothing.
        Dim sb As New StringBuilder
        sb.AppendLine("UPDATE UlohyLogy")
        ' Each entry starts on a new line (CHAR(13)) with the server time in style 108, hh:mm:ss.
        ' Example: "14:05:09 Hotovo" is appended after the existing text. A NULL Zprava counts as
        ' an empty string.
        sb.AppendLine("SET Zprava=ISNULL(Zprava,'') + CHAR(13) + CONVERT(VARCHAR,getdate(),108) + ' ' + @Zaznam, Zmeneno=GetDate(), Zmenil=@Zmenil")
        sb.AppendLine("WHERE ID=(SELECT IDUlohyLogy FROM UlohyProvedene WHERE ID=@ID)")
        ' OUTPUT returns the new PosledniInfo, so the local object gets exactly the server's value
        ' and not a local clock time.
        sb.AppendLine("UPDATE UlohyProvedene SET PosledniInfo=GetDate() OUTPUT inserted.ID, inserted.PosledniInfo WHERE ID=@ID")
        ' A Nothing entry is sent as an empty string, so only the timestamp is appended.
        Dim DT As DataTable = RemoteDB.SQL(sb.ToString, SParametry(Parametr("Zaznam", "NVarChar", If(Zaznam, "")), Parametr("Zmenil", "SmallInt", Logged), Parametr("ID", "Int", UlohaProvedena.ID)))
        ' If the run's row does not exist, OUTPUT returns no row and the local PosledniInfo stays
        ' unchanged.
        If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then UlohaProvedena.PosledniInfo = CDate(DT.Rows(0)("PosledniInfo"))
    End Sub

    ''' <summary>Poslední běh úlohy na tomto terminálu, který nezapsal konec; Nothing když žádný není.</summary>
    Friend Shared Function NedobehlaUloha() As clsUlohaProvedena
        ' Only runs started on this terminal count. When several are unfinished, the one with the
        ' latest Zacatek is chosen.
        Dim DT As DataTable = RemoteDB.SQL("SELECT TOP 1 ID FROM UlohyProvedene WHERE Konec IS NULL AND IDTerminaly=@IDTerminaly ORDER BY Zacatek DESC",
                                           SParametry(Parametr("IDTerminaly", "SmallInt", Jadro.Terminal.ID)))
        If DT Is Nothing OrElse DT.Rows.Count = 0 Then Return Nothing
        ' Only the ID is read here. The full object comes from the shared collection.
        Return TableBasedCollection(Of clsUlohaProvedena, Integer).GetItem(CInt(DT.Rows(0)("ID")))
    End Function

    ''' <summary>Rozdíl času serveru proti času tohoto počítače (server minus místní).</summary>
    Friend Shared Function GetTimeOffset() As TimeSpan
        ' The local time is read before and after the round trip so the server reading can be
        ' matched to the midpoint of the call.
        Dim Odeslano As Date = Now
        Dim DT As DataTable = RemoteDB.SQL("SELECT GETDATE() AS Ted")
        ' If the server returns nothing, the offset is taken as zero, which means the clocks are
        ' treated as equal.
        If DT Is Nothing OrElse DT.Rows.Count = 0 Then Return TimeSpan.Zero
        Dim Prijato As Date = Now
        ' Example: sent at 10:00:00.000, received at 10:00:00.200, server time 10:00:05.150. The
        ' midpoint is 10:00:00.100, so the result is +5.050 s. A positive value means the server
        ' clock is ahead.
        Return CDate(DT.Rows(0)("Ted")) - Odeslano.AddTicks((Prijato - Odeslano).Ticks \ 2)
    End Function

#End Region

#Region "Uzávěrky"

    ''' <summary>
    ''' Uzavře období k datu. Nová uzávěrka musí být pozdější než všechny platné; jinak se nic
    ''' nevloží a vrací se Nothing.
    ''' </summary>
    Friend Shared Function VytvorUzaverku(ByVal Datum As Date) As Integer?
        ' The check and the insert are a single INSERT…SELECT…WHERE, so no row is written when the
        ' condition fails.
        Dim sb As New StringBuilder
        sb.AppendLine("INSERT INTO Uzaverky (Datum, IDUzivateleUzavrel, Uzavreno, Zmenil, Zmeneno)")
        sb.AppendLine("OUTPUT inserted.ID")
        sb.AppendLine("SELECT @Datum, @Zmenil, GETDATE(), @Zmenil, GETDATE()")
        ' Example: with valid closings on 31 Jan and 28 Feb, a closing for 28 Feb or earlier finds
        ' a row with Datum>=@Datum and is refused. A closing for 31 Mar is inserted. Cancelled
        ' closings are ignored.
        sb.AppendLine("WHERE NOT EXISTS (SELECT * FROM Uzaverky WHERE Zruseno IS NULL AND Datum>=@Datum)")
        Dim DT As DataTable = RemoteDB.SQL(sb.ToString, SParametry(Parametr("Datum", "DateTime", Datum), Parametr("Zmenil", "SmallInt", Logged)))
        ' When the insert is refused, OUTPUT returns no row, and the method returns Nothing
        ' without touching the cache.
        If DT Is Nothing OrElse DT.Rows.Count = 0 Then Return Nothing
        ' Only the newly inserted row is loaded into the shared closings table, filtered by its
        ' ID.
        colUzaverky.UpdateSharedTable("ID=@ID", Parametr("ID", "Int", CInt(DT.Rows(0)("ID"))))
        Return CInt(DT.Rows(0)("ID"))
    End Function

    ''' <summary>Zruší uzávěrku, jen je-li platná a je poslední platnou; vrací, zda se zrušila.</summary>
    Friend Shared Function ZrusUzaverku(ByVal ID As Integer) As Boolean
        ' The "last valid" rule is checked in the same UPDATE statement, so only the newest
        ' non-cancelled closing can be cancelled.
        Dim sb As New StringBuilder
        sb.AppendLine("UPDATE U SET Zruseno=GETDATE(), IDUzivateleZrusil=@Zmenil, Zmenil=@Zmenil, Zmeneno=GETDATE()")
        sb.AppendLine("OUTPUT inserted.ID")
        sb.AppendLine("FROM Uzaverky U")
        sb.AppendLine("WHERE U.ID=@ID AND U.Zruseno IS NULL")
        ' Example: with valid closings on 31 Jan and 28 Feb, cancelling 31 Jan finds the later 28
        ' Feb row and changes nothing. After 28 Feb is cancelled, 31 Jan can be cancelled too.
        sb.AppendLine("AND NOT EXISTS (SELECT * FROM Uzaverky N WHERE N.Zruseno IS NULL AND N.Datum>U.Datum)")
        Dim DT As DataTable = RemoteDB.SQL(sb.ToString, SParametry(Parametr("ID", "Int", ID), Parametr("Zmenil", "SmallInt", Logged)))
        ' OUTPUT returns a row only when the UPDATE hit, so an empty or missing result means
        ' false.
        Return DT IsNot Nothing AndAlso DT.Rows.Count > 0
    End Function

#End Region

#Region "Pohledávky"

    ''' <summary>
    ''' A change to one receivable also changes account balances and clients' total debts, so both
    ''' of those shared tables are reloaded in full after the single receivable row.
    ''' </summary>
    Private Shared Sub ObnovPohledavku(ByVal IDPohledavky As Guid)
        TableBasedCollection(Of clsPohledavka, Guid).UpdateSharedTable("ID=@ID", Parametr("ID", "UniqueIdentifier", IDPohledavky))
        colKonta.UpdateSharedTable()
        colCelkoveDluhyKlientu.UpdateSharedTable()
    End Sub

    ''' <summary>Změní splatnost, DUZP, zdroj, provoz a terminál pohledávky, která ještě nemá doklad.</summary>
    Friend Shared Sub ZmenPohledavku(ByVal Pohledavka As clsPohledavka, ByVal Splatnost As Date, ByVal DUZP As Date, ByVal Zdroj As clsZdroj, ByVal Provoz As clsProvoz, ByVal Terminal As clsTerminal)
        Dim sb As New StringBuilder
        sb.AppendLine("UPDATE Pohledavky SET Splatnost=@Splatnost, DUZP=@DUZP, IDZdroje=@IDZdroje, IDProvozy=@IDProvozy, IDTerminaly=@IDTerminaly, Zmenil=@Zmenil, Zmeneno=GETDATE()")
        ' Only receivables with no cash document and no invoice document are changed. Otherwise
        ' nothing is written, and the caller is not told.
        sb.AppendLine("WHERE ID=@ID AND IDDokladyHotove IS NULL AND IDDokladyFaktura IS NULL")
        ' @@ROWCOUNT makes sure the copy of the due date in PohledavkyNeuhrazene changes only when
        ' the main row really changed. This keeps the two tables' Splatnost values the same.
        sb.AppendLine("IF @@ROWCOUNT>0 UPDATE PohledavkyNeuhrazene SET Splatnost=@Splatnost, Zmeneno=GETDATE() WHERE ID=@ID")
        ' A Nothing source, operation or terminal is written as NULL to its column.
        RemoteDB.SQL(sb.ToString, SParametry(Parametr("ID", "UniqueIdentifier", Pohledavka.ID), Parametr("Splatnost", "DateTime", Splatnost), Parametr("DUZP", "DateTime", DUZP),
                                             Parametr("IDZdroje", "SmallInt", If(Zdroj Is Nothing, Nothing, CObj(Zdroj.ID))), Parametr("IDProvozy", "SmallInt", If(Provoz Is Nothing, Nothing, CObj(Provoz.ID))),
                                             Parametr("IDTerminaly", "SmallInt", If(Terminal Is Nothing, Nothing, CObj(Terminal.ID))), Parametr("Zmenil", "SmallInt", Logged)))
        ObnovPohledavku(Pohledavka.ID)
        ' ObnovPohledavku does not reload the unpaid-receivable row, so that row is reloaded
        ' separately to show the new due date.
        TableBasedCollection(Of clsPohledavkaNeuhrazena, Guid).UpdateSharedTable("ID=@ID", Parametr("ID", "UniqueIdentifier", Pohledavka.ID))
    End Sub

    ''' <summary>Stornuje pohledávku dobropisem s vrácením úhrad (DBBase.ZavolejStornoPohledavek).</summary>
    Friend Shared Sub StornujPohledavku(ByVal Pohledavka As clsPohledavka)
        ' Transaction is set because the reversal batch from DBBase changes several tables. The
        ' WHERE fragment selects only the one receivable.
        RemoteDB.SQL(ZavolejStornoPohledavek("P.ID=@IDStornovane"), New clsSQLDatabase.QueryParams With {.Transaction = True, .Parametry = New List(Of clsSQLDatabase.DbTableType) From {Parametr("IDStornovane", "UniqueIdentifier", Pohledavka.ID)}})
        ObnovPohledavku(Pohledavka.ID)
        ' Receivables whose IDPohledavkyDobr points at the reversed one are loaded, so the credit
        ' note made by the reversal shows up in the cache.
        TableBasedCollection(Of clsPohledavka, Guid).UpdateSharedTable("IDPohledavkyDobr=@ID", Parametr("ID", "UniqueIdentifier", Pohledavka.ID))
    End Sub

    ''' <summary>Přesune fakturovanou částku pohledávky do částky hotově (pohledávka se pak hradí z konta).</summary>
    Friend Shared Sub PrevestPohledavkuNaHotove(ByVal Pohledavka As clsPohledavka)
        Dim sb As New StringBuilder
        sb.AppendLine("UPDATE Pohledavky SET CastkaHotove=CastkaHotove+CastkaFaktura, CastkaFaktura=0, Zmenil=@Zmenil, Zmeneno=GETDATE()")
        ' The conversion runs only for a receivable that still has an invoiced part and has no
        ' document yet. A second call finds CastkaFaktura=0 and does nothing.
        sb.AppendLine("WHERE ID=@ID AND CastkaFaktura>0 AND IDDokladyHotove IS NULL AND IDDokladyFaktura IS NULL")
        sb.AppendLine("IF @@ROWCOUNT>0")
        sb.AppendLine("BEGIN")
        ' The unpaid row is deleted and rebuilt rather than updated, so it exists afterwards even
        ' if it was missing before.
        sb.AppendLine("   DELETE FROM PohledavkyNeuhrazene WHERE ID=@ID")
        sb.AppendLine("   INSERT INTO PohledavkyNeuhrazene (ID, IDKlienti, Dluh, Uhrazeno, Splatnost, Zmenil, Zmeneno)")
        ' Example: cash 100, invoiced 50, payments 30. After the move, cash is 150 and invoiced is
        ' 0. The rebuilt row has Dluh 120 and Uhrazeno 30.
        sb.AppendLine("   SELECT P.ID, P.IDKlienti, P.CastkaHotove-ISNULL(U.Uhrazeno,0), ISNULL(U.Uhrazeno,0), P.Splatnost, @Zmenil, GetDate()")
        sb.AppendLine("   FROM Pohledavky P")
        ' The aggregate subquery always returns exactly one row, even with no payments, where SUM
        ' gives NULL and ISNULL turns it into 0. So the CROSS JOIN never drops the receivable.
        sb.AppendLine("   CROSS JOIN (SELECT SUM(Castka) as Uhrazeno FROM Uhrady WHERE IDPohledavky=@ID) U")
        sb.AppendLine("   WHERE P.ID=@ID")
        sb.AppendLine("END")
        RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams With {.Transaction = True, .Parametry = New List(Of clsSQLDatabase.DbTableType) From {Parametr("ID", "UniqueIdentifier", Pohledavka.ID), Parametr("Zmenil", "SmallInt", Logged)}})
        ObnovPohledavku(Pohledavka.ID)
        TableBasedCollection(Of clsPohledavkaNeuhrazena, Guid).UpdateSharedTable("ID=@ID", Parametr("ID", "UniqueIdentifier", Pohledavka.ID))
    End Sub

    ''' <summary>
    ''' Změní částky pohledávky: původní se stornuje a vloží se nová se stejnými údaji a novými
    ''' částkami. Vrací novou pohledávku.
    ''' </summary>
    Friend Shared Function ZmenCastkuPohledavky(ByVal Pohledavka As clsPohledavka, ByVal CastkaHotove As Decimal, ByVal CastkaFaktura As Decimal) As clsPohledavka
        ' The new receivable's ID is generated on the client so it can be fetched from the cache
        ' after the batch.
        Dim IDNove As Guid = Guid.NewGuid
        Dim sb As New StringBuilder
        ' The reversal comes first in the same transaction. The copy below then reads the original
        ' row in the same batch after the reversal has run.
        sb.AppendLine(ZavolejStornoPohledavek("P.ID=@IDStornovane", "ZC"))
        sb.AppendLine("DECLARE @DPN DoPohledavky")
        sb.AppendLine("INSERT INTO @DPN (ID, IDKlienti, IDKarty, IDObjednavky, TypSluzby, Zkratka, Popis, IDZdroje, CastkaHotove, CastkaFaktura, DUZP, SazbaDPH, IDProvozy, Splatnost, IDPohledavkyDobr, KartaRucne, Vlozeno, Uhrazeno, IDTypyKontUhrazeno)")
        ' Client, card, order, source, DUZP, VAT rate, operation, due date and card flag are
        ' copied, and only the two amounts are new. The new row is not linked as a credit note and
        ' is not marked paid.
        sb.AppendLine("SELECT @IDNove, P.IDKlienti, P.IDKarty, P.IDObjednavky, PP.TypSluzby, PP.Zkratka, PP.Popis, P.IDZdroje, @CastkaHotove, @CastkaFaktura, P.DUZP, P.SazbaDPH, P.IDProvozy, P.Splatnost, NULL, P.KartaRucne, GETDATE(), NULL, NULL")
        sb.AppendLine("FROM Pohledavky P")
        ' The type, abbreviation and description come from PopisyPohledavek. A receivable with no
        ' matching description row would add nothing to @DPN.
        sb.AppendLine("INNER JOIN PopisyPohledavek PP ON PP.ID=P.IDPopisyPohledavek")
        sb.AppendLine("WHERE P.ID=@IDStornovane")
        sb.AppendLine(ZavolejVlozPlatby(New NazvyTabulek With {.Pohledavky = "@DPN"}))
        RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams With {.Transaction = True, .Parametry = New List(Of clsSQLDatabase.DbTableType) From {
                     Parametr("IDStornovane", "UniqueIdentifier", Pohledavka.ID), Parametr("IDNove", "UniqueIdentifier", IDNove),
                     Parametr("CastkaHotove", "Money", CastkaHotove), Parametr("CastkaFaktura", "Money", CastkaFaktura)}})
        ' The reversed original is refreshed first. The new receivable is then loaded through
        ' GetItem by the ID generated above.
        ObnovPohledavku(Pohledavka.ID)
        Return TableBasedCollection(Of clsPohledavka, Guid).GetItem(IDNove)
    End Function

    ''' <summary>Vyúčtuje ruční pohledávku klientovi (jedna pohledávka, případně hned uhrazená z konta).</summary>
    Friend Shared Function VlozRucniPohledavku(ByVal RucniPohledavka As clsRucniPohledavka, ByVal Parametry As clsRucniPohledavka.ParametryVyuctovani) As Guid
        ' The ID is generated on the client and returned to the caller.
        Dim IDPohledavky As Guid = Guid.NewGuid
        Dim Nazvy As New NazvyTabulek With {.Pohledavky = "@DP"}
        Dim sb As New StringBuilder
        sb.AppendLine("DECLARE @DP DoPohledavky")
        sb.AppendLine("INSERT INTO @DP (ID, IDKlienti, IDKarty, IDObjednavky, TypSluzby, Zkratka, Popis, IDZdroje, CastkaHotove, CastkaFaktura, DUZP, SazbaDPH, IDProvozy, Splatnost, IDPohledavkyDobr, KartaRucne, Vlozeno, Uhrazeno, IDTypyKontUhrazeno)")
        ' Manual receivables are always typed 'MAN' and are wholly cash, with CastkaFaktura 0.
        ' DUZP is the server's current time. The VAT rate is looked up by dbo.DejSazbuDPH for that
        ' date.
        sb.AppendLine("SELECT @ID, @IDKlienti, NULL, NULL, 'MAN', RP.Zkratka, RP.Popis, RP.IDZdroje, @Castka, 0, GETDATE(), dbo.DejSazbuDPH(RP.IDkSazbyDPH, GETDATE()), @IDProvozy, @Splatnost, NULL, 0, GETDATE(), NULL, NULL")
        sb.AppendLine("FROM RucniPohledavky RP")
        ' If no manual receivable has this ID, @DP stays empty, but the generated GUID is still
        ' returned.
        sb.AppendLine("WHERE RP.ID=@IDRucniPohledavky")
        ' A receivable marked as paid is paid in the same transaction from account type 0 for its
        ' full amount.
        If Parametry.Uhrazena Then
            Nazvy.Uhrady = "@DU"
            sb.AppendLine("DECLARE @DU DoUhrady")
            sb.AppendLine("INSERT INTO @DU (ID, IDTypyKont, Castka, Uhrazeno) VALUES (@ID, 0, @Castka, GETDATE())")
        End If
        sb.AppendLine(ZavolejVlozPlatby(Nazvy))
        RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams With {.Transaction = True, .Parametry = New List(Of clsSQLDatabase.DbTableType) From {
                     Parametr("ID", "UniqueIdentifier", IDPohledavky), Parametr("IDKlienti", "Int", Parametry.IDKlienti), Parametr("Castka", "Money", Parametry.Castka),
                     Parametr("Splatnost", "DateTime", Parametry.Splatnost), Parametr("IDRucniPohledavky", "Int", RucniPohledavka.ID),
                     Parametr("IDProvozy", "SmallInt", If(Jadro.Terminal Is Nothing, Nothing, CObj(Jadro.Terminal.Provoz.ID)))}})
        Return IDPohledavky
    End Function

    ''' <summary>Nezaplacené pohledávky z vyúčtování daných ubytování (katalog Ubytování).</summary>
    Friend Shared Function DejIDPohledavekSDluhemKUbytovanim(ByVal UbytovaniIDs As IEnumerable(Of Integer)) As IEnumerable(Of Guid)
        ' Passing Nothing for services leaves out the services half of the query.
        Return DejIDPohledavekSDluhemKUbytovanimASluzbam(UbytovaniIDs, Nothing)
    End Function

    ''' <summary>Nezaplacené pohledávky z vyúčtování daných ubytování a služeb.</summary>
    Friend Shared Function DejIDPohledavekSDluhemKUbytovanimASluzbam(ByVal UbytovaniIDs As IEnumerable(Of Integer), ByVal SluzbyIDs As IEnumerable(Of Integer)) As IEnumerable(Of Guid)
        Dim qp As New clsSQLDatabase.QueryParams
        ' The hotel catalog name is placed in brackets, with any "]" doubled, so it stays a single
        ' identifier in the three-part table name.
        Dim Hotel As String = "[" & clsPripojeni.HotelCatalog.Replace("]", "]]") & "]"
        Dim sb As New StringBuilder
        sb.AppendLine("SELECT PN.ID FROM " & Hotel & ".dbo.VyuctovaniUbytovani VU")
        sb.AppendLine("INNER JOIN PohledavkyNeuhrazene PN ON PN.ID=VU.IDPohledavky")
        ' Only active billings with a positive remaining debt are taken. A Nothing list becomes an
        ' empty array, which gives "IN (NULL)", so that half returns no rows.
        sb.AppendLine("WHERE VU.Zruseno IS NULL AND PN.Dluh>0 AND VU.IDUbytovani IN (" & SeznamParametru(qp, "U", "Int", If(UbytovaniIDs, New Integer() {}).Cast(Of Object)) & ")")
        ' The services half is added only for a non-empty list. Its parameters use prefix "S", so
        ' they cannot clash with the "U" parameters in the same qp.
        If SluzbyIDs IsNot Nothing AndAlso SluzbyIDs.Any Then
            ' UNION removes duplicates, so a receivable that appears in both billings is returned
            ' once.
            sb.AppendLine("UNION")
            sb.AppendLine("SELECT PN.ID FROM " & Hotel & ".dbo.VyuctovaniSluzeb VS")
            sb.AppendLine("INNER JOIN PohledavkyNeuhrazene PN ON PN.ID=VS.IDPohledavky")
            sb.AppendLine("WHERE VS.Zruseno IS NULL AND PN.Dluh>0 AND VS.IDSluzby IN (" & SeznamParametru(qp, "S", "Int", SluzbyIDs.Cast(Of Object)) & ")")
        End If
        Dim DT As DataTable = RemoteDB.SQL(sb.ToString, qp)
        ' A failed call gives an empty list, never Nothing.
        If DT Is Nothing Then Return New List(Of Guid)
        Return DT.Rows.Cast(Of DataRow).Select(Function(r) CType(r("ID"), Guid)).ToList
    End Function

#End Region

#Region "Výpisy a příkazy"

    ''' <summary>
    ''' Uloží nový výpis z účtu provozovatele (k příkazu Prikaz, je-li zadán) a vrátí ho. Parametry
    ''' volajícího (např. @FileHash) se zapíší do sloupců výpisu svého jména.
    ''' </summary>
    Friend Shared Function UlozVypis(ByVal UcetProvozovatele As clsUcetProvozovatele, ByVal TypVypisu As TypyVypisu, ByVal CisloVypisu As String, ByVal Soubor As String, ByVal StZustatek As Decimal, ByVal DatumStZustatku As Date, ByVal NovyZustatek As Decimal, ByVal DatumVypisu As Date, ByVal Prikaz As clsUcetVypis, ByVal Parametry As List(Of clsSQLDatabase.DbTableType)) As clsUcetVypis
        Dim qp As New clsSQLDatabase.QueryParams With {.Transaction = True}
        ' The caller's parameters are added before the fixed ones. Their names must start with "@"
        ' and must match columns of UcetVypisy.
        If Parametry IsNot Nothing Then qp.Parametry.AddRange(Parametry)
        qp.Parametry.Add(Parametr("IDUctyProvozovatele", "SmallInt", UcetProvozovatele.ID))
        qp.Parametry.Add(Parametr("IDkTypyVypisu", "Char", Chr(TypVypisu)))
        qp.Parametry.Add(Parametr("CisloVypisu", "VarChar", If(CisloVypisu, "")))
        qp.Parametry.Add(Parametr("Soubor", "NVarChar", Soubor))
        qp.Parametry.Add(Parametr("StZustatek", "Money", StZustatek))
        qp.Parametry.Add(Parametr("DatumStZustatku", "DateTime", DatumStZustatku))
        qp.Parametry.Add(Parametr("NovyZustatek", "Money", NovyZustatek))
        qp.Parametry.Add(Parametr("DatumVypisu", "DateTime", DatumVypisu))
        ' The order ID goes to IDUcetVypisyInkaso, which links the statement to its payment order.
        ' SmazPrikaz relies on this link to refuse deleting an order that already has a statement.
        qp.Parametry.Add(Parametr("IDPrikazu", "Int", If(Prikaz Is Nothing, Nothing, CObj(Prikaz.ID))))
        qp.Parametry.Add(Parametr("Zmenil", "SmallInt", Logged))
        Dim Volajici As IEnumerable(Of clsSQLDatabase.DbTableType) = If(Parametry, New List(Of clsSQLDatabase.DbTableType))
        Dim sb As New StringBuilder
        ' Each caller parameter adds a column named after it without its first character. Example:
        ' "@FileHash" adds the column FileHash and the value @FileHash, in the same position in
        ' both lists.
        sb.AppendLine("INSERT INTO UcetVypisy (IDUctyProvozovatele, IDkTypyVypisu, CisloVypisu, Soubor, StZustatek, DatumStZustatku, NovyZustatek, DatumVypisu, IDUcetVypisyInkaso, Zmenil, Zmeneno" & String.Concat(Volajici.Select(Function(p) ", " & p.Nazev.Substring(1))) & ")")
        sb.AppendLine("OUTPUT inserted.*")
        sb.AppendLine("VALUES (@IDUctyProvozovatele, @IDkTypyVypisu, @CisloVypisu, @Soubor, @StZustatek, @DatumStZustatku, @NovyZustatek, @DatumVypisu, @IDPrikazu, @Zmenil, GETDATE()" & String.Concat(Volajici.Select(Function(p) ", " & p.Nazev)) & ")")
        Dim DT As DataTable = RemoteDB.SQL(sb.ToString, qp)
        If DT Is Nothing OrElse DT.Rows.Count = 0 Then Return Nothing
        ' The inserted row from OUTPUT inserted.* is pushed straight into the shared cache, so
        ' GetItem finds it without another query.
        colUcetVypisy.UpdateSharedTable(DT)
        Return colUcetVypisy.GetItem(CInt(DT.Rows(0)("ID")))
    End Function

    ''' <summary>
    ''' Vytvoří příkaz k úhradě z požadavků k inkasu splatných do DoData (kladné = CR, záporné vratky = DT)
    ''' a požadavky k němu přiřadí; každý je položkou příkazu (pohyb v UcetPohyby se svou částkou, kladná jako CR,
    ''' záporná jako DT, na účet klienta). Vrací příkaz, nebo Nothing, když nebylo co zařadit.
    ''' </summary>
    Friend Shared Function UlozPrikaz(ByVal UcetProvozovatele As clsUcetProvozovatele, ByVal DoData As Date, ByVal TerminSplatnosti As Date, ByVal CR As Boolean, ByVal DT As Boolean, ByVal PouzePripravenePolozky As Boolean) As clsUcetVypis
        Dim sb As New StringBuilder
        ' The whole creation happens only if at least one request qualifies. Otherwise the batch
        ' returns no result set, and the method returns Nothing.
        sb.AppendLine("DECLARE @ID INT")
        sb.AppendLine("IF EXISTS (SELECT * FROM PozadavkyNaUhrady WHERE Zruseno IS NULL AND Zpracovano IS NULL AND IDUcetVypisyPrikaz IS NULL AND TerminSplatnosti<=@DoData")
        sb.AppendLine("           AND Inkasovat=1 AND ((Castka>0 AND @CR=1) OR (Castka<0 AND @DT=1)) AND (@PouzePripravene=0 OR IDPohledavky IS NOT NULL))")
        sb.AppendLine("BEGIN")
        ' The order number is the largest numeric number among existing orders plus 1. Example:
        ' numbers "7", "12" and "X" give 13, and no numeric numbers give 1. DejCisloDalsihoPrikazu
        ' uses the same formula.
        sb.AppendLine("   DECLARE @Cislo VARCHAR(20) = (SELECT ISNULL(MAX(CAST(CisloVypisu AS INT)),0)+1 FROM UcetVypisy WHERE IDkTypyVypisu='P' AND ISNUMERIC(CisloVypisu)=1)")
        sb.AppendLine("   INSERT INTO UcetVypisy (IDUctyProvozovatele, IDkTypyVypisu, CisloVypisu, StZustatek, DatumStZustatku, NovyZustatek, DatumVypisu, Zmenil, Zmeneno)")
        sb.AppendLine("   VALUES (@IDUctyProvozovatele, 'P', @Cislo, 0, GETDATE(), 0, @TerminSplatnosti, @Zmenil, GETDATE())")
        ' SCOPE_IDENTITY takes the ID of the order just inserted by this batch.
        sb.AppendLine("   SET @ID=SCOPE_IDENTITY()")
        sb.AppendLine("   UPDATE PozadavkyNaUhrady SET IDUcetVypisyPrikaz=@ID, Zmenil=@Zmenil, Zmeneno=GETDATE()")
        ' This filter must stay the same as the one in the IF EXISTS above. If they differ, the
        ' order could be created empty or requests could be missed.
        sb.AppendLine("   WHERE Zruseno IS NULL AND Zpracovano IS NULL AND IDUcetVypisyPrikaz IS NULL AND TerminSplatnosti<=@DoData")
        sb.AppendLine("         AND Inkasovat=1 AND ((Castka>0 AND @CR=1) OR (Castka<0 AND @DT=1)) AND (@PouzePripravene=0 OR IDPohledavky IS NOT NULL)")
        sb.AppendLine("   INSERT INTO UcetPohyby (IDUcetVypisy, IDKlienti, CisloUctu, Banka, Castka, Datum, VarSymbol, Poznamka, IDkTypyPohybu, IDkTypyParovani, Zmenil, Zmeneno)")
        ' Characters 5–8 of the client's IBAN go to Banka and characters 9–24 to CisloUctu. A
        ' client without a linked account gets NULLs because of the LEFT JOIN.
        sb.AppendLine("   SELECT @ID, PNU.IDKlienti, SUBSTRING(U.IBAN,9,16), SUBSTRING(U.IBAN,5,4), PNU.Castka, @TerminSplatnosti,")
        ' Positive amounts become movement type 'C' and negative amounts type 'D'. The pairing
        ' type is always 'X'.
        sb.AppendLine("          K.VarSymbol, PNU.Popis, CASE WHEN PNU.Castka>0 THEN 'C' ELSE 'D' END, 'X', @Zmenil, GETDATE()")
        sb.AppendLine("   FROM PozadavkyNaUhrady PNU INNER JOIN Klienti K ON K.ID=PNU.IDKlienti LEFT JOIN Ucty U ON U.ID=K.IDUcty")
        sb.AppendLine("   WHERE PNU.IDUcetVypisyPrikaz=@ID")
        ' The order's totals are filled after the movements exist. A side with no movements gets
        ' 0, not NULL.
        sb.AppendLine("   UPDATE UcetVypisy SET SumaCR=ISNULL((SELECT SUM(Castka) FROM UcetPohyby WHERE IDUcetVypisy=@ID AND IDkTypyPohybu='C'),0), SumaDT=ISNULL((SELECT SUM(Castka) FROM UcetPohyby WHERE IDUcetVypisy=@ID AND IDkTypyPohybu='D'),0) WHERE ID=@ID")
        sb.AppendLine("   SELECT * FROM UcetVypisy WHERE ID=@ID")
        sb.AppendLine("END")
        Dim Vysledek As DataTable = RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams With {.Transaction = True, .Parametry = New List(Of clsSQLDatabase.DbTableType) From {
                            Parametr("IDUctyProvozovatele", "SmallInt", UcetProvozovatele.ID), Parametr("DoData", "DateTime", DoData), Parametr("TerminSplatnosti", "DateTime", TerminSplatnosti),
                            Parametr("CR", "Bit", CR), Parametr("DT", "Bit", DT), Parametr("PouzePripravene", "Bit", PouzePripravenePolozky),
                            Parametr("Zmenil", "SmallInt", Logged)}})
        If Vysledek Is Nothing OrElse Vysledek.Rows.Count = 0 Then Return Nothing
        ' Both the new order and the requests now assigned to it are refreshed in the cache.
        colUcetVypisy.UpdateSharedTable(Vysledek)
        colPozadavkyNaUhrady.UpdateSharedTable()
        Return colUcetVypisy.GetItem(CInt(Vysledek.Rows(0)("ID")))
    End Function

    ''' <summary>Smaže příkaz, ke kterému ještě nepřišel výpis; jeho požadavky se uvolní. Vrací, zda se smazal.</summary>
    Friend Shared Function SmazPrikaz(ByVal Prikaz As clsUcetVypis) As Boolean
        Dim sb As New StringBuilder
        ' Only payment orders (type 'P') can be deleted, and only while no statement refers to
        ' them through IDUcetVypisyInkaso.
        sb.AppendLine("IF EXISTS (SELECT * FROM UcetVypisy WHERE ID=@ID AND IDkTypyVypisu='P') AND NOT EXISTS (SELECT * FROM UcetVypisy WHERE IDUcetVypisyInkaso=@ID)")
        sb.AppendLine("BEGIN")
        ' Only requests that are not yet processed are released from the order. Processed ones
        ' keep their link.
        sb.AppendLine("   UPDATE PozadavkyNaUhrady SET IDUcetVypisyPrikaz=NULL, Zmenil=@Zmenil, Zmeneno=GETDATE() WHERE IDUcetVypisyPrikaz=@ID AND Zpracovano IS NULL")
        sb.AppendLine("   DELETE FROM UcetPohyby WHERE IDUcetVypisy=@ID")
        ' Movements are deleted before the order itself. OUTPUT deleted.ID returns a row only when
        ' the order really was deleted, and that row decides the result.
        sb.AppendLine("   DELETE FROM UcetVypisy OUTPUT deleted.ID WHERE ID=@ID AND IDkTypyVypisu='P'")
        sb.AppendLine("END")
        Dim DT As DataTable = RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams With {.Transaction = True, .Parametry = New List(Of clsSQLDatabase.DbTableType) From {Parametr("ID", "Int", Prikaz.ID), Parametr("Zmenil", "SmallInt", Logged)}})
        If DT Is Nothing OrElse DT.Rows.Count = 0 Then Return False
        colPozadavkyNaUhrady.UpdateSharedTable()
        Return True
    End Function

    ''' <summary>Uloží jméno souboru k výpisu; existující soubor přepíše, jen když se to chce.</summary>
    Friend Shared Sub VlozitSouborDoVypisu(ByVal Vypis As clsUcetVypis, ByVal Soubor As String, ByVal PrepsatKdyzExistuje As Boolean)
        ' The file name is replaced only when overwrite is requested or the statement has no file
        ' yet. Otherwise no row is changed and the cache is left as it was.
        Dim DT As DataTable = RemoteDB.SQL("UPDATE UcetVypisy SET Soubor=@Soubor, Zmenil=@Zmenil, Zmeneno=GETDATE() OUTPUT inserted.* WHERE ID=@ID AND (@Prepsat=1 OR Soubor IS NULL OR Soubor='')",
                                           SParametry(Parametr("Soubor", "NVarChar", Soubor), Parametr("Zmenil", "SmallInt", Logged), Parametr("ID", "Int", Vypis.ID), Parametr("Prepsat", "Bit", PrepsatKdyzExistuje)))
        If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then colUcetVypisy.UpdateSharedTable(DT)
    End Sub

    ''' <summary>Přepočte součty pohybů příkazu (CR a DT) po změně jeho položek.</summary>
    Friend Shared Sub ZmenaPolozekPrikazu(ByVal Prikaz As clsUcetVypis)
        Dim sb As New StringBuilder
        ' This recomputes the same totals as UlozPrikaz, here for an existing order after its
        ' movements changed.
        sb.AppendLine("UPDATE V SET SumaCR=ISNULL(P.CR,0), SumaDT=ISNULL(P.DT,0), Zmenil=@Zmenil, Zmeneno=GETDATE()")
        sb.AppendLine("OUTPUT inserted.*")
        sb.AppendLine("FROM UcetVypisy V")
        ' OUTER APPLY keeps the order even when it has no movements. The CASE has no ELSE, so
        ' other types give NULL, which SUM ignores, and ISNULL turns an empty total into 0.
        sb.AppendLine("OUTER APPLY (SELECT SUM(CASE WHEN IDkTypyPohybu='C' THEN Castka END) AS CR, SUM(CASE WHEN IDkTypyPohybu='D' THEN Castka END) AS DT FROM UcetPohyby WHERE IDUcetVypisy=V.ID) P")
        sb.AppendLine("WHERE V.ID=@ID")
        Dim DT As DataTable = RemoteDB.SQL(sb.ToString, SParametry(Parametr("ID", "Int", Prikaz.ID), Parametr("Zmenil", "SmallInt", Logged)))
        If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then colUcetVypisy.UpdateSharedTable(DT)
    End Sub

    ''' <summary>Smaže položky příkazu (ID pohybů oddělená čárkou) a uvolní jejich požadavky.</summary>
    Friend Shared Sub SmazPolozkyPrikazu(ByVal Prikaz As clsUcetVypis, ByVal IDs As String)
        Dim qp As New clsSQLDatabase.QueryParams With {.Transaction = True}
        qp.Parametry.Add(Parametr("IDPrikazu", "Int", Prikaz.ID))
        ' Empty items are skipped. Example: "12, 15,,20" becomes @P0, @P1, @P2 with values 12, 15
        ' and 20. A non-numeric item makes CInt throw before anything is sent.
        Dim Seznam As String = SeznamParametru(qp, "P", "Int", IDs.Split(","c).Where(Function(s) s.Trim <> "").Select(Function(s) CObj(CInt(s.Trim))))
        ' Only movements that belong to this order are deleted. An empty list gives "IN (NULL)"
        ' and deletes nothing.
        RemoteDB.SQL("DELETE FROM UcetPohyby WHERE IDUcetVypisy=@IDPrikazu AND ID IN (" & Seznam & ")", qp)
    End Sub

    ''' <summary>Číslo dalšího příkazu k úhradě: nejvyšší číselné číslo příkazu + 1.</summary>
    Friend Shared Function DejCisloDalsihoPrikazu() As Integer
        Dim DT As DataTable = RemoteDB.SQL("SELECT ISNULL(MAX(CAST(CisloVypisu AS INT)),0)+1 AS Cislo FROM UcetVypisy WHERE IDkTypyVypisu='P' AND ISNUMERIC(CisloVypisu)=1")
        ' If the call returns nothing, numbering falls back to 1, the same as when no numeric
        ' order number exists.
        If DT Is Nothing OrElse DT.Rows.Count = 0 Then Return 1
        Return CInt(DT.Rows(0)("Cislo"))
    End Function

#End Region

End Class
