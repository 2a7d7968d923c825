Imports System.Reflection
Imports cz.solrovan.common
Imports cz.solrovan.hotel
Imports Xunit

Namespace Hotel

    ''' <summary>
    ''' Hledání z pole Hledat: clsCommonSignaler.Hledej dojde ke zdrojům hledání v pohledech
    ''' ubytování, jak je jádro modulu přihlásí (clsJadroModuluHotel.Inicializace, jejíž třídu Mono
    ''' nenačte). Server tu není: příkaz, který by zdroj poslal, zaloguje clsSQLDatabase a LogError ho na
    ''' nedostupném připojení odloží mezi odložené dotazy, odkud ho test čte.
    ''' </summary>
    Public Class HotelHledaniTests
        ''' <summary>
        ''' Vyhledávač s textem z pole. Jeho konstruktor Mono nenačte (příkaz přes clsChildWindow, typ s
        ''' poli WPF), proto pole, která konstruktor plní, naplní test.
        ''' </summary>
        Private Shared Function Vyhledavac(CoHledat As String) As clsSearchEngine
            Dim SE = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(clsSearchEngine)), clsSearchEngine)
            GetType(clsViewModelBase).GetConstructor(Type.EmptyTypes).Invoke(SE, Nothing)
            For Each Pole In {"mExactParameters", "mRSsKeyd", "mSearchThreads", "mSearchThreadsLock"}
                Dim f = GetType(clsSearchEngine).GetField(Pole, BindingFlags.NonPublic Or BindingFlags.Instance)
                f.SetValue(SE, Activator.CreateInstance(f.FieldType))
            Next
            For Each Casovac In {"mHledejTimer", "mSecurityTimer"}
                GetType(clsSearchEngine).GetProperty(Casovac, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(SE, New Timers.Timer(2000), Nothing)
            Next
            SE.CoHledat = CoHledat
            Return SE
        End Function

        ''' <summary>
        ''' Spustí hledání jako clsSearchEngine.Hledej (bez rychlých odkazů, clsISKAMURL Mono nenačte),
        ''' počká na vlákna zdrojů a vrátí jejich dotazy na počet FT pohledů.
        ''' </summary>
        Private Shared Function Hledej(CoHledat As String) As List(Of String)
            Dim SE = Vyhledavac(CoHledat)
            Return Sys.SysTestData.OdeslaneDotazy(Sub()
                                                      clsCommonSignaler.GetSignaler.OnHledej(SE)
                                                      Dim Konec = Now.AddSeconds(20)
                                                      Do While SE.SearchInProgress AndAlso Now < Konec
                                                          Threading.Thread.Sleep(20)
                                                      Loop
                                                  End Sub).Where(Function(d) d.Contains("INFORMATION_SCHEMA.VIEWS")).ToList
        End Function

        <Fact>
        Public Sub HledaniDojdeKPohledumUbytovaniPodleFiltru()
            HotelTestData.Zajisti()
            Dim Zdroje = HotelDB.ZdrojeHledani
            For Each Zdroj In Zdroje
                AddHandler clsCommonSignaler.GetSignaler.Hledej, Zdroj
            Next
            Try
                Dim Vse = Hledej("novak")
                Assert.Equal(3, Vse.Count)
                For Each Pohled In {"vUbytovani", "vPokoje", "vKlientiProVratnici"}
                    Assert.Contains(Vse, Function(d) d.Contains("Hotel: SELECT COUNT(*)") AndAlso d.Contains("LIKE ''" & Pohled & "FT%''"))
                Next

                ' Filtr vyhledávače (-typ položek) nechá hledat jen pohled s položkami toho typu.
                Dim Klienti = Hledej("-Klient novak")
                Assert.Contains("vKlientiProVratniciFT%", Assert.Single(Klienti))
            Finally
                For Each Zdroj In Zdroje
                    RemoveHandler clsCommonSignaler.GetSignaler.Hledej, Zdroj
                Next
            End Try
        End Sub
    End Class

End Namespace
