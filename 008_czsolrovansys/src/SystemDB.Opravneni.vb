Imports cz.solrovan.common
Imports System.Collections.ObjectModel

Partial Class SystemDB
    Inherits DBBase

    ''' <summary>
    ''' Vraci objednavku ke karte (zatím jenom popis)
    ''' </summary>
    ''' <param name="Karta">Karta, ke které hledám objednávku</param>
    ''' <returns>Objednávka stravování ke kartě</returns>
    Public Shared Function DejNazevObjednavkyStravovaniKuKarte(Karta As clsKarta) As String
        ' The order is looked up only when the Stravovani module is installed; otherwise the
        ' result is an empty string. The module name is passed with its single quotes.
        If colModuly.DejInstalovaneModulyPodleDLL("'Stravovani'").Count > 0 Then
            Dim sCommand As New System.Text.StringBuilder
            Dim sCatalog As String = clsPripojeni.StravovaniCatalog
            sCommand.AppendLine("DECLARE @IDKarty as INT = " & clsSQLDatabase.NotNull(Karta.ID))
            sCommand.AppendLine("")
            sCommand.AppendLine("SELECT ISNULL(O.Popis, '') as Popis ")
            ' The two card order tables are read from the catalog named in
            ' clsPripojeni.StravovaniCatalog, while Objednavky in the third join resolves in the
            ' connection's current database.
            sCommand.AppendLine("FROM " & sCatalog & ".dbo.SpocteneObjednavkyKaret SOK")
            sCommand.AppendLine("INNER JOIN " & sCatalog & ".dbo.ObjednavkyStravovani OS ON SOK.IDObjednavkyStravovani = OS.ID")
            sCommand.AppendLine("INNER JOIN Objednavky O ON O.ID = OS.IDObjednavky")
            sCommand.AppendLine("WHERE SOK.IDKarty = @IDKarty AND SOK.PlatiOd <= GETDATE()")
            ' Newest first, so row 0 is the order valid now. Orders whose PlatiOd is still in the
            ' future are excluded above.
            sCommand.AppendLine("ORDER BY SOK.PlatiOd DESC")
            sCommand.AppendLine("")

            Dim dt As DataTable = RemoteDB.SQL(sCommand.ToString())
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0).Item("Popis").ToString
            Else
                ' A card with no current order gives an empty string, the same as when the module
                ' is missing.
                Return ""
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Nastaví skupině uživatelů konkrétní oprávnění podle zadané hodnoty. Pokud dané oprávnění existuje, ale má jinou hodnotu, upaví ho. Pokud neexistuje, vytvoří ho.
    ''' </summary>
    ''' <param name="Skupina">Skupina uživatelů, jíž se oprávnění nasteví</param>
    ''' <param name="Pravo">Právo, na jehož potenciální existenci se mají oprávnění podívat</param>
    ''' <param name="Hodnota">Hodnota práva, na niž se nastaví (NEBO NA NĚJ upraví)</param>
    ''' <remarks>Volá se z frmUzivatele.SaveRow když se ukládaný objekt změní a nebo se vytvoří nový</remarks>
    Friend Shared Sub NastavOpravneni(ByVal Skupina As clsUzivateleSkupina, ByVal Pravo As clsPravo, ByVal Hodnota As Boolean)
        Dim sPrikaz As New Text.StringBuilder
        ' IDs are declared SMALLINT, so they must fit the range -32768 to 32767.
        sPrikaz.AppendLine("DECLARE @IDSkupiny SMALLINT = " & clsSQLDatabase.NotNull(Skupina.ID))
        sPrikaz.AppendLine("DECLARE @IDPrava SMALLINT = " & clsSQLDatabase.NotNull(Pravo.ID))
        sPrikaz.AppendLine("DECLARE @Hodnota BIT = " & If(Hodnota, "1", "0"))
        sPrikaz.AppendLine("DECLARE @PuvodniHodnota as BIT")
        sPrikaz.AppendLine("DECLARE @ID INT")
        ' If no row matches, @ID stays NULL and the insert branch runs. If several rows match,
        ' T-SQL assigns the values of the last row read.
        sPrikaz.AppendLine("SELECT @ID=ID, @PuvodniHodnota=Hodnota FROM Opravneni WHERE IDUzivateleSkupiny=@IDSkupiny AND IDPrava=@IDPrava")
        sPrikaz.AppendLine("IF (@ID IS NULL)")
        sPrikaz.AppendLine("BEGIN")
        sPrikaz.AppendLine("   INSERT INTO Opravneni (IDUzivateleSkupiny, IDPrava, Hodnota, Zmenil, Zmeneno)")
        sPrikaz.AppendLine("   VALUES (@IDSkupiny, @IDPrava, @Hodnota, " & Logged & ",GetDate())")
        ' SCOPE_IDENTITY supplies the new row's ID so the reload below finds the inserted record.
        sPrikaz.AppendLine("   SET @ID=SCOPE_IDENTITY()")
        sPrikaz.AppendLine("END ELSE IF (@PuvodniHodnota<>@Hodnota)")
        sPrikaz.AppendLine("   UPDATE Opravneni SET Hodnota=@Hodnota, Zmenil=" & Logged & ", Zmeneno=GetDate() WHERE ID=@ID")
        sPrikaz.AppendLine("ELSE")
        ' When the stored value already equals the new one, RETURN ends the batch before the
        ' reload select. No rows come back and the shared clsOpravneni table is left untouched.
        sPrikaz.AppendLine("   RETURN")
        ' Only the one inserted or updated row is reloaded and merged into the shared table.
        sPrikaz.AppendLine(colOpravneni.LoadCommandForAllMembers & " AND ID=@ID")
        Dim DT As DataTable = mRemoteDB.SQL(sPrikaz.ToString)
        If DT?.Rows.Count > 0 Then
            colOpravneni.UpdateSharedTable(DT)
        End If
    End Sub

    ''' <summary>
    ''' Nastaví uživateli specifické oprávnění podle zadané hodnoty. Pokud dané oprávnění existuje, ale má jinou hodnotu, upaví ho. Pokud neexistuje, vytvoří ho.
    ''' </summary>
    ''' <param name="Uzivatel">Uživatel, jemuž se oprávnění nasteví</param>
    ''' <param name="Pravo">Právo, na jehož potenciální existenci se mají oprávnění podívat</param>
    ''' <param name="Hodnota">Hodnota práva, na niž se nastaví (NEBO NA NĚJ upraví)</param>
    ''' <remarks>Volá se z frmUzivatele.SaveRow když se ukládaný objekt změní a nebo se vytvoří nový</remarks>
    Friend Shared Sub NastavOpravneni(ByVal Uzivatel As clsUzivatel, ByVal Pravo As clsPravo, ByVal Hodnota As Boolean)
        Dim sPrikaz As New Text.StringBuilder
        sPrikaz.AppendLine("DECLARE @IDUzivatele SMALLINT = " & clsSQLDatabase.NotNull(Uzivatel.ID))
        ' Uzivatel.UzivateleSkupina must be set, because its ID is read here.
        sPrikaz.AppendLine("DECLARE @IDSkupiny SMALLINT = " & clsSQLDatabase.NotNull(Uzivatel.UzivateleSkupina.ID))
        sPrikaz.AppendLine("DECLARE @IDPrava SMALLINT = " & clsSQLDatabase.NotNull(Pravo.ID))
        sPrikaz.AppendLine("DECLARE @Hodnota BIT = " & If(Hodnota, "1", "0"))
        sPrikaz.AppendLine("DECLARE @PuvodniHodnota as BIT")
        sPrikaz.AppendLine("DECLARE @ID INT")
        sPrikaz.AppendLine("SELECT @ID=ID, @PuvodniHodnota=Hodnota FROM Opravneni WHERE IDUzivatele=@IDUzivatele AND IDPrava=@IDPrava")
        sPrikaz.AppendLine("IF (@ID IS NULL)")
        sPrikaz.AppendLine("BEGIN")
        sPrikaz.AppendLine("   INSERT INTO Opravneni (IDUzivatele, IDPrava, Hodnota, Zmenil, Zmeneno)")
        sPrikaz.AppendLine("   VALUES (@IDUzivatele, @IDPrava, @Hodnota, " & Logged & ",GetDate())")
        sPrikaz.AppendLine("   SET @ID=SCOPE_IDENTITY()")
        sPrikaz.AppendLine("END ELSE IF (@PuvodniHodnota<>@Hodnota)")
        sPrikaz.AppendLine("   UPDATE Opravneni SET Hodnota=@Hodnota, Zmenil=" & Logged & ", Zmeneno=GetDate() WHERE ID=@ID")
        sPrikaz.AppendLine("ELSE")
        sPrikaz.AppendLine("   RETURN")
        sPrikaz.AppendLine(colOpravneni.LoadCommandForAllMembers & " AND ID=@ID")
        Dim DT As DataTable = mRemoteDB.SQL(sPrikaz.ToString)
        If DT?.Rows.Count > 0 Then
            colOpravneni.UpdateSharedTable(DT)
        End If
    End Sub

    ''' <summary>
    ''' Smaže oprávnění daného uživatele
    ''' </summary>
    ''' <param name="ID">ID smazaného oprávnění</param>
    ''' <remarks>Volá se z frmUzivatele.Form_FormChanging při smazání oprávnění uživatelem</remarks>
    Friend Shared Sub SmazOpravneni(ID As Integer)
        ' Only the database row is removed; the shared clsOpravneni table is not changed here.
        RemoteDB.SQL("DELETE FROM Opravneni WHERE ID=" & clsSQLDatabase.NotNull(ID))
    End Sub

    ''' <summary>
    ''' Načte jen IDPrava oprávnění (jinak je nastavit nelze)
    ''' </summary>
    ''' <param name="Uzivatel">Uzivatel, jehož práva se mají načíst</param>
    ''' <remarks>Volá se z konstruktoru objektu clsUzivatel</remarks>
    Friend Shared Function OpravneniUzivatele(Uzivatel As clsUzivatel) As DataTable
        Dim sCommand As New System.Text.StringBuilder
        sCommand.AppendLine("DECLARE @IDUzivatele SMALLINT = " & clsSQLDatabase.NotNull(Uzivatel.ID))
        sCommand.AppendLine("SELECT ISNULL(S.IDPrava, U.IDPrava) as IDPrava")
        sCommand.AppendLine("FROM (" & vbTab)
        sCommand.AppendLine(vbTab & "SELECT DISTINCT IDPrava, Hodnota as HodnotaSkupina")
        sCommand.AppendLine(vbTab & "FROM Uzivatele U")
        sCommand.AppendLine(vbTab & "INNER JOIN Opravneni O ON O.IDUzivateleSkupiny=U.IDUzivateleSkupiny ")
        ' Group rows with Hodnota 0 are dropped here, so a group denial adds nothing and only the
        ' user's own row can grant that right.
        sCommand.AppendLine(vbTab & "WHERE U.ID=@IDUzivatele AND Hodnota=1) S")
        sCommand.AppendLine("FULL JOIN (")
        ' MIN over the user's rows means that when one user holds both 0 and 1 for the same right,
        ' 0 decides.
        sCommand.AppendLine(vbTab & "SELECT IDPrava, CAST(MIN(CAST(Hodnota as INT)) as BIT) as HodnotaUzivatel")
        sCommand.AppendLine(vbTab & "FROM Opravneni O")
        sCommand.AppendLine(vbTab & "WHERE O.IDUzivatele=@IDUzivatele ")
        sCommand.AppendLine(vbTab & "GROUP BY IDPrava) U ON U.IDPrava=S.IDPrava ")
        ' The user's own value wins over the group's. A right is returned when the user's value is
        ' 1, or when the user has no row and the group grants it. Example: the group grants right
        ' 5 but the user has Hodnota 0 for it, so ISNULL(0, 1) = 0 and right 5 is left out. A user
        ' row with 1 for right 7 includes it even when there is no group row.
        sCommand.AppendLine("WHERE  ISNULL(HodnotaUzivatel, HodnotaSkupina)=1")

        Return RemoteDB.SQL(sCommand.ToString())
    End Function

    ''' <summary>
    ''' Nastaví oprávnění k danému provozu. Pokud už nějaký záznam z výsledku je zaznamenán, nastaví mu hodnotu "Oprávněn" na Nastavit. Pokud ne, vytvoří podle něj nový záznam.
    ''' </summary>
    ''' <param name="Skupina">Skupina uživatelů, jíž se oprávnění nasteví</param>
    ''' <param name="Provoz">Provoz, k němuž se oprávnění nastaví</param>
    ''' <param name="TypPrava">Hodnota práva, na niž se nastaví (NEBO NA NĚJ upraví)</param>
    ''' <remarks>Volá se z frmUzivatele.SaveRow když se ukládaný objekt změní a nebo se vytvoří nový. Nastaví i IDprovozu, kterily maji naddany</remarks>
    Friend Shared Sub NastavOpravneniKProvozu(Skupina As clsUzivateleSkupina, Provoz As clsProvoz, TypPrava As TypyOpravneni)
        'Provozy, k nimž se bude oprávnění nastavovat
        Dim IDProvozy As New ObservableCollection(Of Integer)
        PridejIDProvozu(IDProvozy, Provoz)
        ' PridejIDProvozu must put at least one ID in the list. An empty list produces IN (),
        ' which SQL Server rejects.
        Dim sIDProvozu As String = String.Join(",", IDProvozy.ToArray)

        Dim sPrikaz As New Text.StringBuilder
        sPrikaz.AppendLine("DECLARE @IDSkupiny SMALLINT = " & clsSQLDatabase.NotNull(Skupina.ID))
        ' The variable is char(1), so only the first character of the code from DejIDTypuOpravneni
        ' is kept.
        sPrikaz.AppendLine("DECLARE @Opravneni char(1) = " & clsSQLDatabase.NotNull(DejIDTypuOpravneni(TypPrava)))
        sPrikaz.AppendLine("DECLARE @ExistujiciOpravneni TABLE(ID smallint, IDProvozy smallint)")
        sPrikaz.AppendLine("DECLARE @ZmenenaOpravneni TABLE(ID smallint)")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("INSERT @ExistujiciOpravneni")
        sPrikaz.AppendLine("SELECT ID, MIN(IDProvozy)")
        sPrikaz.AppendLine("FROM OpravneniProvozy")
        sPrikaz.AppendLine("WHERE IDProvozy IN (" & sIDProvozu & ") AND IDUzivateleSkupiny=@IDSkupiny")
        ' Grouping by both ID and IDProvozy yields one row per existing record, so MIN simply
        ' returns that record's IDProvozy.
        sPrikaz.AppendLine("GROUP BY ID, IDProvozy")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("UPDATE OpravneniProvozy")
        sPrikaz.AppendLine("SET IDkTypyOpravneni=@Opravneni, Zmenil=" & Logged & ", Zmeneno=GETDATE()")
        sPrikaz.AppendLine("OUTPUT inserted.ID INTO @ZmenenaOpravneni")
        ' Rows that already carry the requested type are skipped. Their Zmenil and Zmeneno stay as
        ' they were, and they are not reloaded.
        sPrikaz.AppendLine("WHERE ID IN (SELECT ID FROM @ExistujiciOpravneni) AND IDkTypyOpravneni<>@Opravneni")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("INSERT INTO OpravneniProvozy")
        sPrikaz.AppendLine("(IDUzivateleSkupiny, IDProvozy, IDkTypyOpravneni, Zmenil, Zmeneno)")
        sPrikaz.AppendLine("OUTPUT inserted.ID INTO @ZmenenaOpravneni")
        sPrikaz.AppendLine("SELECT @IDSkupiny, ID, @Opravneni, " & Logged & ", GETDATE()")
        sPrikaz.AppendLine("FROM Provozy")
        ' A new row is inserted only for sites that still have no record for this group and are
        ' not cancelled. Existing rows of cancelled sites are still updated above.
        sPrikaz.AppendLine("WHERE ID IN (" & sIDProvozu & ") AND ID NOT IN (SELECT IDProvozy FROM @ExistujiciOpravneni) AND Zruseno IS NULL")
        sPrikaz.AppendLine("")
        ' Only rows changed or inserted by this batch are reloaded. When nothing changed, the
        ' select returns no rows and the shared table is not touched.
        sPrikaz.AppendLine(colOpravneniProvozy.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @ZmenenaOpravneni)")
        Dim DT As DataTable = mRemoteDB.SQL(sPrikaz.ToString)
        If DT?.Rows.Count > 0 Then
            colOpravneniProvozy.UpdateSharedTable(DT)
        End If
    End Sub

    ''' <summary>
    ''' Nastaví oprávnění k danému provozu. Pokud už nějaký záznam z výsledku je zaznamenán, nastaví mu hodnotu "Oprávněn" na Nastavit. Pokud ne, vytvoří podle něj nový záznam.
    ''' </summary>
    ''' <param name="Uzivatel">Uživatel, jemuž se oprávnění nasteví</param>
    ''' <param name="Provoz">Provoz, k němuž se oprávnění nastaví</param>
    ''' <param name="TypPrava">Hodnota práva, na niž se nastaví (NEBO NA NĚJ upraví)</param>
    ''' <remarks>Volá se z frmUzivatele.SaveRow když se ukládaný objekt změní a nebo se vytvoří nový. Nastaví i IDprovozu, kterily maji naddany</remarks>
    Friend Shared Sub NastavOpravneniKProvozu(ByVal Uzivatel As clsUzivatel, ByVal Provoz As clsProvoz, ByVal TypPrava As TypyOpravneni)
        'Provozy, k nimž se bude oprávnění nastavovat
        Dim IDProvozy As New ObservableCollection(Of Integer)
        PridejIDProvozu(IDProvozy, Provoz)
        Dim sIDProvozu As String = String.Join(",", IDProvozy.ToArray)

        Dim sPrikaz As New Text.StringBuilder
        sPrikaz.AppendLine("DECLARE @IDUzivatele SMALLINT = " & clsSQLDatabase.NotNull(Uzivatel.ID))
        sPrikaz.AppendLine("DECLARE @Opravneni char(1) = " & clsSQLDatabase.NotNull(DejIDTypuOpravneni(TypPrava)))
        sPrikaz.AppendLine("DECLARE @ExistujiciOpravneni TABLE(ID smallint, IDProvozy smallint)")
        sPrikaz.AppendLine("DECLARE @ZmenenaOpravneni TABLE(ID smallint)")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("INSERT @ExistujiciOpravneni")
        sPrikaz.AppendLine("SELECT ID, MIN(IDProvozy)")
        sPrikaz.AppendLine("FROM OpravneniProvozy")
        sPrikaz.AppendLine("WHERE IDProvozy IN (" & sIDProvozu & ") AND IDUzivatele=@IDUzivatele")
        sPrikaz.AppendLine("GROUP BY ID, IDProvozy")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("UPDATE OpravneniProvozy")
        sPrikaz.AppendLine("SET IDkTypyOpravneni=@Opravneni, Zmenil=" & Logged & ", Zmeneno=GETDATE()")
        sPrikaz.AppendLine("OUTPUT inserted.ID INTO @ZmenenaOpravneni")
        sPrikaz.AppendLine("WHERE ID IN (SELECT ID FROM @ExistujiciOpravneni) AND IDkTypyOpravneni<>@Opravneni")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("INSERT INTO OpravneniProvozy")
        sPrikaz.AppendLine("(IDUzivatele, IDProvozy, IDkTypyOpravneni, Zmenil, Zmeneno)")
        sPrikaz.AppendLine("OUTPUT inserted.ID INTO @ZmenenaOpravneni")
        sPrikaz.AppendLine("SELECT @IDUzivatele, ID, @Opravneni, " & Logged & ", GETDATE()")
        sPrikaz.AppendLine("FROM Provozy")
        ' Same rule as in the group version: no insert for sites already holding a row for this
        ' user, and none for cancelled sites.
        sPrikaz.AppendLine("WHERE ID IN (" & sIDProvozu & ") AND ID NOT IN (SELECT IDProvozy FROM @ExistujiciOpravneni) AND Zruseno IS NULL")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine(colOpravneniProvozy.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @ZmenenaOpravneni)")
        Dim DT As DataTable = mRemoteDB.SQL(sPrikaz.ToString)
        If DT?.Rows.Count > 0 Then
            colOpravneniProvozy.UpdateSharedTable(DT)
        End If
    End Sub

    ''' <summary>
    ''' Nastaví oprávnění všem provozům. Pokud už nějaký záznam z výsledku je zaznamenán, nastaví mu hodnotu "Oprávněn" na Nastavit. Pokud ne, vytvoří podle něj nový záznam.
    ''' </summary>
    ''' <param name="Skupina">Skupina uživatelů</param>
    ''' <param name="TypPrava">typ práva ke kterému se nastavení nastaví</param>
    Friend Shared Sub NastavOpravneniKeVsemProvozum(ByVal Skupina As clsUzivateleSkupina, ByVal TypPrava As TypyOpravneni)
        Dim sPrikaz As New Text.StringBuilder
        sPrikaz.AppendLine("DECLARE @IDSkupiny SMALLINT = " & clsSQLDatabase.NotNull(Skupina.ID))
        sPrikaz.AppendLine("DECLARE @Opravneni char(1) = " & clsSQLDatabase.NotNull(DejIDTypuOpravneni(TypPrava)))
        sPrikaz.AppendLine("DECLARE @ExistujiciOpravneni TABLE(ID smallint, IDProvozy smallint)")
        sPrikaz.AppendLine("DECLARE @ZmenenaOpravneni TABLE(ID smallint)")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("INSERT @ExistujiciOpravneni")
        sPrikaz.AppendLine("SELECT ID, MIN(IDProvozy)")
        sPrikaz.AppendLine("FROM OpravneniProvozy")
        ' With no site filter, every existing row of the group is updated, including rows for
        ' cancelled sites.
        sPrikaz.AppendLine("WHERE IDUzivateleSkupiny=@IDSkupiny")
        sPrikaz.AppendLine("GROUP BY ID, IDProvozy")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("UPDATE OpravneniProvozy")
        sPrikaz.AppendLine("SET IDkTypyOpravneni=@Opravneni, Zmenil=" & Logged & ", Zmeneno=GETDATE()")
        sPrikaz.AppendLine("OUTPUT inserted.ID INTO @ZmenenaOpravneni")
        sPrikaz.AppendLine("WHERE ID IN (SELECT ID FROM @ExistujiciOpravneni) AND IDkTypyOpravneni<>@Opravneni")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("INSERT INTO OpravneniProvozy")
        sPrikaz.AppendLine("(IDUzivateleSkupiny, IDProvozy, IDkTypyOpravneni, Zmenil, Zmeneno)")
        sPrikaz.AppendLine("OUTPUT inserted.ID INTO @ZmenenaOpravneni")
        sPrikaz.AppendLine("SELECT @IDSkupiny, ID, @Opravneni, " & Logged & ", GETDATE()")
        sPrikaz.AppendLine("FROM Provozy")
        ' Inserts a row for every non-cancelled site the group has no record for. If any existing
        ' row has IDProvozy NULL, NOT IN matches nothing and no row is inserted.
        sPrikaz.AppendLine("WHERE ID NOT IN (SELECT IDProvozy FROM @ExistujiciOpravneni) AND Zruseno IS NULL")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine(colOpravneniProvozy.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @ZmenenaOpravneni)")
        Dim DT As DataTable = mRemoteDB.SQL(sPrikaz.ToString)
        If DT?.Rows.Count > 0 Then
            colOpravneniProvozy.UpdateSharedTable(DT)
        End If
    End Sub

    ''' <summary>
    ''' Nastaví oprávnění k provozům všem. Pokud už nějaký záznam z výsledku je zaznamenán, nastaví mu hodnotu "Oprávněn" na Nastavit. Pokud ne, vytvoří podle něj nový záznam.
    ''' </summary>
    ''' <param name="Uzivatel">Uživatel</param>
    ''' <param name="TypPrava">typ práva ke kterému se nastavení nastaví</param>
    Friend Shared Sub NastavOpravneniKeVsemProvozum(ByVal Uzivatel As clsUzivatel, ByVal TypPrava As TypyOpravneni)
        Dim sPrikaz As New Text.StringBuilder
        sPrikaz.AppendLine("DECLARE @IDUzivatele SMALLINT = " & clsSQLDatabase.NotNull(Uzivatel.ID))
        sPrikaz.AppendLine("DECLARE @Opravneni char(1) = " & clsSQLDatabase.NotNull(DejIDTypuOpravneni(TypPrava)))
        sPrikaz.AppendLine("DECLARE @ExistujiciOpravneni TABLE(ID smallint, IDProvozy smallint)")
        sPrikaz.AppendLine("DECLARE @ZmenenaOpravneni TABLE(ID smallint)")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("INSERT @ExistujiciOpravneni")
        sPrikaz.AppendLine("SELECT ID, MIN(IDProvozy)")
        sPrikaz.AppendLine("FROM OpravneniProvozy")
        sPrikaz.AppendLine("WHERE IDUzivatele=@IDUzivatele")
        sPrikaz.AppendLine("GROUP BY ID, IDProvozy")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("UPDATE OpravneniProvozy")
        sPrikaz.AppendLine("SET IDkTypyOpravneni=@Opravneni, Zmenil=" & Logged & ", Zmeneno=GETDATE()")
        sPrikaz.AppendLine("OUTPUT inserted.ID INTO @ZmenenaOpravneni")
        sPrikaz.AppendLine("WHERE ID IN (SELECT ID FROM @ExistujiciOpravneni) AND IDkTypyOpravneni<>@Opravneni")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("INSERT INTO OpravneniProvozy")
        sPrikaz.AppendLine("(IDUzivatele, IDProvozy, IDkTypyOpravneni, Zmenil, Zmeneno)")
        sPrikaz.AppendLine("OUTPUT inserted.ID INTO @ZmenenaOpravneni")
        sPrikaz.AppendLine("SELECT @IDUzivatele, ID, @Opravneni, " & Logged & ", GETDATE()")
        sPrikaz.AppendLine("FROM Provozy")
        ' As for the group, every non-cancelled site without a row for this user gets one.
        sPrikaz.AppendLine("WHERE ID NOT IN (SELECT IDProvozy FROM @ExistujiciOpravneni) AND Zruseno IS NULL")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine(colOpravneniProvozy.LoadCommandForAllMembers & " AND ID IN (SELECT ID FROM @ZmenenaOpravneni)")
        Dim DT As DataTable = mRemoteDB.SQL(sPrikaz.ToString)
        If DT?.Rows.Count > 0 Then
            colOpravneniProvozy.UpdateSharedTable(DT)
        End If
    End Sub

    ''' <summary>
    ''' Smaže všechna oprávnění k daným provozům.
    ''' </summary>
    ''' <param name="Uzivatel">uživatel kterému se tato oprávnění mají mazat</param>
    ''' <param name="Provoz">provoz pro který se maž oprávnění</param>
    ''' <returns>seznam smazaných oprávnění</returns>
    Friend Shared Function SmazOpravneniKProvozum(ByVal Uzivatel As clsUzivatel, ByVal Provoz As clsProvoz) As DataTable
        Dim IDProvozy As New ObservableCollection(Of Integer)
        PridejIDProvozu(IDProvozy, Provoz)
        Dim sIDProvozu As String = String.Join(",", IDProvozy.ToArray)

        Dim sPrikaz As New Text.StringBuilder
        sPrikaz.AppendLine("DECLARE @IDUzivatele SMALLINT = " & clsSQLDatabase.NotNull(Uzivatel.ID))
        sPrikaz.AppendLine("DECLARE @SmazanaOpravneni TABLE(ID smallint)")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("DELETE FROM OpravneniProvozy")
        sPrikaz.AppendLine("OUTPUT deleted.ID INTO @SmazanaOpravneni")
        ' Only the user's own rows are removed; rows belonging to the user's group stay.
        sPrikaz.AppendLine("WHERE IDUzivatele=@IDUzivatele AND IDProvozy IN (" & sIDProvozu & ")")
        sPrikaz.AppendLine("")
        ' Returns the IDs of the deleted rows so the caller can drop them. An empty table means
        ' nothing matched.
        sPrikaz.AppendLine("SELECT ID FROM @SmazanaOpravneni")
        Return RemoteDB.SQL(sPrikaz.ToString)
    End Function

    ''' <summary>
    ''' Smaže všechna oprávnění ke všem provozům.
    ''' </summary>
    ''' <param name="Uzivatel">uživatel kterému se tato oprávnění mají mazat</param>
    ''' <returns>seznam smazaných oprávnění</returns>
    Friend Shared Function SmazOpravneniKeVsemProvozum(ByVal Uzivatel As clsUzivatel) As DataTable
        Dim sPrikaz As New Text.StringBuilder
        sPrikaz.AppendLine("DECLARE @IDUzivatele SMALLINT = " & clsSQLDatabase.NotNull(Uzivatel.ID))
        sPrikaz.AppendLine("DECLARE @SmazanaOpravneni TABLE(ID smallint)")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("DELETE FROM OpravneniProvozy")
        sPrikaz.AppendLine("OUTPUT deleted.ID INTO @SmazanaOpravneni")
        sPrikaz.AppendLine("WHERE IDUzivatele=@IDUzivatele")
        sPrikaz.AppendLine("")
        ' Returns the IDs of the deleted rows. An empty table means the user had no site rows.
        sPrikaz.AppendLine("SELECT ID FROM @SmazanaOpravneni")
        Return RemoteDB.SQL(sPrikaz.ToString)
    End Function


    ''' <summary>
    ''' Načte oprávnění k danému provozu konkrétního uživatele
    ''' </summary>
    ''' <param name="Uzivatel">Uživatel, jehož se oprávnění týká</param>
    ''' <param name="Provoz">Provoz, o němž se jedná</param>
    ''' <returns>Právo pro daný uživatel k danému provozu</returns>
    ''' <remarks>Volá se z clsUzivatel při načítání oprávnění k jednotlivým provozům</remarks>
    Friend Shared Function OpravneniUzivateleKProvozu(ByVal Uzivatel As clsUzivatel, ByVal Provoz As clsProvoz) As TypyOpravneni
        ' IsRemote users get read and write access to every site without a query.
        If Uzivatel.IsRemote Then
            Return TypyOpravneni.CteniAZapis
        End If

        Dim sPrikaz As New Text.StringBuilder
        sPrikaz.AppendLine("DECLARE @IDUzivatele SMALLINT = " & clsSQLDatabase.NotNull(Uzivatel.ID))
        sPrikaz.AppendLine("DECLARE @IDProvozy SMALLINT = " & clsSQLDatabase.NotNull(Provoz.ID))
        sPrikaz.AppendLine("")

        ' The user's explicit type wins over the group's, and 'N' is returned when neither side
        ' has one. Example: user 'R' with group 'W' gives 'R'; no user row with group 'W' gives
        ' 'W'.
        sPrikaz.AppendLine("SELECT ISNULL(ISNULL(OP1.IDkTypyOpravneni, OP2.IDkTypyOpravneni), 'N') AS Opravneni")
        sPrikaz.AppendLine("FROM(")
        'vyber vsechna explicitni opravneni
        sPrikaz.AppendLine("SELECT DISTINCT OP.IDkTypyOpravneni, OP.IDProvozy")
        sPrikaz.AppendLine("FROM OpravneniProvozy OP")
        sPrikaz.AppendLine("WHERE IDUzivatele=@IDUzivatele AND IDProvozy=@IDProvozy) OP1")
        'vyberu vsechna opravneni pro skupinu
        sPrikaz.AppendLine("FULL JOIN(")
        sPrikaz.AppendLine("SELECT DISTINCT OP.IDkTypyOpravneni, OP.IDProvozy")
        sPrikaz.AppendLine("FROM OpravneniProvozy OP")
        sPrikaz.AppendLine("INNER JOIN Uzivatele U ON U.ID=@IDUzivatele")
        sPrikaz.AppendLine("WHERE OP.IDUzivateleSkupiny=U.IDUzivateleSkupiny AND OP.IDProvozy=@IDProvozy ")
        sPrikaz.AppendLine(")OP2 ON OP1.IDProvozy=OP2.IDProvozy ")

        Dim dt As DataTable = RemoteDB.SQL(sPrikaz.ToString)
        ' No rows means neither the user nor the group has any record for this site.
        If dt.Rows.Count = 0 Then Return TypyOpravneni.Zadna
        Try
            Dim cOpravneni As String = TryCast(dt.Rows(0)("Opravneni"), String)
            If cOpravneni IsNot Nothing Then
                ' Only "W" and "R" grant access; "N" and every other code give Zadna.
                Select Case cOpravneni
                    Case "W" : Return TypyOpravneni.CteniAZapis
                    Case "R" : Return TypyOpravneni.Cteni
                End Select
            End If
            Return TypyOpravneni.Zadna
        Catch ex As Exception
            clsLogError.LogError(ex)
            Return TypyOpravneni.Zadna
        End Try
    End Function

    ''' <summary>
    ''' Načte seznam oprávnění k provozům ke čtení, která má daný uživatel podle oprávnění k danému provozu
    ''' </summary>
    ''' <param name="Uzivatel">Uživatel, jehož se oprávnění týká</param>
    ''' <returns>jenom sloupec IDProvoz (jen pro čtení) DataTable seznamu provozů na nichž mám oprávnění ke čtení</returns>
    ''' <remarks>Volá se z clsSession.ObnovOpravneniKProvozum, kde se porovnává s oprávněními ke všem provozům skupiny, sčítají se a nakonec se vyhodnotí</remarks>
    Friend Shared Function OpravneniUzivateleKProvozumCteni(ByVal Uzivatel As clsUzivatel) As DataTable
        Dim sPrikaz As New Text.StringBuilder
        sPrikaz.AppendLine("DECLARE @IDUzivatele SMALLINT = " & clsSQLDatabase.NotNull(Uzivatel.ID))
        sPrikaz.AppendLine("DECLARE @ProvozyID TABLE (ID SMALLINT)")
        sPrikaz.AppendLine("")
        ' An ID of -1 returns every site with Zruseno NULL, without reading OpravneniProvozy at
        ' all.
        sPrikaz.AppendLine("IF @IDUzivatele = -1")
        sPrikaz.AppendLine("BEGIN")
        sPrikaz.AppendLine("SELECT ID as IDProvoz")
        sPrikaz.AppendLine("FROM Provozy P")
        sPrikaz.AppendLine("WHERE Zruseno IS NULL")
        sPrikaz.AppendLine("END")
        sPrikaz.AppendLine("ELSE")
        sPrikaz.AppendLine("BEGIN")
        sPrikaz.AppendLine("--nastavení, která jsou specifická pro konkrétního uživatele, nebude přepisovat nasavení pro jeho skupinu")
        sPrikaz.AppendLine("DECLARE @OsobniNastaveni TABLE (ID SMALLINT)")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("INSERT INTO @OsobniNastaveni (ID)")
        sPrikaz.AppendLine("SELECT OP.IDProvozy")
        sPrikaz.AppendLine("FROM OpravneniProvozy OP")
        sPrikaz.AppendLine("WHERE OP.IDUzivatele=@IDUzivatele")
        sPrikaz.AppendLine("")
        ' Unlike the -1 branch, this branch does not filter out sites with Zruseno set.
        sPrikaz.AppendLine("INSERT INTO @ProvozyID (ID)")
        sPrikaz.AppendLine("SELECT OP.IDProvozy")
        sPrikaz.AppendLine("FROM OpravneniProvozy OP")
        sPrikaz.AppendLine("WHERE OP.IDUzivatele=@IDUzivatele AND OP.IDkTypyOpravneni IN ('R', 'W')")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("INSERT INTO @ProvozyID (ID)")
        sPrikaz.AppendLine("SELECT OP.IDProvozy")
        sPrikaz.AppendLine("FROM OpravneniProvozy OP")
        sPrikaz.AppendLine("INNER JOIN Uzivatele U ON U.ID=@IDUzivatele")
        sPrikaz.AppendLine("WHERE OP.IDUzivateleSkupiny=U.IDUzivateleSkupiny AND OP.IDkTypyOpravneni IN ('R', 'W') AND ")
        ' Any personal row for a site, whatever its type, hides every group row for that site.
        ' Example: the group has 'W' on site 3 and the user has 'N' on site 3, so site 3 is not
        ' returned. With no personal row for site 3, the group's 'W' returns it.
        sPrikaz.AppendLine("OP.IDProvozy NOT IN (SELECT ID FROM @OsobniNastaveni)")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("SELECT ID as IDProvoz FROM @ProvozyID")
        sPrikaz.AppendLine("END")

        Return RemoteDB.SQL(sPrikaz.ToString)
    End Function

    ''' <summary>
    ''' Načte seznam oprávnění k provozům ke čtení, která má daný uživatel podle oprávnění k danému provozu
    ''' </summary>
    ''' <param name="Uzivatel">Uživatel, jehož se oprávnění týká</param>
    ''' <returns>jenom sloupec IDProvoz (jen pro čtení) DataTable seznamu provozů na nichž mám oprávnění ke čtení</returns>
    ''' <remarks>Volá se z clsUzivatele.JsemRemoteAdmin() pokud si nejsem zcela jist</remarks>
    Friend Shared Function OpravneniUzivateleKBlokumCteni(Uzivatel As clsUzivatel) As DataTable
        Dim sPrikaz As New Text.StringBuilder
        sPrikaz.AppendLine("DECLARE @IDUzivatele SMALLINT = " & clsSQLDatabase.NotNull(Uzivatel.ID))
        sPrikaz.AppendLine("DECLARE @Provozy TABLE (ID SMALLINT, Nazev varchar(40))")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("--pokud je uzivatel remoteadmin, vracim vse")
        sPrikaz.AppendLine("IF @IDUzivatele = -1")
        sPrikaz.AppendLine("BEGIN")
        sPrikaz.AppendLine("SELECT ID as IDProvoz")
        sPrikaz.AppendLine("FROM Provozy P")
        sPrikaz.AppendLine("WHERE Zruseno IS NULL AND IDkTypyProvozu='B'")
        sPrikaz.AppendLine("ORDER BY P.Nazev")
        sPrikaz.AppendLine("END")
        sPrikaz.AppendLine("ELSE")
        sPrikaz.AppendLine("BEGIN")
        sPrikaz.AppendLine("--nastavení, která jsou specifická pro konkrétního uživatele, nebudou přepisova nastavení skupiny")
        sPrikaz.AppendLine("DECLARE @OsobniNastaveni TABLE (IDProvozy SMALLINT)")
        sPrikaz.AppendLine("")
        ' Every personal row for a block, of any type, stops the group's row for that block from
        ' being added below.
        sPrikaz.AppendLine("INSERT INTO @OsobniNastaveni (IDProvozy)")
        sPrikaz.AppendLine("SELECT OP.IDProvozy")
        sPrikaz.AppendLine("FROM OpravneniProvozy OP")
        sPrikaz.AppendLine("WHERE OP.IDUzivatele=@IDUzivatele")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("INSERT INTO @Provozy (ID, Nazev)")
        sPrikaz.AppendLine("OUTPUT INSERTED.ID INTO @OsobniNastaveni")
        sPrikaz.AppendLine("SELECT OP.IDProvozy, P.Nazev")
        sPrikaz.AppendLine("FROM OpravneniProvozy OP")
        ' Only sites of type 'B' are included, in both branches. Cancelled blocks are not filtered
        ' out in this branch.
        sPrikaz.AppendLine("INNER JOIN Provozy P ON P.ID=OP.IDProvozy AND P.IDkTypyProvozu='B'")
        sPrikaz.AppendLine("WHERE OP.IDUzivatele=@IDUzivatele AND OP.IDkTypyOpravneni IN ('R','W')")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("INSERT INTO @Provozy (ID, Nazev)")
        sPrikaz.AppendLine("SELECT OP.IDProvozy, P.Nazev")
        sPrikaz.AppendLine("FROM OpravneniProvozy OP")
        sPrikaz.AppendLine("INNER JOIN Provozy P ON P.ID=OP.IDProvozy AND P.IDkTypyProvozu='B'")
        sPrikaz.AppendLine("INNER JOIN Uzivatele U ON U.ID=@IDUzivatele")
        sPrikaz.AppendLine("WHERE OP.IDUzivateleSkupiny=U.IDUzivateleSkupiny AND OP.IDkTypyOpravneni IN ('R','W') AND ")
        sPrikaz.AppendLine("OP.IDProvozy NOT IN (SELECT IDProvozy FROM @OsobniNastaveni)")
        sPrikaz.AppendLine("")
        sPrikaz.AppendLine("SELECT ID as IDProvoz ")
        sPrikaz.AppendLine("FROM @Provozy")
        ' Personal and group blocks are returned together, sorted by name.
        sPrikaz.AppendLine("ORDER BY Nazev")
        sPrikaz.AppendLine("END")

        Return RemoteDB.SQL(sPrikaz.ToString)
    End Function

End Class
