' Group-level changes to accommodation rows (Ubytovani) and their services. Each method builds one
' T-SQL batch as text, with the inputs inlined as DECLAREd variables, and runs it through
' RemoteDB.SQL. It then refreshes the shared collections colUbytovani, colSkupiny and colSluzby so
' the client sees the new state. Cancelling an accommodation row stamps Zruseno and
' IDUzivateleZrusil instead of issuing a DELETE. After a row is added or cancelled, the other
' active rows that overlap it in time on the same room or the same group room slot are repriced,
' and only rows whose rounded price differs are written. Most edits leave out rows that have an
' active VyuctovaniUbytovani record.
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports cz.solrovan.hotel.Const

Partial Public Class HotelDB
    Inherits DBBase

    ''' <summary>
    ''' Adds an extra-bed row (Pristylka=1, type 'R') to room slot PoradiPokojeSkupina of the group,
    ''' using the group's dates, person type, block and capacity, and merges the new row into
    ''' colUbytovani.
    ''' </summary>
    Friend Shared Sub PridatPristylku(Skupina As clsSkupina, PoradiPokojeSkupina As Integer)
        Dim Q As New Text.StringBuilder()

        Q.AppendLine("BEGIN TRAN")
        Q.AppendLine("DECLARE @IDSkupiny AS INT=" & clsSQLDatabase.NotNull(Skupina.ID))
        Q.AppendLine("DECLARE @PoradiPokoje AS INT=" & clsSQLDatabase.NotNull(PoradiPokojeSkupina))
        Q.AppendLine("DECLARE @Logged AS INT=" & clsSQLDatabase.NotNull(Logged))
        Q.AppendLine("DECLARE @Zacatek AS DATE =" & clsSQLDatabase.NotNull(Skupina.Zacatek))
        Q.AppendLine("DECLARE @Konec AS DATE =" & clsSQLDatabase.NotNull(Skupina.Konec))
        Q.AppendLine("DECLARE @IDTypyOsob AS SMALLINT =" & clsSQLDatabase.NotNull(Skupina.TypOsoby.ID))
        Q.AppendLine("DECLARE @IDProvozyBlok AS SMALLINT =" & clsSQLDatabase.NotNull(Skupina.ProvozBlok.ID))
        Q.AppendLine("DECLARE @IDKapacity AS SMALLINT =" & clsSQLDatabase.NotNull(Skupina.Kapacita.ID))
        Q.AppendLine("DECLARE @Cena AS MONEY =" & clsSQLDatabase.NotNull(0D))
        Q.AppendLine("DECLARE @IDUbyt AS INT")
        Q.AppendLine("DECLARE @IDPokoje AS INT")
        ' Takes the room already assigned to active rows in this slot so the extra bed lands in
        ' the same room; with no active rows in the slot, MAX yields NULL and the new row has no
        ' room.
        Q.AppendLine("SELECT @IDPokoje=MAX(IDPokoje) FROM Ubytovani WHERE IDSkupiny=@IDSkupiny AND PoradiPokojeSkupina=@PoradiPokoje AND Zruseno IS NULL")
        Q.AppendLine("")
        Q.AppendLine("INSERT INTO Ubytovani (IDSkupiny, IDTypyOsob, IDProvozyBlok, IDKapacity, PoradiPokojeSkupina, IDPokoje, Pristylka, Zacatek, Konec, Cena, IDkTypyUbytovani, IDUzivateleZadal, Zadano,")
        Q.AppendLine("   Zmenil, Zmeneno)")
        Q.AppendLine("VALUES (@IDSkupiny, @IDTypyOsob, @IDProvozyBlok, @IDKapacity, @PoradiPokoje, @IDPokoje, 1, @Zacatek, @Konec, @Cena, 'R', @Logged, GETDATE(), @Logged, GETDATE())")
        ' The new row is inserted with Cena 0 first because dbo.VypoctiCenuUbytovani takes the
        ' row's own ID, which exists only after the insert; SCOPE_IDENTITY captures that ID for
        ' the pricing update and the final load.
        Q.AppendLine("SET @IDUbyt=SCOPE_IDENTITY()")
        Q.AppendLine("")
        Q.AppendLine("UPDATE Ubytovani")
        ' The price is rounded to the number of places held in
        ' clsParametr.Jadro.PocetMistZaokrouhleni.
        Q.AppendLine("SET Cena=ROUND(dbo.VypoctiCenuUbytovani(@IDUbyt, @Zacatek, @Konec)," & clsSQLDatabase.NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & "), Zmeneno=GetDate()")
        Q.AppendLine("WHERE ID=@IDUbyt")
        Q.AppendLine("")
        Q.AppendLine("COMMIT TRAN")

        ' Runs after COMMIT as the last statement, so the DataTable returned by RemoteDB.SQL holds
        ' the rows of this load, limited to the inserted ID.
        Q.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers() & " AND ID=@IDUbyt")

        Dim DT As DataTable = RemoteDB.SQL(Q.ToString, New clsSQLDatabase.QueryParams())

        colUbytovani.UpdateSharedTable(DT)
        colSkupiny.UpdateSharedTable()

    End Sub

    Friend Shared Sub ZrusNeobsazenaLuzka(Skupina As clsSkupina, PoradiPokojeSkupina As Integer)
        Dim Q As New Text.StringBuilder()

        Q.AppendLine("BEGIN TRAN")
        Q.AppendLine("DECLARE @IDSkupiny as INT=" & clsSQLDatabase.NotNull(Skupina.ID))
        Q.AppendLine("DECLARE @CisloSkupiny as INT=" & clsSQLDatabase.NotNull(PoradiPokojeSkupina))
        Q.AppendLine("DECLARE @Logged AS INT=" & clsSQLDatabase.NotNull(Logged))
        ' #Ubyt collects the IDs of cancelled rows and, through the second OUTPUT, of repriced
        ' rows too, so the final load returns both sets.
        Q.AppendLine("CREATE TABLE #Ubyt (ID INT)")
        Q.AppendLine("UPDATE Ubytovani")
        Q.AppendLine("SET IDUzivateleZrusil=@Logged, Zruseno=GetDate(), Zmenil=@Logged, Zmeneno=GetDate()")
        Q.AppendLine("OUTPUT inserted.ID INTO #Ubyt")
        Q.AppendLine("WHERE Zruseno IS NULL AND IDSkupiny=@IDSkupiny AND PoradiPokojeSkupina=@CisloSkupiny AND IDkTypyUbytovani='L'")
        Q.AppendLine("UPDATE Ubytovani")
        Q.AppendLine("SET Cena=NovaCena, Zmeneno=GetDate()")
        Q.AppendLine("OUTPUT inserted.ID INTO #Ubyt")
        Q.AppendLine("FROM (SELECT U.ID, ROUND(dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, U.Konec)," & clsSQLDatabase.NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & ") as NovaCena")
        Q.AppendLine("       FROM Ubytovani U")
        ' Two stays overlap when each starts before the other ends. For example, 1st–5th and
        ' 5th–8th do not overlap, because 5 < 5 is false. A row is related when it shares a
        ' non-null room or the same group and slot.
        Q.AppendLine("   INNER JOIN Ubytovani U2 ON U2.Zacatek<U.Konec AND U2.Konec>U.Zacatek AND ((U2.IDPokoje IS NOT NULL AND  U.IDPokoje=U2.IDPokoje) OR (U2.IDSkupiny=U.IDSkupiny AND U2.PoradiPokojeSkupina=U.PoradiPokojeSkupina)) ")
        Q.AppendLine("   WHERE U.Zruseno IS NULL AND U2.ID IN (SELECT ID FROM #Ubyt)) T")
        ' Comparing U.Cena with T.NovaCena leaves rows whose recomputed price is unchanged
        ' untouched, so their Zmeneno stamp stays as it was.
        Q.AppendLine("INNER JOIN Ubytovani U ON U.ID=T.ID AND U.Cena<>T.NovaCena")
        Q.AppendLine("COMMIT TRAN")
        Q.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM #Ubyt)")
        Dim DT As DataTable = RemoteDB.SQL(Q.ToString, New clsSQLDatabase.QueryParams())
        colUbytovani.UpdateSharedTable(DT)

        colSkupiny.UpdateSharedTable()

    End Sub

    ''' <summary>
    ''' Cancels a single accommodation row of a group and reprices its overlapping neighbours.
    ''' Ubytovani.PoradiPokojeSkupina must have a value, because .Value on an empty Nullable throws
    ''' before any SQL is sent.
    ''' </summary>
    Friend Shared Sub OdstranitUbytovaniVeSkupine(Ubytovani As clsUbytovani)
        Dim Q As New Text.StringBuilder
        Q.AppendLine("BEGIN TRAN")
        Q.AppendLine("DECLARE @ID as INT=" & clsSQLDatabase.NotNull(Ubytovani.ID))
        Q.AppendLine("DECLARE @IDSkupiny as INT=" & clsSQLDatabase.NotNull(Ubytovani.Skupina.ID))
        Q.AppendLine("DECLARE @PoradiPokoje as SMALLINT=" & clsSQLDatabase.NotNull(Ubytovani.PoradiPokojeSkupina.Value))
        Q.AppendLine("CREATE TABLE #Ubyt (ID INT)")

        ' Nothing is cancelled when the row has an active VyuctovaniUbytovani record; the whole
        ' inner block is skipped.
        Q.AppendLine("IF NOT EXISTS(SELECT * FROM VyuctovaniUbytovani WHERE IDUbytovani=@ID AND Zruseno IS NULL)")
        Q.AppendLine("BEGIN")
        Q.AppendLine("DECLARE @Logged as SMALLINT=" & clsSQLDatabase.NotNull(Logged))
        Q.AppendLine(SmazSluzbyDotaz("U.ID=@ID"))
        ' SmazSluzbyDotaz runs first for this row. Cancellation proceeds only when no active
        ' Sluzby row still points at it afterwards.
        Q.AppendLine("IF NOT EXISTS(SELECT * FROM Sluzby WHERE IDUbytovani=@ID AND Zruseno IS NULL)")
        Q.AppendLine("BEGIN")
        Q.AppendLine("UPDATE Ubytovani")
        Q.AppendLine("SET IDUzivateleZrusil=@Logged, Zruseno=GETDATE(), Zmenil=@Logged, Zmeneno=GetDate()")
        Q.AppendLine("OUTPUT inserted.ID INTO #Ubyt")
        ' Only rows of type 'R' or 'L' that are still active qualify; any other type leaves #Ubyt
        ' without @ID.
        Q.AppendLine("WHERE ID=@ID AND IDkTypyUbytovani IN ('R','L') AND Zruseno IS NULL")
        Q.AppendLine("UPDATE Ubytovani")
        Q.AppendLine("SET Cena=NovaCena, Zmeneno=GetDate(), Zmenil=@Logged")
        Q.AppendLine("OUTPUT inserted.ID INTO #Ubyt")
        Q.AppendLine("FROM (SELECT U.ID, ROUND(dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, U.Konec)," & clsSQLDatabase.NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & ") as NovaCena")
        Q.AppendLine("       FROM Ubytovani U")
        Q.AppendLine("   INNER JOIN Ubytovani U2 ON U2.Zacatek<U.Konec AND U2.Konec>U.Zacatek AND ((U2.IDPokoje IS NOT NULL AND  U.IDPokoje=U2.IDPokoje) OR (U2.IDSkupiny=U.IDSkupiny AND U2.PoradiPokojeSkupina=U.PoradiPokojeSkupina)) ")
        ' U.ID<>@ID keeps the row being cancelled out of the repricing set.
        Q.AppendLine("   WHERE U.Zruseno IS NULL AND U2.ID=@ID AND U.ID<>@ID) T")
        Q.AppendLine("INNER JOIN Ubytovani U ON U.ID=T.ID AND U.Cena<>T.NovaCena")

        Q.AppendLine("END")
        Q.AppendLine("END")
        ' Success is judged by whether @ID reached #Ubyt. An active billing record, services left
        ' on the row, a type other than 'R'/'L', or an already-cancelled row all lead to ROLLBACK,
        ' which also undoes the service changes made above.
        Q.AppendLine("IF NOT EXISTS(SELECT * FROM #Ubyt WHERE ID=@ID)")
        Q.AppendLine("   ROLLBACK TRAN")
        Q.AppendLine("ELSE")
        Q.AppendLine("   COMMIT TRAN")
        Q.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM #Ubyt)")

        ' The shared group and service collections are reloaded in full, while colUbytovani
        ' receives only the rows returned by the final load.
        Dim DT As DataTable = RemoteDB.SQL(Q.ToString)
        colSkupiny.UpdateSharedTable()
        colUbytovani.UpdateSharedTable(DT)
        colSluzby.UpdateSharedTable()

    End Sub

    ''' <summary>
    ''' Bulk form of OdstranitUbytovaniVeSkupine for a list of row IDs. The IDs are spliced into IN
    ''' (...) lists, so the list must hold at least one ID.
    ''' </summary>
    Friend Shared Sub OdstranitUbytovaniVeSkupineHromadne(Skupina As clsSkupina, UbytovaniIDs As List(Of Integer))
        Dim Q As New Text.StringBuilder
        Dim Ubyt = String.Join(",", UbytovaniIDs)
        Q.AppendLine("DECLARE @IDSkupiny AS INT=" & clsSQLDatabase.NotNull(Skupina.ID))
        Q.AppendLine("DECLARE @ZrusenychPokoju AS INT=0")
        Q.AppendLine("DECLARE @ZrusenychOsob AS INT=0")
        Q.AppendLine("")

        ' A single active billing record on any listed row blocks the whole batch. Likewise, a
        ' single remaining service on any listed row blocks the cancellation.
        Q.AppendLine("IF NOT EXISTS(SELECT * FROM VyuctovaniUbytovani WHERE IDUbytovani IN (" & Ubyt & ") AND Zruseno IS NULL)")
        Q.AppendLine("BEGIN")

        Q.AppendLine("DECLARE @Logged as SMALLINT=" & clsSQLDatabase.NotNull(Logged))
        Q.AppendLine(SmazSluzbyDotaz("U.ID IN (" & Ubyt & ")"))
        Q.AppendLine("")
        Q.AppendLine("IF NOT EXISTS(SELECT * FROM Sluzby WHERE IDUbytovani IN (" & Ubyt & ") AND Zruseno IS NULL)")
        Q.AppendLine("BEGIN")
        Q.AppendLine("CREATE TABLE #Ubyt (ID INT)")
        Q.AppendLine("")
        Q.AppendLine("UPDATE Ubytovani")
        Q.AppendLine("SET IDUzivateleZrusil=@Logged, Zruseno=GETDATE(), Zmenil=@Logged, Zmeneno=GetDate()")
        Q.AppendLine("OUTPUT inserted.ID INTO #Ubyt")
        Q.AppendLine("WHERE ID IN (" & Ubyt & ") AND IDkTypyUbytovani IN ('R','L') AND Zruseno IS NULL")
        Q.AppendLine("")
        Q.AppendLine("UPDATE Ubytovani")
        Q.AppendLine("SET Cena=NovaCena, Zmeneno=GetDate(), Zmenil=@Logged")
        Q.AppendLine("OUTPUT inserted.ID INTO #Ubyt")
        Q.AppendLine("FROM ( SELECT U.ID, ROUND(dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, U.Konec)," & clsSQLDatabase.NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & ") as NovaCena")
        Q.AppendLine("       FROM Ubytovani U")
        Q.AppendLine("       INNER JOIN Ubytovani U2 ON U2.Zacatek<U.Konec AND U2.Konec>U.Zacatek AND ((U2.IDPokoje IS NOT NULL AND  U.IDPokoje=U2.IDPokoje) OR (U2.IDSkupiny=U.IDSkupiny AND U2.PoradiPokojeSkupina=U.PoradiPokojeSkupina)) ")
        ' Rows from the list are left out of repricing; the ones just cancelled are also excluded
        ' by U.Zruseno IS NULL.
        Q.AppendLine("       WHERE U.Zruseno IS NULL AND U2.ID IN (" & Ubyt & ") AND U.ID NOT IN (" & Ubyt & ")) T")
        Q.AppendLine("INNER JOIN Ubytovani U ON U.ID=T.ID AND U.Cena<>T.NovaCena")
        Q.AppendLine("")
        Q.AppendLine("")
        Q.AppendLine("END")
        Q.AppendLine("END")

        ' The batch has no BEGIN/COMMIT of its own; the transaction and XACT_ABORT come from
        ' QueryParams, so an error in any statement rolls back the whole batch.
        RemoteDB.SQL(Q.ToString, New clsSQLDatabase.QueryParams With {.XActAbort = True, .Transaction = True})

        ' This batch ends without a load query, so each collection is reloaded without a
        ' DataTable.
        colSkupiny.UpdateSharedTable()
        colUbytovani.UpdateSharedTable()
        colSluzby.UpdateSharedTable()

    End Sub


    ''' <summary>
    ''' Sets the person type on the group's active, unbilled rows and then reprices the group.
    ''' </summary>
    Friend Shared Sub ZmenTypOsobyVeSkupine(Skupina As clsSkupina, TypOsoby As clsTypOsoby, UbytovaniIDs As List(Of Integer))
        Dim Q As New System.Text.StringBuilder
        Q.AppendLine("DECLARE @IDSkupiny AS INT = " & clsSQLDatabase.NotNull(Skupina.ID))
        Q.AppendLine("DECLARE @IDTypyOsob AS INT = " & clsSQLDatabase.NotNull(TypOsoby.ID))
        Q.AppendLine("DECLARE @Logged AS SMALLINT = " & Logged)
        Q.AppendLine("")
        ' With a non-empty ID list only those rows change and the group record keeps its type; a
        ' Nothing or empty list also updates the Skupiny row itself and every active, unbilled row
        ' of the group.
        If UbytovaniIDs IsNot Nothing AndAlso UbytovaniIDs.Count > 0 Then
            Dim UbytovaniToChange = String.Join(",", UbytovaniIDs)
            Q.AppendLine("UPDATE U")
            Q.AppendLine("SET U.IDTypyOsob=@IDTypyOsob, U.Zmenil=@Logged, U.Zmeneno=GETDATE()")
            Q.AppendLine("FROM Ubytovani U")
            Q.AppendLine("WHERE U.IDSkupiny=@IDSkupiny AND U.Zruseno IS NULL AND NOT EXISTS (SELECT VU.ID FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL) AND U.ID IN (" & UbytovaniToChange & ")")
        Else
            Q.AppendLine("UPDATE Skupiny")
            Q.AppendLine("SET IDTypyOsob=@IDTypyOsob, Zmenil=@Logged, Zmeneno=GETDATE()")
            Q.AppendLine("WHERE ID=@IDSkupiny")

            Q.AppendLine("")
            Q.AppendLine("UPDATE U")
            Q.AppendLine("SET U.IDTypyOsob=@IDTypyOsob, U.Zmenil=@Logged, U.Zmeneno=GETDATE()")
            Q.AppendLine("FROM Ubytovani U")
            Q.AppendLine("WHERE U.IDSkupiny=@IDSkupiny AND U.Zruseno IS NULL AND NOT EXISTS (SELECT VU.ID FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL)")
        End If

        Q.AppendLine("")

        ' ObnovCenyVeSkupineQuery is appended to the same batch, so it runs after the type change
        ' and sees the new IDTypyOsob.
        Q.Append(ObnovCenyVeSkupineQuery("CENY_", Skupina))

        RemoteDB.SQL(Q.ToString)
        colUbytovani.UpdateSharedTable()
        colSluzby.UpdateSharedTable()
        colSkupiny.UpdateSharedTable()
    End Sub

    ''' <summary>
    ''' Turns PocetNoci nights into a discount by computing a manual nightly price per row. A
    ''' Nothing or empty ID list applies it to the whole group.
    ''' </summary>
    Friend Shared Sub NastavNocZadarmoVeSkupine(Skupina As clsSkupina, PocetNoci As Integer, UbytovaniIDs As List(Of Integer))
        Dim Q As New System.Text.StringBuilder
        Q.AppendLine("DECLARE @IDSkupiny AS INT = " & clsSQLDatabase.NotNull(Skupina.ID))
        ' Declared as FLOAT so @PocetDniSleva / DATEDIFF divides in floating point; with INT, 1/3
        ' would give 0 and no discount.
        Q.AppendLine("DECLARE @PocetDniSleva AS FLOAT = " & clsSQLDatabase.NotNull(PocetNoci))
        Q.AppendLine("DECLARE @PocetMistZaokrouhleni TINYINT =" & clsSQLDatabase.NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota))

        Q.AppendLine("DECLARE @Logged AS SMALLINT = " & Logged)
        Q.AppendLine("")
        Q.AppendLine("CREATE TABLE #TempU (ID INT)")

        Dim UbytovaniToChange As String = ""
        If UbytovaniIDs IsNot Nothing AndAlso UbytovaniIDs.Count > 0 Then
            UbytovaniToChange = String.Join(",", UbytovaniIDs)
        End If

        ' Step one clears any existing manual nightly price and records the affected IDs. OUTPUT
        ' deleted.id captures the pre-update row IDs.
        Q.AppendLine("UPDATE U")
        Q.AppendLine("SET  CenaZaNocRucne = NULL, U.Zmenil=@Logged, U.Zmeneno=GETDATE()")
        Q.AppendLine("OUTPUT deleted.id INTO #TempU")
        Q.AppendLine("FROM Ubytovani U")
        Q.AppendLine("WHERE U.IDSkupiny=@IDSkupiny AND U.Zruseno IS NULL AND CenaZaNocRucne IS NOT NULL AND NOT EXISTS (SELECT VU.ID FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL) ")
        If Not UbytovaniToChange = "" Then
            Q.AppendLine("AND U.ID IN (" & UbytovaniToChange & ")")
        End If

        Q.AppendLine("")
        ' Step two recomputes Cena for just those rows, so step three reads a price that no longer
        ' includes the old manual rate.
        Q.AppendLine("Update Ubytovani")
        Q.AppendLine("SET Cena = ROUND(dbo.VypoctiCenuUbytovani(ID, Zacatek, Konec), @PocetMistZaokrouhleni)")
        Q.AppendLine("FROM Ubytovani")
        Q.AppendLine("WHERE ID IN (SELECT * FROM #TempU)")
        Q.AppendLine("")

        Q.AppendLine("UPDATE U")
        ' Example: Cena 3000, 3 nights, one free night, CelkovaCena 3000 gives (3000 − 1/3 × 3000)
        ' / 3 ≈ 666.67 per night.
        Q.AppendLine("SET U.CenaZaNocRucne = (Cena -  (@PocetDniSleva /(DATEDIFF(d, Zacatek, Konec)) * CelkovaCena )) /(DATEDIFF(d, Zacatek, Konec))")
        Q.AppendLine("FROM Ubytovani U")
        Q.AppendLine("WHERE U.IDSkupiny=@IDSkupiny AND U.Zruseno IS NULL AND NOT EXISTS (SELECT VU.ID FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL) ")
        If Not UbytovaniToChange = "" Then
            Q.AppendLine("AND U.ID IN (" & UbytovaniToChange & ")")
        End If
        Q.AppendLine("")
        Q.AppendLine("")


        ' Step four reprices the same set of rows with the new CenaZaNocRucne, rounded to the
        ' configured places.
        Q.AppendLine("UPDATE U")
        Q.AppendLine("SET U.Cena = ROUND(dbo.VypoctiCenuUbytovani(ID, Zacatek, Konec), @PocetMistZaokrouhleni),")
        Q.AppendLine(" U.Zmenil=@Logged, U.Zmeneno=GETDATE()")
        Q.AppendLine("FROM Ubytovani U")
        Q.AppendLine("WHERE U.IDSkupiny=@IDSkupiny AND U.Zruseno IS NULL  AND NOT EXISTS (SELECT VU.ID FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL) ")
        If Not UbytovaniToChange = "" Then
            Q.AppendLine("AND U.ID IN (" & UbytovaniToChange & ")")
        End If
        Q.AppendLine("")

        RemoteDB.SQL(Q.ToString)
        colUbytovani.UpdateSharedTable()
        colSkupiny.UpdateSharedTable()

    End Sub



    ''' <summary>
    ''' Sets the trip purpose on the group's active rows. Unlike the other setters, this method
    ''' skips neither billed rows nor repricing, and it refreshes only colUbytovani.
    ''' </summary>
    Friend Shared Sub NastavUcelCestyVeSkupine(Skupina As clsSkupina, UcelCesty As clsUcelCesty, UbytovaniIDs As List(Of Integer))
        Dim Q As New System.Text.StringBuilder
        Q.AppendLine("DECLARE @IDSkupiny AS INT = " & clsSQLDatabase.NotNull(Skupina.ID))
        Q.AppendLine("DECLARE @IDUcelCesty AS INT = " & clsSQLDatabase.NotNull(UcelCesty.ID))
        Q.AppendLine("DECLARE @Logged AS SMALLINT = " & Logged)
        Q.AppendLine("")
        ' A Nothing or empty list means every active row of the group.
        If UbytovaniIDs IsNot Nothing AndAlso UbytovaniIDs.Count > 0 Then
            Dim UbytovaniToChange = String.Join(",", UbytovaniIDs)
            Q.AppendLine("UPDATE U")
            Q.AppendLine("SET U.IDUcelyCesty=@IDUcelCesty, U.Zmenil=@Logged, U.Zmeneno=GETDATE()")
            Q.AppendLine("FROM Ubytovani U")
            Q.AppendLine("WHERE U.IDSkupiny=@IDSkupiny AND U.Zruseno IS NULL  AND U.ID IN (" & UbytovaniToChange & ")")

        Else
            Q.AppendLine("")
            Q.AppendLine("UPDATE U")
            Q.AppendLine("SET U.IDUcelyCesty=@IDUcelCesty, U.Zmenil=@Logged, U.Zmeneno=GETDATE()")
            Q.AppendLine("FROM Ubytovani U")
            Q.AppendLine("WHERE U.IDSkupiny=@IDSkupiny AND U.Zruseno IS NULL")
        End If
        Q.AppendLine("")

        RemoteDB.SQL(Q.ToString)
        colUbytovani.UpdateSharedTable()
    End Sub

    ''' <summary>
    ''' Writes one manual nightly price to the group's active, unbilled rows, either the listed ones
    ''' or all of them. It then runs the group price refresh in the same batch.
    ''' </summary>
    Friend Shared Sub NastavUbytovanimVeSkupineRucniCenu(Skupina As clsSkupina, Cena As Decimal, UbytovaniIDs As List(Of Integer))
        Dim Q As New System.Text.StringBuilder

        Q.AppendLine("DECLARE @IDSkupiny AS INT = " & clsSQLDatabase.NotNull(Skupina.ID))
        Q.AppendLine("DECLARE @RucniCena AS MONEY = " & clsSQLDatabase.NotNull(Cena))
        Q.AppendLine("DECLARE @Logged AS SMALLINT = " & Logged)
        Q.AppendLine("")
        If UbytovaniIDs IsNot Nothing AndAlso UbytovaniIDs.Count > 0 Then
            Dim UbytovaniToChange = String.Join(",", UbytovaniIDs)
            Q.AppendLine("UPDATE U")
            Q.AppendLine("SET U.CenaZaNocRucne=@RucniCena, U.Zmenil=@Logged, U.Zmeneno=GETDATE()")
            Q.AppendLine("FROM Ubytovani U")
            Q.AppendLine("WHERE U.IDSkupiny=@IDSkupiny AND U.Zruseno IS NULL AND NOT EXISTS (SELECT VU.ID FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL) AND U.ID IN (" & UbytovaniToChange & ")")
        Else
            Q.AppendLine("UPDATE U")
            Q.AppendLine("SET U.CenaZaNocRucne=@RucniCena, U.Zmenil=@Logged, U.Zmeneno=GETDATE()")
            Q.AppendLine("FROM Ubytovani U")
            Q.AppendLine("WHERE U.IDSkupiny=@IDSkupiny AND U.Zruseno IS NULL AND NOT EXISTS (SELECT VU.ID FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL)")
        End If
        Q.AppendLine("")

        Q.Append(ObnovCenyVeSkupineQuery("CENY_", Skupina))

        RemoteDB.SQL(Q.ToString)
        colUbytovani.UpdateSharedTable()
        colSluzby.UpdateSharedTable()
        colSkupiny.UpdateSharedTable()
    End Sub


    ''' <summary>
    ''' Adds one service of type IDTypyUbytovacichSluzeb to each active, unbilled, non-'L' row of
    ''' the group, or to only the listed rows. Each service copies the stay's start and end dates.
    ''' </summary>
    Friend Shared Sub PridejSluzbuVsemUbytovanimVeSkupine(Skupina As clsSkupina, IDTypyUbytovacichSluzeb As Integer, CenaRucne As Decimal?, Poznamka As String, Provoz As sys.clsProvoz, UbytovaniIDs As List(Of Integer))
        Dim Q As New System.Text.StringBuilder

        Q.AppendLine("BEGIN TRAN")

        Q.AppendLine("DECLARE @IDSkupiny as INT = " & clsSQLDatabase.NotNull(Skupina.ID))
        Q.AppendLine("DECLARE @IDTypyUbytovacichSluzeb SMALLINT = " & IDTypyUbytovacichSluzeb)
        Q.AppendLine("DECLARE @CenaRucne MONEY ")
        Q.AppendLine("DECLARE @Poznamka as VARCHAR(100)")

        Q.AppendLine("DECLARE @Logged as SMALLINT = " & Logged)
        Q.AppendLine("DECLARE @IDProvoz as SMALLINT")


        Q.AppendLine("")

        ' When CenaRucne is Nothing, @CenaRucne stays NULL and is inserted as NULL.
        If CenaRucne IsNot Nothing Then
            Q.AppendLine("SET @CenaRucne =" & clsSQLDatabase.NotNull(CenaRucne))
        End If

        If Not Poznamka Is Nothing AndAlso Poznamka <> "" Then
            Q.AppendLine("SET @Poznamka = " & clsSQLDatabase.NotNull(Poznamka))
        End If
        ' Without Provoz, ISNULL falls back to each stay's own IDProvozyBlok.
        If Not Provoz Is Nothing Then
            Q.AppendLine("SET @IDProvoz = " & Provoz.ID)
        End If

        Q.AppendLine("CREATE TABLE #TmpSluzbyPridane(ID INT)")
        Q.AppendLine("")
        Q.AppendLine("INSERT INTO Sluzby (IDTypyUbytovacichSluzeb, IDUbytovani, Zacatek,Konec, Sleva,Skryt, IDProvozy, CenaRucne, Cena, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
        Q.AppendLine("OUTPUT inserted.ID INTO #TmpSluzbyPridane(ID)")
        ' Cena is inserted as 0 because dbo.VypoctiCenuSluzby takes the new service's ID. The IDs
        ' are collected in #TmpSluzbyPridane so the pricing update can reach exactly these rows.
        Q.AppendLine("SELECT @IDTypyUbytovacichSluzeb, U.ID, U.Zacatek, U.Konec, 0, 0, ISNULL(@IDProvoz, U.IDProvozyBlok), @CenaRucne, 0, @Logged, GETDATE(), @Logged, GETDATE()")
        Q.AppendLine("FROM Ubytovani U ")
        Q.AppendLine("WHERE IDSkupiny = @IDSkupiny AND U.IDkTypyUbytovani <> 'L' AND U.Zruseno IS NULL")
        If UbytovaniIDs IsNot Nothing AndAlso UbytovaniIDs.Count > 0 Then
            Dim UbytovaniToChange = String.Join(",", UbytovaniIDs)
            Q.AppendLine("AND U.ID IN ( " & UbytovaniToChange & ")")
        End If
        Q.AppendLine("AND NOT EXISTS(SELECT * FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL)")
        Q.AppendLine("")

        Q.AppendLine("")
        Q.AppendLine("UPDATE Sluzby")
        Q.AppendLine("SET Cena = dbo.VypoctiCenuSluzby(ID, Zacatek, Konec)")
        Q.AppendLine("FROM Sluzby")
        Q.AppendLine("WHERE ID IN (SELECT ID FROM #TmpSluzbyPridane)")

        ' The transaction is committed before the group price refresh, so that refresh runs
        ' outside it.
        Q.AppendLine("COMMIT TRAN")

        Q.Append(ObnovCenyVeSkupineQuery("CENY_", Skupina))

        RemoteDB.SQL(Q.ToString)
        colUbytovani.UpdateSharedTable()
        colSluzby.UpdateSharedTable()
        colSkupiny.UpdateSharedTable()

    End Sub

End Class
