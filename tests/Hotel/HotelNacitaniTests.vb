Imports System.Data
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports cz.solrovan.hotel
Imports Xunit

Namespace Hotel

    ''' <summary>
    ''' Typy načítání kolekcí modulu ubytování a aktuální ubytování klienta (ID řádků 1601-1603).
    ''' Bez serveru selže každý dotaz na databázi: to, že GetItem nebo vyhledání ubytování dotaz
    ''' poslaly, je vidět na vyhozené výjimce.
    ''' </summary>
    Public Class HotelNacitaniTests
        Public Sub New()
            HotelTestData.Zajisti()
        End Sub

        ''' <summary>Tabulka s jediným řádkem, který má jen klíč a sloupce změny.</summary>
        Private Shared Function Radek(Tabulka As String, ID As Integer) As DataTable
            Dim t As New DataTable(Tabulka)
            t.Columns.Add("ID", GetType(Integer))
            t.Columns.Add("Zmenil", GetType(Short))
            t.Columns.Add("Zmeneno", GetType(Date))
            t.Rows.Add(ID, CShort(1), #1/2/2024#)
            Return t
        End Function

        ''' <summary>Nový řádek objednávky či kapacity, který sdílená tabulka ještě nemá, GetItem načte z databáze.</summary>
        <Fact>
        Public Sub NovyRadekObjednavkyAKapacityHledaGetItemVDatabazi()
            ' Jako colObjednavkyHotel.VytvorNovouObjednavku po INSERTu; dřív GetItem bez dotazu vrátil Nothing.
            Assert.ThrowsAny(Of Exception)(Function() colObjednavkyHotel.GetItem(1601))
            Sys.SysTestData.Vloz(Of clsKapacita, Integer)(Radek("Kapacity", 1602))
            Assert.ThrowsAny(Of Exception)(Function() TableBasedCollection(Of clsKapacita, Integer).GetItem(1601))
        End Sub

        ''' <summary>Volná lůžka pořadníku se před zobrazením načtou z databáze (sdílená tabulka začíná prázdná).</summary>
        <Fact>
        Public Sub VolnaLuzkaPoradnikuSeNactouZDatabaze()
            Assert.ThrowsAny(Of Exception)(Function() colPoradniky.GetItem(801).VolnaLuzka)
        End Sub

        ''' <summary>Ceny lůžek ceny pokoje obsahují i cenu, která do sdílené tabulky přibyla po prvním čtení.</summary>
        <Fact>
        Public Sub CenyLuzekNaPokojiSledujiSdilenouTabulku()
            Dim cena = colCenyPokoju.GetItem(7011)
            Dim l As New DataTable("CenyLuzek")
            l.Columns.Add("ID", GetType(Integer))
            l.Columns.Add("IDCenyPokoju", GetType(Integer))
            l.Columns.Add("Zmenil", GetType(Short))
            l.Columns.Add("Zmeneno", GetType(Date))
            l.Rows.Add(1601, 7011, CShort(1), #1/2/2024#)
            l.Rows.Add(1603, 7012, CShort(1), #1/2/2024#)
            Sys.SysTestData.Vloz(Of clsCenaLuzka, Integer)(l)
            Assert.Equal({1601}, cena.CenyLuzek.Select(Function(c) c.ID))
            ' Přibude jako při aktualizaci časovačem (UpdateSharedTable).
            l.Rows.Clear()
            l.Rows.Add(1602, 7011, CShort(1), #1/2/2024#)
            Sys.SysTestData.Vloz(Of clsCenaLuzka, Integer)(l)
            Assert.Equal({1601, 1602}, cena.CenyLuzek.Select(Function(c) c.ID).OrderBy(Function(i) i))
        End Sub

        ''' <summary>
        ''' Aktuální ubytování klienta: clsKlient se ptá funkce signaleru, kterou jádro modulu ubytování
        ''' nastaví na clsUbytovani.AktualniUbytovani (jádro modulu se pod Mono nenačte, viz ProgramTests).
        ''' </summary>
        <Fact>
        Public Sub AktualniUbytovaniKlientaHledaFunkceJadraUbytovani()
            Sys.SysTestData.Vloz(Of clsKlient, Integer)(Radek("Klienti", 1603))
            Dim klient = TableBasedCollection(Of clsKlient, Integer).GetItem(1603)
            Dim signaler = clsCommonSignaler.GetSignaler
            Dim puvodni = signaler.FunkceProUbytovani
            ' Jako clsJadroModuluHotel.Inicializace.
            signaler.FunkceProUbytovani = AddressOf clsUbytovani.AktualniUbytovani
            Try
                ' Dotaz na nezrušená ubytování klienta, která dnes trvají; bez funkce by vrátil Nothing.
                Assert.ThrowsAny(Of Exception)(Function() klient.AktualniUbytovani)
            Finally
                signaler.FunkceProUbytovani = puvodni
            End Try
        End Sub

        ''' <summary>Allotment, který ještě nemá žádnou kapacitu (např. nově založený), má výchozí začátek i konec.</summary>
        <Fact>
        Public Sub AllotmentBezKapacitMaVychoziZacatekAKonec()
            Dim a = Radek("Allotmenty", 1605)
            a.Columns.Add("Zruseno", GetType(Date))
            Sys.SysTestData.Vloz(Of clsAllotment, Integer)(a)
            Dim k = Radek("AllotmentyKapacity", 1606)
            k.Columns.Add("IDAllotmenty", GetType(Integer))
            k.Columns.Add("Zacatek", GetType(Date))
            k.Columns.Add("Konec", GetType(Date))
            k.Columns.Add("Zruseno", GetType(Date))
            k.Rows(0)("IDAllotmenty") = 1607
            k.Rows(0)("Zacatek") = #3/1/2024#
            k.Rows(0)("Konec") = #3/5/2024#
            Sys.SysTestData.Vloz(Of clsAllotmentKapacity, Integer)(k)
            Dim Allotment = TableBasedCollection(Of clsAllotment, Integer).GetItem(1605)
            Assert.Equal(Date.MinValue, Allotment.Zacatek)
            Assert.Equal(Date.MinValue, Allotment.Konec)
        End Sub

        ''' <summary>Automatická služba bez typu ubytovací služby neprojde kontrolou (hláška 4069).</summary>
        <Fact>
        Public Sub AutomatickaSluzbaBezTypuUbytovaciSluzbyNeprojde()
            Dim t As New DataTable("AutomatickeSluzby")
            t.Columns.Add("ID", GetType(Integer))
            t.Columns.Add("Nazev", GetType(String))
            t.Columns.Add("IDTypyUbytovacichSluzeb", GetType(Short))
            t.Columns.Add("Zmenil", GetType(Short))
            t.Columns.Add("Zmeneno", GetType(Date))
            t.Rows.Add(1604, "Bez typu", DBNull.Value, CShort(1), #1/2/2024#)
            Sys.SysTestData.Vloz(Of clsAutomatickaSluzba, Integer)(t)
            Dim Chyba = CType(TableBasedCollection(Of clsAutomatickaSluzba, Integer).GetItem(1604), ComponentModel.IDataErrorInfo)("TypUbytovaciSluzby")
            Assert.NotEqual("", Chyba)
            Assert.Equal(Roos.GRS(4069), Chyba)
        End Sub

        ''' <summary>Ubytování s nezměněným koncem se neprodlužuje.</summary>
        <Fact>
        Public Sub UbytovaniSNezmenenymKoncemSeNeprodluzuje()
            Dim u = colUbytovani.GetItem(701)
            Assert.False(u.ProdluzujeSeUbytovani)
        End Sub

        ''' <summary>Pohled na účely cesty čte sdílenou tabulku kolekce s klíčem Byte.</summary>
        <Fact>
        Public Sub UcelyCestyCtouSdilenouTabulkuSKlicemByte()
            Dim t As New DataTable("UcelyCesty")
            t.Columns.Add("ID", GetType(Byte))
            t.Columns.Add("Ucel", GetType(String))
            t.Columns.Add("Zruseno", GetType(Date))
            t.Columns.Add("Zmenil", GetType(Short))
            t.Columns.Add("Zmeneno", GetType(Date))
            t.Rows.Add(CByte(161), "Test: studium", DBNull.Value, CShort(1), #1/2/2024#)
            Sys.SysTestData.Vloz(Of clsUcelCesty, Byte)(t)
            Assert.Contains("Test: studium", colUcelyCesty.DejUcelyCesty().Select(Function(u) u.Ucel))
        End Sub
    End Class

End Namespace
