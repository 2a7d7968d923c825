' Builds and runs T-SQL batches on the remote hotel database that undo steps of a stay's lifecycle
' or move a stay's start date. After each batch, the in-memory TableBasedCollection caches are
' refreshed from the rows the batch reports as changed. Most entry points take a raw SQL condition
' that is pasted into queries exposing the aliases U (Ubytovani) and S (Skupiny). Cancelling
' accommodation billing is shared through ZrusVyuctovaniUbytovaniDotaz, which emits a fragment
' without its own transaction, so a caller can wrap it alone or append it to a larger batch.
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports System.Text

Partial Public Class HotelDB
    Inherits DBBase

    ''' <summary>
    ''' Dry-run checkout: runs the checkout query inside a transaction, reads the payer's due unpaid
    ''' debt (only from sources flagged Uhrazovat) and main account balance (IDTypyKont=0) as they
    ''' would stand afterwards, then rolls everything back. ISNULL turns missing values into 0;
    ''' column 0 becomes CelkovyDluh and column 1 HavniKonto.
    ''' </summary>
    Friend Shared Function OdhlasUbytovaniNanecisto(ByVal Ubytovani As clsUbytovani, ByVal KDatu As Date, ByVal Parametry As ParametryVyuctovani) As VysledkyOdhlaseniNanecisto
        Dim Q As New Text.StringBuilder
        Q.AppendLine("BEGIN TRAN")
        Q.AppendLine(OdhlasUbytovaniDotaz(Ubytovani, KDatu, Parametry))
        ' Debt and account tables live in the system catalog, so the context is switched after the
        ' checkout statements.
        Q.AppendLine("USE [" & clsPripojeni.ActualSystemCatalog & "]")
        Q.AppendLine("DECLARE @IDKlienti INT = " & clsSQLDatabase.NotNull(Ubytovani.Platce.ID))
        Q.AppendLine("SELECT ISNULL((SELECT SUM(Dluh) FROM PohledavkyNeuhrazene PN WITH (NOLOCK) INNER JOIN Pohledavky P WITH (NOLOCK) ON P.ID=PN.ID INNER JOIN Zdroje Z WITH (NOLOCK) ON Z.ID=P.IDZdroje WHERE PN.IDKlienti=@IDKlienti AND PN.JeSplatna=1 AND Z.Uhrazovat=1),0) as Dluh, ")
        Q.AppendLine("   ISNULL((SELECT Konto FROM Konta WITH (NOLOCK) WHERE IDKlienti=@IDKlienti AND IDTypyKont=0),0) as Konto")
        Q.AppendLine("ROLLBACK TRAN")
        Dim DT As DataTable = RemoteDB.SQL(Q.ToString())
        Dim Vysledky As New VysledkyOdhlaseniNanecisto
        Vysledky.CelkovyDluh = DT.Rows(0)(0)
        Vysledky.HavniKonto = DT.Rows(0)(1)
        Return Vysledky
    End Function


    Private Shared Function ZrusVyuctovaniUbytovaniDotaz(Where As String, PredponaPromennych As String) As String
        Dim Q As New Text.StringBuilder
        Dim InitCatalog As String = RemoteDB.InitCatalog
        Q.AppendLine("DECLARE @" & PredponaPromennych & "RVU_IDs TABLE (ID INT, IDPohledavky UNIQUEIDENTIFIER)")
        Q.AppendLine("CREATE TABLE #" & PredponaPromennych & "RVU_IDV (ID INT, IDUbytovani INT)")
        Q.AppendLine("INSERT INTO #" & PredponaPromennych & "RVU_IDV (ID, IDUbytovani)")
        Q.AppendLine("SELECT VU.ID, U.ID")
        Q.AppendLine("   FROM [" & InitCatalog & "].dbo.VyuctovaniUbytovani VU")
        Q.AppendLine("   INNER JOIN [" & InitCatalog & "].dbo.Ubytovani U ON U.ID=VU.IDUbytovani ")
        Q.AppendLine("   LEFT JOIN [" & InitCatalog & "].dbo.Skupiny S ON S.ID=U.IDSkupiny")
        Q.AppendLine("WHERE (" & Where & ") AND VU.Zruseno IS NULL")
        ' From here on, hotel tables are reached only through the [InitCatalog].dbo prefix, while
        ' the temp table stays visible across the catalog switch.
        Q.AppendLine("USE [" & clsPripojeni.ActualSystemCatalog & "]")
        Q.AppendLine(ZavolejStornoPohledavek("P.ID IN (SELECT VU.IDPohledavky FROM #" & PredponaPromennych & "RVU_IDV V INNER JOIN [" & InitCatalog & "].dbo.VyuctovaniUbytovani VU ON V.ID=VU.ID)", PredponaPromennych & "RVU_"))

        Q.AppendLine("UPDATE VU ")
        Q.AppendLine("SET IDUzivateleZrusil=" & clsSQLDatabase.NotNull(Logged) & ", Zruseno=GETDATE(), Zmenil=" & clsSQLDatabase.NotNull(Logged) & ", Zmeneno=GETDATE()")
        Q.AppendLine("OUTPUT inserted.ID, inserted.IDPohledavky INTO @" & PredponaPromennych & "RVU_IDs (ID, IDPohledavky)")
        ' @...RVU_DP is not declared in this fragment; its name must match the prefix handed to
        ' the storno call above (PredponaPromennych & "RVU_").
        Q.AppendLine("FROM @" & PredponaPromennych & "RVU_DP PStorno")
        Q.AppendLine("INNER JOIN [" & InitCatalog & "].dbo.VyuctovaniUbytovani VU ON VU.IDPohledavky=PStorno.IDPohledavkyDobr AND VU.Zruseno IS NULL")
        Q.AppendLine("INNER JOIN #" & PredponaPromennych & "RVU_IDV V ON V.ID=VU.ID")

        Q.AppendLine("UPDATE VS ")
        Q.AppendLine("SET IDUzivateleZrusil=" & clsSQLDatabase.NotNull(Logged) & ", Zruseno=GETDATE(), Zmenil=" & clsSQLDatabase.NotNull(Logged) & ", Zmeneno=GETDATE()")
        Q.AppendLine("FROM @" & PredponaPromennych & "RVU_DP PStorno")
        Q.AppendLine("INNER JOIN [" & InitCatalog & "].dbo.VyuctovaniSluzeb VS ON VS.IDPohledavky=PStorno.IDPohledavkyDobr AND VS.Zruseno IS NULL")
        Q.AppendLine("INNER JOIN [" & InitCatalog & "].dbo.Sluzby S ON S.ID=VS.IDSluzby")
        ' Only billings of services belonging to the affected stays are cancelled, even if other
        ' service billings share a credited receivable.
        Q.AppendLine("WHERE S.IDUbytovani IN (SELECT IDUbytovani FROM #" & PredponaPromennych & "RVU_IDV V)")

        Return Q.ToString
    End Function


    Friend Shared Sub ZrusVyuctovaniUbytovani(ByVal Where As String)
        Dim Q As New Text.StringBuilder
        Dim InitCatalog As String = RemoteDB.InitCatalog
        Q.AppendLine("BEGIN TRAN")
        Q.Append(ZrusVyuctovaniUbytovaniDotaz(Where, ""))
        Q.AppendLine("COMMIT TRAN")
        ' Runs after COMMIT in the system catalog left by the fragment's USE, so Pohledavky
        ' resolves there; @RVU_DP is still in scope because table variables live for the whole
        ' batch.
        Q.AppendLine("SELECT DISTINCT IDDokladyHotove FROM Pohledavky P INNER JOIN @RVU_DP DP ON DP.ID=P.ID WHERE IDDokladyHotove IS NOT NULL")  ' tohle počítá s tím, že storno platby bylo při odhlašování vytvořeno jako vratka
        ' Switches back so the cache load command reads the hotel tables.
        Q.AppendLine("USE [" & InitCatalog & "] ")
        Q.AppendLine(TableBasedCollection(Of clsVyuctovaniUbytovani, Integer).LoadCommandForAllMembers & "AND ID IN (SELECT ID FROM @RVU_IDs)")
        Dim DS As DataSet = RemoteDB.SQLDS(Q.ToString, New clsSQLDatabase.QueryParams With {.XActAbort = True})
        Dim D As clsDoklad
        ' Printing failures are logged and swallowed because the cancellation is already committed
        ' and the cache update below must still run.
        Try
            For Each DR As DataRow In DS.Tables(0).Rows
                D = TableBasedCollection(Of clsDoklad, Integer).GetItem(DR("IDDokladyHotove"))
                If D IsNot Nothing AndAlso D.ID > 0 Then D.Tisk()
            Next
        Catch ex As Exception
            clsLogError.LogError(ex, "Chyba při tisku vratek, dál nevyhazuji")
        End Try
        TableBasedCollection(Of clsVyuctovaniUbytovani, Integer).UpdateSharedTable(DS.Tables(1))
    End Sub


    ''' <summary>
    ''' Reverts checked-out stays ('O') matching Where to checked-in ('U'), leaving other states and
    ''' cancelled stays alone. The whole stay cache is then refreshed, since the batch reports no
    ''' changed rows.
    ''' </summary>
    Friend Shared Sub ZrusOdhlaseni(ByVal Where As String)
        Dim Q As New Text.StringBuilder
        Q.AppendLine("UPDATE U")
        Q.AppendLine("SET IDkTypyUbytovani='U', Zmenil=" & clsSQLDatabase.NotNull(Logged) & ", Zmeneno=GetDate()")
        Q.AppendLine("FROM Ubytovani U")
        Q.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny")
        Q.AppendLine("WHERE (" & Where & ") AND U.IDkTypyUbytovani='O' AND U.Zruseno IS NULL")
        RemoteDB.SQL(Q.ToString)
        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable()
    End Sub


    ''' <summary>
    ''' Reverts check-in ('U' back to 'R') and cancels accommodation and service billing for the
    ''' same Where, all sent as one batch with QueryParams.Transaction set.
    ''' </summary>
    Friend Shared Sub ZrusPrihlaseni(ByVal Where As String)
        Dim Q As New Text.StringBuilder
        Q.AppendLine("UPDATE U")
        Q.AppendLine("SET IDkTypyUbytovani='R', Zmenil=" & clsSQLDatabase.NotNull(Logged) & ", Zmeneno=GetDate()")
        Q.AppendLine("FROM Ubytovani U")
        Q.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny")
        ' The status update precedes the billing fragment, whose USE switches catalog, so the
        ' unqualified Ubytovani here still resolves in the connection's starting database.
        Q.AppendLine("WHERE (" & Where & ") AND U.IDkTypyUbytovani='U' AND U.Zruseno IS NULL")
        ' Prefix "VU" yields names such as @VURVU_IDs and #VURVU_IDV in this combined batch.
        Q.AppendLine(ZrusVyuctovaniUbytovaniDotaz(Where, "VU"))
        Q.AppendLine(ZrusVyuctovaniSluzebDotaz(Where))
        RemoteDB.SQL(Q.ToString, New clsSQLDatabase.QueryParams With {.Transaction = True})
        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsVyuctovaniUbytovani, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsVyuctovaniSluzby, Integer).UpdateSharedTable()
    End Sub


    ''' <summary>
    ''' Moves the start of the stays matching Where to NovyZacatek, shifts or cancels their unbilled
    ''' services, and reprices everything in one transaction. Where is pasted into queries exposing
    ''' only U and S, so it must not use other aliases. If any matching stay has an active billing,
    ''' nothing changes and no error is shown. An empty Where returns before any SQL is sent.
    ''' </summary>
    Friend Shared Sub PosunZacatekUbytovani(ByVal Where As String, NovyZacatek As Date)
        If String.IsNullOrEmpty(Where) Then Exit Sub
        Dim Q As New Text.StringBuilder
        ' With XACT_ABORT, a runtime error rolls back the whole transaction instead of leaving
        ' partial updates.
        Q.AppendLine("SET XACT_ABORT ON")
        Q.AppendLine("DECLARE @Vyuctovano int")
        Q.AppendLine("DECLARE @Logged INT=" & Logged)
        Q.AppendLine("SELECT @Vyuctovano=COUNT(*)")
        Q.AppendLine("FROM Ubytovani U")
        Q.AppendLine("INNER JOIN VyuctovaniUbytovani VU ON U.ID=VU.IDUbytovani ")
        Q.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny")
        Q.AppendLine("WHERE (" & Where & ") AND VU.Zruseno IS NULL")
        Q.AppendLine("BEGIN TRAN")
        ' Both temp tables are created outside the IF so the final load commands can reference
        ' them; when billing blocks the move they stay empty.
        Q.AppendLine("CREATE TABLE #Ubyt (ID INT, PuvodniZacatek DATE)")
        Q.AppendLine("CREATE TABLE #Sluzby (ID INT)")
        Q.AppendLine("IF @Vyuctovano=0 -- pokud je ve skupině nějaké ubytování, které má vyúčtování, pak nedělám nic")
        Q.AppendLine("BEGIN")
        Q.AppendLine("DECLARE @Datum AS DATE = " & clsSQLDatabase.NotNull(NovyZacatek))
        Q.AppendLine("INSERT INTO #Ubyt (ID, PuvodniZacatek)")
        Q.AppendLine("SELECT U.ID, U.Zacatek")
        Q.AppendLine("FROM Ubytovani U")
        Q.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny")
        ' Stays ending on or before the new start keep their dates; PuvodniZacatek is kept to find
        ' services that began with the stay.
        Q.AppendLine("WHERE (" & Where & ") AND U.Zruseno IS NULL AND U.Konec>@Datum")
        Q.AppendLine("UPDATE Ubytovani")
        Q.AppendLine("SET Zacatek=@Datum")
        Q.AppendLine("FROM Ubytovani U")
        Q.AppendLine("INNER JOIN #Ubyt U2 ON U2.ID=U.ID")

        ' Checked after the update so the new dates count and the rollback can undo them. The set
        ' holds each active non-extra-bed stay overlapping a moved stay in the same room, the
        ' moved stay included, tagged with the moved stay's IDKapacity. Unassigned group rooms get
        ' a negative key, e.g. group 5, room order 3 gives -5003.
        Q.AppendLine("SELECT DISTINCT U2.ID, ISNULL(U2.IDPokoje, -U2.IDSkupiny*1000-U2.PoradiPokojeSkupina) as IDPokoje, U1.IDKapacity, U2.Zacatek, U2.Konec")
        Q.AppendLine("INTO #UbytovaniNaPokojich ")
        Q.AppendLine("FROM Ubytovani U1")
        ' ISNULL with -1 versus -2 stops two roomless stays from matching by IDPokoje; they can
        ' match only through group and room order.
        Q.AppendLine("INNER JOIN Ubytovani U2 ON U2.Zacatek<U1.Konec AND U2.Konec>U1.Zacatek AND (ISNULL(U1.IDPokoje,-1)=ISNULL(U2.IDPokoje,-2) OR (U1.IDSkupiny=U2.IDSkupiny AND U1.PoradiPokojeSkupina=U2.PoradiPokojeSkupina))")
        Q.AppendLine("WHERE U1.ID IN (SELECT ID FROM #Ubyt)")
        Q.AppendLine("AND U2.Zruseno IS NULL AND U2.Pristylka=0")
        Q.AppendLine("IF EXISTS(")
        Q.AppendLine("SELECT *")
        Q.AppendLine("FROM  ")
        Q.AppendLine("(")
        Q.AppendLine("	SELECT IDKapacity, MAX(Pocet) as Obsazeno")
        Q.AppendLine("	FROM  (")
        ' Counts, for each stay, the stays in the same room active at its start; peak occupancy
        ' always falls at some stay's start. Example: 2 beds, stays [1,5), [3,6), [4,7): at day 4
        ' all three count, 3 > 2, so the move is refused.
        Q.AppendLine("		SELECT U1.ID, U1.IDKapacity, COUNT(*) as Pocet")
        Q.AppendLine("		FROM #UbytovaniNaPokojich U1")
        Q.AppendLine("		INNER JOIN #UbytovaniNaPokojich U2 ON U2.IDPokoje=U1.IDPokoje AND U2.Zacatek<=U1.Zacatek AND U2.Konec>U1.Zacatek")
        Q.AppendLine("		GROUP BY U1.ID, U1.IDKapacity) T")
        Q.AppendLine("	GROUP BY IDKapacity")
        Q.AppendLine(") K ")
        Q.AppendLine("INNER JOIN Kapacity Ka ON Ka.ID=IDKapacity")
        Q.AppendLine("INNER JOIN CenoveSkupiny CS ON CS.ID=Ka.IDCenoveSkupiny")
        Q.AppendLine("WHERE CS.Luzek<Obsazeno")
        Q.AppendLine(")")
        Q.AppendLine("BEGIN")
        ' Rollback also undoes the date update, and 'Chyba' becomes the only result set, which the
        ' code below checks.
        Q.AppendLine("   ROLLBACK TRAN")
        Q.AppendLine("   SELECT 'Chyba'")
        Q.AppendLine("   RETURN")
        Q.AppendLine("END")

        ' Services with an active billing are never moved or cancelled here.
        Q.AppendLine("SELECT S.ID")
        Q.AppendLine("INTO #NevyuctSluzby")
        Q.AppendLine("FROM Sluzby S")
        Q.AppendLine("WHERE S.Zruseno IS NULL AND S.IDUbytovani IN (SELECT ID FROM #Ubyt) AND NOT EXISTS (SELECT VS.ID")
        Q.AppendLine("																	FROM VyuctovaniSluzeb VS")
        Q.AppendLine("																	WHERE VS.Zruseno IS NULL AND VS.IDSluzby=S.ID)")

        ' Recurring services (Jednorazova=0) that started with the stay and now begin after the
        ' new date are pulled back to it, following a start moved earlier.
        Q.AppendLine("UPDATE S")
        Q.AppendLine("SET Zacatek=@Datum, Zmenil=@Logged, Zmeneno=GETDATE()")
        Q.AppendLine("OUTPUT inserted.ID INTO #Sluzby")
        Q.AppendLine("FROM(SELECT S.*")
        Q.AppendLine("		FROM Sluzby S")
        Q.AppendLine("		INNER JOIN TypyUbytovacichSluzeb TS ON TS.ID=S.IDTypyUbytovacichSluzeb")
        Q.AppendLine("		WHERE S.Zruseno IS NULL AND S.IDUbytovani IN (SELECT ID FROM #Ubyt) AND TS.Jednorazova=0")
        Q.AppendLine(") S1")
        Q.AppendLine("INNER JOIN Sluzby S ON S.ID=S1.ID AND S.ID IN (SELECT * FROM #NevyuctSluzby)	")
        Q.AppendLine("INNER JOIN #Ubyt U ON U.ID=S.IDUbytovani AND S.Zacatek=U.PuvodniZacatek ")
        Q.AppendLine("WHERE S.Zacatek>@Datum")

        ' Recurring services spanning the new date are trimmed to start on it, following a start
        ' moved later.
        Q.AppendLine("UPDATE S")
        Q.AppendLine("SET Zacatek=@Datum, Zmenil=@Logged, Zmeneno=GETDATE()")
        Q.AppendLine("OUTPUT inserted.ID INTO #Sluzby")
        Q.AppendLine("FROM(SELECT S.*")
        Q.AppendLine("		FROM Sluzby S")
        Q.AppendLine("		INNER JOIN TypyUbytovacichSluzeb TS ON TS.ID=S.IDTypyUbytovacichSluzeb")
        Q.AppendLine("		WHERE S.Zruseno IS NULL AND S.IDUbytovani IN (SELECT ID FROM #Ubyt) AND TS.Jednorazova=0")
        Q.AppendLine(") S1")
        Q.AppendLine("INNER JOIN Sluzby S ON S.ID=S1.ID AND S.ID IN (SELECT * FROM #NevyuctSluzby)")
        Q.AppendLine("WHERE S.Zacatek<@Datum AND S.Konec>@Datum")

        ' Unbilled services of any type ending before the new date are cancelled; one ending
        ' exactly on it is neither moved nor cancelled.
        Q.AppendLine("UPDATE S")
        Q.AppendLine("SET Zmenil=@Logged, Zmeneno=GETDATE(), Zruseno=GETDATE(), IDUzivateleZrusil=@Logged")
        Q.AppendLine("OUTPUT inserted.ID INTO #Sluzby")
        Q.AppendLine("FROM Sluzby S")
        Q.AppendLine("WHERE S.ID IN (SELECT * FROM #NevyuctSluzby) AND S.Konec<@Datum AND S.Zruseno IS NULL")

        ' Every service touched above, cancelled ones included, is repriced for its range, with a
        ' null price becoming 0.
        Q.AppendLine("UPDATE Sluzby")
        Q.AppendLine("SET Cena=ROUND(ISNULL(dbo.VypoctiCenuSluzby(S.ID, S.Zacatek, S.Konec),0),0), Zmeneno=GETDATE()")
        Q.AppendLine("FROM Sluzby S")
        Q.AppendLine("INNER JOIN #Sluzby S1 ON S1.ID=S.ID ")

        Q.AppendLine("UPDATE Ubytovani")
        ' Stay prices round to the configured number of decimals, while service prices above round
        ' to whole units.
        Q.AppendLine("SET Cena=ROUND(dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, U.Konec)," & clsSQLDatabase.NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & "), Zmenil=" & clsSQLDatabase.NotNull(Logged) & ", Zmeneno=GetDate()")
        Q.AppendLine("FROM Ubytovani U")
        Q.AppendLine("INNER JOIN #Ubyt U2 ON U2.ID=U.ID")
        Q.AppendLine("END")
        Q.AppendLine("COMMIT TRAN")
        ' On success these two loads are the only result sets: stays in table 0, services in table
        ' 1.
        Q.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM #Ubyt)")
        Q.AppendLine(TableBasedCollection(Of clsSluzba, Integer).LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM #Sluzby)")
        Dim DS As DataSet = RemoteDB.SQLDS(Q.ToString)
        ' Two tables mean the batch ran to the end, possibly changing nothing; groups are reloaded
        ' whole because no group rows are returned.
        If DS.Tables.Count = 2 Then
            TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(DS.Tables(0))
            TableBasedCollection(Of clsSluzba, Integer).UpdateSharedTable(DS.Tables(1))
            TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable()
        ElseIf DS.Tables.Count = 1 Then
            ' A single table appears only when the capacity check rolled back.
            If DS.Tables(0).Rows.Count = 1 AndAlso DS.Tables(0).Rows(0)(0) = "Chyba" Then
                clsJadroISKAM.GetJadro.ErrorDialog(Roos.GRS(3915), False, 1000)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Restricts the move to one stay, selected by its ID.
    ''' </summary>
    Friend Shared Sub PosunZacatekUbytovani(ByVal Ubytovani As clsUbytovani, ByVal NovyZacatek As Date, Optional ByVal RusitSluzbyMimoUbytovani As Boolean = False)
        PosunZacatekUbytovani("U.ID=" & clsSQLDatabase.NotNull(Ubytovani.ID), NovyZacatek)
    End Sub


End Class
