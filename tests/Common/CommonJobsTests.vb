Imports System.Data
Imports System.Globalization
Imports cz.solrovan.common
Imports Xunit

Namespace TestyCommon

    ''' <summary>
    ''' These tests check the SQL literal helpers of clsSQLDatabase against exact strings. One test
    ''' also runs a query and a log write against a server that cannot be reached.
    ''' </summary>
    Public Class SQLLiteralyTests

        Private Enum TestEnum
            A = 3
        End Enum
        ''' <summary>
        ''' Both enums below are Byte-based. Yet PismenovyEnum.Hotovost is expected as the quoted
        ''' character 'H' and CiselnyEnum.Muzi as the bare number 77, so the rendering cannot depend
        ''' on the underlying type alone.
        ''' </summary>
        Private Enum PismenovyEnum As Byte
            Hotovost = 72
            Karta = 80
        End Enum
        Private Enum CiselnyEnum As Byte
            Nula = 0
            Muzi = 77
        End Enum

        <Fact>
        Public Sub NotNullDavaLiteralyTSQLBezOhleduNaKulturu()
            Dim Puvodni = Threading.Thread.CurrentThread.CurrentCulture
            ' Czech culture uses a decimal comma and its own date format. Any culture-dependent
            ' formatting inside NotNull would therefore break the expected '1.5', '-2.25' and ISO
            ' date literals.
            Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("cs-CZ")
            Try
                Assert.Equal("NULL", clsSQLDatabase.NotNull(Nothing))
                Assert.Equal("NULL", clsSQLDatabase.NotNull(DBNull.Value))
                Assert.Equal("NULL", clsSQLDatabase.NotNull(New Integer?()))
                ' A single quote inside a string is doubled, and the literal gets the N prefix for
                ' Unicode.
                Assert.Equal("N'O''Brien'", clsSQLDatabase.NotNull("O'Brien"))
                Assert.Equal("1", clsSQLDatabase.NotNull(True))
                Assert.Equal("0", clsSQLDatabase.NotNull(False))
                Assert.Equal("42", clsSQLDatabase.NotNull(CShort(42)))
                Assert.Equal("1.5", clsSQLDatabase.NotNull(1.5D))
                Assert.Equal("-2.25", clsSQLDatabase.NotNull(-2.25))
                Assert.Equal("3", clsSQLDatabase.NotNull(TestEnum.A))
                Assert.Equal("'H'", clsSQLDatabase.NotNull(PismenovyEnum.Hotovost))
                Assert.Equal("77", clsSQLDatabase.NotNull(CiselnyEnum.Muzi))
                ' Dates are expected quoted in ISO 8601 form with milliseconds, so 2:30:07 PM
                ' becomes 14:30:07.000.
                Assert.Equal("'2024-03-05T14:30:07.000'", clsSQLDatabase.NotNull(#3/5/2024 2:30:07 PM#))
                Assert.Equal("'00000000-0000-0000-0000-000000000001'", clsSQLDatabase.NotNull(New Guid("00000000-0000-0000-0000-000000000001")))
                ' Byte arrays are expected as a 0x hex literal, with two upper-case digits per
                ' byte.
                Assert.Equal("0x0AFF", clsSQLDatabase.NotNull(New Byte() {10, 255}))
                ' The second argument limits the length: 'abcdef' with 3 gives N'abc'.
                Assert.Equal("N'abc'", clsSQLDatabase.NotNull("abcdef", 3))
            Finally
                ' CurrentCulture belongs to the whole thread, so it is put back even when an
                ' assertion throws.
                Threading.Thread.CurrentThread.CurrentCulture = Puvodni
            End Try
        End Sub

        <Fact>
        Public Sub AllowNullZapisePrazdnouHodnotuJakoNull()
            ' AllowNull treats empty values as NULL: the empty string and 0 both give NULL. False
            ' still gives 0, and 5 gives 5.
            Assert.Equal("NULL", clsSQLDatabase.AllowNull(""))
            Assert.Equal("NULL", clsSQLDatabase.AllowNull(0))
            Assert.Equal("NULL", clsSQLDatabase.AllowNull(Nothing))
            Assert.Equal("5", clsSQLDatabase.AllowNull(5))
            Assert.Equal("0", clsSQLDatabase.AllowNull(False))
            Assert.Equal("N'x'", clsSQLDatabase.AllowNull("x"))
        End Sub

        <Fact>
        Public Sub NotNullFiltrFungujeVDataTableSelect()
            ' NotNullFiltr must produce literals in DataTable expression syntax, which differs
            ' from T-SQL. Each column type is therefore checked by filtering a real table.
            Dim dt As New DataTable
            dt.Columns.Add("D", GetType(Date))
            dt.Columns.Add("S", GetType(String))
            dt.Columns.Add("C", GetType(Decimal))
            dt.Rows.Add(#3/5/2024 2:30:00 PM#, "O'Brien", 1.5D)
            dt.Rows.Add(#3/6/2024#, "X", 2D)
            Dim Puvodni = Threading.Thread.CurrentThread.CurrentCulture
            Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("cs-CZ")
            Try
                ' Each filter must match exactly one of the two rows. The stored date carries a
                ' time of day, so a filter that dropped the time would match no row.
                Assert.Single(dt.Select("D = " & clsSQLDatabase.NotNullFiltr(#3/5/2024 2:30:00 PM#)))
                Assert.Single(dt.Select("S = " & clsSQLDatabase.NotNullFiltr("O'Brien")))
                Assert.Single(dt.Select("C = " & clsSQLDatabase.NotNullFiltr(1.5D)))
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = Puvodni
            End Try
        End Sub

        <Fact>
        Public Sub NedostupnyServerVyhodiChybuALogSeOdlozi()
            ' Port 1 on localhost is expected to refuse the connection, and Connect Timeout=3
            ' keeps the failure quick.
            clsSQLDatabase.InitConnection("TestNedostupny", "Data Source=localhost,1;Initial Catalog=Testy;Connect Timeout=3")
            Dim db = clsSQLDatabase.GetDatabase("TestNedostupny")
            ' The connection name is looked up regardless of case, so both spellings return the
            ' same instance.
            Assert.Same(db, clsSQLDatabase.GetDatabase("testnedostupny"))
            ' InitCatalog is expected to come from the Initial Catalog part of the connection
            ' string.
            Assert.Equal("Testy", db.InitCatalog)
            ' The query runs with SkipLogErrors set, and any exception type is accepted.
            Assert.ThrowsAny(Of Exception)(Sub() db.SQL("SELECT 1", New clsSQLDatabase.QueryParams With {.SkipLogErrors = True}))
            ' After the failed attempt, the database object is expected to be closed and to report
            ' no connection.
            Assert.Equal(clsSQLDatabase.States.Closed, db.State)
            Assert.False(db.MamPripojeni)

            ' LogError zapisuje přes SureSQL: nevyhazuje a dotaz zůstane mezi odloženými.
            Dim Zalogovano As Boolean = False
            ' Any raise of SomethingLogged sets the flag. The handler is removed in Finally
            ' because the event is shared and would otherwise keep firing in later tests.
            Dim h As clsLogError.SomethingLoggedEventHandler = Sub() Zalogovano = True
            AddHandler clsLogError.SomethingLogged, h
            Dim PuvodniSpojeni = clsLogError.ConnectionNameForLogError
            ' Logging is pointed at the unreachable connection so that LogError has to cope with a
            ' failing write. The previous name is restored afterwards.
            clsLogError.ConnectionNameForLogError = "TestNedostupny"
            Try
                clsLogError.LogError(New InvalidOperationException("chyba"), "poznamka")
                ' Neither call may throw here, or the test fails. The Finally block restores the
                ' shared name and handler either way.
                clsLogError.PerformDelayedQueries()
            Finally
                clsLogError.ConnectionNameForLogError = PuvodniSpojeni
                RemoveHandler clsLogError.SomethingLogged, h
            End Try
            ' SomethingLogged is expected to fire even though the database write could not
            ' succeed.
            Assert.True(Zalogovano)
        End Sub
    End Class

    Public Class CommonJobsTests

        <Fact>
        Public Sub IBANZCislaUctuAZpet()
            ' Prefix 19, number 2000145399 and bank 0800 become CZ, check digits 65, bank 0800,
            ' the prefix padded to 000019 and the number padded to ten digits: CZ65 0800 000019
            ' 2000145399.
            Dim IBAN = clsIBAN.DejIBANZCelehoCislaUctu("19-2000145399/0800")
            Assert.Equal("CZ6508000000192000145399", IBAN)
            Assert.True(clsIBAN.overIBAN(IBAN))
            ' The parts are cut back out of the IBAN. The prefix keeps its padding, as 000019
            ' shows.
            Assert.Equal("0800", clsIBAN.KodBankyZIBANu(IBAN))
            Assert.Equal("000019", clsIBAN.PredcisliUctuZIBANu(IBAN))
            Assert.Equal("2000145399", clsIBAN.CisloUctuZIBANu(IBAN))
        End Sub

        <Fact>
        Public Sub ChybnyIBANNeprojde()
            ' This is the same IBAN with the last digit changed, so the mod-97 check fails.
            ' CisloUctuZIBANu then returns an empty string rather than throwing.
            Assert.False(clsIBAN.overIBAN("CZ6508000000192000145398"))
            Assert.Equal("", clsIBAN.CisloUctuZIBANu("CZ6508000000192000145398"))
            ' A string this short that contains a dash is rejected.
            Assert.False(clsIBAN.overIBAN("CZ65-0800"))
            ' An account number with two dashes is expected to be refused with ArgumentException.
            Assert.Throws(Of ArgumentException)(Sub() clsIBAN.DejIBAN("0800", "1-2-3"))
        End Sub

        <Fact>
        Public Sub HashSifrovaniAHesla()
            ' This is the standard SHA-1 digest of abc, expected as upper-case hex.
            Assert.Equal("A9993E364706816ABA3E25717850C26C9CD0D89D", clsSifrovani.SHA1str("abc"))
            ' The Czech diacritics check that the AES round trip keeps non-ASCII text intact.
            Dim Sifra = clsSifrovani.EncryptAES("Žluťoučký kůň", "heslo")
            Assert.NotEqual("Žluťoučký kůň", Sifra)
            Assert.Equal("Žluťoučký kůň", clsSifrovani.DecryptAES(Sifra, "heslo"))
            ' With Ciselne, every character is expected to be a digit from 2 to 9, so 0 and 1
            ' never appear.
            Dim Heslo = clsSifrovani.GenerovaniHesla(8, clsSifrovani.BezpecnostHesla.Ciselne)
            Assert.Equal(8, Heslo.Length)
            Assert.True(Heslo.All(Function(c) "23456789".Contains(c)))
            ' A requested length of 0 gives Nothing, not an empty string.
            Assert.Null(clsSifrovani.GenerovaniHesla(0, clsSifrovani.BezpecnostHesla.Ciselne))
        End Sub

        <Fact>
        Public Sub ZipBalikemIDotNetZipemTamAZpet()
            ' A unique temp folder keeps repeated runs apart. It is deleted with its contents in
            ' Finally.
            Dim Adresar = IO.Path.Combine(IO.Path.GetTempPath, "iskam_zip_" & Guid.NewGuid.ToString("N"))
            IO.Directory.CreateDirectory(Adresar)
            Try
                Dim Zip = IO.Path.Combine(Adresar, "a.zip")
                ' The entry name holds a subfolder, so Decompress has to recreate dir under the
                ' target.
                clsZIP.Compress(Zip, {New clsZIP.Soubor("dir/x.txt", New IO.MemoryStream(Text.Encoding.UTF8.GetBytes("obsah")))})
                clsZIP.Decompress(Zip, IO.Path.Combine(Adresar, "ven"))
                Assert.Equal("obsah", IO.File.ReadAllText(IO.Path.Combine(Adresar, "ven", "dir", "x.txt")))

                Dim Zip2 = IO.Path.Combine(Adresar, "b.zip")
                clsZIP.Compress2(Zip2, {New clsZIP.Soubor("y.txt", New IO.MemoryStream(Text.Encoding.UTF8.GetBytes("druhy")))})
                ' DecompressFile2 finds an entry regardless of case and returns its text. A
                ' missing entry gives an empty string.
                Assert.Equal("druhy", clsZIP.DecompressFile2(Zip2, "Y.TXT"))
                Assert.Equal("", clsZIP.DecompressFile2(Zip2, "nic.txt"))
                clsZIP.Decompress2(Zip2, IO.Path.Combine(Adresar, "ven2"))
                Assert.True(IO.File.Exists(IO.Path.Combine(Adresar, "ven2", "y.txt")))
            Finally
                IO.Directory.Delete(Adresar, True)
            End Try
        End Sub

        <Fact>
        Public Sub ZipSPolozkouMimoCilNicNerozbali()
            Dim Adresar = IO.Path.Combine(IO.Path.GetTempPath, "iskam_zip_" & Guid.NewGuid.ToString("N"))
            IO.Directory.CreateDirectory(Adresar)
            Try
                Dim Zip = IO.Path.Combine(Adresar, "c.zip")
                ' The second entry climbs out of the target folder with ../, while the first entry
                ' is harmless.
                clsZIP.Compress2(Zip, {New clsZIP.Soubor("ok.txt", New IO.MemoryStream({1})), New clsZIP.Soubor("../zly.txt", New IO.MemoryStream({2}))})
                Dim Cil = IO.Path.Combine(Adresar, "ven")
                ' Extraction is expected to fail with IOException before writing anything. Neither
                ' ok.txt inside the target nor zly.txt beside it may exist, so every entry must be
                ' checked before any file is written.
                Assert.Throws(Of IO.IOException)(Sub() clsZIP.Decompress2(Zip, Cil))
                Assert.False(IO.File.Exists(IO.Path.Combine(Cil, "ok.txt")))
                Assert.False(IO.File.Exists(IO.Path.Combine(Adresar, "zly.txt")))
            Finally
                IO.Directory.Delete(Adresar, True)
            End Try
        End Sub

        Private Shared Function Nacti(MRZ As String) As clsCteckaDokladu.OPStructure?
            ' The handler sets Vysledek only if Simuluj raises NactenyDoklad before it returns.
            ' Otherwise the function returns Nothing, and .Value in the tests throws.
            Dim Ctecka As New clsCteckaDokladu(0)
            Dim Vysledek As clsCteckaDokladu.OPStructure? = Nothing
            AddHandler Ctecka.NactenyDoklad, Sub(d) Vysledek = d
            Ctecka.Simuluj(MRZ)
            Return Vysledek
        End Function

        <Fact>
        Public Sub ObcanskyPrukaz3x30()
            ' The MRZ is three 30-character lines separated by a bare carriage return, whereas the
            ' passport test uses CR LF.
            Dim d = Nacti("IDCZE12345678908553071234<<<<<" & vbCr &
                          "8503071F2801011CZE<<<<<<<<<<<4" & vbCr &
                          "NOVAKOVA<<JANA<MARIE<<<<<<<<<<").Value
            Assert.Equal(clsCteckaDokladu.FormatEnum.ID1_3x30, d.FormatDokladu)
            Assert.Equal(clsCteckaDokladu.TypDokladuEnum.OP, d.TypDokladu)
            Assert.Equal("123456789", d.CisloDokladu)
            ' The surname is expected back with Czech diacritics and capitalisation, Novaková from
            ' NOVAKOVA. The given names are expected with their filler characters turned into a
            ' space.
            Assert.Equal("Novaková", d.Prijmeni)
            Assert.Equal("Jana Marie", d.Jmeno)
            ' Sex F in the MRZ is expected as Z.
            Assert.Equal("Z", d.Pohlavi)
            Assert.Equal("CZE", d.Obcanstvi)
            ' The birth number comes from the optional data after the document number. Its month,
            ' 53, is 03 plus 50, the Czech form for women, which matches the birth date 850307.
            Assert.Equal("8553071234", d.RC)
            ' The YYMMDD fields 850307 and 280101 expand to 1985-03-07 and 2028-01-01, so birth
            ' and expiry years are resolved into different centuries.
            Assert.Equal(#3/7/1985#, d.DatumNarozeni)
            Assert.Equal(#1/1/2028#, d.PlatbnostDo)
        End Sub

        <Fact>
        Public Sub Pas2x44ARodneCislo()
            ' These are two lines in passport layout, joined by CR LF. The type letter P gives
            ' TypDokladuEnum.Pas.
            Dim d = Nacti("P<CZENOVAK<<PETR<<<<<<<<<<<<<<<<<<<<<<<<<<<<" & vbCrLf &
                          "9876543211CZE9001011M3001011900101123<<<<11").Value
            Assert.Equal(clsCteckaDokladu.FormatEnum.ID3_2x44, d.FormatDokladu)
            Assert.Equal(clsCteckaDokladu.TypDokladuEnum.Pas, d.TypDokladu)
            Assert.Equal("987654321", d.CisloDokladu)
            Assert.Equal("Novak", d.Prijmeni)
            Assert.Equal("Petr", d.Jmeno)
            Assert.Equal("M", d.Pohlavi)
            ' RC is expected as the digits of the personal-number field, up to the first filler
            ' character.
            Assert.Equal("900101123", d.RC)
        End Sub

        <Fact>
        Public Sub DebugLogALogBezPripojeni()
            Dim PuvodniSpojeni = clsLogError.ConnectionNameForLogError
            ' With no connection name set, LogError is expected not to raise SomethingLogged at
            ' all.
            clsLogError.ConnectionNameForLogError = ""
            Dim Zalogovano As Boolean = False
            Dim h As clsLogError.SomethingLoggedEventHandler = Sub() Zalogovano = True
            AddHandler clsLogError.SomethingLogged, h
            Try
                clsLogError.LogError(New Exception("x"))
            Finally
                RemoveHandler clsLogError.SomethingLogged, h
                clsLogError.ConnectionNameForLogError = PuvodniSpojeni
            End Try
            Assert.False(Zalogovano)
            ' AddToDebugLog is expected to add a row to the shared DebugLog table, with the text
            ' in its Popis column.
            clsLogError.AddToDebugLog("krok 1")
            Assert.Contains(clsLogError.DebugLog.Rows.Cast(Of DataRow), Function(r) CStr(r("Popis")) = "krok 1")
        End Sub

        <Fact>
        Public Sub KalendarSvatkuAPracovnichDnu()
            ' Easter Sunday 2024 falls on 31 March, so Easter Monday is 1 April.
            Assert.Equal(#4/1/2024#, clsKalendar.VelikonocniPondeli(2024))
            ' April 2024 has 22 weekdays. Easter Monday on 1 April is a holiday, which leaves 21.
            Assert.Equal(21, clsKalendar.DejPocetPracovnichDnuVMesici(#4/15/2024#))
            ' 28 October 2024 is a Monday but also a Czech public holiday, while the next day is
            ' an ordinary working day.
            Assert.False(clsKalendar.PracovniDen(#10/28/2024#))
            ' 24 December 2023 fell on a Sunday yet still counts as a holiday, so JeSvatek does
            ' not depend on the weekday.
            Assert.True(clsKalendar.JeSvatek(#12/24/2023#))
            Assert.True(clsKalendar.PracovniDen(#10/29/2024#))
        End Sub

        <Fact>
        Public Sub VelkyPatekJenNaSlovensku()
            Try
                ' Stat is shared state. It is set back to Cesko in Finally so later tests run with
                ' the Czech calendar.
                clsKalendar.Stat = clsKalendar.Staty.Slovensko
                ' 29 March 2024 is Good Friday. With Slovensko selected, it is expected to be a
                ' holiday and not a working day.
                Assert.False(clsKalendar.PracovniDen(#3/29/2024#))
                Assert.True(clsKalendar.JeSvatek(#3/29/2024#))
            Finally
                clsKalendar.Stat = clsKalendar.Staty.Cesko
            End Try
        End Sub

        ''' <summary>
        ''' These nested classes give DejHodnotuZCesty a two-step property path to walk.
        ''' </summary>
        Public Class clsAdresa
            Public Property Mesto As String
        End Class
        Public Class clsOsoba
            Public Property Adresa As clsAdresa
        End Class

        <Fact>
        Public Sub NastrojeAHodnotyZCesty()
            Assert.Equal("Prilis zlutoucky kun", clsGlobalTools.OdstranDiakritiku("Příliš žluťoučký kůň"))
            ' IDs are sorted as numbers, so 10 comes after 3, unlike text sorting.
            Assert.Equal("2,3,10", clsGlobalTools.SeradIDs("10,2,3"))
            Assert.Equal(ChrW(10003), clsGlobalTools.StringDoPrehledu(True))
            ' DBNull is expected to show as an empty string.
            Assert.Equal("", clsGlobalTools.StringDoPrehledu(DBNull.Value))
            Dim o As New clsOsoba With {.Adresa = New clsAdresa With {.Mesto = "Brno"}}
            Assert.Equal("Brno", clsVerejnePropertky.DejHodnotuZCesty(o, "Adresa.Mesto"))
            ' A missing Adresa along the path gives an empty string instead of a null-reference
            ' error.
            Assert.Equal("", clsVerejnePropertky.DejHodnotuZCesty(New clsOsoba, "Adresa.Mesto"))
            ' The placeholder names clsJiny while the object is a clsOsoba, and this is expected
            ' to throw ArgumentException.
            Assert.Throws(Of ArgumentException)(Sub() clsVerejnePropertky.VratHodnotu("«clsJiny/Adresa»", o))
        End Sub
    End Class

    ''' <summary>Řádek tabulky s klíčem Guid a binárním sloupcem.</summary>
    Public Class clsTestGuidRadek
        Inherits DataRowBasedObject

        ''' <summary>
        ''' LoadParams is filled without New, so it is a value type. Members not set here keep their
        ''' defaults.
        ''' </summary>
        Protected Overrides Function GetLoadParams() As LoadParams
            Dim ret As LoadParams
            ret.TableName = "TestyGuid"
            ret.ConnectionName = "Test"
            ret.LoadCommandForAllMembers = "SELECT * FROM TestyGuid WHERE 1=1"
            ret.PrimaryKeyNameForQuery = "ID"
            ret.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
            ret.HasValue = True
            Return ret
        End Function
    End Class

    Public Class DataRowBasedObjectGuidTests

        ''' <summary>
        ''' This is the key of the only row. The Guid primary key exercises the save path without
        ''' identity handling.
        ''' </summary>
        Private Shared ReadOnly mKlic As New Guid("00000000-0000-0000-0000-000000000001")
        ''' <summary>
        ''' Shared field initialisers run once, before any instance of this class exists. The shared
        ''' table is therefore installed before the first test, whichever test runs first.
        ''' </summary>
        Private Shared ReadOnly mInit As Boolean = Inicializuj()

        Private Shared Function Inicializuj() As Boolean
            Dim dt As New DataTable("TestyGuid")
            dt.Columns.Add("ID", GetType(Guid))
            dt.Columns.Add("Data", GetType(Byte()))
            dt.Rows.Add(mKlic, New Byte() {1, 2})
            ' AcceptChanges marks the row as unchanged, so its original and current values agree
            ' and HasChanged starts out False.
            dt.AcceptChanges()
            ' The shared table is held per pair of type arguments, here clsTestGuidRadek with
            ' Guid.
            TableBasedCollection(Of clsTestGuidRadek, Guid).SetSharedTable(dt)
            Return True
        End Function

        <Fact>
        Public Sub ZmenaBinarnihoSloupceSeEvidujeANavratJiZrusi()
            Dim o = TableBasedCollection(Of clsTestGuidRadek, Guid).GetItem(mKlic)
            o("Data") = New Byte() {3}
            Assert.True(o.HasChanged)
            ' This is a different array instance with the original content 1,2. Assigning it
            ' clears HasChanged, so byte columns are compared by content, not by reference.
            o("Data") = New Byte() {1, 2}
            Assert.False(o.HasChanged)
        End Sub

        <Fact>
        Public Sub NovaPolozkaSKlicemGuidVratiSvujKlic()
            Dim n = TableBasedCollection(Of clsTestGuidRadek, Guid).GetNewItem()
            ' The caller sets the key. For a Guid key, the save query is expected to set @ID
            ' directly, with no identity handling.
            n("ID") = New Guid("00000000-0000-0000-0000-000000000002")
            n("Data") = New Byte() {5}
            Dim sql = n.SaveQuery()
            Assert.Contains("INSERT INTO [TestyGuid] (ID,Data)", sql)
            Assert.Contains("SET @ID='00000000-0000-0000-0000-000000000002'", sql)
            Assert.DoesNotContain("SCOPE_IDENTITY", sql)
            Assert.DoesNotContain("IDENTITY_INSERT", sql)
        End Sub
    End Class

    Public Class LogErrorStackTests

        <Fact>
        Public Sub ZeStackuSeUbereJenCestaPredSources()
            ' UpravStackTrace is private and static, so it is reached by reflection. Invoke with
            ' Nothing as the target suits a static method.
            Dim m = GetType(clsLogError).GetMethod("UpravStackTrace", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
            Dim Stack = "   at A.B() in C:\Build\Sources\Common\a.vb:line 5" & vbCrLf & "   at A.C() in C:\Build\Sources\Common\b.vb:line 7"
            ' Every line, not only the first, loses the part of its path before \Sources.
            Assert.Equal("   at A.B() in \Sources\Common\a.vb:line 5" & vbCrLf & "   at A.C() in \Sources\Common\b.vb:line 7", m.Invoke(Nothing, {Stack}))
        End Sub
    End Class
End Namespace
