Imports cz.solrovan.common
Imports System.Collections.Generic

Imports cz.solrovan.sys
Imports cz.solrovan.sys.Text
Imports cz.solrovan.sys.Sluzby
Imports cz.solrovan.sys.Internet
Imports System.Text
Imports cz.solrovan.Platby
Imports cz.solrovan.sys.Fakturace


Partial Public Class HotelDB
    Inherits DBBase

#Region " Skupina "

    ''' <summary>
    ''' Cancels active services of the given type on lodgings of the group by stamping Zruseno and
    ''' IDUzivateleZrusil. The list in UbytovaniIDs can narrow this to some lodgings; Nothing or an
    ''' empty list means every lodging in the group. Only the cancellation is inside the explicit
    ''' transaction, because the price refresh is appended after COMMIT TRAN.
    ''' </summary>
    Friend Shared Sub OdeberSluzbuVsemUbytovanimVeSkupine(ByVal Skupina As clsSkupina, ByVal IDTypyUbytovacichSluzeb As Integer, ByVal UbytovaniIDs As List(Of Integer))
        Dim SB As New System.Text.StringBuilder
        SB.AppendLine("BEGIN TRAN")


        ' T-SQL rejects declaring the same variable twice in one batch, so the appended refresh
        ' SQL declares its own variables under the CENY_ prefix.
        SB.AppendLine("DECLARE @IDSkupiny as INT = " & clsSQLDatabase.NotNull(Skupina.ID))
        SB.AppendLine("DECLARE @IDTypyUbytovacichSluzeb SMALLINT = " & IDTypyUbytovacichSluzeb)
        SB.AppendLine("DECLARE @Logged as SMALLINT = " & Logged)
        SB.AppendLine("")

        SB.AppendLine("")
        SB.AppendLine("UPDATE Sluzby")
        SB.AppendLine("SET Zruseno = GETDATE(), Zmeneno = GETDATE(), Zmenil = @Logged, IDUzivateleZrusil = @Logged")
        SB.AppendLine("FROM Sluzby S")
        SB.AppendLine("INNER JOIN Ubytovani U ON U.ID = S.IDUbytovani")
        SB.AppendLine("WHERE IDSkupiny = @IDSkupiny AND S.IDTypyUbytovacichSluzeb=@IDTypyUbytovacichSluzeb AND S.Zruseno IS NULL")
        ' For IDs {5, 8}, String.Join gives "5,8" and the filter becomes AND U.ID IN ( 5,8).
        If UbytovaniIDs IsNot Nothing AndAlso UbytovaniIDs.Count > 0 Then
            Dim Ubytovani As String = String.Join(",", UbytovaniIDs)
            SB.AppendLine("AND U.ID IN ( " & Ubytovani & ")")
        End If
        ' A lodging with any non-cancelled VyuctovaniUbytovani row keeps its services, even when
        ' it is listed in UbytovaniIDs.
        SB.AppendLine("AND NOT EXISTS(SELECT * FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL)")

        SB.AppendLine("COMMIT TRAN")

        SB.Append(HotelDB.ObnovCenyVeSkupineQuery("CENY_", Skupina))

        HotelDB.RemoteDB.SQL(SB.ToString)

        ' The shared tables are reloaded after the batch so that cached services and lodging
        ' prices match what the server now holds.
        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsSluzba, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable()

    End Sub

    ''' <summary>
    ''' Clears the manual per-night price (sets CenaZaNocRucne to NULL) on active, unbilled lodgings
    ''' of the group, or only on the listed IDs, and then reprices the group in the same batch.
    ''' Unlike the order version, rows whose manual price is already NULL still get new Zmenil and
    ''' Zmeneno stamps.
    ''' </summary>
    Friend Shared Sub ZrusUbytovanimVeSkupineRucniCenu(ByVal Skupina As clsSkupina, ByVal UbytovaniIDs As List(Of Integer))

        Dim SB As New System.Text.StringBuilder
        SB.AppendLine("DECLARE @IDSkupiny AS INT = " & clsSQLDatabase.NotNull(Skupina.ID))
        SB.AppendLine("DECLARE @Logged AS SMALLINT = " & Logged)
        SB.AppendLine("")
        ' Both branches run the same update; the list only adds the IN filter, and Nothing or an
        ' empty list targets the whole group.
        If UbytovaniIDs IsNot Nothing AndAlso UbytovaniIDs.Count > 0 Then
            Dim Ubytovani As String = String.Join(",", UbytovaniIDs)
            SB.AppendLine("UPDATE U")
            SB.AppendLine("SET U.CenaZaNocRucne=NULL, U.Zmenil=@Logged, U.Zmeneno=GETDATE()")
            SB.AppendLine("FROM Ubytovani U")
            SB.AppendLine("WHERE U.IDSkupiny=@IDSkupiny AND U.Zruseno IS NULL AND NOT EXISTS (SELECT VU.ID FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL) AND U.ID IN (" & Ubytovani & ")")
        Else
            SB.AppendLine("UPDATE U")
            SB.AppendLine("SET U.CenaZaNocRucne=NULL, U.Zmenil=@Logged, U.Zmeneno=GETDATE()")
            SB.AppendLine("FROM Ubytovani U")
            SB.AppendLine("WHERE U.IDSkupiny=@IDSkupiny AND U.Zruseno IS NULL AND NOT EXISTS (SELECT VU.ID FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL)")
        End If

        SB.AppendLine("")
        ' With the CENY_ prefix, the refresh uses @CENY_IDSkupiny and #CENY__TS, so these names do
        ' not clash with the @IDSkupiny declared above.
        SB.Append(HotelDB.ObnovCenyVeSkupineQuery("CENY_", Skupina))



        HotelDB.RemoteDB.SQL(SB.ToString)

        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsSluzba, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable()

    End Sub

