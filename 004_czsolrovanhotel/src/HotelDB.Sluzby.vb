' Builds and runs T-SQL batches as strings for service rows in Sluzby, each tied to a stay in
' Ubytovani. PridejSluzbu adds a service to many stays in one round trip. It collects every
' inserted or extended row ID in #IDs, reprices those rows, and then reloads the affected
' services, stays and groups into the shared collections. The price functions read a single value
' from database functions and return 0 when no row comes back. The recalculation functions only
' return SQL text for a caller to run.
Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.common.clsSQLDatabase
Imports cz.solrovan.export
Imports cz.solrovan.sys

Partial Public Class HotelDB
    Inherits sys.DBBase
#Region "Smazat"
    ''' <summary>
    ''' Where is a raw SQL predicate over Ubytovani aliased U, and it is pasted in unchanged.
    ''' Cancelled stays and stays of type 'L' are always excluded. Manual price NULL means no manual
    ''' price, and the merge filters below treat it as 0.
    ''' </summary>
    Friend Shared Sub PridejSluzbu(Where As String, TypUbytovaciSluzby As clsTypUbytovaciSluzby, Datum As Date, CenaRucne As Decimal?)
        Dim SB As New StringBuilder
        SB.AppendLine("DECLARE @IDTypyUbytovacichSluzeb as SMALLINT = " & NotNull(TypUbytovaciSluzby.ID))
        SB.AppendLine("DECLARE @Datum as DATE = " & NotNull(Datum))
        SB.AppendLine("DECLARE @Logged SMALLINT = " & NotNull(Logged))
        If CenaRucne.HasValue Then
            SB.AppendLine("DECLARE @CenaRucne MONEY = " & NotNull(CenaRucne.Value))
        Else
            SB.AppendLine("DECLARE @CenaRucne MONEY = NULL")
        End If
        SB.AppendLine("")
        SB.AppendLine("CREATE TABLE #Ubyt (ID INT)")
        SB.AppendLine("INSERT INTO #Ubyt (ID) ")
        SB.AppendLine("SELECT ID")
        SB.AppendLine("FROM Ubytovani U")
        SB.AppendLine("WHERE (" & Where & ") AND U.Zruseno IS NULL AND U.IDkTypyUbytovani<>'L'")
        SB.AppendLine("CREATE TABLE #IDs (ID INT)")
        SB.AppendLine("")
        ' One-off service types get a single row per stay that starts and ends on @Datum. Other
        ' types cover one night and try to merge into an adjacent existing row before inserting.
        SB.AppendLine("IF ((SELECT Jednorazova FROM TypyUbytovacichSluzeb WHERE ID = @IDTypyUbytovacichSluzeb)=1)")
        SB.AppendLine("BEGIN")
        SB.AppendLine("	INSERT INTO Sluzby (IDTypyUbytovacichSluzeb, IDUbytovani, Skryt, Zacatek, Konec, IDProvozy, CenaRucne, Cena, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
        SB.AppendLine("	OUTPUT inserted.ID INTO #IDs")
        SB.AppendLine("	SELECT @IDTypyUbytovacichSluzeb, U.ID, TUS.Skryt, @Datum, @Datum, NULL, @CenaRucne, 0, @Logged, GETDATE(), @Logged, GETDATE()")
        SB.AppendLine("	FROM #Ubyt U")
        SB.AppendLine("   CROSS JOIN TypyUbytovacichSluzeb TUS")
        SB.AppendLine("   WHERE TUS.ID=@IDTypyUbytovacichSluzeb")
        SB.AppendLine("	")
        SB.AppendLine("END ELSE")
        SB.AppendLine("BEGIN")
        SB.AppendLine("	DECLARE @Zacatek DATE, @Konec DATE")
        ' The night is chosen by ZobrazitRano. With Datum 10th and ZobrazitRano=1 the range is 9th
        ' to 10th; otherwise it is 10th to 11th.
        SB.AppendLine("	SELECT @Zacatek = CASE WHEN ZobrazitRano=1 THEN DATEADD(d,-1,@Datum) ELSE @Datum END, ")
        SB.AppendLine("		   @Konec = CASE WHEN ZobrazitRano=1 THEN @Datum ELSE DATEADD(d,1,@Datum) END")
        SB.AppendLine("	FROM TypyUbytovacichSluzeb ")
        SB.AppendLine("	WHERE ID=@IDTypyUbytovacichSluzeb ")
        ' Existing live rows of the same type and same manual price that end exactly at @Zacatek
        ' can absorb the new night. Per stay, only the earliest-starting candidate is extended
        ' (lowest ID on ties), so each stay extends at most one row here.
        SB.AppendLine("	CREATE TABLE #Sluzby1  (IDUbytovani INT, IDSluzby INT, Zacatek DATE)")
        SB.AppendLine("	")
        SB.AppendLine("	INSERT INTO #Sluzby1 (IDUbytovani, IDSluzby, Zacatek)")
        SB.AppendLine("	SELECT U.ID, S.ID, S.Zacatek ")
        SB.AppendLine("	FROM Sluzby S")
        SB.AppendLine("	INNER JOIN #Ubyt U ON U.ID=S.IDUbytovani ")
        SB.AppendLine("	WHERE S.IDTypyUbytovacichSluzeb=@IDTypyUbytovacichSluzeb AND ISNULL(S.CenaRucne,0)=ISNULL(@CenaRucne,0) AND S.Konec = @Zacatek AND S.Zruseno IS NULL")
        SB.AppendLine("	UPDATE Sluzby")
        SB.AppendLine("	SET Konec=@Konec, Zmenil=" & NotNull(Logged) & ", Zmeneno=GETDATE()")
        SB.AppendLine("	OUTPUT inserted.ID INTO #IDs ")
        SB.AppendLine("	FROM Sluzby S ")
        SB.AppendLine("	INNER JOIN (")
        SB.AppendLine("		SELECT S1.IDUbytovani, MIN(IDSluzby) as IDSluzby")
        SB.AppendLine("		FROM #Sluzby1 S1")
        SB.AppendLine("		INNER JOIN (SELECT IDUbytovani, MIN(Zacatek) as Zacatek FROM #Sluzby1 GROUP BY IDUbytovani) S2 ON S2.IDUbytovani=S1.IDUbytovani AND S2.Zacatek=S1.Zacatek ")
        SB.AppendLine("		GROUP BY S1.IDUbytovani) T ON T.IDSluzby=S.ID ")
        ' Stays that were just extended leave #Ubyt, so they are neither extended again from the
        ' other side nor given a new row.
        SB.AppendLine("	DELETE FROM #Ubyt ")
        SB.AppendLine("	WHERE ID IN (SELECT IDUbytovani FROM Sluzby S INNER JOIN #IDs I ON I.ID = S.ID)")
        ' This mirrors the step above for rows starting exactly at @Konec. Their Zacatek is moved
        ' back to @Zacatek, and per stay the candidate with the latest Konec (then lowest ID) is
        ' chosen.
        SB.AppendLine("	CREATE TABLE #Sluzby2 (IDUbytovani INT, IDSluzby INT, Konec DATE)")
        SB.AppendLine("	")
        SB.AppendLine("	INSERT INTO #Sluzby2 (IDUbytovani, IDSluzby, Konec)")
        SB.AppendLine("	SELECT U.ID, S.ID, S.Konec ")
        SB.AppendLine("	FROM Sluzby S")
        SB.AppendLine("	INNER JOIN #Ubyt U ON U.ID=S.IDUbytovani ")
        SB.AppendLine("	WHERE S.IDTypyUbytovacichSluzeb=@IDTypyUbytovacichSluzeb AND ISNULL(S.CenaRucne,0)=ISNULL(@CenaRucne,0) AND S.Zacatek = @Konec AND S.Zruseno IS NULL")
        SB.AppendLine("	UPDATE Sluzby")
        SB.AppendLine("	SET Zacatek=@Zacatek, Zmenil=1, Zmeneno=GETDATE()")
        SB.AppendLine("	OUTPUT inserted.ID INTO #IDs ")
        SB.AppendLine("	FROM Sluzby S ")
        SB.AppendLine("	INNER JOIN (")
        SB.AppendLine("		SELECT S1.IDUbytovani, MIN(IDSluzby) as IDSluzby")
        SB.AppendLine("		FROM #Sluzby2 S1")
        SB.AppendLine("		INNER JOIN (SELECT IDUbytovani, MAX(Konec) as Konec FROM #Sluzby2 GROUP BY IDUbytovani) S2 ON S2.IDUbytovani=S1.IDUbytovani AND S2.Konec=S1.Konec")
        SB.AppendLine("		GROUP BY S1.IDUbytovani) T ON T.IDSluzby=S.ID ")
        SB.AppendLine("	DELETE FROM #Ubyt ")
        SB.AppendLine("	WHERE ID IN (SELECT IDUbytovani FROM Sluzby S INNER JOIN #IDs I ON I.ID = S.ID)")
        ' Only stays that no neighbouring row absorbed reach this insert. Cena starts at 0 and is
        ' filled in by the repricing below.
        SB.AppendLine("	INSERT INTO Sluzby (IDTypyUbytovacichSluzeb, IDUbytovani, Skryt, Zacatek, Konec, IDProvozy, CenaRucne, Cena, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
        SB.AppendLine("	OUTPUT inserted.ID INTO #IDs")
        SB.AppendLine("	SELECT @IDTypyUbytovacichSluzeb, U.ID, TUS.Skryt, @Zacatek, @Konec, NULL, @CenaRucne, 0, @Logged, GETDATE(), @Logged, GETDATE()")
        SB.AppendLine("	FROM #Ubyt U")
        SB.AppendLine("   CROSS JOIN TypyUbytovacichSluzeb TUS")
        SB.AppendLine("   WHERE TUS.ID=@IDTypyUbytovacichSluzeb")
        SB.AppendLine("END")
        ' Every row collected in #IDs, whether inserted or extended, is repriced with the database
        ' function. Prices are rounded to the configured number of decimal places, and a NULL
        ' result becomes 0.
        SB.AppendLine("UPDATE Sluzby")
        SB.AppendLine("SET Cena=ROUND(ISNULL(dbo.VypoctiCenuSluzby(S.ID, Zacatek, Konec),0)," & NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & "), Zmeneno=GETDATE()")
        SB.AppendLine("FROM Sluzby S")
        SB.AppendLine("INNER JOIN #IDs I ON I.ID=S.ID ")
        ' These three SELECTs produce the result sets in the order read as Tables(0), Tables(1)
        ' and Tables(2) below, so they must not be reordered.
        SB.AppendLine(colSluzby.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM #IDs)")
        SB.AppendLine(colUbytovani.LoadCommandForAllMembers & " AND ID IN (SELECT S.IDUbytovani FROM Sluzby S INNER JOIN #IDs I ON I.ID=S.ID)")
        SB.AppendLine(colSkupiny.LoadCommandForAllMembers & " AND ID IN (SELECT U.IDSkupiny FROM Ubytovani U INNER JOIN Sluzby S ON S.IDUbytovani=U.ID INNER JOIN #IDs I ON I.ID=S.ID WHERE U.IDSkupiny IS NOT NULL)")
        Dim DS As DataSet = RemoteDB.SQLDS(SB.ToString)
        colSluzby.UpdateSharedTable(DS.Tables(0))
        colUbytovani.UpdateSharedTable(DS.Tables(1))
        ' Stays without a group are filtered out in the SQL, so this result set can be empty. The
        ' groups collection is only refreshed when it has rows.
        If DS.Tables(2).Rows.Count > 0 Then
            colSkupiny.UpdateSharedTable(DS.Tables(2))
        End If
    End Sub

    ''' <summary>
    ''' Prices a service from its type, stay and dates through dbo.VypoctiCenuTypuSluzby, so the
    ''' service row need not exist in the database. It returns 0 when the query yields no table or
    ''' no row.
    ''' </summary>
    Friend Shared Function DejCenuSluzby(Sluzba As clsSluzba) As Decimal
        Dim SB As New StringBuilder
        SB.AppendLine("DECLARE @TypSluzby AS SMALLINT = " & CType(Sluzba.TypUbytovaciSluzby.ID, String))
        SB.AppendLine("DECLARE @IDUbyt AS INT = " & NotNull(Sluzba.Ubytovani.ID))
        SB.AppendLine("DECLARE @Zacatek AS DATE = " & NotNull(Sluzba.Zacatek))
        SB.AppendLine("DECLARE @Konec AS DATE = " & NotNull(Sluzba.Konec))
        SB.AppendLine("")
        SB.AppendLine("SELECT dbo.VypoctiCenuTypuSluzby(@TypSluzby, @IDUbyt, @Zacatek, @Konec) AS Cena")
        Dim DT As DataTable = RemoteDB.SQL(SB.ToString)
        If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
            Return CDec(DT.Rows(0).Item("Cena"))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Prices an existing service row by its ID for a given date range, which need not be the row's
    ''' stored dates. It returns 0 when no row comes back.
    ''' </summary>
    Friend Shared Function VypoctiCenuSluzby(Sluzba As clsSluzba, Zacatek As Date, Konec As Date) As Decimal
        Dim SB As New StringBuilder
        SB.AppendLine("DECLARE @ID AS INT = " & Sluzba.ID)
        SB.AppendLine("DECLARE @Zacatek AS DATE = " & NotNull(Zacatek))
        SB.AppendLine("DECLARE @Konec AS DATE = " & NotNull(Konec))
        SB.AppendLine("")
        SB.AppendLine("SELECT dbo.VypoctiCenuSluzby(@ID, @Zacatek, @Konec) AS Cena")
        Dim DT As DataTable = RemoteDB.SQL(SB.ToString)
        If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
            Return CDec(DT.Rows(0).Item("Cena"))
        Else
            Return 0
        End If
    End Function

    Friend Shared Function PrepocitejCenuSluzbyDotaz() As String
        Return PrepocitejCenuSluzebDotaz("S.ID=@ID")
    End Function

    ''' <summary>
    ''' Where is a predicate over Sluzby S and may also use Ubytovani U. Cancelled services and
    ''' services on cancelled stays are skipped. Only rows whose rounded new price differs from the
    ''' stored Cena are updated, so Zmeneno changes only on a real price change.
    ''' </summary>
    Friend Shared Function PrepocitejCenuSluzebDotaz(Where As String) As String
        Dim SB As New StringBuilder
        SB.AppendLine("UPDATE Sluzby")
        SB.AppendLine("SET Cena=NovaCena, Zmeneno=GetDate()")
        SB.AppendLine("FROM Sluzby Sl")
        SB.AppendLine("INNER JOIN  (SELECT S.ID, ROUND(ISNULL(dbo.VypoctiCenuSluzby(S.ID, S.Zacatek, S.Konec),0)," & NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & ") as NovaCena FROM Sluzby S INNER JOIN Ubytovani U ON U.ID=S.IDUbytovani AND U.Zruseno IS NULL WHERE S.Zruseno IS NULL AND (" & Where & ")) T ON T.ID=Sl.ID AND T.NovaCena<>Sl.Cena")
        Return SB.ToString
    End Function

    ''' <summary>
    ''' Formats Konec with NotNull, the same literal helper used above, and forwards Where,
    ''' Parametry and the variable prefix unchanged to the overload that takes the date as text.
    ''' </summary>
    Private Shared Function VyuctujSluzbyDotaz(Where As String, Konec As Date, Parametry As ParametryVyuctovani, PredponaPromennych As String) As String
        Return VyuctujSluzbyDotaz(Where, NotNull(Konec), Parametry, PredponaPromennych)
    End Function
#End Region

End Class
