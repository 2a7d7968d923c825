' Builds T-SQL batches as strings and runs them through RemoteDB.SQL (the SMS logger uses
' mRemoteDB). The cash-register part works out a terminal's current cash as the state after its
' newest HotovostPokladny record plus the cash payments made since then. It inserts a handover,
' withdrawal or deposit record only when the caller's expected amount matches that server-side
' figure, and it sums payments or transfers between a record and the previous record of the same
' kind. The payment-request part creates, cancels and closes PozadavkyNaUhrady rows, then
' refreshes the shared TableBasedCollection cache so in-memory objects match the database.
Imports Database.Common
Imports cz.solrovan.common
Imports System.Text
Imports System.Collections.ObjectModel

Partial Class SystemDB
    Inherits DBBase

#Region "HotovostPokladny"

  ''' <summary>
  ''' Dej ID předchozí pokladní operace téhož druhu (předání směny nebo ostatní operace) na stejném terminálu
  ''' </summary>
  ''' <param name="IDHotovostPokladny">ID pokladní transakce</param>
  ''' <returns>ID předchozí operace, -1 pokud žádná neexistuje</returns>
  Friend Shared Function DejIDPredchoziOperace(ByVal IDHotovostPokladny As Integer) As Integer
    ' Self-joins on the same terminal and an earlier Zadano, and compares kinds so that 'P' forms
    ' its own group and every other code falls into 'X'. For example, a record with code 'O' finds
    ' the latest earlier 'O' or 'D' record but never a 'P' one; TOP 1 with a descending sort picks
    ' the nearest.
    Dim SQLdotaz As New Text.StringBuilder()
    SQLdotaz.AppendLine("DECLARE @ID as INTEGER = " + cz.solrovan.common.clsSQLDatabase.NotNull(IDHotovostPokladny))
    SQLdotaz.AppendLine("")
    SQLdotaz.AppendLine("SELECT TOP 1 HP2.ID")
    SQLdotaz.AppendLine("FROM HotovostPokladny HP ")
    SQLdotaz.AppendLine("INNER JOIN HotovostPokladny HP2 ON HP2.IDTerminaly=HP.IDTerminaly AND HP2.Zadano<HP.Zadano ")
    SQLdotaz.AppendLine("	AND CASE WHEN HP.IDkZaznamyPokladny = 'P' THEN 'P' ELSE 'X' END = CASE WHEN HP2.IDkZaznamyPokladny = 'P' THEN 'P' ELSE 'X' END")
    SQLdotaz.AppendLine("WHERE HP.ID=@ID")
    SQLdotaz.AppendLine("ORDER BY HP2.Zadano DESC")

    ' No row comes back when the ID does not exist or when the record is the first of its kind on
    ' its terminal; both cases yield -1.
    Dim Tabulka As DataTable = RemoteDB.SQL(SQLdotaz.ToString(), 0)
    If Tabulka.Rows.Count = 0 Then
      Return -1
    End If

    ' The Object cell is converted implicitly to the Integer return type.
    Return Tabulka.Rows(0)(0)
  End Function

  Private Shared Function DotazProStavPokladny(ByVal IDTerminalu As Int16) As String
    Dim Dotaz As New StringBuilder()
    Dotaz.AppendLine("DECLARE @IDTerminaly SMALLINT = " + clsSQLDatabase.NotNull(IDTerminalu))
    Dotaz.AppendLine("DECLARE @Posledni as DATETIME = convert(Datetime,'2000-01-01',120)")
    Dotaz.AppendLine("DECLARE @StavPoPosledni as MONEY = 0")
    Dotaz.AppendLine("DECLARE @Hotovost as MONEY")
    Dotaz.AppendLine("")
    ' If the terminal has no record, the assignment SELECT matches nothing and the defaults stay.
    ' Otherwise the state after the newest record is StavPred+Castka with NULLs as 0; for example,
    ' 1000 + (-300) = 700.
    Dotaz.AppendLine("SELECT TOP 1 @StavPoPosledni = ISNULL(StavPred,0)+ISNULL(Castka,0), @Posledni=Zadano")
    Dotaz.AppendLine("FROM HotovostPokladny ")
    Dotaz.AppendLine("WHERE IDTerminaly=@IDTerminaly ")
    Dotaz.AppendLine("ORDER BY Zadano DESC")
    Dotaz.AppendLine("")
    ' Adds the cash payments (code 'H') made strictly after the newest record; ISNULL turns "no
    ' payments" into +0. For example, 700 plus payments of 150 and 50 gives 900.
    Dotaz.AppendLine("SELECT @Hotovost=@StavPoPosledni+ISNULL((")
    Dotaz.AppendLine("	SELECT SUM(Castka)")
    Dotaz.AppendLine("	FROM Platby ")
    Dotaz.AppendLine("	WHERE IDTerminaly=@IDTerminaly AND Uhrazeno>@Posledni AND IDkZpusobyPlatby='H'),0)")
    Return Dotaz.ToString
  End Function

  ''' <summary>
  ''' Aktuální stav hotovosti v pokladně terminálu: stav po posledním záznamu pokladny
  ''' a k tomu součet plateb v hotovosti přijatých od tohoto záznamu.
  ''' </summary>
  ''' <param name="IDTerminalu">ID terminálu</param>
  ''' <returns>Aktuální hotovost v pokladně</returns>
  Friend Shared Function AktualniStavPokladny(ByVal IDTerminalu As Int16) As Decimal
    ' Appends SELECT @Hotovost so the batch returns exactly one row and one cell.
    Return RemoteDB.SQL(DotazProStavPokladny(IDTerminalu) + "SELECT @Hotovost", 0).Rows(0)(0)
  End Function

  ''' <summary>
  ''' Zadej předání směny
  ''' </summary>
  ''' <param name="HotovostPokladny">Částka v hotovosti</param>
  ''' <returns>Pokladní hotovost resp. Hotovost, která po této směně zůstane v registru</returns>
  ''' <remarks>Pokud se požadavek na provedení předání nekryje s hodnotou aktuální hotovosti, je vráceno Nothing</remarks>
  Friend Shared Function ZadejPredaniSmeny(ByVal Prevzal As clsUzivatel, ByVal HotovostPokladny As Decimal) As clsHotovostPokladny
    Dim SQLdotaz As New Text.StringBuilder()

    ' The terminal is taken from clsJadroISKAM.GetJadro.Terminal both here and in the INSERT, so
    ' the check and the new record refer to the same register.
    SQLdotaz.Append(DotazProStavPokladny(clsJadroISKAM.GetJadro.Terminal.ID))

    ' Inserts only when the caller's figure equals the freshly computed @Hotovost and there is no
    ' cash payment on this terminal dated after now. A future-dated payment is already in
    ' @Hotovost and would be counted a second time after the new record's Zadano.
    SQLdotaz.AppendLine("IF (@Hotovost=" + clsSQLDatabase.NotNull(HotovostPokladny) + " AND NOT EXISTS(SELECT * FROM Platby WHERE IDkZpusobyPlatby='H' AND IDTerminaly=@IDTerminaly AND Uhrazeno>GetDate()))")
    SQLdotaz.AppendLine("BEGIN")
    ' A handover stores the computed cash as StavPred with Castka 0 and code 'P', so the state
    ' after it equals the cash at handover. The logged user is recorded as entering it and Prevzal
    ' as confirming it.
    SQLdotaz.AppendLine("   INSERT INTO HotovostPokladny (IDUzivateleZadal, Zadano, IDUzivatelePotvrdil, IDTerminaly, StavPred, Castka, IDkZaznamyPokladny, SessID)")
    ' OUTPUT returns the inserted row; when the IF fails the batch returns no rows, which the
    ' check below turns into Nothing.
    SQLdotaz.AppendLine("   OUTPUT inserted.*")
    SQLdotaz.AppendLine("   VALUES (" + clsSQLDatabase.NotNull(DBBase.Logged) + ", GetDate(), " + clsSQLDatabase.NotNull(Prevzal.ID) + "," + clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro.Terminal.ID))
    SQLdotaz.AppendLine("           , @Hotovost, 0, 'P', 0)")
    SQLdotaz.AppendLine("END")

    Dim Tabulka As DataTable = RemoteDB.SQL(SQLdotaz.ToString(), 0)
    If Tabulka.Rows.Count = 0 Then
      Return Nothing
    End If

    ' Merges the returned row into the shared cache first, then looks the item up by the first
    ' column of that row.
    cz.solrovan.common.TableBasedCollection(Of clsHotovostPokladny, Integer).UpdateSharedTable(Tabulka)
    Return cz.solrovan.common.TableBasedCollection(Of clsHotovostPokladny, Integer).GetItem(Tabulka.Rows(0)(0))
  End Function

  ''' <summary>
  ''' Odvod tržby
  ''' </summary>
  ''' <param name="Castka">Částka v Kč</param>
  ''' <returns>Pokladní hotovost resp. Hotovost, která po odvodu zůstane v registru</returns>
  ''' <remarks>Pokud se požadavek na provedení odvodu tržby nekryje s hodnotou aktuální hotovosti, je vráceno Nothing</remarks>
  Friend Shared Function ZadejOdvodTrzbyNeboDotaciPokladny(ByVal Prevzal As clsUzivatel, ByVal HotovostPokladny As Decimal, ByVal Castka As Decimal) As clsHotovostPokladny
    ' Uses the same match-then-insert batch as the handover, but stores a non-zero movement
    ' instead of 0.
    Dim SQLdotaz As New text.StringBuilder()

    SQLdotaz.Append(DotazProStavPokladny(clsJadroISKAM.GetJadro.Terminal.ID))

    SQLdotaz.AppendLine("IF (@Hotovost=" + clsSQLDatabase.NotNull(HotovostPokladny) + " AND NOT EXISTS(SELECT * FROM Platby WHERE IDkZpusobyPlatby='H' AND IDTerminaly=@IDTerminaly AND Uhrazeno>GetDate()))")
    SQLdotaz.AppendLine("BEGIN")
    SQLdotaz.AppendLine("   INSERT INTO HotovostPokladny (IDUzivateleZadal, Zadano, IDUzivatelePotvrdil, IDTerminaly, StavPred, Castka, IDkZaznamyPokladny, SessID)")
    SQLdotaz.AppendLine("   OUTPUT inserted.*")
    SQLdotaz.AppendLine("   VALUES (" + clsSQLDatabase.NotNull(DBBase.Logged) + ", GetDate(), " + clsSQLDatabase.NotNull(Prevzal.ID) + "," + clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro.Terminal.ID))
    ' The code follows the sign: Castka <= 0 gives 'O' and a positive amount gives 'D'. For
    ' example, -500 with @Hotovost 2000 stores StavPred 2000 and Castka -500, so the next state
    ' starts from 1500. Castka 0 is stored as 'O'.
    SQLdotaz.AppendLine("           , @Hotovost, " + clsSQLDatabase.NotNull(Castka) + ", " + clsSQLDatabase.NotNull(If(Castka <= 0, "O", "D")) + ", 0)")
    SQLdotaz.AppendLine("END")

    Dim Tabulka As DataTable = RemoteDB.SQL(SQLdotaz.ToString(), 0)
    ' A mismatch with the computed cash, or a future-dated cash payment, leaves the batch without
    ' rows and yields Nothing.
    If Tabulka.Rows.Count = 0 Then
      Return Nothing
    End If

    cz.solrovan.common.TableBasedCollection(Of clsHotovostPokladny, Integer).UpdateSharedTable(Tabulka)
    Return cz.solrovan.common.TableBasedCollection(Of clsHotovostPokladny, Integer).GetItem(Tabulka.Rows(0)(0))
  End Function

  ''' <summary>
  ''' Dej součet vložení hotovosti od posledního předávacího kroku resp. po závěrce
  ''' </summary>
  ''' <param name="HotovostPokladny">Aktuální záznam pokladní hotovosti</param>
  ''' <returns>Vložená hotovost </returns>
  Friend Shared Function DejSoucetHotovosti(ByVal HotovostPokladny As clsHotovostPokladny) As Decimal

    ' The window ends at the given record's Zadano (@Do) and starts at the nearest earlier record
    ' of the same kind on the same terminal (@Od). Here 'P' is one kind and all other codes count
    ' as 'O'.
    Dim SQLDotaz As New StringBuilder()
    SQLDotaz.AppendLine("DECLARE @ID as integer= " + clsSQLDatabase.NotNull(HotovostPokladny.ID))
    SQLDotaz.AppendLine("DECLARE @Od as DATETIME")
    SQLDotaz.AppendLine("DECLARE @Do as DATETIME")
    SQLDotaz.AppendLine("DECLARE @Terminal as SMALLINT")
    ' With the LEFT JOIN, a record that has no earlier match still returns one row with HP2 NULL,
    ' so @Od falls back to 2000-01-01. Otherwise the descending sort makes TOP 1 pick the nearest
    ' earlier record.
    SQLDotaz.AppendLine("SELECT TOP 1 @Od=ISNULL(HP2.Zadano ,convert(datetime,'2000-01-01',120)), @Terminal=HP1.IDTerminaly,  @Do=HP1.Zadano ")
    SQLDotaz.AppendLine("FROM HotovostPokladny HP1")
    SQLDotaz.AppendLine("LEFT JOIN HotovostPokladny HP2 ON HP2.IDTerminaly=HP1.IDTerminaly AND HP2.Zadano<HP1.Zadano AND CASE WHEN HP1.IDkZaznamyPokladny='P' THEN 'P' ELSE 'O' END=CASE WHEN HP2.IDkZaznamyPokladny='P' THEN 'P' ELSE 'O' END")
    SQLDotaz.AppendLine("WHERE HP1.ID=@ID")
    SQLDotaz.AppendLine("ORDER BY HP2.Zadano DESC")

    ' Both bounds are strict, so payments stamped exactly at either record are excluded. ISNULL
    ' returns 0 when nothing matches, and also when the ID is unknown, because the bounds then
    ' stay NULL.
    SQLDotaz.AppendLine("SELECT ISNULL(SUM(Castka),0)")
    SQLDotaz.AppendLine("FROM Platby P")
    SQLDotaz.AppendLine("WHERE P.IDTerminaly=@Terminal AND P.IDkZpusobyPlatby='H' AND P.Uhrazeno>@Od AND P.Uhrazeno<@Do")

    Return RemoteDB.SQL(SQLDotaz.ToString, 0).Rows(0)(0)

  End Function

  ''' <summary>
  ''' Dej součet odvodu od posledního předávacího kroku resp. po závěrce
  ''' </summary>
  ''' <param name="HotovostPokladny">Aktuální záznam pokladní hotovosti</param>
  ''' <returns>odvodu </returns>
  Friend Shared Function DejSoucetOdvodu(ByVal HotovostPokladny As clsHotovostPokladny) As Decimal

    ' Uses the same window as DejSoucetHotovosti, but the sum comes from HotovostPokladny rows
    ' rather than payments.
    Dim SQLDotaz As New StringBuilder()
    SQLDotaz.AppendLine("DECLARE @ID as integer= " + clsSQLDatabase.NotNull(HotovostPokladny.ID))
    SQLDotaz.AppendLine("DECLARE @Od as DATETIME")
    SQLDotaz.AppendLine("DECLARE @Do as DATETIME")
    SQLDotaz.AppendLine("DECLARE @Terminal as SMALLINT")
    SQLDotaz.AppendLine("SELECT TOP 1 @Od=ISNULL(HP2.Zadano ,convert(datetime,'2000-01-01',120)), @Terminal=HP1.IDTerminaly,  @Do=HP1.Zadano ")
    SQLDotaz.AppendLine("FROM HotovostPokladny HP1")
    SQLDotaz.AppendLine("LEFT JOIN HotovostPokladny HP2 ON HP2.IDTerminaly=HP1.IDTerminaly AND HP2.Zadano<HP1.Zadano AND CASE WHEN HP1.IDkZaznamyPokladny='P' THEN 'P' ELSE 'O' END=CASE WHEN HP2.IDkZaznamyPokladny='P' THEN 'P' ELSE 'O' END")
    SQLDotaz.AppendLine("WHERE HP1.ID=@ID")
    SQLDotaz.AppendLine("ORDER BY HP2.Zadano DESC")

    ' Adds withdrawals ('O', stored negative or zero) and deposits ('D', positive) together, so
    ' the result is a net figure. For example, -500 and +200 give -300. The two bounding records
    ' are excluded by the strict comparisons.
    SQLDotaz.AppendLine("SELECT ISNULL(SUM(Castka),0)")
    SQLDotaz.AppendLine("FROM HotovostPokladny P")
    SQLDotaz.AppendLine("WHERE P.IDTerminaly=@Terminal AND P.IDkZaznamyPokladny IN ('O','D') AND P.Zadano>@Od AND P.Zadano<@Do")

    Return RemoteDB.SQL(SQLDotaz.ToString, 0).Rows(0)(0)

  End Function

  ''' <summary>
  ''' Dej součet plateb kartou od posledního předávacího kroku resp. po závěrce
  ''' </summary>
  ''' <param name="HotovostPokladny">Aktuální záznam pokladní hotovosti</param>
  ''' <returns>Částka v Kč </returns>
  Friend Shared Function DejSoucetPlatebKartou(ByVal HotovostPokladny As clsHotovostPokladny) As Decimal

    ' Uses the same window again, summing Platby rows whose payment-method code is 'P'; that code
    ' belongs to Platby and is unrelated to the 'P' record kind in HotovostPokladny.
    Dim SQLDotaz As New StringBuilder()
    SQLDotaz.AppendLine("DECLARE @ID as integer= " + clsSQLDatabase.NotNull(HotovostPokladny.ID))
    SQLDotaz.AppendLine("DECLARE @Od as DATETIME")
    SQLDotaz.AppendLine("DECLARE @Do as DATETIME")
    SQLDotaz.AppendLine("DECLARE @Terminal as SMALLINT")
    SQLDotaz.AppendLine("SELECT TOP 1 @Od=ISNULL(HP2.Zadano ,convert(datetime,'2000-01-01',120)), @Terminal=HP1.IDTerminaly,  @Do=HP1.Zadano ")
    SQLDotaz.AppendLine("FROM HotovostPokladny HP1")
    SQLDotaz.AppendLine("LEFT JOIN HotovostPokladny HP2 ON HP2.IDTerminaly=HP1.IDTerminaly AND HP2.Zadano<HP1.Zadano AND CASE WHEN HP1.IDkZaznamyPokladny='P' THEN 'P' ELSE 'O' END=CASE WHEN HP2.IDkZaznamyPokladny='P' THEN 'P' ELSE 'O' END")
    SQLDotaz.AppendLine("WHERE HP1.ID=@ID")
    SQLDotaz.AppendLine("ORDER BY HP2.Zadano DESC")

    SQLDotaz.AppendLine("SELECT ISNULL(SUM(Castka),0)")
    SQLDotaz.AppendLine("FROM Platby P")
    SQLDotaz.AppendLine("WHERE P.IDTerminaly=@Terminal AND P.IDkZpusobyPlatby = 'P' AND P.Uhrazeno>@Od AND P.Uhrazeno<@Do")


    ' Returns 0 when no payment falls strictly inside the window.
    Return RemoteDB.SQL(SQLDotaz.ToString, 0).Rows(0)(0)
  End Function


