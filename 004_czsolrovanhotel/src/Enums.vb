' Enumerations of booking restriction types, occupancy and reservation or request states, bed and
' accommodation types and signing modes, plus a structure pairing a letter with its data. Each
' enum is Byte-backed with explicit values, so reordering members leaves their values unchanged.
Imports cz.solrovan.sys

Public Enum BookingTypyOmezeni As Byte
    MaximalniDelkaPobytuPrijezd = 68
    PresnaDelkaPobytu = 69
    MinimalniDelkaPobytu = 77
    MinimalniDelkaPobytuPrijezd = 78
    UzavrenoProOdjezdy = 79
    UzavrenoProPrijezdy = 80
    PresnaDelkaPobytuPrijezd = 82
    MaximalniDelkaPobytu = 84
    Uzavreno = 85
End Enum

''' <summary>
''' Friend, so visible only inside this assembly.
''' </summary>
Friend Structure DopisSDaty
    Public Dopis As clsDopis
    Public Data As Byte()
End Structure

Public Enum MuZeVoR As Byte
    Muzi = 77
    Rezerva = 82
    Volne = 86
    Zeny = 90
End Enum

Public Enum ObsazenostPoradniku As Byte
    ''' <summary>
    ''' Nelze is this file's only zero member, so it is what an unassigned ObsazenostPoradniku
    ''' holds; other enums here default to an unnamed value.
    ''' </summary>
    Nelze = 0
    Muzi = 77
    Prazdny = 80
    Par = 88
    Zeny = 90
End Enum

Public Enum StavyRezervace As Byte
    Zrusena = 67
    Zmenena = 77
    Nova = 78
End Enum

Public Enum StavyZadosti As Byte
    Nerozhodnuta = 78
    PredbezneUspokojena = 80
    Uspokojena = 85
    Zrusena = 88
    Zamitnuta = 90
End Enum

Public Enum TypyLuzek As Byte
    Neobsazene = 78
    Pristylka = 80
    Standardni = 83
End Enum

Public Enum TypyUbytovani As Byte
    NeobsazeneLuzko = 76
    Odhlasen = 79
    Rezervace = 82
    Ubytovani = 85
End Enum

Public Enum ZpusobyPodpisu As Byte
    PodepsanoElektronicky = 69
    Nepodepsano = 78
    PodepsanoRucne = 82
End Enum
