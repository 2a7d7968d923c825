' Builds T-SQL text for catering orders, card assignments and one-off orders, and runs it through
' LocalDB for the LOC-prefixed tables or through RemoteDB for the rest, returning DataTables,
' nullable IDs or Nothing. Values are concatenated into the text, mostly via
' clsSQLDatabase.NotNull, and tables in the system catalog are reached by prefixing
' clsPripojeni.ActualSystemCatalog. The two methods that change card lists refresh
' colKartyObjednavek afterwards. SpocitejObjednavkyProKarty works out, for one day, which catering
' order each valid card falls under and writes dated rows to SpocteneObjednavkyKaret, which
' DejObjednavkuStravovaniKarty and DejPrirazeniObjednavekKartam later read back by PlatiOd.
Imports System.Data.SqlClient
Imports System.Text

Imports cz.solrovan.sys
Imports cz.solrovan.common

Partial Public Class StravovaniDB
    Inherits DBBase

#Region "Variables"

#End Region

#Region "Shortcuts"

#End Region

#Region "Properties"

#End Region
#Region "LokalniDB"

    ''' <summary>
    ''' Returns the IDs of local catalog entries whose menu is served on Datum at the given serving
    ''' time, ordered by CisloOkna; returns Nothing instead of an empty table, so callers must test
    ''' for Nothing.
    ''' </summary>
    Friend Shared Function DejLOCKatalogObjednavek(DobaVydeje As clsLOCDobaVydeje, Datum As Date) As DataTable
        Dim SQL As New Text.StringBuilder
        ' The inputs are declared as T-SQL variables at the top of the batch so the WHERE clause
        ' can refer to them by name.
        SQL.AppendLine("DECLARE @Datum DATE =" & clsSQLDatabase.NotNull(Datum))
        SQL.AppendLine("DECLARE @IDDobyVydeje SMALLINT =" & clsSQLDatabase.NotNull(DobaVydeje.ID))
        SQL.AppendLine("")
        SQL.AppendLine("SELECT KO.ID AS ID")
        SQL.AppendLine("FROM LOCKatalogObjednavek KO")
        SQL.AppendLine("INNER JOIN LOCJidelnicky J ON KO.IDLOCJidelnicky=J.ID")
        SQL.AppendLine("WHERE J.DatumVydeje = @Datum AND J.IDLOCDobyVydeje = @IDDobyVydeje")
        SQL.AppendLine("ORDER BY KO.CisloOkna ASC")

        Dim DT As DataTable = LocalDB.SQL(SQL.ToString)

        ' The key on ID lets callers use Rows.Find; it is set before the row count check, though
        ' an empty table is then discarded anyway.
        DT.PrimaryKey = {DT.Columns("ID")}
        If DT.Rows.Count > 0 Then Return DT Else Return Nothing
    End Function

    ''' <summary>
    ''' Returns the distinct serving-time IDs that have at least one catalog entry on Datum; the
    ''' inner join drops serving times whose menus have no catalog row, and Nothing is returned when
    ''' none remain.
    ''' </summary>
    Friend Shared Function DejLOCDobyVydejeObjednavekNaDnes(Datum As Date) As DataTable
        Dim SQL As New Text.StringBuilder
        SQL.AppendLine("DECLARE @Datum DATE = " & clsSQLDatabase.NotNull(Datum))
        SQL.AppendLine("")
        SQL.AppendLine("SELECT DISTINCT J.IDLOCDobyVydeje as ID")
        SQL.AppendLine("FROM LOCJidelnicky J")
        SQL.AppendLine("INNER JOIN LOCKatalogObjednavek KO ON KO.IDLOCJidelnicky = J.ID")
        SQL.AppendLine("WHERE J.DatumVydeje = @Datum")

        ' The empty table created here is replaced by the one LocalDB.SQL returns.
        Dim DT As New DataTable
        DT = LocalDB.SQL(SQL.ToString)

        DT.PrimaryKey = {DT.Columns("ID")}
        If DT.Rows.Count > 0 Then Return DT Else Return Nothing
    End Function

#End Region

