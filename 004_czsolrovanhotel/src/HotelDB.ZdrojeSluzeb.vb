' Builds T-SQL batches as text and runs them through RemoteDB.SQL for accommodation services:
' cancelling service billings and services, checking per-period service limits, pricing a service
' type, listing loans, and maintaining the TypyUbytovacichSluzebZdroje rows per service type and
' person type. Cancelling never deletes; it stamps Zruseno and IDUzivateleZrusil with the Logged
' user. Most changing methods OUTPUT the touched IDs into a table variable and append, in the same
' batch, the collection's LoadCommandForAllMembers filtered on those IDs. The returned rows then
' go to UpdateSharedTable, so the cached collection follows the database; the reload must stay in
' the same batch because table variables end with it.
Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.common.clsSQLDatabase
Imports cz.solrovan.sys

Partial Public Class HotelDB
    Inherits DBBase

    Private Shared Function ZrusVyuctovaniSluzebDotaz(ByVal [Where] As String) As String
        ' Hotel tables are fully qualified because the batch later switches to the system catalog
        ' with USE, where Pohledavky lives.
        Dim HotelCatMask As String = "[" & RemoteDB.InitCatalog & "].dbo."
        Dim Text As New StringBuilder
        ' @ZVS_IDs receives each billing actually cancelled together with its receivable, which
        ' drives the receivable storno below.
        Text.AppendLine("DECLARE @ZVS_IDs TABLE (ID INT, IDPohledavky UNIQUEIDENTIFIER)")
        Text.AppendLine("DECLARE @ZVS_IDV TABLE (ID INT)")
        ' Candidates are collected first; already cancelled billings and those whose receivable
        ' has IDPohledavkySkrytaV set are left out, and the inner join drops billings with no
        ' matching Pohledavky row.
        Text.AppendLine("INSERT INTO @ZVS_IDV (ID)")
        Text.AppendLine("SELECT VS.ID")
        Text.AppendLine("   FROM " & HotelCatMask & "VyuctovaniSluzeb VS")
        Text.AppendLine("   INNER JOIN " & HotelCatMask & "Sluzby SL ON SL.ID=VS.IDSluzby")
        Text.AppendLine("   INNER JOIN " & HotelCatMask & "Ubytovani U ON U.ID=SL.IDUbytovani ")
        Text.AppendLine("   INNER JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Pohledavky P ON P.ID=VS.IDPohledavky")
        ' LEFT JOIN, so the caller's Where can filter on the group S without losing stays that
        ' have no group.
        Text.AppendLine("   LEFT JOIN " & HotelCatMask & "Skupiny S ON S.ID=U.IDSkupiny")
        Text.AppendLine("WHERE (" & [Where] & ") AND VS.Zruseno IS NULL AND P.IDPohledavkySkrytaV IS NULL")
        Text.AppendLine()
        ' Joining back to @ZVS_IDV and rechecking Zruseno IS NULL means OUTPUT lists only rows
        ' this statement really changed.
        Text.AppendLine("UPDATE " & HotelCatMask & "VyuctovaniSluzeb ")
        Text.AppendLine("SET IDUzivateleZrusil=" & NotNull(Logged) & ", Zruseno=GETDATE(), Zmenil=" & NotNull(Logged) & ", Zmeneno=GETDATE()")
        Text.AppendLine("OUTPUT inserted.ID, inserted.IDPohledavky INTO @ZVS_IDs (ID, IDPohledavky)")
        Text.AppendLine("FROM " & HotelCatMask & "VyuctovaniSluzeb VS")
        Text.AppendLine("INNER JOIN @ZVS_IDV IDV ON IDV.ID=VS.ID")
        Text.AppendLine("WHERE VS.Zruseno IS NULL")
        ' Everything after this runs in the system catalog; the storno is limited to receivables
        ' of the billings just cancelled, and the same ZVS_ prefix is passed on.
        Text.AppendLine("USE [" & clsPripojeni.ActualSystemCatalog & "]")
        Text.AppendLine(ZavolejStornoPohledavek("P.ID IN (SELECT IDPohledavky FROM @ZVS_IDs)", "ZVS_"))
        Return Text.ToString
    End Function

    ''' <summary>
    ''' The whole cancel-and-storno batch sits in one transaction with XActAbort on, so an error in
    ''' any part rolls back the billings as well as the receivables.
    ''' </summary>
    Friend Shared Sub ZrusVyuctovaniSluzeb(ByVal [Where] As String)
        Dim HotelCat As String = RemoteDB.InitCatalog

        'dotaz
        Dim Text As New StringBuilder
        Text.AppendLine("BEGIN TRAN")
        Text.Append(ZrusVyuctovaniSluzebDotaz([Where]))
        Text.AppendLine("COMMIT TRAN")

        ' The generated query left the batch in the system catalog, so it switches back before
        ' reloading the hotel rows.
        Text.AppendLine("USE [" & HotelCat & "] ")
        ' LoadCommandForAllMembers is followed directly by AND, so it is expected to end inside a
        ' WHERE clause; only the cancelled billings are reloaded.
        Text.AppendLine(colVyuctovaniSluzeb.LoadCommandForAllMembers & "AND ID IN (SELECT ID FROM @ZVS_IDs)")

        'data
        Dim tab As DataTable = RemoteDB.SQL(Text.ToString, New clsSQLDatabase.QueryParams With {.XActAbort = True})
        colVyuctovaniSluzeb.UpdateSharedTable(tab)
    End Sub

    ''' <summary>
    ''' The price comes from the database scalar function of the same name; the first cell of the
    ''' single result row is converted, and a NULL result would make CDec throw.
    ''' </summary>
    Friend Shared Function VypoctiCenuTypuSluzby(ByVal IDTypSluzby As Short, IDUbytovani As Integer, Zacatek As Date, Konec As Date) As Decimal
        Dim Dotaz As String = "SELECT dbo.VypoctiCenuTypuSluzby(" & NotNull(IDTypSluzby) & "," & NotNull(IDUbytovani) & "," & NotNull(Zacatek) & "," & NotNull(Konec) & ")"
        Dim tab As DataTable = RemoteDB.SQL(Dotaz)
        Return CDec(tab.Rows(0).Item(0))
    End Function

    Friend Shared Function SmazSluzbyDotaz([Where] As String) As String
        Dim Text As New StringBuilder

        Text.AppendLine("DECLARE @Sluzby TABLE (ID INT)")
        Text.AppendLine("UPDATE Sluzby")
        Text.AppendLine("SET IDUzivateleZrusil=" & NotNull(Logged) & ", Zruseno=GetDate(), Zmenil=" & NotNull(Logged) & ", Zmeneno=GetDate()")
        Text.AppendLine("OUTPUT inserted.ID INTO @Sluzby")
        Text.AppendLine("FROM Sluzby S")
        Text.AppendLine("INNER JOIN Ubytovani U ON U.ID=S.IDUbytovani")
        ' LEFT JOIN with VS.ID IS NULL keeps only services with no active billing, so billed
        ' services are never cancelled here.
        Text.AppendLine("LEFT JOIN VyuctovaniSluzeb VS ON VS.IDSluzby=S.ID AND VS.Zruseno IS NULL")
        Text.AppendLine("WHERE VS.ID IS NULL AND S.Zruseno IS NULL AND (" & [Where] & ")")

        Return Text.ToString
    End Function

    ''' <summary>
    ''' No Zruseno filter, so cancelled services of the group's stays are returned too.
    ''' </summary>
    Friend Shared Function NactiSluzbySkupiny(ByVal Skupina As clsSkupina) As DataTable
        Dim Text As New StringBuilder
        Text.AppendLine("SELECT S.* ")
        Text.AppendLine("FROM Sluzby S")
        Text.AppendLine("INNER JOIN Ubytovani U ON U.ID=S.IDUbytovani")
        Text.AppendLine("WHERE U.IDSkupiny=" & NotNull(Skupina.ID))
        Return RemoteDB.SQL(Text.ToString)
    End Function

    ''' <summary>
    ''' Returns True when the client already has a non-cancelled service of this type starting on or
    ''' after the start of the current September-based year; types not marked Jednorocni always give
    ''' False.
    ''' </summary>
    Friend Shared Function KontrolaJednorocni(ByVal TypSluzby As clsTypUbytovaciSluzby, ByVal Klient As clsKlient) As Boolean
        If TypSluzby.Jednorocni = False Then Return False
        ' First day of the current month, e.g. on day 17 it adds -16 days.
        Dim DatumOdkdy As Date = Today.AddDays(-Today.Day + 1)
        ' Moves back to month 9: in month 3 the offset is -3-3=-6, giving month 9 of the previous
        ' year; in month 11 it is 9-11=-2, giving month 9 of this year.
        DatumOdkdy = DatumOdkdy.AddMonths(IIf(Today.Month < 9, -3 - Today.Month, 9 - Today.Month))

        Dim Text As New StringBuilder
        Text.AppendLine("SELECT S.ID")
        Text.AppendLine("FROM Sluzby S")
        Text.AppendLine("INNER JOIN Ubytovani U ON U.ID=S.IDUbytovani")
        Text.AppendLine("WHERE S.Zruseno IS NULL AND S.Zacatek>=" & NotNull(DatumOdkdy) & " AND U.IDKlienti=" & NotNull(Klient.ID) & " AND S.IDTypyUbytovacichSluzeb=" & NotNull(TypSluzby.ID))
        Dim Sluzby As DataTable = RemoteDB.SQL(Text.ToString)
        ' A missing table and an empty result both mean no earlier service, so False.
        If Not Sluzby Is Nothing AndAlso Sluzby.Rows.Count > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Same check as KontrolaJednorocni, but the period is the current calendar month from its
    ''' first day.
    ''' </summary>
    Friend Shared Function KontrolaJednomesicni(ByVal TypSluzby As clsTypUbytovaciSluzby, ByVal Klient As clsKlient) As Boolean
        If TypSluzby.Jednomesicni = False Then Return False
        Dim DatumOdkdy As Date = Today.AddDays(-Today.Day + 1)

        Dim Text As New StringBuilder
        Text.AppendLine("SELECT S.ID")
        Text.AppendLine("FROM Sluzby S")
        Text.AppendLine("INNER JOIN Ubytovani U ON U.ID=S.IDUbytovani")
        Text.AppendLine("WHERE S.Zruseno IS NULL AND S.Zacatek>=" & NotNull(DatumOdkdy) & " AND U.IDKlienti=" & NotNull(Klient.ID) & " AND S.IDTypyUbytovacichSluzeb=" & NotNull(TypSluzby.ID))
        Dim Sluzby As DataTable = RemoteDB.SQL(Text.ToString)
        If Not Sluzby Is Nothing AndAlso Sluzby.Rows.Count > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Cancels one service only if it has no active billing and its stay type is not 'O'; a service
    ''' whose stay row or type is missing also fails the &lt;&gt; test and stays active.
    ''' </summary>
    Friend Shared Sub ZrusSluzbu(ByVal Sluzba As clsSluzba)
        'text dotazu
        Dim Text As New System.Text.StringBuilder

        Text.AppendLine("UPDATE S ")
        Text.AppendLine("SET IDUzivateleZrusil=" & Logged & ", Zruseno=GetDate(), Zmenil=" & Logged & ", Zmeneno=GetDate()")
        Text.AppendLine("FROM Sluzby S")
        Text.AppendLine("LEFT JOIN VyuctovaniSluzeb VS ON VS.IDSluzby=S.ID AND VS.Zruseno IS NULL")
        Text.AppendLine("LEFT JOIN Ubytovani U ON U.ID=S.IDUbytovani")
        Text.AppendLine("WHERE S.Zruseno IS NULL AND VS.ID IS NULL AND U.IDkTypyUbytovani<>'O'")
        Text.AppendLine("   AND S.ID=" & NotNull(Sluzba.ID))
        ' The reload runs whether or not the update matched, so the cache always gets the current
        ' row, cancelled or not.
        Text.AppendLine(colSluzby.LoadCommandForAllMembers & " AND ID=" & NotNull(Sluzba.ID))
        'data
        Dim tab As DataTable = RemoteDB.SQL(Text.ToString)
        'změna
        colSluzby.UpdateSharedTable(tab)
    End Sub

    ''' <summary>
    ''' Only IDs are selected; colVypujcky is built from them in this order. SQL Server sorts NULL
    ''' first in ascending order, so loans with no Prijato come before returned ones.
    ''' </summary>
    Friend Shared Function DejVypujcky(ByVal Ubytovani As clsUbytovani, ByVal TypVypujcky As clsTypVypujcky) As colVypujcky
        'dotaz
        Dim Text As New System.Text.StringBuilder
        Text.AppendLine("SELECT ID")
        Text.AppendLine("FROM Vypujcky")
        Text.AppendLine("WHERE IDUbytovani= " & Ubytovani.ID & " AND IDTypyVypujcek =" & CType(TypVypujcky.ID, String))
        Text.AppendLine("ORDER BY Prijato ASC, Vydano DESC")
        Dim tab As DataTable = RemoteDB.SQL(Text.ToString)
        'načtení kolekce
        Return (New colVypujcky(tab))
    End Function

    Friend Shared Sub HromadneUlozeniZmenZdrojuSluzeb(ByVal NaplneniTabulkyZmeny As String, ByVal Datum As Date)
        Dim Text As New StringBuilder
        Text.AppendLine("BEGIN TRAN")
        Text.AppendLine(NaplneniTabulkyZmeny)
        Text.AppendLine("DECLARE @Datum as DATE=" & NotNull(Datum))
        Text.AppendLine("DECLARE @Logged as SMALLINT =" & NotNull(Logged))
        Text.AppendLine("UPDATE TypyUbytovacichSluzebZdroje ")
        Text.AppendLine("SET Zruseno=GETDATE(), IDUzivateleZrusil = @Logged, Zmeneno=GETDATE(), Zmenil=@Logged")
        Text.AppendLine("FROM TypyUbytovacichSluzebZdroje CS")
        ' Datum is added as a column so the join matches only rows whose Zacatek equals the given
        ' day.
        Text.AppendLine("INNER JOIN (SELECT DISTINCT IDTypyUbytovacichSluzeb, IDTypyOsob, @Datum  as Datum FROM @Zmeny ) Z ON Z.IDTypyUbytovacichSluzeb=CS.IDTypyUbytovacichSluzeb AND Z.IDTypyOsob=CS.IDTypyOsob AND Z.Datum=CS.Zacatek ")
        Text.AppendLine("INSERT INTO TypyUbytovacichSluzebZdroje (IDTypyUbytovacichSluzeb, IDTypyOsob, Zacatek, Zdroj, Zadano, IDUzivateleZadal, Zmeneno, Zmenil )")
        ' DISTINCT includes Zdroj, so two different Zdroj values for one pair in @Zmeny insert two
        ' rows, e.g. pair (3,1) with Zdroj A and B gives two new rows.
        Text.AppendLine("SELECT IDTypyUbytovacichSluzeb, IDTypyOsob, Datum, Zdroj, GETDATE(), @Logged, GETDATE(), @Logged ")
        Text.AppendLine("FROM (SELECT DISTINCT IDTypyUbytovacichSluzeb, IDTypyOsob, @Datum as Datum, Zdroj FROM @Zmeny ) Z ")
        Text.AppendLine("COMMIT TRAN")
        RemoteDB.SQL(Text.ToString, New clsSQLDatabase.QueryParams)
    End Sub

    ''' <summary>
    ''' Cancels the active rows equal to the given source on all four fields (service type, person
    ''' type, Zdroj, Zacatek) and reloads them into the shared collection.
    ''' </summary>
    Friend Shared Sub OdstranZHistorie(ByVal ZdrojSluzby As clsTypUbytovaciSluzbyZdroj)
        Dim Text As New StringBuilder
        Text.AppendLine("DECLARE @Zmeny TABLE (ID INT) ")
        Text.AppendLine("UPDATE TypyUbytovacichSluzebZdroje ")
        Text.AppendLine("SET IDUzivateleZrusil =" & NotNull(Logged) & ", Zruseno = GETDATE(), Zmenil =" & NotNull(Logged) & ", Zmeneno = GETDATE() ")
        Text.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        Text.AppendLine("WHERE IDTypyUbytovacichSluzeb =" & NotNull(ZdrojSluzby.TypUbytovaciSluzby.ID))
        Text.AppendLine("   AND IDTypyOsob =" & NotNull(ZdrojSluzby.TypOsoby.ID))
        Text.AppendLine("   AND Zdroj =" & NotNull(ZdrojSluzby.Zdroj))
        Text.AppendLine("   AND Zacatek =" & NotNull(ZdrojSluzby.Zacatek))
        Text.AppendLine("   AND Zruseno IS NULL")
        Text.AppendLine(colTypyUbytovacichSluzebZdroje.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")
        Dim tab As DataTable = RemoteDB.SQL(Text.ToString)
        colTypyUbytovacichSluzebZdroje.UpdateSharedTable(tab)
    End Sub

    ''' <summary>
    ''' Replaces every active source row of type Kam with copies of the active rows of type Odkud,
    ''' keeping person type, Zdroj and Zacatek.
    ''' </summary>
    Friend Shared Sub ZkopirovatZRadkuZdrojeSluzeb(ByVal Odkud As clsTypUbytovaciSluzby, ByVal Kam As clsTypUbytovaciSluzby)
        Dim Text As New StringBuilder
        Text.AppendLine("BEGIN TRAN")
        Text.AppendLine("DECLARE @Zmeny TABLE (ID INT)")
        Text.AppendLine("DECLARE @IDOdkud AS INT =" & NotNull(Odkud.ID))
        Text.AppendLine("DECLARE @IDKam AS INT =" & NotNull(Kam.ID))
        Text.AppendLine("DECLARE @Uzivatel AS INT =" & NotNull(Logged))

        ' The snapshot is taken before Kam's rows are cancelled, so if Odkud and Kam are the same
        ' type the copies are still made from the old rows.
        Text.AppendLine("DECLARE @Zkopiruj TABLE (ID INT, IDTypyOsob INT, Zdroj VARCHAR(16), Zacatek DATE)")
        Text.AppendLine("INSERT INTO @Zkopiruj ")
        Text.AppendLine("   SELECT ID, IDTypyOsob, Zdroj, Zacatek ")
        Text.AppendLine("   FROM TypyUbytovacichSluzebZdroje ")
        Text.AppendLine("   WHERE IDTypyUbytovacichSluzeb = @IDOdkud ")
        Text.AppendLine("       AND Zruseno IS NULL ")

        Text.AppendLine("UPDATE TypyUbytovacichSluzebZdroje ")
        Text.AppendLine("SET IDUzivateleZrusil = @Uzivatel, Zruseno = GETDATE(), Zmenil = @Uzivatel, Zmeneno = GETDATE() ")
        Text.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        Text.AppendLine("WHERE IDTypyUbytovacichSluzeb = @IDKam ")
        Text.AppendLine("   AND Zruseno IS NULL")

        ' The loop runs exactly the snapshot's row count instead of testing the fetch status; with
        ' 0 rows it never enters and Kam is just cleared.
        Text.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @Zkopiruj) ")
        Text.AppendLine("DECLARE @Counter AS INT = 0 ")
        Text.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Zkopiruj ")
        Text.AppendLine("DECLARE @IDTypyOsob AS INT ")
        Text.AppendLine("DECLARE @Zdroj AS VARCHAR(16) ")
        Text.AppendLine("DECLARE @Zacatek AS DATE ")
        Text.AppendLine("DECLARE @ID AS INT")

        Text.AppendLine("OPEN Kursor ")
        Text.AppendLine("WHILE(@Counter < @Length) ")
        Text.AppendLine("BEGIN ")
        Text.AppendLine("   FETCH NEXT FROM Kursor INTO @ID ")
        Text.AppendLine("   SET @IDTypyOsob = (SELECT IDTypyOsob FROM @Zkopiruj WHERE ID = @ID) ")
        Text.AppendLine("   SET @Zdroj = (SELECT Zdroj FROM @Zkopiruj WHERE ID = @ID) ")
        Text.AppendLine("   SET @Zacatek = (SELECT Zacatek FROM @Zkopiruj WHERE ID = @ID)")

        Text.AppendLine("   INSERT INTO TypyUbytovacichSluzebZdroje(IDTypyUbytovacichSluzeb, IDTypyOsob, Zdroj, Zacatek, IDUzivateleZadal, Zadano, Zmenil, Zmeneno) ")
        ' @Zmeny gathers both the cancelled and the inserted IDs, so the reload refreshes old and
        ' new rows in the cache.
        Text.AppendLine("   OUTPUT inserted.ID INTO @Zmeny ")
        Text.AppendLine("   VALUES(@IDKam, @IDTypyOsob, @Zdroj, @Zacatek, @Uzivatel, GETDATE(), @Uzivatel, GETDATE()) ")

        Text.AppendLine("   SET @Counter += 1 ")
        Text.AppendLine("END")
        Text.AppendLine("CLOSE Kursor")

        Text.AppendLine("COMMIT TRAN")

        ' The reload comes after the commit but in the same batch, so @Zmeny is still available.
        Text.AppendLine(colTypyUbytovacichSluzebZdroje.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")
        Dim tab As DataTable = RemoteDB.SQL(Text.ToString)
        colTypyUbytovacichSluzebZdroje.UpdateSharedTable(tab)
    End Sub
    ''' <summary>
    ''' Column counterpart of ZkopirovatZRadkuZdrojeSluzeb: replaces every active source row of
    ''' person type Kam with copies of person type Odkud's active rows, keeping service type, Zdroj
    ''' and Zacatek, with the snapshot taken before cancelling.
    ''' </summary>
    Friend Shared Sub ZkopirovatZeSloupceZdrojeSluzeb(ByVal Odkud As clsTypOsoby, ByVal Kam As clsTypOsoby)
        Dim Text As New StringBuilder
        Text.AppendLine("BEGIN TRAN")
        Text.AppendLine("DECLARE @Zmeny TABLE (ID INT)")
        Text.AppendLine("DECLARE @IDOdkud AS INT =" & NotNull(Odkud.ID))
        Text.AppendLine("DECLARE @IDKam AS INT =" & NotNull(Kam.ID))
        Text.AppendLine("DECLARE @Uzivatel AS INT =" & NotNull(Logged))

        Text.AppendLine("DECLARE @Zkopiruj TABLE (ID INT, IDTypyUbytovacichSluzeb INT, Zdroj VARCHAR(16), Zacatek DATE)")
        Text.AppendLine("INSERT INTO @Zkopiruj ")
        Text.AppendLine("   SELECT ID, IDTypyUbytovacichSluzeb, Zdroj, Zacatek ")
        Text.AppendLine("   FROM TypyUbytovacichSluzebZdroje ")
        Text.AppendLine("   WHERE IDTypyOsob = @IDOdkud ")
        Text.AppendLine("       AND Zruseno IS NULL ")

        Text.AppendLine("UPDATE TypyUbytovacichSluzebZdroje ")
        Text.AppendLine("SET IDUzivateleZrusil = @Uzivatel, Zruseno = GETDATE(), Zmenil = @Uzivatel, Zmeneno = GETDATE() ")
        Text.AppendLine("OUTPUT inserted.ID INTO @Zmeny ")
        Text.AppendLine("WHERE IDTypyOsob = @IDKam ")
        Text.AppendLine("   AND Zruseno IS NULL")

        Text.AppendLine("DECLARE @Length AS INT = (SELECT COUNT(*) FROM @Zkopiruj) ")
        Text.AppendLine("DECLARE @Counter AS INT = 0 ")
        Text.AppendLine("DECLARE Kursor CURSOR FOR SELECT ID FROM @Zkopiruj ")
        Text.AppendLine("DECLARE @IDTypyUbytovacichSluzeb AS INT ")
        Text.AppendLine("DECLARE @Zdroj AS VARCHAR(16) ")
        Text.AppendLine("DECLARE @Zacatek AS DATE ")
        Text.AppendLine("DECLARE @ID AS INT")

        Text.AppendLine("OPEN Kursor ")
        Text.AppendLine("WHILE(@Counter < @Length) ")
        Text.AppendLine("BEGIN ")
        Text.AppendLine("   FETCH NEXT FROM Kursor INTO @ID ")
        Text.AppendLine("   SET @IDTypyUbytovacichSluzeb = (SELECT IDTypyUbytovacichSluzeb FROM @Zkopiruj WHERE ID = @ID) ")
        Text.AppendLine("   SET @Zdroj = (SELECT Zdroj FROM @Zkopiruj WHERE ID = @ID) ")
        Text.AppendLine("   SET @Zacatek = (SELECT Zacatek FROM @Zkopiruj WHERE ID = @ID)")

        Text.AppendLine("   INSERT INTO TypyUbytovacichSluzebZdroje(IDTypyUbytovacichSluzeb, IDTypyOsob, Zdroj, Zacatek, IDUzivateleZadal, Zadano, Zmenil, Zmeneno) ")
        Text.AppendLine("   OUTPUT inserted.ID INTO @Zmeny ")
        ' Here the copied service type goes in and Kam replaces the person type, mirroring the row
        ' copy.
        Text.AppendLine("   VALUES(@IDTypyUbytovacichSluzeb, @IDKam, @Zdroj, @Zacatek, @Uzivatel, GETDATE(), @Uzivatel, GETDATE()) ")

        Text.AppendLine("   SET @Counter += 1 ")
        Text.AppendLine("END")
        Text.AppendLine("CLOSE Kursor")

        Text.AppendLine("COMMIT TRAN")

        ' Reloads both the cancelled and the new rows collected in @Zmeny and hands them to the
        ' shared collection.
        Text.AppendLine(colTypyUbytovacichSluzebZdroje.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @Zmeny)")
        Dim tab As DataTable = RemoteDB.SQL(Text.ToString)
        colTypyUbytovacichSluzebZdroje.UpdateSharedTable(tab)
    End Sub
End Class
