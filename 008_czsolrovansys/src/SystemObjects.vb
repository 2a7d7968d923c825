' Declares shared types: a binding interface, Byte-backed enums and a template-path interface.
' Most enums store each member as the character code of one letter, so a stored value maps to a
' single character through Chr and back through Asc. Two enums break that pattern: TypyDokladu
' uses small numbers and DruhyPohybuNaKonte uses default Integer values.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Markup
Imports Microsoft.Office.Interop.Excel
Imports System.IO.Packaging
Imports System.Reflection.Emit
Imports System.Xml.Serialization
Imports Microsoft.CSharp

''' <summary>
''' Implementers expose a WPF Binding that callers can both read and replace.
''' </summary>
Public Interface BindingColumn

#Region "Properties"

    Property Binding As System.Windows.Data.Binding

#End Region

End Interface

#Region "Enums"

''' <summary>
''' Asc returns the letter's character code, for example Provedena = Asc("P") = 80, which fits the
''' Byte base type. Because no member here is 0, an uninitialised variable of this type matches no
''' named member.
''' </summary>
Public Enum GoPayStavPlatby As Byte
    Provedena = Asc("P")
    Vytvorena = Asc("N")
    Odeslana = Asc("S")
    Zrusena = Asc("C")
End Enum
Public Enum Frekvence As Byte
    TedASmaz = Asc("H")
    JednouASmaz = Asc("J")
    KazdouHodinu = Asc("K")
    Denne = Asc("D")
    Tydne = Asc("T")
    Mesicne = Asc("M")
End Enum
Public Enum StavyStudia As Byte
    Uchazec = Asc("U")
    Zamestnanec = Asc("Z")
    Studuje = Asc("S")
    Konec = Asc("K")
    Preruseno = Asc("P")
    Neznamy = Asc("N")
End Enum
''' <summary>
''' The members use the same letters as TypyStudia (Abs and Absolvent are both Asc("A") = 65), so
''' casting between the two enums by value keeps the letter.
''' </summary>
Public Enum StupneStudia As Byte
    Abs = Asc("A")
    Bc = Asc("B")
    Mgr = Asc("M")
    Czv = Asc("C")
    Pgs = Asc("P")
End Enum
Public Enum TypyStudia As Byte
    Absolvent = Asc("A")
    Bc = Asc("B")
    Mgr = Asc("M")
    Czv = Asc("C")
    Pgs = Asc("P")
End Enum
''' <summary>
''' Bez = 0 is the only member here that is not a letter code, so it is also this type's default
''' value.
''' </summary>
Public Enum SazbyDPH As Byte
    Bez = 0
    Neuvadet = Asc("H")
    Snizena = Asc("N")
    Zakladni = Asc("V")
End Enum
Public Enum StavyObjednavky As Byte
    Nova = Asc("N")
    Potvrzena = Asc("P")
    Zamitnuta = Asc("Z")
    Vyrobena = Asc("V")
    Archivovana = Asc("A")
End Enum
Public Enum TypySablony As Byte
    Klientovi = Asc("K")
    Doklad = Asc("D")
    KUbytovani = Asc("U")
    KObjednavceUbytovani = Asc("O")
    Smlouva = Asc("S")
    PotrvzeniVypujcek = Asc("V")
End Enum
Public Enum KategorieSablon As Byte
    Ostatni = Asc("O")
    Smlouva = Asc("S")
    DodatekKeSmlouve = Asc("D")
End Enum
Public Enum TypyPoznamek As Byte
    Interni = Asc("I")
    Verejna = Asc("V")
    Upozornovaci = Asc("U")
End Enum
Public Enum TypyProvozu As Byte
    ExterniSystem = Asc("E")
    Ostatni = Asc("O")
    Provoz = Asc("P")
    Menza = Asc("M")
    Kolej = Asc("K")
    Bufet = Asc("F")
    Blok = Asc("B")
    Poskytovatel = Asc("T")
End Enum
Public Enum ZaznamyPokladny As Byte
    OdvodTrzby = Asc("O")
    PredaniSluzby = Asc("P")
    DotacePokladny = Asc("D")
