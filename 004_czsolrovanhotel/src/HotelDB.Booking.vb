' Reads and updates the tables that map hotel data to an external booking channel. It cancels
' pairings, looks up pairing IDs, builds price periods and free-room periods for a date range, and
' reads reservation links, special rates, restrictions and services. Every query goes through
' RemoteDB.SQL, which returns a DataTable. Values are put into the SQL text through
' clsSQLDatabase.NotNull. A row counts as active while Zruseno IS NULL. The two pairing tables,
' BookingPokojeKapacity and BookingRatesTypyOsob, are inner-joined by the price and availability
' queries, so cancelling pairings removes those capacities and person types from their output.
Imports cz.solrovan.common
Imports System.Text
Imports cz.solrovan.sys

Partial Public Class HotelDB
    Inherits cz.solrovan.sys.DBBase

#Region "Cast"

#Region "BookingPokojeKapacity"

    ''' <summary>
    ''' Soft-cancels every active capacity pairing in one UPDATE. It stamps both the cancel columns
    ''' and the change columns with the current time and the Logged user ID. Afterwards
    ''' DejBookingPokojeKapacity returns an empty collection, and NahratCenyNaBooking and
    ''' NahratVolnePokoje return no rows until new pairings are stored.
    ''' </summary>
    Friend Shared Sub ZrusVsechnaParovaniBookingPokoje()
        Dim aSQL As New Text.StringBuilder
        aSQL.AppendLine("UPDATE BookingPokojeKapacity")
        aSQL.AppendLine("SET Zruseno = GETDATE(), IDUzivateleZrusil =" & Logged & ", Zmeneno = GETDATE(), Zmenil =" & Logged)
        aSQL.AppendLine("WHERE Zruseno IS NULL")

        ' Runs with the XActAbort and Transaction options, so the statement is sent as one
        ' transactional unit rather than with the default query settings.
        RemoteDB.SQL(aSQL.ToString, New clsSQLDatabase.QueryParams With {.XActAbort = True, .Transaction = True})

    End Sub

#End Region
#Region "BookingRatesTypyOsob"

    ''' <summary>
    ''' Same soft-cancel as for capacity pairings, applied to every active rate/person-type pairing.
    ''' Once these are gone, the inner join on BookingRatesTypyOsob in NahratCenyNaBooking matches
    ''' nothing.
    ''' </summary>
    Friend Shared Sub ZrusVsechnaParovaniBookingRates()
        Dim aSQL As New Text.StringBuilder
        aSQL.AppendLine("UPDATE BookingRatesTypyOsob")
        aSQL.AppendLine("SET Zruseno = GETDATE(), IDUzivateleZrusil =" & Logged & ", Zmeneno = GETDATE(), Zmenil =" & Logged)
        aSQL.AppendLine("WHERE Zruseno IS NULL")

        RemoteDB.SQL(aSQL.ToString, New clsSQLDatabase.QueryParams With {.XActAbort = True, .Transaction = True})

    End Sub

#End Region

#End Region
#Region "Get"

#Region "BookingPokojeKapacity"

    ''' <summary>
    ''' Returns the ID of the active pairing row for the given capacity, but only when exactly one
    ''' such row exists. Zero or several matches both yield Nothing, so a caller cannot tell
    ''' "unpaired" from "ambiguous".
    ''' </summary>
    Friend Shared Function DejBookingPokojKapacita(Kapacita As hotel.clsKapacita) As Integer?
        Dim DT As DataTable
        DT = RemoteDB.SQL("SELECT ID FROM BookingPokojeKapacity WHERE Zruseno IS NULL AND IDKapacity =" & clsSQLDatabase.NotNull(Kapacita.ID))

        If DT.Rows.Count = 1 Then
            ' The cell is an Object and is converted implicitly to Integer? on return.
            Return DT.Rows(0)("ID")
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Wraps every active capacity pairing row in the collection type. No ordering is requested
    ''' from the database.
    ''' </summary>
    Friend Shared Function DejBookingPokojeKapacity() As colBookingPokojeKapacity
        Return New colBookingPokojeKapacity(RemoteDB.SQL("SELECT * FROM BookingPokojeKapacity WHERE Zruseno IS NULL"))
    End Function

#End Region
#Region "BookingRatesTypyOsob"

    Friend Shared Function DejBookingRatesTypyOsob() As colBookingRatesTypyOsob
        Return New colBookingRatesTypyOsob(RemoteDB.SQL("SELECT * FROM BookingRatesTypyOsob WHERE Zruseno IS NULL"))
    End Function
#End Region

#Region "BookingPokojeKapacity"

    ''' <summary>
    ''' Overload keyed by the booking-side room ID instead of the capacity. It has the same
    ''' exactly-one rule: zero or several active rows give Nothing.
    ''' </summary>
    Friend Shared Function DejBookingPokojKapacita(IDBookingPokoj As Integer) As Integer?
        Dim DT As DataTable
        DT = RemoteDB.SQL("SELECT ID FROM BookingPokojeKapacity WHERE Zruseno IS NULL AND IDBookingPokoje =" & clsSQLDatabase.NotNull(IDBookingPokoj))

        If DT.Rows.Count = 1 Then
            Return DT.Rows(0)("ID")
        Else
            Return Nothing
        End If

    End Function

