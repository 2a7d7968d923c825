Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Public Class StravovaniDB
    Inherits cz.solrovan.sys.DBBase

    ''' <summary>
    ''' Closes all open pickups of one site in a single remote batch wrapped in BEGIN TRAN and
    ''' COMMIT TRAN. It adds a closing header, groups the pickups into closing items, records the
    ''' menu components of each item, and links every pickup to its item. The batch ends by
    ''' returning the new closing row, which is then used to refresh the shared caches.
    ''' </summary>
    Friend Shared Sub VytvorUzaverkuOdberu(ByVal IDProvozy As Integer)
        Dim sb As New StringBuilder

        sb.AppendLine("BEGIN TRAN")
        sb.AppendLine("DECLARE @IDProvozy AS INT =" & clsSQLDatabase.NotNull(IDProvozy))
        sb.AppendLine("DECLARE @Logged AS INT =" & clsSQLDatabase.NotNull(Logged))
        ' The newest closing of this site sets the lower bound for the pickup search below. When
        ' the site has never been closed, the bound falls back to 1970, so every open pickup
        ' qualifies.
        sb.AppendLine("DECLARE @DatumPosledniUzaverky AS DATETIME =")
        sb.AppendLine(vbTab & "(SELECT TOP (1) Zadano")
        sb.AppendLine(vbTab & "FROM UzaverkyOdberu")
        sb.AppendLine(vbTab & "WHERE IDProvozy = @IDProvozy")
        sb.AppendLine(vbTab & "ORDER BY Zadano DESC)")
        sb.AppendLine("IF @DatumPosledniUzaverky IS NULL")
        sb.AppendLine("BEGIN")
        sb.AppendLine(vbTab & "SET @DatumPosledniUzaverky = convert(datetime,'1970-01-01',120)")
        sb.AppendLine("END")
        sb.AppendLine("INSERT INTO UzaverkyOdberu")
        sb.AppendLine("VALUES(@IDProvozy, @Logged, GETDATE(), @Logged, GETDATE())")
        ' SCOPE_IDENTITY gives the identity of the header row inserted just above. That ID is
        ' stamped on every pickup collected below.
        sb.AppendLine("DECLARE @IDUzaverkyOdberu AS INT = SCOPE_IDENTITY()")
        ' This one-row table is CROSS JOINed into the inserts, so every row written by this batch
        ' carries the same user and timestamp. Because the values are the same on every row, they
        ' do not split the grouping.
        sb.AppendLine("DECLARE @ZmenilZmeneno AS TABLE (Zmenil INT, Zmeneno DATETIME)")
        sb.AppendLine("INSERT INTO @ZmenilZmeneno")
        sb.AppendLine("VALUES(@Logged, GETDATE())")

        sb.AppendLine("DECLARE @SpojeneOdbery AS TABLE (ID INT IDENTITY(1,1) PRIMARY KEY, IDUzaverkyOdberu INT, IDOdbery UNIQUEIDENTIFIER, IDProdukty INT, IDTypyObjednavekStravovani INT, DenniDoba CHAR(1), DatumOdberu DATE, IDZdroje INT, SazbaDPH INT, Castka MONEY, Zmenil INT, Zmeneno DATETIME, IDPolozkyUzaverkyOdberu INT)")

        sb.AppendLine("INSERT INTO @SpojeneOdbery(IDOdbery, IDUzaverkyOdberu, IDProdukty, IDTypyObjednavekStravovani, DenniDoba, DatumOdberu, IDZdroje, SazbaDPH, Castka, Zmenil, Zmeneno)")
        ' Only pickups still listed in OdberyNeuzavrene for this site, and not cancelled, are
        ' collected. They must also fall no more than three days before the last closing.
        ' dbo.DejDenniDobu turns the pickup time into the one-character time-of-day code used as a
        ' grouping key.
        sb.AppendLine("SELECT OD.ID,  @IDUzaverkyOdberu ,IDProdukty, OS.IDTypyObjednavekStravovani, dbo.DejDenniDobu(DatumOdberu), DatumOdberu, IDZdroje, SazbaDPH, Castka, ZZ.Zmenil, ZZ.Zmeneno")
        sb.AppendLine("FROM Odbery OD INNER JOIN")
        sb.AppendLine(vbTab & "(SELECT *")
        sb.AppendLine(vbTab & "FROM OdberyNeuzavrene")
        sb.AppendLine(vbTab & "WHERE IDProvozy = @IDProvozy) ODN")
        sb.AppendLine(vbTab & "ON (OD.ID = ODN.ID) INNER JOIN")
        sb.AppendLine(vbTab & "(SELECT ID, IDTypyObjednavekStravovani")
        sb.AppendLine(vbTab & "FROM ObjednavkyStravovani) OS")
        sb.AppendLine(vbTab & "ON (OD.IDObjednavkyStravovani = OS.ID)")
        sb.AppendLine(vbTab & "CROSS JOIN @ZmenilZmeneno ZZ")
        sb.AppendLine("WHERE OD.DatumOdberu >= dateadd(d,-3,@DatumPosledniUzaverky) -- toto je jen optimalizace")
        sb.AppendLine(vbTab & "AND OD.Stornovano IS NULL")
        sb.AppendLine("ORDER BY OD.DatumOdberu, OD.IDProdukty")

        ' Collected pickups are removed from the open list inside the same transaction, so a later
        ' closing cannot collect them again.
        sb.AppendLine("DELETE FROM OdberyNeuzavrene")
        sb.AppendLine("WHERE ID IN (SELECT IDOdbery FROM @SpojeneOdbery)")

        ' The columns of this table variable must match PolozkyUzaverkyOdberu in count and order,
        ' because OUTPUT inserted.* copies whole rows into it, generated ID included.
        sb.AppendLine("DECLARE @PolozkyUzaverkyOdberu AS TABLE(ID INT, IDUzaverkyOdberu INT, IDProdukty INT, IDTypyObjednavkyStravovani INT, DenniDoba CHAR(1), IDZdroje INT, SazbaDPH INT, Mnozstvi INT, CelkovaCena MONEY, DatumOdberu DATE, Zmenil INT, Zmeneno DATETIME)")
        sb.AppendLine("INSERT INTO PolozkyUzaverkyOdberu(IDUzaverkyOdberu, IDProdukty, IDTypyObjednavekStravovani, DenniDoba, IDZdroje, SazbaDPH, Mnozstvi, CelkovaCena, DatumOdberu, Zmenil, Zmeneno)")
        sb.AppendLine("OUTPUT inserted.* INTO @PolozkyUzaverkyOdberu")

        ' Each item is one group: product, order type, time of day, date, source and VAT rate.
        ' Mnozstvi counts the pickups in the group and CelkovaCena sums their amounts. For
        ' example, three pickups of one product on one day at 40 each give Mnozstvi 3 and
        ' CelkovaCena 120.
        sb.AppendLine("SELECT IDUzaverkyOdberu, IDProdukty, IDTypyObjednavekStravovani, DenniDoba, IDZdroje, SazbaDPH, COUNT(IDProdukty) AS Mnozstvi, SUM(Castka) AS CelkovaCena, DatumOdberu, Zmenil, Zmeneno")
        sb.AppendLine("FROM @SpojeneOdbery")
        sb.AppendLine("GROUP BY IDUzaverkyOdberu, IDProdukty, IDTypyObjednavekStravovani, DenniDoba, DatumOdberu, IDZdroje, SazbaDPH, Zmenil, Zmeneno")

        ' The new item IDs are written back to the collected pickups by joining on the same keys
        ' that formed the groups.
        sb.AppendLine("UPDATE SO")
        sb.AppendLine("SET IDPolozkyUzaverkyOdberu=PU.ID")
        sb.AppendLine("FROM @SpojeneOdbery SO")
        sb.AppendLine("INNER JOIN @PolozkyUzaverkyOdberu PU ON PU.IDProdukty=SO.IDProdukty AND PU.IDTypyObjednavkyStravovani=SO.IDTypyObjednavekStravovani")
        sb.AppendLine(vbTab & "AND PU.DenniDoba=SO.DenniDoba AND PU.DatumOdberu=SO.DatumOdberu AND PU.IDZdroje=SO.IDZdroje AND PU.SazbaDPH=SO.SazbaDPH")

        sb.AppendLine("INSERT INTO SlozenePolozkyUzaverky")
        ' For each closing item, this counts how many times each component product appears in the
        ' SlozeneVydeje rows of the item's pickups.
        sb.AppendLine("SELECT SO.IDPolozkyUzaverkyOdberu, SV.IDProdukty, COUNT(*) AS Mnozstvi, MAX(ZZ.Zmenil) AS Zmenil, MAX(ZZ.Zmeneno) AS Zmeneno")
        sb.AppendLine("FROM (SELECT IDOdbery, IDProdukty AS IDMenu, DenniDoba, DatumOdberu, IDZdroje, SazbaDPH, Castka, IDPolozkyUzaverkyOdberu")
        sb.AppendLine(vbTab & "FROM @SpojeneOdbery) SO")
        sb.AppendLine(vbTab & "INNER JOIN")
        sb.AppendLine(vbTab & "(SELECT IDOdbery, IDProdukty")
        sb.AppendLine(vbTab & "FROM SlozeneVydeje) SV")
        sb.AppendLine(vbTab & "ON(SO.IDOdbery = SV.IDOdbery)")
        sb.AppendLine(vbTab & "CROSS JOIN @ZmenilZmeneno ZZ")
        sb.AppendLine("GROUP BY SO.IDPolozkyUzaverkyOdberu, SV.IDProdukty, SO.DenniDoba, SO.DatumOdberu, SO.IDZdroje, SO.SazbaDPH")

        ' Each pickup row now points at its closing item, and its change stamp is updated.
        sb.AppendLine("UPDATE O")
        sb.AppendLine("SET IDPolozkyUzaverkyOdberu = SO.IDPolozkyUzaverkyOdberu, Zmenil = @Logged, Zmeneno=GetDate()")
        sb.AppendLine("FROM Odbery O")
        sb.AppendLine("INNER JOIN @SpojeneOdbery SO ON SO.IDOdbery=O.ID")

        ' The load command for closings, limited to the new ID, makes the batch return the freshly
        ' created header as its result table.
        sb.AppendLine(TableBasedCollection(Of clsUzaverkaOdberu, Integer).LoadCommandForAllMembers() & " AND ID = @IDUzaverkyOdberu")

        sb.AppendLine("COMMIT TRAN")

        Dim dt As DataTable = mRemoteDB.SQL(sb.ToString)

        ' The closing cache is refreshed from the returned row. The item cache is refreshed
        ' without arguments. Neither is touched when nothing comes back.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            TableBasedCollection(Of clsUzaverkaOdberu, Integer).UpdateSharedTable(dt)
            TableBasedCollection(Of clsPolozkaUzaverkyOdberu, Integer).UpdateSharedTable()
        End If
    End Sub

    Friend Shared Function DejNastaveniVydejeUzivatele(ByVal IDUzivatele As Integer) As Integer?
        Dim sb As New StringBuilder

        ' Looks up the local display settings row for the user. The result is that row's ID, or an
        ' empty Integer? when the user has none.
        sb.AppendLine("DECLARE @IDUzivatel SMALLINT =" & clsSQLDatabase.NotNull(IDUzivatele))
        sb.AppendLine("")
        sb.AppendLine("SELECT ID FROM LOCNastaveniVydeju WHERE IDLOCUzivatele=@IDUzivatel")
        Dim dt As DataTable = LocalDB.SQL(sb.ToString)

        Return If(dt.Rows.Count > 0, CInt(dt.Rows(0)(0)), New Integer?)
    End Function


    ''' <summary>
    ''' Vrací karty z lokální databáze
    ''' </summary>
    ''' <param name="CisloKarty"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function DejKartuPodleCislaKarty(ByVal CisloKarty As String) As DataTable
        Dim sb As New StringBuilder

        ' The appended text begins with AND, so it extends the condition of the load command.
        ' Spaces are stripped from the stored card numbers, the input is matched as a prefix, and
        ' CZECH_CI_AI ignores case and accents. For example, input 1234 matches a stored "12 34
        ' 56". Single quotes in the input are doubled.
        sb.AppendLine(TableBasedCollection(Of clsLOCKarta, Integer).LoadCommandForAllMembers() & "AND REPLACE(CisloKarty,' ','') LIKE '" & Replace(CisloKarty, "'", "''") & "%' COLLATE CZECH_CI_AI")
        Return LocalDB.SQL(sb.ToString)
    End Function


    Public Shared Function DejSplatnyDluhKlienta(ByVal Klient As clsLOCKlient) As Decimal?
        Dim catalog As String = sys.clsPripojeni.ActualSystemCatalog
        Dim sb As New StringBuilder
        ' The view is read through the system catalog by name. The result is the SplatnyDluh
        ' column of the client's row, or an empty Decimal? when the client has no row.
        sb.AppendLine("SELECT * FROM " & catalog & ".dbo.CelkoveDluhyKlientu WHERE ID = " & clsSQLDatabase.NotNull(Klient.ID))
        Dim dt As New DataTable
        dt = RemoteDB.SQL(sb.ToString)
        Return If(dt.Rows.Count > 0, CDec(dt.Rows(0)("SplatnyDluh")), New Decimal?)
    End Function


    Public Shared Function DejJidlaNaVyber(ByVal IDStanice As Integer) As DataTable
        Try
            Dim sb As New StringBuilder
            ' Lists the products offered at the given station, with the product name joined from
            ' Produkty. Any exception is logged and Nothing is returned.
            sb.AppendLine("SELECT PPV.ID, PPV.IDProdukty, P.Nazev FROM ProduktyProVydej PPV")
            sb.AppendLine("   JOIN Produkty P ON PPV.IDProdukty=P.ID")
            sb.AppendLine("WHERE IDStanice = " & IDStanice)
            Return RemoteDB.SQL(sb.ToString)
        Catch ex As Exception
            clsLogError.LogError(ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function DejJmenoKlienta(ByVal ChipNr As String) As String
        Try
            Dim sb As New StringBuilder
            ' The chip number is trimmed and single quotes are doubled before matching. Only the
            ' first matching row is used. The full name is built as first name, a space, then
            ' surname.
            sb.AppendLine("Select K.Jmeno + ' ' + K.Prijmeni AS CeleJmeno FROM [" & clsPripojeni.ActualSystemCatalog & "].[dbo].[Klienti] K")
            sb.AppendLine("   JOIN [" & clsPripojeni.ActualSystemCatalog & "].[dbo].[Karty] Ka ON K.ID=Ka.IDKlienti")
            sb.AppendLine("WHERE Ka.CisloCipu='" & ChipNr.Trim.Replace("'", "''") & "'")
            Dim data As DataTable = RemoteDB.SQL(sb.ToString)
            If data Is Nothing OrElse data.Rows.Count < 1 Then
                Return Nothing
            End If
            Return data.Rows(0)(0)
        Catch ex As Exception
            clsLogError.LogError(ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function DejIDSprizneneStanice(ByVal IDStanice As Integer) As String
        Try
            Dim sb As New StringBuilder
            ' ISNULL maps a station with no linked kitchen station to -1, and the line below turns
            ' -1 into Nothing. So the caller gets Nothing when the link is empty, when no row
            ' exists, or when an error was logged.
            sb.AppendLine("SELECT ISNULL(IDStaniceKuch,-1) FROM StaniceProVydej")
            sb.AppendLine("WHERE IDStanice=" & IDStanice)
            Dim data As DataTable = RemoteDB.SQL(sb.ToString)
            If data Is Nothing OrElse data.Rows.Count < 1 Then
                Return Nothing
            End If
            Return If(data.Rows(0)(0) = -1, Nothing, data.Rows(0)(0))
        Catch ex As Exception
            clsLogError.LogError(ex)
            Return Nothing
        End Try
    End Function
    Public Shared Function DejTypStanice(ByVal IDStanice As Integer) As String
        Try
            Dim sb As New StringBuilder
            sb.AppendLine("SELECT Typ FROM StaniceProVydej")
            sb.AppendLine("WHERE IDStanice=" & IDStanice)
            Dim data As DataTable = RemoteDB.SQL(sb.ToString)
            If data Is Nothing OrElse data.Rows.Count < 1 Then
                ' A station with no row is reported as type "N". Nothing is returned only when an
                ' exception has been logged.
                Return "N"
            End If
            Return data.Rows(0)(0)
        Catch ex As Exception
            clsLogError.LogError(ex)
            Return Nothing
        End Try
    End Function
    Public Shared Sub LogProVydej(ByVal msg As String)
        Dim sb As New StringBuilder
        sb.AppendLine("INSERT LogProVydej (Cas, Zprava) VALUES")
        ' Single quotes in the message are doubled so it stays inside one T-SQL string literal.
        sb.AppendLine("   (GETDATE(), '" & Replace(msg, "'", "''") & "')")
        RemoteDB.SQL(sb.ToString)
    End Sub

    ''' <summary>
    ''' Načte celou tabulku VypočteneCeny v požadovaném čase
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Function DejTabulkuVypoctenychCenKData(ByVal Datum As DateTime) As DataTable
        Dim sb As New StringBuilder
        sb.AppendLine("DECLARE @Datum DATE = " & clsSQLDatabase.NotNull(Datum))
        sb.AppendLine("")
        ' For each product, price list and site, the inner query finds the latest PlatiOd on or
        ' before the date among rows that are not cancelled, and the join brings back that row.
        ' For example, with prices valid from day 1 and day 10, a request for day 7 returns the
        ' day 1 price.
        sb.AppendLine("SELECT VC.ID, VC.IDProvozy, VC.IDProdukty, VC.IDCeniky, VC.CastkaHotove, VC.CastkaFaktura")
        sb.AppendLine("FROM VypocteneCeny as VC")
        sb.AppendLine("INNER JOIN (SELECT IDProdukty, IDCeniky, IDProvozy,  MAX(PlatiOd) AS PlatiOd FROM VypocteneCeny")
        sb.AppendLine("           WHERE PlatiOd<=@Datum AND Zruseno IS NULL")
        sb.AppendLine("           GROUP BY IDProdukty, IDCeniky, IDProvozy) AS VC2 ON VC2.IDProdukty = VC.IDProdukty AND VC2.IDProvozy = VC.IDProvozy AND VC2.IDCeniky = VC.IDCeniky AND VC2.PlatiOd = VC.PlatiOd ")
        sb.AppendLine("WHERE VC.Zruseno IS NULL")
        sb.AppendLine("")
        Return RemoteDB.SQL(sb.ToString)
    End Function

    ''' <summary>
    ''' Ceniky goes inside IN ( ... ) as it stands, so it must be a comma-separated list of price
    ''' list IDs.
    ''' </summary>
    Friend Shared Function DejCenyProduktuProCeniky(ByVal IDProduktu As Integer, ByVal Ceniky As String, ByVal Datum As DateTime, ByVal IDProvozy As Integer) As DataTable
        Dim sb As New StringBuilder
        sb.AppendLine("DECLARE @Datum as DATE = " & clsSQLDatabase.NotNull(Datum))
        sb.AppendLine("DECLARE @IDProvozy as INT =" & clsSQLDatabase.NotNull(IDProvozy))
        sb.AppendLine("DECLARE @IDProdukty as INT = " & clsSQLDatabase.NotNull(IDProduktu))
        sb.AppendLine("")
        sb.AppendLine("SELECT VC.*")
        sb.AppendLine("FROM VypocteneCeny VC")
        sb.AppendLine("INNER JOIN")
        ' The innermost query picks the latest valid date per price list. This middle level then
        ' takes the largest order type among rows on that date, so each price list yields one row
        ' even when several order types share the date. The rows are sorted by price list
        ' abbreviation.
        sb.AppendLine("(SELECT VC.IDCeniky, VC.IDProdukty, VC.IDProvozy ,MAX(VC.PlatiOd) AS PlatiOd, MAX(VC.IDTypyObjednavekStravovani) AS IDTypyObjednavekStravovani  FROM")
        sb.AppendLine("VypocteneCeny VC")
        sb.AppendLine("INNER JOIN (SELECT IDProdukty, IDCeniky, IDProvozy, MAX(PlatiOd) as PlatiOd FROM VypocteneCeny")
        sb.AppendLine("               WHERE IDProdukty = @IDProdukty AND IDProvozy = @IDProvozy AND PlatiOd <= @Datum AND Zruseno IS NULL")
        sb.AppendLine("               GROUP BY IDProdukty, IDProvozy, IDCeniky) AS VC1")
        sb.AppendLine("               ON   VC.IDProdukty = VC1.IDProdukty AND VC1.IDProvozy = VC.IDProvozy AND VC1.IDCeniky = VC.IDCeniky AND VC1.PlatiOd = VC.PlatiOd AND VC.Zruseno IS NULL")
        sb.AppendLine("WHERE VC.Zruseno IS NULL")
        sb.AppendLine("AND VC.IDCeniky IN ( " & Ceniky & ")")
        sb.AppendLine("GROUP BY VC.IDCeniky, VC.IDProdukty, VC.IDProvozy) AS VC1 ON VC.IDProdukty = VC1.IDProdukty AND VC1.IDProvozy = VC.IDProvozy AND VC1.IDCeniky = VC.IDCeniky AND VC1.PlatiOd = VC.PlatiOd AND VC.IDTypyObjednavekStravovani = VC1.IDTypyObjednavekStravovani AND VC.Zruseno IS NULL")
        sb.AppendLine("INNER JOIN Ceniky C ON C.ID = VC.IDCeniky")
        sb.AppendLine("ORDER BY C.Zkratka")
        sb.AppendLine("")
        sb.AppendLine("")
        Return RemoteDB.SQL(sb.ToString)
    End Function

    ''' <summary>
    ''' Testuje vzorec na MSSQL DB
    ''' </summary>
    ''' <param name="vzorec1"></param>
    ''' <param name="vzorec2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function TestVzorcu(ByVal vzorec1 As String, ByVal vzorec2 As String) As Boolean
        Try
            Dim sb As New StringBuilder
            ' Zaokrouhlit in a formula is mapped to the database function dbo.cf_Zao1, so the
            ' formula can be run as plain T-SQL.
            vzorec1 = vzorec1.Replace("Zaokrouhlit", "dbo.cf_Zao1")
            vzorec2 = vzorec2.Replace("Zaokrouhlit", "dbo.cf_Zao1")
            sb.AppendLine("SELECT (" & vzorec1 & ")")
            sb.AppendLine("SELECT (" & vzorec2 & ")")
            ' Each formula runs as its own SELECT, so the DataSet holds two tables. The result is
            ' True only when both first values are numeric. Errors from the server reach the
            ' caller through the rethrow below.
            Dim ds As DataSet = RemoteDB.SQLDS(sb.ToString, New clsSQLDatabase.QueryParams)


            Return IsNumeric(ds.Tables(0).Rows(0)(0)) And IsNumeric(ds.Tables(1).Rows(0)(0))

        Catch ex As Exception
            Throw
        End Try
    End Function

    Friend Shared Function JePouzitVzorec(ByVal Vzorec As clsVzorec) As Boolean
        Dim sb As New StringBuilder
        ' The formula counts as used while at least one price assignment that is not cancelled
        ' refers to it.
        sb.AppendLine("SELECT *")
        sb.AppendLine("FROM VzorceCen")
        sb.AppendLine("WHERE Zruseno IS NULL AND IDVzorce =" & clsSQLDatabase.NotNull(Vzorec.ID))

        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        If dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Friend Shared Sub HromadneUlozeniZmenVzorcuCen(ByVal NaplneniTabulkyZmeny As String, ByVal Datum As Date)

        Dim sb As New StringBuilder

        sb.AppendLine("BEGIN TRAN")
        ' This text must declare and fill @Zrusene with IDCeniky and IDProdukty. It must also
        ' declare and fill @Zmeny with IDCeniky, IDProdukty and IDVzorce, because all three
        ' statements below read from them.
        sb.AppendLine(NaplneniTabulkyZmeny)
        sb.AppendLine("DECLARE @Datum as DATE=" & clsSQLDatabase.NotNull(Datum))
        sb.AppendLine("DECLARE @Logged as SMALLINT =" & clsSQLDatabase.NotNull(Logged))
        ' Every assignment of each product and price-list pair listed in @Zrusene is marked as
        ' cancelled.
        sb.AppendLine("UPDATE VzorceCen")
        sb.AppendLine("SET Zruseno=GETDATE(), IDUzivateleZrusil = @Logged, Zmeneno=GETDATE(), Zmenil=@Logged")
        sb.AppendLine("FROM VzorceCen VC")
        sb.AppendLine("INNER JOIN (SELECT IDCeniky, IDProdukty FROM @Zrusene ) Z ON Z.IDCeniky=VC.IDCeniky AND Z.IDProdukty=VC.IDProdukty")

        ' For changed pairs, only an assignment starting exactly on @Datum is cancelled. Saving
        ' the same pair twice for one day therefore replaces the earlier row rather than leaving
        ' two rows valid from that date.
        sb.AppendLine("UPDATE VzorceCen")
        sb.AppendLine("SET Zruseno=GETDATE(), IDUzivateleZrusil = @Logged, Zmeneno=GETDATE(), Zmenil=@Logged")
        sb.AppendLine("FROM VzorceCen VC")
        sb.AppendLine("INNER JOIN (SELECT DISTINCT IDCeniky, IDProdukty, @Datum  as Datum FROM @Zmeny ) Z ON Z.IDCeniky=VC.IDCeniky AND Z.IDProdukty=VC.IDProdukty AND Z.Datum=VC.PlatiOd ")

        ' The new assignments are inserted as valid from @Datum. DISTINCT collapses repeated rows
        ' in @Zmeny.
        sb.AppendLine("INSERT INTO VzorceCen (IDProdukty, IDCeniky, PlatiOd, IDVzorce, Zmeneno, Zmenil )")
        sb.AppendLine("SELECT IDProdukty, IDCeniky, Datum, IDVzorce, GETDATE(), @Logged ")
        sb.AppendLine("FROM (SELECT DISTINCT IDProdukty, IDCeniky, @Datum as Datum, IDVzorce FROM @Zmeny ) Z ")

        sb.AppendLine("COMMIT TRAN")


        RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams)
    End Sub

    Friend Shared Sub OdstranZHistorie(ByVal VzorecCeny As clsVzorecCeny)
        Dim sb As New StringBuilder

        ' OUTPUT inserted.ID on an UPDATE collects the IDs of the rows just cancelled. The reload
        ' on the last line of the batch returns those rows with Zruseno now set.
        sb.AppendLine("DECLARE @Zmeny TABLE (ID INT) ")
        sb.AppendLine("UPDATE VzorceCen ")
        ' Only the active row matching price list, product, formula and start date is cancelled.
        sb.AppendLine("SET IDUzivateleZrusil =" & clsSQLDatabase.NotNull(Logged) & ", Zruseno = GETDATE(), Zmenil =" & clsSQLDatabase.NotNull(Logged) & ", Zmeneno = GETDATE() ")
        sb.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        sb.AppendLine("WHERE IDCeniky =" & clsSQLDatabase.NotNull(VzorecCeny.Cenik.ID))
        sb.AppendLine("   AND IDProdukty =" & clsSQLDatabase.NotNull(VzorecCeny.Produkt.ID))
        sb.AppendLine("   AND IDVzorce =" & clsSQLDatabase.NotNull(VzorecCeny.Vzorec.ID))
        sb.AppendLine("   AND PlatiOd =" & clsSQLDatabase.NotNull(VzorecCeny.PlatiOd))
        sb.AppendLine("   AND Zruseno IS NULL")
        sb.AppendLine(TableBasedCollection(Of clsVzorecCeny, Integer).LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM @Zmeny)")

        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)


        ' The returned rows replace their cached copies, so the shared collection reflects the
        ' cancellation.
        TableBasedCollection(Of clsVzorecCeny, Integer).UpdateSharedTable(dt)

    End Sub
    ''' <summary>
    ''' Kopíruje vzorce za cenami z jednoho produktu na druhý.
    ''' </summary>
    ''' <param name="SourceID"></param>
    ''' <param name="TargetID"></param>
    ''' <remarks></remarks>
    Friend Shared Sub VzorceCenKopirujProduktu(SourceID As Integer, TargetID As Integer)
        Dim sb As New StringBuilder

        sb.AppendLine("BEGIN TRAN")
        sb.AppendLine("DECLARE @Logged as SMALLINT =" & clsSQLDatabase.NotNull(Logged))
        ' All active assignments of the target product are cancelled first. Then the source's
        ' active assignments are copied with the same price list, formula and PlatiOd. Both steps
        ' run in one transaction, so the target is never left half-copied.
        sb.AppendLine("UPDATE VzorceCen")
        sb.AppendLine("SET Zruseno=GETDATE(), IDUzivateleZrusil = @Logged, Zmeneno=GETDATE(), Zmenil=@Logged")
        sb.AppendLine("WHERE Zruseno IS NULL AND IDProdukty=" & clsSQLDatabase.NotNull(TargetID) & ";")
        sb.AppendLine("INSERT INTO VzorceCen (IDProdukty, IDCeniky, IDVzorce, PlatiOd, Zmenil, Zmeneno)")
        sb.AppendLine("SELECT " & clsSQLDatabase.NotNull(TargetID) & ", IDCeniky, IDVzorce, PlatiOd, @Logged, GETDATE()")
        sb.AppendLine("FROM VzorceCen")
        sb.AppendLine("WHERE Zruseno IS NULL AND IDProdukty=" & clsSQLDatabase.NotNull(SourceID))
        sb.AppendLine("COMMIT TRAN")

        RemoteDB.SQL(sb.ToString, New clsSQLDatabase.QueryParams)
    End Sub

    ''' <summary>
    ''' Kopíruje vzorce za cenami z jednoho produktu na druhý.
    ''' </summary>
    ''' <param name="Odkud"></param>
    ''' <param name="Kam"></param>
    ''' <remarks></remarks>
    Friend Shared Sub ZkopirovatZRadku2(Odkud As clsProdukt, Kam As clsProdukt)
        Dim sb As New StringBuilder
        sb.AppendLine("BEGIN TRAN")
        sb.AppendLine("DECLARE @Zmeny TABLE (ID INT)")
        sb.AppendLine("DECLARE @IDOdkud AS INT =" & clsSQLDatabase.NotNull(Odkud.ID))
        sb.AppendLine("DECLARE @IDKam AS INT =" & clsSQLDatabase.NotNull(Kam.ID))
        sb.AppendLine("DECLARE @Uzivatel AS INT =" & clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("DECLARE @Zkopiruj TABLE (ID INT, IDCeniky INT, IDVzorce INT, PlatiOd DATE)")
        ' The source rows are copied into @Zkopiruj before the target is changed. The loop below
        ' then reads from this copy.
        sb.AppendLine("INSERT INTO @Zkopiruj ")
        sb.AppendLine("   SELECT ID, IDCeniky, IDVzorce, PlatiOd ")
        sb.AppendLine("   FROM VzorceCen ")
        sb.AppendLine("   WHERE IDProdukty = @IDOdkud ")
        sb.AppendLine("       AND Zruseno IS NULL ")
        ' The IDs of the cancelled target rows go into @Zmeny. The IDs of the new copies are added
        ' in the loop, so the final reload refreshes both sets.
        sb.AppendLine("UPDATE VzorceCen ")
        sb.AppendLine("SET IDUzivateleZrusil = @Uzivatel, Zruseno = GETDATE(), Zmenil = @Uzivatel, Zmeneno = GETDATE() ")
        sb.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        sb.AppendLine("WHERE IDProdukty = @IDKam ")
        sb.AppendLine("   AND Zruseno IS NULL")
        ' The loop is bounded by the row count taken before the cursor opens, so it runs once per
        ' row in @Zkopiruj, and FETCH NEXT advances the cursor each time.
        sb.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @Zkopiruj) ")
        sb.AppendLine("DECLARE @Counter AS INT = 0 ")
        sb.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Zkopiruj ")
        sb.AppendLine("DECLARE @IDCeniky AS INT ")
        sb.AppendLine("DECLARE @IDVzorce AS INT ")
        sb.AppendLine("DECLARE @PlatiOd AS DATE ")
        sb.AppendLine("DECLARE @ID AS INT")
        sb.AppendLine("OPEN Kursor ")
        sb.AppendLine("WHILE(@Counter < @Length) ")
        sb.AppendLine("BEGIN ")
        sb.AppendLine("   FETCH NEXT FROM Kursor INTO @ID ")
        ' Each column of the current row is read from @Zkopiruj by its original ID.
        sb.AppendLine("   SET @IDCeniky = (SELECT IDCeniky FROM @Zkopiruj WHERE ID = @ID) ")
        sb.AppendLine("   SET @IDVzorce = (SELECT IDVzorce FROM @Zkopiruj WHERE ID = @ID) ")
        sb.AppendLine("   SET @PlatiOd = (SELECT PlatiOd FROM @Zkopiruj WHERE ID = @ID)")
        sb.AppendLine("   INSERT INTO VzorceCen(IDProdukty, IDCeniky, IDVzorce, PlatiOd, Zmenil, Zmeneno) ")
        sb.AppendLine("   OUTPUT inserted.ID INTO @Zmeny ")
        sb.AppendLine("   VALUES(@IDKam, @IDCeniky, @IDVzorce, @PlatiOd, @Uzivatel, GETDATE()) ")
        sb.AppendLine("   SET @Counter += 1 ")
        sb.AppendLine("END")
        sb.AppendLine("CLOSE Kursor")
        sb.AppendLine("COMMIT TRAN")
        ' Rows are reloaded after COMMIT TRAN, so the returned table holds the cancelled and the
        ' new assignments in their committed state.
        sb.AppendLine(TableBasedCollection(Of clsVzorecCeny, Integer).LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM @Zmeny)")

        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)

        ' The shared collection of price assignments is updated with the reloaded rows.
        TableBasedCollection(Of clsVzorecCeny, Integer).UpdateSharedTable(dt)
    End Sub

End Class
