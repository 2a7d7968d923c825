Imports System.Data
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports Xunit

' Jádro, sdílené tabulky a clsGlobalParams jsou statické: třídy testů běží jedna po druhé.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Namespace Sys

    ''' <summary>
    ''' Řádky Uzivatele, Ulohy, UlohyPlan a UlohyProvedene z XML (TableFromXML + SetSharedTable),
    ''' jednou za běh testů; ID 901.., 9001.., 90001.. jsou vyhrazena těmto testům (904/9004/90004 testům programu).
    ''' </summary>
    Public NotInheritable Class CoreTestData
        ''' <summary>
        ''' The flag is set before any table is built, so the load runs at most once per test run: a
        ''' later call returns early even if an earlier load threw partway.
        ''' </summary>
        Private Shared mHotovo As Boolean

        ''' <summary>
        ''' The user and task A both use 901, but they live in different tables and do not collide.
        ''' </summary>
        Public Const IDUzivatele As Short = 901
        Public Const IDUlohyA As Short = 901
        Public Const IDUlohyB As Short = 902
        Public Const IDUlohyC As Short = 903
        ''' <summary>Úloha pro testy programu (tests/Program): plán 9004, spuštění 90004.</summary>
        Public Const IDUlohyProgramu As Short = 904
        ''' <summary>
        ''' PridejUlohu attaches code to a task by its name, so these names are what connect a test
        ''' delegate to the Ulohy rows.
        ''' </summary>
        Public Const NazevUlohyA As String = "Test: úloha A"
        Public Const NazevUlohyB As String = "Test: úloha B"
        Public Const NazevUlohyC As String = "Test: úloha C"
        Public Const NazevUlohyProgramu As String = "Test: úloha programu"

        ''' <summary>
        ''' The tables are built in reference order: users, then tasks, then plans pointing to tasks
        ''' through IDUlohy, then runs pointing to plans through IDUlohyPlan.
        ''' </summary>
        Public Shared Sub Zajisti()
            If mHotovo Then Return
            mHotovo = True

            Dim u As New DataTable("Uzivatele")
            u.Columns.Add("ID", GetType(Short))
            u.Columns.Add("Login", GetType(String))
            u.Columns.Add("Jmeno", GetType(String))
            u.Columns.Add("Prijmeni", GetType(String))
            u.Columns.Add("Passwd", GetType(Guid))
            u.Columns.Add("Zrus", GetType(Boolean))
            u.Columns.Add("Zmenil", GetType(Short))
            u.Columns.Add("Zmeneno", GetType(Date))
            ' Passwd holds SHA1guid of "heslo" rather than the plain text, and Zmenil 1 marks the
            ' change author.
            u.Rows.Add(IDUzivatele, "novak", "Jan", "Novák", clsSifrovani.SHA1guid("heslo"), False, 1, #1/2/2024#)
            ' The table goes through SysTestData.ZXML before it becomes the shared table.
            TableBasedCollection(Of clsUzivatel, Short).SetSharedTable(SysTestData.ZXML(u))
            ' GetItem si instanci zapamatuje, takže ji nepřepíše ani jiný test, který tabulku vymění.
            TableBasedCollection(Of clsUzivatel, Short).GetItem(IDUzivatele)

            Dim ul As New DataTable("Ulohy")
            ul.Columns.Add("ID", GetType(Short))
            ul.Columns.Add("Nazev", GetType(String))
            ul.Columns.Add("Zruseno", GetType(Boolean))
            ul.Columns.Add("Zmenil", GetType(Short))
            ul.Columns.Add("Zmeneno", GetType(Date))
            ul.Rows.Add(IDUlohyA, NazevUlohyA, False, 1, #1/2/2024#)
            ul.Rows.Add(IDUlohyB, NazevUlohyB, False, 1, #1/2/2024#)
            ul.Rows.Add(IDUlohyC, NazevUlohyC, False, 1, #1/2/2024#)
            ul.Rows.Add(IDUlohyProgramu, NazevUlohyProgramu, False, 1, #1/2/2024#)
            TableBasedCollection(Of clsUloha, Short).SetSharedTable(SysTestData.ZXML(ul))
            colUlohy.DejUlohy()

            Dim pl As New DataTable("UlohyPlan")
            pl.Columns.Add("ID", GetType(Integer))
            pl.Columns.Add("IDUlohy", GetType(Short))
            pl.Columns.Add("IDkFrekvence", GetType(String))
            pl.Columns.Add("CasSpusteni", GetType(Date))
            pl.Columns.Add("Aktivni", GetType(Boolean))
            pl.Columns.Add("DnyVTydnu", GetType(Short))
            pl.Columns.Add("PracovniDny", GetType(Boolean))
            pl.Columns.Add("IDTerminaly", GetType(Short))
            pl.Columns.Add("Zruseno", GetType(Date))
            pl.Columns.Add("Zmenil", GetType(Short))
            pl.Columns.Add("Zmeneno", GetType(Date))
            ' For i from 0 to 3, the loop pairs plan 9001 with task 901, 9002 with 902, 9003 with
            ' 903 and 9004 with 904. Each plan is active with frequency "J", its start time one
            ' minute ago, and null IDTerminaly and Zruseno.
            For i As Integer = 0 To 3
                ' IDUlohyA + i is an Integer expression, so CShort matches the Short IDUlohy
                ' column.
                pl.Rows.Add(9001 + i, CShort(IDUlohyA + i), "J", Now.AddMinutes(-1), True, 0, False, DBNull.Value, DBNull.Value, 1, #1/2/2024#)
            Next
            TableBasedCollection(Of clsUlohaPlan, Integer).SetSharedTable(SysTestData.ZXML(pl))

            Dim pr As New DataTable("UlohyProvedene")
            pr.Columns.Add("ID", GetType(Integer))
            pr.Columns.Add("IDUlohyPlan", GetType(Integer))
            pr.Columns.Add("IDTerminaly", GetType(Short))
            pr.Columns.Add("Zacatek", GetType(Date))
            pr.Columns.Add("Konec", GetType(Date))
            pr.Columns.Add("PosledniInfo", GetType(Date))
            pr.Columns.Add("Status", GetType(Integer))
            pr.Columns.Add("Varovani", GetType(Integer))
            pr.Columns.Add("IDUlohyLogy", GetType(Integer))
            pr.Columns.Add("Zmenil", GetType(Short))
            pr.Columns.Add("Zmeneno", GetType(Date))
            pr.Columns.Add("IDUlohy", GetType(Short))
            ' Run 90001 + i points to plan 9001 + i. Konec is null and Status starts at 0, the
            ' baseline that the jobworker tests compare against after success (0) or failure (1).
            For i As Integer = 0 To 3
                pr.Rows.Add(90001 + i, 9001 + i, 1, Now, DBNull.Value, Now, 0, 0, 1, 1, Now, CShort(IDUlohyA + i))
            Next
            TableBasedCollection(Of clsUlohaProvedena, Integer).SetSharedTable(SysTestData.ZXML(pr))
            ' The items are fetched only after all four tables are shared, so each cached task,
            ' plan and run resolves its links. The cache, as noted above, keeps these instances
            ' even if another test later swaps a table.
            For i As Integer = 0 To 3
                TableBasedCollection(Of clsUloha, Short).GetItem(CShort(IDUlohyA + i))
                TableBasedCollection(Of clsUlohaPlan, Integer).GetItem(9001 + i)
                TableBasedCollection(Of clsUlohaProvedena, Integer).GetItem(90001 + i)
            Next
        End Sub
    End Class

    ''' <summary>Přihlášení přes clsOvereniUzivatele a jádro (bez serveru a bez WPF).</summary>
    Public Class CorePrihlaseniTests

        <Fact>
        Public Sub ZvlastniLoginyBezHeslaDavajiIDZvlastnichUzivatelu()
            ' The special logins are checked with a Nothing password; each must map straight to
            ' its fixed ID in clsJadroISKAM.
            Assert.Equal(clsJadroISKAM.IDUzivateleJobworker, clsOvereniUzivatele.OverUzivateleProtiDB("jobworker", Nothing))
            Assert.Equal(clsJadroISKAM.IDUzivatelOrders, clsOvereniUzivatele.OverUzivateleProtiDB("orders", Nothing))
            Assert.Equal(clsJadroISKAM.IDUzivatelFoodOut, clsOvereniUzivatele.OverUzivateleProtiDB("foodout", Nothing))
            Assert.Equal(clsJadroISKAM.IDUzivatelAVT, clsOvereniUzivatele.OverUzivateleProtiDB("accountview", Nothing))
            ' Každý zvláštní uživatel je jiný a žádný není "neznámý" (špatné heslo).
            Dim ids = {clsJadroISKAM.IDUzivateleJobworker, clsJadroISKAM.IDUzivatelOrders, clsJadroISKAM.IDUzivatelFoodOut, clsJadroISKAM.IDUzivatelAVT, clsJadroISKAM.IDUzivatelSystem}
            ' If the distinct count equals the length, no two special IDs coincide;
            ' IDUzivatelSystem is included here even though no login above returns it.
            Assert.Equal(ids.Length, ids.Distinct.Count)
            Assert.DoesNotContain(clsJadroISKAM.IDNeznamyUzivatel, ids)
        End Sub

        <Fact>
        Public Sub SpatneHesloNikohoNeprihlasiDobreIDPrihlasiAOdhlaseniVrati()
            CoreTestData.Zajisti()
            ' clsGlobalParams is shared across test classes, so the current value is saved here
            ' and restored in Finally whatever the assertions do.
            Dim puvodni = clsGlobalParams.GetParams.IDPrihlasenehoUzivatele
            Dim jadro = clsJadroISKAM.GetJadro
            Dim zmeny As New List(Of String)
            ' The handler records property names in a local list. It is removed in Finally so the
            ' shared jadro keeps no reference to this test's list.
            Dim h As ComponentModel.PropertyChangedEventHandler = Sub(s, e) zmeny.Add(e.PropertyName)
            AddHandler jadro.PropertyChanged, h
            Try
                ' Přihlášený uživatel (ID 901 z řádků Uzivatele).
                jadro.SetPrihlasenyUzivatel(CoreTestData.IDUzivatele)
                Assert.NotNull(jadro.PrihlasenyUzivatel)
                Assert.Equal(CoreTestData.IDUzivatele, jadro.PrihlasenyUzivatel.ID)
                ' IDPrihlasenehoUzivatele is nullable (it is asserted Null below), and CInt turns
                ' the Short constant into the Integer it is compared with.
                Assert.Equal(CInt(CoreTestData.IDUzivatele), clsGlobalParams.GetParams.IDPrihlasenehoUzivatele)
                Assert.Contains("PrihlasenyUzivatel", zmeny)

                ' Špatné heslo: OverUzivateleProtiDB vrací IDNeznamyUzivatel -> nikdo (MainWindowModel
                ' pozná neúspěch podle IDPrihlasenehoUzivatele Is Nothing).
                jadro.SetPrihlasenyUzivatel(clsJadroISKAM.IDNeznamyUzivatel)
                ' IDNeznamyUzivatel must clear both the user object and the global ID, not leave
                ' the previous user 901 in place.
                Assert.Null(jadro.PrihlasenyUzivatel)
                Assert.Null(clsGlobalParams.GetParams.IDPrihlasenehoUzivatele)

                ' Neznámý login: Nothing -> také nikdo.
                jadro.SetPrihlasenyUzivatel(CoreTestData.IDUzivatele)
                jadro.SetPrihlasenyUzivatel(Nothing)
                Assert.Null(jadro.PrihlasenyUzivatel)
                Assert.Null(clsGlobalParams.GetParams.IDPrihlasenehoUzivatele)
            Finally
                RemoveHandler jadro.PropertyChanged, h
                clsGlobalParams.GetParams.IDPrihlasenehoUzivatele = puvodni
            End Try
        End Sub
    End Class

    ''' <summary>Ukončení aplikace (ComZavrit i Application.OnExit volají OnExitApplication).</summary>
    Public Class CoreKonecTests

        <Fact>
        Public Sub UkonceniVyvolaExitApplicationJenJednou()
            Dim jadro = clsJadroISKAM.GetJadro
            Dim pocet As Integer = 0
            ' The handler only counts how many times ExitApplication is raised.
            Dim h As clsJadroISKAM.ExitApplicationEventHandler = Sub() pocet += 1
            AddHandler jadro.ExitApplication, h
            Try
                ' Bez modulů, které by nesouhlasily, skončí; druhé volání (OnExit po ComZavrit) už ne.
                jadro.OnExitApplication()
                ' The second call stands for the exit handler that runs after ComZavrit; it must
                ' not raise the event again, so the count stays 1.
                jadro.OnExitApplication()
                Assert.Equal(1, pocet)
                ' After exit, the core does not report jobworker mode.
                Assert.False(jadro.Jobworker)
            Finally
                RemoveHandler jadro.ExitApplication, h
            End Try
        End Sub
    End Class

    ''' <summary>Jobworker provede registrovanou úlohu zapsaného spuštění plánu.</summary>
    Public Class CoreJobworkerTests

        <Fact>
        Public Sub ZapsaneSpusteniPlanuProvedeRegistrovanouUlohuSeSvymZaznamem()
            CoreTestData.Zajisti()
            Dim predano As clsUlohaProvedena = Nothing
            ' The delegate captures the run it receives, so Assert.Same below can prove the run
            ' itself was passed in, not a copy.
            colUlohy.PridejUlohu(CoreTestData.NazevUlohyA, Sub(p) predano = p)

            ' Through the CoreTestData chain, run 90001 leads to plan 9001, which leads to task
            ' 901; the next line confirms that chain before the run executes.
            Dim provedena = TableBasedCollection(Of clsUlohaProvedena, Integer).GetItem(90001)
            Assert.Equal(CoreTestData.IDUlohyA, provedena.UlohaPlan.Uloha.ID)
            clsJadroISKAM.ProvedUlohu(provedena)

            Assert.Same(provedena, predano)
            ' The row starts with Status 0, so a successful run leaves the status unchanged.
            Assert.Equal(0, provedena.Status)
        End Sub

        <Fact>
        Public Sub VyjimkaUlohyNeboChybejiciKodZvysiStatusBehu()
            CoreTestData.Zajisti()
            ' Task B's code always throws, so its run 90002 (plan 9002, task 902) takes the
            ' failure path.
            colUlohy.PridejUlohu(CoreTestData.NazevUlohyB, Sub(p) Throw New InvalidOperationException("chyba úlohy"))

            Dim padla = TableBasedCollection(Of clsUlohaProvedena, Integer).GetItem(90002)
            clsJadroISKAM.ProvedUlohu(padla)
            ' The exception does not escape ProvedUlohu; instead it raises the run's status from 0
            ' to 1.
            Assert.Equal(1, padla.Status)

            ' Úloha C nemá v programu registrovaný kód.
            Dim bezKodu = TableBasedCollection(Of clsUlohaProvedena, Integer).GetItem(90003)
            ' Task C is never registered with PridejUlohu, so its Delegat is Nothing; the missing
            ' code is treated like a failure and also ends at status 1.
            Assert.Null(bezKodu.UlohaPlan.Uloha.Delegat)
            clsJadroISKAM.ProvedUlohu(bezKodu)
            Assert.Equal(1, bezKodu.Status)
        End Sub
    End Class

    ''' <summary>
    ''' Řádek Moduly, jehož DLL podmenu nemá (jádro), padne do výchozího podmenu Sprava, kam patří
    ''' přehledy jádra (clsModul.Prehledy je vybírá podle StylPodmenu). ID 2101 patří tomuto testu.
    ''' </summary>
    Public Class CoreModulTests

        <Fact>
        Public Sub ModulJadraMaPodmenuSprava()
            ' The Moduly row sets only the DLL name "Jadro"; the expected Sprava submenu must
            ' therefore come from the default, not from any column.
            SysTestData.Vloz(Of clsModul, Short)(Stravovani.Tabulka("Moduly", "ID:Int16, DLL:String, Zmenil:Int16, Zmeneno:DateTime",
                {2101S, "Jadro", 1S, #1/2/2024#}))
            Assert.Equal(clsPodmenu.StylyPodmenu.Sprava, TableBasedCollection(Of clsModul, Short).GetItem(2101).StylPodmenu)
        End Sub

        ''' <summary>
        ''' CRC uložené 32bitovým (2102) i 64bitovým (2103) klientem .NET Framework je v pořádku v každém
        ''' procesu; 2104 má CRC 2103, ale jiný příznak Skryty.
        ''' </summary>
        <Fact>
        Public Sub CRCUlozeneJinymKlientemJeVPoradku()
            ' Row 2104 differs from 2103 only in Skryty being True, so its False result shows that
            ' Skryty takes part in the CRC check.
            SysTestData.Vloz(Of clsModul, Short)(Stravovani.Tabulka("Moduly", "ID:Int16, DLL:String, Instalovan:Boolean, Skryty:Boolean, CRC:Int32, Zmenil:Int16, Zmeneno:DateTime",
                {2102S, "Hotel", True, False, 1590159251, 1S, #1/2/2024#}, {2103S, "Hotel", True, False, -260470764, 1S, #1/2/2024#},
                {2104S, "Hotel", True, True, -260470764, 1S, #1/2/2024#}))
            ' The property is read and written through reflection, with Nothing as the target
            ' because ServerName is Shared. The old value is put back in Finally so later tests
            ' are unaffected.
            Dim Server = GetType(clsPripojeni).GetProperty("ServerName")
            Dim Puvodni = clsPripojeni.ServerName
            ' All three VPoradkuCRC reads run while this server name is in effect.
            Server.SetValue(Nothing, "sqlserver.test")
            Try
                Assert.True(TableBasedCollection(Of clsModul, Short).GetItem(2102).VPoradkuCRC)
                Assert.True(TableBasedCollection(Of clsModul, Short).GetItem(2103).VPoradkuCRC)
                Assert.False(TableBasedCollection(Of clsModul, Short).GetItem(2104).VPoradkuCRC)
            Finally
                Server.SetValue(Nothing, Puvodni)
            End Try
        End Sub
    End Class

End Namespace
