' Builds one T-SQL batch that bills hotel stays up to an end date and returns it as text for the
' caller to run. The three overloads all reach the string-based builder; the Date overloads first
' turn the date into an SQL literal. The batch finds the unbilled periods of each matching stay
' and prices them. It then splits each amount between cash and invoice under the order's monthly
' limit and creates receivables and account transfers. Finally it writes billing records that keep
' those periods from being billed again.
Option Explicit On
Option Strict On
Option Compare Binary

Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Public Class HotelDB
    Inherits DBBase

#Region "Vyu"
    ''' <summary>
    ''' Konec is inserted verbatim as an SQL expression, and every later step treats it as an
    ''' exclusive upper bound. Where is pasted into two queries that both alias Ubytovani as U and
    ''' Skupiny as S, so the condition may use only those aliases. PredponaPromennych prefixes every
    ''' temp table and table variable, so two batches built with different prefixes can run in one
    ''' session without their names clashing.
    ''' </summary>
    Private Shared Function VyuctujUbytovaniDotaz(ByVal Where As String, ByVal Konec As String, ByVal Parametry As ParametryVyuctovani, ByVal PredponaPromennych As String) As String
        ' A missing parameter object becomes the defaults, so every later Parametry access can
        ' skip a null check.
        If Parametry Is Nothing Then Parametry = New ParametryVyuctovani
        ' Taken once, because the hotel catalog name is needed both as the current database and as
        ' the qualifier for hotel tables after the batch switches to the system catalog.
        Dim FirstCat = RemoteDB.InitCatalog
        Dim SQL As New Text.StringBuilder
        ' From here to the second USE, unqualified names resolve in the hotel catalog. After the
        ' later USE of the system catalog, unqualified names (Objednavky, Pohledavky, Konta)
        ' resolve there, and hotel tables must be written with [FirstCat].dbo.
        SQL.AppendLine("USE [" & clsPripojeni.ActualSystemCatalog & "]")
        SQL.AppendLine("DECLARE @" & PredponaPromennych & "Konec as DATE")
        SQL.AppendLine("SET @" & PredponaPromennych & "Konec=" & Konec)
        SQL.AppendLine("CREATE TABLE #" & PredponaPromennych & "Intervaly (ID INT, Zacatek DATE, Konec DATE, CastkaHotove MONEY NULL, CastkaFaktura MONEY NULL, ")
        SQL.AppendLine(vbTab & vbTab & "IDPohledavky UNIQUEIDENTIFIER NOT NULL DEFAULT(NewID()),")
        SQL.AppendLine(vbTab & vbTab & "IDPlatce INT, IDZdroje INT, IDProvozy SMALLINT, IDObjednavky INT, IDkSazbyDPH char(1), Splatnost DATE NULL)")
        SQL.AppendLine("CREATE TABLE #" & PredponaPromennych & "Ubyt (ID INT)")
        SQL.AppendLine("USE [" & FirstCat & "]")

        ' The due day of month comes from a setting and falls back to 1 when the setting is
        ' missing.
        Dim Den As Integer
        If clsParametr.Hotel.VyuctovaniDenVMesici Is Nothing = False Then
            Den = clsParametr.Hotel.VyuctovaniDenVMesici.Hodnota
        Else
            Den = 1
        End If

        ' The month choice defaults to Nasledujici when no setting exists.
        Dim Mesic As clsVyuctovaniUbytovani.MesicVyuctovani
        If clsParametr.Hotel.VyuctovaniMesic Is Nothing = False Then
            Mesic = CType(clsParametr.Hotel.VyuctovaniMesic.Hodnota, clsVyuctovaniUbytovani.MesicVyuctovani)
        Else
            Mesic = clsVyuctovaniUbytovani.MesicVyuctovani.Nasledujici
        End If
        ' The offset is added in whole months to a date that already lies in the month of the
        ' interval end: Nasledujici gives 0, Dalsi gives +1 and Aktualni gives -1.
        Dim MesicPosun As Integer
        Select Case Mesic
            Case clsVyuctovaniUbytovani.MesicVyuctovani.Nasledujici
                MesicPosun = 0
            Case clsVyuctovaniUbytovani.MesicVyuctovani.Dalsi
                MesicPosun = 1
            Case clsVyuctovaniUbytovani.MesicVyuctovani.Aktualni
                MesicPosun = -1
        End Select

        ' Collects the candidate stays: matching Where, not cancelled, of type 'U' or 'O', and
        ' starting before the end date. All later steps join to this list instead of repeating the
        ' filter.
        SQL.AppendLine("INSERT INTO #" & PredponaPromennych & "Ubyt (ID)")
        SQL.AppendLine("SELECT U.ID")
        SQL.AppendLine("FROM Ubytovani U ")
        SQL.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny")
        SQL.AppendLine("WHERE (" & Where & ") AND U.Zruseno IS NULL AND U.IDkTypyUbytovani IN ('U','O') AND U.Zacatek<@" & PredponaPromennych & "Konec")

        ' First of four interval kinds: a stay with no live billing record yields its whole span.
        ' Its end is clipped to the billing end later.
        SQL.AppendLine("INSERT INTO #" & PredponaPromennych & "Intervaly (ID, Zacatek, Konec, IDPlatce, IDZdroje, IDProvozy, IDObjednavky, IDkSazbyDPH )")
        SQL.AppendLine("SELECT U.ID, U.Zacatek as Zacatek, U.Konec as Konec,")
        SQL.AppendLine(vbTab & "ISNULL(U.IDKlientiPlatce, U.IDKlienti), TOs.IDZdroje, U.IDProvozyBlok, S.IDObjednavky,")
        SQL.AppendLine("   CASE WHEN TOs.OsvobozenoOdDPH=1 THEN '0' ELSE 'N' END")
        SQL.AppendLine("FROM Ubytovani U")
        SQL.AppendLine("INNER JOIN #" & PredponaPromennych & "Ubyt Ub ON Ub.ID=U.ID")
        SQL.AppendLine("LEFT JOIN VyuctovaniUbytovani VU ON VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL ")
        SQL.AppendLine("INNER JOIN TypyOsob TOs ON TOs.ID=U.IDTypyOsob ")
        SQL.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny ")
        SQL.AppendLine("WHERE VU.ID IS NULL")

        ' Second kind: the uncovered head of a stay, from its start up to the earliest live
        ' billing, kept only when that billing begins after the stay starts.
        SQL.AppendLine("INSERT INTO #" & PredponaPromennych & "Intervaly (ID, Zacatek, Konec, IDPlatce, IDZdroje, IDProvozy, IDObjednavky, IDkSazbyDPH )")
        SQL.AppendLine("SELECT U.ID, U.Zacatek, T.Konec, ISNULL(U.IDKlientiPlatce, U.IDKlienti) as IDPlatce, TOs.IDZdroje, U.IDProvozyBlok, S.IDObjednavky,")
        SQL.AppendLine("   CASE WHEN TOs.OsvobozenoOdDPH=1 THEN '0' ELSE 'N' END")
        SQL.AppendLine("FROM (SELECT U.ID, MIN(VU.Zacatek) as Konec")
        SQL.AppendLine(vbTab & "FROM Ubytovani U")
        SQL.AppendLine(vbTab & "INNER JOIN #" & PredponaPromennych & "Ubyt Ub ON Ub.ID=U.ID")
        SQL.AppendLine(vbTab & "INNER JOIN VyuctovaniUbytovani VU ON VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL ")
        SQL.AppendLine(vbTab & "GROUP BY U.ID, U.Zacatek ")
        SQL.AppendLine(vbTab & "HAVING MIN(VU.Zacatek)>U.Zacatek) T ")
        SQL.AppendLine("INNER JOIN " & vbTab & "Ubytovani U ON U.ID=T.ID")
        SQL.AppendLine("INNER JOIN TypyOsob TOs ON TOs.ID=U.IDTypyOsob ")
        SQL.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny ")

        ' Third kind: the uncovered tail, from the latest live billing end up to the billing end
        ' date, kept only when that end is before the billing end date.
        SQL.AppendLine("INSERT INTO #" & PredponaPromennych & "Intervaly (ID, Zacatek, Konec, IDPlatce, IDZdroje, IDProvozy, IDObjednavky, IDkSazbyDPH )")
        SQL.AppendLine("SELECT U.ID, T.Zacatek, @" & PredponaPromennych & "Konec, ISNULL(U.IDKlientiPlatce, U.IDKlienti) as IDPlatce, TOs.IDZdroje, U.IDProvozyBlok, S.IDObjednavky,")
        SQL.AppendLine("   CASE WHEN TOs.OsvobozenoOdDPH=1 THEN '0' ELSE 'N' END")
        SQL.AppendLine("FROM (SELECT U.ID, MAX(VU.Konec) as Zacatek")
        SQL.AppendLine(vbTab & "FROM Ubytovani U")
        SQL.AppendLine(vbTab & "INNER JOIN #" & PredponaPromennych & "Ubyt Ub ON Ub.ID=U.ID")
        SQL.AppendLine(vbTab & "INNER JOIN VyuctovaniUbytovani VU ON VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL ")
        SQL.AppendLine(vbTab & "GROUP BY U.ID")
        SQL.AppendLine(vbTab & "HAVING MAX(VU.Konec)<@" & PredponaPromennych & "Konec) T ")
        SQL.AppendLine("INNER JOIN " & vbTab & "Ubytovani U ON U.ID=T.ID")
        SQL.AppendLine("INNER JOIN TypyOsob TOs ON TOs.ID=U.IDTypyOsob ")
        SQL.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny ")

        ' Fourth kind: a hole between two live billings VU1 and VU2. The LEFT JOIN on VU3 rejects
        ' the pair when another billing lies wholly inside the hole. Example: billings on days
        ' 1–5, 8–10 and 12–15 give holes 5–8 and 10–12, but not 5–12.
        SQL.AppendLine("INSERT INTO #" & PredponaPromennych & "Intervaly (ID, Zacatek, Konec, IDPlatce, IDZdroje, IDProvozy, IDObjednavky, IDkSazbyDPH )")
        SQL.AppendLine("SELECT U.ID, ISNULL(VU1.Konec,U.Zacatek) as Zacatek, ISNULL(VU2.Zacatek, @" & PredponaPromennych & "Konec) as Konec,")
        SQL.AppendLine(vbTab & "ISNULL(U.IDKlientiPlatce, U.IDKlienti), TOs.IDZdroje, U.IDProvozyBlok, S.IDObjednavky,")
        SQL.AppendLine("   CASE WHEN TOs.OsvobozenoOdDPH=1 THEN '0' ELSE 'N' END")
        SQL.AppendLine("FROM Ubytovani U")
        SQL.AppendLine("INNER JOIN #" & PredponaPromennych & "Ubyt Ub ON Ub.ID=U.ID")
        SQL.AppendLine("INNER JOIN VyuctovaniUbytovani VU1 ON VU1.IDUbytovani=U.ID AND VU1.Zruseno IS NULL AND VU1.Konec<@" & PredponaPromennych & "Konec")
        SQL.AppendLine("INNER JOIN VyuctovaniUbytovani VU2 ON VU2.IDUbytovani=U.ID AND VU2.Zacatek>VU1.Konec AND VU2.Zruseno IS NULL")
        SQL.AppendLine("LEFT JOIN VyuctovaniUbytovani VU3 ON VU3.IDUbytovani=U.ID AND VU3.Zacatek>=VU1.Konec AND VU3.Konec<=VU2.Zacatek AND VU3.Zruseno IS NULL")
        SQL.AppendLine("INNER JOIN TypyOsob TOs ON TOs.ID=U.IDTypyOsob ")
        SQL.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny ")
        SQL.AppendLine("WHERE VU3.ID IS NULL ")

        ' Clamps every interval to the billing end date. The next update clamps it again to the
        ' stay's own end, so the interval keeps whichever end is earlier.
        SQL.AppendLine("UPDATE #" & PredponaPromennych & "Intervaly")
        SQL.AppendLine("SET Konec=@" & PredponaPromennych & "Konec")
        SQL.AppendLine("FROM #" & PredponaPromennych & "Intervaly I")
        SQL.AppendLine("WHERE @" & PredponaPromennych & "Konec<I.Konec")

        SQL.AppendLine("UPDATE #" & PredponaPromennych & "Intervaly ")
        SQL.AppendLine("SET Konec=U.Konec")
        SQL.AppendLine("FROM #" & PredponaPromennych & "Intervaly I")
        SQL.AppendLine("INNER JOIN Ubytovani U ON U.ID=I.ID")
        SQL.AppendLine("WHERE U.Konec<I.Konec")

        ' Drops intervals emptied by the clamping, for example a tail that started on or after the
        ' stay's end.
        SQL.AppendLine("DELETE FROM #" & PredponaPromennych & "Intervaly WHERE Konec<=Zacatek")

        ' The price for each interval comes from the database function and is rounded to the
        ' configured number of decimals. The whole amount goes to cash first; the invoice share is
        ' moved out of it further down.
        SQL.AppendLine("UPDATE #" & PredponaPromennych & "Intervaly ")
        SQL.AppendLine("SET CastkaHotove=ROUND(dbo.VypoctiCenuUbytovani(ID, Zacatek, Konec), " & clsSQLDatabase.NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & ")")

        ' The due date starts at day Den of the interval end's month, then is shifted by the month
        ' offset. Example: end on day 17, Den 15, offset 0 gives day 15 of the same month.
        SQL.AppendLine("UPDATE #" & PredponaPromennych & "Intervaly ")
        SQL.AppendLine("SET Splatnost=DATEADD(m," & MesicPosun & ",DATEADD(d," & Den & "-DAY(Konec),Konec))")
        ' Handles overflow when Den is past the month's length. Example: Den 31, end on day 10 of
        ' a 30-day month: +21 days gives day 1 of the next month. Because 1 < 31-10, the date
        ' falls back to the last day of the previous month, the 30th.
        SQL.AppendLine("UPDATE #" & PredponaPromennych & "Intervaly ")
        SQL.AppendLine("SET Splatnost = DATEADD(d, -DAY(Splatnost), Splatnost) ")
        SQL.AppendLine("WHERE DAY(Splatnost)<" & Den & "-10")
        ' Any day still above Den is pulled back to Den within the same month.
        SQL.AppendLine("UPDATE #" & PredponaPromennych & "Intervaly ")
        SQL.AppendLine("SET Splatnost = DATEADD(d," & Den & "-DAY(Splatnost),Splatnost) ")
        SQL.AppendLine("WHERE DAY(Splatnost)>" & Den)

        ' A due date already in the past becomes the current moment.
        SQL.AppendLine("UPDATE #" & PredponaPromennych & "Intervaly ")
        SQL.AppendLine("SET Splatnost = GetDate() ")
        SQL.AppendLine("WHERE Splatnost<CAST(GetDate() as DATE)")

        ' The stay's own extension in days is added last, so it also lengthens due dates that were
        ' just moved up to today.
        SQL.AppendLine("UPDATE #" & PredponaPromennych & "Intervaly ")
        SQL.AppendLine("SET Splatnost = DATEADD(d, ISNULL(U.ProdlouzeniSplatnosti, 0), Splatnost) ")
        SQL.AppendLine("FROM #" & PredponaPromennych & "Intervaly I")
        SQL.AppendLine("INNER JOIN Ubytovani U ON U.ID=I.ID")

        ' Switches to the system catalog, where the orders, receivables and accounts live.
        SQL.AppendLine("USE [" & clsPripojeni.ActualSystemCatalog & "]")
        ' One row per interval whose order is paid by invoice. Mesic is the first day of the
        ' interval end's month. NaFakturu follows the limit rules: no limit sends everything to
        ' the invoice. Example with limit 3000: an amount of 5000 gives 3000; 2000 gives 2000 when
        ' NefakturovatMeneNezLimit is 0, else NULL, and NULL rows are deleted below.
        SQL.AppendLine("CREATE TABLE #" & PredponaPromennych & "PrevodyNaFakturu (ID UNIQUEIDENTIFIER, IDPlatce INT, IDObjednavky INT, Mesic DATE, NaFakturu MONEY)")
        SQL.AppendLine("INSERT INTO #" & PredponaPromennych & "PrevodyNaFakturu")
        SQL.AppendLine("SELECT I.IDPohledavky, I.IDPlatce, S.IDObjednavky, CONVERT(datetime,CONVERT(VARCHAR(7),I.Konec,120)+'-01',120), CASE WHEN ISNULL(OH.MesicniFakturacniLimitNaKlienta,0)=0")
        SQL.AppendLine("                       THEN I.CastkaHotove")
        SQL.AppendLine("                  WHEN OH.MesicniFakturacniLimitNaKlienta<=I.CastkaHotove")
        SQL.AppendLine("                       THEN OH.MesicniFakturacniLimitNaKlienta")
        SQL.AppendLine("                  WHEN OH.NefakturovatMeneNezLimit=0 AND OH.MesicniFakturacniLimitNaKlienta>I.CastkaHotove")
        SQL.AppendLine("                       THEN I.CastkaHotove")
        SQL.AppendLine("                  END NaFakturu")
        SQL.AppendLine("FROM #" & PredponaPromennych & "Intervaly I")
        SQL.AppendLine("INNER JOIN [" & FirstCat & "].dbo.Ubytovani U ON U.ID=I.ID")
        SQL.AppendLine("INNER JOIN [" & FirstCat & "].dbo.Skupiny S ON S.ID=U.IDSkupiny")
        SQL.AppendLine("INNER JOIN Objednavky O ON O.ID=S.IDObjednavky")
        SQL.AppendLine("LEFT JOIN [" & FirstCat & "].dbo.ObjednavkyHotel OH ON OH.IDObjednavky=S.IDObjednavky")
        SQL.AppendLine("WHERE O.PlatbaFakturou=1")
        SQL.AppendLine("DELETE FROM #" & PredponaPromennych & "PrevodyNaFakturu")
        SQL.AppendLine("WHERE ISNULL(NaFakturu,0)=0")

        ' Per payer, order and month, Navic is the new invoice amounts plus invoice amounts
        ' already in receivables dated that month, minus the limit. Only positive overruns are
        ' kept for the loop.
        SQL.AppendLine("CREATE TABLE #" & PredponaPromennych & "Navic (IDPlatce INT, IDObjednavky INT, Mesic DATE, Navic MONEY, IDPrevody UNIQUEIDENTIFIER NULL, KolikOdecist MONEY NULL)")
        SQL.AppendLine("INSERT INTO #" & PredponaPromennych & "Navic (IDPlatce, IDObjednavky, Mesic, Navic)")
        SQL.AppendLine("SELECT IDPlatce, P.IDObjednavky, P.Mesic, ")
        SQL.AppendLine("   SUM(NaFakturu)+ISNULL((SELECT SUM(CastkaFaktura) FROM Pohledavky WHERE DATEDIFF(m,P.Mesic,DUZP)=0 AND IDKlienti=P.IDPlatce AND IDObjednavky=P.IDObjednavky),0)-OH.MesicniFakturacniLimitNaKlienta as Navic")
        SQL.AppendLine("FROM #" & PredponaPromennych & "PrevodyNaFakturu P")
        SQL.AppendLine("INNER JOIN [" & FirstCat & "].dbo.ObjednavkyHotel OH ON OH.IDObjednavky=P.IDObjednavky")
        SQL.AppendLine("WHERE OH.MesicniFakturacniLimitNaKlienta>0")
        SQL.AppendLine("GROUP BY IDPlatce, P.IDObjednavky, P.Mesic, OH.MesicniFakturacniLimitNaKlienta")
        SQL.AppendLine("DELETE FROM #" & PredponaPromennych & "Navic WHERE Navic<=0")
        ' Each pass takes, for every overrun, the smallest still-positive transfer and cuts it by
        ' the smaller of the two amounts. Example: limit 3000, 1000 already invoiced, new 1500 and
        ' 2500 give an overrun of 2000. Pass one cuts 1500 to 0, leaving 500. Pass two cuts 2500
        ' to 2000, leaving 0, and the loop ends.
        SQL.AppendLine("WHILE EXISTS(SELECT * FROM #" & PredponaPromennych & "Navic)")
        SQL.AppendLine("BEGIN")
        SQL.AppendLine(vbTab & "UPDATE #" & PredponaPromennych & "Navic SET IDPrevody=NULL")
        ' The P2 anti-join keeps only the transfer with no smaller positive amount in the same
        ' group.
        SQL.AppendLine(vbTab & "UPDATE #" & PredponaPromennych & "Navic")
        SQL.AppendLine(vbTab & "SET IDPrevody=P.ID, KolikOdecist = CASE WHEN N.Navic<P.NaFakturu THEN N.Navic ELSE P.NaFakturu END")
        SQL.AppendLine(vbTab & "FROM #" & PredponaPromennych & "Navic N")
        SQL.AppendLine(vbTab & "INNER JOIN #" & PredponaPromennych & "PrevodyNaFakturu P ON P.IDPlatce = N.IDPlatce AND P.IDObjednavky = N.IDObjednavky AND P.Mesic=N.Mesic AND P.NaFakturu > 0 ")
        SQL.AppendLine(vbTab & "LEFT JOIN #" & PredponaPromennych & "PrevodyNaFakturu P2 ON P2.IDPlatce = N.IDPlatce AND P2.IDObjednavky = N.IDObjednavky AND P2.Mesic=N.Mesic  AND P2.NaFakturu < P.NaFakturu AND P2.NaFakturu > 0 ")
        SQL.AppendLine(vbTab & "WHERE P2.ID IS NULL")
        ' An overrun with no positive transfer left cannot shrink. Deleting it keeps the WHILE
        ' loop from running forever.
        SQL.AppendLine(vbTab & "DELETE FROM #" & PredponaPromennych & "Navic WHERE IDPrevody IS NULL ")
        ' The transfer must be reduced before the next update, because that update clears
        ' IDPrevody, which is the link between the two tables.
        SQL.AppendLine(vbTab & "UPDATE #" & PredponaPromennych & "PrevodyNaFakturu ")
        SQL.AppendLine(vbTab & "SET NaFakturu=NaFakturu-KolikOdecist ")
        SQL.AppendLine(vbTab & "FROM #" & PredponaPromennych & "Navic N")
        SQL.AppendLine(vbTab & "INNER JOIN #" & PredponaPromennych & "PrevodyNaFakturu P ON P.ID=N.IDPrevody ")

        SQL.AppendLine(vbTab)
        SQL.AppendLine(vbTab & "UPDATE #" & PredponaPromennych & "Navic")
        SQL.AppendLine(vbTab & "SET Navic=Navic-KolikOdecist, IDPrevody=NULL, KolikOdecist=NULL")
        SQL.AppendLine(vbTab & "FROM #" & PredponaPromennych & "Navic N")
        SQL.AppendLine(vbTab & "INNER JOIN #" & PredponaPromennych & "PrevodyNaFakturu P ON P.ID=N.IDPrevody ")
        SQL.AppendLine(vbTab & "DELETE FROM #" & PredponaPromennych & "Navic WHERE Navic <= 0")
        SQL.AppendLine("END")

        ' Whatever remains on the invoice is taken out of the cash amount. Intervals without a
        ' transfer keep CastkaFaktura NULL, which becomes 0 when the receivables are built.
        SQL.AppendLine("UPDATE #" & PredponaPromennych & "Intervaly")
        SQL.AppendLine("SET CastkaFaktura=P.NaFakturu, CastkaHotove=I.CastkaHotove-P.NaFakturu")
        SQL.AppendLine("FROM #" & PredponaPromennych & "Intervaly I")
        SQL.AppendLine("INNER JOIN #" & PredponaPromennych & "PrevodyNaFakturu P ON P.ID=I.IDPohledavky")

        ' One receivable per interval, reusing the interval's generated IDPohledavky. That same ID
        ' is later stored in the billing record, which links the two.
        SQL.AppendLine("DECLARE @" & PredponaPromennych & "DP as dbo.DoPohledavky")
        SQL.AppendLine("INSERT INTO @" & PredponaPromennych & "DP (ID, IDKlienti, IDKarty, TypSluzby, Zkratka, Popis, IDZdroje, ")
        SQL.AppendLine("           CastkaHotove, CastkaFaktura, DUZP, SazbaDPH, IDProvozy, ")
        SQL.AppendLine("           Splatnost, Uhrazeno, IDTypyKontUhrazeno, IDObjednavky)")
        SQL.AppendLine("SELECT I.IDPohledavky, IDPlatce, NULL, 'UBY', 'UBY', ")
        ' The text prefix depends on whether the interval is VAT-exempt. Style 104 prints the
        ' interval dates as dd.mm.yyyy.
        SQL.AppendLine("           CASE WHEN I.IDkSazbyDPH='0' THEN '" & Roos.GRS(5172) & " ' ELSE '" & Roos.GRS(623) & " ' END + CONVERT(VARCHAR(100),I.Zacatek,104) + ' - ' + CONVERT(VARCHAR(100),I.Konec,104), IDZdroje, ")
        SQL.AppendLine("           ISNULL(I.CastkaHotove,0), ISNULL(I.CastkaFaktura,0), Konec, dbo.DejSazbuDPH(I.IDkSazbyDPH,Konec), IDProvozy, ")
        ' Either flag makes the new receivables due at once instead of on the computed date.
        If Parametry.SplatneIhned Or Parametry.ZesplatnitVse Then
            SQL.AppendLine("           GetDate(),")
        Else
            SQL.AppendLine("           I.Splatnost,")
        End If
        SQL.AppendLine("            NULL, NULL, IDObjednavky ")
        SQL.AppendLine("FROM #" & PredponaPromennych & "Intervaly I")
        ' Transfer rows between a payer's account types, built only for payers of the candidate
        ' stays.
        SQL.AppendLine("DECLARE @" & PredponaPromennych & "PP as dbo.DoPodKontaPrevody")
        ' -1 or MinValue: no deposit change. Account type 1 is moved to the target amount through
        ' type 0. Example: target 5000, balance 7000 moves 2000 to type 0; balance 3000 moves 2000
        ' from it. A balance equal to the target is left alone.
        If Parametry.NastavitKauciNa <> -1 AndAlso Parametry.NastavitKauciNa <> Decimal.MinValue Then
            SQL.AppendLine("INSERT INTO @" & PredponaPromennych & "PP (IDKlienti, IDTypyKontZdroj, IDTypyKontCil, Castka, Datum)")
            SQL.AppendLine("SELECT K.IDKlienti, K.IDTypyKont, 0, K.Konto-" & clsSQLDatabase.NotNull(Parametry.NastavitKauciNa) & ", GetDate()")
            SQL.AppendLine("FROM Konta K")
            SQL.AppendLine("INNER JOIN (SELECT DISTINCT ISNULL(IDKlientiPlatce,IDKlienti) as IDPlatce FROM #" & PredponaPromennych & "Ubyt Ub INNER JOIN [" & FirstCat & "].dbo.Ubytovani U ON U.ID=Ub.ID WHERE ISNULL(IDKlientiPlatce,IDKlienti) IS NOT NULL) I ON I.IDPlatce=K.IDKlienti")
            SQL.AppendLine("WHERE K.IDTypyKont = 1")
            SQL.AppendLine("   AND K.Konto>" & clsSQLDatabase.NotNull(Parametry.NastavitKauciNa))

            SQL.AppendLine("INSERT INTO @" & PredponaPromennych & "PP (IDKlienti, IDTypyKontZdroj, IDTypyKontCil, Castka, Datum)")
            SQL.AppendLine("SELECT K.IDKlienti, 0, K.IDTypyKont, " & clsSQLDatabase.NotNull(Parametry.NastavitKauciNa) & "-K.Konto, GetDate()")
            SQL.AppendLine("FROM Konta K")
            SQL.AppendLine("INNER JOIN (SELECT DISTINCT ISNULL(IDKlientiPlatce,IDKlienti) as IDPlatce FROM #" & PredponaPromennych & "Ubyt Ub INNER JOIN [" & FirstCat & "].dbo.Ubytovani U ON U.ID=Ub.ID WHERE ISNULL(IDKlientiPlatce,IDKlienti) IS NOT NULL) I ON I.IDPlatce=K.IDKlienti")
            SQL.AppendLine("WHERE K.IDTypyKont = 1")
            SQL.AppendLine("   AND K.Konto<" & clsSQLDatabase.NotNull(Parametry.NastavitKauciNa))
        End If
        ' Moves the whole positive balance of each listed account type, other than type 0, into
        ' type 0. The list is built from the IDs as integers, so the IN clause holds only numbers.
        If Parametry.VynulovatPodkonta.Count > 0 Then
            Dim Temp = "", J = ""
            For Each Kont In Parametry.VynulovatPodkonta
                Temp &= J & CInt(Kont.ID)
                J = ", "
            Next
            SQL.AppendLine("INSERT INTO @" & PredponaPromennych & "PP (IDKlienti, IDTypyKontZdroj, IDTypyKontCil, Castka, Datum)")
            SQL.AppendLine("SELECT K.IDKlienti, K.IDTypyKont, 0, K.Konto, GetDate()")
            SQL.AppendLine("FROM Konta K")
            SQL.AppendLine("INNER JOIN (SELECT DISTINCT ISNULL(IDKlientiPlatce,IDKlienti) as IDPlatce FROM #" & PredponaPromennych & "Ubyt Ub INNER JOIN [" & FirstCat & "].dbo.Ubytovani U ON U.ID=Ub.ID WHERE ISNULL(IDKlientiPlatce,IDKlienti) IS NOT NULL) I ON I.IDPlatce=K.IDKlienti")
            SQL.AppendLine("WHERE K.IDTypyKont IN (" & Temp & ")")
            SQL.AppendLine("   AND K.Konto>0 AND IDTypyKont<>0")
        End If
        ' Makes due now all unpaid, not-yet-due receivables of guests whose stays match Where. The
        ' changed IDs are captured so the same rows can be updated in PohledavkyNeuhrazene.
        If Parametry.ZesplatnitVse Then
            SQL.AppendLine("DECLARE @" & PredponaPromennych & "PohledavkyUbytovaniID AS TABLE (ID UNIQUEIDENTIFIER)")
            SQL.AppendLine("")
            SQL.AppendLine("UPDATE P")
            SQL.AppendLine("SET P.Splatnost=GETDATE(), P.Zmeneno=GETDATE(), P.Zmenil=" & Logged)
            ' OUTPUT records exactly the rows changed here, so the second update touches no other
            ' unpaid receivables.
            SQL.AppendLine("OUTPUT INSERTED.ID INTO @" & PredponaPromennych & "PohledavkyUbytovaniID")
            SQL.AppendLine("FROM Pohledavky P")
            SQL.AppendLine("INNER JOIN PohledavkyNeuhrazene PN ON PN.ID=P.ID")
            SQL.AppendLine("INNER JOIN [" & FirstCat & "].dbo.Ubytovani U ON U.IDKlienti=PN.IDKlienti")
            SQL.AppendLine("LEFT JOIN [" & FirstCat & "].dbo.Skupiny S ON S.ID=U.IDSkupiny ")
            SQL.AppendLine("WHERE (" & Where & ") AND U.Zruseno IS NULL AND P.Splatnost > GETDATE() AND P.Uhrazeno IS NULL")
            SQL.AppendLine("")
            SQL.AppendLine("UPDATE PN")
            SQL.AppendLine("SET PN.Splatnost=GETDATE(), PN.Zmeneno=GETDATE(), PN.Zmenil=" & Logged)
            SQL.AppendLine("FROM PohledavkyNeuhrazene PN")
            SQL.AppendLine("INNER JOIN Pohledavky P ON P.ID=PN.ID")
            SQL.AppendLine("INNER JOIN @" & PredponaPromennych & "PohledavkyUbytovaniID PID ON PID.ID=PN.ID")
        End If
        ' Passes the names of the two table variables so the signaler handlers and the insert
        ' routine address the same tables.
        Dim Nazvy As DBBase.NazvyTabulek : Nazvy.Pohledavky = "@" & PredponaPromennych & "DP" : Nazvy.PodKontaPrevody = "@" & PredponaPromennych & "PP"
        ' Handlers receive the same StringBuilder before the insert call is appended. Anything
        ' they add therefore runs before the receivables and transfers are written, and can still
        ' change @DP and @PP.
        clsHotelSignaler.GetSignaler.OnUpravDotazVyuctovani(Nothing, New clsHotelSignaler.UpravDotazVyuctovaniUbytovaniEventArgs(Nazvy) With {.SQL = SQL})
        SQL.AppendLine(ZavolejVlozPlatbyAPohledavky(Nazvy))
        If Parametry.ZesplatnitVse Then
            ' Settlement runs after the new receivables exist, limited to payers of the candidate
            ' stays, so the ones just made due can be paid from the accounts.
            SQL.AppendLine(ProvedUhradySplatnychPohledavek("PN.IDKlienti IN (SELECT DISTINCT ISNULL(IDKlientiPlatce, IDKlienti) FROM [" & FirstCat & "].dbo.Ubytovani U INNER JOIN #" & PredponaPromennych & "Ubyt UB ON UB.ID=U.ID WHERE ISNULL(IDKlientiPlatce, IDKlienti) IS NOT NULL)"))
        End If
        ' Writes one billing record per interval with its total of cash and invoice. Step two of
        ' the next run treats these records as covered, which is what prevents double billing.
        SQL.AppendLine("DECLARE @" & PredponaPromennych & "IDs TABLE (ID INT)")
        SQL.AppendLine("INSERT INTO [" & FirstCat & "].dbo.VyuctovaniUbytovani (IDUbytovani, Zacatek, Konec, Castka, IDPohledavky, Zmenil, Zmeneno)")
        SQL.AppendLine("OUTPUT inserted.ID INTO @" & PredponaPromennych & "IDs")
        SQL.AppendLine("SELECT I.ID, I.Zacatek, I.Konec, ISNULL(I.CastkaHotove,0)+ISNULL(I.CastkaFaktura,0), I.IDPohledavky, " & clsSQLDatabase.NotNull(Logged) & ", GETDATE()")
        SQL.AppendLine("FROM #" & PredponaPromennych & "Intervaly I")
        ' Fixes the payer on stays that had none. The interval's payer falls back to the guest, so
        ' later billing keeps charging the same client.
        SQL.AppendLine("UPDATE [" & FirstCat & "].dbo.Ubytovani")
        SQL.AppendLine("SET IDKlientiPlatce=I.IDPlatce, Zmenil=" & clsSQLDatabase.NotNull(Logged) & ", Zmeneno=GetDate()")
        SQL.AppendLine("FROM [" & FirstCat & "].dbo.Ubytovani U")
        SQL.AppendLine("INNER JOIN (SELECT I.ID, I.IDPlatce FROM #" & PredponaPromennych & "Intervaly I")
        SQL.AppendLine("GROUP BY I.ID, I.IDPlatce) I ON I.ID=U.ID")
        SQL.AppendLine("WHERE U.IDKlientiPlatce IS NULL")
        Return SQL.ToString
    End Function
    ''' <summary>
    ''' Takes the end date as a Date, turns it into an SQL literal and uses an empty prefix, for a
    ''' single batch per session.
    ''' </summary>
    Private Shared Function VyuctujUbytovaniDotaz(ByVal Where As String, ByVal Konec As Date, ByVal Parametry As ParametryVyuctovani) As String
        Return VyuctujUbytovaniDotaz(Where, clsSQLDatabase.NotNull(Konec), Parametry, "")
    End Function
    ''' <summary>
    ''' Same as above but with a caller-chosen prefix, for callers that combine several batches.
    ''' </summary>
    Private Shared Function VyuctujUbytovaniDotaz(ByVal Where As String, ByVal Konec As Date, ByVal Parametry As ParametryVyuctovani, ByVal PredponaPromennych As String) As String
        Return VyuctujUbytovaniDotaz(Where, clsSQLDatabase.NotNull(Konec), Parametry, PredponaPromennych)
    End Function
#End Region
End Class
