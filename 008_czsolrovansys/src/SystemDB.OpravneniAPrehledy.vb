' Builds T-SQL batches as text and runs them through RemoteDB or mRemoteDB. They read and write
' user rights to Provozy, parameters, preferences, cash payments of invoices, and Prehledy with
' their group and user assignments. Several queries share one rule: a user's own row in
' OpravneniProvozy or PrehledyPrirazeni overrides the group's row for the same item. So the
' personal IDs are collected first, and group rows for those IDs are skipped. Most write methods
' read the changed rows back in the same batch and merge them into the shared collections, so
' memory follows the database.
Imports System.Reflection.MethodBase
Imports cz.solrovan.common

Partial Class SystemDB
    Inherits DBBase


#Region "Uzivatele a jejich opravneni"

    ''' <summary>
    ''' Returns one column IDProvoz of Provozy the user may write to. User ID -1 gets every Provoz
    ''' with Zruseno NULL. Other users get their personal 'W' rows plus the group's 'W' rows for
    ''' Provozy that have no personal row. Example: the group has 'W' on Provoz 5 and the user has
    ''' an 'R' row on 5, so 5 is left out of the result.
    ''' </summary>
    Friend Shared Function OpravneniUzivateleKProvozumZapis(Uzivatel As clsUzivatel) As DataTable
        Dim lcmd As New Text.StringBuilder

        lcmd.AppendLine("DECLARE @IDUzivatele SMALLINT = " & clsSQLDatabase.NotNull(Uzivatel.ID))
        lcmd.AppendLine("DECLARE @ProvozyID TABLE (ID SMALLINT)")
        lcmd.AppendLine("")
        lcmd.AppendLine("--pokud je uzivatel remoteadmin, vracim vse")
        lcmd.AppendLine("IF @IDUzivatele = -1")
        lcmd.AppendLine("BEGIN")
        lcmd.AppendLine("SELECT ID as IDProvoz")
        lcmd.AppendLine("FROM Provozy P")
        lcmd.AppendLine("WHERE Zruseno IS NULL")
        lcmd.AppendLine("END")
        lcmd.AppendLine("ELSE")
        lcmd.AppendLine("BEGIN")
        lcmd.AppendLine("--nastavení, která jsou specifická pro konkrétního uživatele, nebude přepisovat nasavení pro jeho skupinu")
        lcmd.AppendLine("DECLARE @OsobniNastaveni TABLE (ID SMALLINT)")
        lcmd.AppendLine("")
        ' Personal rows of every permission type are recorded, not only 'W', so a personal 'R' or
        ' 'N' row still blocks the group's 'W' for that Provoz.
        lcmd.AppendLine("INSERT INTO @OsobniNastaveni (ID)")
        lcmd.AppendLine("SELECT OP.IDProvozy")
        lcmd.AppendLine("FROM OpravneniProvozy OP")
        lcmd.AppendLine("WHERE OP.IDUzivatele=@IDUzivatele")
        lcmd.AppendLine("")
        lcmd.AppendLine("INSERT INTO @ProvozyID (ID)")
        lcmd.AppendLine("SELECT OP.IDProvozy")
        lcmd.AppendLine("FROM OpravneniProvozy OP")
        lcmd.AppendLine("WHERE OP.IDUzivatele=@IDUzivatele AND OP.IDkTypyOpravneni='W'")
        lcmd.AppendLine("")
        lcmd.AppendLine("INSERT INTO @ProvozyID (ID)")
        lcmd.AppendLine("SELECT OP.IDProvozy")
        lcmd.AppendLine("FROM OpravneniProvozy OP")
        ' The join with Uzivatele only supplies the user's group ID; if the user row is missing,
        ' no group rows are added.
        lcmd.AppendLine("INNER JOIN Uzivatele U ON U.ID=@IDUzivatele")
        lcmd.AppendLine("WHERE OP.IDUzivateleSkupiny=U.IDUzivateleSkupiny AND OP.IDkTypyOpravneni='W' AND ")
        lcmd.AppendLine("OP.IDProvozy NOT IN (SELECT ID FROM @OsobniNastaveni)")
        lcmd.AppendLine("")
        lcmd.AppendLine("SELECT ID as IDProvoz FROM @ProvozyID")
        lcmd.AppendLine("END")

        Return RemoteDB.SQL(lcmd.ToString)
    End Function

    Friend Shared Function OpravneniUzivateleKBlokumZapis(Uzivatel As clsUzivatel) As DataTable
        Dim lcmd As New Text.StringBuilder

        lcmd.AppendLine("DECLARE @IDUzivatele SMALLINT = " & clsSQLDatabase.NotNull(Uzivatel.ID))
        lcmd.AppendLine("DECLARE @Provozy TABLE (ID SMALLINT, Nazev varchar(40))")
        lcmd.AppendLine("")
        lcmd.AppendLine("--pokud je uzivatel remoteadmin, vracim vse")
        lcmd.AppendLine("IF @IDUzivatele = -1")
        lcmd.AppendLine("BEGIN")
        lcmd.AppendLine("SELECT ID as IDProvoz")
        lcmd.AppendLine("FROM Provozy P")
        lcmd.AppendLine("WHERE Zruseno IS NULL AND IDkTypyProvozu='B'")
        lcmd.AppendLine("ORDER BY P.Nazev")
        lcmd.AppendLine("END")
        lcmd.AppendLine("ELSE")
        lcmd.AppendLine("BEGIN")
        lcmd.AppendLine("--nastavení, která jsou specifická pro konkrétního uživatele, nebudou přepisova nastavení skupiny")
        lcmd.AppendLine("DECLARE @OsobniNastaveni TABLE (IDProvozy SMALLINT)")
        lcmd.AppendLine("")
        lcmd.AppendLine("INSERT INTO @OsobniNastaveni (IDProvozy)")
        lcmd.AppendLine("SELECT OP.IDProvozy")
        lcmd.AppendLine("FROM OpravneniProvozy OP")
        lcmd.AppendLine("WHERE OP.IDUzivatele=@IDUzivatele")
        lcmd.AppendLine("")
        lcmd.AppendLine("INSERT INTO @Provozy (ID, Nazev)")
        ' Adds the personal 'W' IDs to @OsobniNastaveni again; they are already there from the
        ' first insert, and the repeats do not change the NOT IN test below.
        lcmd.AppendLine("OUTPUT INSERTED.ID INTO @OsobniNastaveni")
        lcmd.AppendLine("SELECT OP.IDProvozy, P.Nazev")
        lcmd.AppendLine("FROM OpravneniProvozy OP")
        lcmd.AppendLine("INNER JOIN Provozy P ON P.ID=OP.IDProvozy AND P.IDkTypyProvozu='B'")
        lcmd.AppendLine("WHERE OP.IDUzivatele=@IDUzivatele AND OP.IDkTypyOpravneni='W'")
        lcmd.AppendLine("")
        lcmd.AppendLine("INSERT INTO @Provozy (ID, Nazev)")
        lcmd.AppendLine("SELECT OP.IDProvozy, P.Nazev")
        lcmd.AppendLine("FROM OpravneniProvozy OP")
        ' The type 'B' filter is repeated on the group rows, so group rights on other kinds of
        ' Provoz never reach the result.
        lcmd.AppendLine("INNER JOIN Provozy P ON P.ID=OP.IDProvozy AND P.IDkTypyProvozu='B'")
        lcmd.AppendLine("INNER JOIN Uzivatele U ON U.ID=@IDUzivatele")
        lcmd.AppendLine("WHERE OP.IDUzivateleSkupiny=U.IDUzivateleSkupiny AND OP.IDkTypyOpravneni='W' AND ")
        lcmd.AppendLine("OP.IDProvozy NOT IN (SELECT IDProvozy FROM @OsobniNastaveni)")
        lcmd.AppendLine("")
        lcmd.AppendLine("SELECT ID as IDProvoz ")
        lcmd.AppendLine("FROM @Provozy")
        lcmd.AppendLine("ORDER BY Nazev")

        lcmd.AppendLine("END")

        Return RemoteDB.SQL(lcmd.ToString)
    End Function

    ''' <summary>
    ''' Adds the Provoz ID and then, depth first, the IDs of all its Podprovozy. Example: A with
    ''' children B (which has child C) and D adds A, B, C, D in that order.
    ''' </summary>
    Private Shared Sub PridejIDProvozu(ByRef Kolekce As ObjectModel.ObservableCollection(Of Integer), Provoz As clsProvoz)
        Kolekce.Add(Provoz.ID)
        For Each P As clsProvoz In Provoz.Podprovozy
            PridejIDProvozu(Kolekce, P)
        Next
    End Sub

    ''' <summary>
    ''' Maps the enum to the one-letter code kept in IDkTypyOpravneni. The queries above test for
    ''' 'W'. Every value other than Cteni and CteniAZapis becomes "N".
    ''' </summary>
    Private Shared Function DejIDTypuOpravneni(Opravneni As TypyOpravneni) As String
        Select Case Opravneni
            Case TypyOpravneni.Cteni
                Return "R"
            Case TypyOpravneni.CteniAZapis
                Return "W"
            Case Else
                Return "N"
        End Select
    End Function