#End Region
#Region "BookingRatesTypyOsob"

    ''' <summary>
    ''' Looks up the active rate pairing for a person type by its ID. It returns the pairing row ID
    ''' only for a single match, otherwise Nothing.
    ''' </summary>
    Friend Shared Function DejBookingRateTyposoby(TypOsoby As hotel.clsTypOsoby) As Integer?
        Dim DT As DataTable
        DT = RemoteDB.SQL("SELECT ID FROM BookingRatesTypyOsob WHERE Zruseno IS NULL AND IDTypyOsob =" & clsSQLDatabase.NotNull(TypOsoby.ID))

        If DT.Rows.Count = 1 Then
            Return DT.Rows(0)("ID")
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Overload keyed by the booking-side rate ID, with the same single-match rule.
    ''' </summary>
    Friend Shared Function DejBookingRateTyposoby(IDBookingRate As Integer) As Integer?
        Dim DT As DataTable
        DT = RemoteDB.SQL("SELECT ID FROM BookingRatesTypyOsob WHERE Zruseno IS NULL AND IDBookingRate =" & clsSQLDatabase.NotNull(IDBookingRate))

        If DT.Rows.Count = 1 Then
            Return DT.Rows(0)("ID")
        Else
            Return Nothing
        End If

    End Function

#End Region

    ''' <summary>
    ''' Builds price periods per paired booking room and rate between DatumOd and DatumDo. The rows
    ''' are ordered by IDBookingPokoje, IDBookingRate and Zacatek.
    ''' </summary>
    Public Shared Function NahratCenyNaBooking(DatumOd As Date, DatumDo As Date) As DataTable
        ' The end date is capped at three years from the current moment. Now includes the time of
        ' day, so the cap carries the current clock time into the date parameter.
        If DatumDo > (Now.AddYears(3)) Then DatumDo = Now.AddYears(3)

        Dim aField As DataTable
        Dim aSQL As New System.Text.StringBuilder
        aSQL.AppendLine("DECLARE @DatumOd as Date =" & clsSQLDatabase.NotNull(DatumOd))
        aSQL.AppendLine("DECLARE @DatumDo as Date =" & clsSQLDatabase.NotNull(DatumDo))
        aSQL.AppendLine("")
        ' Cena holds the price for the whole price group. Cena1 holds the price for one fewer bed
        ' and stays NULL when no matching row exists, because it comes from a LEFT JOIN.
        aSQL.AppendLine("CREATE TABLE #TmpZmeny(ID INT, IDCenoveSkupiny INT, IDTypyOsob INT, Zacatek DATE, Konec DATE, Cena MONEY, Cena1 MONEY,IDBookingPokoje INT, IDBookingRate INT)")
        aSQL.AppendLine("")
        aSQL.AppendLine("INSERT INTO #TmpZmeny(ID, IDCenoveSkupiny, IDTypyOsob, Zacatek, Cena, IDBookingPokoje, IDBookingRate, Cena1)")
        ' First insert: for each price group and person type, the price row in force on DatumOd,
        ' which is the one with the latest Zacatek on or before it. Its Zacatek stays the real
        ' start, which can lie before DatumOd. Cena is the 'S' bed price multiplied by the group's
        ' Luzek, e.g. 500 per bed with 3 beds gives 1500.
        aSQL.AppendLine("SELECT CP.ID, CP.IDCenoveSkupiny, CP.IDTypyOsob, CP.Zacatek, CL.Cena * CS.Luzek, BPK.IDBookingPokoje, BRTO.IDBookingRate, CL1.Cena")
        aSQL.AppendLine("FROM CenyPokoju CP")
        aSQL.AppendLine("INNER JOIN ( SELECT IDCenoveSkupiny, IDTypyOsob, MAX(Zacatek) as Zacatek")
        aSQL.AppendLine("			 FROM CenyPokoju ")
        aSQL.AppendLine("			 WHERE Zruseno IS NULL AND Zacatek <= @DatumOd")
        aSQL.AppendLine("			 GROUP BY IDCenoveSkupiny, IDTypyOsob) CPF ON ")
        aSQL.AppendLine("	CPF.IDCenoveSkupiny = CP.IDCenoveSkupiny AND CP.IDTypyOsob = CPF.IDTypyOsob AND ")
        aSQL.AppendLine("	CP.Zacatek = CPF.Zacatek AND CP.Zruseno IS NULL")
        aSQL.AppendLine("INNER JOIN CenyLuzek CL ON CL.IDCenyPokoju = CP.ID AND CL.IDkTypyLuzek = 'S'")
        ' Joining Kapacity and then the pairing tables repeats each price row once per paired
        ' capacity of the group and once per paired rate of the person type.
        aSQL.AppendLine("INNER JOIN Kapacity K ON K.IDCenoveSkupiny = CP.IDCenoveSkupiny")
        aSQL.AppendLine("INNER JOIN CenoveSkupiny CS ON CS.ID = CP.IDCenoveSkupiny")
        aSQL.AppendLine("LEFT JOIN CenyLuzek CL1 ON CL1.IDCenyPokoju = CP.ID AND CL1.IDkTypyLuzek = 'N' AND CL1.Pocet = (CS.Luzek - 1)")
        aSQL.AppendLine("INNER JOIN BookingPokojeKapacity as BPK ON BPK.IDKapacity = K.ID AND BPK.Zruseno IS NULL")
        aSQL.AppendLine("INNER JOIN BookingRatesTypyOsob as BRTO ON BRTO.IDTypyOsob = CP.IDTypyOsob AND BRTO.Zruseno IS NULL")
        aSQL.AppendLine("")
        aSQL.AppendLine("")
        aSQL.AppendLine("INSERT INTO #TmpZmeny(ID, IDCenoveSkupiny, IDTypyOsob, Zacatek, Cena, IDBookingPokoje, IDBookingRate, Cena1)")
        ' Second insert: price rows that start strictly after DatumOd and strictly before DatumDo,
        ' with the same joins and price formula.
        aSQL.AppendLine("SELECT CP.ID, CP.IDCenoveSkupiny, CP.IDTypyOsob, CP.Zacatek, CL.Cena * CS.Luzek, BPK.IDBookingPokoje, BRTO.IDBookingRate, CL1.Cena")
        aSQL.AppendLine("FROM CenyPokoju CP")
        aSQL.AppendLine("INNER JOIN CenyLuzek CL ON CL.IDCenyPokoju = CP.ID AND CL.IDkTypyLuzek = 'S'")
        aSQL.AppendLine("INNER JOIN Kapacity K ON K.IDCenoveSkupiny = CP.IDCenoveSkupiny")
        aSQL.AppendLine("INNER JOIN CenoveSkupiny CS ON CS.ID = CP.IDCenoveSkupiny")
        aSQL.AppendLine("LEFT JOIN CenyLuzek CL1 ON CL1.IDCenyPokoju = CP.ID AND CL1.IDkTypyLuzek = 'N' AND CL1.Pocet = (CS.Luzek - 1)")
        aSQL.AppendLine("INNER JOIN BookingPokojeKapacity as BPK ON BPK.IDKapacity = K.ID AND BPK.Zruseno IS NULL")
        aSQL.AppendLine("INNER JOIN BookingRatesTypyOsob as BRTO ON BRTO.IDTypyOsob = CP.IDTypyOsob AND BRTO.Zruseno IS NULL")
        aSQL.AppendLine("WHERE CP.Zruseno IS NULL AND Zacatek > @DatumOd AND Zacatek < @DatumDo")
        aSQL.AppendLine("")
        ' Each row's Konec is set from the Zacatek of a later row with the same price group and
        ' person type. For example, rows starting 1 Jan and 15 Mar give the first row Konec 15
        ' Mar.
        aSQL.AppendLine("UPDATE TZ")
        aSQL.AppendLine("SET Konec = TZ2.Zacatek")
        aSQL.AppendLine("FROM #TmpZmeny TZ")
        aSQL.AppendLine("LEFT JOIN #TmpZmeny TZ2 On TZ.IDCenoveSkupiny = TZ2.IDCenoveSkupiny AND TZ.IDTypyOsob = TZ2.IDTypyOsob")
        aSQL.AppendLine("WHERE  TZ.Zacatek <TZ2.Zacatek AND TZ.Konec IS NULL")
        aSQL.AppendLine("")
        ' Rows with no later change end at @DatumDo. With DatumOd 1 Mar and DatumDo 1 Apr, the
        ' result is [1 Jan, 15 Mar) and [15 Mar, 1 Apr).
        aSQL.AppendLine("UPDATE #TmpZmeny")
        aSQL.AppendLine("SET Konec = @DatumDo")
        aSQL.AppendLine("WHERE Konec IS NULL")
        aSQL.AppendLine("")
        aSQL.AppendLine("SELECT * FROM #TmpZmeny")
        aSQL.AppendLine("ORDER BY IDBookingPokoje, IDBookingRate, Zacatek")
        aSQL.AppendLine("")




        ' Runs without QueryParams, unlike the cancel methods. The temp table exists only inside
        ' this batch.
        aField = RemoteDB.SQL(aSQL.ToString)

        Return aField

    End Function


#End Region
#Region "Volne pokoje"

    ''' <summary>
    ''' Computes free-room counts per paired booking room, as periods that start on every day where
    ''' occupancy can change. Counts start from existing rooms of each capacity and block. Rooms
    ''' with an overlapping stay or out-of-service period are removed, then rooms taken by stays
    ''' without an assigned room and by allotments are subtracted. Nothing clamps the result, so
    ''' Volnych can go below zero.
    ''' </summary>
    Public Shared Function NahratVolnePokoje(DatumOd As Date, DatumDo As Date) As DataTable
        Dim aField As DataTable
        Dim aSQL As New System.Text.StringBuilder

        ' Both dates are inclusive for the overlap filters below. Inner change points are taken
        ' strictly between them.
        aSQL.AppendLine("DECLARE @Zacatek as DATE =" & clsSQLDatabase.NotNull(DatumOd))
        aSQL.AppendLine("DECLARE @Konec as DATE =" & clsSQLDatabase.NotNull(DatumDo))
        aSQL.AppendLine("")
        aSQL.AppendLine("-- nachystám si tabulku pro výsledek (pro první den tam musí být všechny kombinace Kapacity a Bloků, ")
        aSQL.AppendLine("-- pro ostatní už jen v případě, že tam začíná nějaké ubytování)")
        aSQL.AppendLine("CREATE TABLE #Ret (Den DATE, IDKapacity INT, IDProvozyBlok SMALLINT, Volnych INT, Konec DATE)")
        aSQL.AppendLine("")
        aSQL.AppendLine("")
        aSQL.AppendLine("--Tabulka pro Allotmenty rezervace v zadanem obdobi")
        aSQL.AppendLine("CREATE TABLE #Allot (Den DATE, Konec DATE, IDKapacity INT, IDAllotmentyKapacity INT, IDProvozyBloky SMALLINT, PocetPokoju INT)")
        aSQL.AppendLine("")
        aSQL.AppendLine("--Vyplnim si Allotmenty v obdobi")
        aSQL.AppendLine("INSERT INTO #Allot")
        ' Den is the later of the allotment start and today plus OpceDny. GetDate carries time,
        ' which is dropped when stored in the DATE column. PocetPokoju keeps the allotment's room
        ' count only when that date falls before the allotment start or strictly inside it,
        ' otherwise 0. For example, for an allotment of 1–20 May, today plus OpceDny of 10 May
        ' gives Den 10 May with rooms kept, and 25 May gives 0 rooms.
        aSQL.AppendLine("SELECT CASE WHEN DATEADD(d, A.OpceDny, GetDate()) < AK.Zacatek THEN AK.Zacatek ELSE DATEADD(d, A.OpceDny, GetDate()) END AS Den, ")
        aSQL.AppendLine("AK.Konec, AK.IDKapacity, AK.ID, AK.IDProvozyBlok,  ")
        aSQL.AppendLine("CASE WHEN ((DATEADD(d, A.OpceDny, GetDate()) > AK.Zacatek) AND (DATEADD(d, A.OpceDny, GetDate()) < AK.Konec)) OR (DATEADD(d, A.OpceDny, GetDate()) < AK.Zacatek) THEN AK.PocetPokoju ELSE 0 END AS PocetPokoju")
        aSQL.AppendLine("FROM AllotmentyKapacity AK")
        aSQL.AppendLine("INNER JOIN Allotmenty A ON AK.IDAllotmenty = A.ID")
        aSQL.AppendLine("INNER JOIN BookingPokojeKapacity BPK ON AK.IDKapacity = BPK.IDKapacity AND AK.IDProvozyBlok = BPK.IDProvozyBlok AND BPK.Zruseno IS NULL")
        aSQL.AppendLine("WHERE AK.Zruseno IS NULL AND AK.Zacatek<=@Konec AND AK.Konec>=@Zacatek")
        aSQL.AppendLine("-- ********* naplním nulami *********")
        aSQL.AppendLine("-- všechny existující kombinace pro první den")
        aSQL.AppendLine("INSERT INTO #Ret (Den, IDKapacity, IDProvozyBlok, Volnych)")
        ' Seeds one row per active room's capacity and block on @Zacatek, provided that
        ' combination is paired. GROUP BY collapses the many rooms of a combination into a single
        ' row with Volnych 0.
        aSQL.AppendLine("SELECT D.Den, P.IDKapacity, P.IDProvozyBlok, 0")
        aSQL.AppendLine("FROM (SELECT @Zacatek as Den) D")
        aSQL.AppendLine("CROSS JOIN Pokoje P")
        aSQL.AppendLine("INNER JOIN BookingPokojeKapacity BPK ON P.IDKapacity = BPK.IDKapacity AND P.IDProvozyBlok = BPK.IDProvozyBlok AND BPK.Zruseno IS NULL ")
        aSQL.AppendLine("WHERE P.Zruseno IS NULL")
        aSQL.AppendLine("GROUP BY D.Den, P.IDKapacity, P.IDProvozyBlok ")
        aSQL.AppendLine("")
        aSQL.AppendLine("-- nejprve si dám do pomocné tabulky ubytování, která zasahují do uvedeného období. Bez tohoto opatření to bylo třeba pro jeden blok na QUANORO nepoužitelné")
        aSQL.AppendLine("CREATE TABLE #Ub (Zacatek DATE, Konec DATE, IDPokoje INT, IDSkupiny INT, IDKapacity SMALLINT, PoradiPokojeSkupina SMALLINT)")
        aSQL.AppendLine("")
        aSQL.AppendLine("INSERT INTO #Ub (Zacatek, Konec, IDPokoje, IDSkupiny, IDKapacity, PoradiPokojeSkupina)")
        ' Copies into #Ub the stays overlapping the range, with both ends inclusive. Later steps
        ' read #Ub many times instead of Ubytovani. NOLOCK lets this read see uncommitted rows.
        aSQL.AppendLine("SELECT DISTINCT U.Zacatek, U.Konec, U.IDPokoje, U.IDSkupiny, U.IDKapacity, U.PoradiPokojeSkupina")
        aSQL.AppendLine("FROM Ubytovani U WITH (NOLOCK)")
        aSQL.AppendLine("INNER JOIN BookingPokojeKapacity BPK ON U.IDKapacity = BPK.IDKapacity AND U.IDProvozyBlok = BPK.IDProvozyBlok AND BPK.Zruseno IS NULL")
        aSQL.AppendLine("WHERE U.Zacatek<=@Konec AND U.Konec>=@Zacatek AND U.Zruseno IS NULL")
        aSQL.AppendLine("--Zkratim ubytovania, ktore uz nie su v platnom allotmente")
        aSQL.AppendLine("UPDATE #Ub")
        ' A stay whose group belongs to an allotment and that spans the allotment's Den is cut to
        ' end on Den. Stays of groups without an allotment are not touched.
        aSQL.AppendLine("SET Konec = A.Den")
        aSQL.AppendLine("FROM #Ub Ub")
        aSQL.AppendLine("INNER JOIN Skupiny S ON S.ID = Ub.IDSkupiny")
        aSQL.AppendLine("INNER JOIN #Allot A ON A.IDAllotmentyKapacity = S.IDAllotmentyKapacity AND Ub.Zacatek < A.Den AND Ub.Konec > A.Den")
        aSQL.AppendLine("")
        aSQL.AppendLine("")
        aSQL.AppendLine("--Odstranim ubytovania, ktore su v platnom ubytovani, pretoze ich aj tak odpocitam v allotmente na zaver")
        ' Stays of allotment groups that start on or after the allotment's Den are dropped. From
        ' that day the allotment subtraction in the final steps accounts for them instead.
        aSQL.AppendLine("DELETE FROM #Ub")
        aSQL.AppendLine("FROM #Ub Ub")
        aSQL.AppendLine("INNER JOIN Skupiny S ON S.ID = Ub.IDSkupiny")
        aSQL.AppendLine("INNER JOIN #Allot A ON A.IDAllotmentyKapacity = S.IDAllotmentyKapacity AND Ub.Zacatek >= A.Den")
        aSQL.AppendLine("")
        aSQL.AppendLine("-- pro ostatní dny jen ty, kde začíná nebo končí nějaké ubytování (postupně pro ubytování s pokojem a ubytování bez pokoje)")
        aSQL.AppendLine("INSERT INTO #Ret (Den, IDKapacity, IDProvozyBlok, Volnych)")
        ' Adds change-point days. These are the starts and ends of stays with a room, the starts
        ' and ends of stays without a room (block taken from the group), the allotment Den and
        ' Konec days (Konec only before @Konec), and the starts and ends of out-of-service
        ' periods. UNION removes repeats among these selects but not against the first-day rows
        ' already in #Ret.
        aSQL.AppendLine("SELECT DISTINCT Zacatek, P.IDKapacity, P.IDProvozyBlok, 0")
        aSQL.AppendLine("FROM #Ub U")
        aSQL.AppendLine("INNER JOIN Pokoje P ON P.ID=U.IDPokoje")
        aSQL.AppendLine("INNER JOIN BookingPokojeKapacity BPK ON P.IDKapacity = BPK.IDKapacity AND P.IDProvozyBlok = BPK.IDProvozyBlok AND BPK.Zruseno IS NULL ")
        aSQL.AppendLine("WHERE U.Zacatek>@Zacatek AND U.Zacatek<@Konec")
        aSQL.AppendLine("UNION -- tady není UNION ALL, takže mi to zajistí, že nebudou duplicity")
        aSQL.AppendLine("SELECT DISTINCT Konec, P.IDKapacity, P.IDProvozyBlok, 0")
        aSQL.AppendLine("FROM #Ub U")
        aSQL.AppendLine("INNER JOIN Pokoje P ON P.ID=U.IDPokoje")
        aSQL.AppendLine("INNER JOIN BookingPokojeKapacity BPK ON P.IDKapacity = BPK.IDKapacity AND P.IDProvozyBlok = BPK.IDProvozyBlok AND BPK.Zruseno IS NULL ")
        aSQL.AppendLine("WHERE U.Konec>@Zacatek AND U.Konec<@Konec")
        aSQL.AppendLine("UNION -- tady není UNION ALL, takže mi to zajistí, že nebudou duplicity")
        aSQL.AppendLine("SELECT DISTINCT U.Zacatek, U.IDKapacity, S.IDProvozyBlok, 0")
        aSQL.AppendLine("FROM #Ub U")
        aSQL.AppendLine("INNER JOIN Skupiny S ON S.ID=U.IDSkupiny")
        aSQL.AppendLine("INNER JOIN BookingPokojeKapacity BPK ON U.IDKapacity = BPK.IDKapacity AND S.IDProvozyBlok = BPK.IDProvozyBlok AND BPK.Zruseno IS NULL ")
        aSQL.AppendLine("WHERE U.Zacatek>@Zacatek AND U.Zacatek<@Konec AND U.IDPokoje IS NULL")
        aSQL.AppendLine("UNION -- tady není UNION ALL, takže mi to zajistí, že nebudou duplicity")
        aSQL.AppendLine("SELECT DISTINCT U.Konec, U.IDKapacity, S.IDProvozyBlok, 0")
        aSQL.AppendLine("FROM #Ub U")
        aSQL.AppendLine("INNER JOIN Skupiny S ON S.ID=U.IDSkupiny")
        aSQL.AppendLine("INNER JOIN BookingPokojeKapacity BPK ON U.IDKapacity = BPK.IDKapacity AND S.IDProvozyBlok = BPK.IDProvozyBlok AND BPK.Zruseno IS NULL ")
        aSQL.AppendLine("WHERE U.Konec>@Zacatek AND U.Konec<@Konec  AND U.IDPokoje IS NULL")
        aSQL.AppendLine("UNION -- tady není UNION ALL, takže mi to zajistí, že nebudou duplicity")
        aSQL.AppendLine("SELECT DISTINCT A.Den, A.IDKapacity, A.IDProvozyBloky, 0  ")
        aSQL.AppendLine("FROM #Allot A")
        aSQL.AppendLine("UNION -- tady není UNION ALL, takže mi to zajistí, že nebudou duplicity")
        aSQL.AppendLine("SELECT DISTINCT A.Konec, A.IDKapacity, A.IDProvozyBloky, 0")
        aSQL.AppendLine("FROM #Allot A")
        aSQL.AppendLine("WHERE A.Konec < @Konec")
        aSQL.AppendLine("UNION")
        aSQL.AppendLine("SELECT Zacatek, P.IDKapacity, P.IDProvozyBlok,0")
        aSQL.AppendLine("FROM ObdobiMimoProvozPokoju OMPP")
        aSQL.AppendLine("INNER JOIN Pokoje P ON P.ID = OMPP.IDPokoje")
        aSQL.AppendLine("INNER JOIN BookingPokojeKapacity BPK ON P.IDKapacity = BPK.IDKapacity AND P.IDProvozyBlok = BPK.IDProvozyBlok AND BPK.Zruseno IS NULL ")
        aSQL.AppendLine("WHERE  OMPP.Zruseno IS NULL AND P.Zruseno IS NULL AND Zacatek BETWEEN @Zacatek AND @Konec")
        aSQL.AppendLine("UNION")
        aSQL.AppendLine("SELECT Konec, P.IDKapacity, P.IDProvozyBlok,0")
        aSQL.AppendLine("FROM ObdobiMimoProvozPokoju OMPP")
        aSQL.AppendLine("INNER JOIN Pokoje P ON P.ID = OMPP.IDPokoje")
        aSQL.AppendLine("INNER JOIN BookingPokojeKapacity BPK ON P.IDKapacity = BPK.IDKapacity AND P.IDProvozyBlok = BPK.IDProvozyBlok AND BPK.Zruseno IS NULL ")
        aSQL.AppendLine("WHERE OMPP.Zruseno IS NULL AND P.Zruseno IS NULL AND Konec BETWEEN @Zacatek AND @Konec")
        aSQL.AppendLine("")
        aSQL.AppendLine("-- volné pokoje si musím napřed spočítat do pomocné tabulky, jinak to dopadne třeba na QUANORO hodně bledě...")
        ' Lists, for each #Ret day, the active rooms of that capacity whose own capacity and block
        ' are paired. The block comes from the room, not from the #Ret row. A #Ret row whose
        ' capacity has no such room gets no candidates and keeps Volnych 0.
        aSQL.AppendLine("SELECT R.Den, R.IDKapacity, P.IDProvozyBlok, P.ID ")
        aSQL.AppendLine("INTO #PokojoTerminy")
        aSQL.AppendLine("FROM #Ret R")
        aSQL.AppendLine("LEFT JOIN Pokoje P ON P.IDKapacity=R.IDKapacity AND P.Zruseno IS NULL")
        aSQL.AppendLine("INNER JOIN BookingPokojeKapacity BPK ON P.IDKapacity = BPK.IDKapacity AND P.IDProvozyBlok = BPK.IDProvozyBlok AND BPK.Zruseno IS NULL ")
        ' Removes rooms occupied on that day by a stay assigned to the room. The stay covers the
        ' half-open span [Zacatek, Konec), so the checkout day counts as free.
        aSQL.AppendLine("DELETE FROM #PokojoTerminy ")
        aSQL.AppendLine("FROM #PokojoTerminy PT")
        aSQL.AppendLine("WHERE EXISTS(SELECT * FROM #Ub U WHERE U.Zacatek <= Den AND U.Konec>Den AND U.IDPokoje=PT.ID)")
        ' Removes rooms that are out of service on that day, using the same half-open rule.
        aSQL.AppendLine("DELETE FROM #PokojoTerminy ")
        aSQL.AppendLine("FROM #PokojoTerminy PT")
        aSQL.AppendLine("WHERE EXISTS(SELECT * FROM ObdobiMimoProvozPokoju OMPP WHERE OMPP.Zacatek <= Den AND OMPP.Konec>Den AND OMPP.IDPokoje=PT.ID AND OMPP.Zruseno IS NULL)")
        aSQL.AppendLine("")
        ' The remaining rooms are counted per day, capacity and the room's block. DISTINCT keeps a
        ' room from being counted twice.
        aSQL.AppendLine("SELECT R.Den, R.IDKapacity, R.IDProvozyBlok, COUNT(DISTINCT R.ID) as Volnych")
        aSQL.AppendLine("INTO #VolnePokoje")
        aSQL.AppendLine("FROM #PokojoTerminy R")
        aSQL.AppendLine("GROUP BY R.Den, R.IDKapacity,R.IDProvozyBlok")
        aSQL.AppendLine("")
        aSQL.AppendLine("-- nastavím počet volných pokojů podle toho, že spočítám nezrušené pokoje, na nichž není konkrétně ubytování (tj. ubytování ")
        aSQL.AppendLine("-- s nastaveným pokojem)")
        ' Copies the counts onto the matching #Ret rows. Rows with no remaining room keep 0.
        aSQL.AppendLine("UPDATE #Ret ")
        aSQL.AppendLine("SET Volnych = T.Volnych ")
        aSQL.AppendLine("FROM #Ret R")
        aSQL.AppendLine("INNER JOIN #VolnePokoje T ON T.Den=R.Den AND T.IDKapacity=R.IDKapacity AND T.IDProvozyBlok=R.IDProvozyBlok ")
        aSQL.AppendLine("")
        aSQL.AppendLine("-- odečtu v jednotlivých dnech tolik pokojů, kolik je jich v rezervacích na kapacitu bez zadaného pokoje")
        aSQL.AppendLine("UPDATE #Ret ")
        ' Subtracts stays without an assigned room that cover the day and have the same capacity
        ' and group block. Each distinct group and PoradiPokojeSkupina pair counts as one room.
        ' For example, a group holding rooms 1 and 2 subtracts 2, even if a room number appears on
        ' several stay rows.
        aSQL.AppendLine("SET Volnych=R.Volnych-S.Pocet")
        aSQL.AppendLine("FROM #Ret R")
        aSQL.AppendLine("INNER JOIN (")
        aSQL.AppendLine("	SELECT T.Den, T.IDKapacity, T.IDProvozyBlok, COUNT(*) as Pocet")
        aSQL.AppendLine("	FROM")
        aSQL.AppendLine("		(SELECT R.Den, R.IDKapacity, R.IDProvozyBlok, U.IDSkupiny, U.PoradiPokojeSkupina ")
        aSQL.AppendLine("		FROM #Ret R")
        aSQL.AppendLine("		INNER JOIN #Ub U ON U.IDPokoje IS NULL AND U.Zacatek<=R.Den AND U.Konec>R.Den AND U.IDKapacity=R.IDKapacity ")
        aSQL.AppendLine("		INNER JOIN Skupiny S ON S.ID=U.IDSkupiny AND S.IDProvozyBlok=R.IDProvozyBlok ")
        aSQL.AppendLine("        INNER JOIN BookingPokojeKapacity BPK ON U.IDKapacity = BPK.IDKapacity AND S.IDProvozyBlok = BPK.IDProvozyBlok AND BPK.Zruseno IS NULL ")
        aSQL.AppendLine("		GROUP BY R.Den, R.IDKapacity, R.IDProvozyBlok, U.IDSkupiny, U.PoradiPokojeSkupina ) T ")
        aSQL.AppendLine("	GROUP BY  T.Den, T.IDKapacity, T.IDProvozyBlok) S ON S.Den=R.Den AND S.IDKapacity=R.IDKapacity AND S.IDProvozyBlok = R.IDProvozyBlok ")
        aSQL.AppendLine("	")
        aSQL.AppendLine("")
        aSQL.AppendLine("--Teraz odcitam este allotmenty")
        aSQL.AppendLine("UPDATE #Ret")
        ' Subtracts allotment rooms, summing PocetPokoju over every allotment of the same capacity
        ' and block whose [Den, Konec) covers the day. Allotments with PocetPokoju 0 change
        ' nothing.
        aSQL.AppendLine("SET Volnych = R.Volnych - S.Pocet")
        aSQL.AppendLine("FROM #Ret R")
        aSQL.AppendLine("INNER JOIN (SELECT R.Den, R.IDKapacity, R.IDProvozyBlok, SUM(PocetPokoju) as Pocet")
        aSQL.AppendLine("           FROM #Ret R")
        aSQL.AppendLine("           INNER JOIN #Allot A ON R.IDKapacity = A.IDKapacity AND R.IDProvozyBlok = A.IDProvozyBloky ")
        aSQL.AppendLine("           WHERE R.Den >= A.Den AND R.Den < A.Konec")
        aSQL.AppendLine("           GROUP BY R.Den, R.IDKapacity, R.IDProvozyBlok) S ON S.Den=R.Den AND S.IDKapacity=R.IDKapacity AND S.IDProvozyBlok = R.IDProvozyBlok ")
        aSQL.AppendLine("")
        aSQL.AppendLine("-- vrátím výsledek")
        aSQL.AppendLine("")
        aSQL.AppendLine("")
        ' Each period's Konec is set from the Den of a later row of the same capacity and block.
        ' For example, rows on 1 Jun and 5 Jun give the first one Konec 5 Jun.
        aSQL.AppendLine("UPDATE R")
        aSQL.AppendLine("SET Konec = R2.Den")
        aSQL.AppendLine("FROM #Ret R")
        aSQL.AppendLine("LEFT JOIN #Ret R2 On R.IDKapacity = R2.IDKapacity AND R.IDProvozyBlok = R2.IDProvozyBlok")
        aSQL.AppendLine("WHERE  R.Den <R2.Den AND R.Konec IS NULL")
        aSQL.AppendLine("")
        aSQL.AppendLine("")
        ' The last period of each combination ends at @Konec.
        aSQL.AppendLine("UPDATE #Ret")
        aSQL.AppendLine("SET Konec = @Konec")
        aSQL.AppendLine("WHERE Konec IS NULL")
        aSQL.AppendLine("")
        aSQL.AppendLine("")
        ' Maps each capacity and block to its booking room ID. A combination with several active
        ' pairings produces its periods once per pairing.
        aSQL.AppendLine("SELECT IDBookingPokoje, Den as Zacatek, Konec, Volnych")
        aSQL.AppendLine("FROM #Ret")
        aSQL.AppendLine("INNER JOIN BookingPokojeKapacity BPK ON BPK.IDKapacity = #Ret.IDKapacity AND BPK.IDProvozyBlok = #Ret.IDProvozyBlok AND BPk.Zruseno IS NULL")
        aSQL.AppendLine("ORDER BY IDBookingPokoje, Zacatek")

        aField = RemoteDB.SQL(aSQL.ToString)

        Return aField

    End Function

