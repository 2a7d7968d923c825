' Saves meal pickups, menu items and payments, and reverses pickup receivables. Each method builds
' a T-SQL batch as text and runs it on either the local database (LocalDB) or the remote one
' (RemoteDB). The local methods insert rows with JePreneseno = 0. UlozPolozku returns the pickup
' ID, which UlozPolozkuMenu then takes to link the menu's products to that pickup. The remote
' methods start with USE on the active catalogue. They fill a dbo.DoPlatby table variable and pass
' it to the server's payment procedure, so a reversal and its balancing payroll payment go in one
' batch.
Imports cz.solrovan.common
Imports cz.solrovan.common.clsSQLDatabase

Partial Public Class StravovaniDB
    Inherits sys.DBBase

    Friend Overloads Shared Sub StornujPohledavkuOdberu(Pohledavka As sys.clsPohledavka)
        Dim SQL As New Text.StringBuilder
        Dim DB As String
        Dim Server As String
        Dim TerminalID As Integer
        Dim UserID As Integer
        DB = sys.clsPripojeni.ActualSystemCatalog
        Server = sys.clsPripojeni.ActualServerName
        TerminalID = sys.DBBase.Jadro.Terminal.ID
        UserID = Logged

        SQL.AppendLine("USE [" & DB & "]")

        SQL.AppendLine("")
        ' The filter is raw SQL against alias P, so the ID goes through NotNullFiltr before it is
        ' inserted into the text.
        SQL.AppendLine(sys.DBBase.ZavolejStornoPohledavek("P.ID = " & clsSQLDatabase.NotNullFiltr(Pohledavka.ID), "STR"))
        SQL.AppendLine("")

        ' Only wage-deducted orders get the balancing payment. For any other order, only the
        ' storno call runs.
        If Pohledavka.Objednavka.SrazetZeMzdy Then
            Dim IDPlatby, HodnotaKlic As Guid
            Dim HodnotaKlicText As String

            'plnim do promennych GUID a Klic
            IDPlatby = Guid.NewGuid
            ' Key text is the upper-case hyphenated IDPlatby, then the terminal ID, then the UTC
            ' time five minutes earlier truncated to the hour, then a fixed suffix. Its SHA-1 is
            ' sent as the procedure's binary argument, so each part and their order must stay as
            ' they are.
            HodnotaKlicText = IDPlatby.ToString("D").ToUpper & TerminalID & DateTime.UtcNow.AddMinutes(-5).ToString("yyyy-MM-dd HH") & "SECRET_PLACEHOLDER"
            ' The row in @DP1 gets this second fresh GUID as its ID, while IDPlatby is the value
            ' passed to VlozPlatbyAPohledavky and hashed into the key.
            HodnotaKlic = Guid.NewGuid

            SQL.AppendLine("")
            SQL.AppendLine("DECLARE @DP1 as dbo.DoPlatby")
            SQL.AppendLine("DECLARE @IDPlatby AS UNIQUEIDENTIFIER = " & NotNull(HodnotaKlic))
            SQL.AppendLine("DECLARE @IDKlient AS INT =" & NotNull(Pohledavka.Klient.ID))
            SQL.AppendLine("DECLARE @IDKarty as INT =" & NotNull(Pohledavka.Karta.ID))
            SQL.AppendLine("DECLARE @TypSluzby AS VARCHAR(3) = 'DOB'")
            SQL.AppendLine("DECLARE @Zkratka AS VARCHAR(5) =  'VYB'")
            ' The description comes from Roos.GRS(1977) and is quoted by NotNull. The column is
            ' VARCHAR(50).
            SQL.AppendLine("DECLARE @Popis AS VARCHAR(50) = " & NotNull(Roos.GRS(1977)))
            SQL.AppendLine("DECLARE @Castka AS MONEY = " & NotNull(-Pohledavka.CastkaHotove))
            SQL.AppendLine("DECLARE @ZpusobPlatby as CHAR(1) = " & NotNull(sys.ZpusobyPlatby.ZeMzdy))
            SQL.AppendLine("")
            SQL.AppendLine("INSERT INTO @DP1 (ID, IDKlienti, IDKarty, TypSluzby, Zkratka, Popis, Castka, IDkZpusobyPlatby, KartaRucne, Vlozeno, Uhrazeno)")
            SQL.AppendLine("VALUES (@IDPlatby, @IDKlient, @IDKarty, @TypSluzby, @Zkratka, @Popis, @Castka, @ZpusobPlatby, 0, GETDATE(), GETDATE())")
            SQL.AppendLine("")
            ' Positional arguments are the payment GUID, terminal, logged user and the hex hash
            ' written as a 0x binary literal. The filled table goes by name as @DoPlatby.
            SQL.AppendLine("EXEC [dbo].[VlozPlatbyAPohledavky] " & NotNull(IDPlatby) &
                           ", " & TerminalID & ", " & UserID & ", 0x" & clsSifrovani.SHA1str(HodnotaKlicText) & ", @DoPlatby=@DP1")
            SQL.AppendLine("")
        End If

        Dim A As New clsSQLDatabase.QueryParams
        A.Transaction = True
        RemoteDB.SQL(SQL.ToString, A)
    End Sub

    Friend Overloads Shared Sub StornujPohledavkyOdberu(TabulkaIDPohledavek As String, CastkaHotovePohledavek As Decimal, Klient As sys.clsKlient, karta As sys.clsKarta)
        Dim SQL As New Text.StringBuilder
        Dim DB As String
        Dim Server As String
        Dim TerminalID As Integer
        Dim UserID As Integer

        DB = sys.clsPripojeni.ActualSystemCatalog
        Server = sys.clsPripojeni.ActualServerName

        TerminalID = sys.DBBase.Jadro.Terminal.ID
        UserID = Logged

        SQL.AppendLine("USE [" & DB & "]")

        SQL.AppendLine("")
        ' This text is inserted verbatim. It runs before the storno call, so the table variable
        ' exists by the time the filter reads it.
        SQL.AppendLine(TabulkaIDPohledavek)

        SQL.AppendLine("")
        SQL.AppendLine(sys.DBBase.ZavolejStornoPohledavek("P.ID IN (SELECT ID FROM @TabulkaPohledavek)", "STR"))
        SQL.AppendLine("")

        ' A payment is written only when a client is given. In that case karta must also be given,
        ' since its ID is read without a check.
        If Klient IsNot Nothing Then
            Dim IDPlatby, HodnotaKlic As Guid
            Dim HodnotaKlicText As String

            'plnim do promennych GUID a Klic
            IDPlatby = Guid.NewGuid
            HodnotaKlicText = IDPlatby.ToString("D").ToUpper & TerminalID & DateTime.UtcNow.AddMinutes(-5).ToString("yyyy-MM-dd HH") & "SECRET_PLACEHOLDER"
            HodnotaKlic = Guid.NewGuid

            SQL.AppendLine("")
            SQL.AppendLine("DECLARE @DP1 as dbo.DoPlatby")
            SQL.AppendLine("DECLARE @IDPlatby AS UNIQUEIDENTIFIER = " & NotNull(HodnotaKlic))
            SQL.AppendLine("DECLARE @IDKlient AS INT =" & NotNull(Klient.ID))
            SQL.AppendLine("DECLARE @IDKarty as INT =" & NotNull(karta.ID))
            SQL.AppendLine("DECLARE @TypSluzby AS VARCHAR(3) = 'DOB'")
            SQL.AppendLine("DECLARE @Zkratka AS VARCHAR(5) =  'VYB'")
            SQL.AppendLine("DECLARE @Popis AS VARCHAR(50) = " & NotNull(Roos.GRS(1977)))
            SQL.AppendLine("DECLARE @Castka AS MONEY = " & NotNull(-CastkaHotovePohledavek))
            SQL.AppendLine("DECLARE @ZpusobPlatby as CHAR(1) = " & NotNull(sys.ZpusobyPlatby.ZeMzdy))
            SQL.AppendLine("")
            SQL.AppendLine("INSERT INTO @DP1 (ID, IDKlienti, IDKarty, TypSluzby, Zkratka, Popis, Castka, IDkZpusobyPlatby, KartaRucne, Vlozeno, Uhrazeno)")
            SQL.AppendLine("VALUES (@IDPlatby, @IDKlient, @IDKarty, @TypSluzby, @Zkratka, @Popis, @Castka, @ZpusobPlatby, 0, GETDATE(), GETDATE())")
            SQL.AppendLine("")
            SQL.AppendLine("EXEC [dbo].[VlozPlatbyAPohledavky] " & NotNull(IDPlatby) &
                           ", " & TerminalID & ", " & UserID & ", 0x" & clsSifrovani.SHA1str(HodnotaKlicText) & ", @DoPlatby=@DP1")
            SQL.AppendLine("")
        End If

        Dim A As New clsSQLDatabase.QueryParams
        A.Transaction = True
        ' Timeout raised to 60 for the bulk storno. The single-receivable version leaves the
        ' default.
        A.TimeOut = 60
        RemoteDB.SQL(SQL.ToString, A)
    End Sub

    ''' <summary>
    ''' Inserts one pickup/receivable row into the local LOCOdberyAPohledavky and returns the ID
    ''' generated here. Callers can pass it to UlozPolozkuMenu before the row is transferred.
    ''' IDTypKontaUhrazeno and JePreneseno are fixed at 0.
    ''' </summary>
    Friend Overloads Shared Function UlozPolozku(Polozka As clsLOCOdberAPohledavka) As Guid
        Dim SQL As New Text.StringBuilder
        Dim MyID As Guid = Guid.NewGuid

        ' Product, card and passage variables are declared only when the object exists. The VALUES
        ' list below then writes NULL in their place, so each DECLARE condition must match its
        ' VALUES condition or the batch refers to an undeclared variable.
        If Not Polozka.LOCProdukt Is Nothing Then SQL.AppendLine("DECLARE @IDLOCProdukty as INT = " & NotNull(Polozka.LOCProdukt.ID))
        SQL.AppendLine("DECLARE @IDLOCKlienti as INT = " & NotNull(Polozka.LOCKlient.ID))
        If Not Polozka.LOCKarta Is Nothing Then SQL.AppendLine("DECLARE @IDLOCKarty as INT = " & NotNull(Polozka.LOCKarta.ID))
        SQL.AppendLine("DECLARE @IDLOCObjednavka as INT = " & NotNull(Polozka.LOCObjednavkaStravovani.ID))
        SQL.AppendLine("DECLARE @PohledavkyID as uniqueidentifier = " & NotNull(Polozka.PohledavkyID))
        If Not Polozka.LOCPruchod Is Nothing Then SQL.AppendLine("DECLARE @IDLOCPruchody as uniqueidentifier = " & NotNull(Polozka.LOCPruchod.ID))
        SQL.AppendLine("DECLARE @ID as uniqueidentifier = " & NotNull(MyID))
        SQL.AppendLine("DECLARE @IDOmezeni as SMALLINT = " & NotNull(Polozka.IDOmezeni))
        SQL.AppendLine("DECLARE @DatumOdberu as DATETIME = " & NotNull(Polozka.DatumOdberu))
        SQL.AppendLine("DECLARE @TypSluzby as VARCHAR(3) = " & NotNull(Polozka.TypSluzby))
        SQL.AppendLine("DECLARE @Popis as VARCHAR(50) = " & NotNull(Polozka.Popis))
        SQL.AppendLine("DECLARE @Zkratka as VARCHAR(5) = " & NotNull(Polozka.Zkratka))
        SQL.AppendLine("DECLARE @IDZdroje as SMALLINT = " & NotNull(Polozka.ZdrojeID))
        SQL.AppendLine("DECLARE @CastkaHotove as MONEY = " & NotNull(Polozka.CastkaHotove))
        SQL.AppendLine("DECLARE @CastkaFaktura as MONEY = " & NotNull(Polozka.CastkaFaktura))
        SQL.AppendLine("DECLARE @DUZP as DATE = " & NotNull(Polozka.DUZP))
        ' SazbaDPH gets an explicit NULL declaration when absent. Unlike the optional IDs, the
        ' VALUES list always uses @SazbaDPH.
        If Polozka.SazbaDPH IsNot Nothing Then SQL.AppendLine("DECLARE @SazbaDPH as TINYINT = " & NotNull(Polozka.SazbaDPH)) Else SQL.AppendLine("DECLARE @SazbaDPH as TINYINT =  NULL")
        ' The Boolean is passed as its text form ("True"/"False"), which SQL Server converts to
        ' BIT 1/0.
        SQL.AppendLine("DECLARE @KartaRucne as BIT = " & NotNull(Polozka.KartaRucne.ToString))
        SQL.AppendLine("DECLARE @IDUzivateleZadal as SMALLINT = " & NotNull(Logged))
        SQL.AppendLine("")
        SQL.AppendLine("INSERT INTO LOCOdberyAPohledavky (ID, IDLOCProdukty, IDLOCKlienti, IDLOCKarty, IDLOCObjednavkyStravovani, PohledavkyID, IDLOCPruchody, IDOmezeni, DatumOdberu, TypSluzby,")
        SQL.AppendLine("                                  Zkratka, Popis, ZdrojeID, CastkaHotove, CastkaFaktura, DUZP, SazbaDPH, KartaRucne, IDTypKontaUhrazeno, IDUzivateleZadal, JePreneseno)")
        SQL.AppendLine("VALUES (")
        SQL.AppendLine("@ID, ")
        If Not Polozka.LOCProdukt Is Nothing Then SQL.AppendLine("@IDLOCProdukty, ") Else SQL.AppendLine("NULL, ")
        SQL.AppendLine("@IDLOCKlienti, ")
        If Not Polozka.LOCKarta Is Nothing Then SQL.AppendLine("@IDLOCKarty, ") Else SQL.AppendLine("NULL, ")
        SQL.AppendLine("@IDLOCObjednavka, @PohledavkyID, ")
        If Not Polozka.LOCPruchod Is Nothing Then SQL.AppendLine("@IDLOCPruchody, ") Else SQL.AppendLine("NULL, ")
        ' @IDOmezeni is always declared, but NULL is written directly when the property is
        ' Nothing.
        If Polozka.IDOmezeni IsNot Nothing Then SQL.AppendLine("@IDOmezeni, ") Else SQL.AppendLine("NULL, ")
        SQL.AppendLine("@DatumOdberu, @TypSluzby, @Zkratka, @Popis, @IDZdroje, @CastkaHotove,  @CastkaFaktura,")
        SQL.AppendLine("@DUZP, @SazbaDPH, @KartaRucne, 0 , @IDUzivateleZadal, 0)")

        LocalDB.SQL(SQL.ToString)

        Return MyID
    End Function

    ''' <summary>
    ''' Records a one-off order: it has the same shape as UlozPolozku, but service type,
    ''' description, abbreviation, source, both amounts and VAT rate are empty or zero, and
    ''' JenomOdber = 1 marks the row as a pickup only. The generated ID is not returned.
    ''' </summary>
    Public Shared Sub UlozObjednavkuJednorazovu(Polozka As clsLOCOdberAPohledavka)
        Dim SQL As New Text.StringBuilder
        Dim MyID As Guid = Guid.NewGuid

        If Not Polozka.LOCProdukt Is Nothing Then SQL.AppendLine("DECLARE @IDLOCProdukty as INT = " & NotNull(Polozka.LOCProdukt.ID))
        SQL.AppendLine("DECLARE @IDLOCKlienti as INT = " & NotNull(Polozka.LOCKlient.ID))
        If Not Polozka.LOCKarta Is Nothing Then SQL.AppendLine("DECLARE @IDLOCKarty as INT = " & NotNull(Polozka.LOCKarta.ID))
        SQL.AppendLine("DECLARE @IDLOCObjednavka as INT = " & NotNull(Polozka.LOCObjednavkaStravovani.ID))
        SQL.AppendLine("DECLARE @PohledavkyID as uniqueidentifier = " & NotNull(Polozka.PohledavkyID))
        If Not Polozka.LOCPruchod Is Nothing Then SQL.AppendLine("DECLARE @IDLOCPruchody as uniqueidentifier = " & NotNull(Polozka.LOCPruchod.ID))
        SQL.AppendLine("DECLARE @ID as uniqueidentifier = " & NotNull(MyID))
        SQL.AppendLine("DECLARE @IDOmezeni as SMALLINT = " & NotNull(Polozka.IDOmezeni))
        SQL.AppendLine("DECLARE @DatumOdberu as DATETIME = " & NotNull(Polozka.DatumOdberu))
        SQL.AppendLine("DECLARE @TypSluzby as VARCHAR(3) = ''")
        SQL.AppendLine("DECLARE @Popis as VARCHAR(50) = ''")
        SQL.AppendLine("DECLARE @Zkratka as VARCHAR(5) = ''")
        SQL.AppendLine("DECLARE @IDZdroje as SMALLINT = 0")
        SQL.AppendLine("DECLARE @CastkaHotove as MONEY = 0.0")
        SQL.AppendLine("DECLARE @CastkaFaktura as MONEY = 0.0")
        SQL.AppendLine("DECLARE @DUZP as DATE = " & NotNull(Polozka.DUZP))
        SQL.AppendLine("DECLARE @SazbaDPH as TINYINT = 0")
        SQL.AppendLine("DECLARE @KartaRucne as BIT = " & NotNull(Polozka.KartaRucne.ToString))
        SQL.AppendLine("DECLARE @IDUzivateleZadal as SMALLINT = " & NotNull(Logged))
        SQL.AppendLine("")
        SQL.AppendLine("INSERT INTO LOCOdberyAPohledavky (ID, IDLOCProdukty, IDLOCKlienti, IDLOCKarty, IDLOCObjednavkyStravovani, PohledavkyID, IDLOCPruchody, IDOmezeni, DatumOdberu, TypSluzby,")
        SQL.AppendLine("                                  Zkratka, Popis, ZdrojeID, CastkaHotove, CastkaFaktura, DUZP, SazbaDPH, KartaRucne, IDTypKontaUhrazeno, IDUzivateleZadal, JenomOdber, JePreneseno)")
        SQL.AppendLine("VALUES (")
        SQL.AppendLine("@ID, ")
        If Not Polozka.LOCProdukt Is Nothing Then SQL.AppendLine("@IDLOCProdukty, ") Else SQL.AppendLine("NULL, ")
        SQL.AppendLine("@IDLOCKlienti, ")
        If Not Polozka.LOCKarta Is Nothing Then SQL.AppendLine("@IDLOCKarty, ") Else SQL.AppendLine("NULL, ")
        SQL.AppendLine("@IDLOCObjednavka, @PohledavkyID, ")
        If Not Polozka.LOCPruchod Is Nothing Then SQL.AppendLine("@IDLOCPruchody, ") Else SQL.AppendLine("NULL, ")
        If Polozka.IDOmezeni IsNot Nothing Then SQL.AppendLine("@IDOmezeni, ") Else SQL.AppendLine("NULL, ")
        SQL.AppendLine("@DatumOdberu, @TypSluzby, @Zkratka, @Popis, @IDZdroje, @CastkaHotove,  @CastkaFaktura,")
        ' The trailing values map to IDTypKontaUhrazeno = 0, JenomOdber = 1 and JePreneseno = 0,
        ' in the column order of the INSERT list.
        SQL.AppendLine("@DUZP, @SazbaDPH, @KartaRucne, 0 , @IDUzivateleZadal, 1 , 0)")
        LocalDB.SQL(SQL.ToString)
    End Sub

    ''' <summary>
    ''' Adds one product of a composed menu to an existing pickup in LOCSlozeneVydeje. The row's own
    ''' ID comes from NEWID() on the server. Several calls with the same IDOdberu build up the whole
    ''' menu.
    ''' </summary>
    Friend Overloads Shared Sub UlozPolozkuMenu(IDOdberu As Guid, IDProduktu As Integer)
        Dim SQL As New Text.StringBuilder

        SQL.AppendLine("DECLARE @IDOdberu as uniqueidentifier = " & NotNull(IDOdberu))
        SQL.AppendLine("DECLARE @IDProdukty as INT = " & NotNull(IDProduktu))
        SQL.AppendLine("")
        SQL.AppendLine("INSERT INTO LOCSlozeneVydeje(ID, IDLOCOdbery, IDLOCProdukty, JePreneseno)")
        SQL.AppendLine("SELECT NEWID(),  @IDOdberu, @IDProdukty, 0")
        SQL.AppendLine("")

        LocalDB.SQL(SQL.ToString)
    End Sub

    Friend Overloads Shared Function UlozPlatbu(Polozka As clsLOCPlatba) As Guid
        Dim SQL As New Text.StringBuilder
        Dim T As DataTable

        SQL.AppendLine("DECLARE @UNIQID AS TABLE(ID uniqueidentifier)")
        SQL.AppendLine("DECLARE @IDLOCKlienti as INT = " & NotNull(Polozka.LOCKlient.ID))
        If Not Polozka.LOCKarta Is Nothing Then SQL.AppendLine("DECLARE @IDLOCKarty as INT = " & NotNull(Polozka.LOCKarta.ID))
        SQL.AppendLine("DECLARE @TypSluzby as VARCHAR(3) = " & NotNull(Polozka.TypSluzby))
        SQL.AppendLine("DECLARE @Popis as VARCHAR(50) = " & NotNull(Polozka.Popis))
        SQL.AppendLine("DECLARE @Zkratka as VARCHAR(5) = " & NotNull(Polozka.Zkratka))
        SQL.AppendLine("DECLARE @Castka as MONEY = " & NotNull(Polozka.Castka))
        ' ChrW turns the numeric payment-method code into its single character for the CHAR
        ' column.
        SQL.AppendLine("DECLARE @IDkZpusobyPlatby as CHAR = " & NotNull(ChrW(Polozka.IDkZpusobyPlatby)))
        SQL.AppendLine("DECLARE @KartaRucne as BIT = " & NotNull(Polozka.KartaRucne.ToString))
        SQL.AppendLine("DECLARE @IDUzivateleZadal as SMALLINT = " & NotNull(Logged))
        SQL.AppendLine("")
        SQL.AppendLine("INSERT INTO LOCPlatby (ID, IDLOCKlienti, TypyKontID, IDLOCKarty , TypSluzby, Zkratka, Popis, Castka, IDkZpusobyPlatby, KartaRucne, Vlozeno, Uhrazeno, JePreneseno)")
        SQL.AppendLine("OUTPUT inserted.ID INTO  @UNIQID (ID)")
        SQL.AppendLine("SELECT newid(), ")
        SQL.AppendLine("@IDLOCKlienti, ")
        ' TypyKontID is always stored as NULL for local payments.
        SQL.AppendLine("NULL, ")
        If Not Polozka.LOCKarta Is Nothing Then SQL.AppendLine("@IDLOCKarty, ") Else SQL.AppendLine("NULL, ")
        SQL.AppendLine("@TypSluzby, @Zkratka, @Popis, @Castka, @IDkZpusobyPlatby,")
        SQL.AppendLine("@KartaRucne, GETDATE(), GETDATE(), 0")
        SQL.AppendLine("")
        SQL.AppendLine("SELECT ID FROM @UNIQID")

        T = LocalDB.SQL(SQL.ToString)

        ' If the batch returns no row, Nothing is returned, which for a Guid result gives its
        ' default value, not an error.
        If T.Rows.Count > 0 Then
            Return T.Rows(0).Item(0)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Writes a payment straight to the remote database through the DoPlatby table and the shared
    ''' procedure call, and returns the ID generated here. Unlike the reversal methods, the card may
    ''' be absent and becomes NULL, and XActAbort is set along with the transaction.
    ''' </summary>
    Friend Shared Function UlozPlatbuDoVzdaleneDatabaze(Polozka As clsLOCPlatba) As Guid
        Dim SQL As New Text.StringBuilder
        Dim DB As String
        Dim Server As String
        Dim ID As Guid
        Dim Tabulky As sys.DBBase.NazvyTabulek

        DB = sys.clsPripojeni.ActualSystemCatalog
        Server = sys.clsPripojeni.ActualServerName

        ID = Guid.NewGuid
        Tabulky = New sys.DBBase.NazvyTabulek
        ' Tells ZavolejVlozPlatbyAPohledavky which table variable holds the payments. It must
        ' equal the name declared below.
        Tabulky.Platby = "@DP1"

        SQL.AppendLine("")
        SQL.AppendLine("USE [" & DB & "]")
        SQL.AppendLine("DECLARE @DP1 as dbo.DoPlatby")
        SQL.AppendLine("DECLARE @IDPlatby AS UNIQUEIDENTIFIER = " & NotNull(ID))
        SQL.AppendLine("DECLARE @IDKlient AS INT =" & NotNull(Polozka.LOCKlient.ID))
        If Not Polozka.LOCKarta Is Nothing Then
            SQL.AppendLine("DECLARE @IDKarty as INT = " & NotNull(Polozka.LOCKarta.ID))
        Else
            SQL.AppendLine("DECLARE @IDKarty as INT = NULL ")
        End If

        SQL.AppendLine("DECLARE @TypSluzby AS VARCHAR(3) = " & NotNull(Polozka.TypSluzby))
        SQL.AppendLine("DECLARE @Zkratka AS VARCHAR(5) =  " & NotNull(Polozka.Zkratka))
        SQL.AppendLine("DECLARE @Popis AS VARCHAR(50) = " & NotNull(Polozka.Popis))
        SQL.AppendLine("DECLARE @Castka AS MONEY = " & NotNull(Polozka.Castka))
        SQL.AppendLine("DECLARE @ZpusobPlatby as CHAR(1) = " & NotNull(ChrW(Polozka.IDkZpusobyPlatby)))
        SQL.AppendLine("")
        SQL.AppendLine("INSERT INTO @DP1 (ID, IDKlienti, IDKarty, TypSluzby, Zkratka, Popis, Castka, IDkZpusobyPlatby, KartaRucne, Vlozeno, Uhrazeno)")
        ' KartaRucne is fixed at 0 here, whatever the property on Polozka says.
        SQL.AppendLine("VALUES (@IDPlatby, @IDKlient, @IDKarty, @TypSluzby, @Zkratka, @Popis, @Castka, @ZpusobPlatby, 0, GETDATE(), GETDATE())")
        SQL.AppendLine("")
        SQL.AppendLine(sys.DBBase.ZavolejVlozPlatbyAPohledavky(Tabulky))
        SQL.AppendLine("")

        Dim A As New clsSQLDatabase.QueryParams
        A.Transaction = True
        A.XActAbort = True
        RemoteDB.SQL(SQL.ToString, A)

        Return ID
    End Function

    ''' <summary>
    ''' Works out a menu price from a stored formula. It sums the cash and invoice prices of the
    ''' menu's items, puts the sums into the formula text and evaluates it with dynamic SQL. It
    ''' returns one row with the Hotove and Faktura columns.
    ''' </summary>
    Friend Shared Function VypoctiCenuMenu(TabulkaCeny As String, VzorecMenu As clsLOCVzorecMenu) As DataTable
        Dim SQL As New Text.StringBuilder

        SQL.AppendLine("DECLARE @IDVzorceMenu as SMALLINT = " & NotNull(VzorecMenu.ID))
        SQL.AppendLine("DECLARE @CenaCelkemHotove as MONEY")
        SQL.AppendLine("DECLARE @CenaCelkemFaktura as MONEY")
        SQL.AppendLine("DECLARE @VzorecMenuHotove as VARCHAR(500)")
        SQL.AppendLine("DECLARE @VzorecMenuFaktura as VARCHAR(500)")
        SQL.AppendLine("DECLARE @VzorceMenu as TABLE (ID SMALLINT, VzorecHotove VARCHAR(500), VzorecFaktura VARCHAR(500))")
        SQL.AppendLine("DECLARE @Ceny as TABLE(Hotove MONEY, Faktura MONEY)")
        ' TabulkaCeny is inserted verbatim. This is where the caller declares and fills the table
        ' variable the sum below joins on.
        SQL.AppendLine(TabulkaCeny)
        SQL.AppendLine("")
        SQL.AppendLine("INSERT INTO @VzorceMenu (ID, VzorecHotove, VzorecFaktura)")
        SQL.AppendLine("SELECT ID, VzorecHotove, VzorecFaktura FROM LOCVzorceMenu")
        SQL.AppendLine("WHERE ID = @IDVzorceMenu")
        SQL.AppendLine("")
        ' If the join finds no rows, both sums are NULL, and ISNULL below turns them into 0.0.
        SQL.AppendLine("SELECT  @CenaCelkemHotove=SUM(CastkaHotove), @CenaCelkemFaktura = SUM(CastkaFaktura)")
        SQL.AppendLine("FROM LOCVypocteneCeny")
        SQL.AppendLine("INNER JOIN @Menu AS M ON LOCVypocteneCeny.ID = M.IDVypocteneCeny") '--V tomto miste je nutne uz predpokladat Tabulku Menu ktera obsahuje IDVypocteneCeny z LOCVypocteneCeny.
        SQL.AppendLine("")
        SQL.AppendLine("SELECT @VzorecMenuHotove = VzorecHotove, @VzorecMenuFaktura = VzorecFaktura")
        SQL.AppendLine("FROM @VzorceMenu WHERE ID = @IDVzorceMenu")
        SQL.AppendLine("")
        ' Commas are replaced first, so decimal commas in the stored formula do not become column
        ' separators in the dynamic SELECT. Then the token is replaced by the sum. For example,
        ' "[SoucetCenHotove]*0,9" with items 60 + 40 becomes "100.00*0.9".
        SQL.AppendLine("SET @VzorecMenuHotove = REPLACE(REPLACE(@VzorecMenuHotove, ',', '.'), '[SoucetCenHotove]', ISNULL(@CenaCelkemHotove, 0.0))")
        SQL.AppendLine("SET @VzorecMenuFaktura =  REPLACE(REPLACE(@VzorecMenuFaktura, ',', '.'), '[SoucetCenFaktura]', ISNULL(@CenaCelkemFaktura,0.0))")
        SQL.AppendLine("")
        SQL.AppendLine("INSERT INTO @Ceny")
        ' The two formulas are joined into one SELECT that returns two columns, which must match
        ' the two columns of @Ceny. A formula that yields a third column or a non-numeric value
        ' makes this insert fail.
        SQL.AppendLine("EXEC('SELECT ' + @VzorecMenuHotove + ' , ' + @VzorecMenuFaktura)")
        SQL.AppendLine("")
        SQL.AppendLine("SELECT * FROM @Ceny")
        SQL.AppendLine("")
        Return LocalDB.SQL(SQL.ToString)
    End Function
End Class
