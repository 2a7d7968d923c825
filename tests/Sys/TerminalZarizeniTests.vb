Imports System.Data
Imports System.Reflection
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports Xunit

Namespace Sys

    ''' <summary>
    ''' Zařízení terminálu, která start připojí hned po nalezení terminálu (clsJadroISKAM.PripojZarizeni).
    ''' Terminál 1400 patří tomuto testu.
    ''' </summary>
    Public Class TerminalZarizeniTests

        ''' <summary>
        ''' Zařízení z nastavení řádku terminálu jdou přes clsComputer dál a čtečky čárových kódů
        ''' a dokladů poslouchá signaler systému (náhrady v stubs/ žádné zařízení nenajdou). Čtečku karet
        ''' Mono nevytvoří (clsCtecka má pole typů WPF a SerialPort tam nemá ReceivedBytesThreshold):
        ''' ostatní zařízení se připojí i bez ní.
        ''' </summary>
        <Fact>
        Public Sub ZarizeniZRadkuTerminaluSePredajiDal()
            Dim t As New DataTable("Terminaly")
            t.Columns.Add("ID", GetType(Short))
            t.Columns.Add("Nazev", GetType(String))
            t.Columns.Add("PortCteckyKaret", GetType(String))
            t.Columns.Add("UvodniZnakCteckyKaret", GetType(String))
            t.Columns.Add("UkoncovaciZnakCteckyKaret", GetType(String))
            t.Columns.Add("CteckaCarKodu", GetType(Boolean))
            t.Columns.Add("PortCteckyDokladu", GetType(String))
            t.Columns.Add("FiskalniModul", GetType(String))
            t.Columns.Add("PortEuroSupliku", GetType(String))
            t.Columns.Add("PortDispleje", GetType(String))
            t.Columns.Add("Zmenil", GetType(Short))
            t.Columns.Add("Zmeneno", GetType(Date))
            t.Rows.Add(CShort(1400), "Test: výdej", "COM3", "*", "E", True, "COM6", "isPosPrinter", "isCashDrawer", "isLineDisplay", CShort(1), #1/2/2024#)
            SysTestData.Vloz(Of clsTerminal, Short)(t)

            Dim Pocitac = clsComputer.ThisComputer
            Try
                clsJadroISKAM.PripojZarizeni(TableBasedCollection(Of clsTerminal, Short).GetItem(1400S))
                Assert.IsType(Of clsPosPrinter)(Pocitac.ZnakovaTiskarna)
                Assert.IsType(Of clsPOSCashDrawer)(Pocitac.PokladniZasuvka)
                Assert.IsType(Of clsPOSLineDisplay)(Pocitac.Displej)
                Assert.NotNull(Odberatele(Pocitac.CteckaCarKodu, "NactenyKod"))
                Assert.NotNull(Odberatele(Pocitac.CteckaDokladu, "NactenyDoklad"))
            Finally
                Pocitac.SetZnakovaTiskarna(Nothing)
                Pocitac.SetPokladniZasuvka(Nothing)
                Pocitac.SetDisplej(Nothing)
                Pocitac.SetCteckaCarovychKodu(Nothing)
                Pocitac.SetCteckaDokladu(Nothing)
            End Try
        End Sub

        ''' <summary>Delegát události čtečky (pole, které VB k události vytvoří).</summary>
        Private Shared Function Odberatele(Ctecka As Object, Udalost As String) As [Delegate]
            Assert.NotNull(Ctecka)
            Return CType(Ctecka.GetType.GetField(Udalost & "Event", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Ctecka), [Delegate])
        End Function
    End Class

End Namespace
