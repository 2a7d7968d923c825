Imports System.ComponentModel
Imports System.Data
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports Xunit

Namespace Sys

    ''' <summary>Položky a rekapitulace DPH dokladu čtou stejnou dvojici sloupců pohledávek.</summary>
    Public Class SysDokladyPolozkyTests
        ''' <summary>T-SQL, který Akce bez serveru neúspěšně poslala.</summary>
        Friend Shared Function Selhany(Akce As Action) As String
            ' OdeslaneDotazy collects the T-SQL sent while the inner action runs. ThrowsAny
            ' requires Akce to fail, because there is no server, and fails the test if Akce
            ' completes. The collected queries are joined with vbLf into one string for Contains
            ' checks.
            Return String.Join(vbLf, SysTestData.OdeslaneDotazy(Sub() Assert.ThrowsAny(Of Exception)(Akce)))
        End Function

        <Fact>
        Public Sub DanovyDokladPohledavekMaPolozkyARekapitulaciFakturaCteFakturovane()
            Dim d As New DataTable("Doklady")
            d.Columns.Add("ID", GetType(Integer))
            d.Columns.Add("IDkTypyDokladu", GetType(Byte))
            d.Columns.Add("Zmenil", GetType(Short))
            d.Columns.Add("Zmeneno", GetType(Date))
            ' Document 1501 is a tax document in the receivable ledger and 1502 is an invoice;
            ' each type must choose a different foreign key column.
            d.Rows.Add(1501, CByte(TypyDokladu.DanovyDokladVPredpisu), 1S, #1/2/2024#)
            d.Rows.Add(1502, CByte(TypyDokladu.Faktura), 1S, #1/2/2024#)
            SysTestData.Vloz(Of clsDoklad, Integer)(d)

            Dim dd = TableBasedCollection(Of clsDoklad, Integer).GetItem(1501)
            ' ToList enumerates the result, so the query is attempted inside the action and gets
            ' captured.
            Dim Polozky = Selhany(Sub() dd.PolozkyDokladu.ToList())
            ' The items query declares the document ID as a variable. The items query has a space
            ' before "=@Doklad" and the DPH summary query does not, so each Contains pins down
            ' which query was sent.
            Assert.Contains("DECLARE @Doklad as INT = 1501", Polozky)
            Assert.Contains("WHERE P.IDDokladyHotove =@Doklad", Polozky)
            Assert.Contains("WHERE P.IDDokladyHotove=@Doklad", Selhany(Sub() dd.RekapitulaceDPH.ToList()))

            Dim f = TableBasedCollection(Of clsDoklad, Integer).GetItem(1502)
            ' The invoice reads through IDDokladyFaktura instead of IDDokladyHotove, both for
            ' items and for the DPH summary.
            Assert.Contains("WHERE P.IDDokladyFaktura =@Doklad", Selhany(Sub() f.PolozkyDokladu.ToList()))
            Assert.Contains("WHERE P.IDDokladyFaktura=@Doklad", Selhany(Sub() f.RekapitulaceDPH.ToList()))
        End Sub
    End Class

    ''' <summary>Nevyplněný typ provozu nebo šablony neprojde, skutečné typy ano.</summary>
    Public Class SysValidaceTypuTests
        ''' <summary>
        ''' Chyba returns the IDataErrorInfo message for one column; an empty string means the
        ''' column is valid.
        ''' </summary>
        Private Shared Function Chyba(Objekt As Object, Sloupec As String) As String
            Return CType(Objekt, IDataErrorInfo)(Sloupec)
        End Function

        ''' <summary>Řádek 1501 s kódem typu a řádek 1502 bez něj.</summary>
        Private Shared Function Radky(Tabulka As String, Sloupec As String, Kod As String) As DataTable
            Dim t As New DataTable(Tabulka)
            t.Columns.Add("ID", GetType(Short))
            t.Columns.Add("Nazev", GetType(String))
            t.Columns.Add(Sloupec, GetType(String))
            ' Row 1501 carries the type code, while row 1502 gets DBNull so the validation of a
            ' missing type can be tested.
            t.Rows.Add(1501S, "S typem", Kod)
            t.Rows.Add(1502S, "Bez typu", DBNull.Value)
            Return t
        End Function

        <Fact>
        Public Sub ProvozOstatniASablonaKlientoviProjdouNevyplnenyTypNe()
            SysTestData.Vloz(Of clsProvoz, Short)(Radky("Provozy", "IDkTypyProvozu", "O"))
            Dim Ostatni = TableBasedCollection(Of clsProvoz, Short).GetItem(1501S)
            ' The code "O" converts to TypyProvozu.Ostatni, and that value passes validation with
            ' an empty message.
            Assert.Equal(TypyProvozu.Ostatni, Ostatni.IDkTypyProvozu)
            Assert.Equal("", Chyba(Ostatni, "IDkTypyProvozu"))
            ' A missing operation type yields the text Roos.GRS(4135); for templates, the same
            ' case yields GRS(4113).
            Assert.Equal(Roos.GRS(4135), Chyba(TableBasedCollection(Of clsProvoz, Short).GetItem(1502S), "IDkTypyProvozu"))

            SysTestData.Vloz(Of clsDopisSablona, Short)(Radky("DopisySablony", "IDkTypySablony", "K"))
            Dim Klientovi = TableBasedCollection(Of clsDopisSablona, Short).GetItem(1501S)
            ' The code "K" converts to TypySablony.Klientovi.
            Assert.Equal(TypySablony.Klientovi, Klientovi.IDkTypySablony)
            Assert.Equal("", Chyba(Klientovi, "IDkTypySablony"))
            Assert.Equal(Roos.GRS(4113), Chyba(TableBasedCollection(Of clsDopisSablona, Short).GetItem(1502S), "IDkTypySablony"))
        End Sub
    End Class

    ''' <summary>Požadavky k inkasu a změna pohledávky (SystemDB.PohledavkyAVypisy.vb); klient 2201, účet provozovatele 2202 a pohledávka 22...03 patří těmto testům.</summary>
    Public Class SysInkasoAPohledavkyTests

        <Fact>
        Public Sub VratkaPreplatkuJdeKInkasu()
            SysTestData.Vloz(Of clsKlient, Integer)(Stravovani.Tabulka("Klienti", "ID:Int32, Zmenil:Int16, Zmeneno:DateTime", {2201, 1S, #1/2/2024#}))
            Dim Klient = TableBasedCollection(Of clsKlient, Integer).GetItem(2201)
            ' A negative amount (-100) still produces the collection insert. The row is written
            ' with 0, NULL and 1 before GETDATE() and the @Castka parameter.
            Assert.Contains("VALUES (@IDKlienti, 0, NULL, 1, GETDATE(), @Castka,", SysDokladyPolozkyTests.Selhany(Sub() Klient.DejKInkasuNeboVratitPreplatek(-100D, Nothing)))
        End Sub

        <Fact>
        Public Sub PrikazBereJenPozadavkyKInkasuSeZnamenkem()
            SysTestData.Vloz(Of clsUcetProvozovatele, Short)(Stravovani.Tabulka("UctyProvozovatele", "ID:Int16, Zmenil:Int16, Zmeneno:DateTime", {2202S, 1S, #1/2/2024#}))
            Dim s = SysDokladyPolozkyTests.Selhany(Sub() clsUcetVypis.UlozNovyPrikaz(TableBasedCollection(Of clsUcetProvozovatele, Short).GetItem(2202), #2/1/2024#, #2/5/2024#, True, True, False))
            ' Requests are filtered by sign: positive amounts are taken only when @CR is 1,
            ' negative ones only when @DT is 1, and only rows with Inkasovat=1.
            Assert.Contains("AND Inkasovat=1 AND ((Castka>0 AND @CR=1) OR (Castka<0 AND @DT=1))", s)
            Assert.Contains("PNU.Castka, @TerminSplatnosti,", s)
            ' The CASE on the sign of PNU.Castka routes each amount, and the statement then writes
            ' SumaCR back into UcetVypisy.
            Assert.Contains("CASE WHEN PNU.Castka>0 THEN", s)
            Assert.Contains("UPDATE UcetVypisy SET SumaCR=", s)
        End Sub

        <Fact>
        Public Sub SplatnostNeuhrazeneSeMeniJenSPohledavkou()
            Dim ID As New Guid("22000000-0000-0000-0000-000000000003")
            SysTestData.Vloz(Of clsPohledavka, Guid)(Stravovani.Tabulka("Pohledavky", "ID:Guid, Zmenil:Int16, Zmeneno:DateTime", {ID, 1S, #1/2/2024#}))
            Dim Pohledavka = TableBasedCollection(Of clsPohledavka, Guid).GetItem(ID)
            ' The update of PohledavkyNeuhrazene is guarded by @@ROWCOUNT, so it runs only if the
            ' preceding statement on the receivable changed a row.
            Assert.Contains("IF @@ROWCOUNT>0 UPDATE PohledavkyNeuhrazene", SysDokladyPolozkyTests.Selhany(Sub() Pohledavka.ZmenPohledavku(#2/1/2024#, #1/2/2024#, Nothing, Nothing, Nothing)))
        End Sub
    End Class

    ''' <summary>Uzávěrky: sdílená tabulka se načte celá; pohledávka 22...04 patří tomuto testu.</summary>
    Public Class SysUzaverkyTests
        ''' <summary>
        ''' Inicializator derives from the collection only to reach the protected shared
        ''' mSharedTableInitializator, which builds the shared table.
        ''' </summary>
        Private Class Inicializator
            Inherits TableBasedCollection(Of clsUzaverka, Integer)

            Public Shared Function Spust() As DataTable
                Return mSharedTableInitializator()
            End Function
        End Class

        <Fact>
        Public Sub UzaverkySeNactouCeleAPrevodBezUzaverkyProjde()
            ' The initializer loads Uzaverky with only WHERE 1=1, so the whole table is read with
            ' no further filter.
            Assert.Contains("System: SELECT * FROM Uzaverky WHERE 1=1'", SysDokladyPolozkyTests.Selhany(Sub() Inicializator.Spust()))

            ' An Uzaverky table with columns but no rows means there is no current closure, so
            ' AktualniUzaverka is Nothing.
            TableBasedCollection(Of clsUzaverka, Integer).SetSharedTable(Stravovani.Tabulka("Uzaverky", "ID:Int32, Datum:DateTime, Zruseno:DateTime, Zmenil:Int16, Zmeneno:DateTime"))
            Assert.Null(colUzaverky.AktualniUzaverka)
            Dim ID As New Guid("22000000-0000-0000-0000-000000000004")
            SysTestData.Vloz(Of clsPohledavka, Guid)(Stravovani.Tabulka("Pohledavky", "ID:Guid, DUZP:DateTime, CastkaFaktura:Decimal, IDDokladyFaktura:Int32, IDDokladyHotove:Int32, Zmenil:Int16, Zmeneno:DateTime",
                {ID, #3/1/2024#, 100D, Nothing, Nothing, 1S, #1/2/2024#}))
            Dim Pohledavka = TableBasedCollection(Of clsPohledavka, Guid).GetItem(ID)
            ' With no closure present, the transfer goes ahead and reaches the update that adds
            ' CastkaFaktura to CastkaHotove.
            Assert.Contains("UPDATE Pohledavky SET CastkaHotove=CastkaHotove+CastkaFaktura", SysDokladyPolozkyTests.Selhany(Sub() Pohledavka.PrevestMeNaHotove()))
        End Sub
    End Class

    ''' <summary>Nastavení sloupce a pole přehledu (clsPrehled pod Mono nenačte WPF, prvek bez přehledu).</summary>
    Public Class SysAgregacniSloupecTests
        ''' <summary>
        ''' Novy creates T without running any of its constructors, then runs only the parameterless
        ''' constructor of clsPropertyChangedBase on that object. This prepares the
        ''' change-notification base while skipping T's own construction.
        ''' </summary>
        Friend Shared Function Novy(Of T)() As T
            Dim Prvek = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(T))
            GetType(clsPropertyChangedBase).GetConstructor(Type.EmptyTypes).Invoke(Prvek, Nothing)
            Return CType(Prvek, T)
        End Function

        <Fact>
        Public Sub NovySloupecDaXMLANazevSAmpersandemPrezijeUlozeni()
            Dim a = Novy(Of AgregacniSloupec)()
            ' A fresh column already serializes ascending sorting, even though no XML has been
            ' assigned yet.
            Assert.Contains("<RAZENI>Vzestupne</RAZENI>", a.XML)
            ' The input escapes & and < as entities. SQL and Nazev must expose the decoded text,
            ' for example "Tržby & DPH".
            a.XML = "<AGREG><SQL>P.Typ &amp; 4 = 4 AND P.Cena &lt; 5</SQL><NAZEV>Tržby &amp; DPH</NAZEV><FORMAT>N2</FORMAT></AGREG>"
            Assert.Equal("P.Typ & 4 = 4 AND P.Cena < 5", a.SQL)
            Assert.Equal("Tržby & DPH", a.Nazev)
            Dim Ulozeno = a.XML
            ' Saving must write exactly one NAZEV element. Reloading the saved XML must then give
            ' the same SQL and name, with no double escaping.
            Assert.Single(Text.RegularExpressions.Regex.Matches(Ulozeno, "<NAZEV>"))
            a.XML = Ulozeno
            Assert.Equal("P.Typ & 4 = 4 AND P.Cena < 5", a.SQL)
            Assert.Equal("Tržby & DPH", a.Nazev)
        End Sub
    End Class


    ''' <summary>Hledání ve dvou fulltextových pohledech bez plusu: každá větev UNION má TOP a ORDER BY ve vlastní odvozené tabulce.</summary>
    Public Class SysHledaniViceFTPohledyTests
        <Fact>
        Public Sub KazdaVetevUnionMaRazeniUvnitrOdvozeneTabulky()
            SysTestData.Zajisti()
            ' The private Shared method is found by its exact parameter types and invoked
            ' directly. The arguments are view vKlienti, text "novak", no dictionary, no options,
            ' two full-text views and order column P.ID.
            Dim s = CStr(GetType(DBBase).GetMethod("HledejVPohleduBase", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static, Nothing,
                        {GetType(String), GetType(String), GetType(Dictionary(Of String, String)), GetType(DBBase.VyhledavaciVlastnosti), GetType(String()), GetType(String)}, Nothing) _
                        .Invoke(Nothing, New Object() {"vKlienti", "novak", Nothing, DBBase.VyhledavaciVlastnosti.Zadne, New String() {"vKlientiFT", "vKlientiFT2"}, "P.ID"}))
            Dim NL = Environment.NewLine
            ' Each branch has its own TOP 1000 and ORDER BY ID DESC inside derived tables FTC1 and
            ' FTC2. The UNION of both is wrapped as FT.
            Assert.Contains("FROM (" & NL & "SELECT ID FROM (" & NL & "SELECT TOP 1000 ID FROM vKlientiFT" & NL, s)
            Assert.Contains("ORDER BY ID DESC" & NL & ") FTC1" & NL & "UNION" & NL & "SELECT ID FROM (" & NL & "SELECT TOP 1000 ID FROM vKlientiFT2" & NL, s)
            Assert.Contains("ORDER BY ID DESC" & NL & ") FTC2" & NL & ") FT" & NL, s)
        End Sub
    End Class


    ''' <summary>Parametr přehledu uložený do XML: výzva, která není zadaná, a texty s ampersandem.</summary>
    Public Class SysParametrPrehleduXMLTests
        <Fact>
        Public Sub VyzvaBezZadaniSeNeukladaTextySeCtouBezEntit()
            ' Without a PROMPT element, Prompt falls back to the NAZEV text "Stav", and writing
            ' the XML back does not add a PROMPT element.
            Dim p = SysParametrPrehleduTests.Parametr("<PARAM><TYP>Text</TYP><NAZEV>Stav</NAZEV></PARAM>")
            Assert.Equal("Stav", p.Prompt)
            Assert.DoesNotContain("<PROMPT>", p.XML)

            Dim s = SysParametrPrehleduTests.Parametr("<PARAM><TYP>Text</TYP><NAZEV>Firma</NAZEV><PROMPT>Firma &amp; fakulta</PROMPT><VYCHOZIHODNOTA>A &amp; B</VYCHOZIHODNOTA></PARAM>")
            ' Going through XML a second time must still decode &amp; once and must not escape the
            ' saved text again.
            s = SysParametrPrehleduTests.Parametr(s.XML)
            Assert.Equal("Firma & fakulta", s.Prompt)
            Assert.Equal("A & B", s.VychoziHodnota)
        End Sub
    End Class


    ''' <summary>Klient podle RČ nebo OP: zrušený klient neprojde ani shodou RČ.</summary>
    Public Class SysKlientDleRCneboOPTests
        <Fact>
        Public Sub ZrusenyKlientSeVylucujeUObouShod()
            ' SystemDB is looked up by its full name in the assembly that contains DBBase.
            Dim SystemDB = GetType(DBBase).Assembly.GetType("cz.solrovan.sys.SystemDB")
            ' The lookup is called with a birth number and an empty OP.
            Dim s = SysDokladyPolozkyTests.Selhany(Sub() SysTestData.Zavolej(SystemDB, "NactiIDKlientaDleRCneboOP", "8001011234", ""))
            Assert.Contains("WHERE ((@RC<>", s)
            ' "Zruseno IS NULL" sits outside the parenthesized OR of both matches, so a cancelled
            ' client is excluded whether the match was on RČ or on OP.
            Assert.Contains("=@OP)) AND Zruseno IS NULL", s)
        End Sub
    End Class


End Namespace
