' Each routine builds one T-SQL batch and runs it through RemoteDB on hotel data, joined against
' the Objednavky and Pohledavky tables in the catalog named by
' sys.clsPripojeni.ActualSystemCatalog. Cancelling rejects one order or every unconfirmed overdue
' one: it stamps the order's accommodations and groups as cancelled and sets the order state to
' 'Z'. It skips any order that has an accommodation of type 'O' or 'U'. The other routines return
' day and service counts for an order, recompute stored accommodation prices, or bulk-create
' numbered rooms and refresh the shared in-memory tables afterwards.
Imports System.Text
Imports cz.solrovan.common

Partial Public Class HotelDB
    Inherits sys.DBBase

    ''' <summary>
    ''' Returns the number of rows changed, or -1 when the order was left alone because one of its
    ''' accommodations has type 'O' or 'U'. Example: 3 accommodations in 2 groups give 3 + 2 + 1 =
    ''' 6.
    ''' </summary>
    Friend Shared Function zamitniObjednavku(ByVal Objednavka As clsObjednavkaHotel) As Integer
        Dim t As New StringBuilder
        t.AppendLine("DECLARE @Zmenil smallint=" & clsSQLDatabase.NotNull(sys.clsJadroISKAM.GetJadro().PrihlasenyUzivatel.ID))
        t.AppendLine("DECLARE @IDObjednavky int=" & clsSQLDatabase.NotNull(Objednavka.Objednavka.ID))
        t.AppendLine("")
        ' Snapshots the order's accommodations first, so the type check and the cancel update both
        ' work on the same set of rows.
        t.AppendLine("SELECT Ubytovani.*")
        t.AppendLine("INTO #Tmp")
        t.AppendLine("FROM ObjednavkyHotel OH")
        t.AppendLine("INNER JOIN [" & sys.clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky O ON O.ID=OH.IDObjednavky ")
        t.AppendLine("INNER JOIN Skupiny S ON S.IDObjednavky=O.ID")
        t.AppendLine("INNER JOIN Ubytovani ON Ubytovani.IDSkupiny=S.ID ")
        t.AppendLine("WHERE O.ID=@IDObjednavky ")
        t.AppendLine("")
        ' -1 survives only when the IF block below is skipped, which tells the caller the
        ' rejection was refused.
        t.AppendLine("DECLARE @PocetZmen int=-1")
        t.AppendLine("")
        ' An order with no groups leaves #Tmp empty, so the test passes and only the order row is
        ' changed, returning 1.
        t.AppendLine("IF NOT EXISTS(SELECT * FROM #Tmp WHERE IDkTypyUbytovani IN ('O','U'))")
        t.AppendLine("BEGIN")
        t.AppendLine("   SET @PocetZmen=0")
        t.AppendLine("	UPDATE Ubytovani")
        t.AppendLine("	SET Zmenil=@Zmenil,Zmeneno=GETDATE(),IDUzivateleZrusil=@Zmenil,Zruseno=GETDATE()")
        t.AppendLine("	FROM Ubytovani U")
        t.AppendLine("	INNER JOIN #Tmp T ON T.ID=U.ID ")
        t.AppendLine("	")
        t.AppendLine("	SET @PocetZmen=@@ROWCOUNT ")
        t.AppendLine("	")
        t.AppendLine("	UPDATE Skupiny ")
        t.AppendLine("	SET IDUzivateleZrusil=@Zmenil,Zmenil=@Zmenil,Zmeneno=GETDATE(),Zruseno=GETDATE()")
        t.AppendLine("	FROM Skupiny S")
        t.AppendLine("	INNER JOIN ObjednavkyHotel OH ON OH.IDObjednavky=S.IDObjednavky ")
        t.AppendLine("   WHERE OH.IDObjednavky=@IDObjednavky")
        ' Each @@ROWCOUNT is read right after its UPDATE, because any later statement would reset
        ' it.
        t.AppendLine("   SET @PocetZmen=@@ROWCOUNT+@PocetZmen")
        t.AppendLine("")
        t.AppendLine("	UPDATE [" & sys.clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky")
        t.AppendLine("	SET IDkStavyObjednavky='Z',Zmenil=@Zmenil,Zmeneno=GETDATE()")
        t.AppendLine("	WHERE ID=@IDObjednavky ")
        t.AppendLine("	")
        t.AppendLine("   SET @PocetZmen=@@ROWCOUNT+@PocetZmen")
        t.AppendLine("END")
        t.AppendLine("")
        t.AppendLine("SELECT @PocetZmen ")
        ' SELECT INTO returns no result set, so the final SELECT @PocetZmen is the first and only
        ' table.
        Return CInt(RemoteDB.SQL(t.ToString).Rows(0).Item(0))
    End Function

    ''' <summary>
    ''' Rejects in one batch every hotel order still in state 'N' whose PotvrditDo has passed,
    ''' writing progress lines to the log identified by IDUlohyLogy.
    ''' </summary>
    Friend Shared Sub ZamitniNepotvrzeneObjednavky(ByVal IDUlohyLogy As Integer)
        Dim s As New StringBuilder
        s.AppendLine("DECLARE @Zmenil smallint=" & clsSQLDatabase.NotNull(sys.clsJadroISKAM.GetJadro().PrihlasenyUzivatel.ID))
        s.AppendLine("DECLARE @IDLogu INT=" & clsSQLDatabase.NotNull(IDUlohyLogy))
        s.AppendLine(sys.DBBase.PridejTextDoLogu("'Začátek zamítnutí nepotvrzených objednávek.'"))
        s.AppendLine("SELECT O.ID")
        s.AppendLine("INTO #TempObjednavky")
        s.AppendLine("FROM [" & sys.clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky O")
        s.AppendLine("INNER JOIN ObjednavkyHotel OH ON OH.IDObjednavky=O.ID")
        s.AppendLine("WHERE O.PotvrditDo<GetDate() AND O.IDkStavyObjednavky='N'")
        s.AppendLine("ORDER BY O.Cislo DESC")
        s.AppendLine("")
        ' Each log line is placed right after the statement it counts, so that @@ROWCOUNT still
        ' refers to that statement.
        s.AppendLine(sys.DBBase.PridejTextDoLogu(" CAST((SELECT @@ROWCOUNT) AS VARCHAR(80)) + ' objednávek k zamítnutí.'"))

        ' Collects the accommodations of all candidate orders, so that orders with a stay of type
        ' 'O' or 'U' can be dropped before anything is changed.
        s.AppendLine("SELECT Ubytovani.*")
        s.AppendLine("INTO #Tmp")
        s.AppendLine("FROM ObjednavkyHotel OH")
        s.AppendLine("INNER JOIN #TempObjednavky O ON O.ID=OH.IDObjednavky ")
        s.AppendLine("INNER JOIN Skupiny S ON S.IDObjednavky=O.ID")
        s.AppendLine("INNER JOIN Ubytovani ON Ubytovani.IDSkupiny=S.ID ")
        s.AppendLine("")
        s.AppendLine("--Odstranim objednavky ktore maju ubytovanie uz v stave ubytovan alebo odhlasen")
        s.AppendLine("DELETE FROM #TempObjednavky")
        s.AppendLine("WHERE ID IN (SELECT DISTINCT S.IDObjednavky")
        s.AppendLine("                FROM #Tmp T ")
        s.AppendLine("               INNER JOIN Skupiny S ON T.IDSkupiny = S.ID")
        s.AppendLine("               WHERE T.IDkTypyUbytovani IN('O','U'))")
        s.AppendLine("")
        s.AppendLine(sys.DBBase.PridejTextDoLogu(" CAST((SELECT @@ROWCOUNT) AS VARCHAR(80)) + ' objednávek má platné ubytování a nebudou zamítnuty.'"))
        s.AppendLine("")
        ' Removes the accommodations of the orders just dropped, so that only the remaining
        ' orders' stays get cancelled.
        s.AppendLine("DELETE FROM #Tmp")
        s.AppendLine("WHERE IDSkupiny NOT IN (SELECT S.ID")
        s.AppendLine("                        FROM #TempObjednavky TOB")
        s.AppendLine("                        INNER JOIN Skupiny S ON TOB.ID = S.IDObjednavky)")
        s.AppendLine("")
        s.AppendLine("")
        ' After both deletes no row left in #Tmp has type 'O' or 'U', so one side of this test
        ' holds. With no orders left, the updates simply touch no rows.
        s.AppendLine("IF NOT EXISTS(SELECT * FROM #Tmp) OR EXISTS(SELECT * FROM #Tmp WHERE IDkTypyUbytovani NOT IN('O','U'))")
        s.AppendLine("BEGIN")
        s.AppendLine("	UPDATE Ubytovani")
        s.AppendLine("	SET Zmenil=@Zmenil,Zmeneno=GETDATE(),IDUzivateleZrusil=@Zmenil,Zruseno=GETDATE()")
        s.AppendLine("	FROM Ubytovani U")
        s.AppendLine("	INNER JOIN #Tmp T ON T.ID=U.ID ")
        s.AppendLine("	")
        s.AppendLine("	 ")
        s.AppendLine(sys.DBBase.PridejTextDoLogu(" CAST((SELECT @@ROWCOUNT) AS VARCHAR(80)) + ' zrušených ubytování.'"))
        s.AppendLine("	")
        s.AppendLine("	UPDATE Skupiny ")
        s.AppendLine("	SET IDUzivateleZrusil=@Zmenil,Zmenil=@Zmenil,Zmeneno=GETDATE(),Zruseno=GETDATE()")
        s.AppendLine("	FROM Skupiny S")
        s.AppendLine("	INNER JOIN ObjednavkyHotel OH ON OH.IDObjednavky=S.IDObjednavky ")
        s.AppendLine("   INNER JOIN #TempObjednavky O ON O.ID=OH.IDObjednavky ")
        s.AppendLine("   ")
        s.AppendLine(sys.DBBase.PridejTextDoLogu(" CAST((SELECT @@ROWCOUNT) AS VARCHAR(8000)) + ' zrušených skupin.'"))
        s.AppendLine("")
        s.AppendLine("	UPDATE [" & sys.clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky")
        s.AppendLine("	SET IDkStavyObjednavky='Z',Zmenil=@Zmenil,Zmeneno=GETDATE()")
        s.AppendLine("	WHERE ID IN (SELECT ID FROM #TempObjednavky) ")
        s.AppendLine("	")
        s.AppendLine("")
        s.AppendLine(sys.DBBase.PridejTextDoLogu(" CAST((SELECT @@ROWCOUNT) AS VARCHAR(80)) + ' zamítnutých objednávek.'"))
        s.AppendLine("   ")
        s.AppendLine("END")
        s.AppendLine("")
        ' XActAbort and Transaction are both requested, so the cancellation of accommodations,
        ' groups and orders is sent as one unit.
        RemoteDB.SQL(s.ToString, New clsSQLDatabase.QueryParams With {.XActAbort = True, .Transaction = True})
    End Sub


    ''' <summary>
    ''' Returns rows of (Nazev, Pocet, Sluzby, Neskryte): bed-days and room-days with Sluzby 0, then
    ''' per service type either summed days for recurring services or counts for one-off ones.
    ''' WherePohledavky is raw SQL over Pohledavky columns. When it is empty, all live stays count;
    ''' otherwise only billed stays and services whose receivable matches it.
    ''' </summary>
    Friend Shared Function DejStatistikuObjednavky(ByVal IDObjednavky As Integer, ByVal WherePohledavky As String) As DataTable
        Try
            Dim s As New StringBuilder
            Dim DBC As String = sys.clsPripojeni.ActualSystemCatalog
            s.AppendLine("DECLARE @IDObjednavky AS INT")
            s.AppendLine("SET @IDObjednavky = " & clsSQLDatabase.NotNull(IDObjednavky))
            If WherePohledavky = "" Then
                ' A stay without a room gets the key -(IDSkupiny*1000 + PoradiPokojeSkupina), for
                ' example group 12, slot 3 gives -12003. Stays sharing a group slot then count as
                ' one room. This holds only while PoradiPokojeSkupina is below 1000.
                s.AppendLine("SELECT U.ID, U.Zacatek, U.Konec, ISNULL(U.IDPokoje,-U.IDSkupiny*1000-U.PoradiPokojeSkupina) as IDPokoje, U.IDKlienti")
                s.AppendLine("INTO #Temp ")
                s.AppendLine("FROM Ubytovani U")
                s.AppendLine("INNER JOIN Skupiny Sk ON Sk.ID=U.IDSkupiny")
                s.AppendLine("INNER JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky O ON O.ID=Sk.IDObjednavky")
                s.AppendLine("LEFT JOIN Pokoje P ON U.IDPokoje=P.ID")
                s.AppendLine("WHERE O.ID=@IDObjednavky")
                s.AppendLine("		AND U.IDkTypyUbytovani <> 'L' AND U.Zruseno IS NULL AND Sk.Zruseno IS NULL")
            Else
                ' In billed mode the dates come from VyuctovaniUbytovani, so only the billed span
                ' of each stay is counted.
                s.AppendLine("SELECT U.ID, VU.Zacatek, VU.Konec, ISNULL(U.IDPokoje,-U.IDSkupiny*1000-U.PoradiPokojeSkupina) as IDPokoje, U.IDKlienti")
                s.AppendLine("INTO #Temp ")
                s.AppendLine("FROM Ubytovani U")
                s.AppendLine("INNER JOIN VyuctovaniUbytovani VU ON VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL")
                s.AppendLine("INNER JOIN [" & DBC & "].dbo.Pohledavky Po ON Po.ID=VU.IDPohledavky")
                s.AppendLine("INNER JOIN Skupiny Sk ON Sk.ID=U.IDSkupiny")
                s.AppendLine("INNER JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky O ON O.ID=Sk.IDObjednavky")
                s.AppendLine("LEFT JOIN Pokoje P ON U.IDPokoje=P.ID")
                s.AppendLine("WHERE O.ID=@IDObjednavky")
                s.AppendLine("		AND U.IDkTypyUbytovani <> 'L' AND U.Zruseno IS NULL AND Sk.Zruseno IS NULL")
                s.AppendLine("       AND Po.ID IN (SELECT ID FROM [" & DBC & "].dbo.Pohledavky WHERE IDObjednavky=@IDObjednavky AND " & WherePohledavky & ")")

                ' #VS holds the live service billings for the matching receivables. The service
                ' blocks below read their dates from it, not from Sluzby.
                s.AppendLine("SELECT VS.*")
                s.AppendLine("INTO #VS")
                s.AppendLine("FROM [" & DBC & "].dbo.Pohledavky P")
                s.AppendLine("INNER JOIN VyuctovaniSluzeb VS ON VS.IDPohledavky=P.ID AND VS.Zruseno IS NULL")
                s.AppendLine("INNER JOIN Sluzby Sl ON Sl.ID=VS.IDSluzby")
                s.AppendLine("   AND Sl.Zruseno IS NULL")
                s.AppendLine("   AND P.ID IN (SELECT ID FROM [" & DBC & "].dbo.Pohledavky WHERE IDObjednavky=@IDObjednavky AND " & WherePohledavky & ")")
            End If
            s.AppendLine("")
            ' ZacatekPokojodny moves a stay's start to the latest end of another client's earlier
            ' stay in the same room that ends inside it. Example: A stays days 1–5 and B days 3–8,
            ' so B starts counting at 5.
            s.AppendLine("SELECT *,")
            s.AppendLine("(SELECT ISNULL(MAX(T3.Konec),T.Zacatek)")
            s.AppendLine("   FROM #Temp T3")
            s.AppendLine("   WHERE  T3.IDPokoje = T.IDPokoje AND T.IDKlienti <> T3.IDKlienti")
            s.AppendLine("       AND T3.Zacatek<T.Zacatek AND T3.Konec>T.Zacatek AND T3.Konec<T.Konec)")
            s.AppendLine("AS ZacatekPokojodny")
            s.AppendLine("INTO #Temp2")
            s.AppendLine("FROM #Temp T;")
            s.AppendLine("")
            s.AppendLine("--Lůžkodny")
            ' Bed-days count every stay in full; with A and B above that is 4 + 5 = 9. When #Temp
            ' is empty, SUM yields NULL, not 0.
            s.AppendLine("SELECT 'Luzkodny' AS Nazev, SUM(DATEDIFF(d,Zacatek,Konec)) AS Pocet, 0 AS Sluzby, 0 AS Neskryte")
            s.AppendLine("FROM #Temp")
            s.AppendLine("UNION ALL")
            s.AppendLine("--Pokojodny")
            ' Drops stays fully covered by another client's stay in the same room. On identical
            ' spans only the highest IDKlienti is kept. In the example, A 4 + B 3 = 7 room-days,
            ' matching days 1–8.
            s.AppendLine("SELECT 'Pokojodny' AS Nazev, SUM(DATEDIFF(d,ZacatekPokojodny,Konec)) AS Pocet, 0 AS Sluzby, 0 AS Neskryte")
            s.AppendLine("   FROM #Temp2 T")
            s.AppendLine("   WHERE NOT EXISTS (SELECT * ")
            s.AppendLine("       FROM #Temp2 T2")
            s.AppendLine("       WHERE T2.IDPokoje = T.IDPokoje AND T.IDKlienti <> T2.IDKlienti")
            s.AppendLine("           AND T2.Zacatek<=T.Zacatek AND (T2.Konec>T.Konec OR (T2.Konec=T.Konec AND T2.IDKlienti>T.IDKlienti)))")
            s.AppendLine("")
            s.AppendLine("--Všechny služby nejprve nejednorázové")
            s.AppendLine("UNION ALL")
            ' Non-hidden types (Skryt = 0) appear twice, once with Neskryte 0 and again with
            ' Neskryte 1, so the caller picks the set by flag.
            If WherePohledavky = "" Then
                s.AppendLine("SELECT TS.Nazev AS Nazev, SUM (DATEDIFF(d,Sl.Zacatek,Sl.Konec)) Pocet, 1 AS Sluzby, 0 AS Neskryte")
                s.AppendLine("FROM #Temp U")
                s.AppendLine("INNER JOIN Sluzby Sl ON U.ID=Sl.IDUbytovani")
                s.AppendLine("INNER JOIN TypyUbytovacichSluzeb TS ON Sl.IDTypyUbytovacichSluzeb = TS.ID")
                s.AppendLine("   WHERE TS.Jednorazova = 0 AND Sl.Zruseno IS NULL")
                s.AppendLine("GROUP BY TS.ID, TS.Nazev")
                s.AppendLine("--Pak všechny služby jednorázové")
                s.AppendLine("UNION ALL")
                s.AppendLine("SELECT TS.Nazev AS Nazev, COUNT(*) Pocet, 1 AS Sluzby, 0 AS Neskryte")
                s.AppendLine("FROM #Temp U")
                s.AppendLine("INNER JOIN Sluzby Sl ON U.ID=Sl.IDUbytovani")
                s.AppendLine("INNER JOIN TypyUbytovacichSluzeb TS ON Sl.IDTypyUbytovacichSluzeb = TS.ID")
                s.AppendLine("   WHERE TS.Jednorazova = 1 AND Sl.Zruseno IS NULL")
                s.AppendLine("GROUP BY TS.ID, TS.Nazev")
                s.AppendLine("--Pak neskryté služby nejprve nejednorázové")
                s.AppendLine("UNION ALL")
                s.AppendLine("SELECT TS.Nazev AS Nazev, SUM(DATEDIFF(d,Sl.Zacatek,Sl.Konec)) Pocet, 1 AS Sluzby, 1 AS Neskryte")
                s.AppendLine("FROM #Temp U")
                s.AppendLine("INNER JOIN Sluzby Sl ON U.ID=Sl.IDUbytovani")
                s.AppendLine("INNER JOIN TypyUbytovacichSluzeb TS ON Sl.IDTypyUbytovacichSluzeb = TS.ID")
                s.AppendLine("   WHERE TS.Jednorazova = 0 AND TS.Skryt = 0 AND Sl.Zruseno IS NULL")
                s.AppendLine("GROUP BY TS.ID, TS.Nazev")
                s.AppendLine("--Nakonec neskryté služby jednorázové")
                s.AppendLine("UNION ALL")
                s.AppendLine("SELECT TS.Nazev AS Nazev, COUNT(*) Pocet, 1 AS Sluzby, 1 AS Neskryte")
                s.AppendLine("FROM #Temp U")
                s.AppendLine("INNER JOIN Sluzby Sl ON U.ID=Sl.IDUbytovani")
                s.AppendLine("INNER JOIN TypyUbytovacichSluzeb TS ON Sl.IDTypyUbytovacichSluzeb= TS.ID")
                s.AppendLine("   WHERE TS.Jednorazova = 1 AND TS.Skryt = 0 AND Sl.Zruseno IS NULL")
                s.AppendLine("GROUP BY TS.ID,TS.Nazev")
            Else
                ' #VS already excludes cancelled services through its join, so these blocks repeat
                ' the same four groupings over billed service periods.
                s.AppendLine("SELECT TS.Nazev AS Nazev, SUM (DATEDIFF(d,VS.Zacatek,VS.Konec)) Pocet, 1 AS Sluzby, 0 AS Neskryte")
                s.AppendLine("FROM #VS VS ")
                s.AppendLine("INNER JOIN Sluzby Sl ON VS.IDSluzby=Sl.ID")
                s.AppendLine("INNER JOIN TypyUbytovacichSluzeb TS ON Sl.IDTypyUbytovacichSluzeb = TS.ID")
                s.AppendLine("   WHERE TS.Jednorazova = 0 ")
                s.AppendLine("GROUP BY TS.ID, TS.Nazev")
                s.AppendLine("--Pak všechny služby jednorázové")
                s.AppendLine("UNION ALL")
                s.AppendLine("SELECT TS.Nazev AS Nazev, COUNT(*) Pocet, 1 AS Sluzby, 0 AS Neskryte")
                s.AppendLine("FROM #VS VS ")
                s.AppendLine("INNER JOIN Sluzby Sl ON VS.IDSluzby=Sl.ID")
                s.AppendLine("INNER JOIN TypyUbytovacichSluzeb TS ON Sl.IDTypyUbytovacichSluzeb = TS.ID")
                s.AppendLine("   WHERE TS.Jednorazova = 1 AND Sl.Zruseno IS NULL")
                s.AppendLine("GROUP BY TS.ID, TS.Nazev")
                s.AppendLine("--Pak neskryté služby nejprve nejednorázové")
                s.AppendLine("UNION ALL")
                s.AppendLine("SELECT TS.Nazev AS Nazev, SUM(DATEDIFF(d,VS.Zacatek,VS.Konec)) Pocet, 1 AS Sluzby, 1 AS Neskryte")
                s.AppendLine("FROM #VS VS ")
                s.AppendLine("INNER JOIN Sluzby Sl ON VS.IDSluzby=Sl.ID")
                s.AppendLine("INNER JOIN TypyUbytovacichSluzeb TS ON Sl.IDTypyUbytovacichSluzeb = TS.ID")
                s.AppendLine("   WHERE TS.Jednorazova = 0 AND TS.Skryt = 0 AND Sl.Zruseno IS NULL")
                s.AppendLine("GROUP BY TS.ID, TS.Nazev")
                s.AppendLine("--Nakonec neskryté služby jednorázové")
                s.AppendLine("UNION ALL")
                s.AppendLine("SELECT TS.Nazev AS Nazev, COUNT(*) Pocet, 1 AS Sluzby, 1 AS Neskryte")
                s.AppendLine("FROM #VS VS ")
                s.AppendLine("INNER JOIN Sluzby Sl ON VS.IDSluzby=Sl.ID")
                s.AppendLine("INNER JOIN TypyUbytovacichSluzeb TS ON Sl.IDTypyUbytovacichSluzeb= TS.ID")
                s.AppendLine("   WHERE TS.Jednorazova = 1 AND TS.Skryt = 0 AND Sl.Zruseno IS NULL")
                s.AppendLine("GROUP BY TS.ID,TS.Nazev")
            End If

            Return RemoteDB.SQL(s.ToString)
        Catch ex As Exception
            ' The exception is logged and rethrown with its original stack, so callers still see
            ' the failure.
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Where is raw SQL that may refer to aliases U (Ubytovani) and Sk (left-joined Skupiny). An
    ''' empty string does nothing rather than repricing every row.
    ''' </summary>
    Friend Shared Sub PrepoctiCenuUbytovani(Where As String)
        If Where = "" Then Exit Sub

        Dim s As New StringBuilder
        ' Prices are rounded to the configured number of decimal places, so they compare equal to
        ' already stored correct prices.
        s.AppendLine("SELECT U.ID, ROUND(dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, U.Konec)," & sys.clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota & ") as SpravnaCena")
        s.AppendLine("INTO #SpravneCeny")
        s.AppendLine("FROM Ubytovani U WITH (NOLOCK)")
        s.AppendLine("LEFT JOIN Skupiny Sk WITH (NOLOCK) ON Sk.ID=U.IDSkupiny")
        s.AppendLine("WHERE " & Where)

        s.AppendLine("UPDATE U")
        s.AppendLine("SET Cena=SC.SpravnaCena, Zmeneno=GetDate(),Zmenil=" & sys.DBBase.Logged)
        s.AppendLine("FROM #SpravneCeny SC")
        s.AppendLine("INNER JOIN Ubytovani U ON U.ID=SC.ID")
        ' Only rows whose price actually differs get a new price and change stamp. A NULL on
        ' either side makes the comparison unknown, so that row is not updated.
        s.AppendLine("WHERE U.Cena<>SC.SpravnaCena")

        RemoteDB.SQL(s.ToString, New clsSQLDatabase.QueryParams With {.XActAbort = True, .Transaction = True})
        ' After the write, both the accommodation and the group shared tables are asked to update.
        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable()
    End Sub

    ''' <summary>
    ''' Creates rooms named Predpona + number + Pripona for numbers from Zacatek through Konec in
    ''' steps of Krok. Example: 101, 110, step 2, prefix "A" gives A101, A103 … A109, five rooms. If
    ''' Zacatek is above Konec, no room is created.
    ''' </summary>
    Friend Shared Sub UlozPokoje(ByVal Zacatek As Integer, ByVal Konec As Integer, ByVal Krok As Int16, ByVal Blok As clsBlok, ByVal Kapacita As clsKapacita, ByVal Patro As Int16, Optional ByVal Pripona As String = "", Optional ByVal Predpona As String = "")
        Dim s As New StringBuilder
        s.AppendLine("DECLARE @i int")
        s.AppendLine("DECLARE @Tmp TABLE(ID int)")
        s.AppendLine("SET @i=" & clsSQLDatabase.NotNull(Zacatek))
        ' Krok must be positive whenever Zacatek is not above Konec, or the WHILE loop never ends.
        s.AppendLine("WHILE @i<=" & clsSQLDatabase.NotNull(Konec))
        s.AppendLine("BEGIN")
        s.AppendLine("INSERT INTO Pokoje(Nazev,Patro,IDProvozyBlok,IDKapacity,Zmenil,Zmeneno,Pohlavi)")
        ' OUTPUT captures each new ID, so that only the freshly created rooms are read back below.
        s.AppendLine("OUTPUT inserted.ID INTO @Tmp")
        s.AppendLine("VALUES(" & clsSQLDatabase.NotNull(Predpona) & " + CAST(@i AS varchar(10)) + " & clsSQLDatabase.NotNull(Pripona) & "," & clsSQLDatabase.NotNull(Patro) & "," & clsSQLDatabase.NotNull(Blok.Provoz.ID) & "," & clsSQLDatabase.NotNull(Kapacita.ID) & "," & clsSQLDatabase.NotNull(Jadro.PrihlasenyUzivatel.ID) & ",GETDATE(),0)")
        s.AppendLine("SET @i=@i+" & clsSQLDatabase.NotNull(Krok))
        s.AppendLine("END")
        ' The appended " AND ID IN" requires LoadCommandForAllMembers to already end inside a
        ' WHERE clause.
        s.AppendLine(TableBasedCollection(Of clsPokoj, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Tmp)")
        ' The operation row of the block is reloaded as the second result set, alongside the new
        ' rooms.
        s.AppendLine("SELECT * FROM [" & sys.clsPripojeni.ActualSystemCatalog & "].dbo.Provozy WHERE ID=" & clsSQLDatabase.NotNull(Blok.Provoz.ID))
        Dim ds As DataSet = RemoteDB.SQLDS(s.ToString, New clsSQLDatabase.QueryParams)
        ' The shared tables are updated only when exactly two result sets came back: rooms first,
        ' then the operation.
        If ds IsNot Nothing AndAlso ds.Tables.Count = 2 Then
            TableBasedCollection(Of clsPokoj, Integer).UpdateSharedTable(ds.Tables(0))
            TableBasedCollection(Of sys.clsProvoz, Short).UpdateSharedTable(ds.Tables(1))
        End If
    End Sub

End Class
