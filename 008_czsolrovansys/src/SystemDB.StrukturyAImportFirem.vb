' Partial SystemDB members that build T-SQL batches as text and send each one through a single
' RemoteDB call. They record an exchange-office cash handover with its per-currency amounts, find
' the previous record on a terminal, read the newest rate change, merge companies from the import
' catalog into Firmy, and write system log rows. Values are embedded with clsSQLDatabase.NotNull,
' and the current user comes from Logged. The handover method also refreshes the shared
' TableBasedCollection caches from the returned rows, then returns the cached header.
Imports System.Text
Imports cz.solrovan.common
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Xml.Serialization

Partial Friend Class SystemDB
    Inherits DBBase

    Private Enum SynchronizovaneTabulkyEnum
        Moduly
        Opravneni
        Pripojeni
        Terminaly
        Uzivatele
        UzivateleSkupiny
    End Enum


    Private Enum TypyTabulek
        DoPlatby
        DoPodKontaPrevody
        DoPohledavky
        DoUcetPohyby
        DoUhrady
    End Enum

    ''' <summary>
    ''' Document parameters; both user IDs are nullable and stay Nothing when unset.
    ''' </summary>
    Friend Structure ParametryDokladu
        Dim TypDokladu As TypyDokladu
        Dim GuidListTable As String
        Dim IDUzivateleVystavil As Short?
        Dim IDUzivateleVlozil As Short?
        Dim KodSystemu As String

      
    End Structure

    ''' <summary>
    ''' Inserts one SmenarnaHotovostPokladny header, marked 'P' in IDkZaznamyPokladny, and one
    ''' SmenarnaHotovostPokladnyCastky row per Dotace entry. Each amount row stores that currency's
    ''' current balance in StavPred and 0 in Castka. The batch runs with the Transaction option set.
    ''' </summary>
    Friend Shared Function ZadejPredaniPokladnySmenarny(IDTerminaly As Integer, IDUzivatelePotvrdil As Short, Dotace As List(Of clsSmenarnaHotovostPokladny.DotaceMeny)) As Object
        Dim SQL As New Text.StringBuilder
        SQL.AppendLine("DECLARE @Logged as SMALLINT=" & Logged)
        SQL.AppendLine("DECLARE @IDUzivatelePotvrdil as SMALLINT=" & clsSQLDatabase.NotNull(IDUzivatelePotvrdil))
        SQL.AppendLine("DECLARE @IDTerminaly as SMALLINT = " & clsSQLDatabase.NotNull(IDTerminaly))
        SQL.AppendLine("DECLARE @ID as integer ")
        SQL.AppendLine("")

        SQL.AppendLine("INSERT INTO SmenarnaHotovostPokladny (IDUzivateleZadal, Zadano, IDUzivatelePotvrdil, IDTerminaly, IDkZaznamyPokladny, SessID)")
        SQL.AppendLine("OUTPUT inserted.*")
        SQL.AppendLine("VALUES (@Logged, GetDate(), @IDUzivatelePotvrdil, @IDTerminaly, 'P', 0)")
        SQL.AppendLine("")
        ' SCOPE_IDENTITY returns the header identity created in this batch, so every amount row
        ' links to it; it must run after the header INSERT and before the amount INSERT.
        SQL.AppendLine("SET @ID=SCOPE_IDENTITY()")
        SQL.AppendLine("")
        SQL.AppendLine("INSERT INTO SmenarnaHotovostPokladnyCastky (IDSmenarnaHotovostPokladny, IDMeny, StavPred, Castka, Zmenil, Zmeneno)")
        SQL.AppendLine("OUTPUT inserted.*")
        ' Each currency becomes one VALUES tuple, so two currencies give "(@ID, m1, s1 , 0, ...),
        ' (@ID, m2, s2 , 0, ...)". Dotace must hold at least one entry, or VALUES has no tuple and
        ' the batch is invalid.
        Dim Strings As New List(Of String)
        For Each Castka In Dotace
            Strings.Add("(@ID, " & clsSQLDatabase.NotNull(Castka.Mena.ID) & ", " & clsSQLDatabase.NotNull(Castka.AktualniStav) & " , 0, @Logged,GetDate())")
        Next
        SQL.AppendLine("VALUES " & Join(Strings.ToArray, ", "))
        ' The two OUTPUT clauses return result sets in order: Tables(0) holds the inserted header
        ' and Tables(1) the inserted amount rows.
        Dim DS = RemoteDB.SQLDS(SQL.ToString, New clsSQLDatabase.QueryParams With {.Transaction = True})
        TableBasedCollection(Of clsSmenarnaHotovostPokladny, Integer).UpdateSharedTable(DS.Tables(0))
        TableBasedCollection(Of clsSmenarnaHotovostPokladnyCastka, Integer).UpdateSharedTable(DS.Tables(1))
        ' The first column of the header's OUTPUT row is the key used to fetch the item just
        ' merged into the shared collection.
        Return TableBasedCollection(Of clsSmenarnaHotovostPokladny, Integer).GetItem(DS.Tables(0).Rows(0).Item(0))
    End Function

    ''' <summary>
    ''' Returns the ID of the latest earlier record on the same terminal in the same class, or -1
    ''' when there is none or the given ID does not exist.
    ''' </summary>
    Friend Shared Function DejIDPredchoziOperaceSmenarny(IDHotovostPokladny As Integer) As Integer
        Dim SQL As New Text.StringBuilder
        SQL.AppendLine("DECLARE @ID as INTEGER = " & clsSQLDatabase.NotNull(IDHotovostPokladny))
        SQL.AppendLine("")
        SQL.AppendLine("SELECT TOP 1 HP2.ID")
        SQL.AppendLine("FROM SmenarnaHotovostPokladny HP ")
        SQL.AppendLine("INNER JOIN SmenarnaHotovostPokladny HP2 ON HP2.IDTerminaly=HP.IDTerminaly AND HP2.Zadano<HP.Zadano ")
        ' The CASE folds every value except 'P' into 'X'. A 'P' record therefore matches only
        ' earlier 'P' rows, while a non-'P' record matches any earlier non-'P' row, whatever its
        ' own value.
        SQL.AppendLine(vbTab & "AND CASE WHEN HP.IDkZaznamyPokladny = 'P' THEN 'P' ELSE 'X' END = CASE WHEN HP2.IDkZaznamyPokladny = 'P' THEN 'P' ELSE 'X' END")
        SQL.AppendLine("WHERE HP.ID=@ID")
        SQL.AppendLine("ORDER BY HP2.Zadano DESC")
        Dim DT = RemoteDB.SQL(SQL.ToString, 0)
        If DT.Rows.Count = 0 Then
            Return -1
        Else
            Return DT.Rows(0).Item(0)
        End If
    End Function

    ''' <summary>
    ''' MAX over an empty KurzyMen still returns one row, holding NULL, which the DBNull check below
    ''' catches.
    ''' </summary>
    Friend Shared Function PosledniZmenaKurzu() As Date
        Dim SQL As New Text.StringBuilder
        SQL.AppendLine("SELECT MAX(Zmeneno) as Zmeneno FROM KurzyMen")
        Dim DT = RemoteDB.SQL(SQL.ToString)
        ' Falls back to 1 Jan 2000 when the query returns no row or no date.
        If DT.Rows.Count = 0 OrElse IsDBNull(DT.Rows(0).Item(0)) Then
            Return #01/01/2000#
        Else
            Return DT.Rows(0).Item(0)
        End If
    End Function
    ''' <summary>
    ''' Zajistuje import dat z linked serveru (ty jsou ulozeny v databazi ImportExport).
    ''' </summary>

    Friend Shared Sub ImportujFirmy(IDUlohaLogy As Integer)

        ' The whole import runs as one batch. Rows are copied into #FirmyImport, matched to Firmy
        ' by ESID and then by IČ, and changed Firmy rows are updated. After each step the affected
        ' row count is appended to the UlohyLogy message with ID @IDLogu.
        Dim SQL As New Text.StringBuilder
        SQL.AppendLine("DECLARE @IDLogu int=" & clsSQLDatabase.NotNull(IDUlohaLogy))
        SQL.AppendLine("CREATE TABLE #FirmyImport")
        SQL.AppendLine("(")

        SQL.AppendLine(vbTab & "ID int NULL,")
        ' IDInternal is only the temp table's own key; ID stays NULL until a match with Firmy
        ' fills it.
        SQL.AppendLine(vbTab & "IDInternal int PRIMARY KEY IDENTITY(1,1),")
        SQL.AppendLine(vbTab & "ESID varchar(12) COLLATE CZECH_CI_AS NOT NULL,")
        SQL.AppendLine(vbTab & "IC varchar(50) COLLATE CZECH_CI_AS NOT NULL,")
        SQL.AppendLine(vbTab & "DIC varchar(50) COLLATE CZECH_CI_AS NULL,")
        SQL.AppendLine(vbTab & "CISFAK varchar(16) COLLATE CZECH_CI_AS NULL,")
        SQL.AppendLine(vbTab & "Nazev varchar(500) COLLATE CZECH_CI_AS NOT NULL,")
        SQL.AppendLine(vbTab & "SidloUlice varchar(30) COLLATE CZECH_CI_AS NULL,")
        SQL.AppendLine(vbTab & "SidloPSC varchar(6) COLLATE CZECH_CI_AS NULL,")
        SQL.AppendLine(vbTab & "SidloObec varchar(50) COLLATE CZECH_CI_AS NULL,")
        SQL.AppendLine(vbTab & "SidloKodStatu varchar(3) COLLATE CZECH_CI_AS NULL,")
        SQL.AppendLine(vbTab & "FakturaceUlice varchar(30) COLLATE CZECH_CI_AS NULL,")
        SQL.AppendLine(vbTab & "FakturacePSC varchar(6) COLLATE CZECH_CI_AS NULL,")
        SQL.AppendLine(vbTab & "FakturaceObec varchar(50) COLLATE CZECH_CI_AS NULL,")
        SQL.AppendLine(vbTab & "FakturaceKodStatu varchar(3) COLLATE CZECH_CI_AS NULL,")

        SQL.AppendLine(vbTab & "Telefon1 varchar(20) COLLATE CZECH_CI_AS NULL,")
        SQL.AppendLine(vbTab & "Telefon2 varchar(20) COLLATE CZECH_CI_AS NULL,")
        SQL.AppendLine(vbTab & "Email varchar(60) COLLATE CZECH_CI_AS NULL,")
        SQL.AppendLine(vbTab & "Jednatel varchar(50) COLLATE CZECH_CI_AS NULL,")
        SQL.AppendLine(vbTab & "KontaktOsoba varchar(50) COLLATE CZECH_CI_AS NULL,")
        SQL.AppendLine(vbTab & "CisloUctu varchar(17) COLLATE CZECH_CI_AS NULL,")
        SQL.AppendLine(vbTab & "KodBanky char(4) COLLATE CZECH_CI_AS NULL,")
        SQL.AppendLine(vbTab & "SSymbol varchar(10) COLLATE CZECH_CI_AS NULL")

        SQL.AppendLine(")")
        SQL.AppendLine("")
        SQL.AppendLine("INSERT INTO #FirmyImport(ESID,IC,DIC,CISFAK,Nazev,SidloUlice,SidloPSC,SidloObec,SidloKodStatu,FakturaceUlice,FakturacePSC")
        SQL.AppendLine("               ,FakturaceObec,FakturaceKodStatu,Telefon1,Telefon2,Email,Jednatel,KontaktOsoba,CisloUctu,KodBanky,SSymbol) ")
        ' LEFT cuts source values to the temp column widths so longer values still insert. A NULL
        ' IC becomes '' because IC is NOT NULL here. Columns copied without LEFT, such as Nazev or
        ' Email, must already fit their widths.
        SQL.AppendLine("SELECT LEFT(FI.ESID,12),LEFT(ISNULL(FI.IC,''),50),FI.DIC,FI.CISFAK,FI.Nazev,LEFT(FI.SidloUlice,30),LEFT(FI.SidloPSC,6),FI.SidloObec,FI.SidloKodStatu,LEFT(FI.FakturaceUlice,30),LEFT(FI.FakturacePSC,6)")
        SQL.AppendLine("               ,FI.FakturaceObec,FI.FakturaceKodStatu,LEFT(FI.Telefon1,20),LEFT(FI.Telefon2,20),FI.Email,FI.Jednatel,LEFT(FI.KontaktOsoba,50),FI.CisloUctu,FI.KodBanky,FI.SSymbol ")
        ' The catalog name is bracket-quoted with every ']' doubled, so a name a]b becomes [a]]b].
        SQL.AppendLine("FROM [" & Replace(clsPripojeni.ImportExportCatalog, "]", "]]") & "].dbo.FirmyImport FI")
        SQL.AppendLine("")
        SQL.AppendLine("-- spáruju podle ESID")

        SQL.AppendLine("UPDATE #FirmyImport")
        SQL.AppendLine("SET ID=F.ID")
        SQL.AppendLine("FROM #FirmyImport FI")
        SQL.AppendLine("INNER JOIN Firmy F ON F.ESID=FI.ESID")
        SQL.AppendLine("")
        SQL.AppendLine("UPDATE UlohyLogy")
        ' @@ROWCOUNT still holds the count from the preceding UPDATE of #FirmyImport, so it has to
        ' be read in the very next statement.
        SQL.AppendLine("SET Zprava=Zprava + CHAR(13) + 'Přiřazeno ' + CAST(@@ROWCOUNT as varchar) + ' firem podle ESID.',Zmeneno=GetDate(),Zmenil=" & Logged)
        SQL.AppendLine("WHERE ID=@IDLogu")
        SQL.AppendLine("-- spáruju podle IČ")
        SQL.AppendLine("UPDATE #FirmyImport ")
        SQL.AppendLine("SET ID=F.ID")
        SQL.AppendLine("FROM #FirmyImport FI")
        ' FI.ID IS NULL limits this pass to rows the ESID pass left unpaired. F.IC<>'' stops empty
        ' IČ values, including NULLs turned into '', from pairing with each other.
        SQL.AppendLine("INNER JOIN Firmy F ON F.IC=FI.IC AND F.IC<>'' AND FI.ID IS NULL")
        SQL.AppendLine("")
        SQL.AppendLine("UPDATE UlohyLogy")
        SQL.AppendLine("SET Zprava=Zprava + CHAR(13) + 'Přiřazeno ' + CAST(@@ROWCOUNT as varchar) + ' firem podle IČ.',Zmeneno=GetDate(),Zmenil=" & Logged)
        SQL.AppendLine("WHERE ID=@IDLogu")
        SQL.AppendLine("")
        SQL.AppendLine("")
        SQL.AppendLine("UPDATE Firmy ")
        ' Nullable import fields use ISNULL(FI.x, F.x), so a NULL in the import keeps the stored
        ' value. IC, DIC and Nazev are always overwritten, and DIC is overwritten even with NULL.
        SQL.AppendLine("SET IC=FI.IC,DIC=FI.DIC,ZkratkaFakulty=ISNULL(FI.CISFAK,F.ZkratkaFakulty),Nazev=FI.Nazev,Telefon1=ISNULL(FI.Telefon1,F.Telefon1),")
        SQL.AppendLine(vbTab & "Telefon2=ISNULL(FI.Telefon2,F.Telefon2),Email=ISNULL(FI.Email,F.Email),Jednatel=ISNULL(FI.Jednatel,F.Jednatel),KontaktOsoba=ISNULL(FI.KontaktOsoba,F.KontaktOsoba),")
        SQL.AppendLine("   Zmenil=" & Logged & ",Zmeneno=GETDATE()")
        SQL.AppendLine("FROM Firmy F")
        SQL.AppendLine("INNER JOIN #FirmyImport FI ON F.ID=FI.ID ")
        ' The WHERE mirrors the SET rules, so Zmenil and Zmeneno change only on a real difference.
        ' For example, a stored Email 'a' with an import NULL does not trigger an update by
        ' itself.
        SQL.AppendLine("WHERE ISNULL(F.IC,'')<>ISNULL(FI.IC,'')")
        SQL.AppendLine(vbTab & "  OR ISNULL(F.DIC,'')<>ISNULL(FI.DIC,'')")
        SQL.AppendLine(vbTab & "  OR (FI.CISFAK IS NOT NULL AND ISNULL(F.ZkratkaFakulty,'')<>ISNULL(FI.CISFAK,''))")
        SQL.AppendLine(vbTab & "  OR F.Nazev<>FI.Nazev")
        SQL.AppendLine(vbTab & "  OR (FI.Telefon1 IS NOT NULL AND ISNULL(F.Telefon1,'')<>ISNULL(FI.Telefon1,''))")
        SQL.AppendLine(vbTab & "  OR (FI.Telefon2 IS NOT NULL AND ISNULL(F.Telefon2,'')<>ISNULL(FI.Telefon2,''))")
        SQL.AppendLine(vbTab & "  OR (FI.Email IS NOT NULL AND ISNULL(F.Email,'')<>ISNULL(FI.Email,''))")
        SQL.AppendLine(vbTab & "  OR (FI.Jednatel IS NOT NULL AND ISNULL(F.Jednatel,'')<>ISNULL(FI.Jednatel,''))")
        SQL.AppendLine(vbTab & "  OR (FI.KontaktOsoba IS NOT NULL AND ISNULL(F.KontaktOsoba,'')<>ISNULL(FI.KontaktOsoba,''))")
        SQL.AppendLine("UPDATE UlohyLogy")
        SQL.AppendLine("SET Zprava=Zprava + CHAR(13) + 'Změněno ' + CAST(@@ROWCOUNT as varchar) + ' firem.',Zmeneno=GetDate(),Zmenil=" & Logged)
        SQL.AppendLine("WHERE ID=@IDLogu")
        SQL.AppendLine(vbTab & "  ")
        SQL.AppendLine("--INSERT INTO Firmy(ESID,IC,DIC,ZkratkaFakulty,Nazev,Telefon1,Telefon2,Email,Jednatel,KontaktOsoba,Zmenil,Zmeneno) ")
        SQL.AppendLine("--SELECT FI.ESID,ISNULL(FI.IC,''),FI.DIC,FI.CISFAK,FI.Nazev,FI.Telefon1,FI.Telefon2,FI.Email,FI.Jednatel,FI.KontaktOsoba,-2,GETDATE()) ")
        SQL.AppendLine("--FROM #FirmyImport FI")
        SQL.AppendLine("--WHERE FI.ID IS NULL")
        SQL.AppendLine("--UPDATE UlohyLogy")
        SQL.AppendLine("--SET Zprava=Zprava + CHAR(13) + 'Vloženo ' + CAST(@@ROWCOUNT as varchar) + ' nových firem.',Zmeneno=GetDate(),Zmenil=" & Logged)
        SQL.AppendLine("--WHERE ID=@IDLogu")
        ' Import rows matched by neither ESID nor IČ stay in #FirmyImport only; this batch adds no
        ' new rows to Firmy.
        RemoteDB.SQL(SQL.ToString, 1200)
    End Sub

    ''' <summary>
    ''' Loguje událost do log tabulky.
    ''' </summary>
    Public Shared Sub AddToSystemLog(Udalost As String, Data As String)
        ' Any exception while building or running the insert is passed to clsLogError.LogError
        ' instead of reaching the caller.
        Try
            Dim SQL As New Text.StringBuilder
            SQL.AppendLine("INSERT INTO LogSystemovy(Udalost, Data, IDTerminaly, Zmenil, Zmeneno) VALUES (")
            SQL.AppendLine(clsSQLDatabase.NotNull(Udalost) & ",")
            SQL.AppendLine(clsSQLDatabase.NotNull(Data) & ",")
            ' Each log row records the current terminal and the logged-in user next to the event
            ' and its data.
            SQL.AppendLine(clsSQLDatabase.NotNull(Jadro.Terminal.ID) & " ,")
            SQL.AppendLine(clsSQLDatabase.NotNull(Logged) & " , GETDATE())")
            mRemoteDB.SQL(SQL.ToString, 0)
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Result of a user check: whether the login was found, whether sign-in succeeded, the user's
    ''' ID, and the Prehashovat flag.
    ''' </summary>
    Public Structure OvereniUzivateleReturn
        Dim LoginNalezen As Boolean
        Dim UspesnePrihlasen As Boolean
        Dim IDUzivatele As Short
        Dim Prehashovat As Boolean
    End Structure


End Class