#End Region
#Region "Booking rezervace objednavky"
    ''' <summary>
    ''' Returns the ID of the first link row for the reservation, or Nothing when there is none. No
    ''' Zruseno filter or ordering is applied, so with several rows the database decides which comes
    ''' first.
    ''' </summary>
    Public Shared Function DejBookingRezervaceObjednavka(IDRezervace As Integer) As Integer?
        Dim DT As DataTable
        DT = RemoteDB.SQL("SELECT * FROM BookingRezervaceObjednavky WHERE IDBookingRezervace = " & clsSQLDatabase.NotNull(IDRezervace))

        If DT.Rows.Count = 0 Then
            Return Nothing
        Else
            Return DT.Rows(0)("ID")
        End If

    End Function
    ''' <summary>
    ''' Same lookup keyed by the order ID instead of the reservation, with the same first-row and
    ''' Nothing rules.
    ''' </summary>
    Public Shared Function DejBookingRezervaceObjednavkaDleObjednavky(IDObjednavky As Integer) As Integer?
        Dim DT As DataTable
        DT = RemoteDB.SQL("SELECT * FROM BookingRezervaceObjednavky WHERE IDObjednavky = " & clsSQLDatabase.NotNull(IDObjednavky))

        If DT.Rows.Count = 0 Then
            Return Nothing
        Else
            Return DT.Rows(0)("ID")
        End If

    End Function
#End Region
#Region "Special rates"
    ''' <summary>
    ''' Returns all active special-rate rows regardless of dates.
    ''' </summary>
    Public Shared Function DejBookingSpecialniCeny() As DataTable
        Return RemoteDB.SQL("SELECT * FROM BookingSpecialniCeny WHERE Zruseno IS NULL")
    End Function
    ''' <summary>
    ''' Overlap test with both ends inclusive. For a 1–10 Jun query, a row from 10 Jun to 15 Jun is
    ''' included and one starting 11 Jun is not.
    ''' </summary>
    Public Shared Function DejBookingSpecialniCenyVObdobi(DatumOd As Date, DatumDo As Date) As DataTable
        Return RemoteDB.SQL("SELECT * FROM BookingSpecialniCeny WHERE Zruseno IS NULL AND Zacatek <= " & clsSQLDatabase.NotNull(DatumDo) & " AND Konec >= " & clsSQLDatabase.NotNull(DatumOd))

    End Function
