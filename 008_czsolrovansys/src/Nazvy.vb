''' <summary>
''' Čísla textů (Roos.GRS) pro popisky kont a typů karet. Číslo 102 (Změnil) je to, které ostatní
''' třídy dávají vlastnosti Zmenil; ostatní čísla jsou nově přidělená a texty k nim patří do roos.dat.
''' </summary>
Friend NotInheritable Class Nazvy
    Private Sub New()
    End Sub

    Friend Enum Cleny
        zmeneno_kym = 102
        UzivatelPrihlasen = 5901
        Typ = 5902
        nazev_typu = 5903
    End Enum

    Friend Enum PopisyPolozekMastru
        NovyTypKarty = 5904
    End Enum

    Friend Enum DalsiPopisky
        NovyTypUctu = 5905
    End Enum
End Class

''' <summary>
''' Čísla textů (Roos.GRS) hlášení validace typů kont a karet; nově přidělená jako u Nazvy.
''' </summary>
Friend Enum ng
    NazevTypuKonta = 5906
    ZkratkaTypuKarty = 5907
End Enum
