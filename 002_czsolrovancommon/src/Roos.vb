''' <summary>
''' Lokalizované texty podle čísla. Texty jsou v roos.dat, který v repozitáři není; bez něj GRS
''' vrací jen číslo textu v hranatých závorkách (a připojené přípony), žádné texty nevymýšlí.
''' </summary>
Public Module Roos

    ''' <summary>Jazyk programu (název kultury).</summary>
    Public Property Culture As String = Globalization.CultureInfo.CurrentUICulture.Name

    ''' <summary>Jazyk právě tisknuté šablony; Nothing znamená jazyk programu.</summary>
    Public Property TemplateCulture As String

    Public Function GRS(ByVal ID As Integer, ByVal ParamArray Pripony() As String) As String
        Return "[" & ID & "]" & String.Concat(Pripony)
    End Function

End Module

''' <summary>Jiné jméno pro Roos.GRS.</summary>
Public Class Belviro
    Public Shared Function GRS(ByVal ID As Integer, ByVal ParamArray Pripony() As String) As String
        Return Roos.GRS(ID, Pripony)
    End Function
End Class

''' <summary>Čísla systémových textů.</summary>
Public Enum SystemTexts
    NEGET
    [GET]
    DEV
End Enum