#End Region

    ''' <summary>
    ''' Returns all active restriction rows regardless of dates.
    ''' </summary>
    Public Shared Function DejBookingOmezeni() As DataTable
        Return RemoteDB.SQL("SELECT * FROM BookingOmezeni WHERE Zruseno IS NULL")
    End Function
    ''' <summary>
    ''' Uses the same inclusive overlap test as the special rates: the row starts on or before
    ''' DatumDo and ends on or after DatumOd.
    ''' </summary>
    Public Shared Function DejBookingOmezeniVObdobi(DatumOd As Date, DatumDo As Date) As DataTable
        Return RemoteDB.SQL("SELECT * FROM BookingOmezeni WHERE Zruseno IS NULL AND Zacatek <= " & clsSQLDatabase.NotNull(DatumDo) & " AND Konec >= " & clsSQLDatabase.NotNull(DatumOd))
    End Function



#Region "Booking Sluzba"
    ''' <summary>
    ''' Vrati Sluzby pro potreby Booking.com
    ''' </summary>
    Public Shared Function DejBookingSluzby() As DataTable
        ' Unlike the other readers, no Zruseno filter is applied, so every row of the table is
        ' returned.
        Return RemoteDB.SQL("SELECT * FROM BookingSluzby")
    End Function
#End Region


End Class