#Region "RemoteDB"

    ''' <summary>
    ''' Vrací kolekci objednávek stravování
    ''' </summary>
    Friend Shared Function DejKartyObjednavky(ByVal ObjednavkaStravovani As clsObjednavkaStravovani) As DataTable
        ' Returns every KartyObjednavek row linked to the given catering order; the result can be
        ' an empty table.
        Dim SQL As New Text.StringBuilder
        SQL.AppendLine("DECLARE @IDObjednavkyStravovani INT = " & clsSQLDatabase.NotNull(ObjednavkaStravovani.ID))
        SQL.AppendLine("")
        SQL.AppendLine("SELECT * FROM KartyObjednavek")
        SQL.AppendLine("WHERE IDObjednavkyStravovani = @IDObjednavkyStravovani")

        Return RemoteDB.SQL(SQL.ToString)
    End Function

    Friend Shared Function VytvorNovouObjednavkuStravovani(ByVal ObjednavkaStravovani As clsObjednavkaStravovani) As Integer
        'vložím objednávku z Objednávek
        Dim SQL As Text.StringBuilder
        SQL = New Text.StringBuilder
        ' The statement from colObjednavky.DotazProVytvoreniNoveObjednavky runs first; the
        ' following INSERT reads back the Objednavky row whose ID equals SCOPE_IDENTITY(), so it
        ' relies on that statement inserting into an identity table in the same scope.
        SQL.AppendLine(colObjednavky.DotazProVytvoreniNoveObjednavky)
        SQL.AppendLine(";")

        SQL.AppendLine("INSERT INTO ObjednavkyStravovani ([IDObjednavky], [IDCeniky], [IDTypyObjednavekStravovani], [Zkratka], [BezKaret], [IDTypyKaret],")
        SQL.AppendLine("   [PodleFirmy], [PouzitSeznamKaret], [Zmenil], [Zmeneno])")
        SQL.AppendLine("SELECT ID, " & ObjednavkaStravovani.Cenik.ID & ", " & ObjednavkaStravovani.TypObjednavekStravovani.ID & ", " & clsSQLDatabase.NotNull(ObjednavkaStravovani.Zkratka) & ",")
        ' The new catering order copies ID and Zmenil from the base order and starts with
        ' BezKaret=1, no card type, and both PodleFirmy and PouzitSeznamKaret off, so
        ' SpocitejObjednavkyProKarty assigns it to no card until these are changed.
        SQL.AppendLine("1, NULL, 0, 0, Zmenil, GETDATE()")
        SQL.AppendLine("FROM [" & clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky")
        SQL.AppendLine("WHERE ID=SCOPE_IDENTITY();")
        ' After the second INSERT, SCOPE_IDENTITY() yields the new ObjednavkyStravovani ID, which
        ' becomes the single value of the result.
        SQL.AppendLine("SELECT SCOPE_IDENTITY()")

        ' The batch runs with the Transaction flag set in QueryParams.
        Dim DT As DataTable = RemoteDB.SQL(SQL.ToString, New clsSQLDatabase.QueryParams With {.Transaction = True})

        ' The first column of the first row is the new ID, converted to Integer on return.
        Return DT.Rows(0)(0)
    End Function

    ''' <summary>
    ''' Non-archived means the base order state is not 'A' and the catering order is not cancelled;
    ''' only ID and Zmeneno are returned, highest order number first.
    ''' </summary>
    Friend Shared Function DejNearchivniObjednavkyStravovaniDT() As DataTable
        Dim SQL As New Text.StringBuilder
        SQL.AppendLine("SELECT OS.ID, OS.Zmeneno ")
        SQL.AppendLine("FROM ObjednavkyStravovani OS")
        SQL.AppendLine("INNER JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky O ON O.ID=OS.IDObjednavky ")
        SQL.AppendLine("WHERE O.IDkStavyObjednavky<>'A' AND OS.Zruseno IS NULL")
        SQL.AppendLine("ORDER BY O.Cislo DESC")
        Return RemoteDB.SQL(SQL.ToString)
    End Function

    Friend Shared Function DejObjednavkyStravovaniPlatneVObdobiDT(ByVal Zacatek As Date, ByVal Konec As Date) As DataTable
        Dim SQL As New Text.StringBuilder
        SQL.AppendLine("SELECT OS.ID, OS.Zmeneno ")
        SQL.AppendLine("FROM ObjednavkyStravovani OS")
        SQL.AppendLine("INNER JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky O ON O.ID=OS.IDObjednavky ")
        ' Overlap test: an order qualifies when its end is on or after Zacatek and its start on or
        ' before Konec; a missing end is replaced by Konec and a missing start by Zacatek, so an
        ' open side always passes. Example: an order starting on the 10th with no end, period 1st
        ' to 31st: ISNULL(NULL, 31st) >= 1st and 10th <= 31st, so it is included.
        SQL.AppendLine("WHERE O.IDkStavyObjednavky<>'A' AND ISNULL(O.Konec," & clsSQLDatabase.NotNull(Konec) & ") >=" & clsSQLDatabase.NotNull(Zacatek) & " AND ISNULL(O.Zacatek," & clsSQLDatabase.NotNull(Zacatek) & ") <= " & clsSQLDatabase.NotNull(Konec))
        SQL.AppendLine("   AND OS.Zruseno IS NULL")
        SQL.AppendLine("ORDER BY O.Cislo DESC")
        Return RemoteDB.SQL(SQL.ToString)
    End Function

    Friend Shared Function DejVsechnyObjednavkyStravovaniDT() As DataTable
        Dim SQL As New Text.StringBuilder
        SQL.AppendLine("SELECT OS.ID, OS.Zmeneno ")
        SQL.AppendLine("FROM ObjednavkyStravovani OS")
        ' The LEFT JOIN keeps catering orders without a matching base order; their Zacatek is
        ' NULL, which SQL Server sorts lowest, so they come last in this descending order.
        SQL.AppendLine("LEFT JOIN [" & clsPripojeni.ActualSystemCatalog & "].dbo.Objednavky O ON O.ID=OS.IDObjednavky ")
        SQL.AppendLine("WHERE OS.Zruseno IS NULL")
        SQL.AppendLine("ORDER BY O.Zacatek DESC")
        Return RemoteDB.SQL(SQL.ToString)
    End Function

    ''' <summary>
    ''' Returns the ID of the first catering order built on the given base order; when no row exists
    ''' the function ends without Return and the Integer? result is Nothing.
    ''' </summary>
    Friend Shared Function DejIDObjednavkyStravovaniDleIDObjednavky(ByVal IDObjednavky As Integer) As Integer?
        Dim TabulkaObjednavek As DataTable = RemoteDB.SQL("SELECT ID FROM ObjednavkyStravovani WHERE IDObjednavky=" & IDObjednavky)
        If TabulkaObjednavek.Rows.Count > 0 Then
            Return TabulkaObjednavek.Rows(0)(0)
        End If
    End Function

    ''' <summary>
    ''' Replaces an order's whole card list in one batch: all its KartyObjednavek rows are deleted,
    ''' then one row per card is inserted, stamped with Logged and the current time. An empty
    ''' collection leaves the order with no cards.
    ''' </summary>
    Friend Shared Sub PriradKartyObjednavce(ByVal PrirazovaneKarty As ObjectModel.ObservableCollection(Of clsKarta), ByVal Objednavka As clsObjednavkaStravovani)
        'sestavím SQL kmen
        Dim SQL As Text.StringBuilder
        SQL = New Text.StringBuilder

        SQL.AppendLine("DECLARE @IDObjednavky INT =" & Objednavka.ID)
        SQL.AppendLine("")
        SQL.AppendLine("DELETE FROM KartyObjednavek")
        SQL.AppendLine("WHERE IDObjednavkyStravovani=@IDObjednavky")
        SQL.AppendLine("")

        ' Each card adds its own INSERT statement, so the batch grows with the size of the
        ' collection.
        For Each Karta In PrirazovaneKarty
            SQL.AppendLine("INSERT INTO KartyObjednavek(IDObjednavkyStravovani, IDKarty, Zmenil, Zmeneno)")
            SQL.AppendLine("VALUES (@IDObjednavky, " & Karta.ID & ", " & clsSQLDatabase.NotNull(Logged) & ", GETDATE())")
            SQL.AppendLine("")
        Next
        ' The trailing SELECT returns the whole KartyObjednavek table, not only this order's rows.
        SQL.AppendLine("SELECT * FROM KartyObjednavek")

        Dim DT As DataTable = RemoteDB.SQL(SQL.ToString)

        ' The freshly read full table is handed to the shared collection so it reflects the new
        ' assignment without another query.
        colKartyObjednavek.UpdateSharedTable(DT)
    End Sub

    ''' <summary>
    ''' Removes every card assignment of the order; the shared collection is then refreshed by
    ''' calling UpdateSharedTable without a table, unlike in PriradKartyObjednavce.
    ''' </summary>
    Friend Shared Sub ZrusPrirazeniKaret(ByVal Objednavka As clsObjednavkaStravovani)
        Dim SQL As Text.StringBuilder
        SQL = New Text.StringBuilder

        SQL.AppendLine("DECLARE @IDObjednavky INT =" & Objednavka.ID)
        SQL.AppendLine("")
        SQL.AppendLine("DELETE FROM KartyObjednavek")
        SQL.AppendLine("WHERE IDObjednavkyStravovani=@IDObjednavky")

        RemoteDB.SQL(SQL.ToString)

        colKartyObjednavek.UpdateSharedTable()
    End Sub

    ''' <summary>
    ''' Computes for day Datum which catering order each valid card belongs to. Valid cards go into
    ''' a temp table, then rules run in rising priority, each later UPDATE overwriting earlier
    ''' results: default order, card-type orders, company orders without card type, company orders
    ''' with card type, explicit card lists. Cards left without an order are dropped, and
    ''' SpocteneObjednavkyKaret gets a new or changed row only where the result differs from the
    ''' card's history. Errors are logged and swallowed.
    ''' </summary>
    Friend Shared Sub SpocitejObjednavkyProKarty(ByVal Datum As Date, ByVal DatumDo As Date)
        Try
            Dim Catalog As String = clsPripojeni.ActualSystemCatalog
            Dim SQL As New Text.StringBuilder

            SQL.AppendLine("DECLARE @Den AS DATE = " & clsSQLDatabase.NotNull(Datum))
            ' Logged is embedded as a number and used as Zmenil on every written history row.
            SQL.AppendLine("DECLARE @Logged AS SMALLINT = " & Logged)
            SQL.AppendLine("")

            ' A valid card is not cancelled, not blocked, started on or before @Den, and has
            ' either no end or an end on or after @Den; every card starts with a NULL order.
            SQL.AppendLine("SELECT K.ID AS IDKarty, K.IDTypyKaret, K.IDFirmy, NULL AS IDObjednavkyStravovani")
            SQL.AppendLine("INTO #TmpPlatneKarty")
            SQL.AppendLine("FROM [" & clsPripojeni.ActualSystemCatalog & "].dbo.Karty K")
            SQL.AppendLine("WHERE K.Zruseno IS NULL AND K.Zacatek<=@Den AND ")
            SQL.AppendLine("   ISNULL(K.Konec,CONVERT(DATETIME,'2100-01-01',120)) >= @Den AND K.Blokovano=0")
            SQL.AppendLine("")

            ' When the parameter is not positive no default is applied, so cards that no later
            ' rule matches stay NULL and are removed before the history is written.
            Dim ID_VychoziObjednavka As Integer = clsParametr.Stravovani.VychoziObjednavka.Hodnota
            If ID_VychoziObjednavka > 0 Then
                'naplním Výchozí objednávkou stravování všechny karty
                SQL.AppendLine("UPDATE #TmpPlatneKarty")
                SQL.AppendLine("SET IDObjednavkyStravovani=" & ID_VychoziObjednavka)

            End If
            SQL.AppendLine("")

            'vložím jako objednávky ty, podle typu karty
            SQL.AppendLine("UPDATE #TmpPlatneKarty")
            SQL.AppendLine("SET IDObjednavkyStravovani=K2.IDObjednavky")
            SQL.AppendLine("FROM #TmpPlatneKarty K")
            SQL.AppendLine("INNER JOIN (SELECT MAX(K.IDKarty) AS IDKarty, MAX(OS.ID) AS IDObjednavky")
            SQL.AppendLine("			FROM #TmpPlatneKarty K")
            SQL.AppendLine("			INNER JOIN ObjednavkyStravovani OS ON K.IDTypyKaret=OS.IDTypyKaret")
            SQL.AppendLine("			INNER JOIN [" & Catalog & "].[dbo].Objednavky O ON OS.IDObjednavky=O.ID")
            SQL.AppendLine("			WHERE OS.BezKaret=0 AND OS.PodleFirmy=0 AND OS.PouzitSeznamKaret=0 AND ISNULL(OS.IDTypyKaret,'')<>''")
            SQL.AppendLine("				AND ISNULL(O.Zacatek,CONVERT(DATETIME,'1900-01-01',120))<=@Den AND ISNULL(O.Konec,CONVERT(DATETIME,'2100-01-01',120)) >= @Den")
            SQL.AppendLine("				GROUP BY K.IDKarty) K2 ON K2.IDKarty=K.IDKarty")
            SQL.AppendLine("")

            'vložím jako absolutně první vzývačky ty kde je objednavka podle firmy a zadni typ karet
            SQL.AppendLine("UPDATE #TmpPlatneKarty")
            SQL.AppendLine("SET IDObjednavkyStravovani=K2.IDObjednavky")
            SQL.AppendLine("FROM #TmpPlatneKarty K")
            SQL.AppendLine("INNER JOIN (SELECT MAX(K.IDKarty) AS IDKarty, MAX(OS.ID) AS IDObjednavky")
            SQL.AppendLine("			FROM #TmpPlatneKarty K")
            SQL.AppendLine("			INNER JOIN [" & Catalog & "].[dbo].Objednavky O ON K.IDFirmy=O.IDFirmy")
            SQL.AppendLine("			INNER JOIN ObjednavkyStravovani OS ON O.ID=OS.IDObjednavky")
            SQL.AppendLine("			WHERE OS.BezKaret=0 AND OS.PodleFirmy=1 AND OS.PouzitSeznamKaret=0 AND OS.IDTypyKaret IS NULL")
            SQL.AppendLine("				AND ISNULL(O.Zacatek,CONVERT(DATETIME,'1900-01-01',120))<=@Den AND ISNULL(O.Konec,CONVERT(DATETIME,'2100-01-01',120)) >= @Den	")
            SQL.AppendLine("			GROUP BY K.IDKarty) K2 ON K2.IDKarty=K.IDKarty")


            SQL.AppendLine("")

            ' Company orders limited to the card's own type run next, so they override a general
            ' company order for cards of that type.
            SQL.AppendLine("UPDATE #TmpPlatneKarty")
            SQL.AppendLine("SET IDObjednavkyStravovani=K2.IDObjednavky")
            SQL.AppendLine("FROM #TmpPlatneKarty K")
            SQL.AppendLine("INNER JOIN (SELECT MAX(K.IDKarty) AS IDKarty, MAX(OS.ID) AS IDObjednavky")
            SQL.AppendLine("			FROM #TmpPlatneKarty K")
            SQL.AppendLine("			INNER JOIN [" & Catalog & "].[dbo].Objednavky O ON K.IDFirmy=O.IDFirmy")
            SQL.AppendLine("			INNER JOIN ObjednavkyStravovani OS ON O.ID=OS.IDObjednavky AND K.IDTypyKaret=OS.IDTypyKaret")
            SQL.AppendLine("			WHERE OS.BezKaret=0 AND OS.PodleFirmy=1 AND OS.PouzitSeznamKaret=0 AND ISNULL(OS.IDTypyKaret,'') <> ''")
            SQL.AppendLine("				AND ISNULL(O.Zacatek,CONVERT(DATETIME,'1900-01-01',120))<=@Den AND ISNULL(O.Konec,CONVERT(DATETIME,'2100-01-01',120)) >= @Den	")
            SQL.AppendLine("			GROUP BY K.IDKarty) K2 ON K2.IDKarty=K.IDKarty")
            SQL.AppendLine("")

            'a vkládám objednávky podle seznamu karet pro objednávku
            SQL.AppendLine("UPDATE #TmpPlatneKarty")
            SQL.AppendLine("SET IDObjednavkyStravovani=OS.ID")
            SQL.AppendLine("FROM #TmpPlatneKarty K")
            SQL.AppendLine("INNER JOIN (SELECT IDKarty AS IDKarty, IDObjednavkyStravovani AS IDObjednavkyStravovani")
            SQL.AppendLine("			FROM KartyObjednavek")
            SQL.AppendLine("			) KO ON KO.IDKarty=K.IDKarty")
            SQL.AppendLine("INNER JOIN ObjednavkyStravovani OS ON KO.IDObjednavkyStravovani=OS.ID")
            SQL.AppendLine("INNER JOIN [" & Catalog & "].[dbo].Objednavky O ON OS.IDObjednavky=O.ID")
            ' Unlike the other rules, PodleFirmy is not tested here, so a list order applies
            ' whether or not it is also marked by company.
            SQL.AppendLine("WHERE OS.BezKaret=0 AND OS.PouzitSeznamKaret=1")
            SQL.AppendLine("	AND ISNULL(O.Zacatek,CONVERT(DATETIME,'1900-01-01',120))<=@Den AND ISNULL(O.Konec,CONVERT(DATETIME,'2100-01-01',120)) >= @Den")
            SQL.AppendLine("")

            ' Cards with no order are removed so the history steps below neither write nor change
            ' rows for them.
            SQL.AppendLine("DELETE FROM #TmpPlatneKarty")
            SQL.AppendLine("WHERE IDObjednavkyStravovani IS NULL")
            SQL.AppendLine("")

            ' A history row already dated @Den (zero days apart) with a different order is
            ' rewritten in place, so one card never gets two rows for the same day from this step.
            SQL.AppendLine("UPDATE SOK")
            SQL.AppendLine("SET SOK.Zmeneno=GETDATE(), SOK.Zmenil=@Logged, SOK.IDObjednavkyStravovani=K.IDObjednavkyStravovani")
            SQL.AppendLine("FROM SpocteneObjednavkyKaret SOK")
            SQL.AppendLine("INNER JOIN #TmpPlatneKarty K ON K.IDKarty=SOK.IDKarty")
            SQL.AppendLine("WHERE DATEDIFF(d,SOK.PlatiOd,@Den)=0 AND SOK.IDObjednavkyStravovani<>K.IDObjednavkyStravovani")
            SQL.AppendLine("")
            SQL.AppendLine(";WITH KartyGroupped AS (")
            ' rn=1 selects each card's latest history row dated on or before @Den.
            SQL.AppendLine("				SELECT SOK1.IDKarty, SOK1.IDObjednavkyStravovani, ROW_NUMBER() OVER (PARTITION BY SOK1.IDKarty ORDER BY SOK1.PlatiOd DESC) rn")
            SQL.AppendLine("				FROM SpocteneObjednavkyKaret SOK1")
            SQL.AppendLine("				WHERE SOK1.PlatiOd <= @Den ")
            SQL.AppendLine("			)")
            SQL.AppendLine("")
            ' A new row dated @Den is inserted only when that latest order differs, so repeated
            ' runs with an unchanged result add nothing. Example: a card holding order 7 from the
            ' 1st, run for the 5th with result 9, gets (9, 5th); a second run for the 5th finds 9
            ' already latest and inserts nothing.
            SQL.AppendLine("INSERT INTO SpocteneObjednavkyKaret")
            SQL.AppendLine("SELECT K.IDKarty, K.IDObjednavkyStravovani, @Den AS PlatiOd, @Logged AS Zmenil, GETDATE() AS Zmeneno")
            SQL.AppendLine("FROM #TmpPlatneKarty K")
            SQL.AppendLine("INNER JOIN (SELECT * ")
            SQL.AppendLine("			FROM KartyGroupped ")
            SQL.AppendLine("			WHERE rn=1")
            SQL.AppendLine("			) KG ON KG.IDKarty=K.IDKarty")
            SQL.AppendLine("WHERE KG.IDObjednavkyStravovani<>K.IDObjednavkyStravovani")
            SQL.AppendLine("")
            ' Cards with no history row at any date get their first row; a card whose only rows
            ' are dated after @Den is skipped both here and by the previous insert.
            SQL.AppendLine("INSERT INTO SpocteneObjednavkyKaret")
            SQL.AppendLine("SELECT K.IDKarty, K.IDObjednavkyStravovani, @Den AS PlatiOd, @Logged AS Zmenil, GETDATE() AS Zmeneno")
            SQL.AppendLine("FROM #TmpPlatneKarty K")
            SQL.AppendLine("WHERE NOT EXISTS (	SELECT SOK.IDKarty")
            SQL.AppendLine("					FROM SpocteneObjednavkyKaret SOK")
            SQL.AppendLine("					WHERE SOK.IDKarty=K.IDKarty)")
            SQL.AppendLine("")
            SQL.AppendLine("GO")
            SQL.AppendLine("")
            SQL.AppendLine("DROP TABLE #TmpPlatneKarty")

            RemoteDB.SQL(SQL.ToString)
        Catch ex As Exception
            ' The exception is only logged; the method returns normally, so the caller gets no
            ' sign that the recomputation failed.
            clsLogError.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks for a card from KartaIDs that already sits on the card list of another catering order
    ''' whose validity overlaps Zacatek to Konec, and returns at most one row with the card number
    ''' and order number. Any exception is logged and Nothing is returned.
    ''' </summary>
    Friend Shared Function DejPrirazeniKarty(ByVal KartaIDs As String, Zacatek As Date?, Konec As Date?, ObjednavkaStravovani As clsObjednavkaStravovani) As DataTable
        Try
            Dim SQL As New Text.StringBuilder

            If Zacatek.HasValue Then
                SQL.AppendLine("DECLARE @Zacatek DATE = " & clsSQLDatabase.NotNull(Zacatek))
            End If

            If Konec.HasValue Then
                SQL.AppendLine("DECLARE @Konec DATE = " & clsSQLDatabase.NotNull(Konec))
            End If

            SQL.AppendLine("DECLARE @IDObjednavkyStravovani INT = " & clsSQLDatabase.NotNull(ObjednavkaStravovani.ID))
            SQL.AppendLine("")
            SQL.AppendLine("SELECT TOP(1) K.CisloKarty, O.Cislo")
            SQL.AppendLine("FROM KartyObjednavek KO")
            SQL.AppendLine("INNER JOIN ObjednavkyStravovani OS ON OS.ID=KO.IDObjednavkyStravovani")
            SQL.AppendLine("INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Objednavky O ON O.ID=OS.IDObjednavky")
            SQL.AppendLine("INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Karty K ON K.ID=KO.IDKarty")
            SQL.AppendLine("WHERE")
            ' Every condition line ends with AND, so the card-list condition appended last closes
            ' the WHERE clause.
            SQL.AppendLine("KO.IDObjednavkyStravovani <> @IDObjednavkyStravovani AND")
            If Konec.HasValue Then
                SQL.AppendLine("ISNULL(O.Zacatek,CONVERT(DATETIME,'1900-01-01',120))<=@Konec AND")
            Else
                ' Without Konec, only orders that have not ended by now count, a missing end being
                ' treated as open.
                SQL.AppendLine("ISNULL(O.Konec, CONVERT(DATETIME,'2222-01-01',120)) >=GETDATE() AND")
            End If
            ' Without Zacatek, order ends are not bounded from below.
            If Zacatek.HasValue Then
                SQL.AppendLine("ISNULL(O.Konec, CONVERT(DATETIME,'2222-01-01',120))>=@Zacatek AND")
            End If
            'seznam ID karet připouští pouze celá čísla
            Dim SeznamIDKaret As String = String.Join(",", KartaIDs.Split(","c).Select(Function(IDKarty) CInt(IDKarty.Trim).ToString))
            SQL.AppendLine("OS.PouzitSeznamKaret=1 AND KO.IDKarty IN (" & SeznamIDKaret & ")")
            Return RemoteDB.SQL(SQL.ToString)
        Catch ex As Exception
            clsLogError.LogError(ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Lists the whole card assignment history with client, card type and order abbreviation; the
    ''' temp table holds, per card, the latest PlatiOd not after now. Errors are logged and Nothing
    ''' is returned.
    ''' </summary>
    Friend Shared Function DejPrirazeniObjednavekKartam() As DataTable
        Try
            Dim SQL As New Text.StringBuilder

            SQL.AppendLine("SELECT IDKarty, MAX(PlatiOd) as Aktualni")
            SQL.AppendLine("INTO #TmpNajnovejsi")
            SQL.AppendLine("FROM SpocteneObjednavkyKaret SOK")
            SQL.AppendLine("WHERE PlatiOd <= CONVERT(datetime, GETDATE(), 120)")
            SQL.AppendLine("GROUP BY IDKarty")
            SQL.AppendLine("")

            ' Card type 0 is shown as 'E' instead of a looked-up abbreviation; Klient shows the
            ' client's name when the card has a client, otherwise the company name.
            SQL.AppendLine("SELECT K.CisloKarty, (CASE K.IDTypyKaret WHEN 0 THEN 'E' ELSE TK.Zkratka END) AS TypKarty, CASE WHEN KL.ID IS NULL THEN F.Nazev ELSE KL.Jmeno + ' ' + KL.Prijmeni END AS Klient, OS.Zkratka, SOK.PlatiOd, O.SrazetZeMzdy, (CASE WHEN NAJ.Aktualni IS NULL THEN 0 ELSE 1 END) AS Aktualni")
            SQL.AppendLine("FROM SpocteneObjednavkyKaret SOK")
            SQL.AppendLine("INNER JOIN ObjednavkyStravovani OS ON OS.ID=SOK.IDObjednavkyStravovani")
            SQL.AppendLine("INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Objednavky O ON O.ID=OS.IDObjednavky")
            SQL.AppendLine("INNER JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Karty K ON K.ID=SOK.IDKarty")
            SQL.AppendLine("LEFT JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.TypyKaret TK ON TK.ID=K.IDTypyKaret")
            SQL.AppendLine("LEFT JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Klienti KL ON KL.ID=K.IDKlienti")
            SQL.AppendLine("LEFT JOIN " & clsPripojeni.ActualSystemCatalog & ".dbo.Firmy F ON F.ID=K.IDFirmy")
            ' Only the history row matching the card's latest PlatiOd joins here, giving Aktualni
            ' 1; all older and future rows get 0 and sort after the current ones.
            SQL.AppendLine("LEFT JOIN  #TmpNajnovejsi AS NAJ ON SOK.IDKarty=NAJ.IDKarty AND SOK.PlatiOd = NAJ.Aktualni")
            SQL.AppendLine("ORDER BY NAJ.Aktualni DESC, PlatiOd DESC, SOK.IDObjednavkyStravovani")
            SQL.AppendLine("")
            SQL.AppendLine("DROP TABLE #TmpNajnovejsi")

            Return RemoteDB.SQL(SQL.ToString)
        Catch ex As Exception
            clsLogError.LogError(ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' The card's current catering order is the one in its newest history row dated no later than
    ''' now; Nothing when no such row exists.
    ''' </summary>
    Friend Shared Function DejObjednavkuStravovaniKarty(ByVal pKarta As clsKarta) As Integer?
        Dim SQL As New Text.StringBuilder
        SQL.AppendLine("DECLARE @IDKarty as INT = " & clsSQLDatabase.NotNull(pKarta.ID))
        SQL.AppendLine("")
        SQL.AppendLine("SELECT TOP 1 IDObjednavkyStravovani, PlatiOd")
        SQL.AppendLine("FROM SpocteneObjednavkyKaret")
        SQL.AppendLine("WHERE IDKarty=@IDKarty AND PlatiOD <= GETDATE()")
        SQL.AppendLine("ORDER BY PlatiOd DESC")
        SQL.AppendLine("")

        Dim DT As DataTable = RemoteDB.SQL(SQL.ToString)
        If DT.Rows.Count > 0 Then
            Return DT.Rows(0)(0)
        End If
    End Function
#End Region

#Region "LocalDB"

    ''' <summary>
    ''' Local counterpart reads LOCSpocteneObjednavkyKaret with no date filter or ordering and
    ''' returns the first row's order, or Nothing when the card has no row.
    ''' </summary>
    Friend Shared Function DejIDObjednavkyStravovani(Karta As clsLOCKarta) As Integer?
        Dim TabulkaObjednavkyProKartu As DataTable = LocalDB.SQL("SELECT IDLOCObjednavkyStravovani FROM LOCSpocteneObjednavkyKaret WHERE IDLOCKarty=" & clsSQLDatabase.NotNull(Karta.ID))
        If TabulkaObjednavkyProKartu.Rows.Count > 0 Then
            Return TabulkaObjednavkyProKartu.Rows(0)(0)
        End If
    End Function

#Region "Jednorázový formulář"

    ''' <summary>
    ''' Returns the non-cancelled one-off orders for one catalog entry, keyed by ID; an empty table
    ''' is returned as is, unlike the local catalog queries, which return Nothing.
    ''' </summary>
    Friend Shared Function DejObjednavkyJednorazove(pKatalog As clsKatalogObjednavek) As DataTable
        Dim SQL As New Text.StringBuilder
        SQL.AppendLine("DECLARE @IDKatalog as INT = " & clsSQLDatabase.NotNull(pKatalog.ID))
        SQL.AppendLine("")
        SQL.AppendLine("SELECT * FROM ObjednavkyJednorazove")
        SQL.AppendLine("WHERE IDKatalogObjednavek = @IDKatalog AND Zruseno IS NULL")

        Dim DT As DataTable = RemoteDB.SQL(SQL.ToString)
        DT.PrimaryKey = {DT.Columns("ID")}
        Return DT
    End Function

    ''' <summary>
    ''' Returns ID and Zmeneno of the client's non-cancelled one-off orders whose catalog entry
    ''' belongs to a menu served on pDen; the nested join narrows catalog entries to that date
    ''' first.
    ''' </summary>
    Friend Shared Function DejObjednavkyJednorazoveKlientaNaDen(ByVal pKlient As clsKlient, ByVal pDen As Date) As DataTable
        Dim SQL As New Text.StringBuilder

        SQL.AppendLine("DECLARE @Datum AS DATE = " & clsSQLDatabase.NotNull(pDen))
        SQL.AppendLine("DECLARE @IDKlienta as INT  = " & clsSQLDatabase.NotNull(pKlient.ID))
        SQL.AppendLine("")

        SQL.AppendLine("SELECT OJ.ID, OJ.Zmeneno FROM ObjednavkyJednorazove AS OJ")
        SQL.AppendLine("INNER JOIN (SELECT KO.ID FROM KatalogObjednavek AS KO")
        SQL.AppendLine("INNER JOIN Jidelnicky AS J ON KO.IDJidelnicky = J.ID")
        SQL.AppendLine("WHERE J.DatumVydeje = @Datum) AS KOJ ON OJ.IDKatalogObjednavek = KOJ.ID")
        SQL.AppendLine("WHERE OJ.IDKlienti = @IDKlienta AND OJ.Zruseno IS NULL")
        SQL.AppendLine("")

        Dim DT As DataTable = RemoteDB.SQL(SQL.ToString)

        DT.PrimaryKey = {DT.Columns("ID")}
        Return DT
    End Function

#End Region

#End Region


End Class
