' Splits a stay in two at a date, and keeps the unoccupied-bed rows of type 'L' in step with the
' real stays. Each method builds one T-SQL batch as text, with values written in through NotNull,
' runs it with RemoteDB.SQL, and then refreshes the shared TableBasedCollection caches from the
' result. Prices come from the database functions VypoctiCenuUbytovani and VypoctiCenuSluzby and
' are rounded to the configured number of decimal places. rozdelUbytovani also splices in the
' billing helper queries, giving each one a distinct variable prefix. ObsadNeobsazenaLuzka passes
' overlapping stays to a shared helper query, and ZrusNeobsazenaLuzka2 cancels the 'L' rows in a
' stay's room.
Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.common.clsSQLDatabase
Imports cz.solrovan.sys

Partial Public Class HotelDB
    Inherits cz.solrovan.sys.DBBase

#Region "Ubytovani"
    ''' <summary>
    ''' Returns the new second stay from the shared cache, or Nothing when the batch does not return
    ''' exactly one row carrying IDNovehoUbytovani. Every T-SQL variable name starts with
    ''' PredponaPromennych, and the nested helper calls get that prefix with a suffix added, so
    ''' their variables are named apart from these within the one batch.
    ''' </summary>
    Friend Shared Function rozdelUbytovani(ByVal Ubytovani As clsUbytovani, ByVal DatumRozdeleni As Date, ByVal Odbavit As Boolean, ByVal VyuctovatDruheUbytovani As Boolean, ByVal PredponaPromennych As String) As clsUbytovani
        Dim SQL As String
        Dim DbName As String
        ' Tables and functions are qualified with the RemoteDB initial catalog, so they resolve
        ' there even after the USE below switches the current database.
        DbName = "[" & RemoteDB.InitCatalog & "].dbo."
        ' A plain stay that is not being checked out turns its second part into type 'R'. Any
        ' other case keeps the same type, turning the enum's integer code into a one-character
        ' string with Char.ConvertFromUtf32. IIf evaluates both branches, so that conversion runs
        ' even when 'R' is chosen.
        Dim TypNovehoUbytovani As String = IIf(Ubytovani.IDkTypyUbytovani = TypyUbytovani.Ubytovani And Not Odbavit, "R", Char.ConvertFromUtf32(Ubytovani.IDkTypyUbytovani))

        ' Everything up to the closing commit runs in one transaction, which the negative-price
        ' check further down rolls back.
        SQL = "begin tran" & vbNewLine

        SQL &= "USE [" & clsPripojeni.ActualSystemCatalog & "]" & vbNewLine

        SQL &= "DECLARE @" & PredponaPromennych & "IDUbytovani int=" & NotNull(Ubytovani.ID) & vbNewLine
        SQL &= "DECLARE @" & PredponaPromennych & "Datum date=" & NotNull(DatumRozdeleni) & vbNewLine
        SQL &= "DECLARE @" & PredponaPromennych & "IDUzivatele smallint=" & NotNull(Jadro.PrihlasenyUzivatel.ID) & vbNewLine
        SQL &= "DECLARE @" & PredponaPromennych & "VyuctovatDruheUbytovani bit=" & NotNull(VyuctovatDruheUbytovani) & vbNewLine
        SQL &= "DECLARE @" & PredponaPromennych & "PocetDesetinnychMist smallint=" & NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & vbNewLine
        SQL &= vbNewLine
        SQL &= "DECLARE @" & PredponaPromennych & "VyuctovatDo date" & vbNewLine
        SQL &= "DECLARE @" & PredponaPromennych & "NoveUbytovani int" & vbNewLine
        SQL &= "DECLARE @" & PredponaPromennych & "TypNovehoUbytovani char(1) = " & NotNull(TypNovehoUbytovani) & vbNewLine
        SQL &= "DECLARE @" & PredponaPromennych & "KonecUbytovani date" & vbNewLine
        SQL &= "DECLARE @" & PredponaPromennych & "ZacatekUbytovani date" & vbNewLine
        SQL &= "DECLARE @" & PredponaPromennych & "Pokoj int" & vbNewLine
        SQL &= "DECLARE @" & PredponaPromennych & "PuvodniCenaUbytovani money" & vbNewLine
        SQL &= vbNewLine
        SQL &= "DECLARE @" & PredponaPromennych & "Error int=0" & vbNewLine
        SQL &= vbNewLine

        ' Captures the stay's original start, end, room and price before the UPDATE below moves
        ' its end. The inserted second stay takes its end from @KonecUbytovani because by then the
        ' row no longer holds it. VyuctovatDo starts as the start date but is overwritten below.
        SQL &= "SELECT @" & PredponaPromennych & "ZacatekUbytovani=U.Zacatek, @" & PredponaPromennych & "KonecUbytovani=U.Konec,@" & PredponaPromennych & "Pokoj=U.IDPokoje, @" & PredponaPromennych & "PuvodniCenaUbytovani=U.Cena, @" & PredponaPromennych & "VyuctovatDo=Zacatek " & vbNewLine
        SQL &= "FROM " & DbName & "Ubytovani U" & vbNewLine
        SQL &= "WHERE U.ID=@" & PredponaPromennych & "IDUbytovani" & vbNewLine
        SQL &= vbNewLine

        SQL &= "--zkrátím neobsazená lůžka, která mohou po orzdělení na pokoji zůstat" & vbNewLine
        SQL &= "UPDATE U" & vbNewLine
        SQL &= "SET U.Konec=@" & PredponaPromennych & "Datum, U.Zmeneno=GETDATE(), U.Zmenil=@" & PredponaPromennych & "IDUzivatele" & vbNewLine
        SQL &= "FROM " & DbName & "Ubytovani U" & vbNewLine
        SQL &= "WHERE U.Zruseno IS NULL AND U.IDkTypyUbytovani='L' AND U.Zacatek=@" & PredponaPromennych & "ZacatekUbytovani AND U.Konec=@" & PredponaPromennych & "KonecUbytovani" & vbNewLine
        SQL &= "   AND U.IDPokoje=@" & PredponaPromennych & "Pokoj" & vbNewLine
        SQL &= "   AND NOT EXISTS (    SELECT U2.ID" & vbNewLine
        SQL &= "                       FROM " & DbName & "Ubytovani U2" & vbNewLine
        ' A bed is cut back only when no live non-'L' stay with the same room and exact period
        ' exists apart from the one being split, so beds still shared with another guest keep
        ' their length.
        SQL &= "                       WHERE U2.ID<>@" & PredponaPromennych & "IDUbytovani AND U2.Zruseno IS NULL AND U2.IDPokoje=U.IDPokoje AND U2.Zacatek=U.Zacatek AND U2.Konec=U.Konec AND U2.IDkTypyUbytovani<>'L')" & vbNewLine
        SQL &= vbNewLine

        ' With no live billing rows, MAX yields NULL, so VyuctovatDo becomes NULL and both
        ' stay-rebilling blocks are skipped. Otherwise it holds the last billed-to date.
        SQL &= vbTab & "SELECT @" & PredponaPromennych & "VyuctovatDo=MAX(Konec)" & vbNewLine
        SQL &= vbTab & "FROM " & DbName & "VyuctovaniUbytovani VU" & vbNewLine
        SQL &= vbTab & "WHERE VU.IDUbytovani=@" & PredponaPromennych & "IDUbytovani AND VU.Zruseno IS NULL  " & vbNewLine
        SQL &= vbNewLine
        ' Ends the original stay on the split date and prices it from its start to that date.
        SQL &= vbTab & "UPDATE " & DbName & "Ubytovani" & vbNewLine
        SQL &= vbTab & "SET Cena=ROUND(" & DbName & "VypoctiCenuUbytovani(ID,Zacatek,@" & PredponaPromennych & "Datum),@" & PredponaPromennych & "PocetDesetinnychMist),Konec=@" & PredponaPromennych & "Datum,Zmenil=@" & PredponaPromennych & "IDUzivatele,Zmeneno=GETDATE()" & vbNewLine
        SQL &= vbTab & "WHERE ID=@" & PredponaPromennych & "IDUbytovani " & vbNewLine
        SQL &= vbNewLine
        ' Copies the original row as the second stay, running from the split date to the original
        ' end, with a placeholder price of 0 and the new type. SCOPE_IDENTITY then picks up its
        ' ID.
        SQL &= vbTab & "INSERT INTO " & DbName & "Ubytovani(IDSkupiny,IDKlienti,IDKlientiPlatce,IDTypyOsob," & vbNewLine
        SQL &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "  IDProvozyBlok,IDKapacity,PoradiPokojeSkupina,IDPokoje," & vbNewLine
        SQL &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "  Pristylka,Zacatek,Konec,Cena,CenaZaNocRucne,MesicniCeny," & vbNewLine
        SQL &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "  IDkTypyUbytovani,Poznamka,IDZadosti,IDUzivateleZadal," & vbNewLine
        SQL &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "  Zadano,Zmenil,Zmeneno)" & vbNewLine
        SQL &= vbTab & "SELECT U.IDSkupiny,U.IDKlienti,U.IDKlientiPlatce,U.IDTypyOsob," & vbNewLine
        SQL &= vbTab & vbTab & "   U.IDProvozyBlok,U.IDKapacity,U.PoradiPokojeSkupina,U.IDPokoje," & vbNewLine
        SQL &= vbTab & vbTab & "   U.Pristylka,@" & PredponaPromennych & "Datum,@" & PredponaPromennych & "KonecUbytovani,0,CenaZaNocRucne,MesicniCeny," & vbNewLine
        SQL &= vbTab & vbTab & "   @" & PredponaPromennych & "TypNovehoUbytovani,U.Poznamka,U.IDZadosti,@" & PredponaPromennych & "IDUzivatele," & vbNewLine
        SQL &= vbTab & vbTab & "   GETDATE(),@" & PredponaPromennych & "IDUzivatele,GETDATE()" & vbNewLine
        SQL &= vbTab & "FROM " & DbName & "Ubytovani U" & vbNewLine
        SQL &= vbTab & "WHERE U.ID=@" & PredponaPromennych & "IDUbytovani " & vbNewLine
        SQL &= vbTab & vbNewLine
        SQL &= vbTab & "SET @" & PredponaPromennych & "NoveUbytovani=SCOPE_IDENTITY()" & vbNewLine
        SQL &= vbNewLine
        SQL &= "   -- opravím cenu ubytování, odhlasím a zkrátím" & vbNewLine
        SQL &= vbTab & "UPDATE " & DbName & "Ubytovani" & vbNewLine
        SQL &= vbTab & "SET Cena=ROUND(" & DbName & "VypoctiCenuUbytovani(ID,Zacatek,Konec),@" & PredponaPromennych & "PocetDesetinnychMist),Zmeneno=GETDATE(),Zmenil=@" & PredponaPromennych & "IDUzivatele " & vbNewLine
        SQL &= vbTab & "WHERE ID=@" & PredponaPromennych & "IDUbytovani " & vbNewLine
        SQL &= vbNewLine
        ' The second stay gets the remainder of the original price, not its own calculation,
        ' so the two parts always add up to the original price. For example, 3000 before the
        ' split minus 1800 for the first part leaves 1200. A negative remainder raises an
        ' error with severity 11 and rolls the transaction back.
        SQL &= vbTab & "DECLARE @" & PredponaPromennych & "CenaNovehoUbytovani money=@" & PredponaPromennych & "PuvodniCenaUbytovani-(SELECT Cena FROM " & DbName & "Ubytovani WHERE ID=@" & PredponaPromennych & "IDUbytovani)" & vbNewLine
        SQL &= vbTab & "IF @" & PredponaPromennych & "CenaNovehoUbytovani <0" & vbNewLine
        SQL &= vbTab & "BEGIN" & vbNewLine
        SQL &= vbTab & vbTab & "RAISERROR('Původní cena byla nejspíše špatná',11,2)" & vbNewLine
        SQL &= vbTab & vbTab & "ROLLBACK TRAN" & vbNewLine
        SQL &= vbTab & vbTab & "RETURN" & vbNewLine
        SQL &= vbTab & "END" & vbNewLine
        SQL &= vbNewLine
        SQL &= vbTab & "-- nastavím cenu nového ubytování" & vbNewLine
        SQL &= vbTab & "UPDATE " & DbName & "Ubytovani" & vbNewLine
        SQL &= vbTab & "SET Cena=@" & PredponaPromennych & "CenaNovehoUbytovani " & vbNewLine
        SQL &= vbTab & "WHERE ID=@" & PredponaPromennych & "NoveUbytovani " & vbNewLine
        SQL &= vbTab & vbNewLine
        SQL &= vbTab & "-- zruším vyúčtování ubytování, které jsou přes a za zlom" & vbNewLine
        SQL &= ZrusVyuctovaniUbytovaniDotaz("VU.IDUbytovani=@" & PredponaPromennych & "IDUbytovani AND VU.Konec>@" & PredponaPromennych & "Datum AND VU.Zruseno IS NULL", "") & vbNewLine
        SQL &= vbTab & "-- Vyúčtuju ubytování po zlom" & vbNewLine
        SQL &= vbTab & "IF @" & PredponaPromennych & "VyuctovatDo IS NOT NULL" & vbNewLine
        SQL &= "   BEGIN" & vbNewLine
        ' Rebills the original stay up to the previously billed date with default
        ' ParametryVyuctovani. The 'puvodni' suffix keeps the helper's variables apart from those
        ' of the second-stay call below.
        SQL &= VyuctujUbytovaniDotaz("U.ID=@" & PredponaPromennych & "IDUbytovani", "@" & PredponaPromennych & "VyuctovatDo", New ParametryVyuctovani, PredponaPromennych & "puvodni") & vbNewLine
        SQL &= "   END" & vbNewLine
        SQL &= vbTab & vbNewLine
        If Odbavit Then
            'Pokud i odbavuji vyúčtuju ubytování v druhém ubytování
            SQL &= vbTab & "-- Pokud i odbavuji vyúčtuju ubytování v druhém ubytování" & vbNewLine
            ' Runs only when the caller asked for it and billing had already reached past the
            ' split date. A NULL VyuctovatDo makes the test unknown, so nothing is billed.
            ' Example: billed to day 20 and split on day 15, the new stay is billed from day 15 to
            ' day 20.
            SQL &= vbTab & "IF @" & PredponaPromennych & "VyuctovatDruheUbytovani=1 AND @" & PredponaPromennych & "VyuctovatDo>@" & PredponaPromennych & "Datum " & vbNewLine
            SQL &= vbTab & "BEGIN" & vbNewLine
            SQL &= VyuctujUbytovaniDotaz("U.ID=@" & PredponaPromennych & "NoveUbytovani", "@" & PredponaPromennych & "VyuctovatDo", New ParametryVyuctovani, PredponaPromennych & "nove") & vbNewLine

            SQL &= vbTab & "END" & vbNewLine
            SQL &= vbNewLine
        End If

        '----------Služby po zlom----------
        SQL &= ZrusVyuctovaniSluzebDotaz("SL.IDUbytovani=@" & PredponaPromennych & "IDUbytovani AND VS.Konec>@" & PredponaPromennych & "Datum AND S.Zruseno IS NULL AND VS.Zruseno IS NULL") & vbNewLine

        ' SELECT TOP 0 INTO creates an empty #Sluzby with the column types of Sluzby, in this
        ' column order. The later SELECT * relies on that order to line up with the INSERT column
        ' list.
        SQL &= "SELECT TOP 0 IDUbytovani, IDTypyUbytovacichSluzeb, Zacatek, Konec, Sleva, Skryt, IDProvozy, CenaRucne, IDUzivateleZadal, Zadano, Zmenil, Zmeneno, Cena" & vbNewLine
        SQL &= "INTO #Sluzby" & vbNewLine
        SQL &= "FROM " & DbName & "Sluzby" & vbNewLine

        ' Services that straddle the split date are cut to end on it and repriced. For each one,
        ' OUTPUT records a new row from the split date to the old end, priced at the old price
        ' minus the new one. Example: a service priced 1000 that now costs 400 up to the split
        ' leaves 600 for the new row.
        SQL &= "UPDATE S " & vbNewLine
        SQL &= "SET Konec=@" & PredponaPromennych & "Datum, Zmeneno=GetDate(), Cena=ROUND(" & DbName & "VypoctiCenuSluzby(S.ID,S.Zacatek,@" & PredponaPromennych & "Datum),@" & PredponaPromennych & "PocetDesetinnychMist),Zmenil=@" & PredponaPromennych & "IDUzivatele" & vbNewLine
        SQL &= "OUTPUT inserted.IDUbytovani, inserted.IDTypyUbytovacichSluzeb, inserted.Konec, deleted.Konec, inserted.Sleva, inserted.Skryt, inserted.IDProvozy, inserted.CenaRucne, @" & PredponaPromennych & "IDUzivatele, GetDate(), @" & PredponaPromennych & "IDUzivatele, GetDate(), deleted.Cena-inserted.Cena " & vbNewLine
        SQL &= "   INTO #Sluzby (IDUbytovani, IDTypyUbytovacichSluzeb, Zacatek, Konec, Sleva, Skryt, IDProvozy, CenaRucne, IDUzivateleZadal, Zadano, Zmenil, Zmeneno, Cena)" & vbNewLine
        SQL &= "FROM " & DbName & "Sluzby S" & vbNewLine
        SQL &= "WHERE S.IDUbytovani=@" & PredponaPromennych & "IDUbytovani AND Zacatek<@" & PredponaPromennych & "Datum AND Konec>@" & PredponaPromennych & "Datum AND S.Zruseno IS NULL" & vbNewLine
        ' The new rows still point to the original stay, but they start exactly on the split date,
        ' so the move below carries them to the second stay. That is why this insert must come
        ' first.
        SQL &= "INSERT INTO " & DbName & "Sluzby (IDUbytovani, IDTypyUbytovacichSluzeb, Zacatek, Konec, Sleva, Skryt, IDProvozy, CenaRucne, IDUzivateleZadal, Zadano, Zmenil, Zmeneno, Cena)" & vbNewLine
        SQL &= "SELECT * FROM #Sluzby" & vbNewLine


        SQL &= vbTab & "-- přesunu služby do 2. ubytování" & vbNewLine
        ' Every live service starting on or after the split date moves to the second stay, both
        ' the pieces cut off above and any service that began later.
        SQL &= vbTab & "UPDATE " & DbName & "Sluzby " & vbNewLine
        SQL &= vbTab & "SET IDUbytovani=@" & PredponaPromennych & "NoveUbytovani, Zmeneno=GetDate(), Zmenil= @" & PredponaPromennych & "IDUzivatele" & vbNewLine
        SQL &= vbTab & "WHERE IDUbytovani=@" & PredponaPromennych & "IDUbytovani AND Zacatek>=@" & PredponaPromennych & "Datum AND Zruseno IS NULL" & vbNewLine

        ' Bills the services left on the original stay up to VyuctovatDo, under its own prefix
        ' suffix.
        SQL &= VyuctujSluzbyDotaz("U.ID=@" & PredponaPromennych & "IDUbytovani", "@" & PredponaPromennych & "VyuctovatDo", New ParametryVyuctovani, PredponaPromennych & "puvodniSL") & vbNewLine

        If Odbavit Then
            SQL &= vbTab & "IF @" & PredponaPromennych & "VyuctovatDruheUbytovani=1 AND @" & PredponaPromennych & "VyuctovatDo>@" & PredponaPromennych & "Datum " & vbNewLine
            SQL &= vbTab & "BEGIN" & vbNewLine
            SQL &= VyuctujSluzbyDotaz("U.ID=@" & PredponaPromennych & "NoveUbytovani", "@" & PredponaPromennych & "VyuctovatDo", New ParametryVyuctovani, PredponaPromennych & "noveSL") & vbNewLine

            SQL &= vbTab & "END" & vbNewLine
        End If

        SQL &= vbNewLine
        ' This one-row result carrying the new ID is what the VB side checks to decide success.
        SQL &= "   SELECT @" & PredponaPromennych & "NoveUbytovani as [IDNovehoUbytovani]" & vbNewLine
        SQL &= "commit tran" & vbNewLine


        Dim Data As DataTable = RemoteDB.SQL(SQL)
        ' On success, the cached services, billings, client debts and stays are reloaded because
        ' the batch changed all of them. Only then is the new stay looked up in the refreshed
        ' cache.
        If Not Data Is Nothing AndAlso Data.Columns.Contains("IDNovehoUbytovani") AndAlso Data.Rows.Count = 1 Then
            TableBasedCollection(Of clsSluzba, Integer).UpdateSharedTable()
            TableBasedCollection(Of clsVyuctovaniUbytovani, Integer).UpdateSharedTable()
            TableBasedCollection(Of clsVyuctovaniSluzby, Integer).UpdateSharedTable()
            TableBasedCollection(Of clsCelkovyDluhKlienta, Integer).UpdateSharedTable()
            TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable()

            Return TableBasedCollection(Of clsUbytovani, Integer).GetItem(CInt(Data.Rows(0)("IDNovehoUbytovani")))
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Gathers the stays that overlap the given stay, either in the same room or in the same group
    ''' at the same room order, and hands them to the text from DotazProDoplneniNeobLuzek. The stays
    ''' whose IDs end up in #Ubyt are then reloaded and merged into the shared cache.
    ''' Ubytovani.Pokoj must be set, since its ID and bed count are read.
    ''' </summary>
    Friend Shared Sub ObsadNeobsazenaLuzka(ByVal Ubytovani As clsUbytovani)
        Dim SQL As New StringBuilder

        SQL.AppendLine("DECLARE @IDUbytovani AS INT =" & NotNull(Ubytovani.ID))
        SQL.AppendLine("DECLARE @IDSkupiny AS INT")
        SQL.AppendLine("DECLARE @IDProvozyBlok as SMALLINT")
        SQL.AppendLine("DECLARE @IDKapacity AS INT")
        SQL.AppendLine("DECLARE @PoradiPokoje as SMALLINT")
        SQL.AppendLine("DECLARE @Logged as SMALLINT=" & clsSQLDatabase.NotNull(Logged))

        SQL.AppendLine("SELECT @IDSkupiny=IDSkupiny,@IDProvozyBlok=IDProvozyBlok, @IDKapacity=IDKapacity, @PoradiPokoje=PoradiPokojeSkupina FROM Ubytovani WHERE ID=@IDUbytovani")

        SQL.AppendLine("DECLARE @IDPokoje AS INT =" & NotNull(Ubytovani.Pokoj.ID))
        SQL.AppendLine("DECLARE @PocetLuzek AS INT =" & NotNull(Ubytovani.Pokoj.PocetLuzek))

        ' Each overlapping stay's period is clipped to the given stay. For example, with the stay
        ' on days 1 to 5, another stay running from 3 to 10 is recorded as 3 to 5.
        SQL.AppendLine("SELECT U2.ID, CASE WHEN U2.Zacatek<U.Zacatek THEN U.Zacatek ELSE U2.Zacatek END as Zacatek,  " &
                       "CASE WHEN U2.Konec>U.Konec THEN U.Konec ELSE U2.Konec END as Konec, U2.IDkTypyUbytovani")
        SQL.AppendLine("INTO #U")
        SQL.AppendLine("FROM Ubytovani U")
        ' The overlap test is strict, so a stay ending on the day this one starts is left out.
        ' Extra beds (Pristylka) and cancelled rows are excluded. The given stay matches itself
        ' and lands in #U too, unless it is cancelled or an extra bed.
        SQL.AppendLine("INNER JOIN Ubytovani U2 ON ((U2.IDPokoje=U.IDPokoje) OR (U2.IDSkupiny=U.IDSkupiny AND U2.PoradiPokojeSkupina=U.PoradiPokojeSkupina)) AND U2.Zacatek<U.Konec AND U2.Konec>U.Zacatek AND U2.Zruseno IS NULL AND U2.Pristylka=0")
        SQL.AppendLine("WHERE U.ID=@IDUbytovani")
        SQL.AppendLine(DotazProDoplneniNeobLuzek())
        ' Reloads only the stays listed in #Ubyt, which must exist when this line runs; nothing
        ' earlier in this batch creates it apart from the appended helper text.
        SQL.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM #Ubyt)")
        Dim Data As DataTable = RemoteDB.SQL(SQL.ToString)
        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(Data)
    End Sub

    ''' <summary>
    ''' Zruší neobsazená lůžka na pokoji ubytování v jeho době a opraví cenu souběžných ubytování
    ''' </summary>
    ''' <param name="Ubytovani">Ubytování, podle jehož pokoje a doby se neobsazená lůžka ruší</param>
    Friend Shared Sub ZrusNeobsazenaLuzka2(ByVal Ubytovani As clsUbytovani)

        Dim SQL As New StringBuilder

        SQL.AppendLine("DECLARE @NeobsazenaLuzka TABLE (ID INT) ")
        SQL.AppendLine("DECLARE @Ubytovani AS TABLE (ID INT, Zacatek DATE, Konec DATE) ")
        SQL.AppendLine("DECLARE @IDPokoje AS INT =" & NotNull(Ubytovani.Pokoj.ID))
        'Délka ubytování
        SQL.AppendLine("DECLARE @Zacatek AS DATE =" & NotNull(Ubytovani.Zacatek.Value.AddDays(1)))
        SQL.AppendLine("DECLARE @Konec AS DATE =" & NotNull(Ubytovani.Konec.Value.AddDays(-1)))
        SQL.AppendLine("DECLARE @ZacatekU AS DATE =" & NotNull(Ubytovani.Zacatek))
        SQL.AppendLine("DECLARE @KonecU AS DATE =" & NotNull(Ubytovani.Konec))

        SQL.AppendLine("DECLARE @IDDalsihoUbytovani AS INT ")
        SQL.AppendLine("DECLARE @ZacatekDalsihoUbyt AS DATE ")
        SQL.AppendLine("DECLARE @KonecDalsihoUbyt AS DATE ")
        SQL.AppendLine("DECLARE @PocetUbyt AS INT ")
        SQL.AppendLine("DECLARE @Count AS INT = 0 ")

        ' Kurzor
        SQL.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Ubytovani ")

        'Update, smaž neobsazená lůžka
        SQL.AppendLine("UPDATE Ubytovani SET IDUzivateleZrusil=" & NotNull(Logged) & ", Zruseno=GETDATE(), Zmenil=" & NotNull(Logged) & ", Zmeneno=GETDATE() ")
        ' The IDs of the cancelled beds are collected for the repricing and for the final reload.
        SQL.AppendLine("OUTPUT inserted.ID INTO @NeobsazenaLuzka ")
        ' BETWEEN is inclusive, hence the shifted bounds. Example with the stay on days 10 to 15:
        ' a bed starting on day 15 or ending on day 10 is kept, while a bed from 12 to 18 or from
        ' 8 to 20 is cancelled.
        SQL.AppendLine("WHERE IDPokoje=@IDPokoje AND IDkTypyUbytovani='L' AND (Zacatek BETWEEN @ZacatekU AND @Konec OR Konec BETWEEN @Zacatek AND @KonecU OR (Zacatek <= @ZacatekU AND Konec >= @KonecU)) ")
        SQL.AppendLine("AND Zruseno IS NULL")

        ' najde soubežná ubytování a opraví jim cenu
        SQL.AppendLine("SELECT U2.ID, ROUND(dbo.VypoctiCenuUbytovani(U2.ID, U2.Zacatek, U2.Konec)," & NotNull(clsParametr.Jadro.PocetMistZaokrouhleni.Hodnota) & ") as SpravnaCena")
        SQL.AppendLine("INTO #SoubeznaUbytovani")
        SQL.AppendLine("FROM Ubytovani U1 ")
        SQL.AppendLine("INNER JOIN Ubytovani U2 ON U2.IDPokoje=U1.IDPokoje AND U2.Zacatek<U1.Konec AND U2.Konec>U1.Zacatek  AND U2.Zruseno IS NULL")
        SQL.AppendLine("WHERE U1.ID IN (SELECT ID FROM @NeobsazenaLuzka)")
        SQL.AppendLine("")
        SQL.AppendLine("UPDATE U")
        SQL.AppendLine("SET Cena = SU.SpravnaCena,  ")
        SQL.AppendLine("       Zmenil = " & NotNull(Logged) & ", Zmeneno = GETDATE()")
        SQL.AppendLine("OUTPUT inserted.ID, inserted.Zacatek, inserted.Konec INTO @Ubytovani")
        SQL.AppendLine("FROM #SoubeznaUbytovani SU")
        SQL.AppendLine("INNER JOIN Ubytovani U ON U.ID=SU.ID")
        ' Only stays whose stored price differs are updated, and only those are recorded in
        ' @Ubytovani for reloading.
        SQL.AppendLine("WHERE  U.Cena <> SU.SpravnaCena")

        ' Reloads the cancelled beds and the repriced stays into the shared cache; UNION removes
        ' any ID listed twice.
        SQL.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM @NeobsazenaLuzka UNION SELECT ID FROM @Ubytovani)")
        Dim Data As DataTable = RemoteDB.SQL(SQL.ToString)
        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(Data)
    End Sub


#End Region

End Class
