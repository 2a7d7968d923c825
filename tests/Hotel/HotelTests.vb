Imports System.Data
Imports System.Reflection
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports cz.solrovan.hotel
Imports Xunit

Namespace Hotel

    ''' <summary>
    ''' Řádky tabulek modulu ubytování a Parametry pro jeho testy (TableFromXML + SetSharedTable, nebo
    ''' UpdateSharedTable, když tabulku už naplnil jiný test). ID 701.., 801.. a parametry 11, 159, 194,
    ''' 230-238 jsou vyhrazena těmto testům; Pripojeni (katalogy) plní testy systému.
    ''' </summary>
    Public NotInheritable Class HotelTestData
        ''' <summary>
        ''' Shared across all test classes, so the tables below are filled only once per process
        ''' even though every test class constructor calls Zajisti.
        ''' </summary>
        Private Shared mHotovo As Boolean

        ''' <summary>Soukromá nebo Friend sdílená metoda HotelDB.</summary>
        Public Shared Function Zavolej(Nazev As String, ParamArray Argumenty() As Object) As Object
            ' Picks the first static HotelDB method with the given name whose parameter count
            ' equals the argument count and where each argument is Nothing or an instance of the
            ' parameter type, so a Nothing argument matches any parameter; First throws when no
            ' method matches.
            Dim m = GetType(HotelDB).GetMethods(BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static) _
                .First(Function(x) x.Name = Nazev AndAlso x.GetParameters.Length = Argumenty.Length AndAlso
                           x.GetParameters.Select(Function(p, i) Argumenty(i) Is Nothing OrElse p.ParameterType.IsInstanceOfType(Argumenty(i))).All(Function(b) b))
            Try
                Return m.Invoke(Nothing, Argumenty)
            Catch ex As TargetInvocationException
                ' Invoke wraps any exception in TargetInvocationException; rethrowing the inner
                ' one through ExceptionDispatchInfo keeps its stack trace and lets tests assert on
                ' the real type, such as the ArgumentException in SeznamRezervaciJenZCelychCisel.
                Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                Throw
            End Try
        End Function

        ''' <summary>Nastaví hodnotu parametru (tabulka Parametry), jak ji čte clsParametr.</summary>
        Public Shared Sub NastavParametr(ID As Short, Data As String)
            Dim par As New DataTable("Parametry")
            par.Columns.Add("ID", GetType(Short))
            par.Columns.Add("Data", GetType(String))
            par.Columns.Add("Zmenil", GetType(Short))
            par.Columns.Add("Zmeneno", GetType(Date))
            par.Rows.Add(ID, Data, CShort(1), Now)
            ' Calling this again for the same ID changes the value that is read, which
            ' SplatnostUbytovaniISluzebPosunutaStejne relies on when it cycles parameter 235.
            Sys.SysTestData.Vloz(Of clsParametr, Short)(par)
        End Sub

        Public Shared Sub Zajisti()
            If mHotovo Then Return
            ' The flag is set before any table is filled, so the work runs at most once.
            mHotovo = True
            ' System test data goes in first; the summary above notes that those tests fill
            ' Pripojeni.
            Sys.SysTestData.Zajisti()

            Dim u As New DataTable("Ubytovani")
            u.Columns.Add("ID", GetType(Integer))
            u.Columns.Add("Zacatek", GetType(Date))
            u.Columns.Add("Konec", GetType(Date))
            u.Columns.Add("CelkovaCena", GetType(Decimal))
            u.Columns.Add("Zruseno", GetType(Date))
            u.Columns.Add("CenaZaNocRucne", GetType(Decimal))
            u.Columns.Add("IDTypyOsob", GetType(Short))
            u.Columns.Add("Zmenil", GetType(Short))
            u.Columns.Add("Zmeneno", GetType(Date))
            ' Row 701 runs from 1 to 4 March, which is 3 nights; 4500 / 3 gives the average of
            ' 1500 checked in DelkaAPrumernaCenaZRadku.
            u.Rows.Add(701, #3/1/2024#, #3/4/2024#, 4500D, DBNull.Value, DBNull.Value, DBNull.Value, CShort(1), #1/2/2024#)
            ' Row 702 has no end, so its length is 0 and it has no average price.
            u.Rows.Add(702, #3/1/2024#, DBNull.Value, 4500D, DBNull.Value, DBNull.Value, DBNull.Value, CShort(1), #1/2/2024#)
            ' Row 703 ends on 10 March; moving the end to 13 March extends it by 3 nights, and
            ' moving it to 8 March by -2.
            u.Rows.Add(703, #3/1/2024#, #3/10/2024#, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, CShort(1), #1/2/2024#)
            ' Kauce: 400 za noc ručně, 10 a 40 nocí; typ osoby 702 má pevnou kauci.
            u.Rows.Add(704, #3/1/2024#, #3/11/2024#, DBNull.Value, DBNull.Value, 400D, CShort(701), CShort(1), #1/2/2024#)
            ' Row 705 runs from 1 March to 10 April, which is 31 + 9 = 40 nights and exceeds the
            ' 30-night cap of the deposit calculation.
            u.Rows.Add(705, #3/1/2024#, #4/10/2024#, DBNull.Value, DBNull.Value, 400D, CShort(701), CShort(1), #1/2/2024#)
            u.Rows.Add(706, #3/1/2024#, #3/11/2024#, DBNull.Value, DBNull.Value, 400D, CShort(702), CShort(1), #1/2/2024#)
            Sys.SysTestData.Vloz(Of clsUbytovani, Integer)(u)

            Dim z As New DataTable("Zadosti")
            z.Columns.Add("ID", GetType(Integer))
            z.Columns.Add("PlanOd", GetType(Date))
            z.Columns.Add("PlanDo", GetType(Date))
            z.Columns.Add("Zmenil", GetType(Short))
            z.Columns.Add("Zmeneno", GetType(Date))
            ' Request 801 plans 1 to 30 September, which gives 29 nights; 802 has no PlanDo and
            ' yields 0.
            z.Rows.Add(801, #9/1/2024#, #9/30/2024#, CShort(1), #1/2/2024#)
            z.Rows.Add(802, #9/1/2024#, DBNull.Value, CShort(1), #1/2/2024#)
            Sys.SysTestData.Vloz(Of clsZadost, Integer)(z)

            Dim p As New DataTable("Poradniky")
            p.Columns.Add("ID", GetType(Short))
            p.Columns.Add("Nazev", GetType(String))
            p.Columns.Add("Zmenil", GetType(Short))
            p.Columns.Add("Zmeneno", GetType(Date))
            p.Rows.Add(CShort(801), "Test: pořadník", CShort(1), #1/2/2024#)
            p.Rows.Add(CShort(802), "Test: jiný pořadník", CShort(1), #1/2/2024#)
            Sys.SysTestData.Vloz(Of clsPoradnik, Short)(p)

            Dim l As New DataTable("PoradnikyVolnaLuzka")
            l.Columns.Add("ID", GetType(Integer))
            l.Columns.Add("IDPoradniky", GetType(Short))
            l.Columns.Add("IDkObsazenostPoradniku", GetType(String))
            l.Columns.Add("VolnychLuzek", GetType(Short))
            l.Columns.Add("Luzek", GetType(Short))
            l.Columns.Add("Zmenil", GetType(Short))
            l.Columns.Add("Zmeneno", GetType(Date))
            ' For pořadník 801 the occupancy codes M, Z and X give 2, 3 and 1 free beds, 6 in all,
            ' out of 4 + 3 + 2 = 9; row 8021 belongs to 802 and is not counted.
            l.Rows.Add(8011, CShort(801), "M", CShort(2), CShort(4), CShort(1), #1/2/2024#)
            l.Rows.Add(8012, CShort(801), "Z", CShort(3), CShort(3), CShort(1), #1/2/2024#)
            l.Rows.Add(8013, CShort(801), "X", CShort(1), CShort(2), CShort(1), #1/2/2024#)
            l.Rows.Add(8021, CShort(802), "M", CShort(5), CShort(5), CShort(1), #1/2/2024#)
            Sys.SysTestData.Vloz(Of clsPoradnikyVolneLuzko, Integer)(l)

            Dim cs As New DataTable("CenoveSkupiny")
            cs.Columns.Add("ID", GetType(Short))
            cs.Columns.Add("Nazev", GetType(String))
            cs.Columns.Add("Zmenil", GetType(Short))
            cs.Columns.Add("Zmeneno", GetType(Date))
            cs.Rows.Add(CShort(701), "Test: dvoulůžkové", CShort(1), #1/2/2024#)
            Sys.SysTestData.Vloz(Of clsCenovaSkupina, Short)(cs)

            Dim tos As New DataTable("TypyOsob")
            tos.Columns.Add("ID", GetType(Short))
            tos.Columns.Add("Nazev", GetType(String))
            tos.Columns.Add("MesicniCeny", GetType(Boolean))
            tos.Columns.Add("Kauce", GetType(Decimal))
            tos.Columns.Add("Zmenil", GetType(Short))
            tos.Columns.Add("Zmeneno", GetType(Date))
            ' Type 701 has no fixed deposit (DBNull), so its deposit is calculated; type 702
            ' carries a fixed 5000.
            tos.Rows.Add(CShort(701), "Test: student", False, DBNull.Value, CShort(1), #1/2/2024#)
            tos.Rows.Add(CShort(702), "Test: host", False, 5000D, CShort(1), #1/2/2024#)
            Sys.SysTestData.Vloz(Of clsTypOsoby, Short)(tos)

            Dim c As New DataTable("CenyPokoju")
            c.Columns.Add("ID", GetType(Integer))
            c.Columns.Add("IDCenoveSkupiny", GetType(Short))
            c.Columns.Add("IDTypyOsob", GetType(Short))
            c.Columns.Add("Zacatek", GetType(Date))
            c.Columns.Add("Zruseno", GetType(Date))
            c.Columns.Add("Zmenil", GetType(Short))
            c.Columns.Add("Zmeneno", GetType(Date))
            ' For group 701 and type 701, 7011 applies from 1 January and 7012 from 1 March. 7013
            ' starts on 10 March but is cancelled, so on 15 March the result is still 7012. 7014
            ' is for type 702. Before 2024 no price applies.
            c.Rows.Add(7011, CShort(701), CShort(701), #1/1/2024#, DBNull.Value, CShort(1), #1/2/2024#)
            c.Rows.Add(7012, CShort(701), CShort(701), #3/1/2024#, DBNull.Value, CShort(1), #1/2/2024#)
            c.Rows.Add(7013, CShort(701), CShort(701), #3/10/2024#, #3/5/2024#, CShort(1), #1/2/2024#)
            c.Rows.Add(7014, CShort(701), CShort(702), #3/12/2024#, DBNull.Value, CShort(1), #1/2/2024#)
            Sys.SysTestData.Vloz(Of clsCenaPokoje, Integer)(c)

            Dim tv As New DataTable("TypyVypujcek")
            tv.Columns.Add("ID", GetType(Short))
            tv.Columns.Add("Nazev", GetType(String))
            tv.Columns.Add("StdDobaPujceni", GetType(Date))
            tv.Columns.Add("Zmenil", GetType(Short))
            tv.Columns.Add("Zmeneno", GetType(Date))
            ' The standard loan time is stored as a time of day: 2:30 means 150 minutes from the
            ' moment of lending. The key has no standard time, so its loan ends with the stay.
            tv.Rows.Add(CShort(701), "Test: žehlička", #1/1/2000 2:30:00 AM#, CShort(1), #1/2/2024#)
            tv.Rows.Add(CShort(702), "Test: klíč", DBNull.Value, CShort(1), #1/2/2024#)
            Sys.SysTestData.Vloz(Of clsTypVypujcky, Short)(tv)

            Dim v As New DataTable("Vypujcky")
            v.Columns.Add("ID", GetType(Integer))
            v.Columns.Add("IDTypyVypujcek", GetType(Short))
            v.Columns.Add("IDUbytovani", GetType(Integer))
            v.Columns.Add("Zacatek", GetType(Date))
            v.Columns.Add("Konec", GetType(Date))
            v.Columns.Add("Prijato", GetType(Date))
            v.Columns.Add("Zmenil", GetType(Short))
            v.Columns.Add("Zmeneno", GetType(Date))
            ' Registered with columns only and no rows, so the Vypujcky shared table exists when
            ' the loan test creates new loans.
            Sys.SysTestData.Vloz(Of clsVypujcka, Integer)(v)

            Dim pk As New DataTable("Pokoje")
            pk.Columns.Add("ID", GetType(Integer))
            pk.Columns.Add("Nazev", GetType(String))
            pk.Columns.Add("IDProvozyBlok", GetType(Short))
            pk.Columns.Add("Patro", GetType(Short))
            pk.Columns.Add("Zruseno", GetType(Date))
            pk.Columns.Add("Zmenil", GetType(Short))
            pk.Columns.Add("Zmeneno", GetType(Date))
            pk.Rows.Add(701, "Test: 101", CShort(701), CShort(1), DBNull.Value, CShort(1), #1/2/2024#)
            Sys.SysTestData.Vloz(Of clsPokoj, Integer)(pk)

            Dim mp As New DataTable("ObdobiMimoProvozPokoju")
            mp.Columns.Add("ID", GetType(Integer))
            mp.Columns.Add("IDPokoje", GetType(Integer))
            mp.Columns.Add("Zacatek", GetType(Date))
            mp.Columns.Add("Konec", GetType(Date))
            mp.Columns.Add("Zruseno", GetType(Date))
            mp.Columns.Add("Zmenil", GetType(Short))
            mp.Columns.Add("Zmeneno", GetType(Date))
            ' Period 7011 (10 to 15 March) is active. Period 7012 (1 to 5 April) has a
            ' cancellation date, so it does not make the room out of service.
            mp.Rows.Add(7011, 701, #3/10/2024#, #3/15/2024#, DBNull.Value, CShort(1), #1/2/2024#)
            mp.Rows.Add(7012, 701, #4/1/2024#, #4/5/2024#, #3/1/2024#, CShort(1), #1/2/2024#)
            Sys.SysTestData.Vloz(Of clsObdobiMimoProvozPokoje, Integer)(mp)

            Dim sk As New DataTable("Skupiny")
            sk.Columns.Add("ID", GetType(Integer))
            sk.Columns.Add("PocetOsob", GetType(Integer))
            sk.Columns.Add("PocetPokoju", GetType(Integer))
            sk.Columns.Add("Zacatek", GetType(Date))
            sk.Columns.Add("Konec", GetType(Date))
            sk.Columns.Add("IDTypyOsob", GetType(Short))
            sk.Columns.Add("IDKapacity", GetType(Integer))
            sk.Columns.Add("Zruseno", GetType(Date))
            sk.Columns.Add("Zmenil", GetType(Short))
            sk.Columns.Add("Zmeneno", GetType(Date))
            ' Group 701 has 3 persons, 2 rooms and type 701 ("Test: student"), and no room type;
            ' these are the values the print template test expects.
            sk.Rows.Add(701, 3, 2, #3/1/2024#, #3/4/2024#, CShort(701), DBNull.Value, DBNull.Value, CShort(1), #1/2/2024#)
            Sys.SysTestData.Vloz(Of clsSkupina, Integer)(sk)

            Dim o As New DataTable("ObjednavkyHotel")
            o.Columns.Add("ID", GetType(Integer))
            o.Columns.Add("Zmenil", GetType(Short))
            o.Columns.Add("Zmeneno", GetType(Date))
            o.Rows.Add(701, CShort(1), #1/2/2024#)
            Sys.SysTestData.Vloz(Of clsObjednavkaHotel, Integer)(o)

            ' Hromadné vyúčtování: 20 nocí, mód 0, včetně dříve končících, bez záloh, kauce se vrací.
            NastavParametr(230, "20")
            NastavParametr(231, "0")
            NastavParametr(232, "True")
            NastavParametr(233, "False")
            NastavParametr(159, "True")
            NastavParametr(194, "False")
            ' Vyúčtování: splatnost 15. den, měsíc Nasledujici; dvě desetinná místa.
            NastavParametr(234, "15")
            ' The same enum value is written back in SplatnostUbytovaniISluzebPosunutaStejne after
            ' it cycles parameter 235.
            NastavParametr(235, CInt(clsVyuctovaniUbytovani.MesicVyuctovani.Nasledujici).ToString)
            NastavParametr(11, "2")
            NastavParametr(236, "N")
            NastavParametr(237, "30")
            NastavParametr(238, "50")
        End Sub
    End Class

    ''' <summary>Délka pobytu a průměrná cena za noc.</summary>
    Public Class HotelUbytovaniTests
        ''' <summary>
        ''' xUnit creates a new instance for each test, so this runs before every test; after the
        ''' first call mHotovo makes it return at once.
        ''' </summary>
        Public Sub New()
            HotelTestData.Zajisti()
        End Sub

        <Fact>
        Public Sub DelkaAPrumernaCenaZRadku()
            Dim u = colUbytovani.GetItem(701)
            Assert.Equal(3, u.DelkaUbytovani)
            Assert.Equal(1500D, u.PrumernaCenaUbytovani)
        End Sub

        <Fact>
        Public Sub BezKonceNemaDelkuAniPrumernouCenu()
            Dim u = colUbytovani.GetItem(702)
            Assert.Equal(0, u.DelkaUbytovani)
            Assert.Null(u.PrumernaCenaUbytovani)
        End Sub

        <Fact>
        Public Sub ProdlouzeniSePocitaOdPuvodnihoKonce()
            Dim u = colUbytovani.GetItem(703)
            Assert.Equal(0, u.OKolikSeProdluzujeUbytovani)
            u.Konec = #3/13/2024#
            ' Measured from the stored end of 10 March: 13 March gives +3 and 8 March gives -2.
            Assert.Equal(3, u.OKolikSeProdluzujeUbytovani)
            u.Konec = #3/8/2024#
            Assert.Equal(-2, u.OKolikSeProdluzujeUbytovani)
        End Sub
    End Class

    ''' <summary>Pokoj mimo provoz v období (platná, nezrušená období; hranice se nepřekrývají).</summary>
    Public Class HotelPokojeTests
        Public Sub New()
            HotelTestData.Zajisti()
        End Sub

        <Fact>
        Public Sub PokojMimoProvozJenVNezrusenemObdobi()
            Dim p = colPokoje.GetItem(701)
            ' 12 to 13 March lies inside period 7011. 15 to 20 March starts on that period's last
            ' day but does not count as overlapping. 2 to 3 April falls in the cancelled period
            ' 7012.
            Assert.True(p.JePokojMimoProvoz(#3/12/2024#, #3/13/2024#))
            Assert.False(p.JePokojMimoProvoz(#3/15/2024#, #3/20/2024#))
            Assert.False(p.JePokojMimoProvoz(#4/2/2024#, #4/3/2024#))
        End Sub

        <Fact>
        Public Sub BezBlokuKeCteniPrazdnaKolekcePokoju()
            ' Terminál 701 bez bloků, nikdo nepřihlášen: žádný blok ke čtení, tedy prázdná kolekce.
            Sys.SysTerminalBlokyTests.NaTerminaluBezBloku(701S, Sub() Assert.Empty(colPokoje.DejVsechnyPokojeProCteni))
        End Sub
    End Class

    ''' <summary>Platná cena pokoje podle cenové skupiny, typu osoby a data.</summary>
    Public Class HotelCenikTests
        Public Sub New()
            HotelTestData.Zajisti()
        End Sub

        <Fact>
        Public Sub PlatnaCenaJePosledniNezrusenaOdZacatku()
            Dim skupina = TableBasedCollection(Of clsCenovaSkupina, Short).GetItem(701)
            Dim student = TableBasedCollection(Of clsTypOsoby, Short).GetItem(701)
            ' 15 March picks 7012 because cancelled 7013 is skipped. 15 February picks 7011. 15
            ' December 2023 precedes every start, so there is no price.
            Assert.Equal(7012, colCenyPokoju.DejCenuPokoje(skupina, student, #3/15/2024#).ID)
            Assert.Equal(7011, colCenyPokoju.DejCenuPokoje(skupina, student, #2/15/2024#).ID)
            Assert.Null(colCenyPokoju.DejCenuPokoje(skupina, student, #12/15/2023#))
        End Sub
    End Class

    ''' <summary>Konec výpůjčky podle standardní doby, jinak podle konce pobytu.</summary>
    Public Class HotelVypujckyTests
        Public Sub New()
            HotelTestData.Zajisti()
        End Sub

        <Fact>
        Public Sub KonecVypujckyPodleStandardniDobyNeboPobytu()
            Dim zehlicka = colTypyVypujcek.GetItem(701)
            Dim klic = colTypyVypujcek.GetItem(702)
            ' Now is read before and after Pujcit, so the 150-minute window covers whatever moment
            ' the call used as the start.
            Dim pred = Now
            Dim v = zehlicka.Pujcit(colUbytovani.GetItem(701))
            ' Pujcit returns a new loan object instead of reading a row.
            Assert.True(v.IsNew)
            Assert.InRange(v.Konec, pred.AddMinutes(150), Now.AddMinutes(150))
            Assert.Equal(#3/4/2024#, klic.Pujcit(colUbytovani.GetItem(701)).Konec)
            ' Stay 702 has no end, so a loan with no standard time ends tomorrow.
            Assert.Equal(Today.AddDays(1), klic.Pujcit(colUbytovani.GetItem(702)).Konec)
        End Sub
    End Class

    ''' <summary>Požadovaná kauce z ceny za noc, parametrů a pevné kauce typu osoby; seznam rezervací.</summary>
    Public Class HotelKauceTests
        Public Sub New()
            HotelTestData.Zajisti()
        End Sub

        <Fact>
        Public Sub KauceZCenyZaNocOmezenaPoctemDni()
            ' 400 za noc, 50 %, nejvýš 30 nocí: 10 nocí dá 2000, 40 nocí 6000.
            Assert.Equal(2000D, colUbytovani.GetItem(704).PozadovanaKauce)
            Assert.Equal(6000D, colUbytovani.GetItem(705).PozadovanaKauce)
            ' Pevná kauce typu osoby má přednost před výpočtem.
            Assert.Equal(5000D, colUbytovani.GetItem(706).DejPozadovanouKauci)
        End Sub

        <Fact>
        Public Sub SeznamRezervaciJenZCelychCisel()
            ' Items are trimmed and parsed as integers, so "007" becomes 7. An empty input gives
            ' two single quotes, and an empty item between commas throws ArgumentException.
            ' SeznamID below instead drops empty items.
            Assert.Equal("1,7", HotelTestData.Zavolej("SeznamIDRezervaci", "1, 007"))
            Assert.Equal("''", HotelTestData.Zavolej("SeznamIDRezervaci", ""))
            Assert.Throws(Of ArgumentException)(Function() HotelTestData.Zavolej("SeznamIDRezervaci", "1,,2"))
        End Sub
    End Class

    ''' <summary>Data skupin objednávky pro šablonu tisku.</summary>
    Public Class HotelObjednavkaTests
        Public Sub New()
            HotelTestData.Zajisti()
        End Sub

        <Fact>
        Public Sub SkupinyObjednavkyDoStromuSablony()
            Dim o = colObjednavkyHotel.GetItem(701)
            o.SkupinyProTisk = New List(Of clsSkupina) From {colSkupiny.GetItem(701)}
            Dim koren As New clsUzelDatProSablonu("root", "")
            ' ZpracujCestu adds one node under the root, and that node holds one node per group in
            ' SkupinyProTisk; with one group the chain of Single calls reaches it.
            Assert.True(o.ZpracujCestu("clsObjednavkaHotel/SkupinyProSablony", koren, Nothing))
            Dim skupina = koren.Potomci.Single.Potomci.Single
            Assert.Equal("PolozkaSkupina", skupina.NazevParametru)
            Dim hodnoty = skupina.Potomci.ToDictionary(Function(u) u.NazevParametru, Function(u) u.HodnotaParametru)
            Assert.Equal("3", hodnoty("PocetOsob"))
            Assert.Equal("2", hodnoty("PocetPokoju"))
            Assert.Equal("Test: student", hodnoty("TypOsoby"))
            ' Group 701 has no room type, so that template value is an empty string and not a
            ' missing key.
            Assert.Equal("", hodnoty("TypPokoje"))
            ' A path it does not recognise returns False instead of throwing.
            Assert.False(o.ZpracujCestu("clsObjednavkaHotel/Neznama", koren, Nothing))
        End Sub

        <Fact>
        Public Sub SluzbyObjednavkyBezSkupinProTisk()
            ' Prázdný výběr skupin pro tisk nedá prázdný seznam IN (), který server odmítne.
            Dim o = colObjednavkyHotel.GetItem(701)
            ' The order object comes from the shared collection that other tests read, so its
            ' group selection is restored in Finally.
            Dim puvodni = o.SkupinyProTisk
            Try
                o.SkupinyProTisk = New List(Of clsSkupina)
                ' OdeslaneDotazy collects the queries sent while the action runs.
                ' DejSluzbyObjednavky throws because there is no server, but its query has already
                ' been captured. Only the one with @IDObjHotel is checked.
                Dim Dotaz = Assert.Single(Sys.SysTestData.OdeslaneDotazy(Sub() Assert.ThrowsAny(Of Exception)(Function() HotelTestData.Zavolej("DejSluzbyObjednavky", o, ""))),
                                          Function(d) d.Contains("@IDObjHotel"))
                Assert.DoesNotContain("IN ()", Dotaz)
                ' An empty selection becomes IN (NULL); in SQL a comparison with NULL is never
                ' true, so no service matches and the statement stays valid.
                Assert.Contains("AND S.ID IN (NULL)", Dotaz)
            Finally
                o.SkupinyProTisk = puvodni
            End Try
        End Sub
    End Class

    ''' <summary>Seznam ID pokojů pro elektroměry (sestavená kopie SeznamID z HotelDB.Elektromery.vb).</summary>
    Public Class HotelElektromeryTests
        <Fact>
        Public Sub SeznamIDPokojuBezPrazdnychAUvozovek()
            ' Spaces, single quotes and empty items are all removed: " 1, '2', ,3" becomes
            ' "1,2,3".
            Assert.Equal("1,2,3", HotelTestData.Zavolej("SeznamID", " 1, '2', ,3"))
            Assert.Equal("''", HotelTestData.Zavolej("SeznamID", ""))
        End Sub
    End Class

    ''' <summary>Plánovaná délka pobytu žádosti a volná lůžka pořadníku.</summary>
    Public Class HotelZadostTests
        Public Sub New()
            HotelTestData.Zajisti()
        End Sub

        <Fact>
        Public Sub PlanovanaDelkaZPlanuOdDo()
            Assert.Equal(29, colZadosti.GetItem(801).PlanovanaDelkaUbytovani)
            Assert.Equal(0, colZadosti.GetItem(802).PlanovanaDelkaUbytovani)
        End Sub

        <Fact>
        Public Sub VolnaLuzkaPoradnikuSectenaPodleObsazenosti()
            ' Only the three rows of pořadník 801 count, split by occupancy code into men, women
            ' and others.
            Dim v = colPoradnikyVolnaLuzka.DejVolnaLuzka(colPoradniky.GetItem(801))
            Assert.Equal(3, v.Count)
            Assert.Equal(2, v.VolnychLuzekProMuze)
            Assert.Equal(3, v.VolnychLuzekProZeny)
            Assert.Equal(1, v.VolnychLuzekOstatni)
            Assert.Equal(6, v.VolnychLuzekCelkem)
            Assert.Equal(9, v.CelkemLuzek)
        End Sub
    End Class

    ''' <summary>Datum hromadného vyúčtování podle módu a sledování změn nastavení.</summary>
    Public Class HotelHromadneVyuctovaniTests
        Public Sub New()
            HotelTestData.Zajisti()
        End Sub

        <Fact>
        Public Sub DatumVyuctovaniPodleModu()
            Dim n As New clsNastaveniHromadnehoVyuctovani
            n.ModVyuctovatDo = clsNastaveniHromadnehoVyuctovani.ModyVyuctovatDo.PoslednihoTohotoMesice
            ' PoslednihoTohotoMesice gives the last day of the current month, computed here from
            ' DaysInMonth.
            Assert.Equal(New Date(Today.Year, Today.Month, Date.DaysInMonth(Today.Year, Today.Month)), n.VyuctovatDo)
            n.ModVyuctovatDo = clsNastaveniHromadnehoVyuctovani.ModyVyuctovatDo.PoslednihoMinulehoMesice
            ' PoslednihoMinulehoMesice is the first day of the current month minus one day, which
            ' also handles January by landing on 31 December.
            Assert.Equal(New Date(Today.Year, Today.Month, 1).AddDays(-1), n.VyuctovatDo)
            ' Ručně zadané datum přepne mód na DoZadanehoData.
            n.VyuctovatDo = Today.AddDays(-40)
            Assert.Equal(clsNastaveniHromadnehoVyuctovani.ModyVyuctovatDo.DoZadanehoData, n.ModVyuctovatDo)
        End Sub

        <Fact>
        Public Sub ZmenaKazdehoUlozenehoNastaveniJeZmenou()
            Dim n As New clsNastaveniHromadnehoVyuctovani
            n.NactiDleNastaveniUlohy()
            Assert.False(n.HasChanged)
            n.NevracetPriNenavazujiciRezervaciVBudoucnu = True
            Assert.True(n.HasChanged)
            n.NevracetPriNenavazujiciRezervaciVBudoucnu = False
            Assert.False(n.HasChanged)
            ' A different setting, changed while the first is back at its loaded value, is enough
            ' on its own to raise HasChanged.
            n.VcetneDriveKoncicich = False
            Assert.True(n.HasChanged)
        End Sub
    End Class

    ''' <summary>Příkaz zrušení vyúčtování ubytování a služby, jehož pohledávka je prázdná.</summary>
    Public Class HotelZruseniVyuctovaniTests
        <Fact>
        Public Sub BezPohledavkyNepadaNaFakture()
            ' Bez pohledávky není faktura: příkaz nespadne na prázdné pohledávce a jde k potvrzení.
            Sys.SysTestData.Zajisti()
            ' Both tables share these columns and differ only in the leading key column.
            ' IDPohledavky is DBNull in both rows, so neither billing has a receivable.
            Dim Sloupce = "ID:Int32, IDPohledavky:Guid, Zacatek:DateTime, Konec:DateTime, Castka:Decimal, Zruseno:DateTime, Zmenil:Int16, Zmeneno:DateTime"
            Sys.SysTestData.Vloz(Of clsVyuctovaniUbytovani, Integer)(Stravovani.Tabulka("VyuctovaniUbytovani", "IDUbytovani:Int32, " & Sloupce,
                {701, 701, DBNull.Value, #3/1/2024#, #3/4/2024#, 4500D, DBNull.Value, 1S, #1/2/2024#}))
            Sys.SysTestData.Vloz(Of clsVyuctovaniSluzby, Integer)(Stravovani.Tabulka("VyuctovaniSluzeb", "IDSluzby:Int32, " & Sloupce,
                {701, 701, DBNull.Value, #3/1/2024#, #3/4/2024#, 100D, DBNull.Value, 1S, #1/2/2024#}))
            For Each Vyuctovani As DataRowBasedObject In {TableBasedCollection(Of clsVyuctovaniUbytovani, Integer).GetItem(701),
                                                          TableBasedCollection(Of clsVyuctovaniSluzby, Integer).GetItem(701)}
                ' CallByName reads the property late-bound because the loop variable is typed as
                ' DataRowBasedObject.
                Assert.Null(CallByName(Vyuctovani, "Pohledavka", CallType.Get))
                ' Finds the single non-public instance Sub whose name starts with ZrusMe and calls
                ' it with Nothing for every parameter, so the check does not depend on its exact
                ' name or signature.
                Dim Prikaz = Vyuctovani.GetType.GetMethods(BindingFlags.NonPublic Or BindingFlags.Instance).Single(Function(m) m.Name.StartsWith("ZrusMe") AndAlso m.ReturnType Is GetType(Void))
                ' Record.Exception captures any failure, wrapped in TargetInvocationException. The
                ' assertion below only rejects a NullReferenceException inside it; other failures
                ' pass.
                Dim Chyba = Record.Exception(Sub() Prikaz.Invoke(Vyuctovani, Prikaz.GetParameters.Select(Function(p) CObj(Nothing)).ToArray))
                ' Za kontrolou faktury je jen potvrzovací dialog jádra, který Mono nesestaví (Dispatcher.Invoke(Of T)).
                Assert.False(TypeOf Chyba?.InnerException Is NullReferenceException, Chyba?.InnerException?.ToString)
            Next
        End Sub
    End Class

    ''' <summary>T-SQL, které HotelDB jen sestaví.</summary>
    Public Class HotelDotazyTests
        Public Sub New()
            HotelTestData.Zajisti()
        End Sub

        <Fact>
        Public Sub SplatnostUbytovaniISluzebPosunutaStejne()
            ' Splatnost 15. den měsíce konce období posunutá o tolik měsíců, kolik pro uložený
            ' VyuctovaniMesic dává Select v HotelDB.VyuctovaniUbytovani.vb, v obou dotazech.
            Dim posuny As New Dictionary(Of clsVyuctovaniUbytovani.MesicVyuctovani, Integer) From {
                {clsVyuctovaniUbytovani.MesicVyuctovani.Predchazejici, 0}, {clsVyuctovaniUbytovani.MesicVyuctovani.Aktualni, -1},
                {clsVyuctovaniUbytovani.MesicVyuctovani.Nasledujici, 0}, {clsVyuctovaniUbytovani.MesicVyuctovani.Dalsi, 1}}
            ' Comparing with the enum's value count makes the test fail when a new MesicVyuctovani
            ' member is added without an expected shift.
            Assert.Equal([Enum].GetValues(GetType(clsVyuctovaniUbytovani.MesicVyuctovani)).Length, posuny.Count)
            Dim ubyt As String = ""
            Try
                For Each p In posuny
                    HotelTestData.NastavParametr(235, CInt(p.Key).ToString)
                    ubyt = CStr(HotelTestData.Zavolej("VyuctujUbytovaniDotaz", "U.ID=701", "'20240331'", Nothing, "A"))
                    Dim sluz = CStr(HotelTestData.Zavolej("VyuctujSluzbyDotaz", "U.ID=701", "'20240331'", Nothing, "B"))
                    ' Worked example for Konec 31 March with Aktualni: 15 - 31 = -16 days lands on
                    ' 15 March, and the month shift of -1 gives 15 February.
                    Assert.Contains("SET Splatnost=DATEADD(m," & p.Value & ",DATEADD(d,15-DAY(Konec),Konec))", ubyt)
                    Assert.Contains("SET Splatnost=DATEADD(m," & p.Value & ",DATEADD(d,15-DAY(Konec),Konec))", sluz)
                Next
            Finally
                ' Restores the value Zajisti set, so other tests that read parameter 235 are not
                ' affected by the order tests run in.
                HotelTestData.NastavParametr(235, CInt(clsVyuctovaniUbytovani.MesicVyuctovani.Nasledujici).ToString)
            End Try
            ' ubyt holds the last generated script, which must switch to the system catalog with
            ' USE.
            Assert.Contains("USE [" & Sys.SysTestData.SystemovyKatalog & "]", ubyt)
        End Sub

        <Fact>
        Public Sub KauceJenPriNoveCastce()
            ' Výchozí parametry (NastavitKauciNa = Decimal.MinValue) kauci nechají, nová kauce (i 0) ji nastaví.
            Dim bez = CStr(HotelTestData.Zavolej("VyuctujUbytovaniDotaz", "U.ID=701", "'20240331'", New HotelDB.ParametryVyuctovani, "A"))
            ' The default parameters leave the deposit alone, so the deposit account clause is
            ' missing.
            Assert.DoesNotContain("WHERE K.IDTypyKont = 1", bez)
            For Each kauce In {5000D, 0D}
                Dim s = CStr(HotelTestData.Zavolej("VyuctujUbytovaniDotaz", "U.ID=701", "'20240331'", New HotelDB.ParametryVyuctovani With {.NastavitKauciNa = kauce}, "A"))
                ' Both 5000 and 0 appear in the script, for example "K.Konto-0", so zero counts as
                ' a new amount and only the default leaves the deposit unchanged.
                Assert.Contains("K.Konto-" & kauce & ", GetDate()", s)
                Assert.Contains("   AND K.Konto<" & kauce, s)
            Next
        End Sub

        <Fact>
        Public Sub VolnePokojeKapacitatoruJenZCiselBloku()
            ' #Ret (Den, IDKapacity, IDProvozyBlok, Volnych), ze kterého počítá clsSledovacVolneKapacity.
            Dim s = CStr(HotelTestData.Zavolej("DejVolnePokojeProKapacitatorDotaz", #3/1/2024#, #3/8/2024#, " 3, x,5", ""))
            Assert.Contains("CREATE TABLE #Ret (Den DATE, IDKapacity INT, IDProvozyBlok SMALLINT, Volnych INT)", s)
            Assert.Contains("AND P.IDProvozyBlok IN (3,5)", s)
            Assert.DoesNotContain("IDKapacity IN (", s)
            ' Žádný blok: prázdný výsledek, ne všechny bloky.
            Dim prazdny = CStr(HotelTestData.Zavolej("DejVolnePokojeProKapacitatorDotaz", #3/1/2024#, #3/8/2024#, "", "7"))
            Assert.DoesNotContain("IDProvozyBlok IN (", prazdny)
            Assert.Contains("AND P.IDKapacity IN (7)", prazdny)
            Assert.Contains("AND 0=1", prazdny)
        End Sub

        <Fact>
        Public Sub DveVyuctovaniSeZesplatnenimVJedneDavce()
            ' Dva skripty vyúčtování ubytování i služeb s různými předponami a se
            ' zesplatněním v jedné dávce nedeklarují žádnou proměnnou dvakrát; smyčka limitu bere
            ' jen nevyčerpané převody.
            Dim p As New HotelDB.ParametryVyuctovani With {.ZesplatnitVse = True}
            ' Two method names times two letters give four scripts. The prefix is the eighth
            ' character of the name plus the letter, so the prefixes are UA, UB, SA and SB.
            Dim Skripty = (From Nazev In {"VyuctujUbytovaniDotaz", "VyuctujSluzbyDotaz"}, Predpona In {"A", "B"}
                           Select CStr(HotelTestData.Zavolej(Nazev, "U.ID=701", "'20240331'", p, Nazev.Substring(7, 1) & Predpona))).ToList
            Dim davka = String.Concat(Skripty)
            ' Collects every declared variable name in upper case, because T-SQL variable names
            ' are case-insensitive, so @X and @x count as the same name.
            Dim Deklarace = Text.RegularExpressions.Regex.Matches(davka, "DECLARE\s+(@\w+)", Text.RegularExpressions.RegexOptions.IgnoreCase) _
                .Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value.ToUpperInvariant)
            Assert.Empty(Deklarace.GroupBy(Function(d) d).Where(Function(g) g.Count > 1).Select(Function(g) g.Key))
            ' Each script must contain this join condition, which the comment above ties to the
            ' limit loop taking only transfers that are not used up.
            Assert.All(Skripty, Sub(Skript) Assert.Contains("P.Mesic=N.Mesic AND P.NaFakturu > 0", Skript))
        End Sub

        <Fact>
        Public Sub PredpisKauciNedeliNulouNoci()
            ' Rezervace se začátkem i koncem v týž den mezi ID nesmí dělit cenu
            ' nulovým počtem nocí (dělení nulou by zrušilo celou dávku předpisu kaucí).
            Dim Dotazy = Sys.SysTestData.OdeslaneDotazy(
                Sub()
                    ' Runs once with services included and once without. Each call throws for lack
                    ' of a server but has already sent its script, so exactly two #TmpUbytovani
                    ' queries are expected.
                    For Each ZahrnoutSluzby In {True, False}
                        Assert.ThrowsAny(Of Exception)(Function() HotelTestData.Zavolej("HromadnePredepisUbytovaciKauci", "701", 30, 50D, ZahrnoutSluzby, False))
                    Next
                End Sub).Where(Function(d) d.Contains("INTO #TmpUbytovani")).ToList
            Assert.Equal(2, Dotazy.Count)
            ' No script may divide by a DATEDIFF, so a stay that starts and ends on the same day
            ' cannot cause a division by zero.
            Assert.All(Dotazy, Sub(d) Assert.DoesNotContain("/DATEDIFF(", d))
        End Sub
    End Class

End Namespace
