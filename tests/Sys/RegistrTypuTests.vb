Imports System.Data
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports Xunit

Namespace Sys

    ''' <summary>
    ''' Registr typů (clsTypeInfo), jak ho po přihlášení plní moduly (clsJadroModulu.Inicializace, jejíž
    ''' třídu Mono nenačte): parametr typu objektu čte a ukládá svou položku. Měny 1301, 1302 a parametr
    ''' 205 (VychoziMena) patří tomuto testu.
    ''' </summary>
    Public Class RegistrTypuTests

        <Fact>
        Public Sub ParametrTypuObjektuCteAUkladaSvouPolozku()
            SysTestData.Zajisti()
            Dim m As New DataTable("Meny")
            m.Columns.Add("ID", GetType(Short))
            m.Columns.Add("Zkratka", GetType(String))
            m.Columns.Add("Zmenil", GetType(Short))
            m.Columns.Add("Zmeneno", GetType(Date))
            m.Rows.Add(CShort(1301), "CZK", CShort(1), #1/2/2024#)
            m.Rows.Add(CShort(1302), "EUR", CShort(1), #1/2/2024#)
            SysTestData.Vloz(Of clsMena, Short)(m)
            Dim par As New DataTable("Parametry")
            par.Columns.Add("ID", GetType(Short))
            par.Columns.Add("Data", GetType(String))
            par.Columns.Add("Zmenil", GetType(Short))
            par.Columns.Add("Zmeneno", GetType(Date))
            par.Rows.Add(CShort(205), "1301", CShort(1), #1/2/2024#)
            SysTestData.Vloz(Of clsParametr, Short)(par)

            ' Jako RegistrujKolekce modulu jádra pro colMeny (celou knihovnu systému Mono nenačte).
            TableBasedCollection(Of clsMena, Short).RegistrujTypeInfo("Jadro")
            Dim p = clsParametr.Jadro.VychoziMena
            Assert.Same(TableBasedCollection(Of clsMena, Short).GetItem(1301), p.Hodnota)

            p.Hodnota = TableBasedCollection(Of clsMena, Short).GetItem(1302)
            Assert.Equal("1302", p.Parametr.Data)
            Assert.Same(TableBasedCollection(Of clsMena, Short).GetItem(1302), p.Hodnota)
            Assert.Equal("Meny", clsTypeInfo.GetTypeInfo(GetType(clsMena)).NazevTabulky)
        End Sub

        <Fact>
        Public Sub KolekceAssemblySeZaregistrujiPodleSvehoKlice()
            clsTypeInfo.RegistrujKolekce(GetType(RegistrTypuTests).Assembly, "Testy")
            Dim Info = clsTypeInfo.GetTypeInfo(GetType(TestyCommon.clsTestRadek))
            Assert.Equal("Testy", Info.NazevTabulky)
            Assert.Null(Info.DejItem(""))
            Assert.NotNull(Info.DejNewItem)
        End Sub
    End Class

End Namespace
