Imports System.Data
Imports System.Reflection
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports Xunit

Namespace Sys

    ''' <summary>
    ''' Řádky Pripojeni a Parametry pro testy systému (TableFromXML + SetSharedTable). Když už sdílenou
    ''' tabulku naplnil jiný test, řádky se do ní přidají.
    ''' </summary>
    Public NotInheritable Class SysTestData
        Private Shared mHotovo As Boolean

        ''' <summary>
        ''' The constant feeds both the System row below and the assertion in the connection test,
        ''' so the two cannot drift apart.
        ''' </summary>
        Public Const SystemovyKatalog As String = "ISKAM_Test"

        ''' <summary>
        ''' Serializes the table with its schema into XML and reparses it with
        ''' clsSQLDatabase.TableFromXML under the same table name, so the collections receive a
        ''' table built by the library's own XML loader rather than the hand-built DataTable.
        ''' </summary>
        Public Shared Function ZXML(dt As DataTable) As DataTable
            Dim sw As New IO.StringWriter
            dt.WriteXml(sw, XmlWriteMode.WriteSchema)
            Return clsSQLDatabase.TableFromXML(sw.ToString, dt.TableName)
        End Function

        ''' <summary>
        ''' Each branch calls ZXML itself, so the fallback gets its own freshly parsed copy of the
        ''' rows. The test IDs are chosen per class so rows added this way do not collide in the
        ''' shared tables.
        ''' </summary>
        Public Shared Sub Vloz(Of T As {New, DataRowBasedObject}, K)(dt As DataTable)
            Try
                TableBasedCollection(Of T, K).UpdateSharedTable(ZXML(dt))
            Catch ex As Exception
                ' Sdílená tabulka ještě není (načetla by se ze serveru): dostane tyto řádky.
                TableBasedCollection(Of T, K).SetSharedTable(ZXML(dt))
            End Try
        End Sub

        ''' <summary>
        ''' Guards mHotovo; xUnit runs test classes in parallel, and several of them call Zajisti.
        ''' </summary>
        Private Shared ReadOnly mZamek As New Object

        ''' <summary>
        ''' Tests call this before they read Pripojeni or Parametry rows. Napln runs at most once
        ''' per process because mHotovo is only read and set under the lock. If Napln throws,
        ''' mHotovo stays False and the next call tries again.
        ''' </summary>
        Public Shared Sub Zajisti()
            SyncLock mZamek
                If Not mHotovo Then Napln()
                mHotovo = True
            End SyncLock
        End Sub

        ''' <summary>
        ''' Builds the Pripojeni and Parametry tables in memory and pushes each through Vloz with
        ''' its collection and key type.
        ''' </summary>
        Private Shared Sub Napln()

            Dim p As New DataTable("Pripojeni")
            p.Columns.Add("ID", GetType(Short))
            p.Columns.Add("Test", GetType(Boolean))
            p.Columns.Add("Param", GetType(String))
            p.Columns.Add("Value", GetType(String))
            ' Param and Value are stored encrypted with clsSifrovani.EncryptAES. The connection
            ' test expects DejParamAndValue to return them decoded.
            Dim Radek = Sub(id As Short, test As Boolean, param As String, value As String) p.Rows.Add(id, test, clsSifrovani.EncryptAES(param), clsSifrovani.EncryptAES(value))
            ' Rows with Test=False make up the normal connection. The connection test expects
            ' DataSource, System and Credentials from these rows to compose the Data Source,
            ' Initial Catalog and User ID parts, in that order.
            Radek(1, False, "DataSource", "sqlserver.test")
            ' The connection test expects this value to appear after "User ID=" verbatim, and
            ' expects the row with ID 2 to be reported as special.
            Radek(2, False, "Credentials", "iskam;Password=tajne")
            Radek(3, False, "System", SystemovyKatalog)
            Radek(4, False, "Hotel", "ISKAM_Hotel")
            Radek(5, False, "Local", "ISKAM_Lokal")
            ' Rows with Test=True are what DejConnectionString(..., True) is expected to use, for
            ' example Data Source sqlserver.demo and Initial Catalog ISKAM_Demo.
            Radek(6, True, "System", "ISKAM_Demo")
            Radek(7, True, "DataSource", "sqlserver.demo")
            Radek(8, True, "Credentials", "demo;Password=x")
            Radek(9, True, "Local", "ISKAM_Lokal")
            Vloz(Of clsPripojeni, Short)(p)

            ' The SMS test reads its prefix rules from these rows. It expects a missing prefix to
            ' become +420, and only numbers starting with +420602 or +420777 to pass.
            Dim par As New DataTable("Parametry")
            par.Columns.Add("ID", GetType(Short))
            par.Columns.Add("Data", GetType(String))
            par.Columns.Add("Zmenil", GetType(Short))
            par.Columns.Add("Zmeneno", GetType(Date))
            par.Rows.Add(CShort(175), "+420", CShort(1), #1/2/2024#)
            par.Rows.Add(CShort(176), "+420602,+420777", CShort(1), #1/2/2024#)
            Vloz(Of clsParametr, Short)(par)
        End Sub

        ''' <summary>
        ''' Záznamy logu chyb s příkazy, které datová vrstva během Akce poslala: bez serveru příkaz selže,
        ''' clsSQLDatabase ho zaloguje a LogError ho na nenastaveném připojení logu odloží mezi odložené
        ''' dotazy (soukromé mOdlozeneDotazy), odkud se přečtou. Připojení logu se pak vrátí.
        ''' </summary>
        Public Shared Function OdeslaneDotazy(Akce As Action) As List(Of String)
            ' Fronta is the list object held in the private instance field of the "TestLog"
            ' database. Queries that LogError defers there are read from this same reference after
            ' Akce runs.
            Dim Fronta = CType(GetType(clsSQLDatabase).GetField("mOdlozeneDotazy", BindingFlags.NonPublic Or BindingFlags.Instance) _
                                 .GetValue(clsSQLDatabase.GetDatabase("TestLog")), List(Of String))
            ' The log connection is redirected to "TestLog" only for the duration of Akce and
            ' restored in Finally.
            Dim Puvodni = clsLogError.ConnectionNameForLogError
            clsLogError.ConnectionNameForLogError = "TestLog"
            Try
                Akce()
                ' ToList copies the queries under the lock, so clearing the list in Finally does
                ' not empty the returned result.
                SyncLock Fronta
                    Return Fronta.ToList
                End SyncLock
            Finally
                ' Clearing runs on success and on failure alike, so the next call starts with an
                ' empty list.
                SyncLock Fronta
                    Fronta.Clear()
                End SyncLock
                clsLogError.ConnectionNameForLogError = Puvodni
            End Try
        End Function

        ''' <summary>Soukromá nebo Friend metoda třídy z knihovny systému.</summary>
        Public Shared Function Zavolej(Typ As Type, Nazev As String, ParamArray Argumenty() As Object) As Object
            ' Matches by name and argument count only, not by parameter types. First throws
            ' InvalidOperationException when nothing matches.
            Dim m = Typ.GetMethods(BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance) _
                .Where(Function(x) x.Name = Nazev AndAlso x.GetParameters.Length = Argumenty.Length).First
            Try
                ' For a static method all arguments are passed. Otherwise the first argument is
                ' the target object and the remaining ones are the call arguments.
                Return m.Invoke(If(m.IsStatic, Nothing, Argumenty(0)), If(m.IsStatic, Argumenty, Argumenty.Skip(1).ToArray))
            Catch ex As TargetInvocationException
                ' Rethrowing the inner exception lets Assert.Throws in callers see the real
                ' exception type instead of TargetInvocationException.
                Throw ex.InnerException
            End Try
        End Function
    End Class

    ''' <summary>Heslo ověřené na řádku uživatele (SHA1 v Passwd).</summary>
    Public Class SysUzivatelTests
        ''' <summary>
        ''' Relies on the user row prepared by CoreTestData. The check is case-sensitive, and an
        ''' empty password is rejected.
        ''' </summary>
        <Fact>
        Public Sub HesloSeOveriProtiHashiVRadku()
            CoreTestData.Zajisti()
            Dim u = TableBasedCollection(Of clsUzivatel, Short).GetItem(CoreTestData.IDUzivatele)
            Assert.True(u.OverHeslo("heslo"))
            Assert.False(u.OverHeslo("Heslo"))
            Assert.False(u.OverHeslo(""))
            Assert.False(u.IsRemote)
            Assert.False(u.IsJobworker)
        End Sub
    End Class

    ''' <summary>Soubor stlačený do textu tabulky Updater a zpět.</summary>
    Public Class SysUpdaterTests
        <Fact>
        Public Sub SouborProjdeKompresiDoTextuAZpet()
            ' GetTempFileName creates both files empty; Finally deletes them even when an
            ' assertion fails.
            Dim Zdroj = IO.Path.GetTempFileName
            Dim Cil = IO.Path.GetTempFileName
            Try
                ' 200 repeats of a 19-character text plus "konec" give 3805 bytes. The repetition
                ' compresses well enough that the Base64 text, which is about 4/3 the size of the
                ' compressed bytes, still comes out shorter than the input.
                Dim Data = Text.Encoding.UTF8.GetBytes(String.Concat(Enumerable.Repeat("ISKAM aktualizace; ", 200)) & "konec")
                IO.File.WriteAllBytes(Zdroj, Data)
                Dim Retezec = CStr(SysTestData.Zavolej(GetType(clsUpdater), "CompressFileAsString", Zdroj))
                ' FromBase64String throws FormatException on invalid input, so this call alone
                ' asserts the string is valid Base64.
                Convert.FromBase64String(Retezec)
                Assert.True(Retezec.Length < Data.Length)
                ' Writes the decoded bytes over the empty temp file Cil, which is then compared
                ' byte for byte with the source.
                SysTestData.Zavolej(GetType(clsUpdater), "DecompressStringAsFile", Retezec, Cil)
                Assert.Equal(Data, IO.File.ReadAllBytes(Cil))
            Finally
                IO.File.Delete(Zdroj)
                IO.File.Delete(Cil)
            End Try
        End Sub

        <Fact>
        Public Sub SouborMimoSlozkuProgramuSeNestahne()
            ' The folder path ends with a separator, as JeVeSlozce receives it here.
            Dim Slozka = IO.Path.GetTempPath & "iskam" & IO.Path.DirectorySeparatorChar
            Assert.True(CBool(SysTestData.Zavolej(GetType(clsUpdater), "JeVeSlozce", Slozka, "moduly/Hotel.dll")))
            ' A relative path that climbs out with ".." must be rejected, while a subfolder path
            ' inside is accepted.
            Assert.False(CBool(SysTestData.Zavolej(GetType(clsUpdater), "JeVeSlozce", Slozka, "../jinde.dll")))
        End Sub
    End Class

    ''' <summary>clsINI zapíše a přečte hodnoty sekcí v XML souboru.</summary>
    Public Class SysINITests
        <Fact>
        Public Sub HodnotySeZapisouAPrectouPoSekcich()
            ' clsINI.IniFile is shared state, so it is saved here and restored in Finally.
            Dim Puvodni = clsINI.IniFile
            ' A fresh GUID in the name guarantees the file does not exist yet, which the first
            ' assertion depends on.
            Dim Soubor = IO.Path.Combine(IO.Path.GetTempPath, "iskam-test-" & Guid.NewGuid.ToString & ".ini")
            clsINI.IniFile = Soubor
            Try
                Assert.False(clsINI.Existuje)
                clsINI.Uloz("Pripojeni", "Server", "sqlserver")
                clsINI.Uloz("Pripojeni", "Katalog", "ISKAM")
                clsINI.Uloz("Okno", "Sirka", "800")
                ' Writing an existing key again overwrites its value instead of adding a second
                ' entry.
                clsINI.Uloz("Pripojeni", "Server", "jiny")
                Assert.True(clsINI.Existuje)
                Assert.Equal("jiny", clsINI.Cti("Pripojeni", "Server"))
                Assert.Equal("ISKAM", clsINI.Cti("Pripojeni", "Katalog"))
                Assert.Equal("800", clsINI.Cti("Okno", "Sirka"))
                ' A key that was never written reads as an empty string.
                Assert.Equal("", clsINI.Cti("Okno", "Vyska"))
                ' Three writes to Pripojeni must still leave exactly one Pripojeni element in the
                ' XML.
                Assert.Equal(1, Xml.Linq.XDocument.Load(Soubor).Root.Elements("Pripojeni").Count)
            Finally
                clsINI.IniFile = Puvodni
                IO.File.Delete(Soubor)
            End Try
        End Sub
    End Class

    ''' <summary>Rozsah dat parametru a jeho textový tvar "dd.MM.yyyy;dd.MM.yyyy".</summary>
    Public Class SysRozsahDatTests
        <Fact>
        Public Sub RozsahSeZapiseAPrectePresText()
            ' Data renders the range as dd.MM.yyyy, start and end joined by ';'.
            Dim r As New clsParametr.RozsahDat(#3/1/2024#, #3/31/2024#)
            Assert.Equal("01.03.2024;31.03.2024", r.Data)
            ' Assigning a String works through RozsahDat's conversion from String, which parses
            ' the same format.
            Dim z As clsParametr.RozsahDat = "01.03.2024;31.03.2024"
            Assert.True(z = r)
            z.NastavData("02.03.2024;31.03.2024")
            Assert.True(z <> r)
            Assert.Equal(#3/2/2024#, z.Zacatek)
            ' A single date without ';' is rejected with ArgumentException.
            Assert.Throws(Of ArgumentException)(Sub() z.NastavData("01.03.2024"))
            ' An empty string resets the range to today through tomorrow.
            z.NastavData("")
            Assert.Equal(Today, z.Zacatek)
            Assert.Equal(Today.AddDays(1), z.Konec)
        End Sub
    End Class

    ''' <summary>Data pro šablonu dopisu z XML a zpět.</summary>
    Public Class SysDataProSablonuTests
        <Fact>
        Public Sub DataSeNactouZXMLAVratiStejne()
            ' The declaration says utf-16, and getXML is expected to return this exact string,
            ' declaration included.
            Dim Xml = "<?xml version=""1.0"" encoding=""utf-16""?><root><clsDoklad><CisloDokladu>2024001</CisloDokladu><Klient><CeleJmeno>Jan Novák</CeleJmeno></Klient><Polozky>True</Polozky><PolozkaDokladu><Popis>Nocleh</Popis><Pocet>2</Pocet></PolozkaDokladu><Poznamka /></clsDoklad></root>"
            Dim d As New clsDataProSablonu(Xml)
            ' Guillemets around the path are ignored, so template placeholders can be passed as
            ' they stand.
            Assert.Equal("2024001", d.dejHodnotu("«clsDoklad/CisloDokladu»"))
            Assert.Equal("Jan Novák", d.dejHodnotu("clsDoklad/Klient/CeleJmeno"))
            ' A missing node and an empty element both read as an empty string, while
            ' dejUzelDleCesty returns Nothing for a missing path.
            Assert.Equal("", d.dejHodnotu("clsDoklad/Klient/Adresa"))
            Assert.Equal("", d.dejHodnotu("clsDoklad/Poznamka"))
            Assert.Null(d.dejUzelDleCesty("clsDoklad/Nic"))
            ' The single PolozkaDokladu element becomes one item whose first child carries the
            ' Popis value.
            Assert.Equal("Nocleh", d.dejPolozkyDokladu.Single.Potomci.First.HodnotaParametru)
            Assert.Equal(Xml, d.getXML)
        End Sub
    End Class

    ''' <summary>Telefonní číslo pro SMS bránu (předvolba, povolené předvolby).</summary>
    Public Class SysSMSTests
        ''' <summary>
        ''' validPhoneNumber is not public, so it is reached through Zavolej.
        ''' </summary>
        Private Shared Function Over(Cislo As String) As String
            Return CStr(SysTestData.Zavolej(GetType(clsSMS), "validPhoneNumber", Cislo))
        End Function

        <Fact>
        Public Sub CisloDostanePredvolbuAProjdeJenPovolene()
            ' The prefix rules come from the Parametry rows that Zajisti inserts.
            SysTestData.Zajisti()
            Assert.Equal("+420602123456", Over("602 123 456"))
            ' A leading 00 becomes +, and spaces and slashes are dropped.
            Assert.Equal("+420602123456", Over("00420 602/123 456"))
            Assert.Equal("+420777123456", Over("+420 777 123 456"))
            ' The test expects the part after ';' to be used, with the letter O read as zero.
            Assert.Equal("+420602123456", Over("123;6O2123456"))
            ' 731 is not in the allowed prefix list, so the result is empty; too short a number
            ' gives an empty result as well.
            Assert.Equal("", Over("+420 731 123 456"))
            Assert.Equal("", Over("12345"))
        End Sub
    End Class

    ''' <summary>Připojení: řádky Pripojeni se dekódují a skládají připojovací řetězce katalogů.</summary>
    Public Class SysPripojeniTests
        <Fact>
        Public Sub KatalogySeDekodujiASkladajiRetezce()
            SysTestData.Zajisti()
            Dim jadro = clsJadroISKAM.GetJadro
            ' TestMode is switched off so that the non-test rows are used, and it is restored in
            ' Finally.
            Dim Puvodni = jadro.TestMode
            jadro.TestMode = False
            Try
                Assert.Equal(SysTestData.SystemovyKatalog, clsPripojeni.ActualSystemCatalog)
                Assert.Equal("ISKAM_Hotel", clsPripojeni.HotelCatalog)
                ' No Sklady row exists, so both the catalog name and its connection string are
                ' empty.
                Assert.Equal("", clsPripojeni.SkladyCatalog)
                Assert.Contains(colPripojeni.Catalogs(False), Function(c) c.Databaze = clsPripojeni.DatabazeEnum.Hotel)
                ' Credentials and DataSource rows are special, so Catalogs is expected to list
                ' only catalog rows.
                Assert.DoesNotContain(colPripojeni.Catalogs(False), Function(c) c.IsSpecial)
                Assert.Equal("Data Source=sqlserver.test;Initial Catalog=ISKAM_Test;User ID=iskam;Password=tajne", colPripojeni.DejConnectionString(clsPripojeni.DatabazeEnum.System, False))
                Assert.Equal("Data Source=sqlserver.demo;Initial Catalog=ISKAM_Demo;User ID=demo;Password=x", colPripojeni.DejConnectionString(clsPripojeni.DatabazeEnum.System, True))
                ' The demo local connection points at a local SQLExpress instance, and the test
                ' expects its catalog to have "_Demo" appended to the Local value.
                Assert.StartsWith("Data Source=.\SQLExpress;Initial Catalog=ISKAM_Lokal_Demo;", colPripojeni.DejConnectionString(clsPripojeni.DatabazeEnum.Local, True))
                Assert.Equal("", colPripojeni.DejConnectionString(clsPripojeni.DatabazeEnum.Sklady, False))
                ' Row 2 is the Credentials row; its decoded value comes back unchanged.
                Dim Par = clsPripojeni.DejParamAndValue(TableBasedCollection(Of clsPripojeni, Short).GetItem(2).GetRow)
                Assert.True(Par.IsSpecial)
                Assert.Equal("iskam;Password=tajne", Par.Value)
            Finally
                jadro.TestMode = Puvodni
            End Try
        End Sub
    End Class

    ''' <summary>Text T-SQL: fulltextové hledání a volání vkládání a storna plateb.</summary>
    Public Class SysTSQLTests
        Private Shared Function Hledej(Pohled As String, Co As String, Vlastnosti As DBBase.VyhledavaciVlastnosti, FTPohledy As String()) As String
            ' The explicit parameter type list picks the overload. The dictionary is passed as
            ' Nothing and "P.ID" is the last string argument.
            Return CStr(GetType(DBBase).GetMethod("HledejVPohleduBase", BindingFlags.NonPublic Or BindingFlags.Static, Nothing,
                        {GetType(String), GetType(String), GetType(Dictionary(Of String, String)), GetType(DBBase.VyhledavaciVlastnosti), GetType(String()), GetType(String)}, Nothing) _
                        .Invoke(Nothing, New Object() {Pohled, Co, Nothing, Vlastnosti, FTPohledy, "P.ID"}))
        End Function

        <Fact>
        Public Sub FulltextovyDotazSkladaContainsALike()
            SysTestData.Zajisti()
            ' Three words: "nov" and the quoted "x go into CONTAINS as prefix terms "nov*" and
            ' """x*" (the quote doubled inside the term). With PodporujePlus, "+jan" goes into a
            ' LIKE on HledatPlus instead.
            Dim s = Hledej("vKlienti", "nov ""x +jan", DBBase.VyhledavaciVlastnosti.PodporujePlus, {"vKlientiFT"})
            Assert.Contains("SELECT ID FROM vKlientiFT", s)
            Assert.Contains("INNER JOIN vKlienti P ON P.ID=FT.ID", s)
            Assert.Contains("WHERE CONTAINS(Hledat,N'""nov*"" AND """"""x*""')", s)
            Assert.Contains("+dbo.Relevance(P.Hledat, N'nov')", s)
            Assert.Contains("P.HledatPlus LIKE N'% jan%' COLLATE Latin1_General_100_CI_AI", s)
            Assert.Contains("P.Hledat LIKE N'% nov%' COLLATE Latin1_General_100_CI_AI", s)
            Assert.EndsWith("ORDER BY Relevance DESC, Hledat" & Environment.NewLine, s)

            ' Without fulltext views the query falls back to DISTINCT TOP 51 over the view. The
            ' apostrophe in O'Neil is doubled to O''Neil in the literal.
            Dim bezFT = Hledej("vKlienti", "O'Neil", DBBase.VyhledavaciVlastnosti.PodporujeSeradit, New String() {})
            Assert.Contains("SELECT DISTINCT TOP 51 P.ID,", bezFT)
            Assert.Contains("FROM vKlienti P", bezFT)
            Assert.Contains("N'% O''Neil%'", bezFT)
            Assert.Contains(", Seradit", bezFT)
            ' Whitespace-only search text yields Nothing instead of a query.
            Assert.Null(Hledej("vKlienti", "   ", DBBase.VyhledavaciVlastnosti.Zadne, New String() {}))
        End Sub

        <Fact>
        Public Sub VolaniPlatebZWebuNeseTabulkyAPodpis()
            Dim s = DBBase.ZavolejVlozPlatbyAPohledavkyZWebu(New DBBase.NazvyTabulek With {.Platby = "@DP", .Uhrady = "@DU"})
            ' The pattern expects a 36-character GUID, a 0x literal of 40 hex digits (20 bytes),
            ' and the table variables passed as named parameters.
            Assert.Matches("^EXEC dbo\.VlozPlatbyAPohledavky '[0-9a-f-]{36}', 0, -6, 0x[0-9A-Fa-f]{40}, @DoPlatby=@DP, @DoUhrady=@DU$", s)

            ' "T1" prefixes the declared table variables, for example @T1DP and @T1DU, so several
            ' calls can share one batch.
            Dim storno = DBBase.ZavolejStornoPohledavekZWebu("P.ID=@ID", "T1")
            Assert.Contains("DECLARE @T1DP DoPohledavky", storno)
            Assert.Contains("WHERE (P.IDPohledavkyDobr IS NULL AND PDobr.ID IS NULL) AND (P.ID=@ID)", storno)
            Assert.Contains("@DoPohledavky=@T1DP, @DoUhrady=@T1DU", storno)
            Assert.Contains("EXEC dbo.VystavVratky @T1DP2, 9,-6,''", storno)
        End Sub
    End Class

    ''' <summary>Hodnota parametru přehledu (text z URL) čtená a zapisovaná podle typu parametru.</summary>
    Public Class SysParametrPrehleduTests
        ''' <summary>Parametr bez přehledu (clsPrehled pod Mono nenačte WPF), typ a výchozí hodnota z XML.</summary>
        Friend Shared Function Parametr(Xml As String) As ParametrPrehledu
            ' GetUninitializedObject creates the object without running any of ParametrPrehledu's
            ' constructors.
            Dim p = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ParametrPrehledu)), ParametrPrehledu)
            ' Runs only the parameterless clsViewModelBase constructor on the uninitialized
            ' object, so the base-class state is set up.
            GetType(clsViewModelBase).GetConstructor(Type.EmptyTypes).Invoke(p, Nothing)
            p.XML = Xml
            Return p
        End Function

        <Fact>
        Public Sub RozsahACisloSeCtouAZapisujiPodleTypu()
            Dim rozsah = Parametr("<PARAM><TYP>DateRozsah</TYP><NAZEV>Obdobi</NAZEV></PARAM>")
            Dim h As String = "2024-03-01;2024-03-31"
            ' Unlike RozsahDat, this text form uses yyyy-MM-dd.
            Assert.Equal(#3/1/2024#, ParametrPrehledu.DejZacatekDatumu(rozsah, h))
            Assert.Equal(#3/31/2024#, ParametrPrehledu.DejKonecDatumu(rozsah, h))
            ' The value is passed ByRef. Setting the end rewrites h but keeps the start part
            ' "2024-03-01;".
            ParametrPrehledu.NastavDatumKonec(rozsah, #4/30/2024#, h)
            Assert.StartsWith("2024-03-01;", h)
            Assert.Equal(#4/30/2024#, ParametrPrehledu.DejKonecDatumu(rozsah, h))
            Dim prazdny As String = ""
            ' With an empty value, setting the start to 1 May also makes DejKonecDatumu return 1
            ' May.
            ParametrPrehledu.NastavDatumZacatek(rozsah, #5/1/2024#, prazdny)
            Assert.Equal(#5/1/2024#, ParametrPrehledu.DejKonecDatumu(rozsah, prazdny))
            Assert.Equal(Today, ParametrPrehledu.textToDate(rozsah, "Dnes"))

            Dim cislo = Parametr("<PARAM><TYP>CeleCislo</TYP><NAZEV>Pocet</NAZEV><VYCHOZIHODNOTA>5</VYCHOZIHODNOTA></PARAM>")
            ' An empty value falls back to VYCHOZIHODNOTA, here 5.
            Assert.Equal(5, ParametrPrehledu.DejInt(cislo, ""))
            Assert.Equal(7, ParametrPrehledu.DejInt(cislo, "7"))
            Dim c As String = "7"
            ' NastavInt writes the number back into c as text, "7" becoming "9".
            ParametrPrehledu.NastavInt(cislo, 9, c)
            Assert.Equal("9", c)
            ' Jiný typ než celé číslo dává na číselný dotaz výchozí hodnotu, ne svůj text.
            Dim text = Parametr("<PARAM><TYP>Text</TYP><NAZEV>Poznamka</NAZEV><VYCHOZIHODNOTA>3</VYCHOZIHODNOTA></PARAM>")
            Assert.Equal(3, ParametrPrehledu.DejInt(text, "abc"))
        End Sub
    End Class

    ''' <summary>Soubor dojezdnosti (CHAPS, pevné sloupce podle značek v záhlaví).</summary>
    Public Class SysDojezdnostTests
        <Fact>
        Public Sub SouborDojezdnostiSeRozdeliNaSloupce()
            Dim Soubor = IO.Path.GetTempFileName
            Try
                ' The marks in the header line give fixed columns: 5 characters of P for PSC, 15
                ' of M for Obec and 4 of D for Minuty. The blank line and the line ending in "xx"
                ' must not yield rows.
                IO.File.WriteAllText(Soubor, String.Join(vbCrLf, {
                    "PPPPP MMMMMMMMMMMMMMM DDDD",
                    "11000 Praha           0035",
                    "60200 Brno            0150",
                    "",
                    "39601 Humpolec        xx"}) & vbCrLf, Text.Encoding.ASCII)
#Disable Warning BC40008
                ' clsDojezdnostiMisto is marked obsolete, so warning BC40008 is silenced for this
                ' line only.
                Dim Misto As New clsDojezdnostiMisto
#Enable Warning BC40008
                Dim t As DataTable = Misto.NactiDataZChapsDoTabulky(Soubor)
                Assert.Equal(2, t.Rows.Count)
                Assert.Equal("11000", t.Rows(0)("PSC"))
                Assert.Equal("Praha", t.Rows(0)("Obec"))
                ' "0035" becomes the number 35, and Obec comes back without its padding.
                Assert.Equal(35, t.Rows(0)("Minuty"))
                Assert.Equal("Brno", t.Rows(1)("Obec"))
                Assert.Equal(150, t.Rows(1)("Minuty"))
            Finally
                IO.File.Delete(Soubor)
            End Try
        End Sub
    End Class

    ''' <summary>Objednávky 1331 a 1332 patří tomuto testu.</summary>
    Public Class SysObjednavkyTests
        <Fact>
        Public Sub ObjednavkaBezCislaSeRadiPredOstatni()
            ' Rows 1331 (numbered) and 1332 (without Cislo) are added to the shared Objednavky
            ' table through Vloz.
            SysTestData.Vloz(Of clsObjednavka, Integer)(Stravovani.Tabulka("Objednavky", "ID:Int32, Cislo:String, Popis:String, Zmenil:Int16, Zmeneno:DateTime",
                {1331, "2024/7", Nothing, 1S, #1/2/2024#}, {1332, Nothing, Nothing, 1S, #1/2/2024#}))
            Dim o = TableBasedCollection(Of clsObjednavka, Integer).GetItem(1331)
            Dim BezCisla = TableBasedCollection(Of clsObjednavka, Integer).GetItem(1332)
            ' Any order compares greater than Nothing, and an order without a number sorts before
            ' a numbered one.
            Assert.True(o.CompareTo(Nothing) > 0)
            Assert.True(o.CompareTo(BezCisla) > 0)
            Assert.True(BezCisla.CompareTo(o) < 0)
        End Sub
    End Class

    ''' <summary>Definice sloupce z sp_help pro příkazy porovnání databází.</summary>
    Public Class SysPorovnaniDatabaziTests
        <Fact>
        Public Sub SloupecPevneDelkyANumericMajiDelkuAPresnost()
            ' The tables mimic the sp_help result: the first table is unused here, then the
            ' columns, then the identity table. Only Length is numeric.
            Dim Sloupce As New DataTable
            For Each c In {"Column_name", "Type", "Length", "Prec", "Scale", "Nullable"}
                Sloupce.Columns.Add(c, If(c = "Length", GetType(Integer), GetType(String)))
            Next
            Sloupce.Rows.Add("Kod", "char", 3, "", "", "no")
            Sloupce.Rows.Add("Nazev", "nchar", 20, "", "", "yes")
            Sloupce.Rows.Add("Castka", "numeric", 9, "12", "2", "no")
            Dim Identita As New DataTable
            Identita.Columns.Add("Identity", GetType(String))
            Identita.Rows.Add("No identity column defined.")
            Dim DS As New DataSet
            DS.Tables.Add(New DataTable("Objekt"))
            DS.Tables.Add(Sloupce)
            DS.Tables.Add(Identita)
            ' RowDefinition takes the column row and the whole DataSet.
            Dim Definice = Function(i As Integer) CStr(SysTestData.Zavolej(GetType(clsPorovnaniDatabazi), "RowDefinition", Sloupce.Rows(i), DS))
            Assert.Equal("Kod char(3) NOT NULL", Definice(0))
            ' Length is in bytes: nchar with Length 20 becomes nchar(10), while char with Length 3
            ' stays char(3).
            Assert.Equal("Nazev nchar(10) NULL", Definice(1))
            ' For numeric, precision and scale come from Prec and Scale (12,2), not from Length 9.
            Assert.Equal("Castka numeric(12,2) NOT NULL", Definice(2))
        End Sub
    End Class

    ''' <summary>Terminál 1401 a provozy 1321 až 1323 patří tomuto testu.</summary>
    Public Class SysTerminalBlokyTests
        <Fact>
        Public Sub KolekceProvozuSledujeZmenuRetezce()
            ' The Provozy rows must exist before the terminal refers to them in UbytovaniProBloky.
            SysTestData.Vloz(Of clsProvoz, Short)(Stravovani.Tabulka("Provozy", "ID:Int16, Nazev:String, Zmenil:Int16, Zmeneno:DateTime",
                {1321S, "Blok A", 1S, #1/2/2024#}, {1322S, "Blok B", 1S, #1/2/2024#}, {1323S, "Blok C", 1S, #1/2/2024#}))
            TableBasedCollection(Of clsProvoz, Short).RegistrujTypeInfo("Jadro")
            SysTestData.Vloz(Of clsTerminal, Short)(Stravovani.Tabulka("Terminaly", "ID:Int16, Nazev:String, UbytovaniProBloky:String, Zmenil:Int16, Zmeneno:DateTime",
                {1401S, "Test: bloky", "1321,1322", 1S, #1/2/2024#}))
            Dim t = TableBasedCollection(Of clsTerminal, Short).GetItem(1401S)
            Dim Bloky = Function() t.UbytovaniProBlokyKolekce.Select(Function(p) p.ID).ToArray
            Assert.Equal({1321S, 1322S}, Bloky())
            ' Changing the comma list must change the collection, so UbytovaniProBlokyKolekce
            ' follows the current string.
            t.UbytovaniProBloky = "1322,1323"
            Assert.Equal({1322S, 1323S}, Bloky())
        End Sub

        ''' <summary>Terminál 1402 bez bloků, nikdo nepřihlášen: žádný blok ke čtení.</summary>
        <Fact>
        Public Sub BezPravaKeCteniJeSeznamBlokuPrazdny()
            SysTestData.Vloz(Of clsProvoz, Short)(Stravovani.Tabulka("Provozy", "ID:Int16, Nazev:String, Zmenil:Int16, Zmeneno:DateTime", {1324S, "Blok D", 1S, #1/2/2024#}))
            ' Block 1324 exists, but the terminal has no blocks and nobody is logged in, so
            ' DejBlokyCteni must be empty.
            NaTerminaluBezBloku(1402S, Sub() Assert.Empty(colProvozy.DejBlokyCteni))
        End Sub

        ''' <summary>Spustí Akce s terminálem ID bez bloků jako terminálem jádra, když nikdo není přihlášen.</summary>
        Friend Shared Sub NaTerminaluBezBloku(ByVal ID As Short, ByVal Akce As Action)
            SysTestData.Vloz(Of clsTerminal, Short)(Stravovani.Tabulka("Terminaly", "ID:Int16, Nazev:String, UbytovaniProBloky:String, Zmenil:Int16, Zmeneno:DateTime",
                {ID, "Test: bez bloků", "", 1S, #1/2/2024#}))
            Dim Jadro = clsJadroISKAM.GetJadro
            ' Finds the one private instance field of type clsTerminal; Single throws if there is
            ' none or more than one.
            Dim Pole = GetType(clsJadroISKAM).GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).Single(Function(f) f.FieldType Is GetType(clsTerminal))
            Dim Puvodni = Pole.GetValue(Jadro)
            Pole.SetValue(Jadro, TableBasedCollection(Of clsTerminal, Short).GetItem(ID))
            Try
                ' Akce only runs when nobody is logged in; the original terminal is put back in
                ' Finally.
                Assert.Null(Jadro.PrihlasenyUzivatel)
                Akce()
            Finally
                Pole.SetValue(Jadro, Puvodni)
            End Try
        End Sub
    End Class

    ''' <summary>Měny 1311 (používaná) a 1312 (nepoužívaná) patří tomuto testu.</summary>
    Public Class SysMenyTests
        <Fact>
        Public Sub VsechnyMenyZahrnujiIPouzivane()
            SysTestData.Vloz(Of clsMena, Short)(Stravovani.Tabulka("Meny", "ID:Int16, Zkratka:String, Pouzivat:Boolean, Poradi:Int16, Zruseno:DateTime, Zmenil:Int16, Zmeneno:DateTime",
                {1311S, "USD", True, 1S, Nothing, 1S, #1/2/2024#}, {1312S, "GBP", False, 2S, Nothing, 1S, #1/2/2024#}))
            ' vcolMeny is built through its non-public constructor with JenPouzivane and -1S as
            ' arguments.
            Dim Meny = Function(JenPouzivane As Boolean) CType(Activator.CreateInstance(GetType(vcolMeny), BindingFlags.NonPublic Or BindingFlags.Instance, Nothing,
                                                                                        New Object() {JenPouzivane, -1S}, Nothing), vcolMeny).Select(Function(m) m.ID).ToList
            ' With JenPouzivane True only 1311 is listed; with False both currencies appear.
            Assert.Contains(1311S, Meny(True))
            Assert.DoesNotContain(1312S, Meny(True))
            Assert.Contains(1311S, Meny(False))
            Assert.Contains(1312S, Meny(False))
        End Sub
    End Class

End Namespace