End Enum
Public Enum TypyOpravneni As Byte
    Zadna = Asc("N")
    Cteni = Asc("R")
    CteniAZapis = Asc("W")
End Enum
''' <summary>
''' With no As clause this enum is Integer-backed, and its members get 0 to 3 in the order declared.
''' Inserting or reordering members changes every stored value after that point.
''' </summary>
Public Enum DruhyPohybuNaKonte
    Nabiti
    Vybiti
    UhradaPohledavky
    Prevod
End Enum
Public Enum TypyTerminalu As Byte
    Normovani = Asc("N")
    Obecny = Asc("O")
    Pokladna = Asc("P")
    Sklad = Asc("S")
    Vratnice = Asc("V")
    UbytovaciKancelar = Asc("U")
End Enum
''' <summary>
''' The brackets let keyword names such as Boolean and Integer serve as member names.
''' </summary>
Public Enum TypyParametru As Byte
    [Boolean] = Asc("B")
    [Decimal] = Asc("R")
    [Integer] = Asc("I")
    [Long] = Asc("L")
    [String] = Asc("S")
    Guid = Asc("G")
    Datetime = Asc("D")
    Ids = Asc("M")
    Rozsahdat = Asc("X")
    Rozsahydat = Asc("Y")
    Objekt = Asc("O")
End Enum

''' <summary>
''' These are plain numbers from 0 to 12 rather than letter codes, and the value 2 is not assigned
''' to any member.
''' </summary>
Public Enum TypyDokladu As Byte
    PrijmovyPokladniDoklad = 0
    VydajovyPokladniDoklad = 1
    DanovyDokladVPredpisu = 3
    Faktura = 4
    Dobropis = 5
    ZalohovaFaktura = 6
    Vnitrofaktura = 7
    DokladOPouziti = 8
    Vratka = 9
    DokladNaPrijatouPlatbu = 10
    DanovyDokladNadLimit = 11
    PotvrzeniKPlatbeKartou = 12
End Enum

Public Enum TypyParovani As Byte
    Nesparovano = Asc("N")
    PlatbaKartou = Asc("K")
    Aviza = Asc("A")
    KontaKlientu = Asc("L")
    Neparovat = Asc("X")
End Enum

Public Enum ZpusobyPlatby As Byte
    BankovniUcet = Asc("B")
    Hotovost = Asc("H")
    PlatebniKarta = Asc("P")
    PrevodDoAviz = Asc("A")
    Gopay = Asc("G")
    Stravenka = Asc("E")
    OdepsaniDluhu = Asc("O")
    NulovaniStarychKont = Asc("Z")
    ZeMzdy = Asc("M")
    VkladSlozenkou = Asc("L")
    UhradaFaktury = Asc("U")
    PostovniPoukazka = Asc("S")

End Enum

Public Enum TypyVypisu As Byte
    Navratka = Asc("N")
    Vypis = Asc("V")
    Prikaz = Asc("P")
End Enum

Public Enum TypyPohybu As Byte
    Dt = Asc("D")
    Cr = Asc("C")
End Enum

Public Enum ZpusobyOdeslani As Byte
    Email = Asc("E")
    Dopis = Asc("D")
    Pdf = Asc("F")
    Tisk = Asc("T")
    DoporucenyDopis = Asc("P")
    Sms = Asc("S")
    Netisknout = Asc("N")

    ''' <summary>
    ''' Asc("Z") gives 90.
    ''' </summary>
    TiskNaZnakoveTiskarne = Asc("Z")
End Enum
#End Region

''' <summary>
''' ZpracujCestu takes a path string and extra parameters. Because Uzel is passed ByRef, the
''' implementer can replace the caller's node object, and the Boolean result reports the outcome.
''' </summary>
Public Interface IObjektProSablonu
    Function ZpracujCestu(ByVal Cesta As String, ByRef Uzel As clsUzelDatProSablonu, ByVal DalsiParametry As Object) As Boolean


End Interface
