' Builds T-SQL batches as text and runs them through RemoteDB. The batches cover several jobs:
' rebuilding daily aggregate tables, reading opening and closing balances from those aggregates,
' splitting and cancelling payment advices (Aviza), storing travel-time entries, and issuing
' documents. Each aggregate refresh deletes every row from a given day onward and reinserts
' freshly summed rows. DejStavyKont reads only aggregate tables, so its figures are as current as
' the last refresh. The document-issuing methods share the SQL fragment from VytvorDokladCore.
' Each caller declares the ID list variable the fragment names before it, and reads @IDDoklady
' after it.
Partial Friend Class SystemDB
    Inherits DBBase

#Region "API Agregace"
    ''' <summary>
    ''' Rebuilds AggrNabiti from OdData onward. Payments paid on or after that day are summed per
    ''' calendar day, operation (through the terminal), the user in Zmenil and the payment method
    ''' into #Temp. Then the old rows for that range are deleted and the new rows are inserted. The
    ''' delete and insert cover the same range and earlier days are left alone, so a repeated call
    ''' gives the same contents with no duplicates.
    ''' </summary>
    Friend Shared Sub AktualizujAggrNabiti(OdData As DateTime)
        Dim SQL As New System.Text.StringBuilder
        ' @DatumOd is a DATE, so any time of day in OdData is dropped and the whole starting day
        ' is rebuilt.
        SQL.AppendLine("DECLARE @DatumOd as DATE=" & common.clsSQLDatabase.NotNull(OdData))
        SQL.AppendLine("SELECT CAST(P.Uhrazeno as DATE) as Datum, T.IDProvozy, P.Zmenil as IDUzivateleVlozil,  P.IDkZpusobyPlatby, SUM(P.Castka) as Nabito")
        SQL.AppendLine("INTO #Temp")
        SQL.AppendLine("FROM Platby P")
        ' The LEFT JOIN keeps payments that have no terminal. Their IDProvozy is NULL, and they
        ' form their own group instead of being lost.
        SQL.AppendLine("LEFT JOIN Terminaly T ON T.ID=P.IDTerminaly ")
        SQL.AppendLine("WHERE P.Uhrazeno>=@DatumOd")
        SQL.AppendLine("GROUP BY CAST(P.Uhrazeno as DATE), T.IDProvozy, P.Zmenil,  P.IDkZpusobyPlatby")
        SQL.AppendLine("DELETE")
        SQL.AppendLine("FROM AggrNabiti")
        SQL.AppendLine("WHERE Datum>=@DatumOd ")
        SQL.AppendLine("INSERT INTO AggrNabiti (Datum, IDProvozy, IDUzivateleVlozil, IDkZpusobyPlatby, Nabito)")
        SQL.AppendLine("SELECT TOP 100 PERCENT Datum, IDProvozy, IDUzivateleVlozil, IDkZpusobyPlatby, Nabito")
        SQL.AppendLine("FROM #Temp")
        SQL.AppendLine("ORDER BY Datum, IDProvozy, IDUzivateleVlozil, IDkZpusobyPlatby")

        ' The batch runs with the Transaction flag set, so the delete and the reinsert go through
        ' as one unit, with a TimeOut of 120.
        RemoteDB.SQL(SQL.ToString, New common.clsSQLDatabase.QueryParams With {.Transaction = True, .TimeOut = 120})
    End Sub

    ''' <summary>
    ''' Rebuilds AggrPodkonta from OdData onward as signed daily movements per account type.
    ''' Incoming transfers give Smer 1 with a positive amount, and outgoing transfers give Smer 0
    ''' with a negated amount. Uhrady paid from an account type also give Smer 0 with a negated
    ''' amount. For example, a transfer of 500 from type 2 to type 3 yields (3, 1, 500) and (2, 0,
    ''' -500), so summing Castka per type gives the net balance.
    ''' </summary>
    Friend Shared Sub AktualizujAggrPodkontaPrevody(OdData As DateTime)
        Dim SQL As New System.Text.StringBuilder
        SQL.AppendLine("DECLARE @DatumOd as DATE=" & common.clsSQLDatabase.NotNull(OdData))
        ' SELECT INTO fixes the #Temp column types from this first query, and the later INSERTs
        ' must fit them. Type 0 is excluded on every side.
        SQL.AppendLine("SELECT CAST(PP.Datum as DATE) as Datum, PP.IDTypyKontCil as IDTypyKont, cast(1 as BIT) as Smer, SUM(PP.Castka) as Castka")
        SQL.AppendLine("INTO #Temp")
        SQL.AppendLine("FROM PodKontaPrevody PP")
        SQL.AppendLine("WHERE PP.Datum>=@DatumOd AND PP.IDTypyKontCil<>0")
        SQL.AppendLine("GROUP BY CAST(PP.Datum as DATE), PP.IDTypyKontCil")
        SQL.AppendLine("INSERT INTO #Temp (Datum, IDTypyKont, Smer, Castka)")
        SQL.AppendLine("SELECT CAST(PP.Datum as DATE) as Datum, PP.IDTypyKontZdroj, 0 as Smer, SUM(-PP.Castka) as Castka")
        SQL.AppendLine("FROM PodKontaPrevody PP")
        SQL.AppendLine("WHERE PP.Datum>=@DatumOd AND PP.IDTypyKontZdroj<>0")
        SQL.AppendLine("GROUP BY CAST(PP.Datum as DATE), PP.IDTypyKontZdroj")
        ' Uhrady rows are added separately. A day can therefore hold two Smer 0 rows for one type,
        ' one from transfers and one from payments, and they are not merged.
        SQL.AppendLine("INSERT INTO #Temp (Datum, IDTypyKont, Smer, Castka)")
        SQL.AppendLine("SELECT CAST(U.Datum as DATE) as Datum, U.IDTypyKont, 0 as Smer, SUM(-U.Castka) as Castka")
        SQL.AppendLine("FROM Uhrady U")
        SQL.AppendLine("WHERE U.Datum>=@DatumOd AND U.IDTypyKont<>0")
        SQL.AppendLine("GROUP BY CAST(U.Datum as DATE), U.IDTypyKont ")
        SQL.AppendLine("DELETE")
        SQL.AppendLine("FROM AggrPodkonta")
        SQL.AppendLine("WHERE Datum>=@DatumOd ")
        SQL.AppendLine("INSERT INTO AggrPodkonta (Datum, IDTypyKont, Smer, Castka)")
        SQL.AppendLine("SELECT TOP 100 PERCENT Datum, IDTypyKont, Smer, Castka")
        SQL.AppendLine("FROM #Temp")
        SQL.AppendLine("ORDER BY Datum, IDTypyKont, Smer")

        RemoteDB.SQL(SQL.ToString, New common.clsSQLDatabase.QueryParams With {.Transaction = True, .TimeOut = 120})
    End Sub

#End Region

    Friend Shared Function DejStavyKont(Zacatek As DateTime, Konec As DateTime) As DataSet
        Dim SQL As New System.Text.StringBuilder
        SQL.AppendLine("DECLARE @Zacatek as DATE = " & common.clsSQLDatabase.NotNull(Zacatek))
        SQL.AppendLine("DECLARE @Konec AS DATE = " & common.clsSQLDatabase.NotNull(Konec))

        SQL.AppendLine("SELECT IDTypyKont, SUM(CASE WHEN Datum>=@Zacatek THEN 0 ELSE Castka END) as Zacatek, SUM(Castka)  as Konec")
        SQL.AppendLine("FROM AggrPodkonta ")
        SQL.AppendLine("WHERE Datum<=@Konec")
        SQL.AppendLine("GROUP BY IDTypyKont ")

        ' ISNULL makes each labelled row report 0 rather than NULL when its table has no rows up
        ' to @Konec.
        SQL.AppendLine("SELECT 'Nabiti' as Popis, ISNULL(SUM(CASE WHEN Datum>=@Zacatek THEN 0 ELSE Nabito END),0) as Zacatek, ISNULL(SUM(Nabito),0)  as Konec")
        SQL.AppendLine("FROM AggrNabiti ")
        SQL.AppendLine("WHERE Datum<=@Konec")

        SQL.AppendLine("UNION ALL")
        SQL.AppendLine("SELECT 'Uhrady' as Popis, ISNULL(SUM(CASE WHEN Datum>=@Zacatek THEN 0 ELSE Uhrada END),0) as Zacatek, ISNULL(SUM(Uhrada),0)  as Konec")
        SQL.AppendLine("FROM AggrUhrady")
        SQL.AppendLine("WHERE Datum<=@Konec")

        SQL.AppendLine("UNION ALL")
        SQL.AppendLine("SELECT 'UhradyDDNadLimit' as Popis, ISNULL(SUM(CASE WHEN Datum>=@Zacatek THEN 0 ELSE UhradaDDNadLimit END),0) as Zacatek, ISNULL(SUM(UhradaDDNadLimit),0)  as Konec")
        SQL.AppendLine("FROM AggrUhrady")
        SQL.AppendLine("WHERE Datum<=@Konec")

        SQL.AppendLine("UNION ALL")
        SQL.AppendLine("SELECT 'Predpis' as Popis, ISNULL(SUM(CASE WHEN Datum>=@Zacatek THEN 0 ELSE Predpis END),0) as Zacatek, ISNULL(SUM(Predpis),0)  as Konec")
        SQL.AppendLine("FROM AggrPohledavky")
        SQL.AppendLine("WHERE Datum<=@Konec")

        SQL.AppendLine("UNION ALL")
        SQL.AppendLine("SELECT 'PredpisDDNadLimit' as Popis, ISNULL(SUM(CASE WHEN Datum>=@Zacatek THEN 0 ELSE PredpisDDNadLimit END),0) as Zacatek, ISNULL(SUM(PredpisDDNadLimit),0)  as Konec")
        SQL.AppendLine("FROM AggrPohledavky")
        SQL.AppendLine("WHERE Datum<=@Konec")


        Return RemoteDB.SQLDS(SQL.ToString)
    End Function

    Friend Shared Function RozdelAvizo(Avizo As clsAvizo, Castka As Decimal) As clsAvizo
        Dim SQL As New System.Text.StringBuilder
        SQL.AppendLine("begin tran")
        SQL.AppendLine("DECLARE @IDAviza int=" & common.clsSQLDatabase.NotNull(Avizo.ID))
        SQL.AppendLine("DECLARE @Castka money=" & common.clsSQLDatabase.NotNull(Castka))
        SQL.AppendLine("DECLARE @IDUzivatele smallint=" & common.clsSQLDatabase.NotNull(DBBase.Jadro.PrihlasenyUzivatel.ID))
        SQL.AppendLine("DECLARE @NoveAvizo int")
        SQL.AppendLine("")
        ' The INSERT must run before the UPDATE: it reads the original amount, and after the
        ' UPDATE the Castka>@Castka test would no longer match.
        SQL.AppendLine("INSERT INTO Aviza(Castka,IDObjednavky,Datum,IDDokladyNaPlatbu,IDDokladyKonecny,Vlozeno,IDUzivateleVlozil,Zmenil,Zmeneno)")
        SQL.AppendLine("SELECT Castka-@Castka,IDObjednavky,Datum,IDDokladyNaPlatbu,IDDokladyKonecny,Vlozeno,IDUzivateleVlozil,@IDUzivatele,GETDATE()")
        SQL.AppendLine("FROM Aviza")
        SQL.AppendLine("WHERE ID=@IDAviza AND Castka>@Castka ")
        SQL.AppendLine("")
        ' Nothing else in the batch inserts before this point, so @NoveAvizo is NULL when the
        ' guarded INSERT added no row.
        SQL.AppendLine("SET @NoveAvizo=SCOPE_IDENTITY ()")
        SQL.AppendLine("")
        SQL.AppendLine("UPDATE Aviza")
        SQL.AppendLine("SET Castka=@Castka,Zmenil=@IDUzivatele,Zmeneno=GETDATE()")
        SQL.AppendLine("WHERE ID=@IDAviza AND Castka>@Castka ")
        SQL.AppendLine("")
        SQL.AppendLine("SELECT @NoveAvizo ")
        SQL.AppendLine("commit tran")
        Dim Data As DataTable = RemoteDB.SQL(SQL.ToString)

        ' SELECT @NoveAvizo always returns exactly one row. The new advice is fetched through the
        ' shared TableBasedCollection by its ID.
        If Data.Rows(0)(0) Is Nothing OrElse IsDBNull(Data.Rows(0)(0)) Then Return Nothing Else Return common.TableBasedCollection(Of clsAvizo, Integer).GetItem(CInt(Data.Rows(0)(0)))
    End Function

    ''' <summary>
    ''' Returns every advice of the order, including cancelled ones and their negative
    ''' counter-entries.
    ''' </summary>
    Friend Shared Function DejAviza(Objednavka As clsObjednavka) As DataTable
        Dim SQL As New System.Text.StringBuilder
        SQL.AppendLine("SELECT *")
        SQL.AppendLine("FROM Aviza")
        SQL.AppendLine("WHERE IDObjednavky=" & common.clsSQLDatabase.NotNull(Objednavka.ID))
        Return RemoteDB.SQL(SQL.ToString)
    End Function

    ''' <summary>
    ''' An advice counts as unused while IDDokladyKonecny is NULL. Cancelled advices and their
    ''' counter-entries carry -1 and are therefore excluded.
    ''' </summary>
    Friend Shared Function DejNepouzitaAviza(Objednavka As clsObjednavka) As DataTable
        Dim SQL As New System.Text.StringBuilder
        SQL.AppendLine("SELECT *")
        SQL.AppendLine("FROM Aviza")
        SQL.AppendLine("WHERE IDDokladyKonecny IS NULL AND IDObjednavky=" & common.clsSQLDatabase.NotNull(Objednavka.ID))
        Return RemoteDB.SQL(SQL.ToString)
    End Function

    ''' <summary>
    ''' Cancels an advice by setting both document links to -1, then inserting a counter-advice with
    ''' the negated amount. The counter-advice is copied after the UPDATE, so it inherits the -1
    ''' links and is likewise treated as used. Afterwards all advices of the order are reloaded into
    ''' the shared table so that cached objects see both rows.
    ''' </summary>
    Friend Shared Sub StornujAvizo(Avizo As clsAvizo)
        Dim SQL As New System.Text.StringBuilder

        Dim IDUzivatel As Integer = Jadro.PrihlasenyUzivatel.ID

        SQL.AppendLine("DECLARE @IDAviza INT = " & Avizo.ID)
        SQL.AppendLine("DECLARE @IDUzivatel INT =" & IDUzivatel)
        SQL.AppendLine("")
        SQL.AppendLine("UPDATE Aviza ")
        SQL.AppendLine("SET IDDokladyNaPlatbu = -1, IDDokladyKonecny = -1, Zmeneno = GETDATE(), Zmenil = @IDUzivatel")
        SQL.AppendLine("WHERE ID =  @IDAviza")
        SQL.AppendLine("")
        SQL.AppendLine("INSERT INTO Aviza(Castka, Datum, IDObjednavky, IDDokladyNaPlatbu, IDDokladyKonecny, IDUzivateleVlozil, Vlozeno, Zmenil, Zmeneno)")
        SQL.AppendLine("SELECT -Castka, GETDATE(), IDObjednavky, IDDokladyNaPlatbu, IDDokladyKonecny, @IDUzivatel, GETDATE(), @IDUzivatel, GETDATE()")
        SQL.AppendLine("FROM Aviza")
        SQL.AppendLine("WHERE ID =  @IDAviza")

        SQL.AppendLine("")
        SQL.AppendLine("SELECT * FROM Aviza")
        SQL.AppendLine("WHERE IDObjednavky = " & common.clsSQLDatabase.NotNull(Avizo.Objednavka.ID))

        Dim Ret As DataTable = RemoteDB.SQL(SQL.ToString)

        common.TableBasedCollection(Of clsAvizo, Integer).UpdateSharedTable(Ret)
    End Sub

    ''' <summary>
    ''' Returns the cached entry only when exactly one row matches the pair. Zero or several matches
    ''' give Nothing.
    ''' </summary>
    Public Shared Function DejDojezdnost(CastObce As clsCastObce, Misto As clsDojezdnostiMisto) As clsDojezdnost
        Dim Data As DataTable = RemoteDB.SQL("SELECT ID FROM Dojezdnosti WHERE IDCastiObce=" & common.clsSQLDatabase.NotNull(CastObce.ID) & " AND IDDojezdnostiMista=" & common.clsSQLDatabase.NotNull(Misto.ID))
        If Data IsNot Nothing AndAlso Data.Rows.Count = 1 Then Return common.TableBasedCollection(Of clsDojezdnost, Integer).GetItem(CInt(Data.Rows(0)("ID"))) Else Return Nothing
    End Function

    Friend Shared Sub UlozDojezdnost(CastObce As clsCastObce, Misto As clsDojezdnostiMisto, Minuty As Integer, Body As Integer)
        Dim SQL As New System.Text.StringBuilder
        SQL.AppendLine("DECLARE @ID as INT")
        SQL.AppendLine("SELECT @ID=ID FROM Dojezdnosti WHERE IDCastiObce=" & common.clsSQLDatabase.NotNull(CastObce.ID) & " AND IDDojezdnostiMista=" & common.clsSQLDatabase.NotNull(Misto.ID))
        SQL.AppendLine("IF (@ID IS NULL)")
        SQL.AppendLine("   INSERT INTO Dojezdnosti (IDCastiObce, IDDojezdnostiMista, PocetMinut, Body, Zmenil, Zmeneno)")
        SQL.AppendLine("   VALUES (" & common.clsSQLDatabase.NotNull(CastObce.ID) & "," & common.clsSQLDatabase.NotNull(Misto.ID) & "," & common.clsSQLDatabase.NotNull(Minuty) & "," & common.clsSQLDatabase.NotNull(Body) & "," & Logged & ",GetDate())")
        SQL.AppendLine("ELSE")
        SQL.AppendLine("   UPDATE Dojezdnosti")
        SQL.AppendLine("   SET PocetMinut=" & common.clsSQLDatabase.NotNull(Minuty) & ",Body=" & common.clsSQLDatabase.NotNull(Body) & ", Zmenil=" & Logged & ", Zmeneno=GetDate()")
        SQL.AppendLine("   WHERE ID=@ID AND (PocetMinut<>" & common.clsSQLDatabase.NotNull(Minuty) & " OR Body<>" & common.clsSQLDatabase.NotNull(Body) & ")")
        RemoteDB.SQL(SQL.ToString)
    End Sub

    Private Shared Function VytvorDokladCore(Params As ParametryDokladu) As String
        Dim SQL As New System.Text.StringBuilder

        If Params.IDUzivateleVlozil Is Nothing Then
            Params.IDUzivateleVlozil = Logged
        End If
        If Params.IDUzivateleVystavil Is Nothing Then
            Params.IDUzivateleVystavil = Params.IDUzivateleVlozil
        End If
        If Params.KodSystemu Is Nothing Then
            Params.KodSystemu = ""
        End If

        SQL.AppendLine("DECLARE @TypDokladu AS SMALLINT")
        SQL.AppendLine("DECLARE @IDUzivateleVystavil AS SMALLINT")
        ' Assigning a longer system code to the CHAR(10) variable keeps only its first ten
        ' characters.
        SQL.AppendLine("DECLARE @KS AS CHAR(10)")
        SQL.AppendLine("DECLARE @IDDoklady as INT")

        SQL.AppendLine("SELECT @TypDokladu=" & common.clsSQLDatabase.NotNull(CType(Params.TypDokladu, Byte)) & ", @IDUzivateleVystavil=" & common.clsSQLDatabase.NotNull(Params.IDUzivateleVystavil) & ", ")
        SQL.AppendLine("@KS=" & common.clsSQLDatabase.NotNull(Params.KodSystemu))
        SQL.AppendLine("EXEC @IDDoklady=dbo.VystavDoklad @TypDokladu, " & Params.GuidListTable & ", @IDUzivateleVystavil, @KS")

        Return SQL.ToString
    End Function

    Friend Shared Function VytvorDDKlienta(Params As ParametryDokladu, Klient As clsKlient, DatumOd As Date, DatumDo As Date) As Integer?
        Dim SQL As New System.Text.StringBuilder

        Params.GuidListTable = "@IDCka"
        Params.TypDokladu = TypyDokladu.DanovyDokladVPredpisu
        SQL.AppendLine("DECLARE @IDCka as dbo.GuidList")
        SQL.AppendLine("INSERT INTO @IDCka (ID)")
        SQL.AppendLine("SELECT ID FROM Pohledavky ")
        SQL.AppendLine("WHERE IDKlienti=" & common.clsSQLDatabase.NotNull(Klient.ID) & " ")
        SQL.AppendLine("   AND DUZP BETWEEN " & common.clsSQLDatabase.NotNull(DatumOd) & " AND " & common.clsSQLDatabase.NotNull(DatumDo))

        SQL.AppendLine(VytvorDokladCore(Params))
        SQL.AppendLine("UPDATE Doklady ")
        SQL.AppendLine("SET IDKlienti=" & common.clsSQLDatabase.NotNull(Klient.ID) & ", Zmenil=" & common.clsSQLDatabase.NotNull(Params.IDUzivateleVlozil) & ", Zmeneno=GetDate()")
        SQL.AppendLine("WHERE ID=@IDDoklady")
        SQL.AppendLine("SELECT @IDDoklady")

        Dim Data As DataTable = RemoteDB.SQL(SQL.ToString)
        If Data.Rows.Count = 1 Then
            Dim ID As Object = Data.Rows(0)(0)
            If IsDBNull(ID) OrElse CInt(ID) <= 0 Then Return Nothing Else Return CInt(ID)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' When a payment is given, a receipt document is first created in its own call with fresh
    ''' parameters. The payment is then force-reloaded, so Platba.Doklad reflects that receipt, and
    ''' its ID goes into IDDokladyPlatba. The listed claim IDs are inserted one by one, and a
    ''' Nothing list issues the document over an empty list.
    ''' </summary>
    Friend Shared Function VytvorDDKlienta(Params As ParametryDokladu, Klient As clsKlient, IDPohledavky As List(Of Guid), Platba As clsPlatba, ProKoho As String) As Integer?
        If Platba IsNot Nothing Then
            Dim ParamPD As New ParametryDokladu
            Dim IDPD As Integer? = VytvorPrijmovyPokladniDoklad(ParamPD, Platba)
            If IDPD.HasValue Then Platba.ReloadMeNasilne()
        End If

        Dim SQL As New System.Text.StringBuilder

        Params.GuidListTable = "@IDCka"
        Params.TypDokladu = TypyDokladu.DanovyDokladVPredpisu
        SQL.AppendLine("DECLARE @IDCka as dbo.GuidList")
        SQL.AppendLine("DECLARE @IDProKoho AS int")
        If IDPohledavky IsNot Nothing Then
            For i As Integer = 0 To IDPohledavky.Count - 1
                SQL.AppendLine("INSERT INTO @IDCka VALUES(" & common.clsSQLDatabase.NotNull(IDPohledavky(i)) & ")")
            Next i
        End If

        SQL.AppendLine(VytvorDokladCore(Params))

        ' Without a ProKoho text, @IDProKoho stays NULL, and the UPDATE below sets
        ' IDDokladyProKoho to NULL.
        If ProKoho IsNot Nothing AndAlso ProKoho <> "" Then
            SQL.AppendLine("INSERT INTO DokladyProKoho(ProKoho)")
            SQL.AppendLine("VALUES(" & common.clsSQLDatabase.NotNull(ProKoho) & ")")
            SQL.AppendLine("SELECT @IDProKoho = SCOPE_IDENTITY()")
        End If

        Dim IDPlatba As Integer = 0
        If Platba IsNot Nothing AndAlso Platba.Doklad IsNot Nothing Then IDPlatba = Platba.Doklad.ID
        SQL.AppendLine("UPDATE Doklady ")
        SQL.AppendLine("SET IDKlienti=" & common.clsSQLDatabase.NotNull(Klient.ID) & ",IDDokladyProKoho=@IDProKoho, IDDokladyPlatba=" & common.clsSQLDatabase.AllowNull(IDPlatba) & ", Zmenil=" & common.clsSQLDatabase.NotNull(Params.IDUzivateleVlozil) & ", Zmeneno=GetDate()")
        SQL.AppendLine("WHERE ID=@IDDoklady")
        SQL.AppendLine("SELECT @IDDoklady")

        Dim Data As DataTable = RemoteDB.SQL(SQL.ToString)
        If Data.Rows.Count = 1 Then
            Dim ID As Object = Data.Rows(0)(0)
            If IsDBNull(ID) OrElse CInt(ID) <= 0 Then Return Nothing Else Return CInt(ID)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' An empty ProKoho, which in VB also covers Nothing, clears the link. Any other text always
    ''' inserts a new DokladyProKoho row, even when the text matches the current one.
    ''' </summary>
    Friend Shared Sub VlozProKohoDoDokladu(Doklad As clsDoklad, ProKoho As String)
        Dim SQL As New System.Text.StringBuilder

        SQL.AppendLine("DECLARE @ID as INTEGER =" & common.clsSQLDatabase.NotNull(Doklad.ID))

        If ProKoho = "" Then
            SQL.AppendLine("UPDATE Doklady SET IDDokladyProKoho=NULL, Zmenil=" & common.clsSQLDatabase.NotNull(Logged) & ", Zmeneno=GetDate() WHERE ID=@ID")
        Else
            SQL.AppendLine("DECLARE @IDProKoho AS int")
            SQL.AppendLine("INSERT INTO DokladyProKoho(ProKoho)")
            SQL.AppendLine("VALUES(" & common.clsSQLDatabase.NotNull(ProKoho) & ")")
            SQL.AppendLine("SELECT @IDProKoho = SCOPE_IDENTITY()")
            SQL.AppendLine("UPDATE Doklady SET IDDokladyProKoho=@IDProKoho, Zmenil=" & common.clsSQLDatabase.NotNull(Logged) & ", Zmeneno=GetDate() WHERE ID=@ID")
        End If

        RemoteDB.SQL(SQL.ToString)
    End Sub

    ''' <summary>
    ''' Inside one transaction, this detaches the document from claims and advices. NULLIF clears
    ''' only the column that equals the document ID. For example, a claim with IDDokladyHotove 5 and
    ''' IDDokladyFaktura 8 keeps 8 when document 5 is detached. OUTPUT returns the changed rows as
    ''' two result sets, claims first, then advices.
    ''' </summary>
    Friend Shared Function ZrusNavaznostiNaDoklad(Doklad As clsDoklad) As DataSet
        Dim SQL As New System.Text.StringBuilder
        SQL.AppendLine("BEGIN TRAN")
        SQL.AppendLine("DECLARE @IDDokladu int=" & common.clsSQLDatabase.NotNull(Doklad.ID))
        SQL.AppendLine("DECLARE @IDUzivatele smallint=" & common.clsSQLDatabase.NotNull(Jadro.PrihlasenyUzivatel.ID))
        SQL.AppendLine("UPDATE Pohledavky")
        SQL.AppendLine("SET IDDokladyHotove=NULLIF(IDDokladyHotove,@IDDokladu),IDDokladyFaktura=NULLIF(IDDokladyFaktura,@IDDokladu),Zmenil=@IDUzivatele,Zmeneno=GetDate()")
        SQL.AppendLine("OUTPUT inserted.*")
        SQL.AppendLine("WHERE IDDokladyHotove=@IDDokladu OR IDDokladyFaktura=@IDDokladu")

        SQL.AppendLine("UPDATE Aviza")
        SQL.AppendLine("SET IDDokladyNaPlatbu=NULLIF(IDDokladyNaPlatbu,@IDDokladu),IDDokladyKonecny=NULLIF(IDDokladyKonecny,@IDDokladu),Zmeneno=GetDate(),Zmenil=@IDUzivatele")
        SQL.AppendLine("OUTPUT inserted.*")
        SQL.AppendLine("WHERE IDDokladyNaPlatbu=@IDDokladu OR IDDokladyKonecny=@IDDokladu")

        SQL.AppendLine("COMMIT TRAN")
        Return RemoteDB.SQLDS(SQL.ToString)
    End Function

End Class
