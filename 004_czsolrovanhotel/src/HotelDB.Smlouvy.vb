' Builds and runs SQL for a hotel module's data: recalculating request points, reading and
' creating accommodation contracts and their addenda, recording signatures, restoring cancelled
' lookup rows and moving reservation deposits between client accounts. Each method assembles a
' batch in a StringBuilder and sends it as one call through RemoteDB or SystemDB, so all
' statements of a batch share its temporary tables and variables. Methods that change rows then
' refresh the matching TableBasedCollection shared table, either with the rows the batch returned
' or by a full reload, so cached objects reflect the database. Several queries reach the system
' catalog by three-part names built from clsPripojeni.ActualSystemCatalog or RemoteDB.InitCatalog.
Option Strict On
Option Explicit On

Imports cz.solrovan.sys
Imports cz.solrovan.common

Partial Public Class HotelDB
    Inherits cz.solrovan.sys.DBBase

#Region "kompletace formuláøù"
    ''' <summary>
    ''' Připrav SQL pøíkaz pro pøepoèítání bodù v rámci zadaného filtru.
    ''' </summary>
    Friend Shared Function PrepocitejBodyZadosti(ByVal Where As String) As DataTable
        ' Despite its summary, this runs the batch and returns the Zadosti rows whose points
        ' changed. It works on state 'N' requests narrowed by the caller's Where. Each starts with
        ' its travel points (0 when no match), is multiplied by the product of its bonus
        ' percentages and then has fixed bonus points added. Example: base 15 with bonuses of 50%
        ' and 80% gives EXP(LOG(0.5)+LOG(0.8)) = 0.4, 15*0.4 = 6; a +3 bonus then gives 9. Where
        ' is inserted raw and may use aliases Z, P, K, A, CO and D.
        Dim sb As New Text.StringBuilder

        sb.AppendLine("CREATE TABLE #Zadosti (ID INT, Body INT)")
        sb.AppendLine("")
        sb.AppendLine("INSERT INTO #Zadosti (ID, Body)")
        sb.AppendLine("SELECT Z.ID, ISNULL(D.Body,0)")
        sb.AppendLine("FROM Zadosti Z")
        sb.AppendLine("INNER JOIN Poradniky P ON P.ID=Z.IDPoradniky")
        sb.AppendLine("LEFT JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Klienti K ON K.ID=Z.IDKlienti")
        sb.AppendLine("LEFT JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Adresy A ON A.ID=K.IDAdresy")
        sb.AppendLine("LEFT JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.CastiObce CO ON CO.ID=A.IDCastiObce")
        sb.AppendLine("LEFT JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Dojezdnosti D ON D.IDCastiObce = CO.ID AND D.IDDojezdnostiMista=P.IDDojezdnostiMista")
        sb.AppendLine("WHERE Z.IDkStavyZadosti='N' AND " & Where)
        sb.AppendLine("UPDATE Z ")
        sb.AppendLine("SET Body=T.Body")
        sb.AppendLine("FROM #Zadosti Z")
        sb.AppendLine("INNER JOIN (")
        ' LOG of zero is undefined, so NULLIF turns a 0% factor into NULL and the CASE on MIN
        ' forces the whole product to 0 instead. Rows at 100% are filtered out because they would
        ' multiply by 1, and negative percentages are ignored. Storing the float result in the INT
        ' column drops the fractional part, so 15*0.5 = 7.5 becomes 7.
        sb.AppendLine("SELECT ZV.ID, ZV.Body * (CASE WHEN MIN(TB.ProcentaDojezdnosti)=0 THEN 0 ELSE EXP( SUM(LOG(NULLIF(cast(TB.ProcentaDojezdnosti as Float)/100.0,0)))) END) as Body")
        sb.AppendLine("FROM #Zadosti ZV")
        sb.AppendLine("INNER JOIN Zadosti Z ON Z.ID=ZV.ID")
        sb.AppendLine("INNER JOIN Bonusy B ON B.IDKlienti=Z.IDKlienti AND B.IDPoradniky=Z.IDPoradniky")
        sb.AppendLine("INNER JOIN TypyBonusu TB ON TB.ID=B.IDTypyBonusu")
        sb.AppendLine("WHERE TB.ProcentaDojezdnosti <>100 AND TB.ProcentaDojezdnosti>=0 AND B.Hodnota IS NOT NULL")
        sb.AppendLine("GROUP BY ZV.ID, ZV.Body) T ON T.ID=Z.ID")
        ' Runs after the percentage step, so fixed bonus points are added to the already scaled
        ' value, not scaled themselves. Requests with no matching bonus keep their value because
        ' of the INNER JOIN.
        sb.AppendLine("UPDATE Z ")
        sb.AppendLine("SET Body=T.Body")
        sb.AppendLine("FROM #Zadosti Z")
        sb.AppendLine("INNER JOIN (")
        sb.AppendLine("SELECT ZV.ID, ZV.Body + SUM(TB.Body) as Body")
        sb.AppendLine("FROM #Zadosti ZV")
        sb.AppendLine("INNER JOIN Zadosti Z ON Z.ID=ZV.ID")
        sb.AppendLine("INNER JOIN Bonusy B ON B.IDKlienti=Z.IDKlienti AND B.IDPoradniky=Z.IDPoradniky")
        sb.AppendLine("INNER JOIN TypyBonusu TB ON TB.ID=B.IDTypyBonusu")
        sb.AppendLine("WHERE TB.Body<>0 AND  B.Hodnota IS NOT NULL")
        sb.AppendLine("GROUP BY ZV.ID, ZV.Body) T ON T.ID=Z.ID")
        ' OUTPUT inserted.* returns only rows that actually changed: those with no points yet or a
        ' different value. Requests whose points are already correct are not updated and not
        ' returned.
        sb.AppendLine("UPDATE Zadosti")
        sb.AppendLine("SET Body=ZV.Body, Zmeneno=GetDate()")
        sb.AppendLine("OUTPUT inserted.*")
        sb.AppendLine("FROM Zadosti Z")
        sb.AppendLine("INNER JOIN #Zadosti ZV ON ZV.ID=Z.ID")
        sb.AppendLine("WHERE Z.Body IS NULL OR (ZV.Body<>Z.Body)")

        Return RemoteDB.SQL(sb.ToString)
    End Function
    ''' <summary>
    ''' Vrátí všechny smlouvy daného klienta. Positivní i negativní ubytování (ubytovací smlouvy, dohody...)
    ''' </summary>
    Friend Shared Function Smlouvy(ByVal Klient As clsKlient) As DataTable
        ' Both the contract and its accommodation must be uncancelled; a cancelled accommodation
        ' hides all of its contracts.
        Dim sb As New Text.StringBuilder
        sb.AppendLine("SELECT US.*")
        sb.AppendLine("FROM UbytovaniSmlouvy US")
        sb.AppendLine("INNER JOIN Ubytovani U ON U.ID=US.IDUbytovani AND U.Zruseno IS NULL")
        sb.AppendLine("WHERE US.Zruseno IS NULL AND U.IDKlienti=" & clsSQLDatabase.NotNull(Klient.ID))
        Return RemoteDB.SQL(sb.ToString)
    End Function
    ''' <summary>
    ''' Vrátí všechny smlouvy daného ubytování.
    ''' </summary>
    Friend Shared Function Smlouvy(ByVal Ubytovani As clsUbytovani) As DataTable
        ' Unlike the client overload, this does not check whether the accommodation itself is
        ' cancelled.
        Dim sb As New Text.StringBuilder
        sb.AppendLine("SELECT US.*")
        sb.AppendLine("FROM UbytovaniSmlouvy US")
        sb.AppendLine("WHERE US.Zruseno IS NULL AND US.IDUbytovani=" & clsSQLDatabase.NotNull(Ubytovani.ID))
        Return RemoteDB.SQL(sb.ToString)
    End Function
    ''' <summary>
    ''' Vrátí všechny dodatky ubytovací smlouvy.
    ''' </summary>
    Friend Shared Function SmlouvyDodatky(ByVal Smlouva As clsUbytovaniSmlouva) As DataTable
        Dim sb As New Text.StringBuilder
        sb.AppendLine("SELECT USD.*")
        sb.AppendLine("FROM UbytovaniSmlouvyDodatky USD")
        sb.AppendLine("WHERE USD.Zruseno IS NULL AND USD.IDUbytovaniSmlouvy=" & clsSQLDatabase.NotNull(Smlouva.ID))
        Return RemoteDB.SQL(sb.ToString)
    End Function

    ''' <summary>
    ''' Vrátí všechny dodatky daného ubytování.
    ''' </summary>
    Friend Shared Function SmlouvyDodatky(ByVal Ubytovani As clsUbytovani) As DataTable
        ' Returns addenda tied to the accommodation directly or through one of its uncancelled
        ' contracts. The LEFT JOIN keeps addenda that have no contract, so they still match on
        ' USD.IDUbytovani.
        Dim sb As New Text.StringBuilder
        sb.AppendLine("SELECT DISTINCT USD.*")
        sb.AppendLine("FROM UbytovaniSmlouvyDodatky USD")
        sb.AppendLine("LEFT JOIN UbytovaniSmlouvy US ON US.ID=USD.IDUbytovaniSmlouvy AND US.Zruseno IS NULL")
        sb.AppendLine("WHERE USD.Zruseno IS NULL AND (USD.IDUbytovani=" & clsSQLDatabase.NotNull(Ubytovani.ID) & " OR US.IDUbytovani=" & clsSQLDatabase.NotNull(Ubytovani.ID) & ")")
        Return RemoteDB.SQL(sb.ToString)
    End Function

    ''' <summary>
    ''' Vrací tabulku s požadavky na tisk smluv z webové aplikace. Zpracovává pouze ty,
    ''' které jsou vytvoøené tìsnì pøed aktuálním èasem.
    ''' </summary>
    Friend Shared Function NovePozadavkyNaSmlouvyWeb() As DataTable
        ' BETWEEN includes both ends, so only unprocessed requests changed in the last two minutes
        ' are returned; older unprocessed rows are not picked up by this query.
        Dim sb As New Text.StringBuilder
        sb.AppendLine("SELECT *")
        sb.AppendLine("FROM SmlouvyUbytovaniWeb")
        sb.AppendLine("WHERE Zpracovano=0 AND Zmeneno BETWEEN DATEADD(mi,-2,GETDATE()) AND GETDATE()")
        NovePozadavkyNaSmlouvyWeb = RemoteDB.SQL(sb.ToString)
    End Function

    ''' <summary>
    ''' Poznaèí smlouvu na webu jako zpracovanou. Uloží také data dokladu.
    ''' </summary>
    ''' <param name="lData">ID na webu a data dokladu</param>
    Friend Shared Sub ZpracujSmlouvyNaWeb(ByVal lData As Dictionary(Of Integer, DopisSDaty))
        ' Everything goes to the server as one batch. Each dictionary key is a web request ID and
        ' yields a parameter Data<key>, which is unique because keys are unique. With an empty
        ' dictionary only the DECLARE is sent.
        Dim sb As New Text.StringBuilder
        Dim Parametry As New clsSQLDatabase.QueryParams

        sb.AppendLine("DECLARE @Logged AS SMALLINT=" & clsSQLDatabase.NotNull(Jadro.PrihlasenyUzivatel.ID))
        sb.AppendLine("")

        For Each KVP As KeyValuePair(Of Integer, DopisSDaty) In lData
            Dim DataParameterName As String = "Data" & KVP.Key
            Parametry.Parametry.Add(New clsSQLDatabase.DbTableType(DataParameterName, "Image", KVP.Value.Data))
            sb.AppendLine("")
            sb.AppendLine("UPDATE SmlouvyUbytovaniWeb")
            sb.AppendLine("SET Zpracovano=1, Zmenil=@Logged, Zmeneno=GETDATE(), Data=@" & DataParameterName)
            sb.AppendLine("WHERE ID=" & KVP.Key)
            sb.AppendLine("")
            ' Links the letter to every uncancelled contract of the accommodation named by the web
            ' request, not to one chosen contract.
            sb.AppendLine("UPDATE US")
            sb.AppendLine("SET Zmenil=@Logged, Zmeneno=GETDATE(), IDDopisy=" & KVP.Value.Dopis.ID)
            sb.AppendLine("FROM UbytovaniSmlouvy US")
            sb.AppendLine("INNER JOIN Ubytovani U ON U.ID=US.IDUbytovani")
            sb.AppendLine("INNER JOIN SmlouvyUbytovaniWeb SUW ON SUW.IDUbytovani=U.ID")
            sb.AppendLine("WHERE US.Zruseno IS NULL AND U.Zruseno IS NULL AND SUW.ID=" & KVP.Key)
            sb.AppendLine("")
        Next

        RemoteDB.SQL(sb.ToString, Parametry)
    End Sub

    ''' <summary>
    ''' Metoda vytvoøí k dopisu odpovídající datovou položku s ubytovací smlouvou.
    ''' </summary>
    Friend Shared Function VytvorUbytovaciSmlouvu(Dopis As clsDopis, Ubytovani As clsUbytovani) As clsUbytovaniSmlouva
        ' The letter must already be saved, because its ID goes into the insert.
        If Dopis Is Nothing OrElse Dopis.IsNew OrElse Ubytovani Is Nothing Then Throw New Exception("Dopis i ubytování nesmí být nothing.")
        Dim sb As New Text.StringBuilder

        ' New contracts start with signature code 'N'. PodepsatSmlouvu treats that code as
        ' unsigned and keeps Podepsano NULL.
        sb.AppendLine("INSERT INTO UbytovaniSmlouvy (IDDopisy,IDUbytovani,IDkZpusobyPodpisu,Zmenil,Zmeneno)")
        sb.AppendLine("VALUES(" & String.Join(",", clsSQLDatabase.NotNull(Dopis.ID), clsSQLDatabase.NotNull(Ubytovani.ID), clsSQLDatabase.NotNull("N"), clsSQLDatabase.NotNull(Jadro.PrihlasenyUzivatel.ID), "GetDate()") & ")")
        ' scope_identity() in the same batch reads the row just inserted, so the insert and its
        ' read-back happen in one round trip.
        sb.AppendLine("SELECT * FROM UbytovaniSmlouvy WHERE ID=scope_identity()")
        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        ' The returned row is merged into the shared table first, so GetItem can find the new
        ' contract by ID. If anything other than exactly one row comes back, Nothing is returned.
        If dt IsNot Nothing AndAlso dt.Rows.Count = 1 Then
            TableBasedCollection(Of clsUbytovaniSmlouva, Integer).UpdateSharedTable(dt)
            VytvorUbytovaciSmlouvu = TableBasedCollection(Of clsUbytovaniSmlouva, Integer).GetItem(CInt(dt.Rows(0)("ID")))
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Vytvoøí pro zadanou ubytovací smlouvu dodatek.
    ''' </summary>
    Friend Shared Function VytvorDodatekUbytovaciSmlouvy(ByVal Dopis As clsDopis, ByVal UbytovaciSmlouva As clsUbytovaniSmlouva) As Object
        ' Only null checks are made here; unlike VytvorUbytovaciSmlouvu, an unsaved letter is not
        ' rejected.
        If Dopis Is Nothing OrElse UbytovaciSmlouva Is Nothing Then Throw New Exception("Dopis ani ubytovací smlouva nesmí být nothing")
        Dim sb As New Text.StringBuilder

        sb.AppendLine("INSERT INTO UbytovaniSmlouvyDodatky (IDDopisy,IDUbytovaniSmlouvy,IDUbytovani,IDkZpusobyPodpisu,Zmenil,Zmeneno)")
        ' The addendum gets the contract's accommodation ID, or a NULL value through AllowNull
        ' when the contract has no accommodation.
        sb.AppendLine("VALUES(" & String.Join(",", _
                                              clsSQLDatabase.NotNull(Dopis.ID), _
                                              clsSQLDatabase.NotNull(UbytovaciSmlouva.ID), _
                                              clsSQLDatabase.AllowNull(If(UbytovaciSmlouva.Ubytovani Is Nothing, Nothing, CObj(UbytovaciSmlouva.Ubytovani.ID))), _
                                              clsSQLDatabase.NotNull("N"), _
                                              clsSQLDatabase.NotNull(Jadro.PrihlasenyUzivatel.ID), _
                                              "GetDate()") & ")")
        sb.AppendLine("SELECT * FROM UbytovaniSmlouvyDodatky WHERE ID=scope_identity()")
        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        If dt IsNot Nothing AndAlso dt.Rows.Count = 1 Then
            TableBasedCollection(Of clsUbytovaniSmlouvaDodatek, Integer).UpdateSharedTable(dt)
            Return TableBasedCollection(Of clsUbytovaniSmlouvaDodatek, Integer).GetItem(CInt(dt.Rows(0)("ID")))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Vytvoøí pro zadané ubytování dodatek.
    ''' </summary>
    Friend Shared Function VytvorDodatekKUbytovani(ByVal Dopis As clsDopis, ByVal Ubytovani As clsUbytovani) As Object
        If Dopis Is Nothing OrElse Ubytovani Is Nothing Then Throw New Exception("Dopis ani ubytovací smlouva nesmí být nothing")
        Dim sb As New Text.StringBuilder

        sb.AppendLine("INSERT INTO UbytovaniSmlouvyDodatky (IDDopisy,IDUbytovani,IDUbytovaniSmlouvy,IDkZpusobyPodpisu,Zmenil,Zmeneno)")
        ' Uses the contract with the latest Zmeneno among the accommodation's contracts. When
        ' there is none, an empty string goes to AllowNull for IDUbytovaniSmlouvy.
        Dim US As clsUbytovaniSmlouva = (From X As clsUbytovaniSmlouva In Ubytovani.Smlouvy Order By X.Zmeneno Descending).FirstOrDefault
        ' Column order here is IDUbytovani before IDUbytovaniSmlouvy, unlike the other addendum
        ' insert, and the values follow this order.
        sb.AppendLine("VALUES(" & String.Join(",", _
                                              clsSQLDatabase.NotNull(Dopis.ID), _
                                              clsSQLDatabase.NotNull(Ubytovani.ID), _
                                              clsSQLDatabase.AllowNull(If(US Is Nothing, "", CObj(US.ID))), _
                                              clsSQLDatabase.NotNull("N"), _
                                              clsSQLDatabase.NotNull(Jadro.PrihlasenyUzivatel.ID), _
                                              "GetDate()") & ")")
        sb.AppendLine("SELECT * FROM UbytovaniSmlouvyDodatky WHERE ID=scope_identity()")
        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        If dt IsNot Nothing AndAlso dt.Rows.Count = 1 Then
            TableBasedCollection(Of clsUbytovaniSmlouvaDodatek, Integer).UpdateSharedTable(dt)
            Return TableBasedCollection(Of clsUbytovaniSmlouvaDodatek, Integer).GetItem(CInt(dt.Rows(0)("ID")))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Zapíše informaci, že smlouva byla podepsána.
    ''' </summary>
    Friend Shared Sub PodepsatSmlouvu(ByVal Smlouva As clsUbytovaniSmlouva, ByVal ZpusobPodpisu As ZpusobyPodpisu)
        Dim sb As New Text.StringBuilder

        sb.AppendLine("UPDATE UbytovaniSmlouvy")
        ' CByte then Chr turns the enum value into its one-character code. The CASE in SQL clears
        ' Podepsano for code 'N' and stamps the current time for any other code, so signing with
        ' 'N' also unsigns the contract.
        sb.AppendLine("SET Podepsano=CASE WHEN " & clsSQLDatabase.NotNull(Chr(CByte(ZpusobPodpisu))) & "='N' THEN null ELSE GetDate() END,IDkZpusobyPodpisu=" & clsSQLDatabase.NotNull(Chr(CByte(ZpusobPodpisu))) & ",Zmeneno=GetDate(),Zmenil=" & clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID))
        sb.AppendLine("WHERE ID=" & clsSQLDatabase.NotNull(Smlouva.ID))
        RemoteDB.SQL(sb.ToString)
        ' No rows are passed, so the whole shared contract table is reloaded, not just this row.
        TableBasedCollection(Of clsUbytovaniSmlouva, Integer).UpdateSharedTable()
    End Sub

    ''' <summary>
    ''' Zapíše informaci, že dodatek byl podepsán.
    ''' </summary>
    Friend Shared Sub PodepsatDodatek(ByVal Dodatek As clsUbytovaniSmlouvaDodatek, ByVal ZpusobPodpisu As ZpusobyPodpisu)
        Dim sb As New Text.StringBuilder

        sb.AppendLine("UPDATE UbytovaniSmlouvyDodatky")
        sb.AppendLine("SET Podepsano=CASE WHEN " & clsSQLDatabase.NotNull(Chr(CByte(ZpusobPodpisu))) & "='N' THEN null ELSE GetDate() END,IDkZpusobyPodpisu=" & clsSQLDatabase.NotNull(Chr(CByte(ZpusobPodpisu))) & ",Zmeneno=GetDate(),Zmenil=" & clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID))
        sb.AppendLine("WHERE ID=" & clsSQLDatabase.NotNull(Dodatek.ID))
        RemoteDB.SQL(sb.ToString)
        ' No rows are passed, so the whole shared addendum table is reloaded.
        TableBasedCollection(Of clsUbytovaniSmlouvaDodatek, Integer).UpdateSharedTable()
    End Sub

    ''' <summary>
    ''' Vrací tabulku všech typù osob seøazenou podle kategorie.
    ''' </summary>
    Friend Shared Function DejTypyOsobPodleKategorie() As DataTable
        Dim SQL As String
        Dim sb As New Text.StringBuilder

        ' Only ID and Zmeneno are returned; the order, category name then type name, is what
        ' matters. The LEFT JOIN keeps types without a category, and in SQL Server their NULL
        ' category name sorts first.
        sb.AppendLine("SELECT T.ID, T.Zmeneno")
        sb.AppendLine("FROM TypyOsob T")
        sb.AppendLine("	LEFT JOIN KategorieTypuOsob K")
        sb.AppendLine("	ON (T.IDKategorieTypuOsob=K.ID)")
        sb.AppendLine("ORDER BY K.Nazev, T.Nazev")
        SQL = sb.ToString
        DejTypyOsobPodleKategorie = RemoteDB.SQL(SQL)
    End Function

    ''' <summary>
    ''' Clears the cancellation only when the row is cancelled, then in the same batch reads the row
    ''' back with the collection's own load command. The shared table is refreshed from that result.
    ''' Appending " AND ID=" requires that load command to end in a WHERE clause.
    ''' </summary>
    Public Shared Sub ObnovZrusenyTypOsoby(ByVal TypOsoby As clsTypOsoby)
        Dim sb As New Text.StringBuilder

        sb.AppendLine("UPDATE TypyOsob")
        sb.AppendLine("SET Zruseno=NULL, IDUzivateleZrusil=NULL, Zmeneno=GetDate(), Zmenil=" & Logged)
        sb.AppendLine("WHERE ID=" & clsSQLDatabase.NotNull(TypOsoby.ID) & " AND Zruseno IS NOT NULL")

        sb.AppendLine(TableBasedCollection(Of clsTypOsoby, Short).LoadCommandForAllMembers & " AND ID=" & clsSQLDatabase.NotNull(TypOsoby.ID))

        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        TableBasedCollection(Of clsTypOsoby, Short).UpdateSharedTable(dt)
    End Sub
    ''' <summary>
    ''' Same pattern as ObnovZrusenyTypOsoby: conditional un-cancel, read-back of the one row and
    ''' refresh of the TypyBonusu shared table from that result.
    ''' </summary>
    Public Shared Sub ObnovZrusenyTypBonusu(ByVal TypBonusu As clsTypBonusu)
        Dim sb As New Text.StringBuilder

        sb.AppendLine("UPDATE TypyBonusu")
        sb.AppendLine("SET Zruseno=NULL, IDUzivateleZrusil=NULL, Zmeneno=GetDate(), Zmenil=" & Logged)
        sb.AppendLine("WHERE ID=" & clsSQLDatabase.NotNull(TypBonusu.ID) & " AND Zruseno IS NOT NULL")

        sb.AppendLine(TableBasedCollection(Of clsTypBonusu, Short).LoadCommandForAllMembers & " AND ID=" & clsSQLDatabase.NotNull(TypBonusu.ID))

        Dim dt As DataTable = RemoteDB.SQL(sb.ToString)
        TableBasedCollection(Of clsTypBonusu, Short).UpdateSharedTable(dt)
    End Sub

    ''' <summary>
    ''' Pøipraví dotaz, který zmìní rezervace vybrané WHERE vyjádøením na ubytování.
    ''' </summary>
    Private Shared Function ZmenStavUbytovaniNaUbytovanDotaz(ByVal Where As String) As String
        ' Only returns SQL text; the caller runs it. Where is inserted raw inside parentheses and
        ' may use aliases U and S.
        Dim sb As New Text.StringBuilder

        ' The identity column cislo numbers the client-less reservations 1, 2, 3... in insert
        ' order. New client IDs get the same numbering, so the nth reservation is paired with the
        ' nth new client.
        sb.AppendLine("DECLARE @UbytovaniBezKlientu TABLE  (ID  int, cislo int identity(1,1))")
        sb.AppendLine("DECLARE @NoviKlienti TABLE  (ID  int,cislo int identity(1,1))")
        sb.AppendLine("DECLARE @ZmenenaUbytovani TABLE (ID int)")
        sb.AppendLine("")
        sb.AppendLine("INSERT INTO @UbytovaniBezKlientu")
        sb.AppendLine("SELECT U.ID")
        sb.AppendLine("FROM Ubytovani U")
        sb.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny")
        ' Only type 'R' rows without a client are given a new client.
        sb.AppendLine("WHERE U.Zruseno IS NULL AND U.IDKlienti IS NULL AND U.IDkTypyUbytovani=" & clsSQLDatabase.NotNull("R"c) & " AND (" & Where & ")")
        sb.AppendLine("")
        ' Inserts one new client row per client-less reservation, with Zmenil as the only column
        ' given. The generated IDs are captured through OUTPUT.
        sb.AppendLine("INSERT INTO [" & clsPripojeni.ActualSystemCatalog & "].dbo.Klienti(Zmenil)")
        sb.AppendLine("output inserted.ID INTO @NoviKlienti(ID)")
        sb.AppendLine("SELECT " & clsSQLDatabase.NotNull(Jadro.PrihlasenyUzivatel.ID))
        sb.AppendLine("FROM @UbytovaniBezKlientu T")
        sb.AppendLine("")
        ' Example: reservations 10 (no client), 11 (client 7) and 12 (no client) give 10→cislo 1
        ' and 12→cislo 2. Two clients are created, 10 and 12 get them in that order, 11 keeps
        ' client 7, and all three change from 'R' to 'U'. IDs of changed rows go to
        ' @ZmenenaUbytovani.
        sb.AppendLine("UPDATE U")
        sb.AppendLine("SET IDkTypyUbytovani=" & clsSQLDatabase.NotNull("U"c) & ", Zmenil=" & clsSQLDatabase.NotNull(Logged) & ", Zmeneno=GetDate(),IDKlienti=CASE WHEN IDKlienti IS NULL THEN NK.ID ELSE IDKlienti END ")
        sb.AppendLine("output inserted.ID INTO @ZmenenaUbytovani")
        sb.AppendLine("FROM Ubytovani U")
        sb.AppendLine("LEFT JOIN @UbytovaniBezKlientu UB ON UB.ID=U.ID")
        sb.AppendLine("LEFT JOIN @NoviKlienti NK ON NK.cislo=UB.cislo ")
        sb.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny")
        sb.AppendLine("WHERE U.Zruseno IS NULL AND U.IDkTypyUbytovani=" & clsSQLDatabase.NotNull("R"c) & " AND (" & Where & ")")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Provede pøevedení vybrané rezervaèní kauce na konta hostù.
    ''' </summary>
    ''' <param name="RezervaceIDs">ID rezervací oddìlených èárkami.</param>
    Friend Shared Function HromadneVratRezervacniKauciNaKonto(ByVal RezervaceIDs As String) As Boolean
        ' Moves the whole balance of account type 2 to type 0 for each payer of the listed
        ' reservations. The batch runs on SystemDB while the reservations are read from the
        ' RemoteDB catalog by three-part name. On every path this returns True.
        Dim sb As New Text.StringBuilder
        Dim LuxorCatalog As String
        Dim Where As String
        Dim FillTables As DBBase.NazvyTabulek

        LuxorCatalog = RemoteDB.InitCatalog

        Where = "U.ID IN(" & SeznamIDRezervaci(RezervaceIDs) & ")"
        FillTables = New DBBase.NazvyTabulek
        ' Tells ZavolejVlozPlatbyAPohledavky to read its transfers from the @DoPrevody table
        ' variable declared in the same batch. The declaration therefore has to precede the
        ' appended call.
        FillTables.PodKontaPrevody = "@DoPrevody"

        sb.AppendLine("DECLARE @DoPrevody as DoPodKontaPrevody")
        sb.AppendLine("")
        sb.AppendLine("INSERT INTO @DoPrevody (IDKlienti, IDTypyKontZdroj, IDTypyKontCil, Castka)")
        sb.AppendLine("SELECT K.ID, 2, 0, KON.Konto")
        sb.AppendLine("FROM Klienti K")
        sb.AppendLine("INNER JOIN (")
        ' The payer is IDKlientiPlatce when set, otherwise the reservation's own client. DISTINCT
        ' gives one transfer per payer, so a payer of reservations 1 and 2 gets a single row.
        sb.AppendLine("       SELECT DISTINCT ISNULL(U.IDKlientiPlatce, U.IDKlienti) AS Platce")
        sb.AppendLine("       FROM " & LuxorCatalog & ".dbo.Ubytovani U")
        sb.AppendLine("       WHERE U.Zruseno IS NULL AND U.IDkTypyUbytovani IN ('R','U') AND " & Where)
        sb.AppendLine("       ) Ubyt ON Ubyt.Platce=K.ID")
        sb.AppendLine("INNER JOIN Konta KON ON KON.IDKlienti=K.ID AND KON.IDTypyKont=2")
        sb.AppendLine(DBBase.ZavolejVlozPlatbyAPohledavky(FillTables))

        SystemDB.SQL(sb.ToString)
        ' Both client debt and account caches are reloaded because the transfer changes balances.
        TableBasedCollection(Of clsCelkovyDluhKlienta, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsKonto, Integer).UpdateSharedTable()

        Return True
    End Function
    ''' <summary>
    ''' Provede pøevedení vybrané rezervaèní kauce z kont na ubytovací.
    ''' </summary>
    ''' <param name="RezervaceIDs">ID rezervací oddìlených èárkami.</param>
    Friend Shared Function UhradRezerKauciZUbytovaci(RezervaceIDs As String) As Boolean
        ' Moves money from account type 1 to type 2 for each distinct payer of the listed 'R' or
        ' 'U' reservations. The amount is capped at the VyseRezervacniKauce parameter.
        Dim sb As New Text.StringBuilder
        Dim LuxorCatalog As String
        Dim VyseRezervacniKauce As Decimal
        Dim Where As String
        Dim FillTables As DBBase.NazvyTabulek

        LuxorCatalog = RemoteDB.InitCatalog
        VyseRezervacniKauce = clsParametr.Web.VyseRezervacniKauce.Hodnota

        ' A zero deposit amount shows an error and returns False before any SQL is built or sent.
        If VyseRezervacniKauce = 0 Then
            clsJadroISKAM.GetJadro.ErrorDialog(Roos.GRS(5412))
            Return False
        End If

        Where = "U.ID IN(" & SeznamIDRezervaci(RezervaceIDs) & ")"
        FillTables = New DBBase.NazvyTabulek
        FillTables.PodKontaPrevody = "@DoPrevody"

        sb.AppendLine("DECLARE @DoPrevody as DoPodKontaPrevody")
        sb.AppendLine("")
        sb.AppendLine("INSERT INTO @DoPrevody (IDKlienti, IDTypyKontZdroj, IDTypyKontCil, Castka)")
        ' Example: a limit of 1000 with a balance of 1500 moves 1000, while a balance of 600 moves
        ' 600. A zero or negative balance is not above the limit, so it is passed through
        ' unchanged.
        sb.AppendLine("SELECT K.ID, 1, 2, CASE WHEN KON.Konto>" & clsSQLDatabase.NotNull(VyseRezervacniKauce) & " THEN " & clsSQLDatabase.NotNull(VyseRezervacniKauce) & " ELSE KON.Konto END")
        sb.AppendLine("FROM Klienti K")
        sb.AppendLine("INNER JOIN (")
        sb.AppendLine("       SELECT DISTINCT ISNULL(U.IDKlientiPlatce, U.IDKlienti) AS Platce")
        sb.AppendLine("       FROM " & LuxorCatalog & ".dbo.Ubytovani U")
        sb.AppendLine("       WHERE U.Zruseno IS NULL AND U.IDkTypyUbytovani IN ('R','U') AND " & Where)
        sb.AppendLine("       ) Ubyt ON Ubyt.Platce=K.ID")
        sb.AppendLine("INNER JOIN Konta KON ON KON.IDKlienti=K.ID AND KON.IDTypyKont=1")
        sb.AppendLine(DBBase.ZavolejVlozPlatbyAPohledavky(FillTables))

        SystemDB.SQL(sb.ToString)
        TableBasedCollection(Of clsCelkovyDluhKlienta, Integer).UpdateSharedTable()
        TableBasedCollection(Of clsKonto, Integer).UpdateSharedTable()

        Return True
    End Function

    ''' <summary>
    ''' Pøevede ID rezervací oddìlená èárkami na seznam èísel pro podmínku IN.
    ''' </summary>
    Private Shared Function SeznamIDRezervaci(ByVal RezervaceIDs As String) As String
        ' Empty input yields '' so the caller's IN('') stays valid SQL and matches no numeric ID;
        ' an empty IN() would be a syntax error.
        If String.IsNullOrEmpty(RezervaceIDs) Then Return "''"
        Dim Cisla As New List(Of String)
        ' Each part is trimmed, because AllowLeadingSign alone does not accept whitespace. It is
        ' then parsed and re-formatted, so " 12 , -3" becomes "12,-3". An empty part, as in "1,,2"
        ' or a trailing comma, fails TryParse and throws.
        For Each Cast As String In RezervaceIDs.Split(","c)
            Dim Hodnota As Long
            If Not Long.TryParse(Cast.Trim, Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture, Hodnota) Then
                Throw New ArgumentException("Neplatné ID rezervace.", "RezervaceIDs")
            End If
            Cisla.Add(Hodnota.ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", Cisla)
    End Function

#End Region
End Class
