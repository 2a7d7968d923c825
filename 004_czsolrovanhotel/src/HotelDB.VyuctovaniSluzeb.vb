' Builds and runs the T-SQL that bills hotel services for the periods not yet covered by a service
' billing. VyuctujSluzbyDotaz only produces script text. It collects the unbilled intervals into a
' temp table and prices them, computes due dates, and splits each amount between cash and invoice
' under the order's monthly invoicing limit. It then hands the receivables to the shared insert
' routine and records the billed intervals in VyuctovaniSluzeb. VyuctujSluzby wraps that script in
' one transaction, runs it, and can reload the new billing rows into the shared collection.
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports cz.solrovan.hotel.clsVyuctovaniUbytovani

Partial Public Class HotelDB
    Inherits DBBase


#Region " Formatování dat na výstupu pro SQL "


    ''' <summary>
    ''' Every temp table and variable name carries PredponaPromennych, so two copies built with
    ''' different prefixes do not clash in one batch. Where is pasted into two queries that use the
    ''' aliases SL (Sluzby), U (Ubytovani) and S (Skupiny), so it may only refer to those. Konec is
    ''' placed into the SQL text as it stands and must be a valid T-SQL date expression.
    ''' </summary>
    Private Shared Function VyuctujSluzbyDotaz(Where As String, Konec As String, Parametry As ParametryVyuctovani, ByVal PredponaPromennych As String) As String
        ' A missing parameter object falls back to the defaults of a new ParametryVyuctovani, so
        ' later reads of its flags need no null checks.
        If Parametry Is Nothing Then Parametry = New ParametryVyuctovani
        Dim SQL As New System.Text.StringBuilder


        Dim DenSplatnosti As Integer, IDInit As String
        Dim Mesic As MesicVyuctovani
        Dim Posun As Integer

        ' The hotel catalog name is read once and used both in USE statements and to qualify hotel
        ' tables once the script switches back to the system catalog.
        IDInit = RemoteDB.InitCatalog

        SQL.AppendLine("USE [" & clsPripojeni.ActualSystemCatalog & "]")
        SQL.AppendLine("DECLARE @" & PredponaPromennych & "Konec as DATE")
        SQL.AppendLine("SET @" & PredponaPromennych & "Konec=" & Konec)
        ' Temp tables are session-scoped, so #Intervaly outlives the USE switches that follow. Its
        ' IDPohledavky default gives each interval its own GUID, which later becomes both the
        ' receivable ID and the link stored in VyuctovaniSluzeb.
        SQL.AppendLine("CREATE TABLE #" & PredponaPromennych & "Intervaly (ID INT, Zacatek DATE, Konec DATE, CastkaHotove MONEY NULL, CastkaFaktura MONEY NULL, ")
        SQL.AppendLine("		IDPohledavky UNIQUEIDENTIFIER NOT NULL DEFAULT(NewID()),")
        SQL.AppendLine("		IDPlatce INT, IDZdroje INT, IDProvozy SMALLINT, IDObjednavky INT, Splatnost DATE NULL)")
        SQL.AppendLine("")

        ' From here on, unqualified names such as Sluzby, Ubytovani and VyuctovaniSluzeb resolve
        ' in the hotel catalog.
        SQL.AppendLine("USE [" & IDInit & "]")
        ' DenSplatnosti is the target day of month for due dates. A null parameter is passed
        ' through NotNull before the conversion.
        DenSplatnosti = CInt(clsSQLDatabase.NotNull(clsParametr.Hotel.VyuctovaniDenVMesici.Hodnota))
        Mesic = CType(clsSQLDatabase.NotNull(clsParametr.Hotel.VyuctovaniMesic.Hodnota), MesicVyuctovani)
        Posun = 0

        ' Nasledujici, and any other value, keeps the due date in the month of the interval end. Dalsi
        ' moves it one month later and Aktualni one month earlier.
        Select Case Mesic
            Case MesicVyuctovani.Nasledujici
            Case MesicVyuctovani.Dalsi
                Posun = 1
            Case MesicVyuctovani.Aktualni
                Posun = -1
        End Select

        ' The candidate services match the caller's filter, have started by the cutoff date, are
        ' not cancelled, and belong to a live accommodation of type U or O. Every later step joins
        ' to this list instead of repeating the filter.
        SQL.AppendLine("CREATE TABLE #" & PredponaPromennych & "Sluzby (ID INT)")
        SQL.AppendLine("INSERT INTO #" & PredponaPromennych & "Sluzby (ID)")
        SQL.AppendLine("SELECT SL.ID")
        SQL.AppendLine("FROM Sluzby SL")
        SQL.AppendLine("INNER JOIN Ubytovani U ON U.Zruseno IS NULL AND U.ID=SL.IDUbytovani")
        SQL.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny")
        SQL.AppendLine("WHERE (" & Where & ") AND SL.Zacatek<=@" & PredponaPromennych & "Konec AND SL.Zruseno IS NULL AND U.IDkTypyUbytovani IN ('U','O') ") '#8351
        '1. služby, které mají celé období, na které se mají vyúčtovat
        SQL.AppendLine("INSERT INTO #" & PredponaPromennych & "Intervaly (ID, Zacatek, Konec, IDPlatce, IDZdroje, IDProvozy, IDObjednavky )")
        ' Case 1 covers services with no live billing row at all: the whole service span becomes
        ' one interval, and its end is clipped to the cutoff later.
        SQL.AppendLine("SELECT S.ID, S.Zacatek as Zacatek, S.Konec as Konec,")
        SQL.AppendLine("	ISNULL(U.IDKlientiPlatce, U.IDKlienti), ")
        ' The revenue source is the newest TypyUbytovacichSluzebZdroje mapping for this person
        ' type and service type that starts no later than the interval end. With no match,
        ' IDZdroje stays NULL.
        SQL.AppendLine("       (SELECT TOP 1 Z.ID")
        SQL.AppendLine("       FROM TypyUbytovacichSluzebZdroje TZ")
        SQL.AppendLine("       INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Zdroje Z ON Z.Zdroj=TZ.Zdroj")
        SQL.AppendLine("       WHERE IDTypyOsob=U.IDTypyOsob AND TZ.IDTypyUbytovacichSluzeb=S.IDTypyUbytovacichSluzeb AND Zacatek<=S.Konec AND TZ.Zruseno IS NULL")
        SQL.AppendLine("       ORDER BY Zacatek DESC),")
        ' The operation unit falls back to the accommodation's block unit, and the order comes
        ' from the group. Without a group it is NULL because of the LEFT JOIN.
        SQL.AppendLine(" ISNULL(S.IDProvozy, U.IDProvozyBlok), Sk.IDObjednavky")
        SQL.AppendLine("FROM Sluzby S")
        SQL.AppendLine("INNER JOIN #" & PredponaPromennych & "Sluzby Sl ON Sl.ID=S.ID")
        SQL.AppendLine("LEFT JOIN VyuctovaniSluzeb VS ON VS.IDSluzby=S.ID AND VS.Zruseno IS NULL ")
        SQL.AppendLine("INNER JOIN Ubytovani U ON U.ID=S.IDUbytovani")
        SQL.AppendLine("INNER JOIN TypyOsob TOs ON TOs.ID=U.IDTypyOsob ")
        SQL.AppendLine("LEFT JOIN Skupiny Sk ON Sk.ID=U.IDSkupiny ")
        SQL.AppendLine("WHERE VS.ID IS NULL")
        'služby, které jsou už začalé, a byl udělán jejich konec obyčejným vyúčtováním
        SQL.AppendLine("INSERT INTO #" & PredponaPromennych & "Intervaly (ID, Zacatek, Konec, IDPlatce, IDZdroje, IDProvozy, IDObjednavky )")
        ' This case covers a gap at the start: the service began before its earliest live billing,
        ' so the span from the service start up to that billing's start is billed.
        SQL.AppendLine("SELECT T.ID, T.Zacatek, T.Konec,ISNULL(U.IDKlientiPlatce, U.IDKlienti), ")
        SQL.AppendLine("       (SELECT TOP 1 Z.ID")
        SQL.AppendLine("       FROM TypyUbytovacichSluzebZdroje TZ")
        SQL.AppendLine("       INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Zdroje Z ON Z.Zdroj=TZ.Zdroj")
        SQL.AppendLine("       WHERE IDTypyOsob=U.IDTypyOsob AND TZ.IDTypyUbytovacichSluzeb=T.IDTypyUbytovacichSluzeb AND Zacatek<=T.Konec AND TZ.Zruseno IS NULL")
        SQL.AppendLine("       ORDER BY Zacatek DESC),")
        SQL.AppendLine(" ISNULL(T.IDProvozy, U.IDProvozyBlok), Sk.IDObjednavky")
        SQL.AppendLine("FROM (SELECT S.ID, S.IDTypyUbytovacichSluzeb, S.Zacatek as Zacatek, MIN(VS.Zacatek) as Konec, S.IDProvozy, S.IDUbytovani  ")
        SQL.AppendLine("	FROM Sluzby S")
        SQL.AppendLine("	INNER JOIN #" & PredponaPromennych & "Sluzby Sl ON Sl.ID=S.ID")
        SQL.AppendLine("	INNER JOIN VyuctovaniSluzeb VS ON VS.IDSluzby=S.ID AND VS.Zruseno IS NULL ")
        SQL.AppendLine("	GROUP BY S.ID, S.IDTypyUbytovacichSluzeb, S.Zacatek, S.IDUbytovani, S.IDProvozy ")
        ' HAVING keeps only services whose first billing starts strictly after the service start.
        ' A billing that starts on the service start leaves no leading gap.
        SQL.AppendLine("	HAVING MIN(VS.Zacatek)>S.Zacatek) T")
        SQL.AppendLine("INNER JOIN Ubytovani U ON U.ID=T.IDUbytovani")
        SQL.AppendLine("INNER JOIN TypyOsob TOs ON TOs.ID=U.IDTypyOsob ")
        SQL.AppendLine("LEFT JOIN Skupiny Sk ON Sk.ID=U.IDSkupiny ")
        ' 2. služby, na které nemá být provedeno vyúčtování v plnou délku, ale
        '    kteréžto poslední vyúčtování končí dříve, než kdy byla služba ukončena, 
        '    přičemž ne pozdějším čase, než je čas ukončení pro vyúčtování
        SQL.AppendLine("INSERT INTO #" & PredponaPromennych & "Intervaly (ID, Zacatek, Konec, IDPlatce, IDZdroje, IDProvozy, IDObjednavky )")
        SQL.AppendLine("SELECT 	T.ID, T.Zacatek, T.Konec,ISNULL(U.IDKlientiPlatce, U.IDKlienti), ")
        SQL.AppendLine("       (SELECT TOP 1 Z.ID")
        SQL.AppendLine("       FROM TypyUbytovacichSluzebZdroje TZ")
        SQL.AppendLine("       INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Zdroje Z ON Z.Zdroj=TZ.Zdroj")
        SQL.AppendLine("       WHERE IDTypyOsob=U.IDTypyOsob AND TZ.IDTypyUbytovacichSluzeb=T.IDTypyUbytovacichSluzeb AND Zacatek<=T.Konec AND TZ.Zruseno IS NULL")
        SQL.AppendLine("       ORDER BY Zacatek DESC),")
        SQL.AppendLine(" ISNULL(T.IDProvozy, U.IDProvozyBlok), Sk.IDObjednavky")
        ' Case 2 covers a gap at the end. It bills from the latest billed end to the service end
        ' when the service ends at least one day later and the last billing ends before the
        ' cutoff.
        SQL.AppendLine("FROM (SELECT S.ID,S.IDTypyUbytovacichSluzeb, MAX(VS.Konec) as Zacatek, S.Konec as Konec, S.IDProvozy, S.IDUbytovani")
        SQL.AppendLine("	FROM Sluzby S")
        SQL.AppendLine("	INNER JOIN #" & PredponaPromennych & "Sluzby Sl ON Sl.ID=S.ID")
        SQL.AppendLine("	INNER JOIN VyuctovaniSluzeb VS ON VS.IDSluzby=S.ID AND VS.Zruseno IS NULL ")
        SQL.AppendLine("	GROUP BY S.ID, S.IDTypyUbytovacichSluzeb, S.Konec,S.IDUbytovani, S.IDProvozy ")
        SQL.AppendLine("	HAVING DATEDIFF(day, MAX(VS.Konec), S.Konec) > 0 AND MAX(VS.Konec)<@" & PredponaPromennych & "Konec) T")
        SQL.AppendLine("INNER JOIN Ubytovani U ON U.ID=T.IDUbytovani")
        SQL.AppendLine("INNER JOIN TypyOsob TOs ON TOs.ID=U.IDTypyOsob ")
        SQL.AppendLine("LEFT JOIN Skupiny Sk ON Sk.ID=U.IDSkupiny ")
        '3. služby, které mají v období díry u některého ze svých konců
        SQL.AppendLine("INSERT INTO #" & PredponaPromennych & "Intervaly (ID, Zacatek, Konec, IDPlatce, IDZdroje, IDProvozy, IDObjednavky )")
        ' Case 3 covers holes between two billings: the span from one billing's end to a later
        ' billing's start.
        SQL.AppendLine("SELECT S.ID, VU1.Konec as Zacatek, VU2.Zacatek as Konec,")
        SQL.AppendLine("	ISNULL(U.IDKlientiPlatce, U.IDKlienti), ")
        SQL.AppendLine("       (SELECT TOP 1 Z.ID")
        SQL.AppendLine("       FROM TypyUbytovacichSluzebZdroje TZ")
        SQL.AppendLine("       INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Zdroje Z ON Z.Zdroj=TZ.Zdroj")
        SQL.AppendLine("       WHERE IDTypyOsob=U.IDTypyOsob AND TZ.IDTypyUbytovacichSluzeb=S.IDTypyUbytovacichSluzeb AND Zacatek<=S.Konec AND TZ.Zruseno IS NULL")
        SQL.AppendLine("       ORDER BY Zacatek DESC),")
        SQL.AppendLine(" ISNULL(S.IDProvozy, U.IDProvozyBlok), Sk.IDObjednavky")
        SQL.AppendLine("FROM Sluzby S")
        SQL.AppendLine("INNER JOIN #" & PredponaPromennych & "Sluzby Sl ON Sl.ID=S.ID")
        ' Only a VU1 ending before the cutoff can open a hole, so holes that lie wholly after the
        ' cutoff are not billed.
        SQL.AppendLine("INNER JOIN VyuctovaniSluzeb VU1 ON VU1.IDSluzby=S.ID AND VU1.Zruseno IS NULL AND VU1.Konec<@" & PredponaPromennych & "Konec")
        SQL.AppendLine("INNER JOIN VyuctovaniSluzeb VU2 ON VU2.IDSluzby=S.ID AND VU2.Zacatek>VU1.Konec AND VU2.Zruseno IS NULL")
        ' VU3 looks for any billing lying inside the candidate hole. Requiring it to be absent
        ' pairs each billing only with a following billing that has nothing in between. For
        ' example, billings ending on the 5th and starting on the 10th give a hole only if no
        ' billing sits within the 5th–10th.
        SQL.AppendLine("LEFT JOIN VyuctovaniSluzeb VU3 ON VU3.IDSluzby=S.ID AND VU3.Zacatek>=VU1.Konec AND VU3.Konec<=VU2.Zacatek AND VU3.Zruseno IS NULL")
        SQL.AppendLine("INNER JOIN Ubytovani U ON U.ID=S.IDUbytovani")
        SQL.AppendLine("INNER JOIN TypyOsob TOs ON TOs.ID=U.IDTypyOsob ")
        SQL.AppendLine("LEFT JOIN Skupiny Sk ON Sk.ID=U.IDSkupiny ")
        SQL.AppendLine("WHERE  VU3.ID IS NULL ")
        'ošetření konce
        SQL.AppendLine("UPDATE #" & PredponaPromennych & "Intervaly")
        ' Interval ends are capped at the cutoff, and then at the service's own end. Rows whose
        ' start ends up after their end are then removed; an interval where start equals end is
        ' kept as a one-day charge.
        SQL.AppendLine("SET Konec=@" & PredponaPromennych & "Konec")
        SQL.AppendLine("FROM #" & PredponaPromennych & "Intervaly I")
        SQL.AppendLine("WHERE I.Konec>@" & PredponaPromennych & "Konec")
        SQL.AppendLine("UPDATE #" & PredponaPromennych & "Intervaly")
        SQL.AppendLine("SET Konec=S.Konec")
        SQL.AppendLine("FROM #" & PredponaPromennych & "Intervaly I")
        SQL.AppendLine("INNER JOIN Sluzby S ON S.ID=I.ID")
        SQL.AppendLine("WHERE I.Konec>S.Konec")

        'všechny menší
        SQL.AppendLine("DELETE FROM #" & PredponaPromennych & "Intervaly WHERE Konec<Zacatek")

        'vypočtení částky
        SQL.AppendLine("UPDATE #" & PredponaPromennych & "Intervaly ")
        ' The price comes from dbo.VypoctiCenuSluzby for the service and interval, rounded to the
        ' core parameter for decimal places.
        SQL.AppendLine("SET CastkaHotove=ROUND(dbo.VypoctiCenuSluzby(ID, Zacatek, Konec)," & clsSQLDatabase.NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & ") ")

        'vypočtení splatnosti
        SQL.AppendLine("UPDATE #" & PredponaPromennych & "Intervaly ")
        ' The due date moves to day DenSplatnosti of the interval-end month, then Posun months.
        ' For example, with the day set to 15 and an end on the 20th, the date moves 15−20 = −5
        ' days to the 15th of that month.
        SQL.AppendLine("SET Splatnost=DATEADD(m," & Posun & ",DATEADD(d," & DenSplatnosti & "-DAY(Konec),Konec))")
        SQL.AppendLine("UPDATE #" & PredponaPromennych & "Intervaly ")
        SQL.AppendLine("SET Splatnost = DATEADD(d, -DAY(Splatnost), Splatnost) ")
        ' This catches a target day that overflowed into the next month. For example, with the day
        ' set to 31, Posun 0 and an end on the 10th of a 30-day month, +21 days lands on the 1st.
        ' Since 1 < 31−10, the date steps back to the 30th, the last day of the intended month.
        SQL.AppendLine("WHERE DAY(Splatnost)<" & DenSplatnosti & "-10")
        SQL.AppendLine("UPDATE #" & PredponaPromennych & "Intervaly ")
        SQL.AppendLine("SET Splatnost = DATEADD(d," & DenSplatnosti & "-DAY(Splatnost),Splatnost) ")
        ' Any day still past DenSplatnosti is pulled back to that day within the same month.
        SQL.AppendLine("WHERE DAY(Splatnost)>" & DenSplatnosti)
        SQL.AppendLine("UPDATE #" & PredponaPromennych & "Intervaly ")
        SQL.AppendLine("SET Splatnost = GetDate() ")
        ' A due date already in the past becomes today. The accommodation's ProdlouzeniSplatnosti
        ' days (0 when null) are added after this, so an extension still applies to such rows.
        SQL.AppendLine("WHERE Splatnost<CAST(GetDate() as DATE)")

        SQL.AppendLine("UPDATE #" & PredponaPromennych & "Intervaly ")
        SQL.AppendLine("SET Splatnost = DATEADD(d, ISNULL(U.ProdlouzeniSplatnosti, 0), Splatnost) ")
        SQL.AppendLine("FROM #" & PredponaPromennych & "Intervaly I")
        SQL.AppendLine("INNER JOIN Sluzby S ON S.ID=I.ID")
        SQL.AppendLine("INNER JOIN Ubytovani U ON U.ID=S.IDUbytovani")

        'Nakolik předpisů je třeba převést na faktury
        SQL.AppendLine("USE [" & clsPripojeni.ActualSystemCatalog & "]")
        ' The invoice part is worked out in the system catalog, where Objednavky and Pohledavky
        ' live. Mesic is the first day of the interval-end month, built from the yyyy-mm text of
        ' Konec.
        SQL.AppendLine("DECLARE @" & PredponaPromennych & "PrevodyNaFakturu TABLE (ID UNIQUEIDENTIFIER, IDPlatce INT, IDObjednavky INT, Mesic DATE, NaFakturu MONEY)")
        SQL.AppendLine("INSERT INTO @" & PredponaPromennych & "PrevodyNaFakturu")
        ' With no limit, the whole amount goes to the invoice. An amount at or above the limit is
        ' capped at the limit. A smaller amount goes to the invoice only when
        ' NefakturovatMeneNezLimit is 0; otherwise CASE yields NULL and the row is deleted below.
        SQL.AppendLine("SELECT I.IDPohledavky, I.IDPlatce, S.IDObjednavky, CONVERT(datetime,CONVERT(VARCHAR(7),I.Konec,120)+'-01',120), CASE WHEN ISNULL(OH.MesicniFakturacniLimitNaKlienta,0)=0")
        SQL.AppendLine("                       THEN I.CastkaHotove")
        SQL.AppendLine("                  WHEN OH.MesicniFakturacniLimitNaKlienta<=I.CastkaHotove")
        SQL.AppendLine("                       THEN OH.MesicniFakturacniLimitNaKlienta")
        SQL.AppendLine("                  WHEN OH.NefakturovatMeneNezLimit=0 AND OH.MesicniFakturacniLimitNaKlienta>I.CastkaHotove")
        SQL.AppendLine("                       THEN I.CastkaHotove")
        SQL.AppendLine("                  END NaFakturu")
        SQL.AppendLine("FROM #" & PredponaPromennych & "Intervaly I")
        SQL.AppendLine("INNER JOIN [" & IDInit & "].dbo.Sluzby Sl ON Sl.ID=I.ID")
        SQL.AppendLine("INNER JOIN [" & IDInit & "].dbo.Ubytovani U ON U.ID=Sl.IDUbytovani")
        SQL.AppendLine("INNER JOIN [" & IDInit & "].dbo.Skupiny S ON S.ID=U.IDSkupiny")
        SQL.AppendLine("INNER JOIN Objednavky O ON O.ID=S.IDObjednavky")
        SQL.AppendLine("LEFT JOIN [" & IDInit & "].dbo.ObjednavkyHotel OH ON OH.IDObjednavky=S.IDObjednavky")
        ' Only intervals of grouped accommodations whose order is paid by invoice take part. When
        ' FakturovatJenUbytovaniASkryteSluzby is set, only hidden services qualify.
        SQL.AppendLine("WHERE O.PlatbaFakturou=1 AND (ISNULL(OH.FakturovatJenUbytovaniASkryteSluzby,0)=0 OR Sl.Skryt=1)")
        SQL.AppendLine("DELETE FROM @" & PredponaPromennych & "PrevodyNaFakturu")
        SQL.AppendLine("WHERE ISNULL(NaFakturu,0)=0")

        'doplnění těch, které ho překročili, ale neměly by
        SQL.AppendLine("DECLARE @" & PredponaPromennych & "Navic TABLE (IDPlatce INT, IDObjednavky INT, Mesic DATE, Navic MONEY, IDPrevody UNIQUEIDENTIFIER NULL, KolikOdecist MONEY NULL)")
        SQL.AppendLine("INSERT INTO @" & PredponaPromennych & "Navic (IDPlatce, IDObjednavky, Mesic, Navic)")
        SQL.AppendLine("SELECT IDPlatce, P.IDObjednavky, P.Mesic, ")
        ' For each payer, order and month, Navic is the new invoice total plus invoiced amounts of
        ' existing receivables dated in that month, minus the limit. Only orders with a positive
        ' limit are checked.
        SQL.AppendLine("   SUM(NaFakturu)+ISNULL((SELECT SUM(CastkaFaktura) FROM Pohledavky WHERE DATEDIFF(m,P.Mesic,DUZP)=0 AND IDKlienti=P.IDPlatce AND IDObjednavky=P.IDObjednavky),0)-OH.MesicniFakturacniLimitNaKlienta as Navic")
        SQL.AppendLine("FROM @" & PredponaPromennych & "PrevodyNaFakturu P")
        SQL.AppendLine("INNER JOIN [" & IDInit & "].dbo.ObjednavkyHotel OH ON OH.IDObjednavky=P.IDObjednavky")
        SQL.AppendLine("WHERE OH.MesicniFakturacniLimitNaKlienta>0")
        SQL.AppendLine("GROUP BY IDPlatce, P.IDObjednavky, P.Mesic, OH.MesicniFakturacniLimitNaKlienta")

        'odečtení z první možné věci na fakturu
        SQL.AppendLine("DELETE FROM @" & PredponaPromennych & "Navic WHERE Navic<=0")
        ' Excess is taken back one transfer at a time. For example, with a limit of 1000, 300
        ' already invoiced and new transfers of 400 and 500, Navic is 200. The 400 row, the
        ' smallest, drops to 200, Navic reaches 0, and the month ends at 700 new plus 300
        ' existing.
        SQL.AppendLine("WHILE EXISTS(SELECT * FROM @" & PredponaPromennych & "Navic)")
        SQL.AppendLine("BEGIN")
        SQL.AppendLine("	UPDATE @" & PredponaPromennych & "Navic SET IDPrevody=NULL")
        SQL.AppendLine("	UPDATE @" & PredponaPromennych & "Navic")
        ' Each pass takes the smallest remaining positive transfer of the same payer, order and
        ' month. It deducts the smaller of that transfer and the remaining excess.
        SQL.AppendLine("	SET IDPrevody=P.ID, KolikOdecist = CASE WHEN N.Navic<P.NaFakturu THEN N.Navic ELSE P.NaFakturu END")
        SQL.AppendLine("	FROM @" & PredponaPromennych & "Navic N")
        SQL.AppendLine("	INNER JOIN @" & PredponaPromennych & "PrevodyNaFakturu P ON P.IDPlatce = N.IDPlatce AND P.IDObjednavky = N.IDObjednavky AND P.Mesic=N.Mesic AND P.NaFakturu > 0 ")
        SQL.AppendLine("	LEFT JOIN @" & PredponaPromennych & "PrevodyNaFakturu P2 ON P2.IDPlatce = N.IDPlatce AND P2.IDObjednavky = N.IDObjednavky AND P2.Mesic=N.Mesic  AND P2.NaFakturu > 0 AND P2.NaFakturu < P.NaFakturu ")
        SQL.AppendLine("	WHERE P2.ID IS NULL")
        ' Excess rows that found no transfer to reduce are dropped. Otherwise the loop could never
        ' empty @Navic.
        SQL.AppendLine("	DELETE FROM @" & PredponaPromennych & "Navic WHERE IDPrevody IS NULL ")
        SQL.AppendLine("	UPDATE @" & PredponaPromennych & "PrevodyNaFakturu ")
        SQL.AppendLine("	SET NaFakturu=NaFakturu-KolikOdecist ")
        SQL.AppendLine("	FROM @" & PredponaPromennych & "Navic N")
        SQL.AppendLine("	INNER JOIN @" & PredponaPromennych & "PrevodyNaFakturu P ON P.ID=N.IDPrevody ")
        SQL.AppendLine("	")
        SQL.AppendLine("	UPDATE @" & PredponaPromennych & "Navic")
        ' The excess shrinks by what was just deducted, and its working columns are reset for the
        ' next pass. A transfer reduced to 0 is no longer chosen, because of the NaFakturu > 0
        ' condition.
        SQL.AppendLine("	SET Navic=Navic-KolikOdecist, IDPrevody=NULL, KolikOdecist=NULL")
        SQL.AppendLine("	FROM @" & PredponaPromennych & "Navic N")
        SQL.AppendLine("	INNER JOIN @" & PredponaPromennych & "PrevodyNaFakturu P ON P.ID=N.IDPrevody ")
        SQL.AppendLine("	DELETE FROM @" & PredponaPromennych & "Navic WHERE Navic <= 0")
        SQL.AppendLine("END")

        'Vypočten částky k převedení na fakturu
        SQL.AppendLine("UPDATE #" & PredponaPromennych & "Intervaly")
        ' Whatever stays in the transfer moves from the cash part to the invoice part of the
        ' interval. Intervals without a transfer keep CastkaFaktura NULL, which becomes 0 below.
        SQL.AppendLine("SET CastkaFaktura=P.NaFakturu, CastkaHotove=I.CastkaHotove-P.NaFakturu")
        SQL.AppendLine("FROM #" & PredponaPromennych & "Intervaly I")
        SQL.AppendLine("INNER JOIN @" & PredponaPromennych & "PrevodyNaFakturu P ON P.ID=I.IDPohledavky")


        ' One receivable row per interval goes into a table variable of type dbo.DoPohledavky. Its
        ' ID is the interval's GUID, so the billing record inserted at the end points to it.
        SQL.AppendLine("DECLARE @" & PredponaPromennych & "DP as dbo.DoPohledavky")
        SQL.AppendLine("INSERT INTO @" & PredponaPromennych & "DP (ID, IDKlienti, IDKarty, TypSluzby, Zkratka, Popis, IDZdroje, ")
        SQL.AppendLine("           CastkaHotove, CastkaFaktura, DUZP, SazbaDPH, IDProvozy, ")
        SQL.AppendLine("           Splatnost, Uhrazeno, IDTypyKontUhrazeno, IDObjednavky,")
        SQL.AppendLine("           SkrytaV)")
        SQL.AppendLine("SELECT I.IDPohledavky, IDPlatce, NULL, TS.Typ, TS.Zkratka, ")
        ' The description is the service type name, the start date in dd.mm.yyyy, the end date
        ' only when it differs, and the note in brackets when it is not empty. The whole text is
        ' cut to 50 characters.
        SQL.AppendLine("           LEFT(TS.Nazev + ' ' + CONVERT(varchar(100),I.Zacatek,104) + CASE WHEN I.Konec>I.Zacatek THEN ' - ' + CONVERT(varchar(100),I.Konec,104) ELSE '' END + ISNULL(' (' + NULLIF(S.Poznamka,'') + ')',''),50), IDZdroje, ")
        SQL.AppendLine("           ISNULL(I.CastkaHotove,0), ISNULL(I.CastkaFaktura,0), I.Konec, ")
        SQL.AppendLine("           CASE WHEN ISNULL(S.Skryt,0)=1 THEN ")
        ' Hidden services take the VAT of the accommodation rate parameter. Others take the rate
        ' from the service type's VAT category, both as of the interval end.
        SQL.AppendLine("               dbo.DejSazbuDPH(" & clsSQLDatabase.NotNull(clsParametr.Hotel.SazbaDPHUbytovani.Hodnota) & ",I.Konec)")
        SQL.AppendLine("           ELSE ")
        SQL.AppendLine("               dbo.DejSazbuDPH([" & IDInit & "].dbo.DejTypSazbyDPH(TS.ID,I.Konec),I.Konec)   ")
        SQL.AppendLine("           END,")
        SQL.AppendLine("           I.IDProvozy,")
        ' With either flag set, new receivables fall due at once instead of on the computed due
        ' date.
        If Parametry.SplatneIhned Or Parametry.ZesplatnitVse Then
            SQL.AppendLine("           GetDate(),")
        Else
            SQL.AppendLine("           I.Splatnost,")
        End If
        SQL.AppendLine("           NULL,NULL, IDObjednavky, ")
        ' For a hidden service, SkrytaV points to an accommodation billing receivable. A billing
        ' covering the whole interval is preferred, then one ending at or after the interval end,
        ' then any other. Within each rank the latest end wins.
        SQL.AppendLine("           CASE WHEN S.Skryt=0 THEN NULL ELSE ")
        SQL.AppendLine("               (SELECT TOP 1 VU.IDPohledavky ")
        SQL.AppendLine("                FROM [" & IDInit & "].dbo.VyuctovaniUbytovani VU ")
        SQL.AppendLine("                WHERE VU.IDUbytovani=S.IDUbytovani AND VU.Zruseno IS NULL")
        SQL.AppendLine("                ORDER BY CASE WHEN VU.Zacatek<=I.Zacatek AND VU.Konec>=I.Konec THEN 0")
        SQL.AppendLine("                              WHEN VU.Konec>=I.Konec THEN 1")
        SQL.AppendLine("                              ELSE 2 END,")
        SQL.AppendLine("                       VU.Konec DESC")
        SQL.AppendLine("               )")
        SQL.AppendLine("           END")
        SQL.AppendLine("FROM #" & PredponaPromennych & "Intervaly I")
        SQL.AppendLine("INNER JOIN [" & IDInit & "].dbo.Sluzby S ON S.ID=I.ID")
        SQL.AppendLine("INNER JOIN [" & IDInit & "].dbo.TypyUbytovacichSluzeb TS ON TS.ID=S.IDTypyUbytovacichSluzeb")

        If Parametry.ZesplatnitVse Then
            ' With ZesplatnitVse, unpaid receivables not yet due for clients whose accommodation
            ' matches the filter are made due now. The IDs touched are captured so
            ' PohledavkyNeuhrazene is updated for exactly the same rows.
            SQL.AppendLine("DECLARE @" & PredponaPromennych & "PohledavkySluzbyID AS TABLE (ID UNIQUEIDENTIFIER)")
            SQL.AppendLine("")
            SQL.AppendLine("UPDATE P")
            SQL.AppendLine("SET P.Splatnost=GETDATE(), P.Zmeneno=GETDATE(), P.Zmenil=" & DBBase.Logged)
            SQL.AppendLine("OUTPUT INSERTED.ID INTO @" & PredponaPromennych & "PohledavkySluzbyID")
            SQL.AppendLine("FROM Pohledavky P")
            SQL.AppendLine("INNER JOIN PohledavkyNeuhrazene PN ON PN.ID=P.ID")
            SQL.AppendLine("INNER JOIN [" & IDInit & "].dbo.Ubytovani U ON U.IDKlienti=PN.IDKlienti")
            SQL.AppendLine("INNER JOIN [" & IDInit & "].dbo.Sluzby SL ON SL.IDUbytovani=U.ID")
            SQL.AppendLine("LEFT JOIN [" & IDInit & "].dbo.Skupiny S ON S.ID=U.IDSkupiny")
            SQL.AppendLine("WHERE (" & Where & ") AND U.Zruseno IS NULL AND P.Splatnost > GETDATE() AND P.Uhrazeno IS NULL AND SL.Zruseno IS NULL")
            SQL.AppendLine("")
            SQL.AppendLine("UPDATE PN")
            SQL.AppendLine("SET PN.Splatnost=GETDATE(), PN.Zmeneno=GETDATE(), PN.Zmenil=" & DBBase.Logged)
            SQL.AppendLine("FROM PohledavkyNeuhrazene PN")
            SQL.AppendLine("INNER JOIN Pohledavky P ON P.ID=PN.ID")
            SQL.AppendLine("INNER JOIN @" & PredponaPromennych & "PohledavkySluzbyID PID ON PID.ID=PN.ID")
        End If


        'vložení do pohledávek
        Dim NT As New NazvyTabulek : NT.Pohledavky = "@" & PredponaPromennych & "DP"

        ' Handlers of the signaler receive the same StringBuilder and the name of the receivable
        ' table variable. Anything they append lands before the receivable insert that follows.
        Dim S As clsHotelSignaler = clsHotelSignaler.GetSignaler
        Dim A As New clsHotelSignaler.UpravDotazVyuctovaniUbytovaniEventArgs(NT)
        A.SQL = SQL
        S.OnUpravDotazVyuctovani(Nothing, A)

        ' The shared routine inserts payments and receivables from the table variable named in NT.
        ' It has to come after the @DP table is filled above.
        SQL.AppendLine(DBBase.ZavolejVlozPlatbyAPohledavky(NT))
        If Parametry.ZesplatnitVse Then
            ' Payment of due receivables is limited to the payers of the services billed in this
            ' run, with null payers left out.
            SQL.AppendLine(DBBase.ProvedUhradySplatnychPohledavek("PN.IDKlienti IN (SELECT DISTINCT ISNULL(IDKlientiPlatce, IDKlienti) FROM [" & IDInit & "].dbo.Ubytovani U INNER JOIN [" & IDInit & "].dbo.Sluzby S ON S.IDUbytovani=U.ID INNER JOIN #" & PredponaPromennych & "Sluzby SL ON SL.ID=S.ID WHERE ISNULL(IDKlientiPlatce, IDKlienti) IS NOT NULL)"))
        End If

        'vložení vyúčtování odečtu
        SQL.AppendLine("DECLARE @" & PredponaPromennych & "IDs TABLE (ID INT)")
        ' Recording the billed intervals with their total amount means later runs treat these
        ' spans as covered, and none of the gap cases above picks them up again. The new IDs are
        ' collected in @<prefix>IDs.
        SQL.AppendLine("INSERT INTO [" & IDInit & "].dbo.VyuctovaniSluzeb (IDSluzby, Zacatek, Konec, Castka, IDPohledavky, Zmenil, Zmeneno)")
        SQL.AppendLine("OUTPUT inserted.ID INTO @" & PredponaPromennych & "IDs")
        SQL.AppendLine("SELECT I.ID, I.Zacatek, I.Konec, ISNULL(I.CastkaHotove,0)+ISNULL(I.CastkaFaktura,0), I.IDPohledavky, " & clsSQLDatabase.NotNull(DBBase.Logged) & ", GETDATE()")
        SQL.AppendLine("FROM #" & PredponaPromennych & "Intervaly I")
        SQL.AppendLine("")
        Return SQL.ToString
    End Function


    Friend Shared Sub VyuctujSluzby(Where As String, Konec As Date, Parametry As ParametryVyuctovani)
        If Parametry Is Nothing Then Parametry = New ParametryVyuctovani
        Dim SQL As New System.Text.StringBuilder

        Dim T As DataTable, IDInit As String


        IDInit = RemoteDB.InitCatalog

        ' BEGIN and COMMIT enclose the whole generated script, so the receivables and billing rows
        ' are written together.
        SQL.AppendLine("BEGIN TRAN")
        SQL.Append(VyuctujSluzbyDotaz(Where, Konec, Parametry, ""))
        SQL.AppendLine("COMMIT TRAN")
        If Parametry.MergeResultsBack Then
            SQL.AppendLine("USE [" & IDInit & "] ")
            ' With MergeResultsBack, the same batch then returns the service billing rows just
            ' inserted, using the collection's load command limited to the new IDs.
            SQL.AppendLine(TableBasedCollection(Of clsVyuctovaniSluzby, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @IDs)")
        End If
        'odpočítání ze služby je provedeno v triggeru
        T = RemoteDB.SQL(SQL.ToString, 150)

        ' The returned rows update the shared clsVyuctovaniSluzby table, so callers see the new
        ' billings without a separate reload.
        If Parametry.MergeResultsBack Then TableBasedCollection(Of clsVyuctovaniSluzby, Integer).UpdateSharedTable(T)

    End Sub


#End Region

End Class
