' Provides the hotel module's shared data access by building T-SQL text and running it on the
' "Hotel" connection. Tables in the system database are reached through the catalog name in
' clsPripojeni.ActualSystemCatalog. The search overloads only execute text made by base-class
' builders, and ZdrojeHledani hands them to the common signaler. The lookup methods return
' ID/Zmeneno pairs or full rows for loading objects. The automatic-service methods stamp Zruseno
' and IDUzivateleZrusil instead of deleting rows, then refresh the matching collections' shared
' tables, while AutomatickeSluzbyVlozeniDotaz only returns a script for the caller to run.
Imports cz.solrovan.common
Imports cz.solrovan.common.clsSQLDatabase
Imports cz.solrovan.sys
Imports System.Text

Partial Public Class HotelDB
  Inherits cz.solrovan.sys.DBBase

  Private Shared _zmenTypPokojeACenovouSkupinu As DataTable

#Region "Connection Strings (propojení na databázi)"

  ''' <summary>Objekt představující připojení na vzdálenou databázi v rámci Intranetu</summary>
  Private Shared ReadOnly mRemoteDB As clsSQLDatabase = clsSQLDatabase.GetDatabase("Hotel")

  ''' <summary>Objekt představující připojení na systémovou databázi</summary>
  Private Shared ReadOnly mSystemDB As clsSQLDatabase = clsSQLDatabase.GetDatabase("System")

  ''' <summary>
  ''' The constructor throws so the class is used only through its shared members, even if an
  ''' instance is created from inside the class.
  ''' </summary>
  Private Sub New()
    Throw New System.NotImplementedException("HotelDB má mít jen sdílené metody")
  End Sub

  Friend Shared ReadOnly Property RemoteDB As clsSQLDatabase
    Get
      Return mRemoteDB
    End Get
  End Property

  Friend Shared ReadOnly Property SystemDB As clsSQLDatabase
    Get
      Return mSystemDB
    End Get
  End Property

  ''' <summary>
  ''' Returns Nothing instead of throwing when GetDatabase gave no connection object for "Hotel".
  ''' </summary>
  Public Overloads Shared ReadOnly Property InitCatalog As String
    Get
      If mRemoteDB Is Nothing Then Return Nothing
      Return mRemoteDB.InitCatalog
    End Get
  End Property

  ''' <summary>
  ''' Search over explicitly named full-text views joined on JoinColumn. An empty string from the
  ''' builder means there is nothing to query, so callers get Nothing rather than an empty table.
  ''' </summary>
  Public Overloads Shared Function HledejVPohledu(Pohled As String, CoHledat As String, PresneVlastnosti As Dictionary(Of String, String), _
                                         Vlastnosti As VyhledavaciVlastnosti, FTPohledy() As String, JoinColumn As String) As DataTable

    Dim SQL = HledejVPohleduBase(Pohled, CoHledat, PresneVlastnosti, Vlastnosti, FTPohledy, JoinColumn)
    If SQL = "" Then Return Nothing

    Return RemoteDB.SQL(SQL)

  End Function

  ''' <summary>
  ''' Same as the overload above, but the builder gets only a count of full-text views, which
  ''' PocetFTPohledu can supply.
  ''' </summary>
  Public Overloads Shared Function HledejVPohledu(Pohled As String, CoHledat As String, PresneVlastnosti As Dictionary(Of String, String), _
                                         Vlastnosti As VyhledavaciVlastnosti, PocetFTPohledu As Integer) As DataTable

    Dim SQL = HledejVPohleduBase(Pohled, CoHledat, PresneVlastnosti, Vlastnosti, PocetFTPohledu)
    If SQL = "" Then Return Nothing

    Return RemoteDB.SQL(SQL)

  End Function

  Public Overloads Shared Function StrukturaPohledu(Pohled As String) As DataTable
    ' The WHERE 0=1 condition returns no rows but still returns the view's full column schema, so
    ' callers can read column names and types cheaply.
    Return RemoteDB.SQL("SELECT * FROM " & Pohled & " WHERE 0=1")
  End Function

  Public Overloads Shared Function PocetFTPohledu(Pohled As String) As Integer
    ' Reads the first cell of the first row of the builder's query as an Integer, so it throws if
    ' the query returns no rows or NULL.
    Return CInt(RemoteDB.SQL(PocetFTPohleduBase(Pohled)).Rows(0).Item(0))

  End Function

  ''' <summary>
  ''' Zdroje hledání v pohledech ubytování, pokojů a klientů pro vrátnici; jádro modulu je přihlásí
  ''' ke clsCommonSignaler.Hledej.
  ''' </summary>
  Public Shared ReadOnly ZdrojeHledani As List(Of clsCommonSignaler.HledejEventHandler) =
    DejZdrojeHledani(AddressOf HledejVPohledu, AddressOf PocetFTPohledu, New Dictionary(Of String, Type) From {
                     {"vUbytovani", GetType(clsUbytovani)}, {"vPokoje", GetType(clsPokoj)}, {"vKlientiProVratnici", GetType(clsKlient)}})

#End Region 'Connection Strings

  ''' <summary>
  ''' Collects receivables of one accommodation that have no finished document (IDDokladyHotove IS
  ''' NULL). It takes them both from the accommodation's own billing and from the billing of its
  ''' services. UNION removes pairs that appear in both branches.
  ''' </summary>
  Friend Shared Function VytvorDD(Ubytovani As clsUbytovani) As DataTable
    Dim SB As New System.Text.StringBuilder

    ' The ID is declared once as a batch variable so both halves of the UNION filter by the same
    ' value.
    SB.AppendLine("DECLARE @IDUbytovani AS Integer = " & clsSQLDatabase.NotNull(Ubytovani.ID))


    SB.AppendLine("SELECT IDPohledavky AS ID, P.Zmeneno FROM VyuctovaniUbytovani VU ")
    ' Pohledavky lives in the system database, so it is qualified with the bracketed catalog name
    ' and dbo schema.
    SB.AppendLine("INNER JOIN  [" & clsPripojeni.ActualSystemCatalog & "].dbo.Pohledavky P ON P.ID = VU.IDPohledavky ")
    SB.AppendLine("WHERE VU.IDUbytovani = @IDUbytovani AND P.IDDokladyHotove IS NULL")

    SB.AppendLine("UNION ")

    SB.AppendLine("SELECT IDPohledavky AS ID, P.Zmeneno ")
    SB.AppendLine("FROM Sluzby S ")
    SB.AppendLine("INNER JOIN VyuctovaniSluzeb VS ON S.ID = VS.IDSluzby ")
    SB.AppendLine("INNER JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Pohledavky P ON P.ID = VS.IDPohledavky ")
    SB.AppendLine("WHERE S.IDUbytovani = @IDUbytovani AND P.IDDokladyHotove IS NULL")
    Dim Data As DataTable = HotelDB.RemoteDB.SQL(SB.ToString)

    ' An empty result is turned into Nothing, so callers must test for Nothing rather than for
    ' zero rows.
    If Data.Rows.Count > 0 Then
      Return Data
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Returns ID and Zmeneno of the firm's non-cancelled allotments, enough for callers to compare
  ''' with cached objects.
  ''' </summary>
  Friend Shared Function DejAllotmentyFirmy(Firma As clsFirma)
    Dim SB As New System.Text.StringBuilder

    SB.AppendLine("DECLARE @IDFirmy INT =" & clsSQLDatabase.NotNull(Firma.ID))

    SB.AppendLine("SELECT ID, Zmeneno")
    SB.AppendLine("FROM Allotmenty")
    SB.AppendLine("WHERE IDFirmy = @IDFirmy AND Zruseno IS NULL")

    Return RemoteDB.SQL(SB.ToString)

  End Function

  ''' <summary>
  ''' An allotment qualifies when at least one of its live capacities overlaps the window (capacity
  ''' Konec &gt;= window start and capacity Zacatek &lt;= window end). For a window from the 1st to
  ''' the 10th, a capacity from the 8th to the 20th passes because 20 &gt;= 1 and 8 &lt;= 10.
  ''' DISTINCT collapses allotments that join through several overlapping capacities.
  ''' </summary>
  Friend Shared Function DejAllotmentyVObdobi(Zacatek As Date, Konec As Date) As DataTable
    Dim SB As New System.Text.StringBuilder

    SB.AppendLine("DECLARE @Zacatek DATE = " & clsSQLDatabase.NotNull(Zacatek))
    SB.AppendLine("DECLARE @Konec DATE = " & clsSQLDatabase.NotNull(Konec))
    SB.AppendLine("")
    SB.AppendLine("SELECT DISTINCT A.*")
    SB.AppendLine("FROM Allotmenty A")
    SB.AppendLine("INNER JOIN AllotmentyKapacity AK ON AK.IDAllotmenty = A.ID")
    SB.AppendLine("WHERE A.Zruseno IS NULL AND AK.Zruseno IS NULL AND AK.Konec >= @Zacatek AND AK.Zacatek <= @Konec")

    Return RemoteDB.SQL(SB.ToString)
  End Function

  ''' <summary>
  ''' Same overlap rule as DejAllotmentyVObdobi, further restricted to one firm.
  ''' </summary>
  Friend Shared Function DejAllotmentyVObdobiProFirmu(Zacatek As Date, Konec As Date, Firma As clsFirma) As DataTable
    Dim SB As New System.Text.StringBuilder

    SB.AppendLine("DECLARE @Zacatek DATE = " & clsSQLDatabase.NotNull(Zacatek))
    SB.AppendLine("DECLARE @Konec DATE = " & clsSQLDatabase.NotNull(Konec))
    SB.AppendLine("")
    SB.AppendLine("SELECT DISTINCT A.*")
    SB.AppendLine("FROM Allotmenty A")
    SB.AppendLine("INNER JOIN AllotmentyKapacity AK ON AK.IDAllotmenty = A.ID")
    SB.AppendLine("WHERE A.Zruseno IS NULL AND AK.Zruseno IS NULL AND AK.Konec >= @Zacatek AND AK.Zacatek <= @Konec")

    If Firma IsNot Nothing Then
      SB.AppendLine("AND A.IDFirmy = " & Firma.ID)
    Else
      ' A missing firm adds a false condition, so the result is empty rather than every firm's
      ' allotments.
      SB.AppendLine("AND 0 = 1")
    End If


    Return RemoteDB.SQL(SB.ToString)
  End Function

  ''' <summary>
  ''' Lists the live capacities of one allotment as ID/Zmeneno pairs.
  ''' </summary>
  Friend Shared Function DejAllotmentyKapacityAllotmentu(Allotment As clsAllotment)
    Dim SB As New System.Text.StringBuilder

    SB.AppendLine("DECLARE @IDAllotmenty INT =" & clsSQLDatabase.NotNull(Allotment.ID))

    SB.AppendLine("SELECT ID, Zmeneno")
    SB.AppendLine("FROM AllotmentyKapacity")
    SB.AppendLine("WHERE IDAllotmenty = @IDAllotmenty AND Zruseno IS NULL")

    Return RemoteDB.SQL(SB.ToString)
  End Function

  ''' <summary>
  ''' Both the capacity and its parent allotment must be non-cancelled for the capacity to be listed
  ''' for the firm.
  ''' </summary>
  Friend Shared Function DejAllotmentyKapacityFirmy(Firma As clsFirma)
    Dim SB As New System.Text.StringBuilder

    SB.AppendLine("DECLARE @IDFirmy INT =" & clsSQLDatabase.NotNull(Firma.ID))

    SB.AppendLine("SELECT AK.ID, AK.Zmeneno")
    SB.AppendLine("FROM AllotmentyKapacity AK")
    SB.AppendLine("INNER JOIN Allotmenty A ON A.ID = AK.IDAllotmenty")
    SB.AppendLine("WHERE A.IDFirmy = @IDFirmy AND A.Zruseno IS NULL AND AK.Zruseno IS NULL")

    Return RemoteDB.SQL(SB.ToString)
  End Function

  ''' <summary>
  ''' Uses the same overlap test as the allotment queries, applied directly to capacities, with the
  ''' dates inlined instead of declared as variables.
  ''' </summary>
  Friend Shared Function DejAllotmentyKapacityVRozmezi(Zacatek As Date, Konec As Date)
    Dim SB As New System.Text.StringBuilder


    SB.AppendLine("SELECT ID, Zmeneno")
    SB.AppendLine("FROM AllotmentyKapacity AK")
    SB.AppendLine("WHERE Konec>=" & clsSQLDatabase.NotNull(Zacatek) & " AND Zacatek<=" & clsSQLDatabase.NotNull(Konec) & " AND Zruseno IS NULL")

    Return RemoteDB.SQL(SB.ToString)
  End Function

  ''' <summary>
  ''' Returns True when at least one non-cancelled room has both the capacity's Kapacita and its
  ''' ProvozBlok. Both references must be set, or reading their IDs throws.
  ''' </summary>
  Friend Shared Function ZkontrolujDoskupnostKapacityNaBloku(AllotmnetKapacity As clsAllotmentKapacity) As Boolean
    Dim SB As New System.Text.StringBuilder
    SB.AppendLine("SELECT *")
    SB.AppendLine("FROM Pokoje")
    SB.AppendLine("WHERE IDKapacity = " & AllotmnetKapacity.Kapacita.ID & " AND IDProvozyBlok = " & AllotmnetKapacity.ProvozBlok.ID)
    SB.AppendLine("AND Zruseno IS NULL")

    Dim Dt As DataTable = RemoteDB.SQL(SB.ToString)

    If Dt.Rows.Count > 0 Then
      Return True
    Else
      Return False
    End If

  End Function

  ''' <summary>
  ''' Cancels an automatic service together with its person-type and block links in a single batch.
  ''' The batch handles the children first, then the service row. Unsaved objects are rejected
  ''' before any SQL is built.
  ''' </summary>
  Friend Shared Sub ZrusAutomatickouSluzbu(AutomatickaSluzba As clsAutomatickaSluzba)
    If AutomatickaSluzba.IsNew Then Throw New ArgumentException("Nový neuložený objekt nelze zrušit.")

    Dim S As New System.Text.StringBuilder
    S.AppendLine("UPDATE AutomatickeSluzbyTypyOsob")
    S.AppendLine("SET IDUzivateleZrusil=" & NotNull(clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID) & ",Zruseno=Getdate(),Zmeneno=GetDate(),Zmenil=" & NotNull(clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID))
    S.AppendLine("WHERE IDAutomatickeSluzby=" & NotNull(AutomatickaSluzba.ID))

    S.AppendLine("UPDATE AutomatickeSluzbyBloky")
    S.AppendLine("SET IDUzivateleZrusil=" & NotNull(clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID) & ",Zruseno=Getdate(),Zmeneno=GetDate(),Zmenil=" & NotNull(clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID))
    S.AppendLine("WHERE IDAutomatickeSluzby=" & NotNull(AutomatickaSluzba.ID))

    S.AppendLine("UPDATE AutomatickeSluzby")
    S.AppendLine("SET IDUzivateleZrusil=" & NotNull(clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID) & ",Zruseno=Getdate(),Zmeneno=GetDate(),Zmenil=" & NotNull(clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID))
    S.AppendLine("WHERE ID=" & NotNull(AutomatickaSluzba.ID))

    RemoteDB.SQL(S.ToString)

    ' All three cached shared tables are refreshed so that loaded collections stop showing the
    ' cancelled rows.
    colAutomatickeSluzbyTypyOsob.UpdateSharedTable()
    colAutomatickeSluzbyBloky.UpdateSharedTable()
    colAutomatickeSluzby.UpdateSharedTable()
  End Sub

  ''' <summary>
  ''' Makes the live person-type links match the comma list. Listed types keep their live link, live
  ''' links to unlisted types are cancelled, and listed types without a live link get a new row. For
  ''' example, with live links {1,2} and IDs "2,3", link 1 is cancelled, 2 stays and 3 is inserted.
  ''' </summary>
  Friend Shared Sub UlozTypyOsobProAutomatickeSluzby(AutomatickaSluzba As clsAutomatickaSluzba, IDs As String)
    Dim S As New System.Text.StringBuilder
    If Not String.IsNullOrEmpty(IDs) Then 'Updatuji, nevyžádané zrušuji, vyžádané, které neexistují tentokrát vkládám
      IDs = SeznamID(IDs)
      S.AppendLine("UPDATE AutomatickeSluzbyTypyOsob")
      S.AppendLine("SET IDUzivateleZrusil=" & NotNull(Jadro.PrihlasenyUzivatel.ID) & ",Zmenil=" & NotNull(Jadro.PrihlasenyUzivatel.ID) & ",Zmeneno=GetDate(),Zruseno=GetDate()")
      S.AppendLine("WHERE Zruseno IS NULL AND IDAutomatickeSluzby=" & NotNull(AutomatickaSluzba.ID) & " AND IDTypyOsob NOT IN(" & IDs & ")")

      ' The LEFT JOIN with ASTO.ID IS NULL selects only listed types that lack a live link, so
      ' saving the same list again inserts nothing. It also limits inserts to IDs that exist in
      ' TypyOsob.
      S.AppendLine("INSERT INTO AutomatickeSluzbyTypyOsob(IDAutomatickeSluzby,IDTypyOsob,Zmenil,Zmeneno)")
      S.AppendLine("SELECT " & NotNull(AutomatickaSluzba.ID) & ",TOs.ID," & NotNull(Jadro.PrihlasenyUzivatel.ID) & ",GetDate()")
      S.AppendLine("FROM TypyOsob TOs ")
      S.AppendLine("LEFT JOIN AutomatickeSluzbyTypyOsob ASTO ON ASTO.IDTypyOsob=TOs.ID AND ASTO.IDAutomatickeSluzby=" & NotNull(AutomatickaSluzba.ID) & " AND ASTO.Zruseno IS NULL")
      S.AppendLine("WHERE TOs.ID IN(" & IDs & ") AND ASTO.ID IS NULL ")
    Else 'Nejsou vybrány žádné typy osob, zrušim všechny
      S.AppendLine("UPDATE AutomatickeSluzbyTypyOsob")
      S.AppendLine("SET IDUzivateleZrusil=" & NotNull(Jadro.PrihlasenyUzivatel.ID) & ",Zmenil=" & NotNull(Jadro.PrihlasenyUzivatel.ID) & ",Zmeneno=GetDate(),Zruseno=GetDate()")
      S.AppendLine("WHERE Zruseno IS NULL AND IDAutomatickeSluzby=" & NotNull(AutomatickaSluzba.ID))
    End If

    ' The whole update/insert batch runs in one call before the shared table is refreshed.
    HotelDB.RemoteDB.SQL(S.ToString)
    colAutomatickeSluzbyTypyOsob.UpdateSharedTable()
  End Sub

  ''' <summary>
  ''' Uses the same synchronisation as UlozTypyOsobProAutomatickeSluzby for blocks. Candidate IDs
  ''' are taken from Provozy in the system database, so only existing operations can be linked.
  ''' </summary>
  Friend Shared Sub UlozBlokyProAutomatickeSluzby(AutomatickaSluzba As clsAutomatickaSluzba, IDs As String)
    Dim S As New System.Text.StringBuilder

    If Not String.IsNullOrEmpty(IDs) Then 'Updatuji, nevyžádané zrušuji, vyžádané, které neexistují tentokrát vkládám
      IDs = SeznamID(IDs)

      S.AppendLine("UPDATE AutomatickeSluzbyBloky")
      S.AppendLine("SET IDUzivateleZrusil=" & NotNull(Jadro.PrihlasenyUzivatel.ID) & ",Zruseno=GetDate(),Zmeneno=GetDate(),Zmenil=" & NotNull(Jadro.PrihlasenyUzivatel.ID))
      S.AppendLine("WHERE Zruseno IS NULL AND IDAutomatickeSluzby=" & NotNull(AutomatickaSluzba.ID) & " AND IDProvozyBlok NOT IN(" & IDs & ")")

      S.AppendLine("INSERT INTO AutomatickeSluzbyBloky(IDAutomatickeSluzby,IDProvozyBlok,Zmenil,Zmeneno)")
      S.AppendLine("SELECT " & NotNull(AutomatickaSluzba.ID) & ",P.ID," & NotNull(Jadro.PrihlasenyUzivatel.ID) & ",GetDate()")
      S.AppendLine("FROM [" & clsPripojeni.ActualSystemCatalog & "].dbo.Provozy P")
      S.AppendLine("LEFT JOIN AutomatickeSluzbyBloky ASB ON ASB.IDProvozyBlok=P.ID AND IDAutomatickeSluzby=" & NotNull(AutomatickaSluzba.ID) & " AND ASB.Zruseno IS NULL")
      S.AppendLine("WHERE ASB.ID IS NULL AND P.ID IN(" & IDs & ")")

    Else 'Nejsou vybrána žádná zařízení, zrušim všechna
      S.AppendLine("UPDATE AutomatickeSluzbyBloky")
      S.AppendLine("SET IDUzivateleZrusil=" & NotNull(Jadro.PrihlasenyUzivatel.ID) & ",Zmenil=" & NotNull(Jadro.PrihlasenyUzivatel.ID) & ",Zmeneno=GetDate(),Zruseno=GetDate()")
      S.AppendLine("WHERE Zruseno IS NULL AND IDAutomatickeSluzby=" & NotNull(AutomatickaSluzba.ID))
    End If

    HotelDB.RemoteDB.SQL(S.ToString)
    colAutomatickeSluzbyBloky.UpdateSharedTable()
  End Sub

#If False Then ' HotelDB.Elektromery.vb holds the SeznamID that is built (it also takes quoted and empty items)
  Private Shared Function SeznamID(IDs As String) As String
    Dim Cisla As New List(Of String)
    For Each Cast As String In IDs.Split(","c)
      Cisla.Add(Long.Parse(Cast.Trim, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
    Next
    Return String.Join(",", Cisla)
  End Function
#End If

  ''' <summary>
  ''' Vrací SQL dotaz pro vložení automatických služeb pro daný den do ubytování
  ''' </summary>
  ''' <param name="KDatu">Datum, pro které se přidávají služby</param>
  ''' <param name="Where">Podmínka pro výběr ubytování</param>
  ''' <returns>SQL dotaz</returns>
  Friend Shared Function AutomatickeSluzbyVlozeniDotaz(KDatu As String, Where As String)
    ' The Static Random survives between calls. Its five-digit suffix P renames the user variable
    ' and the temp table, so scripts from separate calls usually get distinct names when they are
    ' combined into one batch.
    Static Nahoda As New Random
    Dim P As String = Nahoda.Next(10000, 99999)
    Dim SB As New System.Text.StringBuilder

    SB.AppendLine("DECLARE @IDUzivatele" & P & " smallint=" & NotNull(Jadro.PrihlasenyUzivatel.ID))
    ' The temp table receives each inserted service's ID and CenaRucne through OUTPUT, which lets
    ' the closing DELETE touch only rows inserted by this script.
    SB.AppendLine("CREATE TABLE #Sluzby" & P & " (ID INT, CenaRucne MONEY)")
    SB.AppendLine("")
    SB.AppendLine("INSERT INTO Sluzby(IDTypyUbytovacichSluzeb,IDUbytovani,Zacatek,Konec,IDProvozy,Skryt,Cena,CenaRucne,IDUzivateleZadal,Zadano,Zmenil,Zmeneno)")
    SB.AppendLine("OUTPUT inserted.ID, inserted.CenaRucne INTO #Sluzby" & P & " (ID, CenaRucne)")
    ' KDatu is pasted in verbatim as an SQL expression. For one-off types, start and end are both
    ' KDatu clamped into the stay: with a stay from the 5th to the 12th, KDatu on the 2nd gives
    ' the 5th, the 15th gives the 12th, and the 8th stays the 8th. Other types span the whole
    ' stay.
    SB.AppendLine("SELECT AMS.IDTypyUbytovacichSluzeb,U.ID,")
    SB.AppendLine("	CASE WHEN TS.Jednorazova=1 THEN -- pokud je aktuální datum mimo aktuální ubytování, pak jej vložím k nejbližšímu konci")
    SB.AppendLine("		CASE WHEN " & KDatu & "<U.Zacatek THEN U.Zacatek WHEN " & KDatu & ">U.Konec THEN U.Konec ELSE " & KDatu & " END ")
    SB.AppendLine("	ELSE U.Zacatek END Zacatek,")
    SB.AppendLine("	CASE WHEN TS.Jednorazova=1 THEN ")
    SB.AppendLine("		CASE WHEN " & KDatu & "<U.Zacatek THEN U.Zacatek WHEN " & KDatu & ">U.Konec THEN U.Konec ELSE " & KDatu & " END ")
    SB.AppendLine("	ELSE U.Konec END Konec,")
    SB.AppendLine("	U.IDProvozyBlok,TS.Skryt,")
    ' With DleCeniku=1, the price comes from VypoctiCenuTypuSluzby over the same interval chosen
    ' for Zacatek and Konec.
    SB.AppendLine("	CASE WHEN AMS.DleCeniku=1 THEN dbo.VypoctiCenuTypuSluzby(AMS.IDTypyUbytovacichSluzeb,U.ID,   ")
    SB.AppendLine("		CASE WHEN TS.Jednorazova=1 THEN ")
    SB.AppendLine("			CASE WHEN " & KDatu & "<U.Zacatek THEN U.Zacatek WHEN " & KDatu & ">U.Konec THEN U.Konec ELSE " & KDatu & " END ")
    SB.AppendLine("		ELSE U.Zacatek END,")
    SB.AppendLine("		CASE WHEN TS.Jednorazova=1 THEN ")
    SB.AppendLine("			CASE WHEN " & KDatu & "<U.Zacatek THEN U.Zacatek WHEN " & KDatu & ">U.Konec THEN U.Konec ELSE " & KDatu & " END ")
    SB.AppendLine("		ELSE U.Konec END)")
    SB.AppendLine("	ELSE ")
    SB.AppendLine("		CASE WHEN U.IDkTypyUbytovani='O' THEN -- při odhlášení se přidává služba na zbytek ubytování")
    SB.AppendLine("			[" & clsPripojeni.ActualSystemCatalog & "].dbo.ZaokrouhliCenu(")
    SB.AppendLine("				dbo.MinValue(	")
    ' DATEADD(d,-Day(KDatu),KDatu) is the last day of the month before KDatu. For example, KDatu
    ' on the 15th moves back 15 days to the previous month's end.
    SB.AppendLine("					dbo.VypoctiCenuUbytovani(U.ID,DATEADD(d,-Day(" & KDatu & ")," & KDatu & "),")
    ' When the stay runs more than MaximalniDni days past KDatu, the end is capped at KDatu plus
    ' MaximalniDni. A NULL MaximalniDni becomes 10000, which in practice means no cap.
    SB.AppendLine("						CASE WHEN DATEDIFF(d," & KDatu & ",U.Konec)>ISNULL(AMS.MaximalniDni,10000) THEN DATEADD(d,AMS.MaximalniDni," & KDatu & ") ELSE U.Konec END)")
    SB.AppendLine("						-dbo.VypoctiCenuUbytovani(U.ID,DATEADD(d,-Day(" & KDatu & ")," & KDatu & ")," & KDatu & ")*ISNULL(AMS.ProcentZCastky,100)/100.0,ISNULL(AMS.MaximalniCastka,9999999)))")
    SB.AppendLine("		ELSE -- vypočtu cenu služby na celou délku ubytování")
    SB.AppendLine("			dbo.VypoctiCenuTypuSluzby(AMS.IDTypyUbytovacichSluzeb,U.ID,U.Zacatek,U.Konec)")
    SB.AppendLine("		END")
    SB.AppendLine("	END,")
    ' CenaRucne is filled only for 'O' stays priced outside the price list, using the same rounded
    ' expression as the price. Every other row gets NULL.
    SB.AppendLine("		CASE WHEN U.IDkTypyUbytovani='O' AND AMS.DleCeniku=0 THEN -- při odhlášení se přidává služba na zbytek ubytování")
    SB.AppendLine("			[" & clsPripojeni.ActualSystemCatalog & "].dbo.ZaokrouhliCenu(")
    SB.AppendLine("				dbo.MinValue(	")
    SB.AppendLine("					dbo.VypoctiCenuUbytovani(U.ID,DATEADD(d,-Day(" & KDatu & ")," & KDatu & "),")
    SB.AppendLine("						CASE WHEN DATEDIFF(d," & KDatu & ",U.Konec)>ISNULL(AMS.MaximalniDni,10000) THEN DATEADD(d,AMS.MaximalniDni," & KDatu & ") ELSE U.Konec END)")
    SB.AppendLine("						-dbo.VypoctiCenuUbytovani(U.ID,DATEADD(d,-Day(" & KDatu & ")," & KDatu & ")," & KDatu & ")*ISNULL(AMS.ProcentZCastky,100)/100.0,ISNULL(AMS.MaximalniCastka,9999999)))")
    SB.AppendLine("		ELSE -- vypočtu cenu služby na celou délku ubytování")
    SB.AppendLine("			NULL")
    SB.AppendLine("		END,")
    SB.AppendLine("	@IDUzivatele" & P & ",GetDate(),@IDUzivatele" & P & ",GetDate()")
    SB.AppendLine("FROM AutomatickeSluzby AMS")
    SB.AppendLine("INNER JOIN TypyUbytovacichSluzeb TS ON TS.ID=AMS.IDTypyUbytovacichSluzeb ")
    ' The service must be linked, through a live block row, to the stay's block, and the stay type
    ' must equal the service's IDkTypyUbytovani.
    SB.AppendLine("INNER JOIN AutomatickeSluzbyBloky SB ON SB.IDAutomatickeSluzby=AMS.ID AND SB.Zruseno IS NULL ")
    SB.AppendLine("INNER JOIN Ubytovani U ON  ")
    SB.AppendLine("							 U.IDkTypyUbytovani=AMS.IDkTypyUbytovani ")
    SB.AppendLine("							AND U.IDProvozyBlok=SB.IDProvozyBlok")
    SB.AppendLine("LEFT JOIN AutomatickeSluzbyTypyOsob STO ON STO.IDAutomatickeSluzby=AMS.ID AND STO.IDTypyOsob=U.IDTypyOsob AND STO.Zruseno IS NULL")
    SB.AppendLine("LEFT JOIN Skupiny S ON S.ID=U.IDSkupiny")
    SB.AppendLine("LEFT JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Klienti K ON K.ID=U.IDKlienti ")
    ' Services with type 'U' that are not priced by the price list are excluded outright.
    SB.AppendLine("WHERE NOT (AMS.DleCeniku=0 AND AMS.IDkTypyUbytovani='U') AND AMS.Zruseno IS NULL")
    ' With PouzeProTypOsoby=1, the stay's person type must have a live link. With 0, it must have
    ' none, so the linked types then act as exclusions.
    SB.AppendLine("   AND ((AMS.PouzeProTypOsoby=1 AND STO.ID IS NOT NULL) OR (AMS.PouzeProTypOsoby=0 AND STO.ID IS NULL))")
    ' DATEDIFF(YEAR) counts year boundaries, not completed birthdays. A missing birth date
    ' defaults to 1900 for the lower bound and 2100 for the upper bound, so both age limits pass.
    ' The default lower limit of 0 still rejects clients born in KDatu's year.
    SB.AppendLine("   AND DATEDIFF(YEAR, ISNULL(K.DatumNarozeni,CONVERT(datetime,'1900-01-01',120))," & KDatu & ")>ISNULL(AMS.NevkladatMladsimNez,0)")
    ' Where is appended verbatim and can use the aliases U, AMS, TS, SB, STO, S and K. An empty
    ' value becomes 1=1.
    SB.AppendLine("	AND DATEDIFF(YEAR, ISNULL(K.DatumNarozeni,CONVERT(datetime,'2100-01-01',120))," & KDatu & ")<ISNULL(AMS.NevkladatStarsimNez,1000) AND " & IIf(String.IsNullOrEmpty(Where), "1=1", Where))

    ' Removes inserted services whose manual price came out as zero. ISNULL maps NULL to 1, so
    ' rows without CenaRucne, such as price-list services, are kept.
    SB.AppendLine("DELETE S ")
    SB.AppendLine("FROM Sluzby S")
    SB.AppendLine("INNER JOIN #Sluzby" & P & " V ON V.ID=S.ID")
    SB.AppendLine("WHERE ISNULL(V.CenaRucne,1)=0")

    Return SB.ToString
  End Function

End Class
