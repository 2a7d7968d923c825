' Declares interfaces and enums only: a URL sink, two enums, a Print device with a line length, a
' one-call device and an aligned-text display.
Imports System.Windows

Public Interface IntLogHistory
    Sub ChangeURL(URL As clsISKAMURL)
    Sub NastavZavreno()
End Interface

''' <summary>
''' Values default to 0 and 1 by declaration order, so reordering the members changes any stored
''' numbers.
''' </summary>
Public Enum SmerRazeni
    Vzestupne
    Sestupne
End Enum

Public Enum TypUbytovaniEnum
    Bezny
    Predpokladany
    Chybejici
End Enum

Public Interface iZnakovaTiskarna

    Sub Print(ByVal Text As String)
    Sub Print(ByVal Text As String, ByVal Cut As Boolean)

    Sub PrintAndCut(ByVal Text As String)

    ReadOnly Property LineLength() As Integer

End Interface

Public Interface iPokladniZasuvka

    Sub OtevriSuplik()

End Interface

Public Interface iDisplej

    Sub PrvniRadek(ByVal Text As String, ByVal Zarovnani As TextAlignment)
    Sub DruhyRadek(ByVal Text As String, ByVal Zarovnani As TextAlignment)

End Interface