#End Region


#Region "Pozadavky na uhradu"

  ''' <summary>
  ''' Zrusi pozadavek na uhradu, ktery neni vazan na pohledavku ani na bankovni prikaz
  ''' </summary>
  ''' <param name="PozadavekNaUhradu">Pozadavek na uhradu, ktery se rusi</param>
  Friend Shared Sub ZrusPozadavekNaUhraduSoZakazomRusit(ByVal PozadavekNaUhradu As clsPozadavekNaUhradu)
    ' The UPDATE touches the request only when it is linked to neither a receivable nor a bank
    ' order; otherwise it changes 0 rows and raises no error.
    Dim SQLDotaz As New StringBuilder()
    SQLDotaz.AppendLine("")
    SQLDotaz.AppendLine("DECLARE @IDUzivatele INT =" + clsSQLDatabase.NotNull(DBBase.Logged))
    SQLDotaz.AppendLine("DECLARE @IDPozadavku INT =" + clsSQLDatabase.NotNull(PozadavekNaUhradu.ID))
    SQLDotaz.AppendLine("")
    SQLDotaz.AppendLine("UPDATE PozadavkyNaUhrady")
    SQLDotaz.AppendLine("SET Zruseno = GETDATE(), IDUzivateleZrusil = @IDUzivatele, Zmenil = @IDUzivatele, Zmeneno = GETDATE()")
    SQLDotaz.AppendLine("WHERE ID = @IDPozadavku AND IDPohledavky IS NULL AND IDUcetVypisyPrikaz IS NULL")
    SQLDotaz.AppendLine("")
    ' Re-reads the row whether or not it was cancelled, so the cache below reflects the actual
    ' outcome.
    SQLDotaz.AppendLine("SELECT * FROM PozadavkyNaUhrady")
    SQLDotaz.AppendLine("WHERE ID = " + clsSQLDatabase.NotNull(PozadavekNaUhradu.ID))
    SQLDotaz.AppendLine("")

    Dim Tabulka As DataTable = RemoteDB.SQL(SQLDotaz.ToString)

    cz.solrovan.common.TableBasedCollection(Of clsPozadavekNaUhradu, Int32).UpdateSharedTable(Tabulka)

  End Sub


  ''' <summary>
  ''' Vloz pozadavky na uhradu zjednodusenym zpusobem. Pohledavky, pokud mame
  ''' </summary>
  ''' <param name="Pohledavky">Pohledavky - Jde o ty, pro ktere je zrizovan pozadavek na uhradu</param>
  Friend Shared Sub VlozPozadavkyNaUhrady(ByVal KlientID As Integer, ByVal Pohledavky As ObservableCollection(Of clsPohledavkaNeuhrazena),
                                          PozadavkyZKont As Dictionary(Of Short, Decimal), ByVal Inkasovat As Boolean)
    ' Replaces Nothing with empty collections so the Count checks below can run without null
    ' tests.
    If Pohledavky Is Nothing Then
      Pohledavky = New ObservableCollection(Of clsPohledavkaNeuhrazena)
    End If

    If PozadavkyZKont Is Nothing Then
      PozadavkyZKont = New Dictionary(Of Short, Decimal)
    End If

    Dim SQLdotaz As New StringBuilder()
    SQLdotaz.AppendLine("DECLARE @IDKlienta AS INT = " + CStr(KlientID))
    SQLdotaz.AppendLine("DECLARE @PozadavkyNove AS TABLE (ID INT)")
    SQLdotaz.AppendLine("")
    ' Every insert and cancellation below runs inside one explicit transaction and commits
    ' together.
    SQLdotaz.AppendLine("BEGIN TRAN")
    If Pohledavky.Count > 0 Then
      ' Emits one INSERT...SELECT per receivable, using the outstanding amount (Dluh) and the
      ' receivable's description. IDTypyKont is 0, and a due date already in the past is moved to
      ' now.
      For Each Pohledavka As clsPohledavkaNeuhrazena In Pohledavky
        SQLdotaz.AppendLine("INSERT INTO PozadavkyNaUhrady (IDKlienti, IDTypyKont, IDPohledavky, Inkasovat, TerminSplatnosti, Castka, Zmenil, Zmeneno, Popis)")
        SQLdotaz.AppendLine("SELECT @IDKlienta, 0, PN.ID, " + If(Inkasovat, "1", "0") + ", CASE WHEN PN.Splatnost < GETDATE() THEN GETDATE() ELSE PN.Splatnost END, PN.Dluh, " + CStr(DBBase.Logged) + ", GETDATE(), PP.Popis")
        SQLdotaz.AppendLine("FROM PohledavkyNeuhrazene PN")
        SQLdotaz.AppendLine("INNER JOIN Pohledavky P ON P.ID=PN.ID")
        SQLdotaz.AppendLine("INNER JOIN PopisyPohledavek PP ON PP.ID=P.IDPopisyPohledavek")
        ' A receivable that is no longer in PohledavkyNeuhrazene inserts nothing, and NOT EXISTS
        ' skips one that already has an uncancelled request for this client. Repeated calls
        ' therefore do not duplicate requests.
        SQLdotaz.AppendLine("WHERE PN.ID=" + clsSQLDatabase.NotNull(Pohledavka.ID) + " AND NOT EXISTS (SELECT ID")
        SQLdotaz.AppendLine("										FROM PozadavkyNaUhrady")
        SQLdotaz.AppendLine("										WHERE IDKlienti=@IDKlienta AND IDPohledavky=" + clsSQLDatabase.NotNull(Pohledavka.ID) + " AND Zruseno IS NULL)")
        SQLdotaz.AppendLine("")
      Next
    End If

    If PozadavkyZKont.Count > 0 Then
      ' The table variable receives one row per dictionary entry: an account type and its amount.
      SQLdotaz.AppendLine("DECLARE @PozadavkyZKont AS TABLE (IDTypyKont SMALLINT, Castka MONEY)")
      For Each Polozka As KeyValuePair(Of Short, Decimal) In PozadavkyZKont
        SQLdotaz.AppendLine("INSERT INTO @PozadavkyZKont")
        SQLdotaz.AppendLine("VALUES (" + CStr(Polozka.Key) + ", " + clsSQLDatabase.NotNull(Polozka.Value) + ")")
        SQLdotaz.AppendLine("")
      Next

      ' Event handlers supply information.Dotaz, a SQL expression that is spliced verbatim into
      ' the INSERT's select list as TerminSplatnosti, so it is evaluated once per row of
      ' @PozadavkyZKont.
      Dim information As New Global.cz.solrovan.sys.clsSystemSignaler.UpravDotazNaSplatnostUhradyKauceEventArgs
      clsSystemSignaler.GetSignaler.OnUpravDotazNaSplatnostUhradyKauce(information)
      ' Before inserting, cancels this client's open requests (not processed, no bank order, not
      ' cancelled) for each listed account type, so each type is left with only the new request.
      ' Receivable requests carry IDTypyKont 0, so a dictionary key of 0 cancels them as well.
      SQLdotaz.AppendLine("UPDATE PNU")
      SQLdotaz.AppendLine("SET Zmeneno=GETDATE(), Zmenil=" & DBBase.Logged & ", Zruseno=GETDATE(), IDUzivateleZrusil=" & DBBase.Logged)
      SQLdotaz.AppendLine("FROM PozadavkyNaUhrady PNU")
      SQLdotaz.AppendLine("INNER JOIN @PozadavkyZKont PZK ON PZK.IDTypyKont=PNU.IDTypyKont AND PNU.IDKlienti = @IDKlienta")
      SQLdotaz.AppendLine("WHERE PNU.Zpracovano IS NULL AND PNU.IDUcetVypisyPrikaz IS NULL AND Zruseno IS NULL")
      SQLdotaz.AppendLine("")
      ' Inserts one request per entry whose account type exists in TypyKont, described as a
      ' transfer to that account's Nazev.
      SQLdotaz.AppendLine("INSERT INTO PozadavkyNaUhrady (IDKlienti, IDTypyKont, Inkasovat, TerminSplatnosti, Castka, Zmenil, Zmeneno, Popis)")
      SQLdotaz.AppendLine("SELECT @IDKlienta, PZK.IDTypyKont, " + If(Inkasovat, "1", "0") + ", " + information.Dotaz + ", PZK.Castka, " + CStr(DBBase.Logged) + ", GETDATE(),'Převod na účet ' + TK.Nazev ")
      SQLdotaz.AppendLine("FROM @PozadavkyZKont PZK")
      SQLdotaz.AppendLine("INNER JOIN TypyKont TK ON TK.ID=PZK.IDTypyKont")
    End If

    SQLdotaz.AppendLine("COMMIT TRAN")
    ' No result set is read; the parameterless UpdateSharedTable call then reloads the shared
    ' cache.
    RemoteDB.SQL(SQLdotaz.ToString)

    cz.solrovan.common.TableBasedCollection(Of clsPozadavekNaUhradu, Int32).UpdateSharedTable()
  End Sub

  ''' <summary>
  ''' Úprava požadavků na úhradu, pro rušení po vyřízení některé z pohledávek
  ''' </summary>
  Friend Shared Sub UpracPozadavkyNaUhradyProKlienta(ByVal Klient As clsKlient)
    Dim SQLdotaz As New Text.StringBuilder()
    ' The SQL runs only when RusitPozadavkyNaUhrady is set, but the cache refresh at the end runs
    ' in either case.
    If colPozadavkyNaUhrady.RusitPozadavkyNaUhrady Then
      SQLdotaz.AppendLine("BEGIN TRAN")
      SQLdotaz.AppendLine("")
      SQLdotaz.AppendLine("DECLARE @IDKlienti INT = " + clsSQLDatabase.NotNull(Klient.ID))
      SQLdotaz.AppendLine("DECLARE @IDUzivatele SMALLINT = " + clsSQLDatabase.NotNull(DBBase.Jadro.PrihlasenyUzivatel.ID))
      SQLdotaz.AppendLine("")
      ' Requests whose receivable has been paid and that have no bank order are cancelled, with
      ' the payment date as Zruseno.
      SQLdotaz.AppendLine("UPDATE PNU ")
      SQLdotaz.AppendLine("SET IDUzivateleZrusil = @IDUzivatele, Zruseno = P.Uhrazeno,")
      SQLdotaz.AppendLine("	Zmenil = @IDUzivatele,Zmeneno = GETDATE()")
      SQLdotaz.AppendLine("FROM PozadavkyNaUhrady PNU")
      SQLdotaz.AppendLine("INNER JOIN Pohledavky P ON PNU.IDPohledavky = P.ID AND P.Uhrazeno IS NOT NULL")
      SQLdotaz.AppendLine("WHERE PNU.IDKlienti = @IDKlienti AND  PNU.IDUcetVypisyPrikaz IS NULL AND PNU.Zruseno IS NULL")
      SQLdotaz.AppendLine("")
      ' Requests already tied to a bank order are marked processed at the payment date instead of
      ' cancelled. The two WHERE clauses split on IDUcetVypisyPrikaz, so no row is touched by both
      ' updates.
      SQLdotaz.AppendLine("UPDATE PNU ")
      SQLdotaz.AppendLine("SET Zpracovano = P.Uhrazeno,")
      SQLdotaz.AppendLine("	Zmenil = @IDUzivatele, Zmeneno = GETDATE()")
      SQLdotaz.AppendLine("FROM PozadavkyNaUhrady PNU")
      SQLdotaz.AppendLine("INNER JOIN Pohledavky P ON PNU.IDPohledavky = P.ID AND P.Uhrazeno IS NOT NULL")
      SQLdotaz.AppendLine("WHERE PNU.IDKlienti = @IDKlienti AND PNU.IDUcetVypisyPrikaz IS NOT NULL AND PNU.Zpracovano IS NULL AND Zruseno IS NULL")
      SQLdotaz.AppendLine("")
      SQLdotaz.AppendLine("")
      SQLdotaz.AppendLine("COMMIT")
      RemoteDB.SQL(SQLdotaz.ToString)
    End If
    cz.solrovan.common.TableBasedCollection(Of clsPozadavekNaUhradu, Int32).UpdateSharedTable()
  End Sub

  ''' <summary>
  ''' Úprava požadavků na úhradu, pro rušení po vyřízení některé z pohledávek nebo zpracování bankovního příkazu
  ''' </summary>
  Friend Shared Sub UpracPozadavkyNaUhradyPoParovani()
    Dim SQLdotaz As New Text.StringBuilder()
    ' Runs the same two updates as the per-client version, but across all clients.
    If colPozadavkyNaUhrady.RusitPozadavkyNaUhrady Then
      SQLdotaz.AppendLine("BEGIN TRAN")
      SQLdotaz.AppendLine("")
      SQLdotaz.AppendLine("DECLARE @IDUzivatele SMALLINT = " + clsSQLDatabase.NotNull(DBBase.Jadro.PrihlasenyUzivatel.ID))
      SQLdotaz.AppendLine("")
      SQLdotaz.AppendLine("UPDATE PNU ")
      SQLdotaz.AppendLine("SET IDUzivateleZrusil = @IDUzivatele, Zruseno = P.Uhrazeno,")
      SQLdotaz.AppendLine("	Zmenil = @IDUzivatele,Zmeneno = GETDATE()")
      SQLdotaz.AppendLine("FROM PozadavkyNaUhrady PNU")
      SQLdotaz.AppendLine("INNER JOIN Pohledavky P ON PNU.IDPohledavky = P.ID AND P.Uhrazeno IS NOT NULL")
      SQLdotaz.AppendLine("WHERE PNU.IDUcetVypisyPrikaz IS NULL AND PNU.Zruseno IS NULL")
      SQLdotaz.AppendLine("")
      SQLdotaz.AppendLine("UPDATE PNU ")
      SQLdotaz.AppendLine("SET Zpracovano = P.Uhrazeno,")
      SQLdotaz.AppendLine("	Zmenil = @IDUzivatele, Zmeneno = GETDATE()")
      SQLdotaz.AppendLine("FROM PozadavkyNaUhrady PNU")
      SQLdotaz.AppendLine("INNER JOIN Pohledavky P ON PNU.IDPohledavky = P.ID AND P.Uhrazeno IS NOT NULL")
      SQLdotaz.AppendLine("WHERE PNU.IDUcetVypisyPrikaz IS NOT NULL AND PNU.Zpracovano IS NULL AND Zruseno IS NULL")
      SQLdotaz.AppendLine("")
      SQLdotaz.AppendLine("")
      SQLdotaz.AppendLine("COMMIT")
      RemoteDB.SQL(SQLdotaz.ToString)
    End If
    cz.solrovan.common.TableBasedCollection(Of clsPozadavekNaUhradu, Int32).UpdateSharedTable()
  End Sub

  ''' <summary>
  ''' Uhradí pohledávky dle vzájemně se vyrovnávajících požadavků na úhradu
  ''' </summary>
  Friend Shared Sub UhradPohledavkyDleNulovychPozadavkuNaUhrady()
    ' Collects every open request of the clients whose open requests sum to exactly 0. For
    ' example, +500 for a receivable and -500 for account type 3 sum to 0, so both rows enter #T.
    Dim SQLdotaz As New Text.StringBuilder()

    SQLdotaz.AppendLine("DECLARE @DU dbo.DoUhrady")
    SQLdotaz.AppendLine("DECLARE @PKP dbo.DoPodkontaPrevody")
    SQLdotaz.AppendLine("")
    SQLdotaz.AppendLine("SELECT ID, IDPohledavky, IDKlienti, IDTypyKont, Castka")
    SQLdotaz.AppendLine("INTO #T")
    SQLdotaz.AppendLine("FROM PozadavkyNaUhrady PNU")
    SQLdotaz.AppendLine("WHERE Zruseno IS NULL AND Zpracovano IS NULL AND IDUcetVypisyPrikaz IS NULL")
    SQLdotaz.AppendLine("AND IDKlienti IN (")
    SQLdotaz.AppendLine("SELECT IDKlienti")
    SQLdotaz.AppendLine("FROM PozadavkyNaUhrady PNU")
    SQLdotaz.AppendLine("WHERE Zruseno IS nULL AND Zpracovano IS NULL AND IDUcetVypisyPrikaz IS NULL")
    SQLdotaz.AppendLine("GROUP BY IDKlienti")
    SQLdotaz.AppendLine("HAVING SUM(Castka)=0)")
    SQLdotaz.AppendLine("")
    ' Requests linked to a receivable become payments keyed by the receivable ID, with their
    ' amount and the current time.
    SQLdotaz.AppendLine("INSERT INTO @DU (ID, IDTypyKont, Castka, Uhrazeno)")
    SQLdotaz.AppendLine("SELECT IDPohledavky, IDTypyKont, Castka, GetDate()")
    SQLdotaz.AppendLine("FROM #T")
    SQLdotaz.AppendLine("WHERE IDPohledavky IS NOT NULL")
    SQLdotaz.AppendLine("")
    ' Requests without a receivable become sub-account transfers. A positive amount moves from
    ' type 0 to the request's type; a negative one moves from its type to 0 with the sign flipped,
    ' so -500 on type 3 becomes 500 from 3 to 0. Zero-amount rows are skipped.
    SQLdotaz.AppendLine("INSERT INTO @PKP (IDKlienti, IDTypyKontZdroj, IDTypyKontCil, Castka, Datum)")
    SQLdotaz.AppendLine("SELECT IDKlienti, 0, IDTypyKont, Castka, GetDate()")
    SQLdotaz.AppendLine("FROM #T")
    SQLdotaz.AppendLine("WHERE IDPohledavky IS NULL AND Castka>0")
    SQLdotaz.AppendLine("")
    SQLdotaz.AppendLine("INSERT INTO @PKP (IDKlienti, IDTypyKontZdroj, IDTypyKontCil, Castka, Datum)")
    SQLdotaz.AppendLine("SELECT IDKlienti, IDTypyKont, 0, -Castka, GetDate()")
    SQLdotaz.AppendLine("FROM #T")
    SQLdotaz.AppendLine("WHERE IDPohledavky IS NULL AND Castka<0")

    ' ZavolejVlozPlatbyAPohledavky generates the SQL that consumes the two table variables, whose
    ' names are passed in through NazvyTabulek.
    SQLdotaz.AppendLine(ZavolejVlozPlatbyAPohledavky(New NazvyTabulek With {.Uhrady = "@DU", .PodKontaPrevody = "@PKP"}))

    ' Cancels every request gathered in #T so that later runs do not settle them again.
    SQLdotaz.AppendLine("UPDATE PNU ")
    SQLdotaz.AppendLine("SET IDUzivateleZrusil = " & DBBase.Logged & ", Zruseno = GETDATE(),")
    SQLdotaz.AppendLine("	Zmenil = " & DBBase.Logged & ",Zmeneno = GETDATE()")
    SQLdotaz.AppendLine("FROM PozadavkyNaUhrady PNU")
    SQLdotaz.AppendLine("INNER JOIN #T T ON T.ID=PNU.ID")

    ' Unlike the other batches, this one contains no BEGIN TRAN and asks for a transaction through
    ' QueryParams instead.
    RemoteDB.SQL(SQLdotaz.ToString, New clsSQLDatabase.QueryParams With {.Transaction = True})

  End Sub

#End Region

#Region "SMS"
  ''' <summary>
  ''' Writes one DokumentyOdeslaneLog row stamped with GETDATE, with the logged user recorded as
  ''' both sender and changer. Any exception is logged and swallowed, so the caller continues even
  ''' if logging fails.
  ''' </summary>
  Public Overloads Shared Sub UlozSMS(ByVal PhoneNumber As String, ByVal IDDopisy As Int32, ByVal IDKlienti As System.Nullable(Of Integer), ByVal IDObjednavky As System.Nullable(Of Integer), ByVal SMSID As System.Nullable(Of Integer), ByVal ChybaPriOdesilani As System.Nullable(Of Boolean), ByVal VypisChyby As String)
    Try
      Dim SQLDotaz As StringBuilder = New StringBuilder
      SQLDotaz.AppendLine("INSERT INTO DokumentyOdeslaneLog(Mobil, IDDopisy, IDKlienti, IDObjednavky, ChybaPriOdesilani, VypisChyby, Odeslano, IDUzivateleOdeslal, SMSID, Zmenil) VALUES (")
      SQLDotaz.AppendLine(clsSQLDatabase.AllowNull(PhoneNumber) + ",")
      SQLDotaz.AppendLine(clsSQLDatabase.AllowNull(IDDopisy) + ",")
      SQLDotaz.AppendLine(clsSQLDatabase.AllowNull(IDKlienti) + ",")
      SQLDotaz.AppendLine(clsSQLDatabase.AllowNull(IDObjednavky) + ",")
      SQLDotaz.AppendLine(clsSQLDatabase.AllowNull(ChybaPriOdesilani) + ",")
      SQLDotaz.AppendLine(clsSQLDatabase.AllowNull(VypisChyby) + ",")
      SQLDotaz.AppendLine("GETDATE(),")
      SQLDotaz.AppendLine(clsSQLDatabase.AllowNull(DBBase.Logged) + ",")
      SQLDotaz.AppendLine(clsSQLDatabase.AllowNull(SMSID) + ",")
      SQLDotaz.AppendLine(clsSQLDatabase.AllowNull(DBBase.Logged) + ")")
      mRemoteDB.SQL(SQLDotaz.ToString)
    Catch ex As Exception
      clsLogError.LogError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Logs a send with no error flag and no error text by passing Nothing for both; the full
  ''' overload already catches its own exceptions.
  ''' </summary>
  Public Overloads Shared Sub UlozSMS(ByVal PhoneNumber As String, ByVal IDDopisy As Int32, ByVal IDKlienti As System.Nullable(Of Integer), ByVal IDObjednavky As System.Nullable(Of Integer), ByVal SMSID As System.Nullable(Of Integer))
    Try
      UlozSMS(PhoneNumber, IDDopisy, IDKlienti, IDObjednavky, SMSID, Nothing, Nothing)
    Catch ex As Exception
      clsLogError.LogError(ex)
    End Try
  End Sub
#End Region
End Class
