Imports System.Data
Imports cz.solrovan.common
Imports cz.solrovan.stravovani
Imports Xunit

Namespace Stravovani

    ''' <summary>Sdílené tabulky modulu stravování naplněné z XML, jako je plní InitCollection.</summary>
    Friend Module Data

        ''' <summary>Tabulka s typovanými sloupci ("Nazev:Typ"), přes XML se schématem a TableFromXML.</summary>
        Friend Function Tabulka(Nazev As String, Sloupce As String, ParamArray Radky()() As Object) As DataTable
            Dim dt As New DataTable(Nazev)
            For Each s In Sloupce.Split(","c)
                Dim c = s.Trim.Split(":"c)
                dt.Columns.Add(c(0), Type.GetType("System." & c(1)))
            Next
            For Each r In Radky
                dt.Rows.Add(r.Select(Function(v) If(v, DBNull.Value)).ToArray)
            Next
            Return Global.ISKAM.Tests.Sys.SysTestData.ZXML(dt)
        End Function

    End Module

    Public Class KatalogObjednavekTests

        ''' <summary>Katalog 71 s maximem 5 a katalog 72 bez maxima, jejich objednávky (jedna zrušená).</summary>
        Private Shared Sub NaplnKatalogy()
            TableBasedCollection(Of clsKatalogObjednavek, Integer).SetSharedTable(Tabulka("KatalogObjednavek",
                "ID:Int32, IDJidelnicky:Int32, MaximalniPocet:Int32, Zmenil:Int16, Zmeneno:DateTime, Zruseno:DateTime",
                {71, 1, 5, 1S, #1/2/2024#, Nothing}, {72, 1, Nothing, 1S, #1/2/2024#, Nothing}))
            TableBasedCollection(Of clsObjednavkaJednorazova, Integer).SetSharedTable(Tabulka("ObjednavkyJednorazove",
                "ID:Int32, IDKatalogObjednavek:Int32, Objednano:DateTime, Zruseno:DateTime",
                {1, 71, #1/2/2024 8:00:00 AM#, Nothing}, {2, 71, #1/2/2024 9:00:00 AM#, Nothing},
                {3, 71, #1/2/2024 9:30:00 AM#, #1/2/2024 10:00:00 AM#}, {4, 72, #1/2/2024 8:00:00 AM#, Nothing}))
        End Sub

        ''' <summary>V7: zbývající počet jídel katalogu = maximum − nezrušené objednávky; bez maxima "&gt;30".</summary>
        <Fact>
        Public Sub ZbyvajiciPocetKataloguAHodinaDeadlinuBurzy()
            NaplnKatalogy()
            Assert.Equal("3", TableBasedCollection(Of clsKatalogObjednavek, Integer).GetItem(71).PocetZbyvajicich)
            Assert.Equal(">30", TableBasedCollection(Of clsKatalogObjednavek, Integer).GetItem(72).PocetZbyvajicich)

            ' Deadline burzy platí vždy pro dnešek; z nastaveného data zůstane jen čas.
            TableBasedCollection(Of clsDeadlineBurzy, Short).SetSharedTable(Tabulka("DeadlinyBurzy",
                "ID:Int16, IDProvozy:Int16, IDDobyVydeje:Int16, CasDeadline:TimeSpan", {1S, 1S, 1S, New TimeSpan(10, 30, 0)}))
            Dim d = TableBasedCollection(Of clsDeadlineBurzy, Short).GetItem(1S)
            Assert.Equal(Date.Today.AddHours(10.5), d.DatumACas)
        End Sub

        ''' <summary>Pohled na objednávky katalogu patří katalogu z volání, ne prvnímu vyžádanému.</summary>
        <Fact>
        Public Sub PohledObjednavekJeZaKatalogZVolani()
            NaplnKatalogy()
            Dim k71 = TableBasedCollection(Of clsKatalogObjednavek, Integer).GetItem(71)
            Dim k72 = TableBasedCollection(Of clsKatalogObjednavek, Integer).GetItem(72)
            Assert.Equal(2, colObjednavkyJednorazove.DejViewObjednavkyKatalogu(k71).Count)
            Assert.Equal(1, colObjednavkyJednorazove.DejViewObjednavkyKatalogu(k72).Count)
            Assert.Equal(2, colObjednavkyJednorazove.DejViewObjednavkyKatalogu(k71).Count)
        End Sub

    End Class

    Public Class VydejTests

        ''' <summary>
        ''' V9: hotovostní odběr na terminálu. Celek se zaokrouhluje nahoru na PocetMistZaokrouhleni,
        ''' přeplatek stravenkou se vrací jen do VracetNaStravenkyDo. Otevřený smí být jen jeden odběr.
        ''' </summary>
        <Fact>
        Public Sub HotovostniOdberZaokrouhliCelekAStravenkuVratiDoLimitu()
            TableBasedCollection(Of clsLOCKlient, Integer).SetSharedTable(Tabulka("LOCKlienti",
                "ID:Int32, Jmeno:String, Prijmeni:String, Konto:Decimal", {5, "Eva", "Nová", 100D}))
            TableBasedCollection(Of clsLOCObjednavkaStravovani, Integer).SetSharedTable(Tabulka("LOCObjednavkyStravovani",
                "ID:Int32, Zkratka:String, SrazetZeMzdy:Boolean", {3, "HS", False}))
            TableBasedCollection(Of clsLOCPruchod, Guid).SetSharedTable(Tabulka("LOCPruchody",
                "ID:Guid, IDLOCKlienti:Int32, DatumPruchodu:DateTime, JePreneseno:Boolean"))
            TableBasedCollection(Of clsLOCStravenka, Short).SetSharedTable(Tabulka("LOCStravenky",
                "ID:Int16, Zkratka:String, Nazev:String, Hodnota:Decimal", {1S, "ST", "Stravenka", 80D}))
            clsVydej.PocetMistZaokrouhleni = 0
            clsVydej.VracetNaStravenkyDo = 20D

            Dim Klient = colLOCKlienti.GetItem(5)
            Dim Objednavka = colLOCObjednavkyStravovani.GetItem(3)
            Dim Odber = clsVydej.ZahajOdber(Klient, Objednavka, True)
            Try
                Assert.Throws(Of InvalidOperationException)(Function() clsVydej.ZahajOdber(Klient, Objednavka, True))

                Odber.PridejMarkovani(12.3D, 21)
                Assert.Equal(13D, Odber.CelkovyOdber)
                Odber.PridejPolozku(colLOCStravenky.GetItem(1S))
                ' 12,30 − 80 = −67,70, nahoru −67; vrátí se 20, zbylých 47 je přeplatek cenin.
                Assert.Equal(-67D, Odber.CelkovyOdber)
                Assert.Equal(-20D, Odber.CastkaNabiti())
            Finally
                clsVydej.UkonciOdber()
            End Try
        End Sub

    End Class

    Public Class CenyAObjednavkyTests

        ''' <summary>V4: přiřazený vzorec ceny je ten nezrušený s nejpozdějším PlatiOd do data výpočtu.</summary>
        <Fact>
        Public Sub PrirazenyVzorecJeNejnovejsiPlatnyKDatu()
            TableBasedCollection(Of clsCenik, Integer).SetSharedTable(Tabulka("Ceniky", "ID:Int32, Zkratka:String", {2, "ZAM"}))
            TableBasedCollection(Of clsProdukt, Integer).SetSharedTable(Tabulka("Produkty", "ID:Int32, Zkratka:String, Nazev:String", {9, "GU", "Guláš"}))
            TableBasedCollection(Of clsVzorec, Integer).SetSharedTable(Tabulka("Vzorce", "ID:Int32, Zkratka:String",
                {31, "A"}, {32, "B"}, {33, "C"}))
            TableBasedCollection(Of clsVzorecCeny, Integer).SetSharedTable(Tabulka("VzorceCen",
                "ID:Int32, IDCeniky:Int32, IDProdukty:Int32, IDVzorce:Int32, PlatiOd:DateTime, Zruseno:DateTime",
                {1, 2, 9, 31, #1/1/2024#, Nothing}, {2, 2, 9, 32, #3/1/2024#, Nothing},
                {3, 2, 9, 33, #2/1/2024#, #2/15/2024#}, {4, 2, 9, 33, #6/1/2024#, Nothing}))
            Dim Cenik = TableBasedCollection(Of clsCenik, Integer).GetItem(2)
            Dim Produkt = TableBasedCollection(Of clsProdukt, Integer).GetItem(9)

            Assert.Equal(32, colVzorceCen.DejPrirazenyVzorec(Cenik, Produkt, #4/1/2024#).ID)
            ' Zrušené přiřazení se nepočítá, budoucí také ne.
            Assert.Equal(31, colVzorceCen.DejPrirazenyVzorec(Cenik, Produkt, #2/20/2024#).ID)
            ' Bez přiřazení je výsledkem nový prázdný vzorec.
            Assert.True(colVzorceCen.DejPrirazenyVzorec(Cenik, Produkt, #12/1/2023#).IsNew)
        End Sub

        ''' <summary>V3: vzorec složeného menu se hledá podle produktu; produkt bez vzorce dostane nový.</summary>
        <Fact>
        Public Sub VzorecATypMenu()
            TableBasedCollection(Of clsVzorecMenu, Short).SetSharedTable(Tabulka("VzorceMenu",
                "ID:Int16, IDProdukty:Int32, IDAutomatickeProdukty:Int32", {5S, 9, 14}, {6S, 10, Nothing}))
            Assert.Equal(5S, colVzorceMenu.DejVzorecMenu(9).ID)
            Assert.Equal(14, colVzorceMenu.DejVzorecMenu(9).IDAutomatickeProdukty)
            Assert.True(colVzorceMenu.DejVzorecMenu(11).IsNew)

            ' Typ menu z pohledu je tentýž objekt jako v kolekci typů; zrušený se nevrací.
            TableBasedCollection(Of clsTypMenu, Short).SetSharedTable(Tabulka("TypyMenu",
                "ID:Int16, Nazev:String, Zruseno:DateTime", {2S, "Polévka", Nothing}, {3S, "Staré", #1/1/2024#}))
            Assert.Same(TableBasedCollection(Of clsTypMenu, Short).GetItem(2S), colTypyMenu.VratTypMenu(2))
            Assert.Null(colTypyMenu.VratTypMenu(3))
        End Sub

        ''' <summary>
        ''' V5: nová objednávka stravování se uloží s jednoznačným způsobem přiřazení karet; seznam
        ''' karet má přednost před "bez karet" a ruší typ karty i podle firmy.
        ''' </summary>
        <Fact>
        Public Sub NovaObjednavkaStravovaniUkladaJedenZpusobPrirazeniKaret()
            TableBasedCollection(Of clsObjednavkaStravovani, Integer).SetSharedTable(Tabulka("ObjednavkyStravovani",
                "ID:Int32, IDObjednavky:Int32, BezKaret:Boolean, IDTypyKaret:Int32, PodleFirmy:Boolean, PouzitSeznamKaret:Boolean, Zmenil:Int16, Zmeneno:DateTime"))
            Dim o = TableBasedCollection(Of clsObjednavkaStravovani, Integer).GetNewItem()
            Assert.True(o.BezKaret)
            o("IDObjednavky") = 40
            o("IDTypyKaret") = 3
            o.PodleFirmy = True
            o.PouzitSeznamKaret = True

            Dim sql = o.SaveQuery()
            Assert.Contains("INSERT INTO [ObjednavkyStravovani] (IDObjednavky,BezKaret,PodleFirmy,PouzitSeznamKaret,Zmenil,Zmeneno)", sql)
            Assert.Contains("VALUES (40,0,0,1,", sql)
        End Sub

    End Class

    Public Class StravovaniDBTests

        Private Shared Function Zavolej(Nazev As String, ParamArray Argumenty() As Object) As Object
            Dim m = GetType(StravovaniDB).GetMethod(Nazev, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
            Try
                Return m.Invoke(Nothing, Argumenty)
            Catch ex As Reflection.TargetInvocationException
                Throw ex.InnerException
            End Try
        End Function

        ''' <summary>
        ''' Seznamy ID z filtru stromu produktů se do T-SQL vkládají jen jako čísla; cokoli jiného
        ''' dotaz zastaví dřív, než se spustí.
        ''' </summary>
        <Fact>
        Public Sub SeznamIDPropustiJenCisla()
            Assert.Equal("12,7", Zavolej("SeznamID", " 12, ,7"))
            Assert.Equal("3,12", Zavolej("SeznamCiselnychID", "3, 12"))
            Assert.Throws(Of FormatException)(Function() Zavolej("SeznamID", "1) OR (1=1"))
            Assert.Throws(Of FormatException)(Function() Zavolej("SeznamCiselnychID", "3,,4"))
        End Sub

    End Class

    Public Class SynchronizaceTests

        ''' <summary>
        ''' V11: skript jednorázových objednávek pro lokální databázi terminálu. Bere provoz a číslo
        ''' terminálu z jádra, katalog stravování a linked server z připojení a končí vlastní dávkou
        ''' (GO), aby ho šlo připojit do úplné synchronizace.
        ''' </summary>
        <Fact>
        Public Sub SkriptObjednavekJednorazovychJeDavkaProTerminalAProvoz()
            Global.ISKAM.Tests.Sys.SysTestData.Zajisti()
            Global.ISKAM.Tests.Sys.SysTestData.Vloz(Of cz.solrovan.sys.clsPripojeni, Short)(Tabulka("Pripojeni", "ID:Int16, Test:Boolean, Param:String, Value:String",
                {40S, False, clsSifrovani.EncryptAES("Stravovani"), clsSifrovani.EncryptAES("ISKAM_Strav")}))
            Global.ISKAM.Tests.Sys.SysTestData.Vloz(Of cz.solrovan.sys.clsProvoz, Short)(Tabulka("Provozy", "ID:Int16, Nazev:String", {77S, "Menza"}))
            Global.ISKAM.Tests.Sys.SysTestData.Vloz(Of cz.solrovan.sys.clsTerminal, Short)(Tabulka("Terminaly", "ID:Int16, IDProvozy:Int16", {412S, 77S}))
            ' Terminál jádra se jinak nastaví jen při inicializaci proti databázi.
            Dim Jadro = cz.solrovan.sys.clsJadroISKAM.GetJadro
            Dim Pole = GetType(cz.solrovan.sys.clsJadroISKAM).GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                Single(Function(f) f.FieldType Is GetType(cz.solrovan.sys.clsTerminal))
            Dim Puvodni = Pole.GetValue(Jadro)
            Pole.SetValue(Jadro, TableBasedCollection(Of cz.solrovan.sys.clsTerminal, Short).GetItem(412S))
            Try
                Dim Skript = CStr(GetType(StravovaniDB).GetMethod("DejSkriptObjednavkyJednorazove", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Nothing))
                Assert.Contains("DECLARE @IDProvozy INT = 77", Skript)
                Assert.Contains("EXEC [" & cz.solrovan.sys.clsPripojeni.ActualServerName & "].[ISKAM_Strav].[dbo].[SynchronizujObjednavkyJednorazove] 412", Skript)
                Assert.Contains("DECLARE @NOW AS DATETIME=(SELECT TOP 1 Cas FROM #ServerovyCas)", Skript)
                Assert.Matches("\nGO\r?\n\s*$", Skript)
            Finally
                Pole.SetValue(Jadro, Puvodni)
            End Try
        End Sub

    End Class

    Public Class PolozkaOdberuTests

        ''' <summary>
        ''' Cena položky = jednotková cena × počet, nahoru na PocetMistZaokrouhleniPolozky míst;
        ''' přesná částka na dvě místa (1,10 × 1) se nezvedne o haléř.
        ''' </summary>
        <Fact>
        Public Sub CenaPolozkyPresneNaDveMistaSeNezvedne()
            TableBasedCollection(Of clsLOCVypoctenaCena, Integer).SetSharedTable(Tabulka("LOCVypocteneCeny",
                "ID:Int32, CastkaHotove:Decimal, CastkaFaktura:Decimal", {1710, 1.1D, 0.35D}))
            Dim Puvodni = clsVydej.PocetMistZaokrouhleniPolozky
            clsVydej.PocetMistZaokrouhleniPolozky = 2
            Try
                Dim Polozka As New PolozkaOdberu("Guláš", 0D, 21)
                Polozka.VypoctenaCena = TableBasedCollection(Of clsLOCVypoctenaCena, Integer).GetItem(1710)
                Polozka.PocetPolozek = 1
                Assert.Equal(1.1D, Polozka.Cena)
                Assert.Equal(0.35D, Polozka.CenaFaktura)
                Polozka.PocetPolozek = 0.3D
                ' 1,10 × 0,3 = 0,33 přesně; 0,35 × 0,3 = 0,105 nahoru 0,11.
                Assert.Equal(0.33D, Polozka.Cena)
                Assert.Equal(0.11D, Polozka.CenaFaktura)
            Finally
                clsVydej.PocetMistZaokrouhleniPolozky = Puvodni
            End Try
        End Sub

    End Class

    Public Class VypoctenaCenaTests

        ''' <summary>Cena celkem bez částky na fakturu je jen hotovostní částka.</summary>
        <Fact>
        Public Sub CenaCelkemBezCastkyNaFakturu()
            TableBasedCollection(Of clsVypoctenaCena, Integer).SetSharedTable(Tabulka("VypocteneCeny",
                "ID:Int32, CastkaHotove:Decimal, CastkaFaktura:Decimal", {81, 80D, 20D}, {82, 45.5D, Nothing}))
            Assert.Equal(100D, TableBasedCollection(Of clsVypoctenaCena, Integer).GetItem(81).CenaCelkem)
            Assert.Equal(45.5D, TableBasedCollection(Of clsVypoctenaCena, Integer).GetItem(82).CenaCelkem)
        End Sub

    End Class

End Namespace