#End Region

#Region "Parametry"
    ''' <summary>
    ''' Inserts a parameter row stamped with the logged-in user, or -1 when nobody is logged in. It
    ''' then returns colParametry.GetItem(ID). Unlike VlozPreferenci, no rows are read back and
    ''' merged here.
    ''' </summary>
    Friend Shared Function VlozParametr(ID As Short, Data As String) As clsParametr
        Dim lcmd As New Text.StringBuilder

        lcmd.AppendLine("INSERT INTO Parametry (ID,Data,Zmenil,Zmeneno)")
        lcmd.AppendLine("VALUES(" &
                        clsSQLDatabase.NotNull(ID) & "," &
                        clsSQLDatabase.AllowNull(Data) & "," &
                        clsSQLDatabase.NotNull(If(Jadro.PrihlasenyUzivatel Is Nothing, -1, Jadro.PrihlasenyUzivatel.ID)) &
                        ",GetDate())")

        RemoteDB.SQL(lcmd.ToString)
        Return colParametry.GetItem(ID)
    End Function

#End Region

#Region "KreditPN"
    Friend Shared Function DejPlatbu(ID As Guid) As DataTable
        ' Reads ID and Zmeneno of one payment; the table is empty when no Platby row has that ID.
        Return RemoteDB.SQL("SELECT ID,Zmeneno FROM Platby WHERE ID=" & clsSQLDatabase.NotNullFiltr(ID))
    End Function

    ''' <summary>
    ''' Records a cash settlement of an invoice as two rows in a dbo.DoPlatby table variable and
    ''' passes them to VlozPlatbyAPohledavky. The call gets a new GUID, the terminal ID, the logged
    ''' user and a SHA1 hash. The second row is then linked to the invoice. Returns the GUID of the
    ''' first row, or Nothing when the batch returns no row.
    ''' </summary>
    Friend Shared Function ZaplatFakturuHotove(Klient As clsKlient, Doklad As clsDoklad) As Guid?
        Dim lDT As DataTable
        Dim IDK As Integer
        Dim Ogranizator As Integer
        Dim GUIDpr As Guid
        Dim Salt As String
        Dim lCmd As New Text.StringBuilder

        'vlozíme tabunku
        IDK = Jadro.Terminal.ID
        Ogranizator = Jadro.PrihlasenyUzivatel.ID
        GUIDpr = Guid.NewGuid
        ' The salt joins the GUID in uppercase "D" format, the terminal ID, the UTC hour taken
        ' five minutes back as "yyyy-MM-dd HH", and a fixed suffix. Example: at 10:03 UTC the hour
        ' part is 09, at 10:07 it is 10. The hex SHA1 of it is sent as a 0x binary literal.
        Salt = GUIDpr.ToString("D").ToUpper & IDK & Date.UtcNow.AddMinutes(-5).ToString("yyyy-MM-dd HH") & "YOUR_SHARED_SECRET"


        lCmd.AppendLine("DECLARE @DP as dbo.DoPlatby")
        lCmd.AppendLine("DECLARE @IDKlienti as INT = " & clsSQLDatabase.NotNull(Klient.ID))
        lCmd.AppendLine("DECLARE @Castka as Money = " & clsSQLDatabase.NotNull(Doklad.CelkemSDPH))
        lCmd.AppendLine("DECLARE @GUID1 as UNIQUEIDENTIFIER")
        lCmd.AppendLine("DECLARE @GUID2 as UNIQUEIDENTIFIER")
        lCmd.AppendLine("")
        ' The procedure call and the UPDATE run in one transaction that ends with the explicit
        ' COMMIT.
        lCmd.AppendLine("BEGIN TRAN")
        lCmd.AppendLine("")
        lCmd.AppendLine("SET @GUID1 = NEWID()")
        lCmd.AppendLine("SET @GUID2 = NEWID()")
        lCmd.AppendLine("")
        lCmd.AppendLine("INSERT INTO @DP(ID, IDKlienti, IDTypyKont, TypSluzby, Zkratka, Popis, Castka, IDkZpusobyPlatby, Vlozeno, Uhrazeno)")
        ' Single quotes in the Roos.GRS texts are doubled so the texts stay valid SQL string
        ' literals.
        lCmd.AppendLine("VALUES(@GUID1, @IDKlienti, 0, 'DOB', 'DOB', '" & Roos.GRS(669).Replace("'", "''") & "', @Castka, 'H', GETDATE(), GETDATE()),")
        ' The second row carries the negated amount with code 'U', so the pair sums to zero for
        ' the client.
        lCmd.AppendLine(vbTab & "  (@GUID2, @IDKlienti, 0, 'DOB', 'VYB', '" & Roos.GRS(2527, Doklad.CisloDokladu).Replace("'", "''") & "', -@Castka, 'U', GETDATE(), GETDATE())")
        lCmd.AppendLine("")
        lCmd.AppendLine("EXEC [dbo].[VlozPlatbyAPohledavky] " & clsSQLDatabase.NotNull(GUIDpr) & ", " & IDK & ", " & Ogranizator & ", 0x" & clsSifrovani.SHA1str(Salt) & ", @DoPlatby=@DP")

        lCmd.AppendLine("")
        ' The row is found by @GUID2, the ID given to the 'VYB' row in @DP, and is tied to the
        ' invoice through IDDoklady.
        lCmd.AppendLine("UPDATE Platby")
        lCmd.AppendLine("SET IDDoklady  = " & clsSQLDatabase.NotNull(Doklad.ID))
        lCmd.AppendLine("WHERE ID = @GUID2")

        lCmd.AppendLine("")
        lCmd.AppendLine("COMMIT")
        lCmd.AppendLine("")
        lCmd.AppendLine("SELECT @GUID1 as NAB")

        lDT = RemoteDB.SQL(lCmd.ToString)

        ' The NAB value comes back as Object and is converted to Guid? on return.
        If lDT.Rows.Count > 0 Then Return lDT.Rows(0).Item("NAB")
        Return Nothing
    End Function

#End Region

#Region "Preference"
    ''' <summary>
    ''' Inserts a preference for the logged user, who is also written as Zmenil, so
    ''' PrihlasenyUzivatel must not be Nothing. The new row is read back in the same batch through
    ''' scope_identity(), merged into colPreference, and the item is returned from there.
    ''' </summary>
    Friend Overloads Shared Function VlozPreferenci(CisloPreference As Short, Data As String) As clsPreference
        Dim lcmd As New Text.StringBuilder
        Dim lDT As DataTable

        lcmd.AppendLine("INSERT INTO Preference (CisloPreference,Data,IDUzivatele,Zmenil,Zmeneno)")
        lcmd.AppendLine("VALUES(" & clsSQLDatabase.NotNull(CisloPreference) & "," & clsSQLDatabase.NotNull(Data) & "," & clsSQLDatabase.NotNull(Jadro.PrihlasenyUzivatel.ID) & "," & clsSQLDatabase.NotNull(Jadro.PrihlasenyUzivatel.ID) & ",GetDate())")
        lcmd.AppendLine("SELECT *")
        lcmd.AppendLine("FROM Preference")
        lcmd.AppendLine("WHERE ID=scope_identity()")

        lDT = RemoteDB.SQL(lcmd.ToString)
        colPreference.UpdateSharedTable(lDT)
        Return colPreference.DejPreferenci(CisloPreference)
    End Function