#End Region

#Region " Objednavka "

    ''' <summary>
    ''' Sets IDTypyOsob on lodgings of the order's groups and then reprices the order. When no IDs
    ''' are given, the order's groups also receive the new type. When IDs are given, only the listed
    ''' lodgings change and the groups keep their value.
    ''' </summary>
    Friend Shared Sub ZmenTypOsobyVObjednavce(ByVal Objednavka As clsObjednavkaHotel, ByVal TypOsoby As clsTypOsoby, ByVal UbytovaniIDs As List(Of Integer))

        Dim SB As New System.Text.StringBuilder
        SB.AppendLine("DECLARE @IDObjednavky AS INT = " & clsSQLDatabase.NotNull(Objednavka.Objednavka.ID))
        SB.AppendLine("DECLARE @IDTypyOsob AS INT = " & clsSQLDatabase.NotNull(TypOsoby.ID))
        SB.AppendLine("DECLARE @Logged AS SMALLINT = " & Logged)
        SB.AppendLine("")

        If UbytovaniIDs IsNot Nothing AndAlso UbytovaniIDs.Count > 0 Then
            Dim Ubytovani As String = String.Join(",", UbytovaniIDs)
            SB.AppendLine("UPDATE U")
            SB.AppendLine("SET U.IDTypyOsob=@IDTypyOsob, U.Zmenil=@Logged, U.Zmeneno=GETDATE()")
            SB.AppendLine("FROM Ubytovani U")
            SB.AppendLine("INNER JOIN Skupiny S ON S.ID=U.IDSkupiny")
            SB.AppendLine("WHERE S.IDObjednavky=@IDObjednavky AND U.Zruseno IS NULL AND NOT EXISTS (SELECT VU.ID FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL) AND U.ID IN (" & Ubytovani & ")")
        Else
            ' This Skupiny update filters only by order, with no Zruseno condition. The lodging
            ' update below does skip cancelled and billed lodgings.
            SB.AppendLine("UPDATE Skupiny")
            SB.AppendLine("SET IDTypyOsob=@IDTypyOsob, Zmenil=@Logged, Zmeneno=GETDATE()")
            SB.AppendLine("WHERE IDObjednavky=@IDObjednavky")

            SB.AppendLine("")

            SB.AppendLine("UPDATE U")
            SB.AppendLine("SET U.IDTypyOsob=@IDTypyOsob, U.Zmenil=@Logged, U.Zmeneno=GETDATE()")
            SB.AppendLine("FROM Ubytovani U")
            SB.AppendLine("INNER JOIN Skupiny S ON S.ID=U.IDSkupiny")
            SB.AppendLine("WHERE S.IDObjednavky=@IDObjednavky AND U.Zruseno IS NULL AND NOT EXISTS (SELECT VU.ID FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL)")
        End If
        SB.AppendLine("")
        SB.Append(HotelDB.ObnovCenyVObjednavceQuery("CENY_", Objednavka))

        HotelDB.RemoteDB.SQL(SB.ToString)

        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsSluzba, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable()

    End Sub

    ''' <summary>
    ''' Writes one manual per-night price to active, unbilled lodgings of the order, either all of
    ''' them or only the listed IDs, and then reprices the order in the same batch.
    ''' </summary>
    Friend Shared Sub NastavUbytovanimVObjednavceRucniCenu(ByVal Objednavka As clsObjednavkaHotel, ByVal Cena As Decimal, ByVal UbytovaniIDs As List(Of Integer))

        Dim SB As New System.Text.StringBuilder
        SB.AppendLine("DECLARE @IDObjednavky AS INT = " & clsSQLDatabase.NotNull(Objednavka.Objednavka.ID))
        ' The value goes into a MONEY variable, so it is stored with at most four decimal places.
        SB.AppendLine("DECLARE @RucniCena AS MONEY = " & clsSQLDatabase.NotNull(Cena))
        SB.AppendLine("DECLARE @Logged AS SMALLINT = " & Logged)
        SB.AppendLine("")
        If UbytovaniIDs IsNot Nothing AndAlso UbytovaniIDs.Count > 0 Then
            Dim Ubytovani As String = String.Join(",", UbytovaniIDs)
            SB.AppendLine("UPDATE U")
            SB.AppendLine("SET U.CenaZaNocRucne=@RucniCena, U.Zmenil=@Logged, U.Zmeneno=GETDATE()")
            SB.AppendLine("FROM Ubytovani U")
            SB.AppendLine("INNER JOIN Skupiny S ON S.ID=U.IDSkupiny")
            SB.AppendLine("WHERE S.IDObjednavky=@IDObjednavky AND U.Zruseno IS NULL AND NOT EXISTS (SELECT VU.ID FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL) AND U.ID IN (" & Ubytovani & ")")
        Else
            SB.AppendLine("UPDATE U")
            SB.AppendLine("SET U.CenaZaNocRucne=@RucniCena, U.Zmenil=@Logged, U.Zmeneno=GETDATE()")
            SB.AppendLine("FROM Ubytovani U")
            SB.AppendLine("INNER JOIN Skupiny S ON S.ID=U.IDSkupiny")
            SB.AppendLine("WHERE S.IDObjednavky=@IDObjednavky AND U.Zruseno IS NULL AND NOT EXISTS (SELECT VU.ID FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL)")
        End If
        SB.AppendLine("")
        SB.Append(HotelDB.ObnovCenyVObjednavceQuery("CENY_", Objednavka))

        HotelDB.RemoteDB.SQL(SB.ToString)

        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsSluzba, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable()

    End Sub


    ''' <summary>
    ''' Clears manual per-night prices across the order, or only for the listed lodging IDs, and
    ''' then reprices the order.
    ''' </summary>
    Friend Shared Sub ZrusUbytovanimVObjednavceRucniCenu(ByVal Objednavka As clsObjednavkaHotel, ByVal UbytovaniIDs As List(Of Integer))

        Dim SB As New System.Text.StringBuilder
        SB.AppendLine("DECLARE @IDObjednavky AS INT = " & clsSQLDatabase.NotNull(Objednavka.Objednavka.ID))
        SB.AppendLine("DECLARE @Logged AS SMALLINT = " & Logged)
        SB.AppendLine("")
        If UbytovaniIDs IsNot Nothing AndAlso UbytovaniIDs.Count > 0 Then
            Dim Ubytovani As String = String.Join(",", UbytovaniIDs)
            SB.AppendLine("UPDATE U")
            SB.AppendLine("SET U.CenaZaNocRucne=NULL, U.Zmenil=@Logged, U.Zmeneno=GETDATE()")
            SB.AppendLine("FROM Ubytovani U")
            SB.AppendLine("INNER JOIN Skupiny S ON S.ID=U.IDSkupiny")
            SB.AppendLine("WHERE S.IDObjednavky=@IDObjednavky AND U.Zruseno IS NULL AND NOT EXISTS (SELECT VU.ID FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL) AND U.ID IN (" & Ubytovani & ")")
            ' Rows that already have no manual price are skipped, so their Zmenil and Zmeneno
            ' stamps are not overwritten by a change that does nothing.
            SB.AppendLine("   AND U.CenaZaNocRucne IS NOT NULL")
        Else
            SB.AppendLine("UPDATE U")
            SB.AppendLine("SET U.CenaZaNocRucne=NULL, U.Zmenil=@Logged, U.Zmeneno=GETDATE()")
            SB.AppendLine("FROM Ubytovani U")
            SB.AppendLine("INNER JOIN Skupiny S ON S.ID=U.IDSkupiny")
            SB.AppendLine("WHERE S.IDObjednavky=@IDObjednavky AND U.Zruseno IS NULL AND NOT EXISTS (SELECT VU.ID FROM VyuctovaniUbytovani VU WHERE VU.IDUbytovani=U.ID AND VU.Zruseno IS NULL)")
            SB.AppendLine("   AND U.CenaZaNocRucne IS NOT NULL")
        End If

        SB.AppendLine("")
        SB.Append(HotelDB.ObnovCenyVObjednavceQuery("CENY_", Objednavka))

        HotelDB.RemoteDB.SQL(SB.ToString)

        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsSluzba, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable()

    End Sub

#End Region
#Region " CENY pro skupinu nebo objednavku"


    Friend Shared Sub ObnovCenyVeSkupine(ByVal Skupina As clsSkupina)

        HotelDB.RemoteDB.SQL(HotelDB.ObnovCenyVeSkupineQuery("", Skupina))

        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsSluzba, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable()

    End Sub

    ''' <summary>
    ''' Order-wide counterpart of ObnovCenyVeSkupine; it runs the refresh SQL alone with an empty
    ''' prefix.
    ''' </summary>
    Friend Shared Sub ObnovCenyVObjednavce(ByVal Objednavka As clsObjednavkaHotel)

        HotelDB.RemoteDB.SQL(HotelDB.ObnovCenyVObjednavceQuery("", Objednavka))

        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsSluzba, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable()

    End Sub

    Private Shared Function ObnovCenyVeSkupineQuery(ByVal PredponaPromennych As String, ByVal Skupina As clsSkupina) As String
        Dim SB As New System.Text.StringBuilder
        SB.AppendLine("DECLARE @" & PredponaPromennych & "IDSkupiny AS INT = " & clsSQLDatabase.NotNull(Skupina.ID))
        SB.AppendLine("DECLARE @" & PredponaPromennych & "Logged AS SMALLINT = " & Logged)
        SB.AppendLine("")

        ' This step runs before the price steps, so a price function that reads IDKapacity sees
        ' the group's value. Lodgings with an assigned room (IDPokoje set) keep their own
        ' IDKapacity.
        SB.AppendLine("UPDATE U")
        SB.AppendLine("SET U.IDKapacity=S.IDKapacity, U.Zmeneno=GETDATE(), U.Zmenil=@" & PredponaPromennych & "Logged")
        SB.AppendLine("FROM Ubytovani U")
        SB.AppendLine("INNER JOIN Skupiny S ON S.ID=U.IDSkupiny")
        SB.AppendLine("WHERE U.Zruseno IS NULL AND U.IDSkupiny=@" & PredponaPromennych & "IDSkupiny AND U.IDPokoje IS NULL")

        SB.AppendLine("")

        ' The parameter sets ROUND's number of decimal places; with 2, a computed 1234.567 becomes
        ' 1234.57. Prices first go into a temp table, and only rows whose stored Cena differs are
        ' updated, so unchanged rows keep their Zmeneno and Zmenil stamps.
        SB.AppendLine("SELECT S.ID, ROUND(dbo.VypoctiCenuSluzby(S.ID, S.Zacatek, S.Konec)," & clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota & ") as SpravnaCena")
        SB.AppendLine("INTO #" & PredponaPromennych & "_TS")
        SB.AppendLine("FROM Sluzby S")
        SB.AppendLine("INNER JOIN Ubytovani U ON U.ID=S.IDUbytovani")
        SB.AppendLine("WHERE U.Zruseno IS NULL AND S.Zruseno IS NULL AND U.IDSkupiny=@" & PredponaPromennych & "IDSkupiny")
        SB.AppendLine("UPDATE S")
        SB.AppendLine("SET S.Cena=TS.SpravnaCena, S.Zmeneno=GETDATE(), S.Zmenil=@" & PredponaPromennych & "Logged")
        SB.AppendLine("FROM Sluzby S")
        ' A comparison with NULL is not true, so a service whose Cena is NULL is not filled in by
        ' this update.
        SB.AppendLine("INNER JOIN  #" & PredponaPromennych & "_TS TS ON TS.ID=S.ID AND S.Cena<>TS.SpravnaCena")


        ' Lodging prices are recomputed after service prices. Every active lodging of the group is
        ' included, whether or not it has a room.
        SB.AppendLine("SELECT U.ID, ROUND(dbo.VypoctiCenuUbytovani(ID, Zacatek, Konec)," & clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota & ") as SpravnaCena")
        SB.AppendLine("INTO #" & PredponaPromennych & "_TU")
        SB.AppendLine("FROM Ubytovani U")
        SB.AppendLine("WHERE Zruseno IS NULL AND IDSkupiny=@" & PredponaPromennych & "IDSkupiny")
        SB.AppendLine("UPDATE Ubytovani")
        SB.AppendLine("SET Cena=TU.SpravnaCena, Zmeneno=GETDATE(), Zmenil=@" & PredponaPromennych & "Logged")
        SB.AppendLine("FROM Ubytovani U")
        SB.AppendLine("INNER JOIN  #" & PredponaPromennych & "_TU TU ON TU.ID=U.ID AND U.Cena<>TU.SpravnaCena")

        Return SB.ToString

    End Function


    ''' <summary>
    ''' Performs the same refresh as ObnovCenyVeSkupineQuery, but covers every group of the order
    ''' through Skupiny.IDObjednavky. The same prefix rule applies to its variables and temp tables.
    ''' </summary>
    Private Shared Function ObnovCenyVObjednavceQuery(ByVal PredponaPromennych As String, ByVal Objednavka As clsObjednavkaHotel) As String
        Dim SB As New System.Text.StringBuilder
        SB.AppendLine("DECLARE @" & PredponaPromennych & "IDObjednavky AS INT = " & clsSQLDatabase.NotNull(Objednavka.Objednavka.ID))
        SB.AppendLine("DECLARE @" & PredponaPromennych & "Logged AS SMALLINT = " & Logged)
        SB.AppendLine("")

        SB.AppendLine("UPDATE U")
        SB.AppendLine("SET U.IDKapacity=S.IDKapacity, U.Zmeneno=GETDATE(), U.Zmenil=@" & PredponaPromennych & "Logged")
        SB.AppendLine("FROM Ubytovani U")
        SB.AppendLine("INNER JOIN Skupiny S ON S.ID=U.IDSkupiny")
        SB.AppendLine("WHERE U.Zruseno IS NULL AND S.IDObjednavky=@" & PredponaPromennych & "IDObjednavky AND U.IDPokoje IS NULL")

        SB.AppendLine("")

        SB.AppendLine("SELECT S.ID, ROUND(dbo.VypoctiCenuSluzby(S.ID, S.Zacatek, S.Konec)," & clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota & ") as SpravnaCena")
        SB.AppendLine("INTO #" & PredponaPromennych & "_TS")
        SB.AppendLine("FROM Sluzby S")
        SB.AppendLine("INNER JOIN Ubytovani U ON U.ID=S.IDUbytovani")
        ' This join to Skupiny (aliased Sk, because S already names Sluzby) is what limits the
        ' services to the order.
        SB.AppendLine("INNER JOIN Skupiny Sk ON Sk.ID=U.IDSkupiny")
        SB.AppendLine("WHERE U.Zruseno IS NULL AND S.Zruseno IS NULL AND Sk.IDObjednavky=@" & PredponaPromennych & "IDObjednavky")
        SB.AppendLine("UPDATE S")
        SB.AppendLine("SET S.Cena=TS.SpravnaCena, S.Zmeneno=GETDATE(), S.Zmenil=@" & PredponaPromennych & "Logged")
        SB.AppendLine("FROM Sluzby S")
        SB.AppendLine("INNER JOIN  #" & PredponaPromennych & "_TS TS ON TS.ID=S.ID AND S.Cena<>TS.SpravnaCena")


        SB.AppendLine("SELECT U.ID, ROUND(dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, U.Konec)," & clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota & ") as SpravnaCena")
        SB.AppendLine("INTO #" & PredponaPromennych & "_TU")
        SB.AppendLine("FROM Ubytovani U")
        SB.AppendLine("INNER JOIN Skupiny Sk ON Sk.ID=U.IDSkupiny")
        SB.AppendLine("WHERE U.Zruseno IS NULL AND Sk.IDObjednavky=@" & PredponaPromennych & "IDObjednavky")
        SB.AppendLine("UPDATE Ubytovani")
        SB.AppendLine("SET Cena=TU.SpravnaCena, Zmeneno=GETDATE(), Zmenil=@" & PredponaPromennych & "Logged")
        SB.AppendLine("FROM Ubytovani U")
        SB.AppendLine("INNER JOIN  #" & PredponaPromennych & "_TU TU ON TU.ID=U.ID AND U.Cena<>TU.SpravnaCena")

        Return SB.ToString

    End Function

#End Region

#Region " Pokoj "

    ''' <summary>
    ''' Removes one room slot of a group, identified by PoradiPokojeSkupina, in one transaction. If
    ''' any lodging in the slot has an active VyuctovaniUbytovani row, nothing is cancelled.
    ''' Otherwise the slot's 'R' and 'L' lodgings are collected and SmazSluzbyDotaz's SQL runs for
    ''' them. Those lodgings are cancelled only if no active service remains in the slot afterwards.
    ''' Overlapping lodgings are then repriced, and the touched rows are reloaded into the shared
    ''' table.
    ''' </summary>
    Friend Shared Sub OdstranitPokojVeSkupine( _
 ByVal Skupina As clsSkupina, ByVal PoradiPokojeVeSkupine As Int16)

        Dim SB As New System.Text.StringBuilder
        ' #Ubyt is created before BEGIN TRAN so that the table itself survives a ROLLBACK. Rows
        ' inserted into it inside the transaction are still undone, which leaves the final SELECT
        ' empty in that case.
        SB.AppendLine("CREATE TABLE #Ubyt (ID INT)")

        SB.AppendLine("BEGIN TRAN")

        SB.AppendLine("DECLARE @IDSkupiny AS INT =" & clsSQLDatabase.NotNull(Skupina.ID))
        SB.AppendLine("DECLARE @PoradiPokoje AS SMALLINT =" & PoradiPokojeVeSkupine)
        SB.AppendLine("DECLARE @Logged AS SMALLINT =" & clsSQLDatabase.NotNull(Logged))

        ' #RusenaUbyt holds the IDs of the lodgings to cancel.
        SB.AppendLine("CREATE TABLE #RusenaUbyt (ID INT)")

        SB.AppendLine("")

        SB.AppendLine("IF NOT EXISTS (" & vbTab & "SELECT VU.ID")
        SB.AppendLine(vbTab & vbTab & vbTab & vbTab & "    FROM VyuctovaniUbytovani VU")
        SB.AppendLine("                   INNER JOIN Ubytovani U ON U.ID=VU.IDUbytovani")
        SB.AppendLine("                   WHERE U.Zruseno IS NULL AND VU.Zruseno IS NULL AND U.IDSkupiny=@IDSkupiny AND U.PoradiPokojeSkupina=@PoradiPokoje)")
        SB.AppendLine("BEGIN")

        SB.AppendLine("")

        SB.AppendLine("   INSERT INTO #RusenaUbyt(ID)")
        SB.AppendLine("   SELECT ID")
        SB.AppendLine("   FROM Ubytovani")
        SB.AppendLine("   WHERE Zruseno IS NULL AND PoradiPokojeSkupina=@PoradiPokoje AND IDSkupiny=@IDSkupiny AND IDkTypyUbytovani IN ('R','L')")

        SB.AppendLine("")

        ' The condition string uses the alias U. SmazSluzbyDotaz's SQL is placed between
        ' collecting the IDs and the check for remaining services.
        SB.AppendLine(SmazSluzbyDotaz("U.ID IN (SELECT ID FROM #RusenaUbyt)"))

        SB.AppendLine("")

        ' If an active service is still attached to any lodging of the slot, neither the
        ' cancellation nor the repricing runs.
        SB.AppendLine("   IF NOT EXISTS (" & vbTab & "SELECT S.ID")
        SB.AppendLine("                   FROM Sluzby S")
        SB.AppendLine("                   INNER JOIN Ubytovani U ON U.ID=S.IDUbytovani")
        SB.AppendLine("                   WHERE S.Zruseno IS NULL AND U.Zruseno IS NULL AND U.PoradiPokojeSkupina=@PoradiPokoje AND U.IDSkupiny=@IDSkupiny)")
        SB.AppendLine("   BEGIN")

        SB.AppendLine("")

        SB.AppendLine("       UPDATE Ubytovani")
        SB.AppendLine("       SET IDUzivateleZrusil=@Logged, Zruseno=GETDATE(), Zmenil=@Logged, Zmeneno=GetDate()")
        ' OUTPUT records each cancelled ID in #Ubyt; both the commit check and the reload use that
        ' table.
        SB.AppendLine("       OUTPUT inserted.ID INTO #Ubyt")
        SB.AppendLine("       WHERE ID IN (SELECT ID FROM #RusenaUbyt)")


        SB.AppendLine("")

        SB.AppendLine("")

        ' Reprices other active lodgings that overlap a cancelled one in time and either share its
        ' room or sit in the same group slot. The overlap test is half-open: stays over days 1–3
        ' and 3–5 do not overlap, because 3 < 3 fails. Only rows whose price changes are written
        ' and logged to #Ubyt.
        SB.AppendLine("       UPDATE Ubytovani")
        SB.AppendLine("       SET Cena=NovaCena, Zmeneno=GetDate(), Zmenil=@Logged")
        SB.AppendLine("       OUTPUT inserted.ID INTO #Ubyt")
        SB.AppendLine("       FROM (  SELECT U.ID, ROUND(dbo.VypoctiCenuUbytovani(U.ID, U.Zacatek, U.Konec)," & clsSQLDatabase.NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & ") as NovaCena")
        SB.AppendLine("               FROM Ubytovani U")
        SB.AppendLine("               INNER JOIN Ubytovani U2 ON U2.Zacatek<U.Konec AND U2.Konec>U.Zacatek AND ((U2.IDPokoje IS NOT NULL AND U.IDPokoje=U2.IDPokoje) OR (U2.IDSkupiny=U.IDSkupiny AND U2.PoradiPokojeSkupina=U.PoradiPokojeSkupina)) ")
        SB.AppendLine("               WHERE U.Zruseno IS NULL AND U2.ID IN (SELECT ID FROM #RusenaUbyt) AND U.ID NOT IN (SELECT ID FROM #RusenaUbyt)) T")
        SB.AppendLine("       INNER JOIN Ubytovani U ON U.ID=T.ID AND U.Cena<>T.NovaCena")

        SB.AppendLine("")

        SB.AppendLine("   END")
        SB.AppendLine("END")

        SB.AppendLine("")

        ' The transaction commits only if at least one collected lodging was actually cancelled.
        ' Otherwise the rollback also undoes whatever SmazSluzbyDotaz's SQL changed.
        SB.AppendLine("IF NOT EXISTS(SELECT * FROM #Ubyt WHERE ID IN (SELECT ID FROM #RusenaUbyt))")
        SB.AppendLine("   ROLLBACK TRAN")
        SB.AppendLine("ELSE")
        SB.AppendLine("   COMMIT TRAN")

        SB.AppendLine("")
        ' The clsUbytovani load command gets an AND filter on #Ubyt, so the load command has to
        ' end in a WHERE clause. The result set then holds just the cancelled and repriced rows,
        ' and it is passed to UpdateSharedTable(Tabulka).
        SB.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers() + " AND ID IN (SELECT ID FROM #Ubyt)")


        Dim Tabulka As DataTable = HotelDB.RemoteDB.SQL(SB.ToString)

        TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(Tabulka)
        TableBasedCollection(Of clsSluzba, Integer).UpdateSharedTable()

    End Sub

    ''' <summary>
    ''' Cancels the room's 'L' lodgings that have exactly the given lodging's dates, but only when
    ''' no other active non-Pristylka 'R' or 'U' lodging in that room has those exact dates. It then
    ''' reprices the room's 'R' and 'U' lodgings that overlap that period. Ubytovani.Pokoj must be
    ''' set, because its ID is read directly.
    ''' </summary>
    Friend Shared Sub ZrusNeobsazenaLuzka(ByVal Ubytovani As clsUbytovani)

        Dim SB As New System.Text.StringBuilder
        SB.AppendLine("BEGIN TRAN")

        SB.AppendLine("DECLARE @IDUbyt AS INT=" & clsSQLDatabase.NotNull(Ubytovani.ID))
        SB.AppendLine("DECLARE @IDPokoje AS INT=" & clsSQLDatabase.NotNull(Ubytovani.Pokoj.ID))
        SB.AppendLine("DECLARE @Logged AS INT=" & clsSQLDatabase.NotNull(Logged))
        SB.AppendLine("DECLARE @Zacatek AS DATE =" & clsSQLDatabase.NotNull(Ubytovani.Zacatek))
        SB.AppendLine("DECLARE @Konec AS DATE =" & clsSQLDatabase.NotNull(Ubytovani.Konec))

        SB.AppendLine("CREATE TABLE #Ubyt (ID INT)")

        SB.AppendLine("")

        ' The guard leaves out the given lodging through ID<>@IDUbyt. It tests the dates for
        ' equality, while the repricing below tests for overlap.
        SB.AppendLine("IF NOT EXISTS(SELECT * FROM Ubytovani WHERE ID<>@IDUbyt AND Zruseno IS NULL AND Pristylka=0 AND IDkTypyUbytovani IN ('R','U') AND Zacatek=@Zacatek AND Konec=@Konec AND IDPokoje=@IDPokoje)")
        SB.AppendLine("BEGIN")

        SB.AppendLine("UPDATE Ubytovani")
        SB.AppendLine("SET IDUzivateleZrusil=@Logged, Zruseno=GETDATE(), Zmenil=@Logged, Zmeneno=GetDate()")
        SB.AppendLine("OUTPUT inserted.ID INTO #Ubyt")
        SB.AppendLine("WHERE IDkTypyUbytovani='L' AND Zacatek=@Zacatek AND Konec=@Konec AND IDPokoje=@IDPokoje AND Zruseno IS NULL")

        SB.AppendLine("")

        SB.AppendLine("UPDATE Ubytovani")
        ' Every matching row is rewritten and logged in #Ubyt, even when its price does not
        ' change. This differs from the repricing in OdstranitPokojVeSkupine.
        SB.AppendLine("SET Cena=ROUND(dbo.VypoctiCenuUbytovani(ID, Zacatek, Konec)," & clsSQLDatabase.NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & "), Zmeneno=GetDate(), Zmenil=@Logged")
        SB.AppendLine("OUTPUT inserted.ID INTO #Ubyt")
        SB.AppendLine("WHERE IDkTypyUbytovani IN ('R','U') AND Zacatek<@Konec AND Konec>@Zacatek AND Pristylka=0 AND Zruseno IS NULL AND IDPokoje=@IDPokoje")

        SB.AppendLine("END")

        SB.AppendLine("COMMIT TRAN")
        ' Only the lodging rows touched in this batch are selected back, and #Ubyt is dropped
        ' afterwards in the same batch.
        SB.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers() + " AND ID IN (SELECT ID FROM #Ubyt)")
        SB.AppendLine("")
        SB.AppendLine("DROP TABLE #Ubyt")

        Dim Tabulka As DataTable = HotelDB.RemoteDB.SQL(SB.ToString, New clsSQLDatabase.QueryParams())

        ' Lodgings are updated from the returned rows, while groups are refreshed as a whole.
        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(Tabulka)
        TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable()

    End Sub

#End Region

End Class
