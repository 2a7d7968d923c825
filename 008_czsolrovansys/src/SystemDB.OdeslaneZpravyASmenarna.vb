Imports cz.solrovan.common
Imports System.Text

Partial Friend Class SystemDB
    Inherits DBBase

    ''' <summary>
    ''' Stores one SMS delivery report and links it back to the sent-message log in a single batch.
    ''' The queue and delivery times go through CONVERT style 120, so they must arrive as text like
    ''' '2024-01-31 14:05:00'. Any error is logged and swallowed, so the caller cannot tell whether
    ''' the row was saved.
    ''' </summary>
    Public Shared Sub UlozSMSDorucenka(ByVal PhoneNumber As String, ByVal Message As String, ByVal QueueTime As String, ByVal DeliveredTime As String)
        Try
            Dim strSQL As StringBuilder = New StringBuilder
            strSQL.AppendLine("INSERT INTO SMSDorucenky(Mobil, Zprava, DoFronty, Doruceno, Zmenil) VALUES (")
            strSQL.AppendLine(String.Concat(clsSQLDatabase.NotNull(PhoneNumber), ","))
            strSQL.AppendLine(String.Concat(clsSQLDatabase.NotNull(Message), ","))
            strSQL.AppendLine(String.Concat("CONVERT(DATETIME, ", clsSQLDatabase.NotNull(QueueTime), ", 120),"))
            strSQL.AppendLine(String.Concat("CONVERT(DATETIME, ", clsSQLDatabase.NotNull(DeliveredTime), ", 120),"))
            strSQL.AppendLine(String.Concat(clsSQLDatabase.NotNull(Logged), ") "))
            ' SCOPE_IDENTITY returns the ID of the SMSDorucenky row inserted just above in this
            ' same batch. The UPDATE below uses it to read back that row's mobile number.
            strSQL.AppendLine("DECLARE @LAST INT")
            strSQL.AppendLine("SET @LAST = SCOPE_IDENTITY()")
            strSQL.AppendLine("UPDATE DokumentyOdeslaneLog")
            strSQL.AppendLine("SET IDSMSDorucenky = @LAST, Zmeneno=GETDATE()")
            strSQL.AppendLine("WHERE ID = (")
            strSQL.AppendLine(vbTab & "SELECT TOP 1 ID")
            strSQL.AppendLine(vbTab & "FROM DokumentyOdeslaneLog D1")
            strSQL.AppendLine(vbTab & "WHERE D1.Mobil = (")
            strSQL.AppendLine(vbTab & vbTab & "SELECT Mobil")
            strSQL.AppendLine(vbTab & vbTab & "FROM SMSDorucenky")
            strSQL.AppendLine(vbTab & vbTab & "WHERE ID = @LAST)")
            ' A log row whose IDSMSDorucenky is NULL or 0 counts as not yet linked. Rows that
            ' already point to a delivery report are skipped, so each sent message is paired with
            ' at most one report.
            strSQL.AppendLine(vbTab & "AND ISNULL(D1.IDSMSDorucenky, 0) = 0")
            ' TOP 1 with Odeslano DESC picks the most recently sent unlinked message for that
            ' number. If nothing matches, the subquery yields NULL and the UPDATE changes no row.
            strSQL.AppendLine(vbTab & "ORDER BY D1.Odeslano DESC)")
            mRemoteDB.SQL(strSQL.ToString)
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one row to DokumentyOdeslaneLog and uses the server clock as the send time. The SMS
    ''' method above orders by that value when it pairs delivery reports. Unlike that method, this
    ''' one rethrows after logging, so callers see the failure.
    ''' </summary>
    Public Shared Sub UlozEmail(ByVal Email As String, ByVal Subject As String, ByVal IDDopisy As Integer, ByVal IDKlienti As Integer?, ByVal IDObjednavky As Integer?, ByVal IDUzivatele As Integer?, ByVal ChybaPriOdesilani As Boolean?, ByVal VypisChyby As String)
        Try
            ' When no sending user is given, the currently logged user is recorded as the sender
            ' as well as the modifier.
            If Not IDUzivatele.HasValue Then IDUzivatele = Logged
            Dim strSQL = New StringBuilder
            strSQL.AppendLine("INSERT INTO DokumentyOdeslaneLog(Email, Predmet, IDDopisy, IDKlienti, IDObjednavky, ChybaPriOdesilani, VypisChyby, Odeslano, IDUzivateleOdeslal, Zmenil) VALUES (")
            strSQL.AppendLine(String.Concat(clsSQLDatabase.AllowNull(Email), ","))
            strSQL.AppendLine(String.Concat(clsSQLDatabase.AllowNull(Subject), ","))
            strSQL.AppendLine(String.Concat(clsSQLDatabase.AllowNull(IDDopisy), ","))
            strSQL.AppendLine(String.Concat(clsSQLDatabase.AllowNull(IDKlienti), ","))
            strSQL.AppendLine(String.Concat(clsSQLDatabase.AllowNull(IDObjednavky), ","))
            strSQL.AppendLine(String.Concat(clsSQLDatabase.AllowNull(ChybaPriOdesilani), ","))
            strSQL.AppendLine(String.Concat(clsSQLDatabase.AllowNull(VypisChyby), ","))
            ' Odeslano comes from GETDATE() on the server, not from the client clock.
            strSQL.AppendLine("GETDATE(),")
            strSQL.AppendLine(String.Concat(clsSQLDatabase.AllowNull(IDUzivatele), ","))
            strSQL.AppendLine(String.Concat(clsSQLDatabase.AllowNull(Logged), ")"))
            mRemoteDB.SQL(strSQL.ToString)
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Short overload. It passes Nothing for the sending user, the error flag and the error text,
    ''' so the sender falls back to Logged in the full overload.
    ''' </summary>
    Public Shared Sub UlozEmail(ByVal Email As String, ByVal Subject As String, ByVal IDDopisy As Integer, ByVal IDKlienti As Integer?, ByVal IDObjednavky As Integer?)
        Try
            UlozEmail(Email, Subject, IDDopisy, IDKlienti, IDObjednavky, Nothing, Nothing, Nothing)
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Sub

    Public Shared Function MenyDleZkratky(ByVal Zkratka As String) As DataTable
        ' Appends an AND condition to the collection's load-all command. That command must
        ' therefore end in a WHERE clause that an extra condition can extend. Returns the currency
        ' rows whose Zkratka equals the given code.
        Return RemoteDB.SQL(colMeny.LoadCommandForAllMembers() & " AND Zkratka=" & clsSQLDatabase.NotNull(Zkratka))
    End Function

    Public Shared Sub AktualizujKLDleObjektu(ByVal Kurzy As Dictionary(Of String, clsKurzMeny))
        Try

            Dim strSQL = New StringBuilder
            strSQL.AppendLine("DECLARE @Logged as SMALLINT =" & clsSQLDatabase.NotNull(Logged))
            strSQL.AppendLine("")

            For Each mena As KeyValuePair(Of String, clsKurzMeny) In Kurzy
                ' Both rates must be positive or the currency is skipped. For example, buy 25.10
                ' with sell 0 writes nothing for that code. The plain And evaluates both sides.
                If mena.Value.NakupValuty > 0 And mena.Value.ProdejValuty > 0 Then
                    strSQL.AppendLine("UPDATE KM")
                    strSQL.AppendLine("SET KM.Jednotka=" & clsSQLDatabase.NotNull(mena.Value.Jednotka) & ", " & _
                                      "KM.NakupValuty=" & clsSQLDatabase.NotNull(mena.Value.NakupValuty) & ", " & _
                                      "KM.ProdejValuty=" & clsSQLDatabase.NotNull(mena.Value.ProdejValuty) & ", " & _
                                                           "Zmenil=@Logged, Zmeneno=GETDATE()")
                    strSQL.AppendLine("FROM KurzyMen KM")
                    strSQL.AppendLine("INNER JOIN Meny M ON M.ID=KM.IDMeny")
                    ' DATEDIFF(day, …)=0 matches rows whose PlatnostOd falls on the server's
                    ' current calendar day, whatever the time of day.
                    strSQL.AppendLine("WHERE KM.Zruseno IS NULL AND M.Zkratka=" & clsSQLDatabase.NotNull(mena.Key) & " AND DATEDIFF(day, KM.PlatnostOd, GETDATE())=0")
                    strSQL.AppendLine("")
                    ' The insert runs after the update. Its NOT EXISTS test finds today's row
                    ' whenever the update touched one, so a new row is added only for currencies
                    ' that had no rate for today yet.
                    strSQL.AppendLine("INSERT INTO KurzyMen(IDMeny, Jednotka, PlatnostOd, NakupValuty, ProdejValuty, Zadano, IDUzivateleZadal, Zmenil, Zmeneno)")
                    strSQL.AppendLine("SELECT M.ID, " & clsSQLDatabase.NotNull(mena.Value.Jednotka) & ", GETDATE(), " & clsSQLDatabase.NotNull(mena.Value.NakupValuty) & "," & clsSQLDatabase.NotNull(mena.Value.ProdejValuty) & ", GETDATE(), @Logged, @Logged, GETDATE()")
                    strSQL.AppendLine("FROM Meny M")
                    ' If the code is not in Meny, this SELECT returns no rows and nothing is
                    ' inserted for it.
                    strSQL.AppendLine("WHERE M.Zkratka=" & clsSQLDatabase.NotNull(mena.Key) & " AND NOT EXISTS (")
                    strSQL.AppendLine("   SELECT KM.ID")
                    strSQL.AppendLine("   FROM KurzyMen KM")
                    strSQL.AppendLine("   INNER JOIN Meny M2 ON M2.ID=KM.IDMeny")
                    strSQL.AppendLine("   WHERE KM.Zruseno IS NULL AND M2.Zkratka=" & clsSQLDatabase.NotNull(mena.Key) & " AND DATEDIFF(day, KM.PlatnostOd, GETDATE())=0)")
                End If
            Next
            mRemoteDB.SQL(strSQL.ToString)

        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores a flag image for a currency. OPENROWSET BULK with SINGLE_BLOB reads the whole file as
    ''' one binary BulkColumn value. The path is opened by the database server, so Cesta must be
    ''' reachable from that machine, not from the client. Errors are logged and swallowed.
    ''' </summary>
    Public Shared Sub NahrajVlajkuKMene(ByVal Cesta As String, ByVal Mena As String)
        Try
            Dim strSQL = New StringBuilder
            ' The code is held in a VARCHAR(3) variable, so a longer value is cut to its first
            ' three characters before the WHERE compares it.
            strSQL.AppendLine("DECLARE @Zkratka VARCHAR(3) = " & clsSQLDatabase.NotNull(Mena))
            strSQL.AppendLine("DECLARE @Logged as SMALLINT =" & clsSQLDatabase.NotNull(Logged))
            strSQL.AppendLine("")
            strSQL.AppendLine("UPDATE Meny")
            strSQL.AppendLine("SET Vlajka=(SELECT BulkColumn FROM OPENROWSET(BULK " & clsSQLDatabase.NotNull(Cesta) & ", SINGLE_BLOB) AS FlagTab), Zmenil=@Logged, Zmeneno=GETDATE()")
            strSQL.AppendLine("WHERE Zkratka=@Zkratka")
            mRemoteDB.SQL(strSQL.ToString)
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

    Friend Shared Sub HromadneUlozeniZmenKurzuMen(ByVal NaplneniTabulkyZmeny As String)
        Dim strSQL = New StringBuilder

        strSQL.AppendLine("BEGIN TRAN")
        strSQL.AppendLine(NaplneniTabulkyZmeny)

        strSQL.AppendLine("")
        strSQL.AppendLine("DECLARE @Logged as SMALLINT =" & clsSQLDatabase.NotNull(Logged))
        strSQL.AppendLine("")
        strSQL.AppendLine("UPDATE KM")
        strSQL.AppendLine("SET Jednotka=Z.Jednotka, NakupValuty=Z.NakupValuty, ProdejValuty=Z.ProdejValuty, Zmeneno=GETDATE(), Zmenil=@Logged")
        strSQL.AppendLine("FROM KurzyMen KM")
        ' DISTINCT collapses identical change rows. Z.Datum is the server date, and the join keeps
        ' only today's non-cancelled rate rows of each changed currency.
        strSQL.AppendLine("INNER JOIN (SELECT DISTINCT IDMeny, Jednotka, NakupValuty, ProdejValuty, GETDATE() AS Datum FROM @Zmeny) Z ON Z.IDMeny=KM.IDMeny AND DATEDIFF(day, Z.Datum, KM.PlatnostOd)=0")
        strSQL.AppendLine("WHERE KM.Zruseno IS NULL")
        strSQL.AppendLine("")
        ' Same update-then-insert pattern as AktualizujKLDleObjektu. The insert adds today's row
        ' only for currencies where the update above found nothing dated today.
        strSQL.AppendLine("INSERT INTO KurzyMen (IDMeny, Jednotka, PlatnostOd, NakupValuty, ProdejValuty, Zadano, IDUzivateleZadal, Zmeneno, Zmenil )")
        strSQL.AppendLine("SELECT Z.IDMeny, Z.Jednotka, GETDATE(), Z.NakupValuty, Z.ProdejValuty, GETDATE(), @Logged, GETDATE(), @Logged ")
        strSQL.AppendLine("FROM (SELECT DISTINCT IDMeny, Jednotka, NakupValuty, ProdejValuty FROM @Zmeny ) Z ")
        strSQL.AppendLine("WHERE NOT EXISTS (")
        strSQL.AppendLine("   SELECT KM.ID")
        strSQL.AppendLine("   FROM KurzyMen KM")
        strSQL.AppendLine("   WHERE KM.Zruseno IS NULL AND KM.IDMeny=Z.IDMeny AND DATEDIFF(day, KM.PlatnostOd, GETDATE())=0)")
        strSQL.AppendLine("")
        strSQL.AppendLine("COMMIT TRAN")

        RemoteDB.SQL(strSQL.ToString, New clsSQLDatabase.QueryParams() With {.XActAbort = True})
    End Sub

    ''' <summary>
    ''' Records one currency exchange in which the default currency must be on one side. If the
    ''' default is the source, the target's sell rate applies. If the default is the target, the
    ''' source's buy rate applies. In each case the latest non-cancelled rate already in force is
    ''' used. If neither side is the default, neither branch runs and both amounts stay NULL when
    ''' the row is inserted. Returns the new exchange read through colSmeny. On any error it logs
    ''' and returns Nothing.
    ''' </summary>
    Friend Shared Function ProvedSmenuValut(ByVal MenaZdroj As clsMena, ByVal MenaCil As clsMena, ByVal CastkaPrijata As Decimal, ByVal Klient As clsKlient) As clsSmena
        Try

            Dim strSQL As New StringBuilder

            strSQL.AppendLine("DECLARE @IDVychoziMeny AS SMALLINT = " & clsSQLDatabase.NotNull(clsParametr.Jadro.VychoziMena.Hodnota.ID))
            strSQL.AppendLine("DECLARE @IDMenyZdroj AS SMALLINT = " & clsSQLDatabase.NotNull(MenaZdroj.ID))
            strSQL.AppendLine("DECLARE @IDMenyZdrojPocetDesMist AS TINYINT = " & clsSQLDatabase.NotNull(MenaZdroj.PocetDesetinnychMist))
            strSQL.AppendLine("DECLARE @IDMenyCil AS SMALLINT = " & clsSQLDatabase.NotNull(MenaCil.ID))
            strSQL.AppendLine("DECLARE @IDMenyCilPocetDesMist AS TINYINT = " & clsSQLDatabase.NotNull(MenaCil.PocetDesetinnychMist))
            strSQL.AppendLine("DECLARE @CastkaPrijata AS MONEY = " & clsSQLDatabase.NotNull(CastkaPrijata))
            strSQL.AppendLine("DECLARE @CastkaVyplacena AS MONEY = NULL")
            strSQL.AppendLine("DECLARE @CastkaKVyplaceniPresna AS MONEY = NULL")
            strSQL.AppendLine("DECLARE @IDTerminal AS SMALLINT = " & clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro.Terminal.ID))
            strSQL.AppendLine("DECLARE @Logged AS SMALLINT = " & clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID))
            strSQL.AppendLine("DECLARE @IDKlient AS INT = NULL")
            strSQL.AppendLine("DECLARE @Kurz AS MONEY")
            ' Jednotka starts at 1 and @Kurz starts as NULL. If no rate row is found, the division
            ' yields NULL and the paid amount stays NULL.
            strSQL.AppendLine("DECLARE @Jednotka AS SMALLINT = 1")
            If Klient IsNot Nothing Then
                strSQL.AppendLine("")
                ' Without a client, @IDKlient stays NULL and the exchange is stored as anonymous.
                strSQL.AppendLine("SET @IDKlient = " & clsSQLDatabase.NotNull(Klient.ID))
            End If
            strSQL.AppendLine("")
            strSQL.AppendLine("BEGIN TRAN")
            strSQL.AppendLine("")
            strSQL.AppendLine("IF @IDVychoziMeny=@IDMenyZdroj")
            strSQL.AppendLine("BEGIN")
            strSQL.AppendLine(vbTab & "SELECT TOP(1) @Kurz=ProdejValuty, @Jednotka=Jednotka")
            strSQL.AppendLine(vbTab & "FROM KurzyMen")
            strSQL.AppendLine(vbTab & "WHERE IDMeny=@IDMenyCil AND Zruseno IS NULL AND PlatnostOd<=GETDATE()")
            strSQL.AppendLine(vbTab & "ORDER BY PlatnostOd DESC")
            strSQL.AppendLine("")
            ' Example with the default currency received: Jednotka 100, ProdejValuty 2500 and 1000
            ' received give 100*1000/2500 = 40 units of the target. This is then rounded to the
            ' target's decimal places.
            strSQL.AppendLine(vbTab & "SET @CastkaKVyplaceniPresna = (@Jednotka * @CastkaPrijata) / @Kurz")
            strSQL.AppendLine(vbTab & "SET @CastkaVyplacena = ROUND(@CastkaKVyplaceniPresna, @IDMenyCilPocetDesMist)")
            strSQL.AppendLine("END")
            strSQL.AppendLine("ELSE IF @IDVychoziMeny=@IDMenyCil")
            strSQL.AppendLine("BEGIN")
            strSQL.AppendLine(vbTab & "SELECT TOP(1) @Kurz=NakupValuty, @Jednotka=Jednotka")
            strSQL.AppendLine(vbTab & "FROM KurzyMen")
            strSQL.AppendLine(vbTab & "WHERE IDMeny=@IDMenyZdroj AND Zruseno IS NULL AND PlatnostOd<=GETDATE()")
            strSQL.AppendLine(vbTab & "ORDER BY PlatnostOd DESC")
            strSQL.AppendLine("")
            ' Example with the default currency paid out: NakupValuty 2400 per Jednotka 100 and 50
            ' received give 2400*50/100 = 1200 in the default currency.
            strSQL.AppendLine(vbTab & "SET @CastkaKVyplaceniPresna = (@Kurz * @CastkaPrijata) / @Jednotka")
            strSQL.AppendLine(vbTab & "SET @CastkaVyplacena = ROUND(@CastkaKVyplaceniPresna, @IDMenyCilPocetDesMist)")
            strSQL.AppendLine("END")
            strSQL.AppendLine("")
            strSQL.AppendLine("INSERT INTO Smeny (IDMenyZdroj, IDMenyCil, CastkaPrijata, CastkaVyplacena, Zaokrouhleni, IDTerminaly, IDKlienti, Zadano, IDUzivateleZadal, CisloDokladu, Zmenil, Zmeneno)")
            ' Zaokrouhleni keeps the exact amount minus the rounded payout. For example, 40.4560
            ' paid as 40.46 stores -0.0040. The document number comes from dbo.NoveCisloSmeny2
            ' using the configured series, the user and the terminal.
            strSQL.AppendLine("VALUES (@IDMenyZdroj, @IDMenyCil, @CastkaPrijata, @CastkaVyplacena, @CastkaKVyplaceniPresna-@CastkaVyplacena, @IDTerminal, @IDKlient, GETDATE(), @Logged, dbo.NoveCisloSmeny2(" & clsSQLDatabase.NotNull(clsParametr.Jadro.SmenarnaRadaDokladu.Hodnota) & ",@Logged,@IDTerminal) , @Logged, GETDATE())")
            strSQL.AppendLine("")
            strSQL.AppendLine("COMMIT TRAN")
            strSQL.AppendLine("")
            ' SCOPE_IDENTITY is read after COMMIT but still in the same batch, so it returns the
            ' ID of the Smeny row inserted above.
            strSQL.AppendLine("SELECT SCOPE_IDENTITY() AS ID")

            Dim dt As DataTable = RemoteDB.SQL(strSQL.ToString, New clsSQLDatabase.QueryParams() With {.XActAbort = True})
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)("ID")) Then
                Return colSmeny.GetItem(dt.Rows(0)("ID"))
            Else
                Return Nothing
            End If

        Catch ex As Exception
            clsLogError.LogError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reverses an exchange by inserting a copy of it. The copy has negated received, paid and
    ''' rounding amounts and points to the original through IDSmenyDobropisovana. Netted per
    ''' terminal, the pair then cancels out. Returns Nothing when no row qualifies.
    ''' </summary>
    Friend Shared Function StornujSmenu(ByVal Smena As clsSmena) As clsSmena

        Dim strSQL As New StringBuilder

        strSQL.AppendLine("DECLARE @ID INTEGER=" & clsSQLDatabase.NotNull(Smena.ID))
        ' Logged is concatenated as it stands, without the NotNull wrapper used elsewhere.
        strSQL.AppendLine("DECLARE @Logged as smallint=" & Logged)
        strSQL.AppendLine("")
        strSQL.AppendLine("INSERT INTO Smeny (IDSmenyDobropisovana, IDMenyZdroj, IDMenyCil, CastkaPrijata, CastkaVyplacena, IDKlienti, IDTerminaly, Zadano, IDUzivateleZadal, Zaokrouhleni, CisloDokladu, Zmenil, Zmeneno)")
        strSQL.AppendLine("OUTPUT inserted.*")
        strSQL.AppendLine("SELECT ID, IDMenyZdroj, IDMenyCil, -CastkaPrijata, -CastkaVyplacena, IDKlienti, IDTerminaly, GetDate(), @Logged, -Zaokrouhleni, dbo.NoveCisloSmeny2(" & clsSQLDatabase.NotNull(clsParametr.Jadro.SmenarnaRadaDokladu.Hodnota) & ",@Logged,IDTerminaly), @Logged, GetDate()")
        strSQL.AppendLine("FROM Smeny")
        ' Only an exchange that is not itself a reversal, has not been reversed yet and belongs to
        ' the current terminal can be reversed. A second call for the same exchange therefore
        ' inserts nothing.
        strSQL.AppendLine("WHERE ID=@ID AND IDSmenyDobropisovana IS NULL AND NOT EXISTS(SELECT ID FROM Smeny WHERE IDSmenyDobropisovana=@ID) AND IDTerminaly=" & clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro.Terminal.ID))

        Dim Radky As DataTable = RemoteDB.SQL(strSQL.ToString)
        If Radky.Rows.Count = 0 Then Return Nothing

        ' OUTPUT inserted.* returns the new reversal row. It is merged into colSmeny's shared
        ' table before GetItem looks it up by its ID.
        colSmeny.UpdateSharedTable(Radky)

        Return colSmeny.GetItem(Radky.Rows(0)("ID"))

    End Function

    ''' <summary>
    ''' Returns SQL, without running it, that fills the temp table #Stav with the terminal's current
    ''' cash per currency. The starting point is the latest SmenarnaHotovostPokladny record. Each
    ''' currency takes StavPred plus Castka from that record, then adds amounts received and
    ''' subtracts amounts paid out in exchanges made after it. Example: EUR 500 + 200 gives 700, and
    ''' one later exchange paying 40 EUR leaves 660. The caller must read #Stav in the same batch.
    ''' </summary>
    Private Shared Function AktualniStavHotovostiSmenarnyDotaz(ByVal IDTerminaly As Integer) As String
        Dim strSQL = New StringBuilder
        strSQL.AppendLine("DECLARE @IDTerminaly AS SMALLINT = " & clsSQLDatabase.NotNull(IDTerminaly))
        strSQL.AppendLine("DECLARE @IDPosledniHotovostiPokladny as INT ")
        ' If the terminal has no record yet, SELECT TOP 1 assigns nothing. The date then stays at
        ' 2000-01-01, so all of the terminal's exchanges are counted, and the ID stays NULL, so
        ' the first UNION branch adds nothing.
        strSQL.AppendLine("DECLARE @CasPosledniHotovostiPokladny as DATETIME=convert(datetime,'2000-01-01',120)")
        strSQL.AppendLine("SELECT TOP 1 @IDPosledniHotovostiPokladny=ID,@CasPosledniHotovostiPokladny=Zadano FROM SmenarnaHotovostPokladny WHERE IDTerminaly=@IDTerminaly ORDER BY Zadano DESC")

        strSQL.AppendLine("")
        strSQL.AppendLine("-- součet pohybů po poslední operaci pokladny")
        strSQL.AppendLine("SELECT IDMeny, SUM(Castka) as Castka")
        strSQL.AppendLine("INTO #Stav")
        strSQL.AppendLine("FROM (")

        strSQL.AppendLine("SELECT IDMeny, StavPred+ISNULL(Castka, 0) as Castka")
        strSQL.AppendLine("FROM SmenarnaHotovostPokladnyCastky ")
        strSQL.AppendLine("WHERE IDSmenarnaHotovostPokladny=@IDPosledniHotovostiPokladny")

        strSQL.AppendLine("UNION ALL")
        strSQL.AppendLine("SELECT IDMenyZdroj as IDMeny, CastkaPrijata as Castka")
        strSQL.AppendLine("FROM Smeny")
        ' The comparison is strictly greater than, so an exchange stamped with exactly the
        ' record's time is not counted. Reversals carry negative amounts and so subtract here.
        strSQL.AppendLine("WHERE IDTerminaly=@IDTerminaly AND Zadano>@CasPosledniHotovostiPokladny")

        strSQL.AppendLine("UNION ALL")
        strSQL.AppendLine("SELECT IDMenyCil as IDMeny, -CastkaVyplacena as Castka")
        strSQL.AppendLine("FROM Smeny")
        strSQL.AppendLine("WHERE IDTerminaly=@IDTerminaly AND Zadano>@CasPosledniHotovostiPokladny")

        strSQL.AppendLine("UNION ALL")
        ' A zero row for every currency with Pouzivat=1 makes each such currency appear in #Stav
        ' even without any movement.
        strSQL.AppendLine("SELECT ID, 0 as Castka FROM Meny WHERE Pouzivat=1")

        strSQL.AppendLine(") T")
        strSQL.AppendLine("GROUP BY IDMeny")

        Return strSQL.ToString

    End Function

    Friend Shared Function AktualniStavHotovostiSmenarny(ByVal IDTerminaly As Integer) As DataTable
        Dim strSQL = New StringBuilder
        strSQL.AppendLine(AktualniStavHotovostiSmenarnyDotaz(IDTerminaly))
        ' The fragment and this SELECT are sent as one batch because #Stav only exists within it.
        ' The default currency sorts first and the rest follow by Zkratka.
        strSQL.AppendLine("SELECT S.* FROM #Stav S INNER JOIN Meny M ON M.ID=S.IDMeny ORDER BY CASE WHEN S.IDMeny= " & CStr(clsParametr.Jadro.VychoziMena.Hodnota.ID) & " THEN 0 ELSE 1 END, M.Zkratka")
        Return RemoteDB.SQL(strSQL.ToString)
    End Function

    ''' <summary>
    ''' Records a cash top-up for a terminal. It writes a header marked 'D' and one detail row per
    ''' currency holding the current balance and the added amount. These rows become the new
    ''' baseline that AktualniStavHotovostiSmenarnyDotaz starts from.
    ''' </summary>
    Friend Shared Function ZadejDotaciPokladnySmenarny(ByVal IDTerminaly As Integer, ByVal IDUzivatelePotvrdil As Int16, ByVal Dotace As List(Of clsSmenarnaHotovostPokladny.DotaceMeny))

        Dim strSQL As New StringBuilder
        strSQL.AppendLine("DECLARE @Logged as SMALLINT=" & Logged)
        strSQL.AppendLine("DECLARE @IDUzivatelePotvrdil as SMALLINT=" & clsSQLDatabase.NotNull(IDUzivatelePotvrdil))
        strSQL.AppendLine("DECLARE @IDTerminaly as SMALLINT = " & clsSQLDatabase.NotNull(IDTerminaly))
        strSQL.AppendLine("DECLARE @ID as integer ")
        strSQL.AppendLine("")
        strSQL.AppendLine("INSERT INTO SmenarnaHotovostPokladny (IDUzivateleZadal, Zadano, IDUzivatelePotvrdil, IDTerminaly, IDkZaznamyPokladny, SessID)")
        strSQL.AppendLine("OUTPUT inserted.*")
        strSQL.AppendLine("VALUES (@Logged, GetDate(), @IDUzivatelePotvrdil, @IDTerminaly, 'D', 0)")
        strSQL.AppendLine("")
        ' SCOPE_IDENTITY takes the new header's ID, which links every detail row inserted below to
        ' it.
        strSQL.AppendLine("SET @ID=SCOPE_IDENTITY()")
        strSQL.AppendLine("")
        strSQL.AppendLine("INSERT INTO SmenarnaHotovostPokladnyCastky (IDSmenarnaHotovostPokladny, IDMeny, StavPred, Castka, Zmenil, Zmeneno)")
        strSQL.AppendLine("OUTPUT inserted.*")
        Dim sqlLines As New List(Of String)
        For Each kurz As clsSmenarnaHotovostPokladny.DotaceMeny In Dotace
            ' Each DotaceMeny becomes one VALUES tuple. The tuples are joined with commas into a
            ' single multi-row insert.
            sqlLines.Add("(@ID, " & clsSQLDatabase.NotNull(kurz.Mena.ID) & ", " & clsSQLDatabase.NotNull(kurz.AktualniStav) & " , " & clsSQLDatabase.NotNull(kurz.Dotace) & ", @Logged,GetDate())")
        Next
        strSQL.AppendLine("VALUES " & Join(sqlLines.ToArray, ", "))

        ' The two OUTPUT clauses produce two result sets: the header row as table 0 and the detail
        ' rows as table 1. The collections are updated from them in that order.
        Dim DS As DataSet = RemoteDB.SQLDS(strSQL.ToString, New clsSQLDatabase.QueryParams() With {.Transaction = True})
        colSmenarnaHotovostPokladny.UpdateSharedTable(DS.Tables(0))
        colSmenarnaHotovostPokladnyCastky.UpdateSharedTable(DS.Tables(1))
        ' The returned item is looked up by the first column of the header row from OUTPUT
        ' inserted.*.
        Return colSmenarnaHotovostPokladny.GetItem(DS.Tables(0).Rows(0)(0))

    End Function
End Class
