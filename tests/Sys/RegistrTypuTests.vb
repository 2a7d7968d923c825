Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports Xunit

Namespace Sys

    ''' <summary>
    ''' Registr typů (clsTypeInfo), jak ho po přihlášení plní moduly (clsJadroModulu.Inicializace, jejíž
    ''' třídu Mono nenačte): parametr typu objektu čte a ukládá svou položku. Měny 1301, 1302, parametr
    ''' 205 (VychoziMena) a řádek Testy 1303 patří tomuto testu.
    ''' </summary>
    Public Class RegistrTypuTests

        <Fact>
        Public Sub ParametrTypuObjektuCteAUkladaSvouPolozku()
            SysTestData.Zajisti()
            SysTestData.Vloz(Of clsMena, Short)(Stravovani.Tabulka("Meny", "ID:Int16, Zkratka:String, Zmenil:Int16, Zmeneno:DateTime",
                {1301S, "CZK", 1S, #1/2/2024#}, {1302S, "EUR", 1S, #1/2/2024#}))
            SysTestData.Vloz(Of clsParametr, Short)(Stravovani.Tabulka("Parametry", "ID:Int16, Data:String, Zmenil:Int16, Zmeneno:DateTime",
                {205S, "1301", 1S, #1/2/2024#}))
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
            SysTestData.Vloz(Of TestyCommon.clsTestRadek, Integer)(Stravovani.Tabulka("Testy", "ID:Int32, Jmeno:String, Castka:Decimal, Zmenil:Int32, Zmeneno:DateTime",
                {1303, "Registr", 1D, 5, #1/2/2024#}))
            clsTypeInfo.RegistrujKolekce(GetType(RegistrTypuTests).Assembly, "TestyModul")
            Dim Info = clsTypeInfo.GetTypeInfo(GetType(TestyCommon.clsTestRadek))
            Assert.Equal("Testy", Info.NazevTabulky)
            Assert.Null(Info.DejItem(""))
            Dim Radek = Info.DejItem("1303")
            Assert.Same(TableBasedCollection(Of TestyCommon.clsTestRadek, Integer).GetItem(1303), Radek)
            ' DejURL staví adresu v modulu svého klíče (clsISKAMURL.AddURL, tu Mono nenačte): klíč, který si drží.
            Dim Adresa = Info.DejURL.Target
            Assert.Equal("TestyModul", Adresa.GetType.GetFields.Single(Function(f) f.FieldType Is GetType(String)).GetValue(Adresa))
            Assert.NotNull(Info.DejNewItem)
        End Sub
    End Class

    ''' <summary>Položka s kolekcí tabulky (klíč Short) a pohledem s jiným typem klíče, jako clsBunka.</summary>
    Public Class clsTestBunka
        Inherits DataRowBasedObject

        Protected Overrides Function GetLoadParams() As LoadParams
            Dim ret As LoadParams
            ret.TableName = "TestyBunky"
            ret.ConnectionName = "Test"
            ret.LoadCommandForAllMembers = "SELECT * FROM TestyBunky WHERE 1=1"
            ret.PrimaryKeyNameForQuery = "ID"
            ret.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
            Return ret
        End Function
    End Class

    Public Class colTestBunky
        Inherits TableBasedCollection(Of clsTestBunka, Short)
        Public Sub New(DT As Data.DataTable)
            MyBase.New(DT)
        End Sub
    End Class

    Public Class vcolTestBunky
        Inherits ViewBasedCollection(Of clsTestBunka, Integer)
        Public Sub New(RowFilter As String, Sort As String)
            MyBase.New(RowFilter, Sort)
        End Sub
    End Class

    ''' <summary>Typ položky se zaregistruje jednou, z kolekce své tabulky (ne z pohledu vcol*).</summary>
    Public Class RegistrTypuPohledyTests

        <Fact>
        Public Sub PolozkaSeCteZKolekceSveTabulky()
            SysTestData.Vloz(Of clsTestBunka, Short)(Stravovani.Tabulka("TestyBunky", "ID:Int16", {1S}))
            clsTypeInfo.RegistrujKolekce(GetType(RegistrTypuTests).Assembly, "Testy")
            Assert.Same(TableBasedCollection(Of clsTestBunka, Short).GetItem(1), clsTypeInfo.GetTypeInfo(GetType(clsTestBunka)).DejItem("1"))
        End Sub
    End Class

End Namespace
