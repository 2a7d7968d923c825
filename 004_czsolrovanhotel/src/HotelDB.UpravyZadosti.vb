' Builds and runs one T-SQL batch for each bulk edit of requests (Zadosti) and of the bonus
' records (Bonusy) tied to their clients. Each list-based method writes the passed IDs into the
' table variable @PredaneZadosti and joins it against Zadosti. It captures the touched IDs through
' OUTPUT INTO and ends the batch with SELECTs that return them. The returned table is then handed
' to UpdateSharedTable of the matching TableBasedCollection (clsZadost, clsUbytovani or clsBonus).
' Every change stamps Zmeneno with GETDATE() and Zmenil with @IDUzivatele built from Logged, and
' each call is a single RemoteDB round trip.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports CommonObjects
Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Public Class HotelDB
    Inherits cz.solrovan.sys.DBBase

    ''' <summary>
    ''' V databázi zruší vybrané žádosti a nadřazené ubytování
    ''' </summary>
    Friend Shared Sub ZadostiNaZrusene(ByVal Poradnik As clsPoradnik, ByVal ZadostiIDs As  _
                                ObservableCollection(Of Integer), ByVal ZeStavu As StavyZadosti?, _
                                ByVal Poznamka As String)
        Dim Builder As StringBuilder = New StringBuilder
        Dim ActiveSysCat As String = clsPripojeni.ActualSystemCatalog

        Dim State As String = ""
        Dim Row As Integer = 1

        ' Translates the optional required state into the one-letter code stored in
        ' Zadosti.IDkStavyZadosti; with no value, State stays empty and the state filter below is
        ' not emitted at all.
        If ZeStavu.HasValue = True Then
            Select Case ZeStavu
                Case StavyZadosti.Nerozhodnuta
                    State = "N"
                Case StavyZadosti.PredbezneUspokojena
                    State = "P"
                Case StavyZadosti.Uspokojena
                    State = "U"
                Case StavyZadosti.Zrusena
                    State = "X"
                Case StavyZadosti.Zamitnuta
                    State = "Z"
            End Select
        End If

        ' The header declares the variables and table variables that every later statement refers
        ' to, so it has to open the script; the user ID is taken from Logged through
        ' clsSQLDatabase.NotNull.
        Builder.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " + clsSQLDatabase.NotNull(Logged))
        Builder.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " + Poradnik.ID.ToString())
        ' @PredaneZadosti holds the work list; the other two tables collect IDs written by OUTPUT
        ' clauses so they can be returned at the end of the batch.
        Builder.AppendLine("DECLARE @PredaneZadosti AS TABLE(ID INT)")
        Builder.AppendLine("DECLARE @ZmeneneZadosti AS TABLE(ID INT)")
        Builder.AppendLine("DECLARE @ZmeneneUbytovani AS TABLE(ID INT)")
        Builder.AppendLine("DECLARE @Poznamka AS VARCHAR(300)")
        Builder.AppendLine("")

        Builder.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        Builder.AppendLine("INSERT INTO @PredaneZadosti VALUES")
        ' Writes the IDs as row constructors of a VALUES list; ZadostiIDs must hold at least one
        ' ID, because the INSERT header above is always emitted and needs a row after it.
        For Each Zadost As Integer In ZadostiIDs
            ' SQL Server accepts at most 1000 rows in one VALUES list, so a new INSERT statement
            ' starts whenever Row reaches a multiple of 1000. Row starts at 1, so IDs 1 to 999 go
            ' into the first INSERT, the 1000th ID opens the second, and the 2000th opens the
            ' third, giving 1000 rows per later statement.
            If Row Mod 1000 = 0 Then
                Builder.AppendLine("")
                Builder.AppendLine("")
                Builder.AppendLine("INSERT INTO @PredaneZadosti VALUES")
                Builder.Append("(" + Zadost.ToString + ")")
            Else
                ' Only a row that opens a list is written without a leading comma; the opening row
                ' of the whole collection is recognised by comparing the value with
                ' ZadostiIDs.First.
                If Zadost = ZadostiIDs.First Then
                    Builder.Append("(" + Zadost.ToString + ")")
                Else
                    Builder.Append(",(" + Zadost.ToString + ")")
                End If
            End If
            Row += 1
        Next
        Builder.AppendLine("")

        ' Drops from the work list every request that still has an active accommodation (a
        ' Ubytovani row with Zruseno NULL). The LEFT JOIN leaves U.ID NULL when there is none, so
        ' such requests stay, while IDs absent from Zadosti fall out through the INNER JOIN.
        Builder.AppendLine("DELETE PZ")
        Builder.AppendLine("FROM @PredaneZadosti PZ")
        Builder.AppendLine("INNER JOIN Zadosti Z ON PZ.ID=Z.ID")
        Builder.AppendLine("LEFT JOIN Ubytovani U ON U.IDZadosti=Z.ID AND U.Zruseno IS NULL")
        Builder.AppendLine("WHERE U.ID IS NOT NULL")
        ' Appended on the line after WHERE, so it extends the same condition: with a required
        ' state, a request is also dropped when it is in a different state. For example, with
        ' Nerozhodnuta a request stays only if its code is 'N' and it has no active accommodation.
        If ZeStavu.HasValue = True Then Builder.Append(" OR Z.IDkStavyZadosti<>'" + State + "'")
        Builder.AppendLine("")

        ' A non-empty note is appended to the existing one instead of replacing it; with an empty
        ' note SetPoznamka stays empty and Poznamka is left untouched.
        Dim SetPoznamka As String = ""
        If Not String.IsNullOrEmpty(Poznamka) Then
            Builder.AppendLine("SET @Poznamka = " + clsSQLDatabase.NotNull(Poznamka))
            ' Example: existing note "A" and new note "B" give "A", CHAR(10), CHAR(13), "B". When
            ' the existing note is NULL the concatenation is NULL, ISNULL turns it into '' and the
            ' new note stands alone. @Poznamka is VARCHAR(300), so longer text is cut to 300
            ' characters on assignment.
            SetPoznamka = "Poznamka=ISNULL(Z.Poznamka+CHAR(10)+CHAR(13),'')+@Poznamka, "
        End If
        Builder.AppendLine("")

        Builder.AppendLine("--zmenim stav predanych zadosti a zrusim pridelenou kolej")
        Builder.AppendLine("UPDATE Z")
        ' Every request left in the list gets state 'X' and loses its assigned residence and its
        ' Uspokojeno value, and its ID is collected for the result.
        Builder.AppendLine("SET Z.IDkStavyZadosti='X', Z.IDProvozyPridKolej=NULL," + SetPoznamka + "Z.Uspokojeno=NULL, Z.Zmeneno=GETDATE(), Z.Zmenil=@IDUzivatele")
        Builder.AppendLine("OUTPUT inserted.ID INTO @ZmeneneZadosti")
        Builder.AppendLine("FROM @PredaneZadosti PZ")
        Builder.AppendLine("INNER JOIN Zadosti Z ON Z.ID=PZ.ID")
        Builder.AppendLine("")

        ' Requests with an active accommodation were already removed from @PredaneZadosti, so this
        ' UPDATE only reaches accommodation rows with Zruseno set that point to a remaining
        ' request; they are detached by nulling IDZadosti.
        Builder.AppendLine("--(nemelo by nastat) pokud uz existuje k zadosti ubytovani, zrusim mu vazbu na zadost")
        Builder.AppendLine("UPDATE U")
        Builder.AppendLine("SET U.IDZadosti=NULL, U.Zmeneno=GETDATE(), U.Zmenil=@IDUzivatele")
        Builder.AppendLine("OUTPUT inserted.ID INTO @ZmeneneUbytovani")
        Builder.AppendLine("FROM Ubytovani U")
        Builder.AppendLine("INNER JOIN @PredaneZadosti PZ ON PZ.ID=U.IDZadosti")
        Builder.AppendLine("")

        ' Two result sets come back in a fixed order, changed request IDs first and changed
        ' accommodation IDs second, which is the order in which the DataSet tables are read below.
        Builder.AppendLine("SELECT ID FROM @ZmeneneZadosti")
        Builder.AppendLine("")
        Builder.AppendLine("SELECT ID FROM @ZmeneneUbytovani")

        ' SQLDS is used instead of SQL because this batch yields two result sets.
        Dim DS As DataSet = RemoteDB.SQLDS(Builder.ToString)
        If DS IsNot Nothing Then
            ' Each ID table is handed on only when it has rows, so when nothing was cancelled no
            ' shared table is updated.
            If DS.Tables(0) IsNot Nothing AndAlso DS.Tables(0).Rows.Count > 0 Then TableBasedCollection(Of clsZadost, Integer).UpdateSharedTable(DS.Tables(0))
            If DS.Tables(1) IsNot Nothing AndAlso DS.Tables(1).Rows.Count > 0 Then TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(DS.Tables(1))
        End If
    End Sub

    ''' <summary>
    ''' V databázi změní poradník u vybraných zadostí
    ''' </summary>
    Friend Shared Sub ZadostiZmenPoradnik(ByVal Poradnik As clsPoradnik, ByVal ZadostiIDs As _
                                ObservableCollection(Of Integer), ByVal IDPoradnik As Short)
        Dim Builder As StringBuilder = New StringBuilder
        Dim ActiveSysCat As String = clsPripojeni.ActualSystemCatalog
        Dim Row As Integer = 1

        Builder.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " + clsSQLDatabase.NotNull(Logged))
        Builder.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " + IDPoradnik.ToString())
        Builder.AppendLine("DECLARE @PredaneZadosti AS TABLE(ID INT)")
        Builder.AppendLine("DECLARE @ZmeneneZadosti AS TABLE(ID INT)")
        Builder.AppendLine("")

        Builder.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        Builder.AppendLine("INSERT INTO @PredaneZadosti VALUES")
        For Each Zadost As Integer In ZadostiIDs
            If Row Mod 1000 = 0 Then
                Builder.AppendLine("")
                Builder.AppendLine("")
                Builder.AppendLine("INSERT INTO @PredaneZadosti VALUES")
                Builder.Append("(" + Zadost.ToString + ")")
            Else
                If Zadost = ZadostiIDs.First Then
                    Builder.Append("(" + Zadost.ToString + ")")
                Else
                    Builder.Append(",(" + Zadost.ToString + ")")
                End If
            End If
            Row += 1
        Next
        Builder.AppendLine("")
        Builder.AppendLine("")

        Builder.AppendLine("--zmenim poradnik nerozhodnutym zadostem a predbezne uspokojenym a uspokojenym bez rezervaci")
        Builder.AppendLine("UPDATE Z")
        Builder.AppendLine("SET Z.IDPoradniky=@IDPoradnik, Z.Zmeneno=GETDATE(), Z.Zmenil=@IDUzivatele")
        Builder.AppendLine("OUTPUT inserted.ID INTO @ZmeneneZadosti")
        Builder.AppendLine("FROM @PredaneZadosti PZ")
        Builder.AppendLine("INNER JOIN Zadosti Z ON Z.ID=PZ.ID")
        ' Only requests in state 'N', or in 'U' or 'P' without an active accommodation, are moved
        ' to the new poradnik. Other listed requests keep their poradnik and do not appear in
        ' @ZmeneneZadosti; for example, a 'U' request with a Ubytovani row whose Zruseno is NULL
        ' is left as it is.
        Builder.AppendLine("WHERE Z.IDkStavyZadosti='N' OR (Z.IDkStavyZadosti IN ('U', 'P') AND NOT EXISTS (SELECT U.ID")
        Builder.AppendLine("                                                                                FROM Ubytovani U")
        Builder.AppendLine("                                                                                WHERE U.Zruseno IS NULL AND U.IDZadosti=Z.ID))")
        Builder.AppendLine("")

        Builder.AppendLine("SELECT ID FROM @ZmeneneZadosti")

        ' Only the IDs actually moved come back, so the shared request table receives exactly
        ' those.
        Dim tbl As DataTable = RemoteDB.SQL(Builder.ToString)
        If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then TableBasedCollection(Of clsZadost, Integer).UpdateSharedTable(tbl)
    End Sub

    ''' <summary>
    ''' V databázi nastavuje u vybraných zadostí typ osoby
    ''' </summary>
    Friend Shared Sub ZadostiNastavTypOsoby(ByVal Poradnik As clsPoradnik, ByVal ZadostiIDs As _
                                ObservableCollection(Of Integer), ByVal IDTypOsoby As Short)
        Dim Builder As StringBuilder = New StringBuilder
        Dim ActiveSysCat As String = clsPripojeni.ActualSystemCatalog
        Dim Row As Integer = 1

        Builder.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " + clsSQLDatabase.NotNull(Logged))
        Builder.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " + Poradnik.ID.ToString())
        Builder.AppendLine("DECLARE @IDTypOsoby AS SMALLINT = " + IDTypOsoby.ToString())
        Builder.AppendLine("DECLARE @PredaneZadosti AS TABLE(ID INT)")
        Builder.AppendLine("DECLARE @ZmeneneZadosti AS TABLE(ID INT)")
        Builder.AppendLine("")

        Builder.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        Builder.AppendLine("INSERT INTO @PredaneZadosti VALUES")
        For Each Zadost As Integer In ZadostiIDs
            If Row Mod 1000 = 0 Then
                Builder.AppendLine("")
                Builder.AppendLine("")
                Builder.AppendLine("INSERT INTO @PredaneZadosti VALUES")
                Builder.Append("(" + Zadost.ToString + ")")
            Else
                If Zadost = ZadostiIDs.First Then
                    Builder.Append("(" + Zadost.ToString + ")")
                Else
                    Builder.Append(",(" + Zadost.ToString + ")")
                End If
            End If
            Row += 1
        Next
        Builder.AppendLine("")
        Builder.AppendLine("")

        Builder.AppendLine("--nastavim Typ Osoby")
        Builder.AppendLine("UPDATE Z")
        ' Every listed ID that exists in Zadosti gets the person type, with no state condition,
        ' unlike the poradnik change.
        Builder.AppendLine("SET Z.IDTypyOsobSpecialni=@IDTypOsoby, Z.Zmeneno=GETDATE(), Z.Zmenil=@IDUzivatele")
        Builder.AppendLine("OUTPUT inserted.ID INTO @ZmeneneZadosti")
        Builder.AppendLine("FROM @PredaneZadosti PZ")
        Builder.AppendLine("INNER JOIN Zadosti Z ON Z.ID=PZ.ID")
        Builder.AppendLine("")

        Builder.AppendLine("SELECT ID FROM @ZmeneneZadosti")

        Dim tbl As DataTable = RemoteDB.SQL(Builder.ToString)
        If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then TableBasedCollection(Of clsZadost, Integer).UpdateSharedTable(tbl)
    End Sub

    ''' <summary>
    ''' V databázi nastaví poznámku u žádosti ze seznamu
    ''' </summary>
    Friend Shared Sub ZadostiNastavPoznamku(ByVal Poradnik As clsPoradnik, ByVal ZadostiIDs As _
                                ObservableCollection(Of Integer), ByVal Poznamka As String)
        Dim Builder As StringBuilder = New StringBuilder
        Dim ActiveSysCat As String = clsPripojeni.ActualSystemCatalog
        Dim Row As Integer = 1

        Builder.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " + clsSQLDatabase.NotNull(Logged))
        Builder.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " + Poradnik.ID.ToString())
        Builder.AppendLine("DECLARE @Poznamka AS VARCHAR(300)")
        Builder.AppendLine("DECLARE @PredaneZadosti AS TABLE(ID INT)")
        Builder.AppendLine("DECLARE @ZmeneneZadosti AS TABLE(ID INT)")
        Builder.AppendLine("")

        Dim SetPoznamka As String = ""
        ' An empty or Nothing note sets Poznamka to NULL for all listed requests. A non-empty note
        ' is appended after the existing text, using the same CHAR(10)+CHAR(13) separator as in
        ' ZadostiNaZrusene.
        If String.IsNullOrEmpty(Poznamka) Then
            SetPoznamka = " Poznamka=NULL,"
        Else
            Builder.AppendLine("SET @Poznamka = " + clsSQLDatabase.NotNull(Poznamka))
            SetPoznamka = "Poznamka=ISNULL(Z.Poznamka+CHAR(10)+CHAR(13),'')+@Poznamka, "
        End If
        Builder.AppendLine("")

        Builder.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        Builder.AppendLine("INSERT INTO @PredaneZadosti VALUES")
        For Each Zadost As Integer In ZadostiIDs
            If Row Mod 1000 = 0 Then
                Builder.AppendLine("")
                Builder.AppendLine("")
                Builder.AppendLine("INSERT INTO @PredaneZadosti VALUES")
                Builder.Append("(" + Zadost.ToString + ")")
            Else
                If Zadost = ZadostiIDs.First Then
                    Builder.Append("(" + Zadost.ToString + ")")
                Else
                    Builder.Append(",(" + Zadost.ToString + ")")
                End If
            End If
            Row += 1
        Next
        Builder.AppendLine("")
        Builder.AppendLine("")

        Builder.AppendLine("--nastavim Poznamku")
        Builder.AppendLine("UPDATE Z")
        ' SetPoznamka already carries its own trailing comma, so the fixed columns can follow it
        ' directly.
        Builder.AppendLine("SET " + SetPoznamka + " Z.Zmeneno=GETDATE(), Z.Zmenil=@IDUzivatele")
        Builder.AppendLine("OUTPUT inserted.ID INTO @ZmeneneZadosti")
        Builder.AppendLine("FROM @PredaneZadosti PZ")
        Builder.AppendLine("INNER JOIN Zadosti Z ON Z.ID=PZ.ID")
        Builder.AppendLine("")

        Builder.AppendLine("SELECT ID FROM @ZmeneneZadosti")

        Dim tbl As DataTable = RemoteDB.SQL(Builder.ToString)
        If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then TableBasedCollection(Of clsZadost, Integer).UpdateSharedTable(tbl)
    End Sub

    ''' <summary>
    ''' V databázi nastavuje u vybraných zadostí bonus vybraného typu od vybraného poradníka
    ''' </summary>
    Friend Shared Sub ZadostiNastavTypBonusu(ByVal Poradnik As clsPoradnik, ByVal ZadostiIDs As _
                                ObservableCollection(Of Integer), ByVal IDTypBonusu As Short)
        Dim Builder As StringBuilder = New StringBuilder
        Dim ActiveSysCat As String = clsPripojeni.ActualSystemCatalog
        Dim Row As Integer = 1

        Builder.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " + clsSQLDatabase.NotNull(Logged))
        Builder.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " + Poradnik.ID.ToString())
        Builder.AppendLine("DECLARE @IDTypBonusu AS SMALLINT = " + IDTypBonusu.ToString())
        Builder.AppendLine("DECLARE @PredaneZadosti AS TABLE(ID INT)")
        Builder.AppendLine("DECLARE @ZmeneneBonusy AS TABLE(ID INT)")
        Builder.AppendLine("")

        Builder.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        Builder.AppendLine("INSERT INTO @PredaneZadosti VALUES")
        For Each Zadost As Integer In ZadostiIDs
            If Row Mod 1000 = 0 Then
                Builder.AppendLine("")
                Builder.AppendLine("")
                Builder.AppendLine("INSERT INTO @PredaneZadosti VALUES")
                Builder.Append("(" + Zadost.ToString + ")")
            Else
                If Zadost = ZadostiIDs.First Then
                    Builder.Append("(" + Zadost.ToString + ")")
                Else
                    Builder.Append(",(" + Zadost.ToString + ")")
                End If
            End If
            Row += 1
        Next
        Builder.AppendLine("")
        Builder.AppendLine("")

        Builder.AppendLine("--pokud zaznam o bonusu uz existuje, jen nastavim hodnotu")
        ' Bonus records are keyed by client, poradnik and type, and a cleared bonus keeps its row
        ' with Hodnota NULL. This UPDATE revives such cleared rows for the clients of the listed
        ' requests by setting Hodnota to 1.
        Builder.AppendLine("UPDATE B")
        Builder.AppendLine("SET B.Hodnota=1, B.Zmeneno=GETDATE(), B.Zmenil=@IDUzivatele")
        Builder.AppendLine("OUTPUT inserted.ID INTO @ZmeneneBonusy")
        Builder.AppendLine("FROM Zadosti Z")
        Builder.AppendLine("INNER JOIN @PredaneZadosti PZ ON PZ.ID=Z.ID")
        Builder.AppendLine("INNER JOIN Bonusy B ON B.IDKlienti=Z.IDKlienti AND B.IDPoradniky=@IDPoradnik AND B.IDTypyBonusu=@IDTypBonusu")
        Builder.AppendLine("WHERE B.Hodnota IS NULL")
        Builder.AppendLine("")

        Builder.AppendLine("--pokud zaznam neexistuje, vytvorim novy")
        ' This INSERT has to run after the UPDATE: revived rows now have a non-null Hodnota, so
        ' the NOT EXISTS below skips their clients and does not create a second row for them. New
        ' rows are made only for requests whose IDPoradniky equals @IDPoradnik, a condition the
        ' UPDATE does not place on the request.
        Builder.AppendLine("INSERT INTO Bonusy (IDTypyBonusu, IDKlienti, IDPoradniky, Hodnota, IDUzivateleZadal, Zadano, Zmenil, Zmeneno)")
        Builder.AppendLine("OUTPUT inserted.ID INTO @ZmeneneBonusy")
        Builder.AppendLine("SELECT @IDTypBonusu, Z.IDKlienti, Z.IDPoradniky, 1, @IDUzivatele, GETDATE(), @IDUzivatele, GETDATE()")
        Builder.AppendLine("FROM Zadosti Z")
        Builder.AppendLine("INNER JOIN @PredaneZadosti PZ ON PZ.ID=Z.ID")
        Builder.AppendLine("WHERE Z.IDPoradniky=@IDPoradnik AND NOT EXISTS (SELECT B.ID")
        Builder.AppendLine("												FROM Bonusy B")
        Builder.AppendLine("												WHERE B.IDKlienti=Z.IDKlienti AND B.IDTypyBonusu=@IDTypBonusu AND B.IDPoradniky=@IDPoradnik AND B.Hodnota IS NOT NULL)")
        Builder.AppendLine("")

        ' Returns the full Bonusy rows touched by either statement, found through the IDs gathered
        ' in @ZmeneneBonusy, together with the ZB.ID column from the join.
        Builder.AppendLine("SELECT *")
        Builder.AppendLine("FROM Bonusy B")
        Builder.AppendLine("INNER JOIN @ZmeneneBonusy ZB ON ZB.ID=B.ID")

        Dim tbl As DataTable = RemoteDB.SQL(Builder.ToString)
        ' Unlike the request methods, this passes the result on without a row-count check.
        TableBasedCollection(Of clsBonus, Integer).UpdateSharedTable(tbl)
    End Sub

    ''' <summary>
    ''' Funkce v databázi vymaže označení bonusu vybraného typu u všech žádostí.
    ''' </summary>
    Friend Shared Sub ZadostiVymazatBonusVsem(ByVal Poradnik As clsPoradnik, ByVal IDTypBonusu As Short)
        Dim Builder As StringBuilder = New StringBuilder
        Dim ActiveSysCat As String = clsPripojeni.ActualSystemCatalog

        Builder.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " + clsSQLDatabase.NotNull(Logged))
        Builder.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " + Poradnik.ID.ToString())
        Builder.AppendLine("DECLARE @IDTypBonusu AS SMALLINT = " + IDTypBonusu.ToString())
        Builder.AppendLine("")

        Builder.AppendLine("--pokud zaznam o bonusu uz existuje, jen prenastavim hodnotu")
        ' Clears this bonus type for every client under the poradnik, not only for listed
        ' requests. The rows are kept with Hodnota NULL, which is what ZadostiNastavTypBonusu
        ' later revives.
        Builder.AppendLine("UPDATE B")
        Builder.AppendLine("SET B.Hodnota=NULL, B.Zmeneno=GETDATE(), B.Zmenil=@IDUzivatele")
        ' OUTPUT inserted.* sends the updated rows straight back as the batch result, so no table
        ' variable or closing SELECT is needed.
        Builder.AppendLine("OUTPUT inserted.*")
        Builder.AppendLine("FROM Bonusy B")
        Builder.AppendLine("WHERE B.Hodnota IS NOT NULL AND B.IDPoradniky=@IDPoradnik AND B.IDTypyBonusu=@IDTypBonusu")

        Dim tbl As DataTable = RemoteDB.SQL(Builder.ToString)
        TableBasedCollection(Of clsBonus, Integer).UpdateSharedTable(tbl)
    End Sub

    ''' <summary>
    ''' V databázi nastaví bonus hodnotu NULL u vybraných žádostí
    ''' </summary>
    Friend Shared Sub ZadostiZrusTypBonusu(ByVal Poradnik As clsPoradnik, ByVal ZadostiIDs As _
                                ObservableCollection(Of Integer), ByVal IDTypBonusu As Short)
        Dim Builder As StringBuilder = New StringBuilder
        Dim ActiveSysCat As String = clsPripojeni.ActualSystemCatalog
        Dim Row As Integer = 1

        Builder.AppendLine("DECLARE @IDUzivatele AS SMALLINT = " + clsSQLDatabase.NotNull(Logged))
        Builder.AppendLine("DECLARE @IDPoradnik AS SMALLINT = " + Poradnik.ID.ToString())
        Builder.AppendLine("DECLARE @IDTypBonusu AS SMALLINT = " + IDTypBonusu.ToString())
        Builder.AppendLine("DECLARE @PredaneZadosti AS TABLE(ID INT)")
        Builder.AppendLine("")

        Builder.AppendLine("--naplním si tabulku IDčky žádostí v pořadí, v jakém byly předány")
        Builder.AppendLine("INSERT INTO @PredaneZadosti VALUES")
        For Each Zadost As Integer In ZadostiIDs
            If Row Mod 1000 = 0 Then
                Builder.AppendLine("")
                Builder.AppendLine("")
                Builder.AppendLine("INSERT INTO @PredaneZadosti VALUES")
                Builder.Append("(" + Zadost.ToString + ")")
            Else
                If Zadost = ZadostiIDs.First Then
                    Builder.Append("(" + Zadost.ToString + ")")
                Else
                    Builder.Append(",(" + Zadost.ToString + ")")
                End If
            End If
            Row += 1
        Next
        Builder.AppendLine("")
        Builder.AppendLine("")

        Builder.AppendLine("--pokud zaznam o bonusu uz existuje, jen prenastavim hodnotu")
        ' Performs the same clearing as ZadostiVymazatBonusVsem, limited to the clients of the
        ' listed requests through the join from request to client. Only rows whose Hodnota is
        ' still set are touched, so clearing an already cleared bonus returns no row.
        Builder.AppendLine("UPDATE B")
        Builder.AppendLine("SET B.Hodnota=NULL, B.Zmeneno=GETDATE(), B.Zmenil=@IDUzivatele")
        Builder.AppendLine("OUTPUT inserted.*")
        Builder.AppendLine("FROM Zadosti Z")
        Builder.AppendLine("INNER JOIN @PredaneZadosti PZ ON PZ.ID=Z.ID")
        Builder.AppendLine("INNER JOIN Bonusy B ON B.IDKlienti=Z.IDKlienti AND B.IDPoradniky=@IDPoradnik AND B.IDTypyBonusu=@IDTypBonusu")
        Builder.AppendLine("WHERE B.Hodnota IS NOT NULL")

        Dim tbl As DataTable = RemoteDB.SQL(Builder.ToString)
        TableBasedCollection(Of clsBonus, Integer).UpdateSharedTable(tbl)
    End Sub
End Class
