Imports System.Data
Imports cz.solrovan.common
Imports cz.solrovan.stravovani
Imports Xunit

Namespace Stravovani

    Public Class NacitaniKolekciTests

        ''' <summary>Inicializátor sdílené tabulky kolekce, jak ho volá InitSharedDataTable.</summary>
        Private Class Inicializator(Of T As {New, DataRowBasedObject}, K)
            Inherits TableBasedCollection(Of T, K)

            Public Shared Function Spust() As DataTable
                Return mSharedTableInitializator()
            End Function
        End Class

        ''' <summary>Dotaz, který Akce pošle serveru (bez serveru selže a zůstane v logu chyb).</summary>
        Private Shared Function PoslanyDotaz(Akce As Action, Pripojeni As String, NazevTabulky As String) As String
            Dim Odlozene = Global.ISKAM.Tests.Sys.SysTestData.OdeslaneDotazy(Sub() Assert.ThrowsAny(Of Exception)(Akce))
            Dim Zaznam = Odlozene.Last(Function(d) d.Contains(Pripojeni & ": SELECT") AndAlso d.Contains(" FROM " & NazevTabulky))
            ' Poznámka končí dotazem a uzavírá ji apostrof literálu.
            Dim Zacatek = Zaznam.IndexOf(Pripojeni & ": ") + Pripojeni.Length + 2
            Return Zaznam.Substring(Zacatek, Zaznam.IndexOf("'", Zacatek) - Zacatek)
        End Function

        ''' <summary>
        ''' V9: lokální jídelníčky a vypočtené ceny terminálu se při startu načtou celé (vlastní
        ''' inicialní dotaz třídy), ne prázdným "AND 0=1". Cena s ID, které vybrala databáze a
        ''' tabulka ho ještě nemá, se dotáhne po jedné.
        ''' </summary>
        <Fact>
        Public Sub LokalniJidelnickyACenyNactouCelouTabulku()
            Assert.Equal("SELECT * FROM LOCJidelnicky WHERE 1=1", PoslanyDotaz(Sub() Inicializator(Of clsLOCJidelnicek, Int32).Spust(), "Local", "LOCJidelnicky"))
            Assert.Equal("SELECT * FROM LOCVypocteneCeny WHERE 1=1", PoslanyDotaz(Sub() Inicializator(Of clsLOCVypoctenaCena, Integer).Spust(), "Local", "LOCVypocteneCeny"))

            TableBasedCollection(Of clsLOCVypoctenaCena, Integer).SetSharedTable(Tabulka("LOCVypocteneCeny",
                "ID:Int32, IDCeniky:Int32, CastkaHotove:Decimal", {1700, 2, 54.5D}))
            Assert.Equal(54.5D, TableBasedCollection(Of clsLOCVypoctenaCena, Integer).GetItem(1700).CastkaHotove)
            Assert.Equal("SELECT * FROM LOCVypocteneCeny WHERE 1=1 AND ID=1701",
                         PoslanyDotaz(Sub() TableBasedCollection(Of clsLOCVypoctenaCena, Integer).GetItem(1701), "Local", "LOCVypocteneCeny"))
        End Sub

        ''' <summary>
        ''' V4, V12: ceníky a konstanty se načtou bez zrušených, deadliny jen za posledních sedm dní.
        ''' </summary>
        <Fact>
        Public Sub ZruseneCenikyAKonstantySeNenactou()
            Assert.Equal("SELECT * FROM Ceniky WHERE Zruseno IS NULL ORDER BY Nazev", PoslanyDotaz(Sub() Inicializator(Of clsCenik, Integer).Spust(), "Stravovani", "Ceniky"))
            Assert.Equal("SELECT * FROM Konstanty WHERE Zruseno IS NULL", PoslanyDotaz(Sub() Inicializator(Of clsKonstanta, Short).Spust(), "Stravovani", "Konstanty"))
            Assert.Equal("SELECT * FROM Deadline WHERE Deadline>=dateadd(d,-7,GetDate())", PoslanyDotaz(Sub() Inicializator(Of clsDeadline, Integer).Spust(), "Stravovani", "Deadline"))
        End Sub

    End Class

End Namespace
