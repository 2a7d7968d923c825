Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Public Class HotelDB
    Inherits DBBase

#Region "Ubytovani"

    ''' <summary>
    ''' Dotaz pro vypocet ceny ubytovani
    ''' </summary>
    ''' <remarks>
    ''' Vrati dla z procedury dbo.VypoctiCenuUbytovani, ktera URYCITE OPERUJE NA DATECH V ROLLBACK TRAN, takze nesmi zmeni zadna data
    ''' </remarks>
    Friend Shared Function DejCenuUbytovaniDleObjektu(ByVal Ubytovani As clsUbytovani) As Decimal

        Dim sb As New Text.StringBuilder
        sb.AppendLine("BEGIN TRAN")

        Dim strSaveQuery As String = Ubytovani.SaveQueryBezKontroly
        ' An empty save script means the stay was not edited. A new stay then has no row to price,
        ' so 0 is returned.
        If strSaveQuery = "" Then
            'Ubytovani u se needitovalo
            If Ubytovani.IsNew Then
                'Pokud to je novy ubytovani, tak je ubytovani nula, samozrejme
                Return 0
            Else
                sb.Append("DECLARE @ID INT= " + clsSQLDatabase.NotNull(Ubytovani.ID))
            End If
        Else
            ' The save script must declare and set @ID, because every later statement filters on
            ' it.
            sb.AppendLine(Ubytovani.SaveQueryBezKontroly)
        End If
        ' These two steps are turned into SQL comments so that only the price is worked out. The
        ' text must match the save script exactly, or Replace changes nothing and the steps run
        ' inside the transaction.
        sb.Replace("SELECT * INTO #PuvodniData", "-- SELECT * INTO #PuvodniData")
        sb.Replace("EXEC dbo.UpravDataUbytovani @ID", "-- EXEC dbo.UpravDataUbytovani @ID")
        ' The price is rounded to the configured number of decimals, e.g. 1234.567 with 2 gives
        ' 1234.57. ISNULL turns a missing price into 0.
        sb.AppendLine("SELECT ISNULL(ROUND(dbo.VypoctiCenuUbytovani(ID, Zacatek, Konec)," & clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota & "),0) FROM Ubytovani WHERE ID=@ID")
        ' The save and every simulated change are undone; only the selected price leaves the
        ' batch.
        sb.AppendLine("ROLLBACK TRAN")

        Return RemoteDB.SQL(sb.ToString)(0)(0)

    End Function

    ''' <summary>
    ''' Vrati potencialni cenu ubytovani, pokud by bylo mozne je prodlouzit tak, aby v celem rozsahu bylo volne luzko na odpovidajicim pokoji
    ''' </summary>
    Friend Shared Function DejPotencialniCenuUbytovani(ByVal Ubytovani As clsUbytovani, ByVal VytvarenaNeobsazenaLuzka As ObjectModel.ObservableCollection(Of clsUbytovani), ByVal VcetneAutomatickychSluzeb As Boolean) As Decimal

        Dim sb As New Text.StringBuilder
        sb.AppendLine("BEGIN TRAN")

        Dim strSaveQuery As String = Ubytovani.SaveQueryBezKontroly
        If strSaveQuery = "" Then
            'Ubytovani u se needitovalo
            If Ubytovani.IsNew Then
                'Pokud to je novy ubytovani, tak je ubytovani nula, samozrejme
                Return 0
            Else
                sb.Append("DECLARE @ID INT= " + clsSQLDatabase.NotNull(Ubytovani.ID))
            End If
        Else
            sb.AppendLine(Ubytovani.SaveQueryBezKontroly)
            'Pokud vkladam prvni Ubytovani (bez prepoctu volnych luzek a poradniku, tak je treba pocitat zmeny v necem jinem
            sb.Replace("EXEC dbo.PrepocetPoradnikyVolnaLuzkaPokoj", "-- EXEC dbo.PrepocetPoradnikyVolnaLuzkaPokoj")
        End If

        If Not (VytvarenaNeobsazenaLuzka Is Nothing) Then
            'Mam-li nove ubytovane osoby, tak simuluji i vlozeni ubytovani jejich
            For Each U As clsUbytovani In VytvarenaNeobsazenaLuzka
                sb.AppendLine("INSERT INTO Ubytovani (IDTypyOsob, IDProvozyBlok, IDKapacity, IDPokoje, Pristylka, Zacatek, Konec, Cena, IDkTypyUbytovani, Zmenil, Zmeneno)")
                ' Each simulated bed uses this stay's person type, block, capacity and room, with
                ' its own dates and price 0.
                sb.AppendLine("VALUES (" & clsSQLDatabase.NotNull(Ubytovani.TypOsoby.ID) & ", " & clsSQLDatabase.NotNull(Ubytovani.Pokoj.ProvozBlok.ID) & ", " & clsSQLDatabase.NotNull(Ubytovani.Kapacita.ID) & ", " & clsSQLDatabase.NotNull(Ubytovani.Pokoj.ID) & ", 0, " & clsSQLDatabase.NotNull(U.Zacatek.Value) & ", " & clsSQLDatabase.NotNull(U.Konec.Value) & ", 0 , 'L', " & clsSQLDatabase.NotNull(Logged) & ", GETDATE() )")
            Next
        End If

        If VcetneAutomatickychSluzeb Then
            If Ubytovani.IDkTypyUbytovani = TypyUbytovani.Rezervace Then
                sb.AppendLine("UPDATE Ubytovani SET IDkTypyUbytovani='U' WHERE ID=@ID")
                ' The reservation is switched to 'U' only inside this transaction, so its
                ' automatic services are inserted and priced as for a stay. ROLLBACK undoes both.
                sb.AppendLine(AutomatickeSluzbyVlozeniDotaz("GetDate()", "U.ID=@ID"))
            End If
        End If

        sb.AppendLine("DECLARE @Ret as Money")
        sb.AppendLine("SELECT @Ret=ISNULL(ROUND(dbo.VypoctiCenuUbytovani(ID, Zacatek, Konec)," & clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota & "),0) FROM Ubytovani WHERE ID=@ID")
        If VcetneAutomatickychSluzeb Then
            ' Cancelled services (Zruseno set) are not counted.
            sb.AppendLine("SELECT @Ret= @Ret + ISNULL(SUM(dbo.VypoctiCenuSluzby(ID, Zacatek, Konec)),0) FROM Sluzby WHERE Zruseno IS NULL AND IDUbytovani=@ID")
        End If
        sb.AppendLine("SELECT @Ret")
        sb.AppendLine("ROLLBACK TRAN")

        Return RemoteDB.SQL(sb.ToString)(0)(0)

    End Function

    ''' <summary>
    ''' Dotaz pro vypocet ceny ubytovani
    ''' </summary>
    ''' <remarks>
    ''' Vrati dla z procedury dbo.VypoctiCenuUbytovani, z tabulky Ubytovani
    ''' </remarks>
    Friend Shared Function DejCenuUbytovani(ByVal Ubytovani As clsUbytovani) As Decimal
        ' Unlike the simulated variants, there is no ISNULL here, so a NULL price is not turned
        ' into 0.
        Return mRemoteDB.SQL("SELECT ROUND(dbo.VypoctiCenuUbytovani(ID, Zacatek, Konec)," & clsSQLDatabase.NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & " ) FROM Ubytovani WHERE ID=" & clsSQLDatabase.NotNull(Ubytovani.ID))(0)(0)
    End Function

    Friend Shared Function DejCenuUbytovani(ByVal Ubytovani As clsUbytovani, ByVal Zacatek As Date, ByVal Konec As Date) As Decimal
        ' The dates given replace the stored ones, and the result is not rounded.
        Return mRemoteDB.SQL("SELECT dbo.VypoctiCenuUbytovani(ID, " & clsSQLDatabase.NotNull(Zacatek) & ", " & clsSQLDatabase.NotNull(Konec) & ") FROM Ubytovani WHERE ID=" & clsSQLDatabase.NotNull(Ubytovani.ID))(0)(0)
    End Function

    ''' <summary>
    ''' Hromadne zruseni ubytovanych
    ''' </summary>
    Friend Shared Sub ZrusUbytovaniHromadne(ByVal UbytovaniIDs As ObjectModel.ObservableCollection(Of Integer))
        Dim sb As New Text.StringBuilder()
        sb.AppendLine("UPDATE Ubytovani")
        sb.AppendLine("SET Zmeneno=GETDATE(), Zruseno=GETDATE(), IDUzivateleZrusil=" & clsSQLDatabase.NotNull(Logged) & ", Zmenil=" & clsSQLDatabase.NotNull(Logged))
        ' At least one ID is required. An empty collection yields "IN ()".
        sb.AppendLine("WHERE ID IN (" & String.Join(",", UbytovaniIDs) & ")")
        mRemoteDB.SQL(sb.ToString)
        ' The shared table is reloaded because the rows were changed directly in the database.
        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable()
    End Sub

    ''' <summary>
    ''' Hromadne zruseni Sluzeb
    ''' </summary>
    Friend Shared Sub ZrusSluzbyHromadne(ByVal Where As String)
        Dim sb As New Text.StringBuilder()
        sb.AppendLine("UPDATE SL")
        sb.AppendLine("SET Zmeneno=GETDATE(), Zruseno=GETDATE(), IDUzivateleZrusil=" & clsSQLDatabase.NotNull(Logged) & ", Zmenil=" & clsSQLDatabase.NotNull(Logged))
        sb.AppendLine("FROM Sluzby SL")
        ' Where is inserted as written and may use the alias SL. It must not be empty.
        sb.AppendLine("WHERE 1=1 AND " & Where)
        mRemoteDB.SQL(sb.ToString)
        TableBasedCollection(Of clsSluzba, Integer).UpdateSharedTable()
    End Sub

#End Region

    ''' <summary>
    ''' Vrací SQL dotaz pro pøepoèítání polí Volna a VolnaLuzka výskytù v tabulce Poradniky
    ''' </summary>
    ''' <param name="IDPokoje">ID pokoje, pro který se bude pøepoèítávat</param>
    ''' <returns>SQL dotaz pro pøepoèítání polí Volna a VolnaLuzka výskytù v tabulce Poradniky</returns>
    Friend Shared Function PrepocitejVolnaLuzkaPoradnikyNaPokoji(ByVal IDPokoje As Integer) As String

        Dim sb As New Text.StringBuilder
        sb.AppendLine("EXEC dbo.PrepocetPoradnikyVolnaLuzkaPokoj " & clsSQLDatabase.NotNull(IDPokoje) & "," & clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID)
        Return sb.ToString

    End Function

    Friend Shared Function OpravUbytovaniDotaz(ByVal Ubytovani As clsUbytovani) As String
        Dim sb As New Text.StringBuilder
        ' @ID must already be declared in the batch this text is added to.
        sb.AppendLine("EXEC dbo.UpravDataUbytovani @ID," & clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota & "," & clsSQLDatabase.NotNull(Logged))
        Return sb.ToString
    End Function

End Class
