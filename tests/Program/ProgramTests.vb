Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports cz.solrovan.stravovani
Imports Xunit

Namespace Program

    ''' <summary>
    ''' Jobworker provede zapsané spuštění plánu, jehož úlohu zaregistrovalo jádro modulu.
    ''' clsJadroModulu má skryté pole typu ResourceDictionary, pod Mono se tedy jádro modulu nenačte;
    ''' test proto registruje tělo úlohy modulu stejným voláním jako clsJadroModuluStravovani.
    ''' </summary>
    Public Class ProgramJobworkerTests

        <Fact>
        Public Sub UlohaModuluBeziVeSpusteniPlanuAJejiSelhaniBezServeruSeZapocte()
            Sys.CoreTestData.Zajisti()
            ' Jako clsJadroModuluStravovani.InicializaceNaplanovanychUloh (název je řádek úlohy 904 z XML).
            colUlohy.PridejUlohu(Sys.CoreTestData.NazevUlohyProgramu, AddressOf colOmezeniOdberu.VypoctiOmezeniOdberu)

            Dim provedena = TableBasedCollection(Of clsUlohaProvedena, Integer).GetItem(90004)
            ' Spuštění plánu 9004 vede přes plán na řádek úlohy, na kterém je kód modulu.
            Assert.Equal(New Action(Of clsUlohaProvedena)(AddressOf colOmezeniOdberu.VypoctiOmezeniOdberu),
                         provedena.UlohaPlan.Uloha.Delegat)

            clsJadroISKAM.ProvedUlohu(provedena)

            ' Bez serveru selže výpočet (SQL): úloha modulu chybu zachytí a zvýší Status, zápis do logu
            ' úlohy pak selže také a započte ho jobworker.
            Assert.Equal(2, provedena.Status)
        End Sub
    End Class

End Namespace