#End Region

#Region "Prehledy"
    ''' <summary>
    ''' Copies one Prehledy row and returns the ID of the copy. Every column except ID goes through
    ''' #Temp, so the table's identity assigns the new ID. Zmenil and Zmeneno are reset to Logged
    ''' and the current time. If no row has that ID, nothing is output and Rows(0) throws.
    ''' </summary>
    Friend Shared Function VytvorKopiiPrehledu(ID As Short) As Short
        Dim lDT As DataTable
        Dim lcmd As New Text.StringBuilder
        Dim Columns As String = TableBasedCollection(Of clsPrehled, Short).DejNazvySloupcuBezID

        lcmd.AppendLine("DECLARE @ID as INT= " & clsSQLDatabase.NotNull(ID))
        lcmd.AppendLine("SELECT " & Columns)
        lcmd.AppendLine("INTO #Temp")
        lcmd.AppendLine("FROM Prehledy")
        lcmd.AppendLine("WHERE ID=@ID")
        lcmd.AppendLine("UPDATE #Temp SET Zmenil=" & clsSQLDatabase.NotNull(Logged) & ", Zmeneno=GetDate()")
        lcmd.AppendLine("INSERT INTO Prehledy (" & Columns & ")")
        lcmd.AppendLine("OUTPUT inserted.ID")
        lcmd.AppendLine("SELECT * FROM #Temp")

        lDT = RemoteDB.SQL(lcmd.ToString)
        ' OUTPUT inserted.ID makes the new ID the only cell of the result; it is narrowed to Short
        ' on return.
        Return lDT.Rows(0).Item(0)
    End Function

    ''' <summary>
    ''' Writes locally created Prehledy (negative IDs) to the database, skipping all other rows;
    ''' nothing is sent for Nothing or an empty table. An existing row is updated only when its
    ''' Zmeneno is older, and a missing row is inserted. Example: local -3 at 12:00 against a stored
    ''' -3 at 11:00 is updated; against 13:00 it is left as is; if -3 is absent it is inserted.
    ''' </summary>
    Friend Shared Sub PromitniPrehledyDoDB(PrehledyDT As DataTable)
        If (PrehledyDT IsNot Nothing) AndAlso (PrehledyDT.Rows.Count > 0) Then
            Dim lCmd As New Text.StringBuilder

            ' IDENTITY_INSERT must be on because the INSERT below supplies the negative ID
            ' explicitly; it is switched off at the end of the same batch.
            lCmd.AppendLine("SET IDENTITY_INSERT Prehledy ON")
            lCmd.AppendLine("")

            For Each lRW As DataRow In PrehledyDT.Rows
                If CShort(lRW.Item("ID")) < 0 Then
                    lCmd.AppendLine("UPDATE Prehledy")
                    lCmd.AppendLine("SET Nazev=" & clsSQLDatabase.NotNull(lRW.Item("Nazev")) & ",Popis=" & clsSQLDatabase.NotNull(lRW.Item("Popis")) & ",Data=" & clsSQLDatabase.NotNull(lRW.Item("Data")) & ",Zmenil=" & clsSQLDatabase.NotNull(lRW.Item("Zmenil")) & ",Zmeneno=" & clsSQLDatabase.NotNull(lRW.Item("Zmeneno")))
                    lCmd.AppendLine("WHERE ID=" & clsSQLDatabase.NotNull(lRW.Item("ID")) & " AND Zmeneno<" & clsSQLDatabase.NotNull(lRW.Item("Zmeneno")))
                    lCmd.AppendLine("")
                    lCmd.AppendLine("INSERT INTO Prehledy(ID,Nazev,Popis,Data,Interni,TiskNaSirku,VelikostPisma,IDUzivateleVytvoril,Vytvoreno,Zmenil,Zmeneno)")
                    lCmd.AppendLine("SELECT " & clsSQLDatabase.NotNull(lRW.Item("ID")) & "," & clsSQLDatabase.NotNull(lRW.Item("Nazev")) & "," & clsSQLDatabase.NotNull(lRW.Item("Popis")) & "," & clsSQLDatabase.NotNull(lRW.Item("Data")) & "," & clsSQLDatabase.NotNull(lRW.Item("Interni")) & "," & clsSQLDatabase.NotNull(lRW.Item("TiskNaSirku")) & "," & clsSQLDatabase.NotNull(lRW.Item("VelikostPisma")) & "," & clsSQLDatabase.NotNull(lRW.Item("IDUzivateleVytvoril")) & "," & clsSQLDatabase.NotNull(lRW.Item("Vytvoreno")) & "," & clsSQLDatabase.NotNull(lRW.Item("Zmenil")) & "," & clsSQLDatabase.NotNull(lRW.Item("Zmeneno")))
                    ' Runs after the UPDATE in the same block, so a row that already exists is
                    ' never inserted a second time.
                    lCmd.AppendLine("WHERE NOT EXISTS (SELECT ID FROM Prehledy WHERE ID=" & clsSQLDatabase.NotNull(lRW.Item("ID")) & ")")
                End If
            Next

            lCmd.AppendLine("")
            lCmd.AppendLine("SET IDENTITY_INSERT Prehledy OFF")

            RemoteDB.SQL(lCmd.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Returns up to ten non-internal Prehledy opened by Logged in the last three months, newest
    ''' first, with the latest time for each. The report ID is matched inside the URLOkna text: ID 7
    ''' needs '&lt;L&gt;ID&lt;/L&gt;&lt;H&gt;7&lt;/H&gt;', so 17 does not match. The P.Interni=0
    ''' filter also drops log rows with no matching report.
    ''' </summary>
    Friend Shared Function PosledniPouzitePrehledyUzivatele() As DataTable
        Dim lcmd As New Text.StringBuilder

        lcmd.AppendLine("SELECT TOP 10 P.ID,MAX(LH.Zmeneno) as Zmeneno")
        lcmd.AppendLine("FROM LogHistory LH WITH (NOLOCK)")
        lcmd.AppendLine("LEFT JOIN Prehledy P WITH (NOLOCK) ON LH.URLOkna LIKE '%<L>ID</L><H>' + cast(P.ID as VARCHAR(200)) + '</H>%'")
        lcmd.AppendLine("WHERE LH.Zmenil=" & Logged)
        lcmd.AppendLine("AND LH.Zmeneno>dateadd(m,-3,getdate())")
        lcmd.AppendLine("AND LH.URLOkna LIKE '%<D>Prehled</D>%'")
        lcmd.AppendLine("AND P.Interni=0")
        lcmd.AppendLine("GROUP BY P.ID")
        lcmd.AppendLine("ORDER BY Zmeneno DESC")

        Return RemoteDB.SQL(lcmd.ToString)
    End Function

    ''' <summary>
    ''' Like PosledniPouzitePrehledyUzivatele, but over twelve months with no limit, order or
    ''' Interni filter. Log rows without a matching report come out as one row with a NULL ID.
    ''' </summary>
    Public Shared Function PosledniPouzitiPrehledu() As DataTable
        Dim lcmd As New Text.StringBuilder

        lcmd.AppendLine("SELECT P.ID,MAX(LH.Zmeneno) as Zmeneno")
        lcmd.AppendLine("FROM LogHistory LH WITH (NOLOCK)")
        lcmd.AppendLine("LEFT JOIN Prehledy P WITH (NOLOCK) ON LH.URLOkna LIKE '%<L>ID</L><H>' + cast(P.ID as VARCHAR(200)) + '</H>%'")
        lcmd.AppendLine("WHERE LH.Zmenil=" & Logged)
        lcmd.AppendLine("AND LH.Zmeneno>dateadd(m,-12,getdate())")
        lcmd.AppendLine("AND LH.URLOkna LIKE '%<D>Prehled</D>%'")
        lcmd.AppendLine("GROUP BY P.ID")

        Return RemoteDB.SQL(lcmd.ToString)
    End Function

    ''' <summary>
    ''' Sets the group's assignment of a report. If no row exists it is inserted; if the value
    ''' differs it is updated. If the value is unchanged, RETURN ends the batch before any row is
    ''' read back, so the shared table is left as it is. Otherwise the affected row is loaded and
    ''' merged into the shared PrehledyPrirazeni table.
    ''' </summary>
    Friend Shared Sub NastavPrirazeniPrehledu(Skupina As clsUzivateleSkupina, Prehled As clsPrehled, Hodnota As Boolean)
        Dim lcmd As New Text.StringBuilder
        Dim lDT As DataTable

        lcmd.AppendLine("DECLARE @IDSkupiny as SMALLINT = " & clsSQLDatabase.NotNull(Skupina.ID))
        lcmd.AppendLine("DECLARE @IDPrehled as SMALLINT = " & clsSQLDatabase.NotNull(Prehled.ID))
        lcmd.AppendLine("DECLARE @Hodnota as BIT = " & If(Hodnota, "1", "0"))
        lcmd.AppendLine("DECLARE @PuvodniHodnota as BIT")
        lcmd.AppendLine("DECLARE @ID as SMALLINT")
        ' When no row matches, the SELECT assigns nothing, so @ID stays NULL and the insert branch
        ' runs.
        lcmd.AppendLine("SELECT @ID=ID, @PuvodniHodnota=Hodnota FROM PrehledyPrirazeni WHERE IDUzivateleSkupiny=@IDSkupiny AND IDPrehledy=@IDPrehled")
        lcmd.AppendLine("IF (@ID IS NULL)")
        lcmd.AppendLine("BEGIN")
        lcmd.AppendLine("   INSERT INTO PrehledyPrirazeni (IDUzivateleSkupiny, IDPrehledy, Hodnota, Zmenil, Zmeneno)")
        lcmd.AppendLine("   VALUES (@IDSkupiny, @IDPrehled, @Hodnota, " & Logged & ",GetDate())")
        ' SCOPE_IDENTITY() gives the new row's ID, so the reload below fetches exactly that row.
        lcmd.AppendLine("   SET @ID=SCOPE_IDENTITY()")
        lcmd.AppendLine("END ELSE IF (@PuvodniHodnota<>@Hodnota)")
        lcmd.AppendLine("   UPDATE PrehledyPrirazeni SET Hodnota=@Hodnota, Zmenil=" & Logged & ", Zmeneno=GetDate() WHERE ID=@ID")
        lcmd.AppendLine("ELSE")
        lcmd.AppendLine("   RETURN")
        lcmd.AppendLine(TableBasedCollection(Of clsPrehledPrirazeni, Short).LoadCommandForAllMembers & " AND ID=@ID")

        lDT = mRemoteDB.SQL(lcmd.ToString)
        If (lDT IsNot Nothing) AndAlso (lDT.Rows.Count > 0) Then
            TableBasedCollection(Of clsPrehledPrirazeni, Short).UpdateSharedTable(lDT)
        End If
    End Sub

    ''' <summary>
    ''' User-level version of NastavPrirazeniPrehledu with the same insert, update or RETURN flow,
    ''' keyed on IDUzivatele. Uzivatel.UzivateleSkupina must not be Nothing because its ID is read.
    ''' </summary>
    Friend Shared Sub NastavPrirazeniPrehledu(Uzivatel As clsUzivatel, Prehled As clsPrehled, Hodnota As Boolean)
        Dim lcmd As New Text.StringBuilder
        Dim lDT As DataTable

        lcmd.AppendLine("DECLARE @IDUzivatele SMALLINT = " & clsSQLDatabase.NotNull(Uzivatel.ID))
        lcmd.AppendLine("DECLARE @IDSkupiny SMALLINT = " & clsSQLDatabase.NotNull(Uzivatel.UzivateleSkupina.ID))
        lcmd.AppendLine("DECLARE @IDPrehled SMALLINT = " & clsSQLDatabase.NotNull(Prehled.ID))
        lcmd.AppendLine("DECLARE @Hodnota BIT = " & If(Hodnota, "1", "0"))
        lcmd.AppendLine("DECLARE @PuvodniHodnota as BIT")
        lcmd.AppendLine("DECLARE @ID SMALLINT")
        lcmd.AppendLine("SELECT @ID=ID, @PuvodniHodnota=Hodnota FROM PrehledyPrirazeni WHERE IDUzivatele=@IDUzivatele AND IDPrehledy=@IDPrehled")
        lcmd.AppendLine("IF (@ID IS NULL)")
        lcmd.AppendLine("BEGIN")
        lcmd.AppendLine("   INSERT INTO PrehledyPrirazeni (IDUzivatele, IDPrehledy, Hodnota, Zmenil, Zmeneno)")
        lcmd.AppendLine("   VALUES (@IDUzivatele, @IDPrehled, @Hodnota, " & Logged & ",GetDate())")
        lcmd.AppendLine("   SET @ID=SCOPE_IDENTITY()")
        lcmd.AppendLine("END ELSE IF (@PuvodniHodnota<>@Hodnota)")
        lcmd.AppendLine("   UPDATE PrehledyPrirazeni SET Hodnota=@Hodnota, Zmenil=" & Logged & ", Zmeneno=GetDate() WHERE ID=@ID")
        lcmd.AppendLine("ELSE")
        lcmd.AppendLine("   RETURN")
        lcmd.AppendLine(TableBasedCollection(Of clsPrehledPrirazeni, Short).LoadCommandForAllMembers & " AND ID=@ID")

        lDT = mRemoteDB.SQL(lcmd.ToString)
        If (lDT IsNot Nothing) AndAlso (lDT.Rows.Count > 0) Then
            TableBasedCollection(Of clsPrehledPrirazeni, Short).UpdateSharedTable(lDT)
        End If
    End Sub

    Friend Shared Sub SmazPrirazeniPrehledu(ID As Short)
        ' Deletes one assignment row by its ID; the shared PrehledyPrirazeni table is not updated
        ' here.
        RemoteDB.SQL("DELETE FROM PrehledyPrirazeni WHERE ID=" & clsSQLDatabase.NotNull(ID))
    End Sub

    ''' <summary>
    ''' Returns the IDs of reports assigned to the user. These are personal rows with Hodnota 1 plus
    ''' group rows with Hodnota 1 for reports that have no personal row. Example: the group assigns
    ''' report 4 but the user has a row for 4 with Hodnota 0, so 4 is left out.
    ''' </summary>
    Friend Shared Function PrirazenePrehledyUzivatele(Uzivatel As clsUzivatel) As DataTable
        Dim lcmd As New Text.StringBuilder
        lcmd.AppendLine("DECLARE @IDUzivatele SMALLINT = " & clsSQLDatabase.NotNull(Uzivatel.ID))
        lcmd.AppendLine("")
        lcmd.AppendLine("--nastavení, která jsou specifická pro konkrétního uživatele, nebude přepisovat nasavení pro jeho skupinu")
        lcmd.AppendLine("DECLARE @OsobniNastaveni TABLE (ID SMALLINT)")
        lcmd.AppendLine("DECLARE @Prehledy TABLE (ID SMALLINT)")
        lcmd.AppendLine("")
        lcmd.AppendLine("INSERT INTO @OsobniNastaveni (ID)")
        lcmd.AppendLine("SELECT PP.IDPrehledy")
        lcmd.AppendLine("FROM PrehledyPrirazeni PP")
        lcmd.AppendLine("WHERE PP.IDUzivatele=@IDUzivatele")
        lcmd.AppendLine("")
        lcmd.AppendLine("INSERT INTO @Prehledy (ID)")
        lcmd.AppendLine("SELECT PP.IDPrehledy")
        lcmd.AppendLine("FROM PrehledyPrirazeni PP")
        lcmd.AppendLine("WHERE PP.IDUzivatele=@IDUzivatele AND Hodnota=1")
        lcmd.AppendLine("")
        lcmd.AppendLine("INSERT INTO @Prehledy (ID)")
        lcmd.AppendLine("SELECT PP.IDPrehledy")
        lcmd.AppendLine("FROM PrehledyPrirazeni PP")
        lcmd.AppendLine("INNER JOIN Uzivatele U ON U.ID=@IDUzivatele")
        lcmd.AppendLine("WHERE PP.IDUzivateleSkupiny=U.IDUzivateleSkupiny AND PP.Hodnota=1 AND ")
        lcmd.AppendLine("PP.IDPrehledy NOT IN (SELECT ID FROM @OsobniNastaveni)")
        lcmd.AppendLine("")
        lcmd.AppendLine("SELECT ID FROM @Prehledy")

        Return RemoteDB.SQL(lcmd.ToString)
    End Function

    ''' <summary>
    ''' Tells whether the user may see the report. Remote users always may. Otherwise the personal
    ''' Hodnota wins over the group's. The FULL JOIN yields a row when only one side exists. With
    ''' neither, no row comes back and the method returns False.
    ''' </summary>
    Friend Shared Function MaUzivatelPrirazenPrehled(Uzivatel As clsUzivatel, Prehled As clsPrehled) As Boolean
        Dim lDT As DataTable
        Dim lcmd As New Text.StringBuilder

        If Uzivatel.IsRemote Then
            Return True
        End If

        lcmd.AppendLine("DECLARE @IDUzivatele SMALLINT = " & clsSQLDatabase.NotNull(Uzivatel.ID))
        lcmd.AppendLine("DECLARE @IDPrehledu SMALLINT = " & clsSQLDatabase.NotNull(Prehled.ID))
        lcmd.AppendLine("")
        lcmd.AppendLine("SELECT ISNULL(ISNULL(PU.Hodnota, PS.Hodnota), 0) AS Hodnota")
        lcmd.AppendLine("FROM(")
        lcmd.AppendLine("SELECT DISTINCT PP.Hodnota, PP.IDPrehledy")
        lcmd.AppendLine("FROM PrehledyPrirazeni PP")
        lcmd.AppendLine("WHERE IDUzivatele=@IDUzivatele AND IDPrehledy=@IDPrehledu) PU")
        lcmd.AppendLine("FULL JOIN(")
        lcmd.AppendLine("SELECT DISTINCT PP.Hodnota, PP.IDPrehledy")
        lcmd.AppendLine("FROM PrehledyPrirazeni PP")
        lcmd.AppendLine("INNER JOIN Uzivatele U ON U.ID=@IDUzivatele")
        lcmd.AppendLine("WHERE PP.IDUzivateleSkupiny=U.IDUzivateleSkupiny AND PP.IDPrehledy=@IDPrehledu ")
        lcmd.AppendLine(")PS ON PU.IDPrehledy=PS.IDPrehledy ")

        lDT = RemoteDB.SQL(lcmd.ToString)

        If lDT.Rows.Count > 0 Then
            ' The first row's BIT value becomes the Boolean result.
            Return lDT.Rows(0).Item("Hodnota")
        End If

        Return False
    End Function
#End Region

End Class
