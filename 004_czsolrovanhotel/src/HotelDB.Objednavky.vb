' Shared query helpers for the HotelDB partial class. Each one builds T-SQL text in a
' StringBuilder, puts values straight into that text through RemoteDB.NotNull or plain
' concatenation, and runs it through RemoteDB.SQL or RemoteDB.SQLDS. The queries cover meter
' readings, date-dependent rules about which person types may use which room types, hotel orders
' and their services, and moving accommodations between groups and orders. Methods that change or
' load objects pass the returned rows to TableBasedCollection.UpdateSharedTable, so that cached
' objects match the database after the call.
Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports cz.solrovan.sys.clsJadroISKAM

Partial Public Class HotelDB
    Inherits DBBase

    ''' <summary>
    ''' Returns the first reading of the meter dated strictly after DatumOdectu. A reading on the
    ''' same date is not returned. Readings sharing the earliest later date are ordered by Zadano,
    ''' and the first of them wins. When no later reading exists, the table is empty.
    ''' </summary>
    Friend Shared Function DejNasledujiciOdecetElektromeru(ByVal IDElektromery As Integer, ByVal DatumOdectu As Date) As DataTable
        Dim Q As New Text.StringBuilder
        Q.AppendLine("")
        Q.AppendLine("DECLARE @IDElektromeru INT = " & RemoteDB.NotNull(IDElektromery))
        Q.AppendLine("DECLARE @DatumOdectu as DATETIME = " & RemoteDB.NotNull(DatumOdectu))
        Q.AppendLine("")

        Q.AppendLine("SELECT TOP(1) *")
        Q.AppendLine("FROM ElektromeryOdecty")
        Q.AppendLine("WHERE IDElektromery = @IDElektromeru AND DatumOdectu > @DatumOdectu")
        Q.AppendLine("ORDER BY DatumOdectu ASC, Zadano")

        Dim T = RemoteDB.SQL(Q.ToString)
        ' Loading the row into the shared clsElektromerOdecet table keeps the cached reading
        ' objects in step with what was just read.
        TableBasedCollection(Of clsElektromerOdecet, Integer).UpdateSharedTable(T)

        Return T
    End Function

    ''' <summary>
    ''' Builds query text that finds, for each person type and room type pair, the latest
    ''' non-cancelled setting that starts on or before Den, and keeps the pair only when that
    ''' setting's value is 1. Example: settings of 1 Jan = 1 and 1 Mar = 0 give the pair for Den 15
    ''' Feb but not for Den 15 Mar. If two non-cancelled rows share that latest start, the pair is
    ''' kept when either has value 1, and the outer GROUP BY returns it once.
    ''' </summary>
    Private Shared Function KdoSmiKamKDatuDotaz(ByVal Den As Date) As String
        Dim Q As New Text.StringBuilder

        Q.AppendLine("SELECT KSK.IDTypyOsob, KSK.IDTypyPokoju")
        Q.AppendLine("FROM KdoSmiKam KSK")
        Q.AppendLine("INNER JOIN (")
        Q.AppendLine("	SELECT KSK2.IDTypyOsob, KSK2.IDTypyPokoju, MAX(KSK2.Zacatek) as PosledniNastaveni")
        Q.AppendLine("	FROM KdoSmiKam KSK2 ")
        Q.AppendLine("	WHERE KSK2.Zacatek<=" & RemoteDB.NotNull(Den) & " AND KSK2.Zruseno IS NULL")
        Q.AppendLine("	GROUP BY KSK2.IDTypyOsob, KSK2.IDTypyPokoju) T ON T.IDTypyOsob=KSK.IDTypyOsob AND T.IDTypyPokoju=KSK.IDTypyPokoju AND T.PosledniNastaveni=KSK.Zacatek")
        Q.AppendLine("WHERE KSK.Zruseno IS NULL AND KSK.Hodnota=1")
        Q.AppendLine("GROUP BY KSK.IDTypyOsob, KSK.IDTypyPokoju")

        Return Q.ToString
    End Function

    Friend Shared Function KdoSmiKamKDatu(ByVal Den As Date) As DataTable
        Dim T As DataTable = RemoteDB.SQL(KdoSmiKamKDatuDotaz(Den))
        ' The key on (person type, room type) lets callers look a pair up directly in the returned
        ' table.
        T.PrimaryKey = {T.Columns(0), T.Columns(1)}
        Return T
    End Function

    ''' <summary>
    ''' Sets the rule for one pair from Den onward, then returns the allowed pairs valid at Den. A
    ''' pair with no earlier setting counts as 0, so setting 0 on it writes nothing. Only when the
    ''' value changes does it update a row starting exactly on Den, or insert a new one if no such
    ''' row exists.
    ''' </summary>
    Friend Shared Function NastavKdoSmiKam(ByVal IDTypOsoby As Integer, ByVal IDTypPokoje As Integer, ByVal Den As Date, ByVal NovaHodnota As Boolean) As DataTable
        Dim Q As New System.Text.StringBuilder

        Q.AppendLine("DECLARE @IDTypOsoby AS INT = " & RemoteDB.NotNull(IDTypOsoby))
        Q.AppendLine("DECLARE @IDTypPokoje as INT = " & RemoteDB.NotNull(IDTypPokoje))
        Q.AppendLine("DECLARE @Den as DATE = " & RemoteDB.NotNull(Den))
        Q.AppendLine("DECLARE @NewValue AS BIT = " & RemoteDB.NotNull(NovaHodnota))
        Q.AppendLine("DECLARE @Logged as SMALLINT =" & RemoteDB.NotNull(Logged))
        Q.AppendLine("")
        Q.AppendLine("IF (@NewValue<>ISNULL(")
        Q.AppendLine("	(SELECT TOP 1 Hodnota")
        Q.AppendLine("	FROM KdoSmiKam")
        Q.AppendLine("	WHERE IDTypyOsob=@IDTypOsoby AND IDTypyPokoju=@IDTypPokoje")
        Q.AppendLine("	AND Zruseno IS NULL AND Zacatek<=@Den")
        Q.AppendLine("	ORDER BY Zacatek DESC),0))")
        Q.AppendLine("BEGIN")
        Q.AppendLine("	UPDATE KSK")
        Q.AppendLine("	SET Hodnota=@NewValue, Zmeneno=GetDate(), Zmenil=@Logged ")
        Q.AppendLine("	FROM KdoSmiKam KSK")
        Q.AppendLine("	WHERE KSK.IDTypyOsob=@IDTypOsoby AND KSK.IDTypyPokoju=@IDTypPokoje AND KSK.Zruseno IS NULL AND KSK.Zacatek=@Den")
        Q.AppendLine("")
        ' @@ROWCOUNT must be read right after the UPDATE; any statement placed between them would
        ' change it.
        Q.AppendLine("	IF (@@ROWCOUNT=0) ")
        Q.AppendLine("	BEGIN")
        Q.AppendLine("		INSERT INTO KdoSmiKam (IDTypyOsob, IDTypyPokoju, Zacatek, Hodnota, Zmenil, Zmeneno)")
        Q.AppendLine("		VALUES (@IDTypOsoby, @IDTypPokoje, @Den, @NewValue, @Logged, GetDate())				")
        Q.AppendLine("	END")
        Q.AppendLine("")
        Q.AppendLine("END")
        ' Cleanup across every pair, not just the edited one: it cancels each non-cancelled row
        ' that repeats the value of an earlier row with no differing row between them. Example:
        ' with 1 Jan = 1, 1 Mar = 0 and 1 Apr = 1, setting 1 Mar to 1 cancels both 1 Mar and 1
        ' Apr, leaving only 1 Jan.
        Q.AppendLine("UPDATE KSK")
        Q.AppendLine("SET Zmeneno=GetDate(), Zmenil=@Logged, IDUzivateleZrusil=@Logged, Zruseno=GetDate() ")
        Q.AppendLine("FROM KdoSmiKam KSK")
        Q.AppendLine("INNER JOIN KdoSmiKam KSK2 ON KSK.IDTypyOsob=KSK2.IDTypyOsob AND KSK.IDTypyPokoju=KSK2.IDTypyPokoju AND KSK2.Zruseno IS NULL AND KSK2.Zacatek<KSK.Zacatek AND KSK2.Hodnota=KSK.Hodnota")
        Q.AppendLine("LEFT JOIN KdoSmiKam KSK3 ON KSK.IDTypyOsob=KSK3.IDTypyOsob AND KSK.IDTypyPokoju=KSK3.IDTypyPokoju AND KSK3.Zruseno IS NULL AND KSK3.Zacatek<KSK.Zacatek AND KSK3.Zacatek>KSK2.Zacatek AND KSK3.Hodnota<>KSK.Hodnota")
        Q.AppendLine("WHERE KSK.Zruseno IS NULL AND KSK3.ID IS NULL")

        ' The UPDATEs return no rows, so this SELECT is the only statement that supplies the
        ' returned table.
        Q.AppendLine(KdoSmiKamKDatuDotaz(Den))

        Dim T As DataTable = RemoteDB.SQL(Q.ToString)
        T.PrimaryKey = {T.Columns(0), T.Columns(1)}
        Return T
    End Function

    ''' <summary>
    ''' Returns the ID and Zmeneno of room types. When TypOsoby is Nothing, no filter is added and
    ''' every room type is listed. Otherwise the result is limited to the rows that the database
    ''' function KdoSmiNaKterePokoje returns for that person type and date range.
    ''' </summary>
    Friend Shared Function TypyPokojuVRozmezi(ByVal TypOsoby As clsTypOsoby, ByVal Zacatek As Date, ByVal Konec As Date) As DataTable
        Dim Q As New System.Text.StringBuilder

        Q.AppendLine("SELECT ID, Zmeneno")
        Q.AppendLine("FROM TypyPokoju TP")

        If (TypOsoby IsNot Nothing) Then
            Q.AppendLine("INNER JOIN [dbo].[KdoSmiNaKterePokoje](" & RemoteDB.NotNull(TypOsoby.ID) & ", " & RemoteDB.NotNull(Zacatek) & "," & RemoteDB.NotNull(Konec) & ") T ON T.IDTypyPokoju=TP.ID")
        End If

        Return RemoteDB.SQL(Q.ToString)
    End Function


    ''' <summary>
    ''' Returns Nothing when the order has no hotel order row; otherwise it returns the ID from the
    ''' first row found.
    ''' </summary>
    Friend Shared Function DejIDObjednavkyHotelDleIDObjednavky(ByVal IDObjednavky As Integer) As Integer?
        Dim T As DataTable = RemoteDB.SQL("SELECT ID FROM ObjednavkyHotel WHERE IDObjednavky=" & IDObjednavky)

        If T.Rows.Count > 0 Then
            Return CInt(T.Rows(0)(0))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Lists the distinct operations (Provozy, read from the system catalog) used by services of
    ''' type 'STR' across all accommodations in the order's groups.
    ''' </summary>
    Friend Shared Function DejPouziteMenzy(ByVal IDObjednavkyHotel As Integer) As DataTable
        Dim Q As New Text.StringBuilder

        Q.AppendLine("DECLARE @IDObjHotel AS INT = " & IDObjednavkyHotel)
        Q.AppendLine("")
        Q.AppendLine("SELECT DISTINCT P.ID AS ID, P.Nazev AS Nazev")
        Q.AppendLine("FROM ObjednavkyHotel OH")
        Q.AppendLine("INNER JOIN Skupiny S ON S.IDObjednavky=OH.IDObjednavky")
        Q.AppendLine("INNER JOIN Ubytovani U ON U.IDSkupiny=S.ID")
        Q.AppendLine("INNER JOIN Sluzby SL ON SL.IDUbytovani=U.ID")
        Q.AppendLine("INNER JOIN TypyUbytovacichSluzeb TS ON SL.IDTypyUbytovacichSluzeb=TS.ID")
        Q.AppendLine("INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Provozy P ON SL.IDProvozy=P.ID")
        Q.AppendLine("WHERE OH.ID=@IDObjHotel AND TS.Typ='STR'")

        Return RemoteDB.SQL(Q.ToString)
    End Function

    ''' <summary>
    ''' Groups the order's non-cancelled services by type, price and exact start and end. Because
    ''' SL.Zacatek and SL.Konec are part of the grouping, MIN and MAX simply return each group's own
    ''' dates, and Pocet counts services that are identical in these values. An empty TypSluzby adds
    ''' no type filter.
    ''' </summary>
    Friend Shared Function DejSluzbyObjednavky(ByVal ObjednavkaHotel As clsObjednavkaHotel, Optional ByVal TypSluzby As String = "") As Data.DataTable
        Dim Q As New Text.StringBuilder

        Q.AppendLine("DECLARE @IDObjHotel AS INT = " & ObjednavkaHotel.ID)
        Q.AppendLine("")
        Q.AppendLine("SELECT TS.ID AS ID, COUNT(*) AS Pocet, MAX(TS.Nazev) AS Nazev, SL.Cena AS Cena,")
        ' Shifts the shown dates by ZobrazitRano. Example: a service running from the 10th to the
        ' 13th is shown as 11th to 13th when ZobrazitRano is 1, and as 10th to 12th when it is 0.
        Q.AppendLine("   CASE WHEN TS.ZobrazitRano=1 THEN DATEADD(DAY, 1, MIN(SL.Zacatek)) ELSE MIN(SL.Zacatek) END AS Zacatek,")
        Q.AppendLine("   CASE WHEN TS.ZobrazitRano=0 THEN DATEADD(DAY, -1, MAX(SL.Konec)) ELSE MAX(SL.Konec) END AS Konec")
        Q.AppendLine("FROM ObjednavkyHotel OH")
        Q.AppendLine("INNER JOIN Skupiny S ON S.IDObjednavky=OH.IDObjednavky")
        Q.AppendLine("INNER JOIN Ubytovani U ON U.IDSkupiny=S.ID")
        Q.AppendLine("INNER JOIN Sluzby SL ON SL.IDUbytovani=U.ID")
        Q.AppendLine("INNER JOIN TypyUbytovacichSluzeb TS ON SL.IDTypyUbytovacichSluzeb=TS.ID")
        Q.AppendLine("WHERE OH.ID=@IDObjHotel")

        If TypSluzby <> "" Then Q.AppendLine("   AND TS.Typ = " & RemoteDB.NotNull(TypSluzby))

        Q.AppendLine("   AND U.Zruseno IS NULL AND S.Zruseno IS NULL AND SL.Zruseno IS NULL AND TS.Zruseno IS NULL")

        ' Nothing applies no group filter. An empty collection produces "IN (NULL)", which
        ' matches no group.
        If ObjednavkaHotel.SkupinyProTisk IsNot Nothing Then Q.AppendLine("AND S.ID IN (" & If(ObjednavkaHotel.SkupinyProTisk.Any(), String.Join(", ", ObjednavkaHotel.SkupinyProTisk.Select(Function(hb) hb.ID)), "NULL") & ")")

        Q.AppendLine("GROUP BY TS.ID, SL.Cena, TS.ZobrazitRano, SL.Zacatek, SL.Konec")
        Q.AppendLine("ORDER BY TS.ID, SL.Zacatek, SL.Konec")
        Return RemoteDB.SQL(Q.ToString)
    End Function

    ''' <summary>
    ''' Hotel orders whose system order state is not 'A', listed with the highest order number
    ''' first.
    ''' </summary>
    Friend Shared Function DejNearchivniObjednavkyDT() As DataTable
        Dim Q As New Text.StringBuilder

        Q.AppendLine("SELECT OH.ID, OH.Zmeneno ")
        Q.AppendLine("FROM ObjednavkyHotel OH")
        Q.AppendLine("INNER JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky O ON O.ID=OH.IDObjednavky ")
        Q.AppendLine("WHERE O.IDkStavyObjednavky<>'A'")
        Q.AppendLine("ORDER BY O.Cislo DESC")

        Return RemoteDB.SQL(Q.ToString)
    End Function

    ''' <summary>
    ''' Orders with at least one non-cancelled accommodation whose range includes today, compared as
    ''' a date with both ends inclusive. The accommodation's block operation must be among those
    ''' that ProvozyProCteni returns for the logged user. DISTINCT removes repeats when several
    ''' accommodations of one order match.
    ''' </summary>
    Friend Shared Function DejAktualniObjednavkyUbytovani() As DataTable
        Dim Q As New Text.StringBuilder

        Q.AppendLine("SELECT DISTINCT OH.ID, OH.Zmeneno, O.Cislo")
        Q.AppendLine("FROM ObjednavkyHotel OH")
        Q.AppendLine("	INNER JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky O")
        Q.AppendLine("	ON (OH.IDObjednavky=O.ID)")
        Q.AppendLine("   INNER JOIN Skupiny S ON S.IDObjednavky=OH.IDObjednavky")
        Q.AppendLine("   INNER JOIN Ubytovani U ON U.IDSkupiny=S.ID")
        Q.AppendLine("WHERE cast(GetDate() as DATE) BETWEEN U.Zacatek AND U.Konec AND U.Zruseno IS NULL")
        Q.AppendLine("   AND U.IDProvozyBlok IN (SELECT IDProvoz FROM [" & clsPripojeni.ActualSystemCatalog & "].dbo.ProvozyProCteni(" & DBBase.Logged & "))")
        Q.AppendLine("ORDER BY O.Cislo")

        Return RemoteDB.SQL(Q.ToString)
    End Function

    Friend Shared Function VytvorNovouObjednavku() As Integer
        Dim Q As New System.Text.StringBuilder

        ' Inside the INSERT below, SCOPE_IDENTITY() is still the new system order's ID, because it
        ' is read before the hotel row is inserted.
        Q.AppendLine(colObjednavky.DotazProVytvoreniNoveObjednavky())
        Q.AppendLine(";")
        Q.AppendLine("INSERT INTO ObjednavkyHotel ([IDObjednavky], [FakturovatJenUbytovaniASkryteSluzby], [MesicniFakturacniLimitNaKlienta], [NefakturovatMeneNezLimit], [Zmenil], [Zmeneno])")
        Q.AppendLine("SELECT ID, 0, 0, 0, Zmenil, GetDate()")
        Q.AppendLine("FROM [" & clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky")
        Q.AppendLine("WHERE ID=SCOPE_IDENTITY();")
        ' After the hotel insert, SCOPE_IDENTITY() returns the new ObjednavkyHotel ID, and that is
        ' the value this method returns. The transaction makes both inserts succeed or fail
        ' together.
        Q.AppendLine("SELECT SCOPE_IDENTITY()")

        Dim T = RemoteDB.SQL(Q.ToString, New clsSQLDatabase.QueryParams With {.Transaction = True})
        Return CInt(T.Rows(0).Item(0))
    End Function

    ''' <summary>
    ''' Attaches the accommodation to the group only while it is still ungrouped and not cancelled.
    ''' The row is then reloaded into the shared clsUbytovani table. The group's count and price
    ''' totals are not recalculated here.
    ''' </summary>
    Friend Shared Sub VlozUbytovaniDoSkupiny(ByVal Skupina As clsSkupina, ByVal Ubytovani As clsUbytovani)
        Dim Q As New System.Text.StringBuilder
        Q.AppendLine("DECLARE @ID as INT=" & RemoteDB.NotNull(Ubytovani.ID))
        Q.AppendLine("DECLARE @IDSkupiny INT=" & RemoteDB.NotNull(Skupina.ID))
        Q.AppendLine("IF EXISTS(SELECT * FROM Ubytovani WHERE ID=@ID AND IDSkupiny IS NULL AND Zruseno IS NULL)")
        Q.AppendLine("BEGIN")
        Q.AppendLine("   UPDATE Ubytovani")
        Q.AppendLine("   SET IDSkupiny= @IDSkupiny, Zmenil=" & DBBase.Logged & ", Zmeneno=GetDate()")
        ' The repeated IDSkupiny IS NULL condition keeps this UPDATE from overwriting a group that
        ' was assigned after the EXISTS check.
        Q.AppendLine("   WHERE ID=@ID AND IDSkupiny IS NULL")
        Q.AppendLine("   SELECT * FROM Ubytovani WHERE ID=@ID")
        Q.AppendLine("END")

        Dim T As DataTable = RemoteDB.SQL(Q.ToString, New clsSQLDatabase.QueryParams() With {.XActAbort = True})
        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(T)
    End Sub

    ''' <summary>
    ''' For an ungrouped, non-cancelled accommodation, creates in one transaction a system order, a
    ''' hotel order and a group of one room and one person copied from the accommodation. It then
    ''' links the accommodation to that group and copies its client onto the order. The steps rely
    ''' on SCOPE_IDENTITY() being read straight after each insert, so their order must stay as it
    ''' is.
    ''' </summary>
    Friend Shared Sub VytvorNovouObjednavkuKUbytovani(ByVal Ubytovani As clsUbytovani)
        Dim Q As New System.Text.StringBuilder
        Q.AppendLine("DECLARE @ID as INT=" & RemoteDB.NotNull(Ubytovani.ID))
        Q.AppendLine("IF EXISTS(SELECT * FROM Ubytovani WHERE ID=@ID AND IDSkupiny IS NULL AND Zruseno IS NULL)")
        Q.AppendLine("BEGIN")
        Q.AppendLine("   BEGIN TRAN")
        Q.AppendLine(colObjednavky.DotazProVytvoreniNoveObjednavky)
        Q.AppendLine("   DECLARE @IDObjednavky INT=SCOPE_IDENTITY()")
        Q.AppendLine("   INSERT INTO ObjednavkyHotel ([IDObjednavky], [FakturovatJenUbytovaniASkryteSluzby], [MesicniFakturacniLimitNaKlienta], [NefakturovatMeneNezLimit], [Zmenil], [Zmeneno])")
        Q.AppendLine("   SELECT ID, 0, 0, 0, Zmenil, GetDate()")
        Q.AppendLine("   FROM [" & clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky")
        Q.AppendLine("   WHERE ID=@IDObjednavky;")
        Q.AppendLine("   DECLARE @IDObjednavkyHotel INT=SCOPE_IDENTITY()")
        Q.AppendLine("   INSERT INTO Skupiny ([IDObjednavky],[PocetPokoju],[PocetOsob],[IDKapacity],[IDProvozyBlok],[IDTypyOsob],[Zacatek],[Konec],[CelkovaCena],[Zmenil],[Zmeneno])")
        Q.AppendLine("   SELECT @IDObjednavky, 1, 1, U.IDKapacity, U.IDProvozyBlok, U.IDTypyOsob, U.Zacatek, U.Konec, U.CelkovaCena, " & DBBase.Logged & ", GetDate()")
        Q.AppendLine("   FROM Ubytovani U")
        Q.AppendLine("   WHERE ID=@ID")
        Q.AppendLine("   UPDATE Ubytovani")
        ' SCOPE_IDENTITY() here is the ID of the Skupiny row inserted just above, because UPDATE
        ' statements do not change it.
        Q.AppendLine("   SET IDSkupiny=SCOPE_IDENTITY(), Zmenil=" & DBBase.Logged & ", Zmeneno=GetDate()")
        Q.AppendLine("   WHERE ID=@ID")
        Q.AppendLine("   UPDATE [" & clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky")
        Q.AppendLine("   SET IDKlienti=(SELECT IDKlienti FROM Ubytovani WHERE ID=@ID), Zmenil=" & DBBase.Logged & ", Zmeneno=GetDate()")
        Q.AppendLine("   WHERE ID=@IDObjednavky")
        Q.AppendLine("   COMMIT TRAN")
        Q.AppendLine("   SELECT * FROM Ubytovani WHERE ID=@ID")
        Q.AppendLine("END")


        Dim T As DataTable = RemoteDB.SQL(Q.ToString, New clsSQLDatabase.QueryParams With {.XActAbort = True})
        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(T)

    End Sub

    ''' <summary>
    ''' Detaches the accommodation from its group, then recalculates that group's totals from the
    ''' remaining non-cancelled members. Finally it reloads both rows into the shared tables; the
    ''' group table is empty when the accommodation had no group.
    ''' </summary>
    Public Shared Sub VyjmiUbytovaniZObjednavky(ByVal Ubytovani As clsUbytovani)
        Dim Q As New System.Text.StringBuilder

        Q.AppendLine("DECLARE @IDUbytovani AS INT=" & RemoteDB.NotNull(Ubytovani.ID))
        Q.AppendLine("DECLARE @IDSkupiny as INT")
        ' The group ID has to be captured before the UPDATE clears it, because the recalculation
        ' and the reload need it afterwards.
        Q.AppendLine("SELECT @IDSkupiny=IDSkupiny FROM Ubytovani WHERE ID=@IDUbytovani")
        Q.AppendLine("UPDATE Ubytovani")
        Q.AppendLine("SET IDSkupiny=NULL, PoradiPokojeSkupina=NULL, Zmenil=" & RemoteDB.NotNull(clsJadroISKAM.GetJadro().PrihlasenyUzivatel.ID) & ", Zmeneno=GetDate()")
        Q.AppendLine("FROM Ubytovani")
        Q.AppendLine("WHERE ID=@IDUbytovani AND IDSkupiny IS NOT NULL")
        Q.AppendLine("IF (@IDSkupiny IS NOT NULL)")
        Q.AppendLine("BEGIN")
        Q.AppendLine("   UPDATE S")
        ' When no members remain, the LEFT JOIN yields NULLs, and the totals become 0.
        Q.AppendLine("   SET CelkovaCena=ISNULL(NovaCena,0),")
        Q.AppendLine("   	PocetOsob=ISNULL(NovyPocetOsob,0), ")
        Q.AppendLine("   	PocetPokoju=ISNULL(NovyPocetPokoju,0), ")
        Q.AppendLine("   	Zmeneno=GetDate()")
        Q.AppendLine("   FROM Skupiny S")
        Q.AppendLine("   LEFT JOIN (")
        Q.AppendLine("   	SELECT IDSkupiny, SUM(U.CelkovaCena) as NovaCena,")
        ' Members of type 'L' are not counted as persons.
        Q.AppendLine("   		SUM(CASE WHEN U.IDkTypyUbytovani<>'L' THEN 1 ELSE 0 END) as NovyPocetOsob,")
        ' Rooms are counted by IDPokoje, or as 'L' plus PoradiPokojeSkupina when a member has no
        ' room. Example: room 5 twice, plus one member without a room with order 2 and one without
        ' a room or order, gives keys 5, 5, L2 and L0, so 3 rooms.
        Q.AppendLine("   		COUNT(DISTINCT CASE WHEN U.IDPokoje IS NULL THEN 'L'+CAST(ISNULL(U.PoradiPokojeSkupina,0) as VARCHAR(20)) ELSE CAST(U.IDPokoje as VARCHAR(20)) END) as NovyPocetPokoju")
        Q.AppendLine("   	FROM Ubytovani U")
        Q.AppendLine("   	WHERE U.Zruseno IS NULL AND U.IDSkupiny=@IDSkupiny")
        Q.AppendLine("   	GROUP BY IDSkupiny) T ON T.IDSkupiny=S.ID")
        Q.AppendLine("   WHERE (ISNULL(S.CelkovaCena,0)<>ISNULL(NovaCena,0)")
        Q.AppendLine("   	OR ISNULL(S.PocetPokoju,0)<>ISNULL(NovyPocetPokoju,0)")
        Q.AppendLine("   	OR ISNULL(S.PocetOsob,0)<>ISNULL(NovyPocetOsob,0))")
        Q.AppendLine("   	AND S.ID=@IDSkupiny")
        Q.AppendLine("END")
        ' The appended AND conditions require each load command to end in a WHERE clause.
        ' Tables(0) and Tables(1) follow the order of these two SELECTs.
        Q.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers & " AND ID=@IDUbytovani")
        Q.AppendLine(TableBasedCollection(Of clsSkupina, Integer).LoadCommandForAllMembers & " AND ID=@IDSkupiny")

        Dim DS = RemoteDB.SQLDS(Q.ToString, New clsSQLDatabase.QueryParams With {.Transaction = True, .XActAbort = True})
        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(DS.Tables(0))
        TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable(DS.Tables(1))
    End Sub
End Class
