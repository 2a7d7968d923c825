Imports cz.solrovan.common
Imports cz.solrovan.stravovani
Imports cz.solrovan.sys
Imports Xunit

Namespace Stravovani

    ''' <summary>
    ''' Výdejní terminál (-foodout): jádro stravování po přihlášení nastaví výdej z parametrů
    ''' (clsVydej.NactiNastaveni; třídu jádra modulu Mono nenačte). Zdroje 1401-1403, klient 1400 a
    ''' parametry 62-64, 70-73, 76 a 103 patří tomuto testu; parametr 11 má 2 jako v testech ubytování.
    ''' </summary>
    Public Class VydejovyTerminalTests

        <Fact>
        Public Sub VydejSeNastaviZParametru()
            ' Zajisti is called before any of the Vloz calls, so the shared system data is in
            ' place before this test adds its own rows.
            Global.ISKAM.Tests.Sys.SysTestData.Zajisti()
            Global.ISKAM.Tests.Sys.SysTestData.Vloz(Of clsZdroj, Short)(Tabulka("Zdroje", "ID:Int16, Nazev:String",
                {1401S, "Test: markování"}, {1402S, "Test: přeplatek cenin"}, {1403S, "Test: haléřové vyrovnání"}))
            Global.ISKAM.Tests.Sys.SysTestData.Vloz(Of clsKlient, Integer)(Tabulka("Klienti", "ID:Int32, Jmeno:String, Prijmeni:String",
                {1400, "Hotovostní", "Stravník"}))
            ' The mapping can be traced from the distinct values: 62 "1411" gives the ZAM suborder
            ' and 63 "1410" the HS one, 64 "1400" is the cash diner (client 1400), 70 to 72 point
            ' to sources 1401 to 1403, 73 "66" is the DPH source, 76 "25" becomes 25D, 103 "3"
            ' sets item rounding, and 11 "2" sets overall rounding.
            Global.ISKAM.Tests.Sys.SysTestData.Vloz(Of clsParametr, Short)(Tabulka("Parametry", "ID:Int16, Data:String, Zmenil:Int16, Zmeneno:DateTime",
                {11S, "2", 1S, Now}, {62S, "1411", 1S, Now}, {63S, "1410", 1S, Now}, {64S, "1400", 1S, Now},
                {70S, "1401", 1S, Now}, {71S, "1402", 1S, Now}, {72S, "1403", 1S, Now}, {73S, "66", 1S, Now},
                {76S, "25", 1S, Now}, {103S, "3", 1S, Now}))
            ' Jako RegistrujKolekce modulu jádra pro colZdroje a colKlienti.
            TableBasedCollection(Of clsZdroj, Short).RegistrujTypeInfo("Jadro")
            ' Both registrations come after the rows are inserted and before NactiNastaveni, whose
            ' source and client settings refer to rows of these two tables.
            TableBasedCollection(Of clsKlient, Integer).RegistrujTypeInfo("Jadro")

            ' NactiNastaveni fills Shared members of clsVydej, so the assertions read static
            ' values rather than an instance.
            clsVydej.NactiNastaveni()
            Assert.Equal(1410, clsVydej.IDVychoziPodobjednavkaHS)
            Assert.Equal(1411, clsVydej.IDVychoziPodobjednavkaZAM)
            Assert.Equal(1400, clsVydej.IDHotovostnihoStravnika)
            Assert.Equal(1401, clsVydej.ZdrojMarkovani)
            Assert.Equal(1402, clsVydej.ZdrojPreplatekCenin)
            Assert.Equal(1403, clsVydej.ZdrojHalerovehoVyrovnani)
            ' Unlike the other sources, which are compared as integers, the DPH source is compared
            ' as the text "66".
            Assert.Equal("66", clsVydej.ZdrojPreplatekCeninDPH)
            Assert.Equal(25D, clsVydej.VracetNaStravenkyDo)
            Assert.Equal(3, clsVydej.PocetMistZaokrouhleniPolozky)
            Assert.Equal(2, clsVydej.PocetMistZaokrouhleni)
        End Sub

    End Class

End Namespace
